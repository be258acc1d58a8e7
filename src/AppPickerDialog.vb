'Browse the apps installed on the system - the start-menu shortcuts and
'the Microsoft-Store apps together - in plain language. Search narrows
'the list down. The selection comes back to the caller in SelectedApps.

Public Class AppPickerDialog

    Private ReadOnly _apps As List(Of CatalogApp)
    Private _px As Integer

    ''' <summary>
    ''' Cleared on each OK, so it holds only the last confirmed selection.
    ''' </summary>
    Public ReadOnly Property SelectedApps As New List(Of CatalogApp)

    Public Sub New(multiSelect As Boolean)
        DialogKit.SetupDialog(Me,
            If(multiSelect, "Add Installed Apps", "Choose an App"),
            resizable:=True)
        Me.MinimumSize = New Size(460, 420)
        Me.Size = New Size(560, 560)

        _list.MultiSelect = multiSelect
        _list.Columns.Add("Name", 260)
        _list.Columns.Add("Found in", 220)
        _px = LogicalToDeviceUnits(16)
        _images.ImageSize = New Size(_px, _px)
        _list.SmallImageList = _images

        'Layout

        'Root Layout
        Dim grid As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4}
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        grid.Controls.Add(
            New Label With {
                .Text = If(multiSelect,
                          "Select one or more apps (hold Ctrl to select several):",
                          "Select an app:"),
                          .AutoSize = True,
                          .Margin = New Padding(0, 0, 0, 6)}, 0, 0)

        _search.Margin = New Padding(0, 0, 0, 8)
        _search.AccessibleName = "Search installed apps"
        _list.AccessibleName = "Installed apps"
        DialogKit.SetTip(Me, _search,
                       "Type part of an app’s name to narrow the list.")
        grid.Controls.Add(_search, 0, 1)
        grid.Controls.Add(_list, 0, 2)

        Dim ok = DialogKit.NewButton(If(multiSelect, "Add", "OK"), DialogResult.OK)
        Dim cancel = DialogKit.NewButton("Cancel", DialogResult.Cancel)
        grid.Controls.Add( _
            DialogKit.ButtonRow(ok, cancel), 0, 3)

        Me.Controls.Add(grid)
        Me.AcceptButton = ok
        Me.CancelButton = cancel

        'Get the installed apps and populate the list.
        _apps = AppCatalog.AllAppsSorted()
        ' An empty filter splits into no words, and All over no words is true, so every app is
        ' listed.
        Fill("")

        AddHandler _search.TextChanged,
            Sub() Fill(_search.Text)

        'Down arrow in the search goes to the list so no need to mouse.
        AddHandler _search.KeyDown,
            Sub(s As Object, e As KeyEventArgs)
                ' Only when there is something to move to. The key is then marked handled, so the
                ' text box does not act on it too.
                If e.KeyCode = Keys.Down AndAlso _list.Items.Count > 0 Then
                    _list.Focus()
                    _list.Items(0).Selected = True
                    _list.Items(0).Focused = True
                    e.Handled = True
                End If
            End Sub

        AddHandler _list.DoubleClick, _
            Sub(s, e) ok.PerformClick()

        AddHandler ok.Click,
            Sub() ReturnSelectedApps()

        'set resize event handler
        AddHandler Me.Resize,
            Sub() FitColumns()

        Me.ResumeLayout()
    End Sub

    'Let the name column have a little over half the width of the list's
    'area less the scroll bar.
    Private Sub FitColumns()
        If _list.Columns.Count < 2 Then Return
        ' The scroll bar width is always subtracted, so the columns never force a horizontal
        ' scroll. A 500-pixel client gives w = 483: the name gets 266 and the other column 217.
        Dim w = _list.ClientSize.Width - SystemInformation.VerticalScrollBarWidth
        _list.Columns(0).Width = CInt(w * 0.55)
        _list.Columns(1).Width = w - _list.Columns(0).Width
    End Sub

    Private Sub Fill(filter As String)
        ' Every word must appear somewhere in the name, in any order and any case: "code vis"
        ' matches "Visual Studio Code".
        Dim words = filter.ToLowerInvariant().
                    Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        _list.BeginUpdate()
        _list.Items.Clear()
        For Each app In _apps
            Dim n = app.Name.ToLowerInvariant()
            If words.All(Function(w) n.Contains(w)) Then
                ' Held per app so the icon callback below uses this app's key.
                Dim key = app.Key
                Dim item As New ListViewItem(app.Name) With {.Tag = app}
                item.SubItems.Add(
                        If(app.IsStoreApp, "Microsoft Store",
                        If(app.FolderPath.Length = 0, "Start menu",
                        "Start menu › " + app.FolderPath)))

                ' Images are kept by key across searches, so each key's icon is requested once per
                ' dialog. Apps that share a key share an icon.
                If Not _images.Images.ContainsKey(key) Then
                    ' When a later image arrives, it replaces the one under this key. Listed items
                    ' with the key are pointed at it again, unless the dialog has been disposed.
                    Dim icon = IconProvider.GetImage(app.Icon, _px,
                        Sub(b)
                            If Not Me.IsDisposed Then
                                If _images.Images.ContainsKey(key) Then
                                    _images.Images.RemoveByKey(key)
                                End If
                                _images.Images.Add(key, b)
                                For Each it As ListViewItem In _list.Items
                                    If CType(it.Tag, CatalogApp).Key = key Then _
                                           it.ImageKey = key
                                Next
                            End If
                        End Sub
                        )
                    ' The image returned now is shown at once; the callback, if it runs, swaps it
                    ' under the same key.
                    _images.Images.Add(key, icon)
                End If

                item.ImageKey = key
                _list.Items.Add(item)
            End If
        Next
        _list.EndUpdate()
        ' Single-select preselects the first match so Enter picks it. Multi-select starts with
        ' nothing selected.
        If _list.Items.Count > 0 AndAlso Not _list.MultiSelect Then _
                  _list.Items(0).Selected = True
    End Sub

    Private Sub ReturnSelectedApps()
        SelectedApps.Clear()
        For Each it As ListViewItem In _list.SelectedItems
            SelectedApps.Add(CType(it.Tag, CatalogApp))
        Next
        ' Nothing selected sets DialogResult to None, which keeps the dialog open.
        If SelectedApps.Count = 0 Then Me.DialogResult = DialogResult.None
    End Sub

End Class
