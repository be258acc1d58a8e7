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

''' <summary>What the tests that drive windows share.</summary>
Public Module TestKit

    ''' <summary>Runs the message loop until <paramref name="done"/> holds, at most <paramref name="seconds"/>; whether it holds.</summary>
    Public Function Pump(done As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim deadline = Date.UtcNow.AddSeconds(seconds)
        Do Until done() OrElse Date.UtcNow > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return done()
    End Function

    ''' <summary>Made without its constructor, which would start the whole app; the commands tried need none of it.</summary>
    Public Function Controller() As AppController
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(AppController)), AppController)
    End Function

    ''' <summary>The modal dialog open last, if any; a toast or other window still open from another test is passed over.</summary>
    Public Function OpenDialog() As Form
        Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
    End Function

    ''' <summary>Every control inside <paramref name="root"/>, depth-first.</summary>
    Public Function All(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

End Module
