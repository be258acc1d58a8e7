Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The Windows API structures, constants and COM interfaces the program calls, as the shell and
''' user32 headers declare them. The entry points themselves are in NativeMethods.Entries.vb.
''' </summary>
Partial Public NotInheritable Class NativeMethods

    ''' <summary>
    ''' Holds only shared declarations, so the private constructor keeps it from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>RegisterHotKey: a held key does not repeat the hot key message.</summary>
    Public Const MOD_NOREPEAT As Integer = &H4000

    ''' <summary>
    ''' Asks SHGetFileInfo to fill hIcon with a new icon the caller frees with DestroyIcon; adding
    ''' SHGFI_SMALLICON gives the small size instead of the large.
    ''' </summary>
    Public Const SHGFI_ICON As UInteger = &H100UI
    Public Const SHGFI_SMALLICON As UInteger = &H1UI
    ''' <summary>
    ''' With this flag SHGetFileInfo reads dwFileAttributes instead of the disk, so the path need
    ''' not exist; with FILE_ATTRIBUTE_NORMAL it yields a file type's icon from the extension alone.
    ''' </summary>
    Public Const SHGFI_USEFILEATTRIBUTES As UInteger = &H10UI
    Public Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80UI

    ''' <summary>
    ''' JumpList.NewTask creates a shell link from this class id through CreateComObject and casts
    ''' it to IShellLinkW.
    ''' </summary>
    Public Shared ReadOnly CLSID_ShellLink As New Guid("00021401-0000-0000-C000-000000000046")
    Public Shared ReadOnly IID_IShellItem As New Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe")
    Public Shared ReadOnly IID_IShellItemImageFactory As New Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b")
    Public Shared ReadOnly IID_IEnumShellItems As New Guid("70629033-e363-4a28-a567-0db78006e6d7")
    ''' <summary>
    ''' Passed to IShellItem.BindToHandler together with IID_IEnumShellItems to get an enumerator
    ''' over a folder item's children.
    ''' </summary>
    Public Shared ReadOnly BHID_EnumItems As New Guid("94f60519-2850-4924-aa5a-d15e84868039")
    ''' <summary>
    ''' CreateComObject asks for IUnknown, so any class can be created; a later DirectCast to a
    ''' declared interface queries for it and throws InvalidCastException when the object lacks it.
    ''' </summary>
    Private Shared ReadOnly IID_IUnknown As New Guid("00000000-0000-0000-C000-000000000046")

    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure NativePoint
        Public X As Integer
        Public Y As Integer
    End Structure

    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure NativeSize
        Public cx As Integer
        Public cy As Integer
    End Structure

    ''' <summary>
    ''' Unicode CharSet makes both inline arrays wide, matching SHFILEINFOW; their fixed lengths are
    ''' part of the layout, so SHGetFileInfo must be given Marshal.SizeOf of this structure.
    ''' </summary>
    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    ''' <summary>
    ''' cbSize has to be set to Marshal.SizeOf of this structure before SHGetStockIconInfo, which
    ''' rejects the call otherwise.
    ''' </summary>
    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHSTOCKICONINFO
        Public cbSize As UInteger
        Public hIcon As IntPtr
        Public iSysImageIndex As Integer
        Public iIcon As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szPath As String
    End Structure

    ''' <summary>SHAppBarMessage's APPBARDATA; uEdge is ABE_LEFT (0), TOP, RIGHT or BOTTOM (3).</summary>
    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure APPBARDATA
        Public cbSize As UInteger
        Public hWnd As IntPtr
        Public uCallbackMessage As UInteger
        Public uEdge As UInteger
        Public rcLeft, rcTop, rcRight, rcBottom As Integer
        Public lParam As IntPtr
    End Structure

    ''' <summary>
    ''' The LPWStr path is marshalled as a pointer to a copy; once StructureToPtr writes the
    ''' structure to unmanaged memory, Marshal.DestroyStructure frees that copy, as WinTrust.IsValid
    ''' does.
    ''' </summary>
    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure WINTRUST_FILE_INFO
        Public cbStruct As UInteger
        <MarshalAs(UnmanagedType.LPWStr)> Public pcwszFilePath As String
        Public hFile As IntPtr
        Public pgKnownSubject As IntPtr
    End Structure

    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure WINTRUST_DATA
        Public cbStruct As UInteger
        Public pPolicyCallbackData As IntPtr
        Public pSIPClientData As IntPtr
        Public dwUIChoice As UInteger
        Public fdwRevocationChecks As UInteger
        Public dwUnionChoice As UInteger
        Public pFile As IntPtr
        Public dwStateAction As UInteger
        Public hWVTStateData As IntPtr
        Public pwszURLReference As IntPtr
        Public dwProvFlags As UInteger
        Public dwUIContext As UInteger
        Public pSignatureSettings As IntPtr
    End Structure

    <Flags>
    Public Enum SIIGBF
        SIIGBF_ICONONLY = &H4
    End Enum

    ' The COM interfaces below declare their methods in vtable order, up to the last one called.

    <ComImport, Guid("43826d1e-e718-42ee-bc55-a1e261c37bfe"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IShellItem
        Sub BindToHandler(pbc As IntPtr, ByRef bhid As Guid, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object)
        Sub GetParent(ByRef ppsi As IntPtr)
        ''' <summary>
        ''' ppszName receives a CoTaskMem string, which TakeCoTaskString reads and frees.
        ''' </summary>
        Sub GetDisplayName(sigdnName As UInteger, ByRef ppszName As IntPtr)
    End Interface

    <ComImport, Guid("70629033-e363-4a28-a567-0db78006e6d7"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IEnumShellItems
        ''' <summary>
        ''' PreserveSig keeps the HRESULT: 0 while an item was fetched, S_FALSE (1) at the end, so
        ''' callers loop on the value instead of catching exceptions.
        ''' </summary>
        <PreserveSig>
        Function [Next](celt As UInteger, <MarshalAs(UnmanagedType.Interface)> ByRef rgelt As IShellItem, ByRef pceltFetched As UInteger) As Integer
    End Interface

    <ComImport, Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IShellItemImageFactory
        ''' <summary>
        ''' On success phbm is a new HBITMAP the caller frees with DeleteObject; a failure comes
        ''' back as the HRESULT, not as an exception.
        ''' </summary>
        <PreserveSig>
        Function GetImage(size As NativeSize, flags As SIIGBF, ByRef phbm As IntPtr) As Integer
    End Interface

    <ComImport, Guid("000214F9-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IShellLinkW
        Sub GetPath(<MarshalAs(UnmanagedType.LPWStr)> pszFile As StringBuilder, cch As Integer, pfd As IntPtr, fFlags As UInteger)
        Sub GetIDList(ByRef ppidl As IntPtr)
        Sub SetIDList(pidl As IntPtr)
        Sub GetDescription(<MarshalAs(UnmanagedType.LPWStr)> pszName As StringBuilder, cch As Integer)
        Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> pszName As String)
        Sub GetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> pszDir As StringBuilder, cch As Integer)
        Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> pszDir As String)
        Sub GetArguments(<MarshalAs(UnmanagedType.LPWStr)> pszArgs As StringBuilder, cch As Integer)
        Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> pszArgs As String)
        Sub GetHotkey(ByRef pwHotkey As UShort)
        Sub SetHotkey(wHotkey As UShort)
        Sub GetShowCmd(ByRef piShowCmd As Integer)
        Sub SetShowCmd(iShowCmd As Integer)
        Sub GetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> pszIconPath As StringBuilder, cch As Integer, ByRef piIcon As Integer)
        Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> pszIconPath As String, iIcon As Integer)
        Sub SetRelativePath(<MarshalAs(UnmanagedType.LPWStr)> pszPathRel As String, dwReserved As UInteger)
        Sub Resolve(hwnd As IntPtr, fFlags As UInteger)
        ''' <summary>
        ''' SetPath sits after Resolve because that is its place in the vtable; moving it would call
        ''' a different method.
        ''' </summary>
        Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> pszFile As String)
    End Interface

    <ComImport, Guid("0000010b-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IPersistFile
        ''' <summary>
        ''' IPersistFile inherits IPersist, and an interop interface does not pick up base members,
        ''' so GetClassID comes first to keep Load in its slot.
        ''' </summary>
        Sub GetClassID(ByRef pClassID As Guid)
        ''' <summary>
        ''' PreserveSig lets callers tell S_OK (changed) from S_FALSE (1, unchanged), which would
        ''' otherwise both return without a value.
        ''' </summary>
        <PreserveSig>
        Function IsDirty() As Integer
        Sub Load(<MarshalAs(UnmanagedType.LPWStr)> pszFileName As String, dwMode As UInteger)
    End Interface

    ''' <summary>
    ''' Creates the in-process COM object of <paramref name="clsid"/> through CoCreateInstance,
    ''' throwing the failure's exception when there is none. (Activator.CreateInstance of
    ''' Type.GetTypeFromCLSID aborts the process under Mono.)
    ''' </summary>
    Public Shared Function CreateComObject(clsid As Guid) As Object
        Dim result As Object = Nothing
        ' CLSCTX_INPROC_SERVER = 1.
        Marshal.ThrowExceptionForHR(CoCreateInstance(clsid, IntPtr.Zero, 1UI, IID_IUnknown, result))
        Return result
    End Function

    ''' <summary>The string a COM call allocated with CoTaskMemAlloc, freeing it; "" for none.</summary>
    Public Shared Function TakeCoTaskString(p As IntPtr) As String
        ' A zero pointer gives an empty string rather than Nothing, so callers need no null check.
        If p = IntPtr.Zero Then Return ""
        Try
            Return Marshal.PtrToStringUni(p)
        Finally
            ' Freed in Finally so the buffer is released even when reading it throws; after this
            ' call the caller must not free the pointer again.
            Marshal.FreeCoTaskMem(p)
        End Try
    End Function

End Class

''' <summary>The shell's stock icon ids (SHSTOCKICONID) the menus show.</summary>
Public Enum StockIcon
    ''' <summary>SIID_APPLICATION.</summary>
    Apps = 2
    ''' <summary>SIID_FOLDER.</summary>
    Folder = 3
End Enum
