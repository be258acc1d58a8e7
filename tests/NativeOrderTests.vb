Imports System.Threading

''' <summary>Names in Explorer's order (StrCmpLogicalW), in the menu and in the installed-apps
''' catalogue, and the catalogue scanned from a folder of shortcuts.</summary>
Public Class NativeOrderTests

    <Fact>
    Public Sub CompareNames_ReadsDigitRunsAsNumbersAndIgnoresCase()
        ' Digit runs compare by value: 2 is below 10, although "1" sorts before "2" as text.
        Assert.True(MenuLayout.CompareNames("File 2", "File 10") < 0)
        ' Case is ignored and 10 is above 9, whatever follows the 9.
        Assert.True(MenuLayout.CompareNames("file 10", "File 9b") > 0)
        ' Leading zeros do not count: 007 is read as 7, which is below 8.
        Assert.True(MenuLayout.CompareNames("v007", "v8") < 0)
        Assert.Equal(0, MenuLayout.CompareNames("Notes", "NOTES"))
        ' A name that is a prefix of another sorts first.
        Assert.True(MenuLayout.CompareNames("Note", "Notes 1") < 0)
        ' Nothing sorts before any name.
        Assert.True(MenuLayout.CompareNames(Nothing, "a") < 0)
    End Sub

    <Fact>
    Public Sub MenuEntries_OrderAFoldersNumberedNamesByValue()
        Dim folder As New LibraryFolder With {.Sort = MenuSort.Name}
        For Each n In {"Tool 10", "tool 2", "Tool 1"}
            folder.Items.Add(New LibraryItem With {.Name = n})
        Next
        folder.Subfolders.Add(New LibraryFolder With {.Name = "Set 10"})
        folder.Subfolders.Add(New LibraryFolder With {.Name = "Set 9"})
        Dim names = MenuLayout.MenuEntries(folder, False, MenuSort.Manual).
            Select(Function(e) If(folder.FindFolder(e.Id)?.Name, folder.FindItem(e.Id)?.DisplayName))
        ' Subfolders come before items, each group in numeric order: Set 9 before Set 10, and Tool
        ' 1, tool 2, Tool 10 regardless of case.
        Assert.Equal({"Set 9", "Set 10", "Tool 1", "tool 2", "Tool 10"}, names)
    End Sub

    <Fact>
    Public Sub Catalog_ScansShortcutsInNaturalOrderLeavingOutLinksAndEmptyFolders()
        Dim dir = Path.Combine(Path.GetTempPath(), "LfsNativeOrder-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Tools"))
        Directory.CreateDirectory(Path.Combine(dir, "Empty"))
        ' Shortcuts the shell link object can't read count as programs unless titled otherwise.
        For Each lnk In {"app 1.lnk", "App 2.lnk", "Readme.lnk", "Tools/Tool 10.lnk", "Tools/Tool 9.lnk"}
            ' Empty files, so none of them can be read as a real shortcut.
            File.WriteAllText(Path.Combine(dir, lnk), "")
        Next
        File.WriteAllText(Path.Combine(dir, "App 10.url"), "[InternetShortcut]" & vbLf & "URL=steam://rungameid/10")
        File.WriteAllText(Path.Combine(dir, "Portal.url"), "[InternetShortcut]" & vbLf & "URL=https://example.com/")
        Dim context = SynchronizationContext.Current
        ' Set from whichever thread raises Changed; the Wait below blocks for at most 20000 ms.
        Dim changed As New ManualResetEventSlim()
        Dim onChanged As EventHandler = Sub(s, e) changed.Set()
        ' A registry path of its own for this test; it is put back to the default in Finally.
        AppInfo.RegistryPath = "Software\LfsTests\NativeOrder"
        AppCatalog.ProgramFoldersOverride = {dir}
        AddHandler AppCatalog.Changed, onChanged
        Try
            ' The scan's result comes back through the UI thread's context; this one runs it at once.
            SynchronizationContext.SetSynchronizationContext(New InlineContext())
            AppCatalog.Start()
            Assert.True(changed.Wait(20000))
            ' Apps from the top folder in numeric order; the folder Empty has nothing in it and is
            ' left out of the subfolders.
            Assert.Equal({"app 1", "App 2", "App 10", "Portal", "Readme"}, AppCatalog.Root.Apps.Select(Function(a) a.Name))
            Assert.Equal({"Tools"}, AppCatalog.Root.Subfolders.Select(Function(f) f.Name))
            ' The flat list takes in the subfolder's apps, Tool 9 before Tool 10, and leaves out
            ' Portal and Readme.
            Assert.Equal({"app 1", "App 2", "App 10", "Tool 9", "Tool 10"}, AppCatalog.SimpleAppsSorted().Select(Function(a) a.Name))
        Finally
            RemoveHandler AppCatalog.Changed, onChanged
            ' The handler is removed and the scan stopped before the overrides are undone and the
            ' folder is deleted.
            AppCatalog.Stop()
            SynchronizationContext.SetSynchronizationContext(context)
            AppCatalog.ProgramFoldersOverride = Nothing
            AppInfo.RegistryPath = AppInfo.DefaultRegistryPath
            Directory.Delete(dir, True)
        End Try
    End Sub

    Private Class InlineContext
        Inherits SynchronizationContext
        ''' <summary>
        ''' Only Post is overridden: a posted callback runs at once on the posting thread, so
        ''' nothing has to pump messages.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            d(state)
        End Sub
    End Class

End Class
