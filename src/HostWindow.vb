Imports System.ComponentModel

''' <summary>
''' The hidden window the app runs through. It is kept off-screen at 1x1 and minimised, so it
''' never appears; it shows a taskbar button only when asked, opens the apps menu when that
''' button would restore or maximise it, and owns the global menu hot key. Closing it from the
''' taskbar is handed to the controller; any other close exits the app.
''' </summary>
Public Class HostWindow
    Inherits Form

    Private ReadOnly _controller As AppController
    Private _onTaskbar As Boolean
    Private _allowClose As Boolean
    Private _hotKeyRegistered As Boolean
    ''' <summary>Identifies this window's global hot key.</summary>
    Private Const HotKeyId As Integer = &H4C46

    Public Sub New(controller As AppController)
        _controller = controller
        Text = AppInfo.ProductName
        Icon = AppInfo.AppIcon()
        ' Whether the taskbar button actually appears is governed by SetVisibleCore and
        ' _onTaskbar, not by this flag alone.
        ShowInTaskbar = True
        StartPosition = FormStartPosition.Manual
        Location = New Point(-32000, -32000)
        Size = New Size(1, 1)
        MinimizeBox = True
        MaximizeBox = False
        WindowState = FormWindowState.Minimized
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            Dim enabled As Integer = 1
            ' Both attributes keep the taskbar thumbnail and peek from showing the 1x1 off-screen
            ' window. A failure is logged and the window still works.
            NativeMethods.DwmSetWindowAttribute(Handle, 7, enabled, 4) ' DWMWA_FORCE_ICONIC_REPRESENTATION
            NativeMethods.DwmSetWindowAttribute(Handle, 11, enabled, 4) ' DWMWA_DISALLOW_PEEK
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    Public Sub ShowOnTaskbar(show As Boolean)
        _onTaskbar = show
        If show Then
            WindowState = FormWindowState.Minimized
            If Not Visible Then Me.Show()
            ' Minimised is set again after Show, so the window is still minimised once it becomes
            ' visible.
            WindowState = FormWindowState.Minimized
        Else
            If Visible Then Hide()
        End If
    End Sub

    Protected Overrides Sub SetVisibleCore(value As Boolean)
        ' Any request to show is refused unless ShowOnTaskbar(True) was called, so the window
        ' stays hidden in every other case.
        MyBase.SetVisibleCore(value AndAlso _onTaskbar)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If _onTaskbar AndAlso WindowState <> FormWindowState.Minimized Then
            ' Deferred until the current resize has finished, then minimised again.
            BeginInvoke(Sub() WindowState = FormWindowState.Minimized)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case &H112 ' WM_SYSCOMMAND
                ' The low four bits of a system command are used by Windows, so they are masked
                ' off: &HF122 becomes &HF120.
                Dim command As Integer = CInt(m.WParam.ToInt64() And &HFFF0L)
                If command = &HF120 OrElse command = &HF030 Then ' SC_RESTORE, SC_MAXIMIZE
                    ' Restore and maximise never reach the base handler, so the window never
                    ' opens; the menu is shown once this message returns.
                    BeginInvoke(Sub() _controller.ShowAppsMenu(AppController.MenuOrigin.Taskbar))
                    Return
                End If

            Case &H312 ' WM_HOTKEY
                If m.WParam.ToInt64() = HotKeyId Then
                    BeginInvoke(Sub() _controller.ShowAppsMenu(AppController.MenuOrigin.Keyboard))
                    Return
                End If
        End Select
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not _allowClose AndAlso Not _controller.IsExiting Then
            ' A user close, such as from the taskbar, is cancelled and handed to the controller.
            ' Other reasons let the close go ahead and start exiting, with _allowClose set so that
            ' exit's own Close is not intercepted.
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                BeginInvoke(Sub() _controller.TaskbarCloseRequested())
                Return
            End If

            _allowClose = True
            BeginInvoke(Sub() _controller.ExitApp())
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Public Sub CloseForExit()
        ' Set before Close so OnFormClosing lets this close through.
        _allowClose = True
        Try
            Close()
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers <paramref name="key"/> with the given modifier flags as the global menu hot key,
    ''' replacing any earlier one; returns whether it registered.
    ''' </summary>
    Public Function RegisterMenuHotKey(modifiers As Integer, key As Keys) As Boolean
        ' The old registration is dropped first, so the previous key combination stops firing.
        UnregisterMenuHotKey()
        ' MOD_NOREPEAT stops a held key from sending repeated hot key messages. This returns False
        ' when the combination cannot be registered, for example when it is already taken.
        _hotKeyRegistered = NativeMethods.RegisterHotKey(Handle, HotKeyId, modifiers Or NativeMethods.MOD_NOREPEAT, key)
        Return _hotKeyRegistered
    End Function

    Public Sub UnregisterMenuHotKey()
        If _hotKeyRegistered Then
            NativeMethods.UnregisterHotKey(Handle, HotKeyId)
            _hotKeyRegistered = False
        End If
    End Sub

End Class
