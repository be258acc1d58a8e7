Imports System.Runtime.InteropServices
Imports System.Text

' The Windows API entry points NativeMethods declares; off Windows the build takes the stand-in of
' the same name in stubs/ instead (see the project file).
Partial Public NotInheritable Class NativeMethods

    ''' <summary>
    ''' False when Windows refuses to bring the window forward, for instance when the calling
    ''' process may not take the foreground; the Boolean marshals as a four-byte BOOL.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Grants the process with this id the right to take the foreground, which works only while the
    ''' calling process may set the foreground itself.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function AllowSetForegroundWindow(dwProcessId As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The id comes back in each WM_HOTKEY message and must be passed again to UnregisterHotKey;
    ''' False when the key combination is already registered elsewhere.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As UInteger, vk As UInteger) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    ''' <summary>
    ''' CharSet Unicode binds SendMessageW; wParam, lParam and the result are pointer-sized, so one
    ''' declaration fits both 32-bit and 64-bit processes.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function MonitorFromPoint(pt As NativePoint, dwFlags As UInteger) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    <DllImport("shcore.dll")>
    Public Shared Function GetDpiForMonitor(hmonitor As IntPtr, dpiType As Integer, ByRef dpiX As UInteger, ByRef dpiY As UInteger) As Integer
    End Function

    <DllImport("dwmapi.dll")>
    Public Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
    End Function

    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SetWindowTheme(hWnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer
    End Function

    <DllImport("shlwapi.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function StrCmpLogicalW(psz1 As String, psz2 As String) As Integer
    End Function

    ''' <summary>
    ''' Applies to windows and jump lists created after the call, so it has to run before the first
    ''' window is shown; the result is an HRESULT.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SetCurrentProcessExplicitAppUserModelID(AppID As String) As Integer
    End Function

    ''' <summary>
    ''' cbFileInfo is Marshal.SizeOf of SHFILEINFO; with SHGFI_ICON the returned hIcon belongs to
    ''' the caller and is freed with DestroyIcon.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
    End Function

    <DllImport("shell32.dll")>
    Public Shared Function SHGetStockIconInfo(siid As Integer, uFlags As UInteger, ByRef psii As SHSTOCKICONINFO) As Integer
    End Function

    ''' <summary>
    ''' S_OK, or S_FALSE (1) when the file has no icon at that index; phiconSmall goes by value, so
    ''' callers pass IntPtr.Zero to ask for the large icon only.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SHDefExtractIcon(pszIconFile As String, iIndex As Integer, uFlags As UInteger, ByRef phiconLarge As IntPtr, phiconSmall As IntPtr, nIconSize As UInteger) As Integer
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function PickIconDlg(hwnd As IntPtr, pszIconPath As StringBuilder, cchIconPath As UInteger, ByRef piIconIndex As Integer) As Integer
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SHObjectProperties(hwnd As IntPtr, shopObjectType As UInteger, pszObjectName As String, pszPropertyPage As String) As Boolean
    End Function

    ''' <summary>
    ''' pData.cbSize must hold the structure's size before the call; the answer comes back in the
    ''' same structure.
    ''' </summary>
    <DllImport("shell32.dll")>
    Public Shared Function SHAppBarMessage(dwMessage As UInteger, ByRef pData As APPBARDATA) As IntPtr
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SHCreateItemFromParsingName(pszPath As String, pbc As IntPtr, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object) As Integer
    End Function

    ''' <summary>
    ''' CreateComObject calls this and turns a failing HRESULT into an exception.
    ''' </summary>
    <DllImport("ole32.dll")>
    Public Shared Function CoCreateInstance(ByRef rclsid As Guid, pUnkOuter As IntPtr, dwClsContext As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object) As Integer
    End Function

    ''' <summary>
    ''' Zero means the file's signature verified under the given policy; any other value is a trust
    ''' error code.
    ''' </summary>
    <DllImport("wintrust.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function WinVerifyTrust(hwnd As IntPtr, ByRef pgActionID As Guid, ByRef pWVTData As WINTRUST_DATA) As Integer
    End Function

End Class
