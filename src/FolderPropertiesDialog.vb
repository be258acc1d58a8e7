''' <summary>Properties dialog for a folder in the menu. The top level is
''' the library itself, with a few options of its own.</summary>
Public Class FolderPropertiesDialog
    Inherits Form

    Private ReadOnly _folderId As Guid
    Private ReadOnly _isRoot As Boolean
    ''' <summary>
    ''' Working copy of the icon bytes: the three icon buttons change it, and Nothing means the
    ''' standard folder icon. It reaches the folder only in Apply, and only for a folder that is not
    ''' the top level.
    ''' </summary>
    Private _iconData As Byte()
    Private ReadOnly _picture As New PictureBox() With {
        .SizeMode = PictureBoxSizeMode.CenterImage, .Margin = New Padding(0, 0, 12, 0)}
    Private ReadOnly _name As New TextBox() With {.Width = 300}
    Private ReadOnly _sort As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
    Private ReadOnly _hidden As New CheckBox() With {.Text = "&Hide from the menu", .AutoSize = True}
    Private ReadOnly _installedTop As New RadioButton() With {.Text = "At the &top", .AutoSize = True}
    Private ReadOnly _installedBottom As New RadioButton() With {.Text = "At the &bottom", .AutoSize = True}
    ''' <summary>
    ''' 32 logical units converted to device pixels. The picture box is 8 pixels larger on each side
    ''' so the icon has a small margin.
    ''' </summary>
    Private ReadOnly _iconPx As Integer

    Public Sub New(folder As LibraryFolder, isRoot As Boolean)
        _folderId = folder.Id
        _isRoot = isRoot
        _iconData = folder.IconData

        DialogKit.SetupDialog(Me, If(isRoot, "Top Level Properties", $"{folder.Name} Properties"), False)
        _iconPx = LogicalToDeviceUnits(32)
        _picture.Size = New Size(_iconPx + 8, _iconPx + 8)

        Dim grid = DialogKit.NewGrid()
        grid.RowCount = 1
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.Controls.Add(_picture, 0, 0)
        If isRoot Then
            grid.Controls.Add(New Label() With {
                .Text = "The top level of the menu", .AutoSize = True, .Anchor = AnchorStyles.Left}, 1, 0)
        Else
            _name.Anchor = AnchorStyles.Left Or AnchorStyles.Right
            grid.Controls.Add(_name, 1, 0)
        End If

        Dim defaultName = SortName(Settings.DefaultSort)
        _sort.Items.AddRange(New Object() {
            $"Use the default ({defaultName})", SortName(MenuSort.Manual),
            SortName(MenuSort.NameFoldersFirst), SortName(MenuSort.Name)})
        DialogKit.AddRow(grid, "&Order:", _sort)

        ' The top level offers a choice of where installed apps go instead of icon and hide
        ' options. Only non-root folders get the icon buttons and the hide checkbox.
        If isRoot Then
            Dim installedRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
            installedRow.Controls.AddRange(New Control() {_installedTop, _installedBottom})
            DialogKit.AddRow(grid, "Installed apps:", installedRow)
        Else
            Dim iconRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
            Dim changeIconButton = DialogKit.NewButton("Change &Icon…", DialogResult.None)
            Dim usePictureButton = DialogKit.NewButton("Use a &Picture…", DialogResult.None)
            Dim useDefaultButton = DialogKit.NewButton("&Default Icon", DialogResult.None)
            iconRow.Controls.AddRange(New Control() {changeIconButton, usePictureButton, useDefaultButton})
            DialogKit.AddRow(grid, "Icon:", iconRow)
            DialogKit.AddRow(grid, Nothing, _hidden)
            DialogKit.SetTip(Me, changeIconButton, "Choose an icon from an app, a DLL or an icon file.")
            DialogKit.SetTip(Me, usePictureButton, "Use a picture (PNG, JPEG and others) as the icon.")
            DialogKit.SetTip(Me, useDefaultButton, "Go back to the standard folder icon.")
            DialogKit.SetTip(Me, _hidden,
                "Keep the folder, but leave it out of the menu. Hold Shift when opening the menu to see it.")
            AddHandler changeIconButton.Click, Sub() ChangeIcon()
            AddHandler usePictureButton.Click, Sub() UseImage()
            AddHandler useDefaultButton.Click, Sub() UseDefaultIcon()
        End If

        _picture.AccessibleName = "Icon"
        _picture.AccessibleRole = System.Windows.Forms.AccessibleRole.Graphic
        DialogKit.SetTip(Me, _sort, "How this folder is ordered in the menu: as you arrange it, or by name.")

        Dim okButton = DialogKit.NewButton("OK", DialogResult.OK)
        Dim cancelBtn = DialogKit.NewButton("Cancel", DialogResult.Cancel)
        DialogKit.AddRow(grid, Nothing, DialogKit.ButtonRow(okButton, cancelBtn))
        Controls.Add(grid)
        AcceptButton = okButton
        CancelButton = cancelBtn

        _name.Text = folder.Name
        ' A folder's Sort value picks the list entry by number, so a Sort that converts to 2
        ' selects the third entry, "By name, folders first".
        _sort.SelectedIndex = CInt(folder.Sort)
        _hidden.Checked = folder.Hidden
        If isRoot Then
            ' Both radio buttons are set from the current layout so that exactly one is checked.
            _installedTop.Checked = MenuLayout.InstalledAppsFirst(folder)
            _installedBottom.Checked = Not _installedTop.Checked
        End If
        PreviewIcon()

        ' The OK button carries DialogResult.OK, so the dialog closes after Apply unless Apply
        ' resets DialogResult to None.
        AddHandler okButton.Click, AddressOf Apply
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Only the two name-based sorts get their own text. Manual and any other value read "As
    ''' arranged".
    ''' </summary>
    Public Shared Function SortName(sort As MenuSort) As String
        Select Case sort
            Case MenuSort.NameFoldersFirst
                Return "By name, folders first"
            Case MenuSort.Name
                Return "By name"
            Case Else
                Return "As arranged"
        End Select
    End Function

    ''' <summary>
    ''' The top level always previews an IconSource of kind Self and ignores _iconData. Other
    ''' folders get a throwaway LibraryFolder that carries only the edited bytes, so the preview
    ''' shows choices that are not saved yet.
    ''' </summary>
    Private Sub PreviewIcon()
        Dim source As IconSource
        If _isRoot Then
            source = New IconSource() With {.Kind = IconSourceKind.Self}
        Else
            source = IconSource.ForFolder(New LibraryFolder() With {.IconData = _iconData})
        End If
        _picture.Image = IconProvider.GetImage(source, _iconPx, Nothing)
    End Sub

    ''' <summary>
    ''' A Nothing result from the chooser, such as after cancelling, leaves the current icon and
    ''' preview unchanged.
    ''' </summary>
    Private Sub ChangeIcon()
        Dim data = IconChooser.ChooseFromFile(Me, "")
        If data IsNot Nothing Then
            _iconData = data
            PreviewIcon()
        End If
    End Sub

    Private Sub UseImage()
        Dim data = IconChooser.ChooseImage(Me)
        If data IsNot Nothing Then
            _iconData = data
            PreviewIcon()
        End If
    End Sub

    Private Sub UseDefaultIcon()
        _iconData = Nothing
        PreviewIcon()
    End Sub

    Private Sub Apply(sender As Object, e As EventArgs)
        ' The folder is looked up again by id in the live library. If it no longer exists, the
        ' dialog closes without changing anything.
        Dim folder = LibraryStore.Library.Root.FindFolder(_folderId)
        If folder Is Nothing Then Return
        If Not _isRoot Then
            Dim folderName = _name.Text.Trim()
            If folderName.Length = 0 Then
                MessageBox.Show(Me, "Type a name.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Resetting DialogResult keeps the dialog open so the user can type a name.
                DialogResult = DialogResult.None
                Return
            End If
            folder.Name = folderName
            folder.Hidden = _hidden.Checked
            folder.IconData = _iconData
        End If
        ' Math.Max maps a SelectedIndex of -1 (nothing selected) to index 0, the "Use the default"
        ' entry.
        folder.Sort = CType(Math.Max(0, _sort.SelectedIndex), MenuSort)
        ' PlaceInstalledApps runs only when the chosen position differs from the current layout,
        ' so pressing OK without changes leaves the layout alone.
        If _isRoot AndAlso _installedTop.Checked <> MenuLayout.InstalledAppsFirst(folder) Then
            MenuLayout.PlaceInstalledApps(folder, _installedTop.Checked)
        End If
        ' One MarkChanged call covers all the edits made above.
        LibraryStore.MarkChanged()
    End Sub

End Class
