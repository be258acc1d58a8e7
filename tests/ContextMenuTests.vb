Imports System.Drawing

''' <summary>An entry's context menu, built and shown as the apps menu does on a right-click.</summary>
Public Class ContextMenuTests

    ''' <summary>The menu for a target, as AppsMenu builds it: with the Windows menu when the shell can name it.</summary>
    Private Shared Function MenuFor(target As MenuTarget, ByRef shellName As String) As ContextMenuStrip
        shellName = ShellContextMenu.ShellNameOf(target)
        Return ItemActions.BuildContextMenu(target, shellName IsNot Nothing)
    End Function

    Private Shared Function Labels(menu As ContextMenuStrip) As String()
        Return menu.Items.OfType(Of ToolStripMenuItem).Select(Function(i) i.Text).ToArray()
    End Function

    <Fact>
    Public Sub LibraryItemAndInstalledAppOfferTheirActions()
        Dim file = Path.GetTempFileName()
        Try
            Dim shellName As String = Nothing
            ' An existing file: the shell can name it, so Open and the like come from Explorer's menu.
            Dim item As New LibraryItem With {.Name = "Notes", .Kind = ItemKind.File, .Path = file}
            Assert.Equal({"&Copy Full Path", "&Hide from Menu", "Mo&ve to Folder…", "&Remove from Menu…", "&Edit in Manage Menu…", "&Properties"},
                         Labels(MenuFor(MenuTarget.ForItem(item), shellName)))
            Assert.Equal(file, shellName)
            ' An app whose file the shell can't reach offers its own Open actions.
            Dim app As New CatalogApp With {.Name = "Tool", .Key = "tool", .Target = file & ".missing.exe"}
            Assert.Equal({"&Open", "Run as &administrator", "Open file &location", "&Copy Full Path", "&Hide from Menu", "A&dd to Menu Folder…", "&Properties"},
                         Labels(MenuFor(MenuTarget.ForApp(app), shellName)))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ChoosingHideFromMenuHidesTheItemAndClosesTheAppsMenu()
        Using New ScratchRegistry
            Dim item As New LibraryItem With {.Name = "Site", .Kind = ItemKind.WebLink, .Path = "https://example.com/"}
            LibraryStore.Library.Root.Items.Add(item)
            Dim shellName As String = Nothing
            Dim menu = MenuFor(MenuTarget.ForItem(item), shellName)
            Dim closes As Integer
            ShellContextMenu.Show(menu, shellName, New Point(100, 100), New List(Of ToolStripDropDown), Sub() closes += 1)
            ' The choice is made while the menu is up, as a user makes it.
            menu.Items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text = "&Hide from Menu").PerformClick()
            Pump(Function() menu.IsDisposed)
            Assert.Equal(1, closes)
            Assert.True(LibraryStore.Library.Root.FindItem(item.Id).Hidden)
            Assert.True(menu.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub DismissingTheMenuRunsNothing()
        Dim menu = ItemActions.BuildContextMenu(MenuTarget.ForItem(New LibraryItem With {.Name = "Site", .Kind = ItemKind.WebLink, .Path = "https://example.com/"}))
        Dim closes As Integer
        ShellContextMenu.Show(menu, Nothing, New Point(100, 100), New List(Of ToolStripDropDown), Sub() closes += 1)
        menu.Close(ToolStripDropDownCloseReason.Keyboard)
        Pump(Function() menu.IsDisposed)
        Assert.Equal(0, closes)
        Assert.True(menu.IsDisposed)
    End Sub

End Class
