Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Tests of sending a command to a running instance and of the Run-key startup registration.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub SentCommandReachesTheServerOnItsThread()
        ' The test thread plays the UI thread, as AppController's window makes it.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim received As String() = Nothing
        Dim ranOn = -1
        ' The handler records the arguments it receives and the thread it runs on.
        InstanceChannel.StartServer(Sub(args)
                                        received = args
                                        ranOn = Thread.CurrentThread.ManagedThreadId
                                    End Sub)

        ' Sent from a pool thread, so the test thread stays free to pump messages and run the
        ' handler.
        Dim sent = Task.Run(Function() InstanceChannel.TrySend({"--settings", "a b"}))
        Pump(Function() received IsNot Nothing, 10)

        Assert.True(sent.Result)
        Assert.Equal({"--settings", "a b"}, received)
        ' The handler ran on the test thread, which holds the WinForms context installed above.
        Assert.Equal(Thread.CurrentThread.ManagedThreadId, ranOn)
    End Sub

    <Fact>
    Public Sub StartupIsEnabledRepairedAndDisabled()
        ' The expected value: the executable path in quotes, then --startup.
        Dim command = $"""{AppInfo.ExecutablePath}"" --startup"
        ' The user's real Run value is kept here and written back in Finally.
        Dim saved = RunValue
        Try
            StartupRegistration.SetEnabled(True)
            Assert.True(StartupRegistration.IsEnabled())
            Assert.Equal(command, RunValue)

            ' The app was moved: the value still names the old place.
            RunValue = """C:\Old\LaunchFromSystray.exe"" --startup"
            ' RepairPath rewrites the stale path to the current executable path.
            StartupRegistration.RepairPath()
            Assert.Equal(command, RunValue)

            StartupRegistration.SetEnabled(False)
            Assert.False(StartupRegistration.IsEnabled())
            ' Repairing never turns starting with Windows back on.
            StartupRegistration.RepairPath()
            Assert.False(StartupRegistration.IsEnabled())
        Finally
            RunValue = saved
        End Try
    End Sub

    ''' <summary>The app's Run value, through a key opened for each read and write.</summary>
    Private Shared Property RunValue As Object
        Get
            ' key? gives Nothing when the Run key does not exist.
            Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
                Return key?.GetValue(AppInfo.ProductName)
            End Using
        End Get
        Set(value As Object)
            Using key = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                ' DeleteValue with False does not throw when the value is absent, so restoring a
                ' saved Nothing also works.
                If value Is Nothing Then key.DeleteValue(AppInfo.ProductName, False) Else key.SetValue(AppInfo.ProductName, value)
            End Using
        End Set
    End Property

End Class
