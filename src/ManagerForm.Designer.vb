Partial Class ManagerForm
    Inherits Form

    Private ReadOnly _mainMenu As MenuStrip = New MenuStrip()
    Private ReadOnly _toolbar As ToolStrip = New ToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden, .Padding = New Padding(6, 2, 6, 2)}
    Private ReadOnly _split As SplitContainer = New SplitContainer() With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1}
    Private ReadOnly _tree As TreeView = New TreeView() With {.Dock = DockStyle.Fill, .HideSelection = False, .AllowDrop = True, .LabelEdit = True, .ShowLines = False, .FullRowSelect = True, .BorderStyle = BorderStyle.None}
    Private ReadOnly _list As ListView = New ListView() With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .AllowDrop = True, .LabelEdit = True, .MultiSelect = True, .BorderStyle = BorderStyle.None}
    Private ReadOnly _status As StatusStrip = New StatusStrip()
    Private ReadOnly _statusLabel As ToolStripStatusLabel = New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly _treeImages As ImageList = New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit}
    Private ReadOnly _smallImages As ImageList = New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit}
    Private ReadOnly _largeImages As ImageList = New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _treeImages.Dispose()
            _smallImages.Dispose()
            _largeImages.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
