Option Strict On
Option Explicit On

''' <summary>
''' Opens catalog apps, items, arbitrary files/URLs—and owns the friendly Locate flow.
''' Every launch runs off the UI thread, so we never freeze and the filesystem poll is
''' bounded.
''' For catalog/item launches a *nonexistent path* gets the polite toast and we
''' do NOT open Explorer's raw error—BUT the executable is probed (SafeIO.Probe), never
''' Windows' own resolver, so a path on a disconnected share just sits out the bounded
''' wait, then toasts; it's never handed to Explorer.
''' </summary>
Public NotInheritable Class Launcher

    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    Private Const ERROR_PATH_NOT_FOUND As Integer = 3
    Private Const ERROR_CANCELLED As Integer = 1223
    Private Const ERROR_NO_ASSOCIATION As Integer = 1155
    Private Shared _ui As System.Threading.SynchronizationContext

    Private Sub New()
    End Sub

    ' ---- Marshalling the outcome back to the UI thread ----------------------------

    ''' <summary>Capture the UI synchronization context—called once from the UI thread.</summary>
    Public Shared Sub Initialize()
        ' Stays Nothing if the calling thread has no synchronization context; OnUi then runs
        ' work inline on whichever thread calls it.
        _ui = System.Threading.SynchronizationContext.Current
    End Sub

    ''' <summary>Run <paramref name="work"/> on the UI thread, swallowing anything it throws
    ''' (the report is delivered this way from a background thread).</summary>
    Private Shared Sub OnUi(work As Action)
        If _ui Is Nothing Then
            work()
            Return
        End If
        Try
            ' Post returns immediately; work runs later on the UI thread, and its exceptions
            ' go to Program.ReportError instead of escaping the message loop.
            _ui.Post(
                Sub(unused)
                    Try : work() : Catch ex As Exception
                        Program.ReportError(ex) : End Try
                End Sub, Nothing)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>Start <paramref name="work"/> on a fresh background STA thread. Any unhandled
    ''' throw is reported on the UI thread.</summary>
    Private Shared Sub InBackground(work As Action)
        With New Threading.Thread(
            Sub()
                Try
                    work()
                Catch ex As Exception
                    ' Reports to the UI thread; the thread itself then ends normally.
                    OnUi(Sub() Program.ReportError(ex))
                End Try
            End Sub) With {.IsBackground = True, .Name = "Launch"}
            ' ShellExecute can load COM shell extensions, which expect an STA thread; the
            ' apartment must be set before Start or the call throws.
            .SetApartmentState(Threading.ApartmentState.STA)
            .Start()
        End With
    End Sub

    ''' <summary>Open a library item with correct working directory / "run as admin" handling,
    ''' off the UI thread.</summary>
    Public Shared Sub Open(item As LibraryItem, Optional asAdministrator As Boolean = False)
        If item Is Nothing Then Return
        ' The background work reads only this snapshot and the flag computed below, never the
        ' caller's item.
        Dim snapshot = item.Clone()
        Dim runElevated = asAdministrator OrElse item.RunAsAdministrator
        InBackground(
            Sub()
                Select Case snapshot.Kind
                    Case ItemKind.StoreApp
                        Dim failure = Execute("shell:AppsFolder\" & snapshot.Path, "", "", False)
                        ' A cancelled prompt (1223) stays silent; any other failure is
                        ' reported as Missing.
                        If failure IsNot Nothing AndAlso failure.NativeErrorCode <> ERROR_CANCELLED Then
                            OnUi(Sub() Notifier.PostItemProblem(snapshot, PathState.Missing,
                                "Windows couldn’t start the app. It may have been uninstalled."))
                        End If
                    Case ItemKind.WebLink
                        Dim failure = Execute(snapshot.Path, "", "", False)
                        ' No probe is done for links, so failures are reported with state
                        ' Exists and the shell's message.
                        If failure IsNot Nothing AndAlso failure.NativeErrorCode <> ERROR_CANCELLED Then OnUi(Sub() Notifier.PostItemProblem(snapshot, PathState.Exists, "Windows couldn’t open the address: " & failure.Message))
                    Case Else
                        Dim target = SafeIO.ExpandPath(snapshot.Path)
                        ' Anything other than Exists, missing or unreachable, toasts with that
                        ' state and returns without calling Execute, so Explorer never shows
                        ' its own error.
                        Dim tState = SafeIO.Probe(target, 2500)
                        If tState <> PathState.Exists Then
                            OnUi(Sub() Notifier.PostItemProblem(snapshot, tState, Nothing))
                            Return
                        End If
                        Dim dir = SafeIO.ExpandPath(snapshot.WorkingDirectory)
                        ' Folders get no derived working directory; for other items an empty
                        ' one becomes the target's parent, e.g. "C:\Tools\app.exe" gives
                        ' "C:\Tools". GetDirectoryName returns Nothing for a root such as
                        ' "C:\", hence the fallback to "".
                        If dir.Length = 0 AndAlso snapshot.Kind <> ItemKind.Folder Then
                            Try
                                dir = If(System.IO.Path.GetDirectoryName(target), "")
                            Catch ex As Exception
                                AppLog.Caught(ex)
                                dir = ""
                            End Try
                        End If
                        Dim err = Execute(target, snapshot.Arguments, dir, runElevated)
                        If err IsNot Nothing Then HandleOpenError(err, target, Sub(msg) Notifier.PostItemProblem(snapshot, PathState.Exists, msg))
                End Select
            End Sub)
    End Sub

    ''' <summary>Launch an addable <see cref="CatalogApp"/> (a Start-menu app, a bare exe, a
    ''' Windows/System32 tool, or a store app), off the UI thread. With
    ''' <paramref name="asAdministrator"/> the exe is run elevated ("runas"); otherwise a plain
    ''' verb-less "open"—so every shortcut behaves like double-clicking it in Explorer.</summary>
    Public Shared Sub Open(app As CatalogApp, Optional asAdministrator As Boolean = False)
        If app Is Nothing Then Return
        InBackground(
            Sub()
                If app.IsStoreApp Then
                    ' MSIX / Microsoft apps: CatalogApp.Target is the AppID;
                    ' activate via the shell: namespace (no verb, no "runas").
                    Dim failure = Execute("shell:AppsFolder\" & app.Target, "", "", False)
                    ' Any non-cancel failure also asks the catalog to refresh.
                    If failure IsNot Nothing AndAlso failure.NativeErrorCode <> ERROR_CANCELLED Then
                        OnUi(Sub() Notifier.PostInstalledAppProblem(app, Nothing))
                        AppCatalog.RequestRefresh()
                    End If
                Else
                    Dim state = SafeIO.Probe(app.Target, 2500)
                    If state <> PathState.Exists Then
                        OnUi(Sub() Notifier.PostInstalledAppProblem(app, Nothing)) : AppCatalog.RequestRefresh()
                        Return
                    End If
                    Dim err = Execute(app.Target, "", "", asAdministrator)
                    If err IsNot Nothing Then HandleOpenError(err, app.Target, Sub(reason) Notifier.PostInstalledAppProblem(app, reason))
                End If
            End Sub)
    End Sub

    ''' <summary>Open an arbitrary file/folder path, off the UI thread.</summary>
    Public Shared Sub OpenPath(path As String, Optional asAdministrator As Boolean = False)
        InBackground(
            Sub()
                Dim state = SafeIO.Probe(path, 2500)
                If state <> PathState.Exists Then
                    OnUi(Sub() Notifier.Post(
                        If(state = PathState.Missing, "This item can’t be found", "This item isn’t available"),
                        path, True))
                    Return
                End If
                ' Folders are opened with no working directory; files use their parent folder.
                Dim err = Execute(path, "", If(IO.Directory.Exists(path), "", IO.Path.GetDirectoryName(path)), asAdministrator)
                If err IsNot Nothing Then HandleOpenError(err, path, Sub(reason) Notifier.Post("Couldn’t open " & IO.Path.GetFileName(path), reason, True))
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs on the background thread; every report is sent through OnUi.
    ''' </summary>
    Private Shared Sub HandleOpenError(e As ComponentModel.Win32Exception, path As String, report As Action(Of String))
        Select Case e.NativeErrorCode
            Case ERROR_FILE_NOT_FOUND, ERROR_PATH_NOT_FOUND : OnUi(Sub() report("Windows couldn’t find what it needs to open it."))
            Case ERROR_CANCELLED                            ' user cancelled the UAC prompt—stay quiet
            Case ERROR_NO_ASSOCIATION
                ' Retried with the "openas" verb, which shows the Windows "Open with" chooser;
                ' the retry passes no arguments, no working directory and no elevation.
                Dim alt = Execute(path, "", "", False, "openas")
                ' Success or a cancelled chooser both end here without a toast.
                If alt Is Nothing OrElse alt.NativeErrorCode = ERROR_CANCELLED Then Return ' was handed to Explorer—nothing more to do
                OnUi(Sub() report(alt.Message))
            Case Else : OnUi(Sub() report(e.Message))
        End Select
    End Sub

    ''' <summary>ShellExecute <paramref name="target"/>. Returns Nothing on success, or the
    ''' failure as a Win32Exception (e.g. "cancelled"/"not associated" via its NativeErrorCode).
    ''' Any other error is wrapped in a Win32Exception with code -1.</summary>
    Private Shared Function Execute(target As String, arguments As String,
                                    workingDirectory As String, asAdministrator As Boolean,
                                    Optional verb As String = Nothing) As ComponentModel.Win32Exception
        Try
            ' UseShellExecute must be True for verbs, documents, URLs and shell: paths;
            ' ProcessStartInfo defaults it to False on .NET.
            Dim psi As New ProcessStartInfo(target) With {.UseShellExecute = True}
            If Not String.IsNullOrWhiteSpace(arguments) Then psi.Arguments = arguments
            If Not String.IsNullOrWhiteSpace(workingDirectory) Then psi.WorkingDirectory = workingDirectory
            ' "runas" takes precedence, so an explicit verb is ignored when elevation is
            ' requested.
            If asAdministrator Then
                psi.Verb = "runas"
            ElseIf verb IsNot Nothing Then
                psi.Verb = verb
            End If
            ' Process.Start can return Nothing when the shell hands the target to an already
            ' running process, and Using accepts that; any returned handle is released at
            ' once, so nothing waits on the launched program.
            Using Process.Start(psi) : End Using
            Return Nothing
        Catch ex As ComponentModel.Win32Exception
            Return ex
        Catch ex As Exception
            ' Code -1 matches no handled case, so HandleOpenError reports the message as-is.
            Return New ComponentModel.Win32Exception(-1, ex.Message)
        End Try
    End Function

    Public Shared Sub OpenUrl(url As String)
        ' The result is discarded, so a failed URL launch shows no toast.
        InBackground(Sub() Execute(url, "", "", False))
    End Sub

    Public Shared Sub OpenFileLocation(path As String)
        InBackground(
            Sub()
                Dim target = SafeIO.ExpandPath(path)
                If SafeIO.Probe(target, 2500) = PathState.Exists Then
                    ' The quotes keep a path with commas or spaces as one /select argument.
                    Execute("explorer.exe", $"/select,""{target}""", "", False) : Return
                End If
                ' When the target is gone, the closest surviving ancestor folder is opened
                ' instead.
                Dim near = NearestExistingFolder(target)
                If near IsNot Nothing Then Execute(near, "", "", False) Else OnUi(Sub() Notifier.Post("The location isn’t available", target, True))
            End Sub)
    End Sub

    Public Shared Function NearestExistingFolder(path As String) As String
        Try
            Dim folder = System.IO.Path.GetDirectoryName(SafeIO.ExpandPath(path))
            ' Starts at the parent, not the path itself, and stops when GetDirectoryName
            ' yields nothing: "C:\A\B\f.txt" probes "C:\A\B", "C:\A", then "C:\". Each probe
            ' may take up to 1500 ms, and at most 64 levels are tried.
            For i = 1 To 64
                If String.IsNullOrEmpty(folder) Then Exit For
                If SafeIO.Probe(folder, 1500) = PathState.Exists Then Return folder
                folder = System.IO.Path.GetDirectoryName(folder)
            Next
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Sub CopyText(text As String)
        Try
            ' Copies so the text outlives this process, and retries up to 5 times 100 ms apart
            ' while another process holds the clipboard.
            Clipboard.SetDataObject(text, True, 5, 100)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    Public Shared Sub ShowProperties(path As String)
        Dim target = SafeIO.ExpandPath(path)
        ' Unlike the launches, this probe runs on the calling thread and can hold it for up to
        ' 2500 ms.
        If SafeIO.Probe(target, 2500) <> PathState.Exists Then Notifier.Post("This item can’t be found", target, True) : Return
        Try
            NativeMethods.SHObjectProperties(IntPtr.Zero, 2, target, Nothing) ' SHOP_FILEPATH = 2
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>Friendly "locate / repair the moved target": a folder → pick the new
    ''' folder; a store app or web link → re-pick from the same list as the Add ▸ App picker;
    ''' anything else → pick the file (shortcuts untouched). The dialog opens at the nearest
    ''' folder that still exists. On success the item is re-pointed and, unless it has a
    ''' custom name, is named after what it now points at.</summary>
    Public Shared Sub Locate(item As LibraryItem, owner As IWin32Window)
        ' Re-fetched by Id so the edits land on the item held in the library, not on the
        ' instance passed in.
        Dim live = LibraryStore.Library.Root.FindItem(item.Id)
        If live Is Nothing Then Return
        Dim chosen As String = Nothing
        If live.Kind = ItemKind.Folder Then
            Using dlg As New FolderBrowserDialog()
                dlg.Description = $"Locate ""{live.DisplayName}"""
                Dim seed = NearestExistingFolder(live.Path)
                If seed IsNot Nothing Then dlg.SelectedPath = seed
                If dlg.ShowDialog(owner) = DialogResult.OK Then chosen = dlg.SelectedPath
            End Using
        ElseIf live.Kind = ItemKind.StoreApp OrElse live.Kind = ItemKind.WebLink Then
            ' The same picker as Add ▸ App replaces the shortcut’s app IN PLACE, title kept.
            Using picker As New AppPickerDialog(False)
                picker.Text = $"Replace ""{live.DisplayName}"""
                If picker.ShowDialog(owner) = DialogResult.OK AndAlso picker.SelectedApps.Count > 0 Then
                    Dim pick = picker.SelectedApps(0).ToLibraryItem()
                    ' Only Kind and Path change; the Return below skips the rename, so the
                    ' title stays.
                    live.Kind = pick.Kind
                    live.Path = pick.Path
                    LibraryStore.MarkChanged()
                End If
            End Using
            Return
        Else
            Using dlg As New OpenFileDialog()
                dlg.Title = $"Locate ""{live.DisplayName}"""
                dlg.Filter = "All files (*.*)|*.*"
                dlg.DereferenceLinks = False   ' pick a .lnk as the file, without chasing it
                dlg.CheckFileExists = True
                Dim seed = NearestExistingFolder(live.Path)
                If seed IsNot Nothing Then dlg.InitialDirectory = seed
                ' Pre-fills the old file name so a same-named file in the seed folder is easy
                ' to pick.
                dlg.FileName = IO.Path.GetFileName(live.Path)
                If dlg.ShowDialog(owner) = DialogResult.OK Then chosen = dlg.FileName
            End Using
        End If
        If String.IsNullOrEmpty(chosen) Then Return
        live.Path = chosen
        ' A blank CustomName means the display name follows the new target.
        If String.IsNullOrWhiteSpace(live.CustomName) Then live.Name = SafeIO.NameForPath(chosen)
        LibraryStore.MarkChanged()
    End Sub

    Public Shared Function RemoveFromMenu(itemId As Guid, confirm As Boolean, Optional owner As IWin32Window = Nothing) As Boolean
        Dim folder = LibraryStore.Library.Root.FolderContainingItem(itemId)
        If folder Is Nothing Then Return False
        Dim item = folder.Items.Find(Function(i) i.Id = itemId)
        ' With confirm False the item is removed without any dialog.
        If confirm AndAlso Not ConfirmRemove($"Remove ""{item.DisplayName}"" from the menu?", owner, Nothing) Then Return False
        folder.Items.Remove(item)
        LibraryStore.MarkChanged()
        Return True
    End Function

    Public Shared Function ConfirmRemove(heading As String, owner As IWin32Window, Optional detail As String = Nothing) As Boolean
        ' With the setting on, removal is confirmed without showing any dialog.
        If Settings.SkipRemoveConfirmation Then Return True
        Dim page As New TaskDialogPage() With {
            .Caption = AppInfo.ProductName, .Heading = heading,
            .Text = If(detail, "Only the link in the menu is removed. Nothing on your PC is deleted."),
            .Icon = TaskDialogIcon.Warning,
            .Verification = New TaskDialogVerificationCheckBox("Don’t ask me again", False)}
        Dim removeBtn As New TaskDialogButton("Remove", True, True)
        page.Buttons.Add(removeBtn)
        page.Buttons.Add(TaskDialogButton.Cancel)
        page.DefaultButton = removeBtn
        Dim chosen = If(owner IsNot Nothing, TaskDialog.ShowDialog(owner, page, TaskDialogStartupLocation.CenterOwner), TaskDialog.ShowDialog(page, TaskDialogStartupLocation.CenterOwner))
        ' "Don't ask me again" is saved only with Remove; ticking it and cancelling saves
        ' nothing.
        If chosen Is removeBtn AndAlso page.Verification.Checked Then Settings.SkipRemoveConfirmation = True
        Return chosen Is removeBtn
    End Function

    Public Shared Sub HideInstalledApp(key As String, hide As Boolean)
        If hide Then LibraryStore.Library.HiddenInstalledApps.Add(key) Else LibraryStore.Library.HiddenInstalledApps.Remove(key)
        LibraryStore.MarkChanged()
    End Sub

End Class
