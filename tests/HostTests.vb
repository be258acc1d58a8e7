Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

''' <summary>Start, hot key, taskbar button, error log and appearance, through AppController, HostWindow and Program.</summary>
Public Class HostTests

    ''' <summary>The app started as Program.Main starts it; exits on Dispose.</summary>
    Private NotInheritable Class Started
        Implements IDisposable
        ''' <summary>
        ''' Captured when the object is built, so Dispose can restore the context the test started
        ''' with.
        ''' </summary>
        Private ReadOnly _before As SynchronizationContext = SynchronizationContext.Current
        Public ReadOnly App As AppController, Host As HostWindow

        Public Sub New(ParamArray args As String())
            ' Installed before the controller is created, so it starts under a WinForms context as
            ' it does when the program runs.
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            App = New AppController(args)
            ' The host window is private to the controller, so it is read through reflection.
            Host = CType(Field(App, "_host"), HostWindow)
        End Sub

        ''' <summary>The apps menu open once the host window handled <paramref name="msg"/>.</summary>
        Public Function MenuAfter(msg As Integer, wParam As Integer) As AppsMenu
            ' Hands the message straight to the window's handler, so it is handled at once; the
            ' menu may only open later, which is why the loop below pumps.
            Host.WindowTarget.OnMessage(Message.Create(Host.Handle, msg, New IntPtr(wParam), IntPtr.Zero))
            ' Pumps until the controller has recorded an open menu; that menu is then read the
            ' same way.
            Pump(Function() Field(App, "_openMenu") IsNot Nothing)
            Return CType(Field(App, "_openMenu"), AppsMenu)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            App.ExitApp()
            ' The process would end here; the test run goes on, so its settings listener goes.
            RemoveHandler Settings.Changed, CType([Delegate].CreateDelegate(GetType(EventHandler), App, "OnSettingsChanged"), EventHandler)
            ' Cleared so the next Started, in this test or in another, does not find this
            ' controller still current.
            AppController.Current = Nothing
            SynchronizationContext.SetSynchronizationContext(_before)
        End Sub
    End Class

    ''' <summary>A private field, or the property a WithEvents field becomes.</summary>
    Private Shared Function Field(owner As Object, name As String) As Object
        Const flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' A field of that name is tried first, then a property; when neither exists, or the value
        ' is Nothing, the result is Nothing.
        Return If(owner.GetType().GetField(name, flags)?.GetValue(owner), owner.GetType().GetProperty(name, flags)?.GetValue(owner))
    End Function

    ''' <summary>Clicks a button starting with <paramref name="text"/> once it shows, noting the windows' texts.</summary>
    Private Shared Function Answering(text As String, seen As List(Of String)) As IDisposable
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' Gathers only the controls placed directly on each open form,
                                   ' so the button and the message text must sit at that level.
                                   Dim controls = Application.OpenForms.Cast(Of Form)().SelectMany(Function(f) f.Controls.Cast(Of Control)()).ToList()
                                   Dim button = controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.StartsWith(text))
                                   If button Is Nothing Then Return
                                   ' All those controls' texts are joined with "|", so an assert
                                   ' can look for a dialog's message in one string.
                                   seen.Add(String.Join("|", controls.Select(Function(c) c.Text)))
                                   ' The timer is not stopped, so every later dialog with a
                                   ' matching button is answered too.
                                   button.PerformClick()
                               End Sub
        timer.Start()
        Return timer
    End Function

    <Fact>
    Public Sub QuietStartSkipsTheWelcomeAndPlainStartWelcomesAndOffersStartup()
        Dim offers As New List(Of String)
        Using scratch As New ScratchRegistry(), answer = Answering("No", offers)
            Using started As New Started("--startup")
                ' The condition never holds, so this just runs messages for the 0.5 given, long
                ' enough for a welcome to show if the quiet start failed to suppress it.
                Pump(Function() False, 0.5)
                Assert.True(CType(Field(started.App, "_tray"), NotifyIcon).Visible)
                Assert.False(started.Host.Visible)
            End Using
            Assert.Empty(offers)
            ' No offer was answered, so the offer is still recorded as not made.
            Assert.False(Settings.OfferedStartup)

            Using started As New Started()
                ' A plain start shows the welcome with the startup offer; pumping stops once the
                ' timer has answered it.
                Pump(Function() offers.Any())
            End Using
            Assert.Contains("Launch From Systray is running", Assert.Single(offers))
            ' Answering the offer, even with No, marks it as made.
            Assert.True(Settings.OfferedStartup)
        End Using
    End Sub

    <Fact>
    Public Sub HotKeyFromSettingsIsRegisteredAndOpensTheMenu()
        Using scratch As New ScratchRegistry()
            Settings.HotKeyEnabled = True
            Using started As New Started("--startup")
                ' The hot key is registered during start because the setting was on before the
                ' controller was created.
                Assert.True(CBool(Field(started.Host, "_hotKeyRegistered")))
                Assert.NotNull(started.MenuAfter(&H312, &H4C46)) ' WM_HOTKEY with the app's id

                Settings.HotKeyEnabled = False
                ' RaiseChanged fires Settings.Changed, which the controller listens to; setting
                ' the property alone is not relied on to unregister the key.
                Settings.RaiseChanged()
                Assert.False(CBool(Field(started.Host, "_hotKeyRegistered")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TaskbarRestoreOpensTheMenuAndCloseAsksToKeepRunning()
        Dim asked As New List(Of String)
        Using scratch As New ScratchRegistry()
            Settings.RunLocation = RunLocation.Taskbar
            Using started As New Started("--startup"), answer = Answering("Run in the System Tray", asked)
                Dim host = started.Host
                ' In taskbar mode the host window is shown even on a start with --startup.
                Assert.True(host.Visible)
                Dim menu = started.MenuAfter(&H112, &HF120) ' WM_SYSCOMMAND SC_RESTORE
                Assert.NotNull(menu)
                menu.Close()

                ' Closing the host asks whether to keep running, and the timer picks the tray
                ' option.
                host.Close()
                Pump(Function() asked.Any())
                Assert.Contains("The taskbar button goes away.", Assert.Single(asked))
                ' Choosing the tray keeps the window alive but hidden, and the run location moves
                ' to the notification area.
                Assert.False(host.IsDisposed)
                Assert.Equal(RunLocation.NotificationArea, Settings.RunLocation)
                Assert.False(host.Visible)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReportedErrorIsWrittenToTheLog()
        Dim marker = Guid.NewGuid().ToString()
        Using scratch As New ScratchRegistry()
            ' The notice that goes with it shows nothing, here and now.
            Settings.ShowNotifications = False
            ' Initialized after notifications are turned off, so reporting the error shows
            ' nothing.
            Notifier.Initialize()
            Program.ReportError(New InvalidOperationException(marker))
        End Using
        ' Read after the scratch settings are gone; the fresh GUID means a match can only come
        ' from this report.
        Assert.Contains(marker, File.ReadAllText(AppLog.FilePath))
    End Sub

    <Fact>
    Public Sub ChosenAppearanceAnswersIsDark()
        Dim isDarkWith = Function(mode As AppearanceMode)
                             Settings.Appearance = mode
                             ' ApplyAppearance is private and static in Program, so it is invoked
                             ' through reflection with no arguments before Theme.IsDark is read.
                             GetType(Program).GetMethod("ApplyAppearance", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
                             Return Theme.IsDark
                         End Function
        Using scratch As New ScratchRegistry(), personalize = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize")
            ' This key is the user's own Personalize key, so its value is kept and put back, or
            ' deleted if it was absent.
            Dim saved = personalize.GetValue("AppsUseLightTheme")
            Try
                personalize.SetValue("AppsUseLightTheme", 0) ' the system's apps are dark
                Assert.True(isDarkWith(AppearanceMode.Dark))
                Assert.False(isDarkWith(AppearanceMode.Light))
                ' System mode follows the value 0 written above, so it reads as dark.
                Assert.True(isDarkWith(AppearanceMode.System))
            Finally
                If saved Is Nothing Then personalize.DeleteValue("AppsUseLightTheme") Else personalize.SetValue("AppsUseLightTheme", saved)
                ' Restores the Classic color mode, so later tests do not start in the dark mode
                ' set here.
                ColorMode.SetColorMode(SystemColorMode.Classic)
            End Try
        End Using
    End Sub

End Class
