Imports System.Windows.Forms

''' <summary>
''' Actions that apply to a MenuTarget regardless of where it came from — the shared context
''' menu and the "open" entry point. Everything here works through the typed target, so adding
''' a new target kind is one place instead of every surface.
''' </summary>
Public NotInheritable Class ItemActions
    ''' <summary>
    ''' This class has only shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Prefix of the tag that marks a menu entry as a Windows shell verb; the rest of
    ''' the tag names the verb.</summary>
    Public Const WindowsVerbPrefix As String = "windows-verb:"

    ''' <summary>Open a target as its primary action. Folders open in the manager; everything
    ''' concrete opens through the Launcher.</summary>
    Public Shared Sub Open(target As MenuTarget, Optional asAdministrator As Boolean = False)
        ' Kinds not listed here do nothing.
        Select Case target.Kind
            Case TargetKind.LibraryItem
                Launcher.Open(target.Item, asAdministrator)
            Case TargetKind.CatalogApp
                Launcher.Open(target.App, asAdministrator)
            Case TargetKind.FileEntry
                Launcher.OpenPath(target.Path, asAdministrator)
            Case TargetKind.LibraryFolder
                ' A folder ignores asAdministrator. If there is no current controller, nothing
                ' opens.
                AppController.Current?.ShowManager(target.Folder.Id, Nothing)
        End Select
    End Sub

    ''' <summary>The context menu for any target: the open actions (unless the Windows menu
    ''' supplies them), copying its path or address, showing or hiding it, filing it in a
    ''' folder, and Properties for targets with a file on disk.</summary>
    Public Shared Function BuildContextMenu(target As MenuTarget, Optional withWindowsMenu As Boolean = False) As ContextMenuStrip
        Dim menu As New ContextMenuStrip With {.RenderMode = ToolStripRenderMode.ManagerRenderMode, .ShowImageMargin = False}

        Dim path = target.FileSystemPath()

        If target.Kind = TargetKind.LibraryFolder Then
            ' A folder lives only in the manager — no Windows menu and no Properties of the
            ' actual folder.
            Dim openInManager = menu.Items.Add("&Open in Manage Menu", Nothing, Sub() AppController.Current?.ShowManager(target.Folder.Id, Nothing))
            openInManager.Font = New Font(openInManager.Font, FontStyle.Bold)
            menu.Items.Add(New ToolStripSeparator)
            menu.Items.Add(If(target.Folder.Hidden, "&Show in Menu", "&Hide from Menu"), Nothing, Sub() SetHidden(target, Not target.Folder.Hidden))
            menu.Items.Add("Mo&ve to Folder…", Nothing, Sub() MoveToFolder(target))
            Return menu
        End If

        If Not withWindowsMenu Then
            Dim openItem = menu.Items.Add("&Open", Nothing, Sub() Open(target))
            openItem.Font = New Font(openItem.Font, FontStyle.Bold) ' the primary action, set apart
            If target.CanRunAsAdministrator() Then menu.Items.Add("Run as &administrator", Nothing, Sub() Open(target, True))
            If (path IsNot Nothing) Then menu.Items.Add("Open file &location", Nothing, Sub() Launcher.OpenFileLocation(path))
        End If
        menu.Items.Add(New ToolStripSeparator)

        If path IsNot Nothing Then
            ' The tag pairs this entry with the Windows shell verb named after the prefix, here
            ' "copyaspath".
            menu.Items.Add("&Copy Full Path", Nothing, Sub() Launcher.CopyText(path)).Tag = WindowsVerbPrefix & "copyaspath"
        ElseIf target.Kind = TargetKind.LibraryItem AndAlso target.Item.Kind = ItemKind.WebLink Then
            menu.Items.Add("&Copy Address", Nothing, Sub() Launcher.CopyText(target.Item.Path))
        End If

        menu.Items.Add(New ToolStripSeparator)
        Select Case target.Kind
            Case TargetKind.LibraryItem
                ' The label reflects the state at build time, but the new value is computed from
                ' the item's state at click time.
                menu.Items.Add(If(target.Item.Hidden, "&Show in Menu", "&Hide from Menu"), Nothing, Sub() SetHidden(target, Not target.Item.Hidden))
                menu.Items.Add("Mo&ve to Folder…", Nothing, Sub() MoveToFolder(target))
                menu.Items.Add("&Remove from Menu…", Nothing, Sub() Launcher.RemoveFromMenu(target.Item.Id, True, Nothing))
                menu.Items.Add("&Edit in Manage Menu…", Nothing, Sub()
                                                                       ' The parent is Nothing when no folder contains the
                                                                       ' item, and the manager is then opened without a
                                                                       ' folder Id.
                                                                       Dim parent = LibraryStore.Library.Root.FolderContainingItem(target.Item.Id)
                                                                       AppController.Current?.ShowManager(parent?.Id, target.Item.Id)
                                                                   End Sub)
            Case TargetKind.CatalogApp
                ' This is read once when the menu is built. The lambda captures it, so the toggle
                ' flips the state as it was when the menu opened.
                Dim hidden = LibraryStore.Library.HiddenInstalledApps.Contains(target.App.Key)
                menu.Items.Add(If(hidden, "&Show in Menu", "&Hide from Menu"), Nothing, Sub() Launcher.HideInstalledApp(target.App.Key, Not hidden))
                menu.Items.Add("A&dd to Menu Folder…", Nothing, Sub() AddToMenuFolder(target, Nothing))
            Case TargetKind.FileEntry
                menu.Items.Add("A&dd to Menu Folder…", Nothing, Sub() AddToMenuFolder(target, Nothing))
        End Select

        ' Targets with no file on disk have nothing to show Properties for, so they skip it.
        If path IsNot Nothing Then
            menu.Items.Add(New ToolStripSeparator)
            menu.Items.Add("&Properties", Nothing, Sub() Launcher.ShowProperties(path)).Tag = WindowsVerbPrefix & "properties"
        End If

        Return menu
    End Function

    Private Shared Sub MoveToFolder(target As MenuTarget)
        ' Only a folder hands its own Id to the picker; an item passes Nothing.
        Dim excludeFolder = If(target.Kind = TargetKind.LibraryFolder, CType(target.Folder.Id, Guid?), Nothing)
        Using picker As New FolderPickerDialog($"Move ""{target.DisplayName}"" to", excludeFolder)
            ' Cancelling leaves the library untouched.
            If picker.ShowDialog() <> DialogResult.OK Then Return
            Dim folder = LibraryStore.Library.Root.FindFolder(picker.SelectedFolderId)
            If folder Is Nothing Then Return
            ' Exactly one of the two Id arrays holds the target, matched to its kind. A False
            ' result means the move would put a folder inside itself or one of its descendants.
            If LibraryEditing.MoveInto(folder,
                    If(target.Kind = TargetKind.LibraryFolder, New Guid() {target.Folder.Id}, Array.Empty(Of Guid)()),
                    If(target.Kind = TargetKind.LibraryItem, New Guid() {target.Item.Id}, Array.Empty(Of Guid)())) Then
                LibraryStore.MarkChanged()
            Else
                MessageBox.Show("A folder can’t be moved into itself or into a folder inside it.", AppInfo.ProductName,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    Private Shared Sub SetHidden(target As MenuTarget, hidden As Boolean)
        Select Case target.Kind
            Case TargetKind.LibraryItem
                ' The target is looked up again by Id in the live library. If it was removed since
                ' the menu opened, nothing is changed.
                Dim item = LibraryStore.Library.Root.FindItem(target.Item.Id)
                If Not item Is Nothing Then item.Hidden = hidden
            Case TargetKind.LibraryFolder
                Dim folder = LibraryStore.Library.Root.FindFolder(target.Folder.Id)
                If Not folder Is Nothing Then folder.Hidden = hidden
        End Select
        ' This runs even when no matching item or folder was found.
        LibraryStore.MarkChanged()
        ' The notice is posted only on hiding, since a hidden entry drops out of the normal menu.
        If hidden Then Notifier.Post($"""{target.DisplayName}"" is hidden",
                                     "Hold Shift while opening the menu to see hidden items, or show it again in Manage Menu.", False)
    End Sub

    ''' <summary>Copy any target — file, folder, app, or link — into a menu folder of the
    ''' user’s choosing.</summary>
    Public Shared Sub AddToMenuFolder(target As MenuTarget, owner As IWin32Window)
        ' Targets that can't become a library item return Nothing and add nothing.
        Dim copy = target.ToLibraryItem()
        If copy Is Nothing Then Return
        copy.Id = Guid.NewGuid() ' a copy is a new thing, not the original renamed
        copy.Hidden = False      ' always visible wherever it’s filed
        Using picker As New FolderPickerDialog($"Add ""{target.DisplayName}"" to", Nothing)
            If picker.ShowDialog(owner) <> DialogResult.OK Then Return
            Dim folder = LibraryStore.Library.Root.FindFolder(picker.SelectedFolderId)
            ' The chosen folder may have been removed while the picker was open; then nothing is
            ' added.
            If folder Is Nothing Then Return
            folder.Items.Add(copy)
            LibraryStore.MarkChanged()
            Notifier.Post($"""{copy.DisplayName}"" was added", $"It’s now in ""{folder.Name}"".", False)
        End Using
    End Sub
End Class
