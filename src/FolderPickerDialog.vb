'The folder-picker dialog used wherever an edit, a move, or a new entry
'has to say which folder it means.  It shows only folders — an entry is
'only ever placed in a folder — and it can make a new folder on the
'spot.  The folder being moved is passed as exclude, so neither it nor
'its subfolders are offered as its destination.  The caller reads
'SelectedFolderId after the dialog, so the picked folder survives even
'though the dialog itself is disposed.  Selecting a folder and pressing
'enter is the same as picking it with OK.

Imports System.ComponentModel

Public Class FolderPickerDialog

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedFolderId As Guid

    Public Sub New(title As String, Optional excludeFolder As Guid? = Nothing)
        ' Resizable, so the size and minimum size are set just below.
        DialogKit.SetupDialog(Me, title, True)
        Me.MinimumSize = New Size(340, 380)
        Me.Size = New Size(380, 460)
        'Layout

        'Root layout
        Dim grid As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1, .RowCount = 3}
        grid.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))
        grid.RowStyles.Add(
            New RowStyle(SizeType.Percent, 100))
        grid.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))

        grid.Controls.Add(New Label With {
                          .Text = "Choose a folder of the menu:",
                          .AutoSize = True,
                          .Margin = New Padding(0, 0, 0, 6)}, 0, 0)
        _tree.AccessibleName = "Menu folders"
        grid.Controls.Add(_tree, 0, 1)

        Dim newFolderButton = DialogKit.NewButton("&New Folder")
        SetTip(Me, newFolderButton,
               "Make a new folder inside the selected one.")

        Dim ok = DialogKit.NewButton("OK", DialogResult.OK)

        Dim cancel = DialogKit.NewButton("Cancel", DialogResult.Cancel)

        Dim row As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .AutoSize = True,
            .Margin = New Padding(0, 12, 0, 0)}
        row.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(
            New ColumnStyle(SizeType.AutoSize))

        row.Controls.Add(newFolderButton, 0, 0)
        Dim buttonRow = DialogKit.ButtonRow(ok, cancel)
        buttonRow.Margin = Padding.Empty
        row.Controls.Add(buttonRow, 1, 0)

        grid.Controls.Add(row, 0, 2)

        Me.Controls.Add(grid)

        Me.AcceptButton = ok
        Me.CancelButton = cancel

        'Folder Images
        Dim px = LogicalToDeviceUnits(16)
        _images.ImageSize = New Size(px, px)
        _images.Images.Add("folder", IconProvider.GetStock(StockIcon.Folder, px))
        _images.Images.Add("menu",
        IconProvider.GetImage(New IconSource With {.Kind = IconSourceKind.Self}, px, Nothing))
        _tree.ImageList = _images

        'Filling the tree from the library

        'Tree Top
        Dim rootNode = AddNode(_tree.Nodes, LibraryStore.Library.Root,
                           excludeFolder, True)
        ' The top level starts expanded and selected, so OK with no click returns the top of the
        ' menu.
        rootNode.Expand()
        _tree.SelectedNode = rootNode

        'Event handlers
        'Create a new folder in the selected folder
        AddHandler newFolderButton.Click,
         Sub()
             ' With nothing selected, the new folder goes under the top level.
             Dim parent = If(_tree.SelectedNode, rootNode)
             Dim parentFolder = LibraryStore.Library.Root.FindFolder( _
                                CType(parent.Tag, Guid))
             ' An id no longer in the library makes no folder.
             If parentFolder Is Nothing Then Return
             Dim folder As New LibraryFolder With {
                 .Name = LibraryEditing.UniqueFolderName(parentFolder, "New Folder")}
             ' The folder is in the library and marked changed as soon as it is made. Cancel
             ' afterwards does not take it out.
             parentFolder.Subfolders.Add(folder)
             LibraryStore.MarkChanged()
             ' Keyed by the folder id, as AddNode keys every node.
             Dim node = parent.Nodes.Add(
                 folder.Id.ToString(), folder.Name, "folder", "folder")
             node.Tag = folder.Id
             _tree.SelectedNode = node
             ' In-place editing is on only for this one edit; AfterLabelEdit turns it off, so
             ' existing folders cannot be renamed here.
             _tree.LabelEdit = True
             node.BeginEdit()
         End Sub

        'Rename a new folder right after making it.
        AddHandler _tree.AfterLabelEdit,
            Sub(s As Object, e As NodeLabelEditEventArgs)
                _tree.LabelEdit = False
                ' An empty or blank name cancels the edit, and the folder keeps its unique default
                ' name.
                If e.Label Is Nothing OrElse
                   e.Label.Trim().Length = 0 Then
                    e.CancelEdit = True
                    Return
                End If
                Dim folder = LibraryStore.Library.Root.FindFolder(CType(e.Node.Tag, Guid))
                If folder IsNot Nothing Then
                    folder.Name = e.Label.Trim()
                    LibraryStore.MarkChanged()
                End If
            End Sub

        'Double-clicking a folder picks it, as OK does.
        AddHandler _tree.NodeMouseDoubleClick,
            Sub(s As Object, e As TreeNodeMouseClickEventArgs)
                If e.Node IsNot Nothing Then ok.PerformClick()
            End Sub

        AddHandler ok.Click,
            Sub() ReturnSelectedFolder()

        Me.ResumeLayout()


    End Sub

    ''' <summary>
    ''' Builds the tree recursively. An excluded folder is left out with its whole subtree. The root
    ''' itself is never checked against exclude.
    ''' </summary>
    Private Function AddNode(nodes As TreeNodeCollection,
                             folder As LibraryFolder,
                             [exclude] As Guid?,
                             isRoot As Boolean) As TreeNode
        Dim name = If(isRoot, "Top level of the menu", folder.Name)
        Dim imgKey = If(isRoot, "menu", "folder")
        Dim node = nodes.Add(folder.Id.ToString(), name,
                             imgKey, imgKey)
        node.Tag = folder.Id
        For Each subfolder In folder.Subfolders
            If [exclude].HasValue AndAlso subfolder.Id = [exclude].Value Then Continue For
            AddNode(node.Nodes, subfolder, [exclude], False)
        Next
        Return node
    End Function

    Private Sub ReturnSelectedFolder()
        If _tree.SelectedNode Is Nothing Then
            ' OK carries DialogResult.OK. Setting None here keeps the dialog open when no folder
            ' is selected.
            Me.DialogResult = DialogResult.None
        Else
            SelectedFolderId = CType(_tree.SelectedNode.Tag, Guid)
        End If
    End Sub

End Class
