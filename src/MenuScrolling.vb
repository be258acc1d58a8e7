Imports System.Reflection

' A tall drop-down menu shows scroll arrows, but the mouse wheel does not scroll
' it.  The drop-down's scroll buttons and scroll method are internal, so they
' are reached by reflection.  Each lookup is done once, when the type is first
' used.  If a member can't be found (another .NET release), Available is false
' and the drop-downs keep their built-in behaviour instead of crashing.
Public NotInheritable Class MenuScrolling
    Private Const WM_MOUSEWHEEL As Integer = &H20A

    Private Sub New()
    End Sub

    Private Shared ReadOnly Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>
    ''' A failed lookup is logged and yields Nothing, which makes Available false.
    ''' </summary>
    Private Shared Function Find(Of T As Class)(lookup As Func(Of T)) As T
        Try
            Return lookup.Invoke()
        Catch ex As Exception
            AppLog.Caught(ex)
            Return Nothing
        End Try
    End Function

    Private Shared ReadOnly UpProperty As PropertyInfo = Find(Function() GetType(ToolStripDropDownMenu).GetProperty("UpScrollButton", Flags))
    Private Shared ReadOnly DownProperty As PropertyInfo = Find(Function() GetType(ToolStripDropDownMenu).GetProperty("DownScrollButton", Flags))
    Private Shared ReadOnly RequiresProperty As PropertyInfo = Find(Function() GetType(ToolStripDropDown).GetProperty("RequiresScrollButtons", Flags))
    Private Shared ReadOnly ScrollMethod As MethodInfo = Find(Function() GetType(ToolStripDropDownMenu).GetMethod("ScrollInternal", Flags, Nothing, New Type() {GetType(Boolean)}, Nothing))

    ' False when any reflected member is missing: then nothing here does
    ' anything and the built-in drop-downs stay as they are.
    Private Shared ReadOnly Property Available As Boolean
        Get
            Return UpProperty IsNot Nothing AndAlso DownProperty IsNot Nothing AndAlso
                RequiresProperty IsNot Nothing AndAlso ScrollMethod IsNot Nothing
        End Get
    End Property

    ' Every registered menu that's currently open, and a single application-wide
    ' filter that turns the wheel into a scroll of the menu under the pointer.
    Private Shared ReadOnly OpenMenus As New List(Of ToolStripDropDownMenu)
    Private Shared _filterInstalled As Boolean

    ' Installs the wheel filter once and keeps track of when the menu is open.
    Public Shared Sub Register(menu As ToolStripDropDownMenu)
        If Not Available Then Return

        ' Added once per process and never removed; the filter ignores the wheel while no
        ' registered menu is open.
        If Not _filterInstalled Then
            _filterInstalled = True
            Application.AddMessageFilter(New WheelFilter())
        End If

        AddHandler menu.Opened, Sub()
                                    ' Without this check, a menu opened twice would be listed
                                    ' twice, and Remove on close takes out only one entry.
                                    If Not OpenMenus.Contains(menu) Then OpenMenus.Add(menu)
                                    MenuScrolling.UpdateArrows(menu)
                                End Sub
        AddHandler menu.Closed, Sub() OpenMenus.Remove(menu)
        ' Covers a menu disposed without raising Closed.
        AddHandler menu.Disposed, Sub() OpenMenus.Remove(menu)
    End Sub

    ' The built-in arrows stay visible at the ends, so hide a scroll button
    ' that is disabled and show it again once it is enabled.
    Public Shared Sub UpdateArrows(menu As ToolStripDropDownMenu)
        If Not Available Then Return
        Try
            ' A menu that fits needs no scroll buttons, so they are left alone.
            If Not CBool(RequiresProperty.GetValue(menu)) Then Return
            For Each prop As PropertyInfo In New PropertyInfo() {UpProperty, DownProperty}
                Dim button = TryCast(prop.GetValue(menu), ToolStripControlHost)
                If button?.Control Is Nothing Then Continue For
                Dim canGoFurther As Boolean = button.Enabled
                ' Set only on change, because setting Visible can trigger another layout or paint,
                ' which calls back here.
                If button.Control.Visible <> canGoFurther Then button.Control.Visible = canGoFurther
            Next
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ' Scrolls up to `lines` steps, stopping at the end; returns False when the
    ' menu needs no scrolling or scrolling failed.
    Public Shared Function ScrollBy(menu As ToolStripDropDownMenu, upward As Boolean, lines As Integer) As Boolean
        If Not Available Then Return False
        Try
            If Not CBool(RequiresProperty.GetValue(menu)) Then Return False
            Dim buttonProperty As PropertyInfo = If(upward, UpProperty, DownProperty)
            ' A count of zero or less still scrolls one step.
            For i = 1 To Math.Max(1, lines)
                Dim arrow = TryCast(buttonProperty.GetValue(menu), ToolStripItem)
                ' A disabled arrow means that end is reached, so extra steps are dropped.
                If arrow Is Nothing OrElse Not arrow.Enabled Then Exit For
                ScrollMethod.Invoke(menu, New Object() {upward})
            Next
            UpdateArrows(menu)
            ' True even when scrolling stopped early at an end.
            Return True
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    ' Turns a wheel message into a ScrollBy on the open menu whose screen
    ' rectangle holds the pointer, the most recently opened one first.
    Private NotInheritable Class WheelFilter
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' The filter sees every message in the application, so anything else leaves at once.
            If m.Msg <> WM_MOUSEWHEEL OrElse OpenMenus.Count = 0 Then Return False
            Try
                Dim screen = Cursor.Position
                ' Newest first, so a submenu lying over its parent takes the wheel.
                For i = OpenMenus.Count - 1 To 0 Step -1
                    Dim menu = OpenMenus(i)
                    If menu.IsDisposed OrElse Not menu.Visible Then Continue For
                    If Not menu.Bounds.Contains(screen) Then Continue For

                    ' The wheel distance is the signed high word of WParam. For example, 0xFF88
                    ' reads as 65416, which becomes -120: one notch toward the user, so the menu
                    ' scrolls down.
                    Dim delta = CInt((m.WParam.ToInt64() >> 16) And &HFFFFL)
                    If delta > 32767 Then delta -= 65536
                    Dim lines = SystemInformation.MouseWheelScrollLines
                    ' A setting of zero, or -1 for page-at-a-time, falls back to ten steps per
                    ' notch.
                    If lines <= 0 Then lines = 10
                    ' One notch (120) at 3 lines gives 3 steps and two notches give 6. Any nonzero
                    ' turn gives at least one step.
                    lines = Math.Max(1, CInt(Math.Abs(delta) / 120.0 * lines))
                    MenuScrolling.ScrollBy(menu, delta > 0, lines)
                    ' Swallowing the message stops the window under the menu from scrolling too. A
                    ' wheel outside every open menu passes through untouched.
                    Return True
                Next
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
            Return False
        End Function
    End Class
End Class

' A drop-down that scrolls with the mouse wheel — see MenuScrolling.
Public Class ScrollingDropDown
    Inherits ToolStripDropDownMenu

    ' Offered every command key first; when it returns True the key is
    ' handled and the built-in handling is skipped.
    Public CommandKey As Func(Of Keys, Boolean)

    Public Sub New()
        MenuScrolling.Register(Me)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Return If(Me.CommandKey IsNot Nothing AndAlso Me.CommandKey(keyData),
                  True, MyBase.ProcessCmdKey(msg, keyData))
    End Function

    ''' <summary>
    ''' Scrolling and resizing change which end is reached, so the arrows are rechecked after each
    ''' layout and paint.
    ''' </summary>
    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        MenuScrolling.UpdateArrows(Me)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        MenuScrolling.UpdateArrows(Me)
    End Sub
End Class
