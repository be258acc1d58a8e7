''' <summary>Properties dialog for a shortcut, a web address or a Microsoft Store app.</summary>
Public Class ItemPropertiesDialog
    Inherits Form

    ''' <summary>
    ''' Only the id and kind are kept. Apply finds the live item again by id, and the kind decides
    ''' which rows, buttons and checks apply.
    ''' </summary>
    Private ReadOnly _itemId As Guid
    Private ReadOnly _kind As ItemKind
    ''' <summary>
    ''' Working copy of the icon bytes, with Nothing meaning the icon Windows shows for the target.
    ''' Every preview uses this copy, and Apply writes it back.
    ''' </summary>
    Private _iconData As Byte()
    ''' <summary>Counts the status probes started, so only the latest one sets the label.</summary>
    Private _probeCount As Integer
    Private ReadOnly _picture As New PictureBox() With {
        .SizeMode = PictureBoxSizeMode.CenterImage, .Margin = New Padding(0, 0, 12, 0)}
    Private ReadOnly _name As New TextBox() With {.Width = 340}
    Private ReadOnly _target As New TextBox() With {.Width = 280}
    Private ReadOnly _arguments As New TextBox() With {.Width = 340}
    Private ReadOnly _workDir As New TextBox() With {.Width = 340}
    Private ReadOnly _admin As New CheckBox() With {.Text = "Run as &administrator", .AutoSize = True}
    Private ReadOnly _contents As New CheckBox() With {
        .Text = "&Show the folder’s contents as a submenu", .AutoSize = True}
    Private ReadOnly _hidden As New CheckBox() With {.Text = "&Hide from the menu", .AutoSize = True}
    ''' <summary>
    ''' Shows the result of CheckStatus, or a dash for items that are not file-system entries.
    ''' </summary>
    Private ReadOnly _status As New Label() With {.AutoSize = True, .Margin = New Padding(0, 6, 0, 6)}
    Private ReadOnly _iconPx As Integer

    Public Sub New(item As LibraryItem)
        _itemId = item.Id
        _kind = item.Kind
        _iconData = item.IconData

        DialogKit.SetupDialog(Me, $"{item.DisplayName} Properties", False)
        _iconPx = LogicalToDeviceUnits(32)
        _picture.Size = New Size(_iconPx + 8, _iconPx + 8)

        Dim grid = DialogKit.NewGrid()
        ' Row 0 holds the icon preview and the name box. AddRow then places every later labelled
        ' row below them.
        grid.Controls.Add(_picture, 0, 0)
        grid.RowCount = 1
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _name.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        grid.Controls.Add(_name, 1, 0)

        DialogKit.AddRow(grid, "Type:",
            New Label() With {.Text = KindText(item), .AutoSize = True, .Margin = New Padding(0, 6, 0, 6)})

        ' A row holding the text box and a "Browse"/"Change" button beside it.
        Dim targetRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        targetRow.Controls.Add(_target)
        Dim browseButton = DialogKit.NewButton("&Browse…", DialogResult.None)
        browseButton.MinimumSize = New Size(0, 0)
        targetRow.Controls.Add(browseButton)

        ' A web link has no Browse button, so its address box widens from 280 to 340 to fill the
        ' space. A Store app ID can't be typed; its button becomes "Change…", which opens the app
        ' picker in Browse.
        Select Case item.Kind
            Case ItemKind.WebLink
                DialogKit.AddRow(grid, "A&ddress:", targetRow)
                browseButton.Visible = False
                _target.Width = 340
            Case ItemKind.StoreApp
                DialogKit.AddRow(grid, "App ID:", targetRow)
                _target.ReadOnly = True
                browseButton.Text = "&Change…"
            Case Else
                DialogKit.AddRow(grid, "&Target:", targetRow)
        End Select

        ' Arguments and start folder appear only for apps and files. For other kinds the hidden
        ' boxes still hold the item's values, and Apply writes those values back unchanged.
        If item.Kind = ItemKind.Application OrElse item.Kind = ItemKind.File Then
            DialogKit.AddRow(grid, "A&rguments:", _arguments)
            DialogKit.AddRow(grid, "Start &in:", _workDir)
        End If

        DialogKit.AddRow(grid, "Status:", _status)

        Dim buttonsRow As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        Dim changeIconButton = DialogKit.NewButton("Change &Icon…", DialogResult.None)
        Dim usePictureButton = DialogKit.NewButton("Use a &Picture…", DialogResult.None)
        Dim useDefaultButton = DialogKit.NewButton("&Default Icon", DialogResult.None)
        buttonsRow.Controls.AddRange(New Control() {changeIconButton, usePictureButton, useDefaultButton})
        DialogKit.AddRow(grid, "Icon:", buttonsRow)

        Dim optionsBox As New FlowLayoutPanel() With {
            .AutoSize = True, .FlowDirection = FlowDirection.TopDown,
            .Margin = New Padding(0, 6, 0, 0)}
        ' Each kind sees only the options that apply to it, but Apply saves all three checkboxes
        ' for every kind.
        If item.Kind = ItemKind.Application OrElse item.Kind = ItemKind.File Then optionsBox.Controls.Add(_admin)
        If item.Kind = ItemKind.Folder Then optionsBox.Controls.Add(_contents)
        optionsBox.Controls.Add(_hidden)
        DialogKit.AddRow(grid, Nothing, optionsBox)

        _picture.AccessibleName = "Icon"
        _picture.AccessibleRole = System.Windows.Forms.AccessibleRole.Graphic
        DialogKit.SetTip(Me, _name, "The name shown in the menu. Leave it empty to use the file’s own name.")
        DialogKit.SetTip(Me, browseButton, "Choose the file, app or folder this entry opens.")
        DialogKit.SetTip(Me, _arguments, "Extra command-line options passed to the app when it starts.")
        DialogKit.SetTip(Me, _workDir, "The folder the app starts in. Leave it empty for the app’s own folder.")
        DialogKit.SetTip(Me, changeIconButton, "Choose an icon from an app, a DLL or an icon file.")
        DialogKit.SetTip(Me, usePictureButton, "Use a picture (PNG, JPEG and others) as the icon.")
        DialogKit.SetTip(Me, useDefaultButton, "Go back to the icon Windows shows for it.")
        DialogKit.SetTip(Me, _admin, "Always start it with administrator rights. Windows asks for permission each time.")
        DialogKit.SetTip(Me, _contents,
            "Open the folder as a submenu listing what is in it, instead of opening it in File Explorer.")
        DialogKit.SetTip(Me, _hidden,
            "Keep it, but leave it out of the menu. Hold Shift when opening the menu to see hidden entries.")

        Dim okButton = DialogKit.NewButton("OK", DialogResult.OK)
        Dim cancelBtn = DialogKit.NewButton("Cancel", DialogResult.Cancel)
        DialogKit.AddRow(grid, Nothing, DialogKit.ButtonRow(okButton, cancelBtn))
        Controls.Add(grid)
        AcceptButton = okButton
        CancelButton = cancelBtn

        ' Fill in the values.
        _name.Text = item.DisplayName
        ' Controls are filled before the handlers below are attached, so setting these values
        ' triggers none of the dialog's own logic.
        _target.Text = item.Path
        _arguments.Text = item.Arguments
        _workDir.Text = item.WorkingDirectory
        _admin.Checked = item.RunAsAdministrator
        _contents.Checked = item.ShowContents
        _hidden.Checked = item.Hidden
        ' The first preview uses the item's saved kind and path. Later previews go through
        ' EditedItem so they follow the text box.
        PreviewIcon(item)
        ' The first status probe starts as soon as the dialog is built, before it is shown.
        CheckStatus(item)

        ' Browse, ChangeIcon, UseImage and UseDefaultIcon each change the target or _iconData and
        ' then refresh the preview or status themselves.
        AddHandler browseButton.Click, Sub() Browse()
        AddHandler changeIconButton.Click, Sub() ChangeIcon()
        AddHandler usePictureButton.Click, Sub() UseImage()
        AddHandler useDefaultButton.Click, Sub() UseDefaultIcon()
        AddHandler okButton.Click, AddressOf Apply
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' The folder text reflects ShowContents as stored on the item, not the dialog's checkbox. The
    ''' dialog's "Type:" label therefore does not change while editing.
    ''' </summary>
    Public Shared Function KindText(item As LibraryItem) As String
        Select Case item.Kind
            Case ItemKind.Application
                Return "App"
            Case ItemKind.StoreApp
                Return "Microsoft Store app"
            Case ItemKind.WebLink
                Return "Web link"
            Case ItemKind.Folder
                Return If(item.ShowContents, "Folder (shows its contents)", "Folder (opens in File Explorer)")
            Case Else
                Return "File"
        End Select
    End Function

    ' The item as it will be once the dialog is applied, for the icon preview.
    Private Function EditedItem() As LibraryItem
        ' Kind, path and icon bytes are all the preview needs. The path is the untrimmed text box
        ' content, so a changed target shows its own icon before OK is pressed.
        Return New LibraryItem() With {.Kind = _kind, .Path = _target.Text, .IconData = _iconData}
    End Function

    Private Sub PreviewIcon(item As LibraryItem)
        ' A copy of the item with the working icon bytes is passed, so the real item stays
        ' untouched until Apply.
        Dim source = IconSource.ForItem(New LibraryItem() With {
            .Kind = item.Kind, .Path = item.Path, .IconData = _iconData})
        ' GetImage returns an image for immediate display and receives a callback that can replace
        ' it later. The callback skips the update once the dialog has been disposed.
        _picture.Image = IconProvider.GetImage(source, _iconPx,
            Sub(b)
                ' The icon could be loaded from a slow location.
                If Not IsDisposed Then _picture.Image = b
            End Sub)
    End Sub

    ' Shows whether the target is still there. Touching a file on a disconnected
    ' mapped drive can hang for a while.
    Private Sub CheckStatus(item As LibraryItem)
        ' Web links and Store apps have nothing on disk to probe, so they show a dash straight
        ' away.
        If Not item.IsFileSystemItem Then
            _status.Text = "—"
            Return
        End If
        _status.Text = "Checking…"
        Dim path = item.Path
        ' The probe runs off the UI thread, and the continuation runs on the UI context so it
        ' can set the label. A result that arrives after the dialog closes, or after a later
        ' probe has started, is dropped.
        _probeCount += 1
        ' Each probe captures its own number. For example, if Browse starts probe 2 while probe 1
        ' is still waiting, probe 1 finds _probeCount = 2 when it finishes, and its result is
        ' dropped.
        Dim probe = _probeCount
        Task.Run(Function() SafeIO.Probe(path, 2500)).ContinueWith(
            Sub(t)
                If IsDisposed OrElse probe <> _probeCount Then Return
                Select Case t.Result
                    Case PathState.Exists
                        _status.Text = "Available"
                    Case PathState.Missing
                        _status.Text = "Can’t be found. Use Browse to locate it."
                    ' Any state other than Exists or Missing counts as unreachable, not as
                    ' deleted.
                    Case Else
                        _status.Text = "Not available right now (the drive or network location can’t be reached)."
                End Select
            End Sub, Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext)
    End Sub

    Private Sub Browse()
        ' For a Store app, browsing means picking another Store app from the app picker instead of
        ' a file.
        If _kind = ItemKind.StoreApp Then
            Using picker As New AppPickerDialog(False)
                ' Cancelling the picker, or confirming with nothing selected, leaves the target
                ' unchanged.
                If picker.ShowDialog(Me) <> DialogResult.OK OrElse picker.SelectedApps.Count = 0 Then Return
                Dim app = picker.SelectedApps(0)
                ' Only a Store app can replace a Store app's ID. A regular app would change the
                ' item's kind, so the user is told to add it as a new item instead.
                If app.IsStoreApp Then
                    _target.Text = app.Target
                Else
                    MessageBox.Show(Me, "Choose a Microsoft Store app, or remove this item and add the app instead.",
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
            ' The return skips the status check at the end, which has nothing to probe for a Store
            ' app.
            Return
        End If
        ' The dialogs open at the closest folder that still exists on the current target's path,
        ' or at their own default when there is none.
        Dim start = Launcher.NearestExistingFolder(_target.Text)
        If _kind = ItemKind.Folder Then
            Using dialog As New FolderBrowserDialog() With {
                .Description = "Choose the folder"}
                If start IsNot Nothing Then dialog.SelectedPath = start
                If dialog.ShowDialog(Me) = DialogResult.OK Then _target.Text = dialog.SelectedPath
            End Using
        Else
            Using dialog As New OpenFileDialog() With {
                .Title = "Choose the file", .Filter = "All files (*.*)|*.*", .DereferenceLinks = False}
                If start IsNot Nothing Then dialog.InitialDirectory = start
                If dialog.ShowDialog(Me) = DialogResult.OK Then _target.Text = dialog.FileName
            End Using
        End If
        ' The status is checked again even if the file or folder dialog was cancelled, because the
        ' user may have typed a new path before browsing.
        CheckStatus(New LibraryItem() With {.Kind = _kind, .Path = _target.Text})
    End Sub

    Private Sub ChangeIcon()
        ' For files and apps, the icon chooser starts with the current target, which may hold
        ' icons of its own. Store apps and web links have no such file, so it starts empty.
        Dim data = IconChooser.ChooseFromFile(Me,
            If(_kind = ItemKind.StoreApp OrElse _kind = ItemKind.WebLink, "", _target.Text))
        If data IsNot Nothing Then
            _iconData = data
            ' EditedItem is used so the preview combines the new bytes with the target currently
            ' in the text box.
            PreviewIcon(EditedItem())
        End If
    End Sub

    Private Sub UseImage()
        Dim data = IconChooser.ChooseImage(Me)
        If data IsNot Nothing Then
            _iconData = data
            PreviewIcon(EditedItem())
        End If
    End Sub

    Private Sub UseDefaultIcon()
        ' Clearing the bytes brings back the icon Windows shows for the target. The previous
        ' custom icon is lost unless the dialog is cancelled.
        _iconData = Nothing
        PreviewIcon(EditedItem())
    End Sub

    Private Sub Apply(sender As Object, e As EventArgs)
        ' The item is looked up again by id. If it has been removed meanwhile, the dialog closes
        ' and nothing is saved.
        Dim item = LibraryStore.Library.Root.FindItem(_itemId)
        If item Is Nothing Then Return
        Dim itemName = _name.Text.Trim()
        If itemName.Length = 0 Then
            MessageBox.Show(Me, "Type a name.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Resetting DialogResult cancels the close that the OK button's DialogResult would
            ' otherwise cause.
            DialogResult = DialogResult.None
            Return
        End If
        If _kind = ItemKind.WebLink Then
            ' The typed address goes through ItemFromUrl. Only a result of kind WebLink is
            ' accepted, and its Path, not the raw text, is stored.
            Dim link = LibraryEditing.ItemFromUrl(_target.Text, Nothing)
            If link Is Nothing OrElse link.Kind <> ItemKind.WebLink Then
                MessageBox.Show(Me, "Type a web address, for example https://www.contoso.example",
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                DialogResult = DialogResult.None
                Return
            End If
            item.Path = link.Path
        Else
            item.Path = _target.Text.Trim()
        End If
        ' A name equal to item.Name is stored as an empty CustomName, so the item keeps following
        ' its own name instead of a fixed copy of it.
        item.CustomName = If(itemName = item.Name, "", itemName)
        item.Arguments = _arguments.Text.Trim()
        item.WorkingDirectory = _workDir.Text.Trim()
        item.RunAsAdministrator = _admin.Checked
        ' ShowContents is written for every kind, but the checkbox is visible only for folders.
        ' For other kinds it keeps the value loaded from the item.
        item.ShowContents = _contents.Checked
        item.Hidden = _hidden.Checked
        item.IconData = _iconData
        ' MarkChanged runs once after every field has been written.
        LibraryStore.MarkChanged()
    End Sub

End Class
