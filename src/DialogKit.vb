Imports System.Runtime.CompilerServices

Module DialogKit

    'Shared dialog layout kit.  This is the *only* place dialog chrome and
    'spacing are defined, so every dialog in the program looks alike:
    'a fixed or sizable dialog window with one pad, labels that size to their text,
    'field grids that size their text columns to their contents, and
    'buttons packed against the right-hand wall.
    'Nothing here decides what a dialog says — that stays in each dialog.
    'It only removes the fixed cost of building another one.

    Private ReadOnly TipsByForm As New ConditionalWeakTable(Of Form, ToolTip)

    ''Set up a dialog.  A fixed-size dialog by default; pass resizable to
    ''get a real window the user can make bigger.  A resizable one is not
    ''auto-sized; the caller sets its Size and MinimumSize.
    Public Sub SetupDialog(f As Form, title As String, Optional resizable As Boolean = False)
        ' Layout stays suspended on return; the dialog's constructor must call ResumeLayout once
        ' it has added its controls.
        f.SuspendLayout()
        f.AutoScaleDimensions = New SizeF(96, 96)
        f.AutoScaleMode = AutoScaleMode.Dpi
        f.Text = title
        f.FormBorderStyle = If(resizable, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
        f.MaximizeBox = False
        f.MinimizeBox = False
        f.ShowInTaskbar = False
        f.ShowIcon = False
        f.StartPosition = FormStartPosition.CenterParent
        f.Padding = New Padding(12)
        ' Runs at Load rather than now, so it comes after the constructor has added every control.
        AddHandler f.Load, Sub() Theme.Apply(f)
        ' Only fixed dialogs size to their contents. GrowAndShrink would override the Size and
        ' MinimumSize the caller sets on a resizable one.
        If Not resizable Then
            f.AutoSize = True
            f.AutoSizeMode = AutoSizeMode.GrowAndShrink
        End If
    End Sub

    ''A right-aligned row of buttons.  Made of buttons only, so no caller can
    ''accidentally put anything after them: everything that ends a dialog is in
    ''this row and nothing else is.  Buttons are given left-to-right; the row
    ''packs them toward the right wall.
    Public Function ButtonRow(ParamArray buttons As Button()) As FlowLayoutPanel
        Dim row As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 12, 0, 0),
            .WrapContents = False
        }
        ' A RightToLeft flow puts the first control added against the right wall. Adding in
        ' reverse keeps the given order on screen: ButtonRow(ok, cancel) puts Cancel at the wall
        ' and OK to its left.
        For Each b In buttons.Reverse()
            b.AutoSize = True
            ' 88 is a floor only; AutoSize still widens a button for longer text.
            b.MinimumSize = New Size(88, 0)
            row.Controls.Add(b)
        Next
        Return row
    End Function

    ''Build a dialog button with the standard sizing.  The result is set here,
    ''so each call site names the result and nothing about the button's size.
    Public Function NewButton(text As String,
                      Optional result As DialogResult = DialogResult.None) As Button
        Return New Button With {
            .Text = text,
            .DialogResult = result,
            .AutoSize = True,
            .MinimumSize = New Size(88, 0),
            .UseVisualStyleBackColor = True
        }
    End Function

    ''Build a row label for the left wall of a grid.
    Public Function NewLabel(text As String) As Label
        Return New Label With {
            .Text = text,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 6, 8, 6)
        }
    End Function

    ''A two-column field grid: label on the left, field on the right, the label
    ''column sizing to its contents and the field column taking the rest.
    Public Function NewGrid() As TableLayoutPanel
        Dim g As New TableLayoutPanel With {
            .ColumnCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill
        }
        ' The label column is as wide as its widest label, and the field column gets the rest.
        g.ColumnStyles.Add( _
            New ColumnStyle(SizeType.AutoSize))
        g.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Return g
    End Function

    ''Explain what a control does, in words for a user who cannot see it.  A
    ''title bar says what the dialog is; a tooltip is what a sighted reader gets
    ''when they point at a control, and a screen reader is given the same words.
    Public Sub SetTip(owner As Form, c As Control, text As String)
        ' One ToolTip per form, made on the first SetTip for that form. The weak table does not
        ' keep the form alive, and the tip is disposed with the form.
        TipsByForm.GetValue(
            owner,
            Function(f)
                Dim t As New ToolTip With {
                    .AutoPopDelay = 15000
                }
                AddHandler f.Disposed, Sub()
                                           t.Dispose()
                                       End Sub
                Return t
            End Function) _
                        .SetToolTip(c, text)

        ' Screen readers get the same words the tooltip shows.
        c.AccessibleDescription = text
    End Sub

    Private Sub NameAfterLabel(field As Control, label As String)

        ' Turns a visible label into a spoken name: "&Folder name:" becomes "Folder name".
        Dim name = label.Replace("&", "").TrimEnd(":"c, " "c)

        Dim target = field
        ' For a panel, the name goes on its first text box, combo box or label. If it has none,
        ' nothing is named.
        If TypeOf field Is FlowLayoutPanel OrElse
           TypeOf field Is TableLayoutPanel Then
            target = field.Controls.Cast(Of Control)().
                     FirstOrDefault(Function(c)
                                        Return TypeOf c Is TextBoxBase OrElse
                                               TypeOf c Is ComboBox OrElse
                                               TypeOf c Is Label
                                    End Function)
        End If
        ' A name the caller set already is kept.
        If target IsNot Nothing AndAlso
           String.IsNullOrEmpty(target.AccessibleName) Then
            target.AccessibleName = name
        End If
    End Sub

    ''Add one row to a grid of this layout: a label in column one, its control
    ''in column two.  Most row additions intend a label.  If a control in the
    ''grid is not bound to a label, pass Nothing as the label to spread the
    ''control across the entire row.
    Public Sub AddRow(grid As TableLayoutPanel, label As String, field As Control)
        If label IsNot Nothing Then NameAfterLabel(field, label)
        ' The new row's index is the current RowCount, so rows must be appended only through here
        ' to keep indexes and RowStyles in step.
        Dim rowIndex = grid.RowCount
        grid.RowCount += 1
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        If label IsNot Nothing Then grid.Controls.Add(
            NewLabel(label), 0, rowIndex)
        ' Adds left and right to any anchors already set, so the field stretches across its
        ' column.
        field.Anchor = field.Anchor Or AnchorStyles.Left Or AnchorStyles.Right
        If label Is Nothing Then
            grid.Controls.Add(field, 0, rowIndex)
            grid.SetColumnSpan(field, 2)
        Else
            grid.Controls.Add(field, 1, rowIndex)
        End If
    End Sub
End Module
