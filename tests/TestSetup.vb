Imports Microsoft.Win32

' The program keeps its settings, library and log paths in shared state, so the tests run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Points the program's registry path at a scratch key for one test, and deletes it afterwards.</summary>
Public NotInheritable Class ScratchRegistry
    Implements IDisposable

    Public Sub New()
        AppInfo.RegistryPath = "Software\LaunchFromSystrayTests\" & Guid.NewGuid().ToString("N")
        LibraryStore.Library = New Library
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(AppInfo.RegistryPath, throwOnMissingSubKey:=False)
        AppInfo.RegistryPath = AppInfo.DefaultRegistryPath
    End Sub

End Class
