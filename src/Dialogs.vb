Imports System.ComponentModel

''' <summary>
''' The Add Web Link dialog: an address and a name, built from the shared <see cref="DialogKit"/>
''' pieces (a two-column grid and an Add/Cancel button row).
''' </summary>
Public Class WebLinkDialog
    Inherits Form

    ''' <summary>
    ''' The address row is added first, so Tab moves from the address to the name.
    ''' </summary>
    Private ReadOnly _name As TextBox = New TextBox() With {.Width = 320}
    Private ReadOnly _address As TextBox = New TextBox() With {.Width = 320}

    Public Sub New()
        DialogKit.SetupDialog(Me, "Add Web Link", False)

        Dim grid As TableLayoutPanel = DialogKit.NewGrid()
        DialogKit.AddRow(grid, "&Address:", _address)
        DialogKit.AddRow(grid, "&Name:", _name)

        Dim addButton As Button = DialogKit.NewButton("Add", DialogResult.OK)
        Dim cancelButtonControl As Button = DialogKit.NewButton("Cancel", DialogResult.Cancel)
        DialogKit.AddRow(grid, Nothing, DialogKit.ButtonRow(addButton, cancelButtonControl))

        Controls.Add(grid)
        ' Enter presses Add, so the same check below runs whether the user clicks or presses
        ' Enter.
        Me.AcceptButton = addButton
        Me.CancelButton = cancelButtonControl

        AddHandler addButton.Click,
            Sub()
                ' Result is set on every attempt, so a rejected address leaves it Nothing rather
                ' than keeping an earlier item.
                Result = LibraryEditing.ItemFromUrl(_address.Text, _name.Text)
                If Result Is Nothing Then
                    MessageBox.Show(Me, "Type a web address, for example https://wellatec.com", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Add carries DialogResult.OK, which would close the dialog; setting None
                    ' keeps it open so the user can correct the address.
                    DialogResult = DialogResult.None
                    _address.Focus()
                End If
            End Sub

        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Hidden from designer serialization, so the designer never writes a Result value into
    ''' generated code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Result As LibraryItem
End Class

''' <summary>
''' Picks icon images. Two routes, both ending in <see cref="IconTools.ToPng"/>:
''' an icon from a file (via the system's PickIconDlg, which sees every icon a file
''' carries), or any picture image, scaled to <see cref="StoredSize"/>.
''' </summary>
Public NotInheritable Class IconChooser
    ''' <summary>Side of a stored icon image, in pixels.</summary>
    Public Const StoredSize As Integer = 64

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lets the user choose an icon from a source file or link. Returns it as PNG
    ''' or <c>Nothing</c> if cancelled. The dialog opens on <paramref name="initialFile"/> when
    ''' it is an existing file; otherwise on the system's <c>imageres.dll</c>.
    ''' </summary>
    Public Shared Function ChooseFromFile(owner As IWin32Window, initialFile As String) As Byte()
        Dim path As String = SafeIO.ExpandPath(initialFile)
        ' A missing, unreachable or directory path falls back to imageres.dll, so the picker
        ' always opens on a file that holds icons.
        If String.IsNullOrEmpty(path) OrElse SafeIO.Probe(path, 1500) <> PathState.Exists OrElse SafeIO.IsDirectory(path) Then
            path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "imageres.dll")
        End If

        ' The picker writes the chosen file back into this buffer, so after the call it names the
        ' file the icon came from, which may not be the one it opened on.
        Dim filePath As New Text.StringBuilder(path, 1024)
        Dim index As Integer = 0
        ' Zero means the user cancelled. Otherwise index holds the chosen icon's position in that
        ' file.
        If NativeMethods.PickIconDlg(If(owner Is Nothing, IntPtr.Zero, owner.Handle), filePath, CUInt(filePath.Capacity), index) = 0 Then
            Return Nothing
        End If

        Using extracted As Bitmap = IconTools.ExtractIcon(filePath.ToString(), index, StoredSize)
            If extracted Is Nothing Then
                MessageBox.Show(owner, "That icon couldn’t be read.", AppInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If
            Return IconTools.ToPng(extracted)
        End Using
    End Function

    ''' <summary>
    ''' Lets the user choose an image file and returns it scaled to <see cref="StoredSize"/> in PNG form, or Nothing if cancelled.
    ''' </summary>
    Public Shared Function ChooseImage(owner As IWin32Window) As Byte()
        Using dialog As New OpenFileDialog()
            dialog.Title = "Choose a Picture for the Icon"
            dialog.Filter = "Pictures (*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.ico)|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.ico|All files (*.*)|*.*"
            dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)

            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return Nothing

            Try
                Dim source As Image
                ' Icon files are opened at the stored size so the closest-sized image inside is
                ' used, not simply the first one.
                If dialog.FileName.EndsWith(".ico", StringComparison.OrdinalIgnoreCase) Then
                    Using ico As New Icon(dialog.FileName, StoredSize, StoredSize)
                        source = ico.ToBitmap()
                    End Using
                Else
                    ' Copying into a new Bitmap lets the stream close here, because an image from
                    ' Image.FromStream needs its stream kept open for as long as the image lives.
                    Using stream As New IO.FileStream(dialog.FileName, IO.FileMode.Open, IO.FileAccess.Read)
                        Using img As Image = Image.FromStream(stream)
                            source = New Bitmap(img)
                        End Using
                    End Using
                End If

                Try
                    Using scaled As Bitmap = IconTools.Scale(source, StoredSize)
                        Return IconTools.ToPng(scaled)
                    End Using
                Finally
                    ' The source is disposed whether scaling or encoding succeeds or throws; the
                    ' outer Catch still reports the failure.
                    source.Dispose()
                End Try
            Catch ex As Exception
                ' Any read or decode failure is logged and shown, then returns Nothing, the same
                ' result as a cancel.
                AppLog.Caught(ex)
                MessageBox.Show(owner, "That picture couldn’t be read." & Environment.NewLine & ex.Message, AppInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End Try
        End Using
    End Function

End Class
