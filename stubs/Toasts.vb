' Stands in for Windows' toast notifications (Windows.UI.Notifications, Windows.Data.Xml.Dom), which
' can't be had off Windows: a toast shows as a small tool window at the screen's bottom-right corner.
Imports System.Threading
Imports Windows.Data.Xml.Dom

Namespace Global.Windows.Data.Xml.Dom

    ''' <summary>The toast's XML.</summary>
    Public Class XmlDocument
        Friend Root As XElement

        Public Sub LoadXml(xml As String)
            Root = XElement.Parse(xml)
        End Sub
    End Class

End Namespace

Namespace Global.Windows.UI.Notifications

    Public Enum NotificationSetting
        Enabled
    End Enum

    Public Class ToastNotificationManager
        Public Shared Function CreateToastNotifier(applicationId As String) As ToastNotifier
            Return New ToastNotifier()
        End Function
    End Class

    Public Class ToastNotifier
        ''' <summary>Toasts are always on here.</summary>
        Public ReadOnly Property Setting As NotificationSetting = NotificationSetting.Enabled

        ''' <summary>
        ''' Shows the toast's texts, the first in bold, and its action buttons. A click on an
        ''' action activates the toast with the action's arguments, a click elsewhere with the
        ''' toast's launch arguments, and either closes it; closing it otherwise dismisses it.
        ''' </summary>
        Public Sub Show(notification As ToastNotification)
            Const W = 360
            Dim toast = notification.Content.Root
            Dim window As New Form() With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .Text = Application.ProductName,
                .ShowInTaskbar = False, .TopMost = True, .StartPosition = FormStartPosition.Manual}
            Dim activated = False
            Dim activate = Sub(arguments As String)
                               activated = True
                               window.Close()
                               notification.OnActivated(arguments)
                           End Sub
            Dim y = 10
            For Each t In toast.Descendants("text")
                Dim font = If(y = 10, New Font(window.Font, FontStyle.Bold), window.Font)
                Dim height = TextRenderer.MeasureText(t.Value, font, New Size(W - 20, 0), TextFormatFlags.WordBreak).Height
                Dim label As New Label() With {.Text = t.Value, .Font = font, .Bounds = New Rectangle(10, y, W - 20, height)}
                AddHandler label.Click, Sub() activate(If(toast.@launch, ""))
                window.Controls.Add(label)
                y += height + 6
            Next
            Dim actions = toast.Descendants("action").ToList()
            For i = 0 To actions.Count - 1
                Dim arguments = actions(i).@arguments
                Dim width = (W - 20 - 8 * (actions.Count - 1)) \ actions.Count
                Dim button As New Button() With {.Text = actions(i).@content, .Bounds = New Rectangle(10 + i * (width + 8), y + 4, width, 28)}
                AddHandler button.Click, Sub() activate(arguments)
                window.Controls.Add(button)
            Next
            If actions.Count > 0 Then y += 40
            AddHandler window.Click, Sub() activate(If(toast.@launch, ""))
            AddHandler window.FormClosed, Sub() If Not activated Then notification.OnDismissed()
            window.ClientSize = New Size(W, y + 4)
            Dim area = Screen.PrimaryScreen.WorkingArea
            window.Location = New Point(area.Right - window.Width - 12, area.Bottom - window.Height - 12)
            window.Show()
        End Sub
    End Class

    ''' <summary>A toast; as on Windows, its events are raised on a thread-pool thread.</summary>
    Public Class ToastNotification
        Public Sub New(content As XmlDocument)
            Me.Content = content
        End Sub

        Public ReadOnly Property Content As XmlDocument

        Public Event Activated(sender As ToastNotification, args As Object)
        Public Event Dismissed(sender As ToastNotification, args As Object)
        ''' <summary>Never raised here: a toast window always shows.</summary>
        Public Event Failed(sender As ToastNotification, args As Object)

        Friend Sub OnActivated(arguments As String)
            ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Activated(Me, New ToastActivatedEventArgs(arguments)))
        End Sub

        Friend Sub OnDismissed()
            ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Dismissed(Me, Nothing))
        End Sub
    End Class

    Public Class ToastActivatedEventArgs
        Friend Sub New(arguments As String)
            Me.Arguments = arguments
        End Sub

        Public ReadOnly Property Arguments As String
    End Class

End Namespace
