' Stand-in for the Windows API entry points of src/NativeMethods.Entries.vb (user32, gdi32, shcore,
' dwmapi, uxtheme, shlwapi, shell32, ole32, wintrust), for builds off Windows: the same names and
' signatures. Name comparison and display names are done for real; the window calls answer
' success; the shell's icons, COM objects, dialogs and Authenticode answer failure as Windows does
' when it has none, so the callers' own fallbacks run.
Imports System.Text

Partial Public NotInheritable Class NativeMethods

    Public Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        Return True
    End Function

    Public Shared Function AllowSetForegroundWindow(dwProcessId As Integer) As Boolean
        Return True
    End Function

    Public Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As UInteger, vk As UInteger) As Boolean
        Return True
    End Function

    Public Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
        Return True
    End Function

    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Return New IntPtr(1)
    End Function

    Public Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
        Return True
    End Function

    Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
        Return True
    End Function

    ''' <summary>The screen nearest the point, numbered from 1 in Screen.AllScreens.</summary>
    Public Shared Function MonitorFromPoint(pt As NativePoint, dwFlags As UInteger) As IntPtr
        Return New IntPtr(Array.IndexOf(Screen.AllScreens, Screen.FromPoint(New Point(pt.X, pt.Y))) + 1)
    End Function

    ''' <summary>The display's DPI, the same on every screen.</summary>
    Public Shared Function GetDpiForMonitor(hmonitor As IntPtr, dpiType As Integer, ByRef dpiX As UInteger, ByRef dpiY As UInteger) As Integer
        Using g = Graphics.FromHwnd(IntPtr.Zero)
            dpiX = CUInt(g.DpiX)
            dpiY = CUInt(g.DpiY)
        End Using
        Return 0
    End Function

    Public Shared Function DwmSetWindowAttribute(hwnd As IntPtr, dwAttribute As Integer, ByRef pvAttribute As Integer, cbAttribute As Integer) As Integer
        Return 0
    End Function

    Public Shared Function SetWindowTheme(hWnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Compares as Explorer sorts names: runs of digits by their value ("File 2" before "File
    ''' 10"), everything else by the current culture, case ignored.
    ''' </summary>
    Public Shared Function StrCmpLogicalW(psz1 As String, psz2 As String) As Integer
        Dim i = 0, j = 0
        While i < psz1.Length AndAlso j < psz2.Length
            Dim a = NextRun(psz1, i), b = NextRun(psz2, j)
            Dim result As Integer
            If IsDigit(a(0)) AndAlso IsDigit(b(0)) Then
                ' Leading zeros aside, the longer number is the larger.
                a = a.TrimStart("0"c) : b = b.TrimStart("0"c)
                result = If(a.Length <> b.Length, a.Length - b.Length, String.CompareOrdinal(a, b))
            Else
                result = String.Compare(a, b, StringComparison.CurrentCultureIgnoreCase)
            End If
            If result <> 0 Then Return Math.Sign(result)
        End While
        ' One name starts the other: the shorter comes first.
        Return Math.Sign((psz1.Length - i) - (psz2.Length - j))
    End Function

    ''' <summary>The run of digits or of other characters at <paramref name="i"/>, moving past it.</summary>
    Private Shared Function NextRun(s As String, ByRef i As Integer) As String
        Dim start = i
        Dim digits = IsDigit(s(i))
        Do : i += 1 : Loop While i < s.Length AndAlso IsDigit(s(i)) = digits
        Return s.Substring(start, i - start)
    End Function

    Private Shared Function IsDigit(c As Char) As Boolean
        Return c >= "0"c AndAlso c <= "9"c
    End Function

    Public Shared Function SetCurrentProcessExplicitAppUserModelID(AppID As String) As Integer
        Return 0
    End Function

    ''' <summary>The path's display name (its file or folder name), never an icon.</summary>
    Public Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
        ' Without SHGFI_USEFILEATTRIBUTES the path must exist.
        If (uFlags And SHGFI_USEFILEATTRIBUTES) = 0 AndAlso Not IO.File.Exists(pszPath) AndAlso Not IO.Directory.Exists(pszPath) Then Return IntPtr.Zero
        ' SHGFI_DISPLAYNAME = &H200.
        If (uFlags And &H200UI) <> 0 Then psfi.szDisplayName = IO.Path.GetFileName(pszPath.TrimEnd("\"c, "/"c))
        Return New IntPtr(1)
    End Function

    ''' <summary>E_INVALIDARG: no stock icon here.</summary>
    Public Shared Function SHGetStockIconInfo(siid As Integer, uFlags As UInteger, ByRef psii As SHSTOCKICONINFO) As Integer
        Return &H80070057
    End Function

    ''' <summary>S_FALSE: the file holds no such icon.</summary>
    Public Shared Function SHDefExtractIcon(pszIconFile As String, iIndex As Integer, uFlags As UInteger, ByRef phiconLarge As IntPtr, phiconSmall As IntPtr, nIconSize As UInteger) As Integer
        phiconLarge = IntPtr.Zero
        Return 1
    End Function

    ''' <summary>Zero: no icon chosen.</summary>
    Public Shared Function PickIconDlg(hwnd As IntPtr, pszIconPath As StringBuilder, cchIconPath As UInteger, ByRef piIconIndex As Integer) As Integer
        Return 0
    End Function

    Public Shared Function SHObjectProperties(hwnd As IntPtr, shopObjectType As UInteger, pszObjectName As String, pszPropertyPage As String) As Boolean
        Return False
    End Function

    ''' <summary>Zero: there is no taskbar.</summary>
    Public Shared Function SHAppBarMessage(dwMessage As UInteger, ByRef pData As APPBARDATA) As IntPtr
        Return IntPtr.Zero
    End Function

    ''' <summary>E_NOINTERFACE: no shell namespace here.</summary>
    Public Shared Function SHCreateItemFromParsingName(pszPath As String, pbc As IntPtr, ByRef riid As Guid, ByRef ppv As Object) As Integer
        ppv = Nothing
        Return &H80004002
    End Function

    ''' <summary>REGDB_E_CLASSNOTREG: no COM class is registered here.</summary>
    Public Shared Function CoCreateInstance(ByRef rclsid As Guid, pUnkOuter As IntPtr, dwClsContext As UInteger, ByRef riid As Guid, ByRef ppv As Object) As Integer
        ppv = Nothing
        Return &H80040154
    End Function

    ''' <summary>TRUST_E_NOSIGNATURE: no file here carries a verifiable Authenticode signature.</summary>
    Public Shared Function WinVerifyTrust(hwnd As IntPtr, ByRef pgActionID As Guid, ByRef pWVTData As WINTRUST_DATA) As Integer
        Return &H800B0100
    End Function

End Class
