Partial Class FolderPickerDialog
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _images.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _tree As New TreeView With {
        .HideSelection = False, .Dock = DockStyle.Fill, .ShowLines = True}
    Private ReadOnly _images As New ImageList With {.ColorDepth = ColorDepth.Depth32Bit}

End Class
