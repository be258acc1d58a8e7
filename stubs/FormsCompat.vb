' Stand-in for the Windows Forms members of .NET Framework 4.7+ / .NET that Mono's Windows Forms lacks:
' Control.DeviceDpi, Control.LogicalToDeviceUnits and ToolStripDropDownItem.HasDropDown, as extension
' methods of the same names so that their callers stay as they are.
Imports System.Runtime.CompilerServices

Public Module FormsCompat

    ''' <summary>The DPI of the screen the control is drawn on; 96 when it can't be read.</summary>
    <Extension>
    Public Function DeviceDpi(control As Control) As Integer
        Try
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                Return CInt(Math.Round(g.DpiX))
            End Using
        Catch ex As Exception
            Return 96
        End Try
    End Function

    ''' <summary>Scales a size in logical (96 DPI) units to the control's device pixels.</summary>
    <Extension>
    Public Function LogicalToDeviceUnits(control As Control, value As Integer) As Integer
        Return CInt(Math.Round(value * control.DeviceDpi() / 96.0))
    End Function

    ''' <summary>Whether the item has a drop-down with items in it.</summary>
    <Extension>
    Public Function HasDropDown(item As ToolStripDropDownItem) As Boolean
        Return item.HasDropDownItems
    End Function

End Module
