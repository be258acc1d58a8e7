Imports System.Runtime.InteropServices

''' <summary>
'''   Access to the genuine Windows Explorer context menu for a launcher
'''   target. It is reached by COM: the shell item for the target yields its
'''   <c>IContextMenu</c>, populated with the real verbs. Everything here
'''   reports outcomes by return value, never by raising.
''' </summary>
Public NotInheritable Class ShellContextMenu

#Region "Win32 menu surface"

    <DllImport("user32.dll")>
    Private Shared Function CreatePopupMenu() As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function AppendMenuW(hMenu As IntPtr, uFlags As UInteger,
                                        uIDNewItem As UIntPtr, lpNewItem As String) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyMenu(hMenu As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetMenuItemCount(hMenu As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetMenuItemID(hMenu As IntPtr, nPos As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetMenuDefaultItem(hMenu As IntPtr, uItem As UInteger, fByPos As UInteger) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function TrackPopupMenuEx(hMenu As IntPtr, uFlags As UInteger,
                                             x As Integer, y As Integer, hwnd As IntPtr,
                                             lptpm As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hwnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function PostMessage(hwnd As IntPtr, msg As Integer,
                                        wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

#End Region

#Region "COM surface"

    ' The CMINVOKECOMMANDINFOEX of shobjidl.h, with the Unicode fields.

    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure CMINVOKECOMMANDINFOEX
        ''' <summary>
        ''' The fields follow the native layout in order, so reordering or removing one breaks
        ''' InvokeCommand.
        ''' </summary>
        Public cbSize As Integer
        Public fMask As UInteger
        Public hwnd As IntPtr
        Public lpVerb As IntPtr
        Public lpParameters As IntPtr
        Public lpDirectory As IntPtr
        Public nShow As Integer
        Public dwHotKey As UInteger
        Public hIcon As IntPtr
        Public lpTitle As IntPtr
        ''' <summary>
        ''' The wide-string fields are read only when fMask includes CMIC_MASK_UNICODE.
        ''' </summary>
        Public lpVerbW As IntPtr
        Public lpParametersW As IntPtr
        Public lpDirectoryW As IntPtr
        Public lpTitleW As IntPtr
        Public ptInvokeX As Integer
        Public ptInvokeY As Integer
    End Structure

    ' The three context-menu interfaces, all IUnknown-derived. IContextMenu
    ' populates and invokes; IContextMenu2 and IContextMenu3 also handle the
    ' messages that owner-drawn items and submenus need.

    <ComImport, Guid("000214e4-0000-0000-c000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IContextMenu
        ''' <summary>
        ''' PreserveSig keeps HRESULTs as return values, so shell failures come back as non-zero
        ''' integers rather than exceptions.
        ''' </summary>
        <PreserveSig> Function QueryContextMenu(
            hmenu As IntPtr, indexMenu As UInteger,
            idCmdFirst As UInteger, idCmdLast As UInteger, uFlags As UInteger) As Integer
        <PreserveSig> Function InvokeCommand(ByRef pici As CMINVOKECOMMANDINFOEX) As Integer
        <PreserveSig> Function GetCommandString(
            idCmd As UIntPtr, uType As UInteger, pReserved As IntPtr,
            <MarshalAs(UnmanagedType.LPWStr)> pszName As Text.StringBuilder,
            cchMax As UInteger) As Integer
    End Interface

    <ComImport, Guid("000214f4-0000-0000-c000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IContextMenu2
        ''' <summary>
        ''' COM interop does not inherit interface members, so each derived interface repeats the
        ''' base methods in vtable order; moving one shifts every slot after it.
        ''' </summary>
        <PreserveSig> Function QueryContextMenu(
            hmenu As IntPtr, indexMenu As UInteger,
            idCmdFirst As UInteger, idCmdLast As UInteger, uFlags As UInteger) As Integer
        <PreserveSig> Function InvokeCommand(ByRef pici As CMINVOKECOMMANDINFOEX) As Integer
        <PreserveSig> Function GetCommandString(
            idCmd As UIntPtr, uType As UInteger, pReserved As IntPtr,
            <MarshalAs(UnmanagedType.LPWStr)> pszName As Text.StringBuilder,
            cchMax As UInteger) As Integer
        <PreserveSig> Function HandleMenuMsg(uMsg As UInteger, wParam As IntPtr,
                                             lParam As IntPtr) As Integer
    End Interface

    <ComImport, Guid("bcfce0a0-ec17-11d0-8d10-00a0c90f2719"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IContextMenu3
        <PreserveSig> Function QueryContextMenu(
            hmenu As IntPtr, indexMenu As UInteger,
            idCmdFirst As UInteger, idCmdLast As UInteger, uFlags As UInteger) As Integer
        <PreserveSig> Function InvokeCommand(ByRef pici As CMINVOKECOMMANDINFOEX) As Integer
        <PreserveSig> Function GetCommandString(
            idCmd As UIntPtr, uType As UInteger, pReserved As IntPtr,
            <MarshalAs(UnmanagedType.LPWStr)> pszName As Text.StringBuilder,
            cchMax As UInteger) As Integer
        <PreserveSig> Function HandleMenuMsg(uMsg As UInteger, wParam As IntPtr,
                                             lParam As IntPtr) As Integer
        <PreserveSig> Function HandleMenuMsg2(uMsg As UInteger, wParam As IntPtr,
                                              lParam As IntPtr, ByRef plResult As IntPtr) As Integer
    End Interface

#End Region

#Region "InvokeCommand masks and menu constants"

    Private Const MF_STRING As UInteger = &H0
    Private Const MF_GRAYED As UInteger = &H1
    Private Const MF_CHECKED As UInteger = &H8
    Private Const MF_SEPARATOR As UInteger = &H800
    Private Const TPM_RETURNCMD As UInteger = &H100
    Private Const TPM_RIGHTBUTTON As UInteger = &H2

    Private Const CMF_NORMAL As UInteger = &H0
    Private Const CMF_EXTENDEDVERBS As UInteger = &H100

    Private Const CMIC_MASK_UNICODE As UInteger = &H4000
    Private Const CMIC_MASK_SHIFT_DOWN As UInteger = &H1000_0000
    Private Const CMIC_MASK_CONTROL_DOWN As UInteger = &H4000_0000
    Private Const CMIC_MASK_PTINVOKE As UInteger = &H2000_0000

    ' The id ranges: own items from 1, the shell's from 1000.

    Private Const OwnFirst As Integer = 1
    ''' <summary>
    ''' Shell items carry ids from 1000 to 32767 (&amp;H7FFF), and own items stay below 1000, so any
    ''' id in this range belongs to the shell.
    ''' </summary>
    Private Const ShellFirst As Integer = 1000
    Private Const ShellLast As Integer = &H7FFF

    ''' <summary>
    ''' The UI-object handler is what yields the item's context menu.
    ''' </summary>
    Private Shared ReadOnly BHID_SFUIObject As New Guid("3981e225-f559-11d3-8e3a-00c04f6837d5")
    Private Shared ReadOnly IID_IContextMenu As New Guid("000214e4-0000-0000-c000-000000000046")

#End Region

    Private Sub New()
    End Sub

#Region "Recognition of what the shell can name"

    ''' <summary>
    '''   The name the shell can give <paramref name="target"/>, or nothing
    '''   when its menu is not to be sought this way. Store apps are named
    '''   through shell:AppsFolder; anything else by its existing filesystem path.
    ''' </summary>
    Public Shared Function ShellNameOf(target As MenuTarget) As String
        ' Any failure yields Nothing, which callers treat the same as having no shell menu.
        Try
            Select Case target.Kind
                Case TargetKind.LibraryFolder
                    Return Nothing
                ' A catalog app that is not a Store app falls through to the filesystem path
                ' below.
                Case TargetKind.CatalogApp
                    If target.App.IsStoreApp Then Return "shell:AppsFolder\" & target.App.Target
                Case TargetKind.LibraryItem
                    If target.Item.Kind = ItemKind.StoreApp Then Return "shell:AppsFolder\" & target.Item.Path
            End Select

            Dim path As String = target.FileSystemPath()
            ' A missing or unreachable path gives Nothing, so no menu is sought for it.
            If String.IsNullOrEmpty(path) OrElse SafeIO.Probe(path, 2500) <> PathState.Exists Then Return Nothing
            Return path
        Catch ex As Exception
            AppLog.Caught(ex, "ShellNameOf")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''   The set of verbs the shell offers on a populated menu.
    ''' </summary>
    Private Shared Function VerbsOf(shellMenu As IContextMenu, hmenu As IntPtr) As HashSet(Of String)
        Dim verbs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If shellMenu Is Nothing Then Return verbs

        ' GetMenuItemCount returns -1 on failure, and then the loop does not run.
        For position As Integer = 0 To GetMenuItemCount(hmenu) - 1
            Try
                Dim id As Integer = GetMenuItemID(hmenu, position)
                ' Separators and submenu entries fall outside the shell range, because
                ' GetMenuItemID returns 0 or -1 for them, so they are skipped.
                If id < ShellFirst OrElse id > ShellLast Then Continue For
                ' The verb is requested by its offset from ShellFirst, not by the menu id: item
                ' 1005 is command 5. A failed lookup or an empty verb adds nothing.
                Dim sb As New Text.StringBuilder(256)
                ' 4 = GCS_VERBW
                If shellMenu.GetCommandString(New UIntPtr(CUInt(id - ShellFirst)), 4UI,
                                              IntPtr.Zero, sb, CUInt(sb.Capacity)) = 0 _
                   AndAlso sb.Length > 0 Then verbs.Add(sb.ToString())
            Catch
            End Try
        Next

        Return verbs
    End Function

#End Region

#Region "Summoning of the live menu"

    ''' <summary>The shell name's IContextMenu, or nothing.</summary>
    Private Shared Function ShellMenuFor(shellName As String) As IContextMenu
        Dim o As Object = Nothing
        Try
            ' A non-zero HRESULT means the name could not be parsed, and the result is Nothing.
            If NativeMethods.SHCreateItemFromParsingName(shellName, IntPtr.Zero, NativeMethods.IID_IShellItem, o) <> 0 _
               OrElse o Is Nothing Then Return Nothing
            Dim item = DirectCast(o, NativeMethods.IShellItem)

            Dim result As Object = Nothing
            ' The HRESULT is ignored here; a failed bind leaves result empty, so the TryCast
            ' returns Nothing.
            item.BindToHandler(IntPtr.Zero, BHID_SFUIObject, IID_IContextMenu, result)
            Return TryCast(result, IContextMenu)
        Catch ex As Exception
            AppLog.Caught(ex, "ShellMenuFor")
            Return Nothing
        Finally
            ' Only the shell item is released; the returned menu stays alive and belongs to the
            ' caller.
            If o IsNot Nothing Then Marshal.ReleaseComObject(o)
        End Try
    End Function

    ''' <summary>
    '''   The hidden window that owns the popup menu and relays the owner-draw
    '''   and submenu messages to the shell's IContextMenu3 or IContextMenu2.
    ''' </summary>
    Private NotInheritable Class MenuOwnerWindow
        Inherits NativeWindow

        Private ReadOnly _menu2 As IContextMenu2
        Private ReadOnly _menu3 As IContextMenu3

        Public Sub New(shellMenu As IContextMenu)
            ' IContextMenu3 is preferred because it also handles WM_MENUCHAR and returns an
            ' LRESULT; IContextMenu2 is the fallback.
            _menu3 = TryCast(shellMenu, IContextMenu3)
            _menu2 = TryCast(shellMenu, IContextMenu2)
            ' WS_POPUP, WS_EX_TOOLWINDOW
            CreateHandle(New CreateParams With {.Caption = "", .Style = &H80000000, .ExStyle = &H80})
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            Dim result As IntPtr
            Try
                Select Case m.Msg
                    ' WM_DRAWITEM, WM_MEASUREITEM, WM_INITMENUPOPUP, WM_MENUCHAR
                    Case &H2B, &H2C, &H117, &H120
                        ' WM_MENUCHAR goes only to IContextMenu3, since HandleMenuMsg cannot
                        ' return the LRESULT it needs.
                        If _menu3 IsNot Nothing Then
                            ' A failing HRESULT falls through to default processing.
                            If _menu3.HandleMenuMsg2(CUInt(m.Msg), m.WParam, m.LParam, result) = 0 Then
                                m.Result = result
                                Return
                            End If
                        ElseIf _menu2 IsNot Nothing AndAlso m.Msg <> &H120 _
                            AndAlso _menu2.HandleMenuMsg(CUInt(m.Msg), m.WParam, m.LParam) = 0 Then
                            ' HandleMenuMsg returns no LRESULT, so zero is reported.
                            m.Result = IntPtr.Zero
                            Return
                        End If
                End Select
            Catch ex As Exception
                AppLog.Caught(ex, "WndProc")
            End Try

            ' Unhandled messages and any exception in the relay fall back to the default window
            ' procedure.
            MyBase.WndProc(m)
        End Sub
    End Class

#End Region

#Region "Showing"

    ''' <summary>
    '''   Shows <paramref name="menu"/>, the app's own items for an entry, at
    '''   <paramref name="anchor"/> and runs the command chosen. With
    '''   <paramref name="shellName"/> the own items follow Explorer's menu for it,
    '''   less those whose windows-verb Explorer offers, and this returns once the
    '''   menu is gone; without a shell menu the own strip is shown alone and this
    '''   returns while it is open. <paramref name="onClose"/> runs once a command
    '''   was chosen, before it runs. The strip is disposed.
    ''' </summary>
    Public Shared Sub Show(menu As ContextMenuStrip, shellName As String, anchor As Point,
                           cascade As List(Of ToolStripDropDown), onClose As Action)
        Dim shellMenu As IContextMenu = Nothing
        Dim hmenu As IntPtr = IntPtr.Zero
        Dim owner As MenuOwnerWindow = Nothing
        Dim ownShown As Boolean
        Try
            ' The right-click may have hidden the entry's dropdowns already (Mono hides them on
            ' any mouse-up); they are shown again, so the apps menu stays open under this one.
            For Each dropDown In cascade
                If Not dropDown.Visible Then dropDown.Show()
            Next
            If shellName IsNot Nothing Then shellMenu = ShellMenuFor(shellName)
            Dim command As Integer = -1
            Try
                If shellMenu IsNot Nothing Then
                    hmenu = CreatePopupMenu()
                    ' Shift asks for the extended verbs, as it does in Explorer. A failing
                    ' HRESULT leaves no shell menu, and the own strip is shown alone.
                    If shellMenu.QueryContextMenu(hmenu, 0, ShellFirst, ShellLast,
                            If((Control.ModifierKeys And Keys.Shift) = Keys.Shift, CMF_EXTENDEDVERBS, CMF_NORMAL)) >= 0 Then
                        Dim verbs = VerbsOf(shellMenu, hmenu)
                        ' A separator is added only between two entries, so none leads, trails
                        ' or doubles when own items are left out.
                        Dim separate As Boolean = True
                        For i As Integer = 0 To menu.Items.Count - 1
                            Dim item = menu.Items(i)
                            Dim tag = TryCast(item.Tag, String)
                            If TypeOf item Is ToolStripSeparator Then
                                separate = True
                            ElseIf tag Is Nothing OrElse Not tag.StartsWith(ItemActions.WindowsVerbPrefix) _
                                   OrElse Not verbs.Contains(tag.Substring(ItemActions.WindowsVerbPrefix.Length)) Then
                                If separate AndAlso GetMenuItemCount(hmenu) > 0 Then AppendMenuW(hmenu, MF_SEPARATOR, UIntPtr.Zero, Nothing)
                                separate = False
                                Dim menuItem = TryCast(item, ToolStripMenuItem)
                                AppendMenuW(hmenu, MF_STRING Or If(item.Enabled, 0UI, MF_GRAYED) Or
                                            If(menuItem IsNot Nothing AndAlso menuItem.Checked, MF_CHECKED, 0UI),
                                            New UIntPtr(CUInt(OwnFirst + i)), item.Text)
                                ' The bold own item is the primary action, so it becomes the default.
                                If item.Font.Bold Then SetMenuDefaultItem(hmenu, CUInt(OwnFirst + i), 0)
                            End If
                        Next
                        owner = New MenuOwnerWindow(shellMenu)
                        ' The owner is put in front so the menu closes on a click elsewhere, and
                        ' the posted empty message lets it close properly (as TrackPopupMenu's
                        ' documentation asks).
                        SetForegroundWindow(owner.Handle)
                        command = TrackPopupMenuEx(hmenu, TPM_RETURNCMD Or TPM_RIGHTBUTTON,
                                                   anchor.X, anchor.Y, owner.Handle, IntPtr.Zero)
                        PostMessage(owner.Handle, 0, IntPtr.Zero, IntPtr.Zero)
                    End If
                End If
            Catch ex As Exception
                ' Under Mono the user32 declarations throw; the own strip is shown instead.
                AppLog.Caught(ex)
                command = -1
            End Try

            If command = -1 Then
                ' No shell menu was tracked: the own strip alone, left to the message loop
                ' (Mono's routes the keys to it). A choice, by mouse or keyboard, closes it
                ' with ItemClicked before the item's Click runs; it is disposed after that.
                AddHandler menu.Closed, Sub(sender, e)
                                            If e.CloseReason = ToolStripDropDownCloseReason.ItemClicked Then onClose()
                                            menu.BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
                                        End Sub
                menu.Show(anchor)
                ownShown = True
            ElseIf command >= ShellFirst Then
                onClose()
                ' The command is passed by its offset, shown normally (1 = SW_SHOWNORMAL), with
                ' the keys held and the point it was chosen at; a failing HRESULT is ignored.
                Dim info As New CMINVOKECOMMANDINFOEX With {
                    .cbSize = Marshal.SizeOf(GetType(CMINVOKECOMMANDINFOEX)),
                    .fMask = CMIC_MASK_UNICODE Or CMIC_MASK_PTINVOKE Or
                             If((Control.ModifierKeys And Keys.Shift) = Keys.Shift, CMIC_MASK_SHIFT_DOWN, 0UI) Or
                             If((Control.ModifierKeys And Keys.Control) = Keys.Control, CMIC_MASK_CONTROL_DOWN, 0UI),
                    .hwnd = owner.Handle,
                    .lpVerb = New IntPtr(command - ShellFirst),
                    .lpVerbW = New IntPtr(command - ShellFirst),
                    .nShow = 1,
                    .ptInvokeX = anchor.X,
                    .ptInvokeY = anchor.Y}
                shellMenu.InvokeCommand(info)
            ElseIf command >= OwnFirst Then
                onClose()
                menu.Items(command - OwnFirst).PerformClick()
            End If
        Catch ex As Exception
            AppLog.Caught(ex)
        Finally
            Try
                If hmenu <> IntPtr.Zero Then DestroyMenu(hmenu)
                owner?.DestroyHandle()
                If shellMenu IsNot Nothing Then Marshal.ReleaseComObject(shellMenu)
                If Not ownShown Then menu.Dispose()
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
        End Try
    End Sub

#End Region

End Class
