' Runs the program as a message-loop context with no main form. The constructor wires everything
' up in order: it creates the hidden host window, initializes the stores, starts the catalog, adds
' the tray icon and hooks settings changes, and then either acts on the command line or welcomes a
' plain start. Clicks on the tray or taskbar, the hotkey, and commands from a second copy all
' arrive at ShowAppsMenu, ShowCommandsMenu or the Show… methods. Those methods reuse one open menu
' and one of each form through the fields below. ExitApp shuts everything down once and ends the
' loop.
Partial Public Class AppController
    Inherits ApplicationContext

    ''' <summary>
    ''' Where a menu request came from. PopUp uses it to pick the drop direction, ShowAppsMenu uses
    ''' it for the taskbar reopen check, and a Keyboard origin is passed on to AfterShown.
    ''' </summary>
    Public Enum MenuOrigin
        Tray
        Taskbar
        Cursor
        Keyboard
    End Enum

    ''' <summary>
    ''' Set as the first step of the constructor, so anything created afterwards can reach this
    ''' instance.
    ''' </summary>
    Public Shared Property Current As AppController

    ''' <summary>
    ''' WithEvents lets Tray_MouseUp attach to the icon through its Handles clause.
    ''' </summary>
    Private WithEvents _tray As NotifyIcon
    Private ReadOnly _host As HostWindow
    ''' <summary>
    ''' Not Nothing only while an apps menu is showing; ShowAppsMenu uses it to toggle the menu shut
    ''' on a second request.
    ''' </summary>
    Private _openMenu As AppsMenu
    ' When a click on the taskbar button closes the menu, ignore the reopen
    ' that the same click triggers.
    Private _menuClosedAt As DateTime = DateTime.MinValue
    ''' <summary>
    ''' This field and the next two hold the single window of each kind; a disposed form is replaced
    ''' on the next Show… call.
    ''' </summary>
    Private _manager As ManagerForm
    Private _settings As SettingsForm
    Private _about As AboutForm
    ''' <summary>
    ''' Set once by ExitApp so that repeated or nested exit requests return at once.
    ''' </summary>
    Private _exiting As Boolean

    Public Sub New(args As String())
        Current = Me

        _host = New HostWindow(Me)
        ' Reading Handle forces the host window to be created now; the BeginInvoke calls below
        ' need a handle to post to.
        Dim startupHandle = _host.Handle

        LibraryStore.Initialize()
        IconProvider.Initialize()
        Notifier.Initialize()
        Launcher.Initialize()

        ' Start cataloguing before anything else does — the tray icon, the
        ' settings form, the manager — so their apps menus open filled in.
        AppCatalog.Start()

        ' This repair, the jump list and the command server run only when AppInfo.IsTheApp is
        ' true.
        If AppInfo.IsTheApp Then StartupRegistration.RepairPath()

        _tray = New NotifyIcon With {.Text = AppInfo.ProductName, .Icon = TrayIcon()}

        ' Each settings change re-applies the run location and the hotkey through
        ' OnSettingsChanged.
        AddHandler Settings.Changed, AddressOf OnSettingsChanged
        AddHandler AppCatalog.Changed,
            Sub()
                NewApps.OnCatalogChanged()
                PrewarmIcons()
            End Sub

        ApplyRunLocation()
        ApplyHotKey()

        If AppInfo.IsTheApp Then _host.BeginInvoke(Sub() JumpList.Update())

        UserFolders.RefreshPlaces()

        ' Only the real app takes commands from a second copy.
        If AppInfo.IsTheApp Then InstanceChannel.StartServer(AddressOf HandleCommand)

        ' Startup and restart launches skip both the command handling and the welcome. Other
        ' arguments go to HandleCommand, and no arguments at all gets the welcome. Both are
        ' posted, so they run once the message loop is going.
        Dim startupOrRestart = args.Any(Function(a) a.Equals("--startup", StringComparison.OrdinalIgnoreCase) OrElse
                                                    a.Equals("--restart", StringComparison.OrdinalIgnoreCase))
        If args.Length > 0 AndAlso Not startupOrRestart Then
            _host.BeginInvoke(Sub() HandleCommand(args))
        ElseIf Not startupOrRestart Then
            ' A plain start welcomes the user and offers to start with Windows.
            _host.BeginInvoke(New MethodInvoker(AddressOf FirstRunWelcome))
        End If

        ' Shortly after startup, check for and offer updates, later quietly
        ' every hour.
        StartUpdateChecks(args.Any(Function(a) a.Equals("--updated", StringComparison.OrdinalIgnoreCase)))
    End Sub

    ''' <summary>
    ''' Runs the after-start update step at once. The timer's first tick comes after 120000 ms (2
    ''' minutes); that tick changes the interval to 3600000 ms (1 hour) for every later check.
    ''' </summary>
    Private Sub StartUpdateChecks(updated As Boolean)
        Try
            UpdateUi.AfterStart(updated)
            Dim timer As New Timer With {.Interval = 120000}
            AddHandler timer.Tick,
                Sub()
                    timer.Interval = 3600000
                    UpdateUi.CheckInBackground()
                End Sub
            timer.Start()
        Catch ex As Exception
            AppLog.Caught(ex, "StartUpdateChecks")
        End Try
    End Sub

    Private Shared Function TrayIcon() As Icon
        Return AppInfo.AppIcon(SystemInformation.SmallIconSize.Width)
    End Function

    ''' <summary>
    ''' Takes the first argument beginning with "--", lowercased, or "--menu" if there is none. For
    ''' example {"--Settings"} opens Settings, while {"file"} or any unrecognized option falls
    ''' through and opens the apps menu at the cursor.
    ''' </summary>
    Public Sub HandleCommand(args As String())
        Dim [option] = If(args.FirstOrDefault(Function(a) a.StartsWith("--")), "--menu").ToLowerInvariant()

        Select Case [option]
            Case "--manage"
                ShowManager()
                Return
            Case "--settings"
                ShowSettings()
                Return
            Case "--about"
                ShowAbout()
                Return
            Case "--exit"
                ExitApp()
                Return
            Case "--startup", "--restart"
                ' Used only when the app starts; nothing to do here.
                Return
        End Select

        ShowAppsMenu(MenuOrigin.Cursor)
    End Sub

    ''' <summary>
    ''' OfferedStartup is set before anything is shown, so the welcome and the question come only
    ''' once, whatever the answer. Choosing No leaves startup registration untouched.
    ''' </summary>
    Private Sub FirstRunWelcome()
        If Settings.OfferedStartup Then Return
        Settings.OfferedStartup = True
        Dim where = If(Settings.RunLocation = RunLocation.Taskbar, "on the taskbar", "in the notification area (system tray)")
        Notifier.Post($"{AppInfo.ProductName} is running", $"Its icon is {where}. Click it for your apps; right-click it for Manage Menu and Settings.", False)
        If MessageBox.Show($"Do you want {AppInfo.ProductName} to start automatically when you sign in to Windows?" & Environment.NewLine & Environment.NewLine &
                           "You can change this later in Settings.",
                           AppInfo.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes _
            Then StartupRegistration.SetEnabled(True)
    End Sub

    ''' <summary>
    ''' With Both, the tray icon and the taskbar button are shown together.
    ''' </summary>
    Private Sub ApplyRunLocation()
        Dim location = Settings.RunLocation
        _tray.Visible = (location = RunLocation.NotificationArea OrElse location = RunLocation.Both)
        _host.ShowOnTaskbar(location = RunLocation.Taskbar OrElse location = RunLocation.Both)
    End Sub

    Private Sub ApplyHotKey()
        ' Unregistering first lets a changed key combination be registered cleanly each time
        ' settings change. A disabled hotkey stays unregistered.
        _host.UnregisterMenuHotKey()
        If Not Settings.HotKeyEnabled Then Return
        If Not _host.RegisterMenuHotKey(Settings.HotKeyModifiers, Settings.HotKeyKey) Then
            Notifier.Post("The keyboard shortcut isn’t available",
                $"{HotKeyText(Settings.HotKeyModifiers, Settings.HotKeyKey)} is already used by another app. Choose a different one in Settings.",
                True)
        End If
    End Sub

    ''' <summary>
    ''' Builds the label in the fixed order Ctrl, Windows, Alt, Shift, then the key. For example
    ''' modifiers &amp;H2 Or &amp;H4 with Keys.Space gives "Ctrl+Shift+Space".
    ''' </summary>
    Public Shared Function HotKeyText(modifiers As Integer, key As Keys) As String
        Dim parts As New List(Of String)
        If (modifiers And &H2) <> 0 Then parts.Add("Ctrl")
        If (modifiers And &H8) <> 0 Then parts.Add("Windows")
        If (modifiers And &H1) <> 0 Then parts.Add("Alt")
        If (modifiers And &H4) <> 0 Then parts.Add("Shift")
        parts.Add(KeyName(key))
        Return String.Join("+", parts)
    End Function

    Public Shared Function KeyName(key As Keys) As String
        Select Case key
            Case Keys.Space
                Return "Space"
            Case Keys.D0 To Keys.D9
                ' The offset from D0 turns into a digit character: Keys.D7 − Keys.D0 = 7, and '0'
                ' + 7 gives "7".
                Return ChrW(AscW("0"c) + (key - Keys.D0)).ToString()
            Case Keys.Oemtilde
                Return "`"
            Case Else
                Return key.ToString()
        End Select
    End Function

    Private Sub OnSettingsChanged(sender As Object, e As EventArgs)
        ApplyRunLocation()
        ApplyHotKey()
    End Sub

    ''' <summary>
    ''' Only left and right buttons act. The left button follows the TrayClick setting, and other
    ''' buttons are ignored.
    ''' </summary>
    Private Sub Tray_MouseUp(sender As Object, e As MouseEventArgs) Handles _tray.MouseUp
        If e.Button = MouseButtons.Left Then
            If Settings.TrayClick = TrayClickAction.OpenManager Then
                ShowManager()
            Else
                ShowAppsMenu(MenuOrigin.Tray)
            End If
        ElseIf e.Button = MouseButtons.Right Then
            ShowCommandsMenu()
        End If
    End Sub

    ''' <summary>Start reading every icon the current apps need, in the background.</summary>
    Private Sub PrewarmIcons()
        Try
            If Not Settings.ShowMenuIcons Then Return
            ' Library items first, then every catalogued app.
            Dim pixels = Math.Max(16, Settings.MenuIconSize * _host.DeviceDpi \ 96)
            Dim sources = LibraryStore.Library.Root.AllItems() _
                .Select(Function(i) IconSource.ForItem(i)) _
                .Concat(AppCatalog.AllAppsSorted().Select(Function(a) a.Icon)) _
                .ToList()
            IconProvider.Prewarm(sources, pixels)
        Catch ex As Exception
            AppLog.Caught(ex, "PrewarmIcons")
        End Try
    End Sub

    ''' <summary>
    ''' Acts as a toggle: a request while a menu is open closes that menu instead of opening
    ''' another. _menuClosedAt starts at DateTime.MinValue, so the first taskbar click is never
    ''' blocked by the 350 ms window.
    ''' </summary>
    Public Sub ShowAppsMenu(origin As MenuOrigin)
        If _openMenu IsNot Nothing Then
            _openMenu.Close()
            Return
        End If
        ' A taskbar click that has just closed the menu must not reopen it.
        If origin = MenuOrigin.Taskbar AndAlso
           (DateTime.UtcNow - _menuClosedAt).TotalMilliseconds < 350 _
            Then Return

        ' Holding Shift when the menu opens shows hidden items.
        Dim showHidden = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        ' The menu is treated as a taskbar menu only when the setting is exactly Taskbar and the
        ' request did not come from the tray.
        Dim taskbarContext = Settings.RunLocation = RunLocation.Taskbar AndAlso origin <> MenuOrigin.Tray
        Dim menu As New AppsMenu(Me, showHidden, taskbarContext, Cursor.Position)
        _openMenu = menu
        AddHandler menu.Strip.Closed,
            Sub()
                _menuClosedAt = DateTime.UtcNow
                ' A newer menu may already own the field, so it is cleared only if it still points
                ' at this menu. Disposal is posted rather than done inside the strip's own Closed
                ' event.
                If _openMenu Is menu Then _openMenu = Nothing
                _host.BeginInvoke(Sub() menu.Dispose())
            End Sub
        Try
            PopUp(menu.Strip, origin)
            menu.AfterShown(origin = MenuOrigin.Keyboard)
            ' Bring the catalog up to date now that the menu is open.
            AppCatalog.RefreshIfOlderThan(15)
        Catch ex As Exception
            AppLog.Error(ex, "Showing the menu")
            ' If the strip did become visible, its Closed handler will clear the field and dispose
            ' it. Disposing here covers only a menu that never appeared.
            If _openMenu Is menu AndAlso Not menu.Strip.Visible Then
                _openMenu = Nothing
                menu.Dispose()
            End If
        End Try
    End Sub

    Public Sub ShowCommandsMenu()
        Dim strip = BuildCommandsMenu()
        ' Disposal waits until after the Closed event. The font is read before the strip is
        ' disposed, because the strip's items are unreachable afterwards.
        AddHandler strip.Closed, Sub() _host.BeginInvoke(Sub()
                                                             ' The strip leaves its first item's bold font to be disposed here.
                                                             Dim bold = strip.Items(0).Font
                                                             strip.Dispose()
                                                             bold.Dispose()
                                                         End Sub)
        PopUp(strip, MenuOrigin.Tray)
    End Sub

    ''' <summary>
    ''' Builds a fresh strip on each call. Both callers own the result and must also dispose the
    ''' bold font on its first item.
    ''' </summary>
    Private Function BuildCommandsMenu() As ContextMenuStrip
        Dim strip As New ContextMenuStrip() With {.RenderMode = ToolStripRenderMode.ManagerRenderMode,
                                                  .ShowImageMargin = False}
        ' The reopen is posted so it runs after this click has finished being handled.
        Dim openMenu = strip.Items.Add("&Open the Menu", Nothing, Sub() _host.BeginInvoke(Sub() ShowAppsMenu(MenuOrigin.Cursor)))
        ' This bold font belongs to the item. ShowCommandsMenu and AddCommandsSubmenu dispose it
        ' with the item.
        openMenu.Font = New Font(openMenu.Font, FontStyle.Bold)
        strip.Items.Add("&Manage Menu…", Nothing, Sub() ShowManager())
        strip.Items.Add("&Settings…", Nothing, AddressOf ShowSettings)
        Dim newVersion = UpdateUi.Available
        If newVersion IsNot Nothing Then
            ' Added only while UpdateUi.Available returns a version. ToString(3) shows
            ' major.minor.build, for example 2.4.1.
            strip.Items.Add($"&Install Version {newVersion.Version.ToString(3)}…", Nothing,
                Sub() _host.BeginInvoke(Sub() UpdateUi.ShowOffer(newVersion, Nothing))) _
                .ToolTipText = "A newer version is available. See what’s new and install it."
        End If
        strip.Items.Add(New ToolStripSeparator())
        Dim help As New ToolStripMenuItem("&Help")
        help.DropDownItems.AddRange(HelpMenu.Items(Nothing, False))
        strip.Items.Add(help)
        strip.Items.Add("&About " & AppInfo.ProductName, Nothing, AddressOf ShowAbout)
        strip.Items.Add(New ToolStripSeparator())
        strip.Items.Add("E&xit", Nothing, AddressOf ExitApp)
        Return strip
    End Function

    ''' <summary>
    ''' Add this program’s own commands to a menu strip, as a submenu that
    ''' takes up no more room than one item.
    ''' </summary>
    Public Sub AddCommandsSubmenu(strip As ContextMenuStrip)
        ' The submenu reuses BuildCommandsMenu in full and then removes its first item.
        Dim submenu As New ToolStripMenuItem(AppInfo.ProductName)
        submenu.DropDown = BuildCommandsMenu()
        ' Drop the “Open the Menu” item at the top of the submenu.
        Dim header = submenu.DropDown.Items(0)
        submenu.DropDown.Items.RemoveAt(0)
        ' The removed item's bold font is disposed separately, as ShowCommandsMenu does for its
        ' strip.
        header.Font?.Dispose()
        header.Dispose()
        strip.Items.Add(New ToolStripSeparator())
        strip.Items.Add(submenu)
    End Sub

    Public Sub PopUp(strip As ContextMenuStrip, origin As MenuOrigin)
        ' The host window is brought to the foreground before showing, so the strip opens from the
        ' active window.
        NativeMethods.SetForegroundWindow(_host.Handle)

        Dim location = Cursor.Position
        Dim direction = ToolStripDropDownDirection.Default
        ' Only tray and taskbar menus are aimed away from the taskbar; cursor and keyboard menus
        ' keep the default direction. At the top edge (1) the menu opens downward. At left (0) it
        ' goes up and to the right, at right (2) up and to the left. At the bottom, or when the
        ' edge is unknown, it goes up: leftward for the tray and rightward for the taskbar.
        Dim edge = TaskbarEdge()
        If origin = MenuOrigin.Tray OrElse origin = MenuOrigin.Taskbar Then
            Select Case edge
                Case 1
                    direction = If(origin = MenuOrigin.Tray, ToolStripDropDownDirection.BelowLeft, ToolStripDropDownDirection.BelowRight)
                Case 0
                    direction = ToolStripDropDownDirection.AboveRight
                Case 2
                    direction = ToolStripDropDownDirection.AboveLeft
                Case Else
                    direction = If(origin = MenuOrigin.Tray, ToolStripDropDownDirection.AboveLeft, ToolStripDropDownDirection.AboveRight)
            End Select
        End If
        strip.Show(location, direction)
    End Sub

    ''' <summary>The screen edge the taskbar sits on: 0 left, 1 top, 2 right, 3 bottom.</summary>
    Private Shared Function TaskbarEdge() As Integer
        ' ABM_GETTASKBARPOS = 5. Without an answer the taskbar is taken to be at the bottom.
        Dim data As New NativeMethods.APPBARDATA With {.cbSize = CUInt(Runtime.InteropServices.Marshal.SizeOf(GetType(NativeMethods.APPBARDATA)))}
        If NativeMethods.SHAppBarMessage(5, data) = IntPtr.Zero Then Return 3
        Return CInt(data.uEdge)
    End Function

    ''' <summary>
    ''' Keeps one manager window, creating it only when missing or disposed. An existing one is
    ''' restored from minimized and re-shown. Reveal is called only when a folder or item was asked
    ''' for.
    ''' </summary>
    Public Sub ShowManager(Optional selectFolder As Guid? = Nothing, Optional selectItem As Guid? = Nothing)
        If _manager Is Nothing OrElse _manager.IsDisposed Then
            _manager = New ManagerForm()
            _manager.Show()
        Else
            If _manager.WindowState = FormWindowState.Minimized Then
                _manager.WindowState = FormWindowState.Normal
            End If
            _manager.Show()
        End If
        _manager.Activate()
        ' Point at the folder or item asked for.
        If selectFolder.HasValue OrElse selectItem.HasValue Then
            _manager.Reveal(selectFolder, selectItem)
        End If
    End Sub

    ''' <summary>
    ''' Show is called only for a new form; an existing form is restored if minimized and then
    ''' activated.
    ''' </summary>
    Public Sub ShowSettings()
        If _settings Is Nothing OrElse _settings.IsDisposed Then
            _settings = New SettingsForm()
            _settings.Show()
        End If
        If _settings.WindowState = FormWindowState.Minimized Then _settings.WindowState = FormWindowState.Normal
        _settings.Activate()
    End Sub

    Public Sub ShowAbout()
        If _about Is Nothing OrElse _about.IsDisposed Then
            _about = New AboutForm()
            _about.Show()
        End If
        _about.Activate()
    End Sub

    ''' <summary>
    ''' Ask whether to keep running in the system tray or quit, or follow
    ''' the remembered choice if there is one.
    ''' </summary>
    Public Function AskKeepRunningOrQuit(owner As IWin32Window, fromTaskbar As Boolean) As DialogResult
        ' Results: Abort means quit, Retry means keep running, Cancel means the dialog was
        ' dismissed. A remembered choice returns at once without showing anything.
        Select Case Settings.OnClose
            Case CloseChoice.Quit : Return DialogResult.Abort
            Case CloseChoice.KeepRunning : Return DialogResult.Retry
        End Select
        Dim page As New TaskDialogPage() With {
            .Caption = AppInfo.ProductName,
            .Heading = $"Keep {AppInfo.ProductName} running?",
            .Text = "In the system tray it stays out of the way, and your apps menu is one click away." &
                    If(fromTaskbar, " The taskbar button goes away.", ""),
            .Icon = TaskDialogIcon.Information,
            .AllowCancel = True,
            .Verification = New TaskDialogVerificationCheckBox("Remember my choice", False)
        }
        Dim keepButton As New TaskDialogCommandLinkButton(
            "Run in the System Tray", "Keep the app running in the notification area.", True, True)
        Dim quitButton As New TaskDialogCommandLinkButton(
            "Close and Quit", $"Exit {AppInfo.ProductName} completely.", True, True)
        page.Buttons.Add(keepButton)
        page.Buttons.Add(quitButton)
        page.Buttons.Add(TaskDialogButton.Cancel)
        ' Without an owner, the dialog is shown with no parent window.
        Dim answer = If(owner Is Nothing,
                        TaskDialog.ShowDialog(page, TaskDialogStartupLocation.CenterOwner),
                        TaskDialog.ShowDialog(owner, page, TaskDialogStartupLocation.CenterOwner))
        If answer Is keepButton Then
            ' The choice is saved only when "Remember my choice" is ticked. A cancel is never
            ' saved.
            If page.Verification.Checked Then Settings.OnClose = CloseChoice.KeepRunning
            Return DialogResult.Retry
        ElseIf answer Is quitButton Then
            If page.Verification.Checked Then Settings.OnClose = CloseChoice.Quit
            Return DialogResult.Abort
        End If
        Return DialogResult.Cancel
    End Function

    ''' <summary>
    ''' The taskbar button was closed: keep running or quit, asking first
    ''' if there is no choice remembered.
    ''' </summary>
    Public Sub TaskbarCloseRequested()
        ' Cancel does nothing. Keep running moves the app to the notification area; RaiseChanged
        ' is called because setting the property alone applies nothing here.
        Select Case AskKeepRunningOrQuit(Nothing, True)
            Case DialogResult.Abort
                ExitApp()
            Case DialogResult.Retry
                If Settings.RunLocation <> RunLocation.NotificationArea Then
                    Settings.RunLocation = RunLocation.NotificationArea
                    Settings.RaiseChanged()
                End If
        End Select
    End Sub

    Public Sub ExitApp()
        If _exiting Then Return
        _exiting = True

        Try
            ' A failed flush is logged and the exit carries on.
            LibraryStore.Flush()
        Catch ex As Exception
            AppLog.Caught(ex, "ExitApp")
        End Try
        IconProvider.SaveCache()

        ' The open forms are copied first, because closing a form changes Application.OpenForms
        ' while it is being looped over. The host is skipped here and closed last.
        For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
            If openForm Is _host Then Continue For
            Try
                ' CloseWithoutAsking closes the manager without its question, so it doesn't stop
                ' the exit; the Close after it then finds the window closed.
                If TypeOf openForm Is ManagerForm Then CType(openForm, ManagerForm).CloseWithoutAsking()
                openForm.Close()
            Catch ex As Exception
                AppLog.Caught(ex, "ExitApp")
            End Try
        Next

        ' Background cataloguing, the tray icon and the hotkey are all released before the host
        ' closes. ExitThread then ends the context's message loop.
        AppCatalog.Stop()
        _tray.Visible = False
        _tray.Dispose()
        _host.UnregisterMenuHotKey()
        _host.CloseForExit()
        ExitThread()
    End Sub

    Public Sub Restart(Optional extra As String = "")
        Try
            ' The arguments are "--restart" plus any extra text, trimmed: an empty extra gives
            ' just "--restart". The new copy therefore skips the welcome and command handling.
            Process.Start(New ProcessStartInfo(AppInfo.ExecutablePath, ("--restart " & extra).Trim()) With {.UseShellExecute = False})
        Catch ex As Exception
            AppLog.Caught(ex, "Restart")
            MessageBox.Show("The app couldn’t restart itself. Start it again from the Start menu." & Environment.NewLine & ex.Message,
                            AppInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
        ' The current copy exits even when starting the new one failed; in that case the user has
        ' been told to start it by hand.
        ExitApp()
    End Sub

    ''' <summary>
    ''' Lets other code tell that shutdown has begun.
    ''' </summary>
    Public ReadOnly Property IsExiting As Boolean
        Get
            Return _exiting
        End Get
    End Property
End Class
