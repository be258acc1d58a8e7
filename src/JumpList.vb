Imports System.Runtime.InteropServices

''' <summary>
''' The taskbar jump list's tasks, each starting the app with one of the commands a running copy
''' takes (<see cref="AppController.HandleCommand"/>).
''' </summary>
Public NotInheritable Class JumpList

    Private Shared ReadOnly CLSID_DestinationList As New Guid("77f10cf0-3db5-4966-b520-b7c54fd35ed6")
    Private Shared ReadOnly CLSID_EnumerableObjectCollection As New Guid("2d3468c1-36a7-43b6-ac24-d3f02fd9607a")
    Private Shared ReadOnly IID_IObjectArray As New Guid("92ca9dcd-5622-4bba-a805-5e9f541bd8c9")
    ''' <summary>PKEY_Title: the text the jump list shows for a task.</summary>
    Private Shared ReadOnly TitleKey As New PropertyKey With {.fmtid = New Guid("f29f85e0-4ff9-1068-ab91-08002b27b3d9"), .pid = 2}
    Private Const VT_LPWSTR As UShort = 31

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Replaces the jump list's tasks. A failure (no taskbar, or no shell as under Mono) is
    ''' logged and leaves the list as it was.
    ''' </summary>
    Public Shared Sub Update()
        Try
            Dim list = DirectCast(NativeMethods.CreateComObject(CLSID_DestinationList), ICustomDestinationList)
            Dim slots As UInteger
            Dim removed As Object = Nothing
            ' The list is for the process's own AppUserModelID, which Program.Main sets.
            list.BeginList(slots, IID_IObjectArray, removed)
            Dim tasks = DirectCast(NativeMethods.CreateComObject(CLSID_EnumerableObjectCollection), IObjectCollection)
            tasks.AddObject(NewTask("Open the Menu", "--menu"))
            tasks.AddObject(NewTask("Manage Menu", "--manage"))
            tasks.AddObject(NewTask("Settings", "--settings"))
            tasks.AddObject(NewTask("Exit", "--exit"))
            list.AddUserTasks(DirectCast(tasks, IObjectArray))
            list.CommitList()
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>A shell link starting this exe with <paramref name="argument"/>, titled <paramref name="title"/>.</summary>
    Private Shared Function NewTask(title As String, argument As String) As NativeMethods.IShellLinkW
        Dim link = DirectCast(NativeMethods.CreateComObject(NativeMethods.CLSID_ShellLink), NativeMethods.IShellLinkW)
        link.SetPath(AppInfo.ExecutablePath)
        link.SetArguments(argument)
        Dim value As New PropVariant With {.vt = VT_LPWSTR, .p = Marshal.StringToCoTaskMemUni(title)}
        Try
            Dim store = DirectCast(link, IPropertyStore)
            store.SetValue(TitleKey, value)
            store.Commit()
        Finally
            Marshal.FreeCoTaskMem(value.p)
        End Try
        Return link
    End Function

    ' The COM interfaces below declare their methods in vtable order, up to the last one called.

    <ComImport, Guid("6332debf-87b5-4670-90c0-5e57b408a49e"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ICustomDestinationList
        Sub SetAppID(<MarshalAs(UnmanagedType.LPWStr)> pszAppID As String)
        Sub BeginList(ByRef pcMinSlots As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object)
        Sub AppendCategory(<MarshalAs(UnmanagedType.LPWStr)> pszCategory As String, poa As IObjectArray)
        Sub AppendKnownCategory(category As Integer)
        Sub AddUserTasks(poa As IObjectArray)
        Sub CommitList()
    End Interface

    <ComImport, Guid("92ca9dcd-5622-4bba-a805-5e9f541bd8c9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IObjectArray
        Sub GetCount(ByRef pcObjects As UInteger)
        Sub GetAt(uiIndex As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object)
    End Interface

    <ComImport, Guid("5632b1a4-e38a-400a-928a-d4cd63230295"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IObjectCollection
        Sub GetCount(ByRef pcObjects As UInteger)
        Sub GetAt(uiIndex As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object)
        Sub AddObject(<MarshalAs(UnmanagedType.Interface)> punk As Object)
    End Interface

    <ComImport, Guid("886d8eeb-8cf2-4446-8d02-cdba1dbdcf99"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IPropertyStore
        Sub GetCount(ByRef cProps As UInteger)
        Sub GetAt(iProp As UInteger, ByRef pkey As PropertyKey)
        Sub GetValue(ByRef key As PropertyKey, ByRef pv As PropVariant)
        Sub SetValue(ByRef key As PropertyKey, ByRef propvar As PropVariant)
        Sub Commit()
    End Interface

    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure PropertyKey
        Public fmtid As Guid
        Public pid As UInteger
    End Structure

    ''' <summary>PROPVARIANT holding a string: the type, three reserved words, then the pointer and
    ''' the rest of the union.</summary>
    <StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure PropVariant
        Public vt As UShort
        Public reserved1, reserved2, reserved3 As UShort
        Public p As IntPtr
        Public p2 As IntPtr
    End Structure

End Class
