' An inline search box that takes the full width of the menu hosting it.
Public Class MenuSearchBox
    Inherits ToolStripTextBox

    Public Sub New()
        MinimumWidth = 200
    End Sub

    ' The width the box asks for; the box never gets narrower than half of it.
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property MinimumWidth As Integer

    Public Overrides Function GetPreferredSize(constrainingSize As Size) As Size
        ' Falls back to 23 pixels high while no control is hosted.
        Return New Size(MinimumWidth, If(Control?.Height, 23))
    End Function

    ' The hosted text box is sized by Stretch alone, so a resize of it is
    ' not passed on to the item.
    Protected Overrides Sub OnHostedControlResize(e As EventArgs)
    End Sub

    ' Whenever the item moves or resizes, stretch the text box again.
    Protected Overrides Sub OnBoundsChanged()
        MyBase.OnBoundsChanged()
        Stretch()
    End Sub

    Public Sub Stretch()
        Try
            Dim drop = Owner
            If drop Is Nothing OrElse Me.Control Is Nothing OrElse Me.IsDisposed Then Return
            ' computed fresh from the menu's width every time, never read back
            ' from the item's own width
            Dim inset = (4 * drop.DeviceDpi) \ 96
            Dim fitted As New Rectangle(inset,
                Me.Bounds.Y + (Me.Bounds.Height - Control.Height) \ 2,
                Math.Max(MinimumWidth \ 2, drop.Width - 2 * inset), Control.Height)
            ' Assigned only on change to avoid needless relayout of the hosted box.
            If Control.Bounds <> fitted Then Control.Bounds = fitted
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub
End Class
