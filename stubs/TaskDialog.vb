' Stands in for the TaskDialog family of Windows Forms (.NET 5 and later), which Mono's Windows
' Forms lacks: a plain modal form with only the members this program uses.
Imports System.Text.RegularExpressions

Namespace Global.System.Windows.Forms

    ''' <summary>
    ''' Shows a page as a modal dialog and returns the button that closed it.
    ''' </summary>
    Public Class TaskDialog

        Private ReadOnly _form As New Form() With {
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .KeyPreview = True}
        Private _page As TaskDialogPage
        Private _result As TaskDialogButton

        Private Sub New()
            AddHandler _form.Shown, Sub() _page.OnCreated()
            ' Escape closes the dialog whenever its close box would.
            AddHandler _form.KeyDown, Sub(s, e) If e.KeyCode = Keys.Escape AndAlso _form.ControlBox Then _form.Close()
            AddHandler _form.FormClosed, Sub() _page.BoundDialog = Nothing
        End Sub

        Public Shared Function ShowDialog(page As TaskDialogPage, startupLocation As TaskDialogStartupLocation) As TaskDialogButton
            Return ShowDialog(Nothing, page, startupLocation)
        End Function

        ''' <summary>
        ''' Returns the button clicked, the very instance the page holds; closing the dialog any
        ''' other way returns <see cref="TaskDialogButton.Cancel"/>.
        ''' </summary>
        Public Shared Function ShowDialog(owner As IWin32Window, page As TaskDialogPage, startupLocation As TaskDialogStartupLocation) As TaskDialogButton
            Dim dialog As New TaskDialog()
            Using form = dialog._form
                form.StartPosition = If(owner IsNot Nothing AndAlso startupLocation = TaskDialogStartupLocation.CenterOwner,
                                        FormStartPosition.CenterParent, FormStartPosition.CenterScreen)
                dialog.ShowPage(page)
                form.ShowDialog(owner)
            End Using
            Return If(dialog._result, TaskDialogButton.Cancel)
        End Function

        Public Sub Close()
            _form.Close()
        End Sub

        ''' <summary>Binds <paramref name="page"/> and shows it; a page shown in place of another is created at once.</summary>
        Friend Sub ShowPage(page As TaskDialogPage)
            _page = page
            page.BoundDialog = Me
            Build()
            If _form.Visible Then page.OnCreated()
        End Sub

        ''' <summary>Lays the bound page out afresh; also called when its heading or text changes.</summary>
        Friend Sub Build()
            Const W = 480
            Dim p = _page
            _form.SuspendLayout()
            Dim old = _form.Controls.Cast(Of Control)().ToList()
            _form.Controls.Clear()
            ' A progress bar belongs to its TaskDialogProgressBar and is added again.
            For Each c In old.Where(Function(o) TypeOf o IsNot ProgressBar)
                c.Dispose()
            Next
            _form.Text = p.Caption
            _form.ControlBox = p.AllowCancel OrElse p.Buttons.Contains(TaskDialogButton.Cancel)
            Dim x = 12, y = 12
            If p.Icon IsNot Nothing Then
                _form.Controls.Add(New PictureBox() With {.Image = p.Icon.Image, .Bounds = New Rectangle(12, 12, 32, 32)})
                x = 56
            End If
            y = AddLabel(p.Heading, New Font(_form.Font.FontFamily, 12), x, y, W - x - 12)
            y = AddLabel(p.Text, _form.Font, x, y, W - x - 12)
            If p.ProgressBar IsNot Nothing Then
                p.ProgressBar.Bar.Bounds = New Rectangle(x, y, W - x - 12, 16)
                _form.Controls.Add(p.ProgressBar.Bar)
                y += 28
            End If
            For Each b In p.Buttons.OfType(Of TaskDialogCommandLinkButton)()
                AddButton(b, b.Text & Environment.NewLine & b.DescriptionText, New Rectangle(x, y, W - x - 12, 52)).TextAlign = ContentAlignment.MiddleLeft
                y += 56
            Next
            ' The other buttons sit in one row at the right, the verification box at its left.
            y += 8
            Dim right = W - 12
            For Each b In p.Buttons.Where(Function(o) TypeOf o IsNot TaskDialogCommandLinkButton).Reverse()
                Dim width = Math.Max(88, TextRenderer.MeasureText(b.Text, _form.Font).Width + 24)
                right -= width
                AddButton(b, b.Text, New Rectangle(right, y, width, 28))
                right -= 8
            Next
            If p.Verification IsNot Nothing Then
                Dim box As New CheckBox() With {.Text = p.Verification.Text, .Checked = p.Verification.Checked, .AutoSize = True, .Location = New Point(12, y + 5)}
                AddHandler box.CheckedChanged, Sub() p.Verification.Checked = box.Checked
                _form.Controls.Add(box)
            End If
            y += 40
            If p.Footnote IsNot Nothing Then
                ' With links enabled, each <a href="...">text</a> shows as its text, linked to its href.
                Dim s = p.Footnote.Text, shown As New System.Text.StringBuilder(), links As New List(Of LinkLabel.Link), last = 0
                If p.EnableLinks Then
                    For Each m As Match In Regex.Matches(s, "<a href=""([^""]*)"">(.*?)</a>")
                        shown.Append(s, last, m.Index - last)
                        links.Add(New LinkLabel.Link(shown.Length, m.Groups(2).Length, m.Groups(1).Value))
                        shown.Append(m.Groups(2).Value)
                        last = m.Index + m.Length
                    Next
                End If
                shown.Append(s.Substring(last))
                Dim label As New LinkLabel() With {.Text = shown.ToString(), .Bounds = New Rectangle(12, y, W - 24, 20)}
                label.Links.Clear()
                links.ForEach(Sub(l) label.Links.Add(l))
                AddHandler label.LinkClicked, Sub(sender, e) p.OnLinkClicked(CStr(e.Link.LinkData))
                _form.Controls.Add(label)
                y += 32
            End If
            _form.ClientSize = New Size(W, y)
            ' Without a default button the first one is, as in a task dialog. It takes the focus: through
            ' ActiveControl before the form shows, through Focus on a page navigated to.
            Dim defaultButton = If(p.DefaultButton, p.Buttons.FirstOrDefault())
            _form.AcceptButton = defaultButton?.Control
            _form.ResumeLayout()
            _form.ActiveControl = defaultButton?.Control
            defaultButton?.Control.Focus()
        End Sub

        Private Function AddLabel(text As String, font As Font, x As Integer, y As Integer, width As Integer) As Integer
            If String.IsNullOrEmpty(text) Then Return y
            Dim height = TextRenderer.MeasureText(text, font, New Size(width, 0), TextFormatFlags.WordBreak).Height
            _form.Controls.Add(New Label() With {.Text = text, .Font = font, .Bounds = New Rectangle(x, y, width, height)})
            Return y + height + 10
        End Function

        Private Function AddButton(b As TaskDialogButton, text As String, bounds As Rectangle) As Button
            Dim c As New Button() With {.Text = text, .Bounds = bounds, .Enabled = b.Enabled}
            b.Control = c
            AddHandler c.Click, Sub()
                                    b.OnClick()
                                    If b.AllowCloseDialog Then
                                        _result = b
                                        _form.Close()
                                    End If
                                End Sub
            _form.Controls.Add(c)
            Return c
        End Function

    End Class

    ''' <summary>What a task dialog shows; changes to its heading and text show at once.</summary>
    Public Class TaskDialogPage
        Private _heading, _text As String

        Public Property Caption As String
        Public Property Icon As TaskDialogIcon
        Public Property AllowCancel As Boolean
        Public Property Verification As TaskDialogVerificationCheckBox
        Public ReadOnly Property Buttons As New List(Of TaskDialogButton)
        Public Property DefaultButton As TaskDialogButton
        Public Property ProgressBar As TaskDialogProgressBar
        Public Property EnableLinks As Boolean
        Public Property Footnote As TaskDialogFootnote
        ''' <summary>The dialog showing this page; Nothing before it shows, after it closes or is navigated away from.</summary>
        Public Property BoundDialog As TaskDialog

        Public Event Created As EventHandler
        Public Event LinkClicked As EventHandler(Of TaskDialogLinkClickedEventArgs)

        Public Property Heading As String
            Get
                Return _heading
            End Get
            Set(value As String)
                _heading = value
                BoundDialog?.Build()
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                BoundDialog?.Build()
            End Set
        End Property

        ''' <summary>Shows <paramref name="page"/> in this page's dialog instead.</summary>
        Public Sub Navigate(page As TaskDialogPage)
            Dim dialog = BoundDialog
            BoundDialog = Nothing
            dialog.ShowPage(page)
        End Sub

        Friend Sub OnCreated()
            RaiseEvent Created(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnLinkClicked(href As String)
            RaiseEvent LinkClicked(Me, New TaskDialogLinkClickedEventArgs(href))
        End Sub
    End Class

    ''' <summary>A button; the standard ones are shared instances, so the one clicked compares by reference.</summary>
    Public Class TaskDialogButton
        Private _enabled As Boolean

        Public Shared ReadOnly Property Cancel As New TaskDialogButton("Cancel")
        Public Shared ReadOnly Property Close As New TaskDialogButton("Close")

        ''' <summary>The button on screen while its page shows.</summary>
        Friend Control As Button

        Public Sub New(text As String, Optional enabled As Boolean = True, Optional allowCloseDialog As Boolean = True)
            Me.Text = text
            _enabled = enabled
            Me.AllowCloseDialog = allowCloseDialog
        End Sub

        Public Property Text As String
        Public Property AllowCloseDialog As Boolean
        Public Event Click As EventHandler

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                If Control IsNot Nothing Then Control.Enabled = value
            End Set
        End Property

        Friend Sub OnClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A large button with a second line describing it.</summary>
    Public Class TaskDialogCommandLinkButton
        Inherits TaskDialogButton

        Public Sub New(text As String, Optional descriptionText As String = Nothing, Optional enabled As Boolean = True, Optional allowCloseDialog As Boolean = True)
            MyBase.New(text, enabled, allowCloseDialog)
            Me.DescriptionText = descriptionText
        End Sub

        Public Property DescriptionText As String
    End Class

    Public Class TaskDialogVerificationCheckBox
        Public Sub New(text As String, Optional checked As Boolean = False)
            Me.Text = text
            Me.Checked = checked
        End Sub

        Public Property Text As String
        Public Property Checked As Boolean
    End Class

    Public Class TaskDialogFootnote
        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public Property Text As String
    End Class

    Public Class TaskDialogLinkClickedEventArgs
        Inherits EventArgs

        Friend Sub New(href As String)
            LinkHref = href
        End Sub

        Public ReadOnly Property LinkHref As String
    End Class

    Public Class TaskDialogIcon
        Public Shared ReadOnly Property Information As New TaskDialogIcon(SystemIcons.Information)
        Public Shared ReadOnly Property Warning As New TaskDialogIcon(SystemIcons.Warning)

        Friend ReadOnly Image As Image

        Private Sub New(icon As Icon)
            Image = icon.ToBitmap()
        End Sub
    End Class

    ''' <summary>A progress bar whose changes show at once; it keeps its own bar on screen.</summary>
    Public Class TaskDialogProgressBar
        Friend ReadOnly Bar As New ProgressBar()

        Public Sub New(Optional state As TaskDialogProgressBarState = TaskDialogProgressBarState.Normal)
            Me.State = state
        End Sub

        Public Property State As TaskDialogProgressBarState
            Get
                Return If(Bar.Style = ProgressBarStyle.Marquee, TaskDialogProgressBarState.Marquee, TaskDialogProgressBarState.Normal)
            End Get
            Set(value As TaskDialogProgressBarState)
                Bar.Style = If(value = TaskDialogProgressBarState.Marquee, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
            End Set
        End Property

        Public Property Minimum As Integer
            Get
                Return Bar.Minimum
            End Get
            Set(value As Integer)
                Bar.Minimum = value
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return Bar.Maximum
            End Get
            Set(value As Integer)
                Bar.Maximum = value
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return Bar.Value
            End Get
            Set(value As Integer)
                Bar.Value = value
            End Set
        End Property
    End Class

    Public Enum TaskDialogProgressBarState
        Normal
        Marquee
    End Enum

    Public Enum TaskDialogStartupLocation
        CenterScreen
        CenterOwner
    End Enum

End Namespace
