Partial Class AppPickerDialog
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _images.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _search As New TextBox With {
        .Dock = DockStyle.Fill}
    Private ReadOnly _list As New ListView With {
        .View = View.Details, .FullRowSelect = True, .HideSelection = False,
        .Dock = DockStyle.Fill, .HeaderStyle = ColumnHeaderStyle.Nonclickable}
    Private ReadOnly _images As New ImageList With {.ColorDepth = ColorDepth.Depth32Bit}

End Class
