Imports System.Threading

''' <summary>
''' <para>App entry point.</para>
''' </summary>
Public Module Program

    Private _instanceMutex As Mutex

    ''' <summary>
    ''' <para>True when this copy was started after the previous copy ended with an error,
    ''' so that the app starts only once if that problem keeps recurring.</para>
    ''' </summary>
    Private _recovered As Boolean

    ''' <summary>
    ''' <para>Guards against reporting a second error from inside the error reporter.</para>
    ''' </summary>
    Private _reporting As Boolean

    ''' <summary>
    ''' <para>When the last "the app hit a problem" notification was shown, so that a run of
    ''' problems (e.g. while the system is shutting down) doesn't repeat the tip.</para>
    ''' </summary>
    Private _lastNoticeAt As Date = Date.MinValue

    ''' <summary>
    ''' <para>Starts the app, or asks an already-running copy to show its menu and exits.</para>
    ''' </summary>
    ''' <param name="args">Command-line arguments.</param>
    <STAThread>
    Public Sub Main(args As String())

        ' Handled before the mutex is created, so completing an update never takes or waits on the
        ' single-instance mutex and exits without starting the app.
        If args.Any(Function(a) a.Equals("--complete-update", StringComparison.OrdinalIgnoreCase)) Then
            UpdateService.CompleteInterruptedUpdate()
            Return
        End If

        Try
            ' A failure is logged and startup carries on without the ID.
            NativeMethods.SetCurrentProcessExplicitAppUserModelID(AppInfo.AppUserModelId)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try

        ' The named mutex is the single source of truth for "is another copy running".
        ' If two processes race at startup, the mutex serializes correctly, so the second
        ' one never falls through into spawning a duplicate menu like file-based probes
        ' could let it.
        Dim createdNew As Boolean
        Try
            ' "Local\" scopes the name to the current session, so each signed-in user gets their
            ' own copy. With initiallyOwned True, this thread owns the mutex only when createdNew
            ' comes back True.
            _instanceMutex = New Mutex(True, "Local\Wellatec.LaunchFromSystray", createdNew)
        Catch ex As Exception
            AppLog.Caught(ex)
            ' _instanceMutex stays Nothing on this path, which is why ReleaseInstanceMutex uses ?.
            ' on it.
            createdNew = True ' do not let a mutex error block the only instance
        End Try

        Dim restartRequested = args.Any(Function(a) a.Equals("--restart", StringComparison.OrdinalIgnoreCase))
        Dim exitRequested = args.Any(Function(a) a.Equals("--exit", StringComparison.OrdinalIgnoreCase))

        ' Asking the app to quit, but no copy is running, so there is nothing to quit.
        If createdNew AndAlso exitRequested Then
            ' This copy created and owns the mutex, so it must release it before returning.
            ReleaseInstanceMutex()
            Return
        End If

        ' Read only after the exit check, because only a copy that goes on to run needs it.
        _recovered = args.Any(Function(a) a.Equals("--recovered", StringComparison.OrdinalIgnoreCase))

        If Not createdNew AndAlso restartRequested Then
            ' A restart from the Exit flow can begin before the old mutex handle is fully
            ' released. Give it a short grace period before spawning a second menu.
            Try
                ' Gives up after 15 seconds if the old copy still holds the mutex.
                ' AbandonedMutexException means the previous owner ended without releasing, and
                ' this thread still gains ownership, so startup continues.
                If Not _instanceMutex.WaitOne(15000) Then Return
            Catch ex As AbandonedMutexException
                AppLog.Caught(ex)
            End Try
        ElseIf Not createdNew Then
            ' Someone is already running.  Wake it up and exit.
            ' Allow that process to grab the foreground window.
            Try
                ' -1 lets any process take the foreground, so the running copy can bring its menu
                ' forward.
                Call NativeMethods.AllowSetForegroundWindow(-1) ' ASFW_ANY
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try

            ' A bare start is forwarded as "--menu". If the send fails, wait up to 4 seconds for
            ' the other copy to end and take over. A failed "--exit" returns instead, since there
            ' is nothing to hand over.
            If Not InstanceChannel.TrySend(If(args.Length = 0, {"--menu"}, args)) AndAlso Not exitRequested Then
                Try
                    If Not _instanceMutex.WaitOne(4000) Then Return
                Catch ex As AbandonedMutexException
                    AppLog.Caught(ex)
                End Try
            Else
                Return
            End If
        End If

        ' These calls must come before any window is created; several of them throw once a window
        ' exists.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ApplyAppearance()

        ' Unhandled UI-thread exceptions are caught here so the app keeps running instead of
        ' terminating. Covers the menu, the manager window, dialogs, handler closures, etc.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        ' Works only because CatchException was set above; without it these errors end the
        ' process.
        AddHandler Application.ThreadException,
            Sub(s, e)
                ReportError(e.Exception)
            End Sub
        ' Exceptions outside that handler: background threads/finalizers (terminate) and
        ' unobserved task exceptions are caught here.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnFatal
        AddHandler Threading.Tasks.TaskScheduler.UnobservedTaskException,
            Sub(s, e)
                AppLog.Caught(e.Exception)
                ' Marking it observed keeps a forgotten task error to a log entry.
                e.SetObserved()
            End Sub

        Dim controller As AppController = Nothing
        Try
            If _recovered Then AppLog.Info("Started again after a problem.")
            controller = New AppController(args)
        Catch ex As Exception
            ' Startup failed: tell the user and stop.
            AppLog.Fatal(ex)
            MessageBox.Show(AppInfo.ProductName & " couldn’t start." & Environment.NewLine &
                            Environment.NewLine & ex.Message & Environment.NewLine &
                            Environment.NewLine & "The details were saved in " & AppLog.FilePath,
                            AppInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Try
            Application.Run(controller)
        Finally
            ' Do not lose pending saves, learned icons, or the instance mutex on this path.
            IconProvider.SaveCache()
            Try
                LibraryStore.Flush()
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
            ReleaseInstanceMutex()
        End Try

    End Sub

    Private Sub ReleaseInstanceMutex()
        Try
            ' ReleaseMutex throws if this thread doesn't own the mutex; that is logged instead of
            ' rethrown.
            _instanceMutex?.ReleaseMutex()
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    Private Sub OnFatal(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            ' ExceptionObject need not be an Exception; TryCast then passes Nothing.
            AppLog.Fatal(TryCast(e.ExceptionObject, Exception))
        Catch ex As Exception
            ' Never let fatal logging recurse or crash.
        End Try
        Try
            LibraryStore.Flush()
        Catch ex As Exception
            ' Never let a failed flush crash the process again.
        End Try
        ' A fatal exception kills the process. To keep the user out of a cold start: relaunch a
        ' fresh copy, mark it --recovered so it starts only once, and keep crash-loop guards:
        ' nothing when the app is already exiting, and no relaunch when a relaunched copy fails
        ' again within two minutes, so a persistent failure cannot spawn a storm of copies.
        Try
            ' Process age, e.g. a recovered copy failing after 90 seconds is not relaunched, but
            ' one failing after 3 minutes is.
            Dim age = Date.Now - Process.GetCurrentProcess().StartTime
            If AppController.Current IsNot Nothing AndAlso AppController.Current.IsExiting Then
                AppLog.Info("Not starting again: the app was closing.")
            ElseIf _recovered AndAlso age.TotalMinutes <= 2 Then
                AppLog.Info("Not starting again: the restarted copy had the same problem.")
            Else
                ' "--restart" makes the new copy wait up to 15 seconds for this dying process's
                ' mutex, which is abandoned rather than released.
                Process.Start(New ProcessStartInfo(AppInfo.ExecutablePath, "--restart --recovered") With {.UseShellExecute = False})
                AppLog.Info("Starting a new copy.")
            End If
        Catch ex As Exception
            ' Never let a failed restart crash again on the way down.
        End Try
    End Sub

    ''' <summary>
    ''' <para>Applies the chosen appearance: an accessibility high-contrast setting wins, then
    ''' the saved preference; "Follow system" tracks the Windows app mode.</para>
    ''' </summary>
    Private Sub ApplyAppearance()
        Try
            ' High contrast forces Classic so a dark setting can't override the system's
            ' accessibility colours.
            If SystemInformation.HighContrast Then
                ColorMode.SetColorMode(SystemColorMode.Classic)
                Return
            End If
            Select Case Settings.Appearance
                Case AppearanceMode.Light
                    ColorMode.SetColorMode(SystemColorMode.Classic)
                Case AppearanceMode.Dark
                    ColorMode.SetColorMode(SystemColorMode.Dark)
                Case Else ' Follow system
                    ColorMode.SetColorMode(SystemColorMode.System)
            End Select
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>
    ''' <para>Records an unexpected error without ending the app. One error at a time; a second
    ''' one raised while reporting is not reported again (guards against an error handler
    ''' failing inside itself).</para>
    ''' </summary>
    Public Sub ReportError(ex As Exception)
        ' Setting the flag first means an error raised while reporting returns here at once.
        If ex Is Nothing OrElse _reporting Then Return
        _reporting = True
        Try
            AppLog.Error(ex, Nothing)
            ' At most one "problem" notification every 15 minutes, otherwise a run of
            ' them (e.g. before the app shuts down) crowds the screen.
            If (Date.UtcNow - _lastNoticeAt).TotalMinutes >= 15 Then
                ' Stamped before posting, so a Post that throws still counts toward the 15
                ' minutes.
                _lastNoticeAt = Date.UtcNow
                Notifier.Post(AppInfo.ProductName & " carried on after a problem",
                              "Something didn’t work as expected. The details were saved in the log " &
                              "(Help > Open the Log Folder).", False)
            End If
        Catch
            ' Never let error reporting make things worse.
        Finally
            _reporting = False
        End Try
    End Sub

End Module
