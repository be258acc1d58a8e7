Imports System.Drawing.Imaging
Imports System.IO
Imports Microsoft.Win32
Imports Windows.Data.Xml.Dom
Imports Windows.UI.Notifications

''' <summary>
''' A thin toast client for a portable, unpackaged WinForms app. Toasts show
''' under the app's own name and icon once the app identifier (AUMID) is
''' registered in the per-user (HKCU) hive. Everything here is best-effort:
''' on a system that can't toast, or when the user has turned notifications
''' off, callers either get a "no" or, for some messages, an ordinary dialog.
''' </summary>
Public NotInheritable Class Notifier

    ''' <summary>
    ''' Shared members only; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ' The AUMID is written under the per-user hive and needs no elevation.
    Private Const AppUserModelId As String = "Wellatec.LaunchFromSystray"

    ' The UI thread's context, captured at start-up; handlers attached to
    ' toast events run on a thread-pool thread, so anything that touches the
    ' tray icon, the menu or the manager marshals through here.
    Private Shared _ui As System.Threading.SynchronizationContext

    ''' <summary>
    ''' Call once at start-up, on the UI thread.
    ''' </summary>
    Public Shared Sub Initialize()
        ' Must run on the UI thread; anywhere else Current is usually Nothing, and toast
        ' actions are then ignored.
        _ui = System.Threading.SynchronizationContext.Current

        Try
            ' A failed registration is only logged. Toasts are still attempted later, though
            ' they may not carry the app's name and icon.
            RegisterAppUserModelId()
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes (or repairs) the per-user AUMID registration: its display name,
    ''' its visibility in Settings and a .png copy of the app icon.
    ''' </summary>
    Private Shared Sub RegisterAppUserModelId()
        Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\AppUserModelId\{AppUserModelId}", True)
            key.SetValue("DisplayName", AppInfo.ProductName, RegistryValueKind.String)
            key.SetValue("ShowInSettings", 1, RegistryValueKind.DWord)

            ' Write the icon as a .png once and register that file.
            Try
                Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Wellatec", "Launch From Systray")
                Directory.CreateDirectory(folder)
                Dim pngPath = Path.Combine(folder, "AppIcon.png")
                ' The file is written only when missing, so an existing AppIcon.png is never
                ' replaced.
                If Not File.Exists(pngPath) Then
                    Using bmp = AppInfo.AppBitmap(256)
                        File.WriteAllBytes(pngPath, IconTools.ToPng(bmp))
                    End Using
                End If
                ' If creating or writing the file throws, IconUri is left as it was.
                ' DisplayName and ShowInSettings are already written at that point.
                key.SetValue("IconUri", pngPath, RegistryValueKind.String)
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
        End Using
    End Sub

    ''' <summary>True when the OS will actually show a toast for this app.</summary>
    Private Shared ReadOnly Property CanToast As Boolean
        Get
            ' The user's own switch is checked first, so the WinRT notifier isn't even created
            ' while notifications are off in the app.
            If Not Settings.ShowNotifications Then Return False
            Try
                Return ToastHost.Enabled()
            Catch ex As Exception
                AppLog.Caught(ex)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>Escapes text for an XML text node or attribute.</summary>
    Private Shared Function XmlEscape(text As String) As String
        ' Escape covers the five XML special characters, so the result fits text nodes and
        ' quoted attributes alike: a<b becomes a&lt;b. A null title or body becomes an empty
        ' string.
        Return Security.SecurityElement.Escape(If(text, String.Empty))
    End Function

    ''' <summary>
    ''' Builds and shows a toast from XML; <paramref name="onAction"/> is
    ''' invoked on the UI thread with the activation's arguments (empty when
    ''' the toast body itself is clicked). Returns False if the toast couldn't
    ''' be shown.
    ''' </summary>
    Private Shared Function Show(xml As String, onAction As Action(Of String)) As Boolean
        Try
            Return ToastHost.Show(xml, Sub(arguments)
                                           If onAction IsNot Nothing Then
                                               ' With no captured UI context the activation is
                                               ' dropped. Exceptions from onAction go to
                                               ' Program.ReportError through SafeRun, not back to
                                               ' Windows.
                                               _ui?.Post(Sub(state) SafeRun(Sub() onAction.Invoke(arguments)), Nothing)
                                           End If
                                       End Sub)
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------ '
    '  Core post/safe-run machinery (serialised onto the UI thread).
    ' ------------------------------------------------------------------ '

    ''' <summary>
    ''' Shows a toast for something worth hearing about — it only appears if
    ''' the user has notifications turned on; with <paramref name="important"/>
    ''' the body is shown as a dialog instead when the toast can't be shown,
    ''' so the notice is never lost.
    ''' </summary>
    Public Shared Sub Post(title As String, body As String, Optional important As Boolean = False)
        RunOnUi(Sub()
                    ' Show is reached only when CanToast is True. A False from either one
                    ' leads to the dialog, but only for important notices.
                    If CanToast AndAlso Show($"<toast><visual><binding template=""ToastGeneric""><text>{XmlEscape(title)}</text><text>{XmlEscape(body)}</text></binding></visual></toast>", Nothing) Then Return
                    ' Caption example: title "Saved" gives "Saved – " followed by the product
                    ' name.
                    If important Then MessageBox.Show(body, $"{title} – {AppInfo.ProductName}", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Sub)
    End Sub

    ''' <summary>Runs <paramref name="work"/> on the UI thread; an exception it
    ''' throws is passed to Program.ReportError.</summary>
    Private Shared Sub RunOnUi(work As Action)
        ' Already on the UI thread, or no context captured: the work runs inline and has
        ' finished when this returns. Otherwise it is queued and the caller returns at once.
        If _ui Is Nothing OrElse Threading.SynchronizationContext.Current Is _ui Then
            SafeRun(work)
        Else
            _ui.Post(Sub(a) SafeRun(work), Nothing)
        End If
    End Sub

    Private Shared Sub SafeRun(work As Action)
        Try
            work.Invoke()
        Catch ex As Exception
            Program.ReportError(ex)
        End Try
    End Sub

    ''' <summary>A catalog app was installed; offers to add it to the menu or
    ''' a folder. Both are toast actions; nothing is shown when toasts are
    ''' unavailable.</summary>
    Public Shared Sub PostNewApp(app As CatalogApp)
        ' Only the key is captured, read at call time, for the later toast action.
        Dim appKey = app.Key
        Dim title = $"""{app.Name}"" was installed"
        RunOnUi(Sub()
                    If CanToast Then
                        Dim xml = $"<toast><visual><binding template=""ToastGeneric""><text>{XmlEscape(title)}</text>" &
                              $"<text>{XmlEscape($"Add it to your {AppInfo.ProductName} menu?")}</text></binding></visual>" &
                              "<actions><action content=""Add to Menu"" arguments=""add"" activationType=""foreground""/>" &
                              "<action content=""Add to a Folder…"" arguments=""folder"" activationType=""foreground""/></actions></toast>"
                        ' A body click passes an empty argument and matches neither action, so
                        ' nothing is added.
                        Show(xml, Sub(arg)
                                      If arg = "add" Then NewApps.AddToMenu(appKey)
                                      If arg = "folder" Then NewApps.AddToFolder(appKey)
                                  End Sub)
                    End If
                End Sub)
    End Sub

    ''' <summary>More than one catalog app was installed at once; one combined
    ''' toast to keep the notification area from spamming.</summary>
    Public Shared Sub PostNewApps(count As Integer)
        RunOnUi(Sub()
                    If CanToast Then
                        Dim xml = $"<toast><visual><binding template=""ToastGeneric""><text>{XmlEscape($"{count} new apps were installed")}</text>" &
                              $"<text>{XmlEscape("Add the ones you want to your menu in Manage Menu, with Add Installed Apps.")}</text></binding></visual>" &
                              "<actions><action content=""Open Manage Menu"" arguments=""manage"" activationType=""foreground""/></actions></toast>"
                        ' Every activation opens the manager, including a click on the toast
                        ' body.
                        Show(xml, Sub(arg) AppController.Current?.ShowManager(Nothing, Nothing))
                    End If
                End Sub)
    End Sub

    ''' <summary>A newer version was noticed; one toast, no modal window. Any
    ''' activation of the toast calls <paramref name="onOpen"/>.</summary>
    Public Shared Sub PostUpdateAvailable(version As String, onOpen As Action)
        RunOnUi(Sub()
                    Dim xml = $"<toast><visual><binding template=""ToastGeneric""><text>{XmlEscape($"{AppInfo.ProductName} {version} is available")}</text>" &
                              $"<text>{XmlEscape("A newer version is ready to install. Your menu and settings stay as they are.")}</text></binding></visual>" &
                              "<actions><action content=""See What’s New…"" arguments=""update"" activationType=""foreground""/></actions></toast>"
                    ' There is no fallback here: with toasts unavailable the update notice is
                    ' not shown at all.
                    If CanToast Then Show(xml, Sub(arg) onOpen.Invoke())
                End Sub)
    End Sub

    ''' <summary>An item is expected to open but can't — it's missing, or its
    ''' drive / network location is unreachable. <paramref name="reason"/>, if
    ''' given, is an actual launch error, which overrides the state-derived
    ''' message. One toast, with actions to locate the item or remove it from
    ''' the menu; if the toast can't be shown, an ordinary dialog with the
    ''' same choices is the fallback.</summary>
    Public Shared Sub PostItemProblem(item As LibraryItem, state As PathState, Optional reason As String = Nothing)
        ' The id is captured rather than the item, so the action works on whatever the library
        ' holds at click time.
        Dim itemId = item.Id
        Dim title As String
        Dim message As String
        ' A launch reason takes precedence over the state. Any state other than Unavailable
        ' gets the "can't be found" wording.
        If reason IsNot Nothing Then
            title = $"""{item.DisplayName}"" couldn’t open"
            ' The reason is followed by a space and another sentence, so it should end with
            ' its own punctuation.
            message = $"{reason} Locate it, or remove it from the menu."
        ElseIf state = PathState.Unavailable Then
            title = $"""{item.DisplayName}"" isn’t available"
            message = "Its drive or network location can’t be reached right now. Connect it and try again, locate the item, or remove it from the menu."
        Else
            title = $"""{item.DisplayName}"" can’t be found"
            message = "It may have been moved, renamed or deleted. Locate it, or remove it from the menu."
        End If

        RunOnUi(Sub()
                    Dim xml = $"<toast><visual><binding template=""ToastGeneric""><text>{XmlEscape(title)}</text>" &
                              $"<text>{XmlEscape(message)}</text></binding></visual>" &
                              "<actions><action content=""Locate…"" arguments=""locate"" activationType=""foreground""/>" &
                              "<action content=""Remove from Menu"" arguments=""remove"" activationType=""foreground""/></actions></toast>"
                    ' The dialog is shown whenever the toast isn't. That includes the user
                    ' having turned notifications off, so this notice is never silently lost.
                    If CanToast AndAlso Show(xml, Sub(arg) HandleItemAction(itemId, arg)) Then Return
                    Dim page As New TaskDialogPage() With {
                            .Caption = AppInfo.ProductName, .Heading = title, .Text = message,
                            .Icon = TaskDialogIcon.Warning, .AllowCancel = True}
                    Dim locate As New TaskDialogButton("Locate…", True, True)
                    Dim remove As New TaskDialogButton("Remove from Menu", True, True)
                    page.Buttons.Add(locate)
                    page.Buttons.Add(remove)
                    page.Buttons.Add(TaskDialogButton.Cancel)
                    ' Cancel or closing the dialog returns the Cancel button, which matches
                    ' neither choice.
                    Dim choice = TaskDialog.ShowDialog(page, TaskDialogStartupLocation.CenterScreen)
                    If choice Is locate Then HandleItemAction(itemId, "locate")
                    If choice Is remove Then HandleItemAction(itemId, "remove")
                End Sub)
    End Sub

    Private Shared Sub HandleItemAction(itemId As Guid, [action] As String)
        ' The item is looked up again by id because it may have been removed since the notice
        ' was raised. If it is gone, nothing happens.
        Dim item = LibraryStore.Library.Root.FindItem(itemId)
        If item Is Nothing Then Return
        Select Case [action]
            Case "locate" : Launcher.Locate(item, Nothing)
            Case "remove" : Launcher.RemoveFromMenu(itemId, False, Nothing)
            ' A click on the toast body arrives with an empty argument, which opens the item
            ' again.
            Case Else : Launcher.Open(item, False)
        End Select
    End Sub

    ''' <summary>
    ''' An installed-app catalog item is listed from the registry on every
    ''' read, so it can't be "marked" unavailable. <paramref name="reason"/> is
    ''' the launch error text when the shell, not the file system, rejected
    ''' the open (null when the executable is simply gone). When a reason is
    ''' given, the toast offers to hide the app from the menu.
    ''' </summary>
    Public Shared Sub PostInstalledAppProblem(app As CatalogApp, reason As String)
        Dim title = If(reason Is Nothing, $"""{app.Name}"" is no longer installed",
                       $"""{app.Name}"" couldn’t open")
        ' When a reason is given, it becomes the whole message.
        Dim message = If(reason, "It was removed from the menu. Install it again to see it here.")
        Dim appKey = app.Key
        RunOnUi(Sub()
                    Dim actions = If(reason Is Nothing, "",
                                     "<actions><action content=""Hide from Menu"" arguments=""hide"" activationType=""foreground""/></actions>")
                    Dim xml = $"<toast><visual><binding template=""ToastGeneric""><text>{XmlEscape(title)}</text>" &
                              $"<text>{XmlEscape(message)}</text></binding></visual>{actions}</toast>"
                    ' Only the toast offers Hide; the dialog fallback below has just OK.
                    If CanToast AndAlso Show(xml, Sub(arg)
                                                      If arg = "hide" Then
                                                          ' MarkChanged follows the edit so the store
                                                          ' registers that the library changed.
                                                          LibraryStore.Library.HiddenInstalledApps.Add(appKey)
                                                          LibraryStore.MarkChanged()
                                                      End If
                                                  End Sub) Then Return
                    MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Sub)
    End Sub

    ''' <summary>
    ''' Talks to the Windows toast API. Isolated so the rest of the code
    ''' reads as plain application logic.
    ''' </summary>
    Private NotInheritable Class ToastHost

        Private Shared _notifier As ToastNotifier
        ''' <summary>
        ''' _created is set before the attempt, so a failed CreateToastNotifier is not retried;
        ''' Nothing stays cached and every later Enabled or Show answers False.
        ''' </summary>
        Private Shared _created As Boolean
        ' Toasts handed to Windows, kept referenced until dismissed or failed;
        ' the oldest is dropped once there are more than 30.
        Private Shared ReadOnly Live As New List(Of ToastNotification)

        Private Shared Function Notifier() As ToastNotifier
            If Not _created Then
                _created = True
                Try
                    _notifier = ToastNotificationManager.CreateToastNotifier(AppUserModelId)
                Catch ex As Exception
                    AppLog.Caught(ex)
                    _notifier = Nothing
                End Try
            End If
            Return _notifier
        End Function

        Public Shared Function Enabled() As Boolean
            Dim toaster = Notifier()
            If toaster Is Nothing Then Return False
            Try
                ' Only Enabled counts; every disabled reason, such as per user, per app or by
                ' policy, yields False.
                Return toaster.Setting = NotificationSetting.Enabled
            Catch ex As Exception
                AppLog.Caught(ex)
                ' When the setting can't be read, the toast is still attempted; a failure
                ' while showing is caught in Notifier.Show, which returns False so callers can
                ' fall back.
                Return True
            End Try
        End Function

        ''' <summary>
        ''' Shows a toast from <paramref name="xml"/>. The activation handler
        ''' runs on a thread-pool thread; callers are expected to marshal any
        ''' UI onto the UI thread (see Notifier.Show). Returns False if there
        ''' is no notifier to show it with.
        ''' </summary>
        Public Shared Function Show(xml As String, onActivated As Action(Of String)) As Boolean
            Dim toaster = Notifier()
            If toaster Is Nothing Then Return False

            Dim doc As New XmlDocument()
            ' Malformed XML throws here. Notifier.Show catches it and returns False, which
            ' triggers the caller's fallback.
            doc.LoadXml(xml)
            Dim toast As New ToastNotification(doc)
            AddHandler toast.Activated, Sub(sender, args)
                                            ' Any other kind of activation argument counts as a
                                            ' body click and passes an empty string.
                                            Dim activated = TryCast(args, ToastActivatedEventArgs)
                                            onActivated?.Invoke(If(activated IsNot Nothing, activated.Arguments, ""))
                                        End Sub
            AddHandler toast.Dismissed, Sub(sender, args) Remove(toast)
            AddHandler toast.Failed, Sub(sender, args) Remove(toast)

            ' Dismissed and Failed fire off the UI thread, so every access to Live takes this
            ' lock.
            SyncLock Live
                ' The toast is added before toaster.Show so that a Dismissed or Failed event
                ' always finds it to remove.
                Live.Add(toast)
                ' The list never holds more than 30 toasts: adding the 31st drops the oldest.
                ' A later Remove for a dropped toast finds nothing and does nothing.
                If Live.Count > 30 Then Live.RemoveAt(0)
            End SyncLock

            toaster.Show(toast)
            Return True
        End Function

        Private Shared Sub Remove(toast As ToastNotification)
            SyncLock Live
                Live.Remove(toast)
            End SyncLock
        End Sub

    End Class

End Class
