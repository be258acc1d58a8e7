Imports Microsoft.Win32

''' <summary>
''' Each test runs inside a ScratchRegistry, so it starts from a new, empty Library and a registry
''' key of its own that is deleted when the Using block ends.
''' </summary>
Public Class StorageTests

    <Fact>
    Public Sub LibraryIsSavedAndLoadedAgain()
        Using New ScratchRegistry()
            Dim folder As New LibraryFolder With {.Name = "Tools", .Sort = MenuSort.Name}
            folder.Items.Add(New LibraryItem With {.Name = "Editor", .Path = "/usr/bin/editor", .Arguments = "-n", .Hidden = True})
            LibraryStore.Library.Root.Subfolders.Add(folder)
            LibraryStore.Library.HiddenInstalledApps.Add("Calculator")
            ' Save and then Load round-trip the library through the scratch key, and the checks
            ' below compare every field set above, including the sort order and the Hidden flag.
            LibraryStore.Save()

            LibraryStore.Load()

            Dim loaded = LibraryStore.Library.Root.Subfolders.Single()
            Assert.Equal("Tools", loaded.Name)
            Assert.Equal(MenuSort.Name, loaded.Sort)
            Dim item = loaded.Items.Single()
            ' Comparing one tuple checks all four item fields in a single assertion, and a failure
            ' shows every field side by side.
            Assert.Equal(("Editor", "/usr/bin/editor", "-n", True), (item.Name, item.Path, item.Arguments, item.Hidden))
            Assert.Contains("Calculator", LibraryStore.Library.HiddenInstalledApps)
        End Using
    End Sub

    <Fact>
    Public Sub TornActiveSlotHealsFromTheOtherSlot()
        Using New ScratchRegistry()
            LibraryStore.Library.Root.Subfolders.Add(New LibraryFolder With {.Name = "First"})
            LibraryStore.Save()
            LibraryStore.Library.Root.Subfolders.Add(New LibraryFolder With {.Name = "Second"})
            ' After two saves, the test expects the store to keep two slots and to name the one
            ' written last in the "Active" value.
            LibraryStore.Save()
            ' The slot last written loses its root, as when the PC went off mid-save.
            Using key = Registry.CurrentUser.OpenSubKey(LibraryStore.KeyPath, True)
                ' The slot that "Active" names holds both folders, so removing its RootId tears
                ' the newer save and leaves only the earlier slot readable.
                Using slot = key.OpenSubKey(CStr(key.GetValue("Active")), True)
                    slot.DeleteValue("RootId")
                End Using
            End Using

            LibraryStore.Load()

            ' Only "First" may come back, so Load must fall back to the older slot rather than
            ' fail or return an empty library.
            Assert.Equal({"First"}, LibraryStore.Library.Root.Subfolders.Select(Function(f) f.Name))
            ' HasIntactSave must hold after the load, so the fallback is expected to leave a
            ' readable save behind.
            Assert.True(LibraryStore.HasIntactSave())
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenAndReadBack()
        Using New ScratchRegistry()
            ' A fresh key has no OnClose value, so reading it must give the default, Ask.
            Assert.Equal(CloseChoice.Ask, Settings.OnClose)
            Settings.OnClose = CloseChoice.Quit
            Settings.SystemFolders = New List(Of SystemFolder) From {SystemFolder.Downloads, SystemFolder.Desktop}
            Settings.RunLocation = RunLocation.Both

            Assert.Equal(CloseChoice.Quit, Settings.OnClose)
            ' The list must come back in the order it was set, Downloads before Desktop.
            Assert.Equal(New List(Of SystemFolder) From {SystemFolder.Downloads, SystemFolder.Desktop}, Settings.SystemFolders)
            Assert.Equal(RunLocation.Both, Settings.RunLocation)
        End Using
    End Sub

    <Fact>
    Public Sub StoredSystemFoldersSkipUnknownNamesAndRepeats()
        Using New ScratchRegistry()
            Using key = Registry.CurrentUser.CreateSubKey(Settings.KeyPath)
                ' This raw value mixes padded names, an unknown name, a number, an empty entry and
                ' a repeat in different case.
                key.SetValue("SystemFolders", " Desktop , Nowhere,99,,desktop, Downloads ")
            End Using

            ' Traced: " Desktop " is trimmed to Desktop, "Nowhere", "99" and the empty entry are
            ' dropped, "desktop" repeats Desktop regardless of case and is dropped, and "
            ' Downloads " gives Downloads.
            Assert.Equal(New List(Of SystemFolder) From {SystemFolder.Desktop, SystemFolder.Downloads}, Settings.SystemFolders)
        End Using
    End Sub

    <Fact>
    Public Sub BackupIsExportedResetAndRestored()
        Using New ScratchRegistry()
            Settings.MenuIconSize = 24
            LibraryStore.Library.Root.Items.Add(New LibraryItem With {.Name = "Notes", .Path = "/tmp/notes.txt", .Kind = ItemKind.File})
            LibraryStore.Save()
            Dim file = Path.Combine(Path.GetTempPath(), SettingsBackup.DefaultFileName())
            SettingsBackup.Export(file)

            ' ResetAll must clear both halves of the backup, the settings and the saved library.
            SettingsBackup.ResetAll()
            Assert.NotEqual(24, Settings.MenuIconSize)
            Assert.Empty(LibraryStore.Library.Root.Items)

            SettingsBackup.Import(file)
            Assert.Equal(24, Settings.MenuIconSize)
            Assert.Equal("Notes", LibraryStore.Library.Root.Items.Single().Name)
            IO.File.Delete(file)
        End Using
    End Sub

    <Fact>
    Public Sub ImportRefusesAFileThatIsNotABackupAndKeepsTheSettings()
        Using New ScratchRegistry()
            Settings.MenuIconSize = 24
            Dim file = Path.GetTempFileName()
            IO.File.WriteAllText(file, "just some text")

            ' A plain text file must be rejected with InvalidDataException before anything is
            ' changed, which is why the icon size is still 24 afterwards.
            Assert.Throws(Of InvalidDataException)(Sub() SettingsBackup.Import(file))
            Assert.Equal(24, Settings.MenuIconSize)
            IO.File.Delete(file)
        End Using
    End Sub

End Class
