Imports System.Drawing
Imports System.Threading

''' <summary>Launching, browsing a folder link and searching, through the shown apps menu.</summary>
Public Class AppsMenuTests

    ''' <summary>Shows the apps menu over items, the test thread playing the UI thread.</summary>
    Private Shared Sub WithMenu(items As LibraryItem(), act As Action(Of AppsMenu), Optional search As Boolean = False)
        ' The previous context is saved so Finally can put it back. The test installs a Windows
        ' Forms context so work posted to this thread runs on it.
        Dim before = SynchronizationContext.Current
        Using New ScratchRegistry()
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            ' Both initializers run again in Finally, after the old context is restored. Keep that
            ' order when editing the cleanup.
            Launcher.Initialize()
            Notifier.Initialize()
            Settings.ShowSearch = search
            LibraryStore.Library.Root.Items.AddRange(items)
            Try
                Using menu As New AppsMenu(Nothing, False, False, New Point(100, 100))
                    menu.Strip.Show(New Point(100, 100))
                    menu.AfterShown(False)
                    act(menu)
                End Using
            Finally
                ' Toast windows from the stub stay open after a test, so every form is closed
                ' here. ToList copies OpenForms first, because closing a form changes that
                ' collection.
                For Each f In Application.OpenForms.Cast(Of Form)().ToList() : f.Close() : Next
                SynchronizationContext.SetSynchronizationContext(before)
                Launcher.Initialize()
                Notifier.Initialize()
            End Try
        End Using
    End Sub

    Private Shared Function Texts(items As ToolStripItemCollection) As String()
        Return items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text).ToArray()
    End Function

    <Fact>
    Public Sub ClickingAMissingEntryOffersRemoveWhichTakesItOut()
        ' A fresh GUID under the temp folder gives a path that does not exist, so clicking the
        ' entry takes the missing-item path.
        Dim item As New LibraryItem With {.Name = "Gone", .Kind = ItemKind.File, .Path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))}
        WithMenu({item},
            Sub(menu)
                menu.Strip.Items(0).PerformClick()
                Assert.False(menu.Strip.Visible)
                ' The toast with the item's actions; a notice left over from another test has none.
                Dim toast = Function() Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Controls.OfType(Of Button)().Any())
                Assert.True(Pump(Function() toast() IsNot Nothing))
                ' Controls(0) is the first label the toast stub adds, the bold one holding the
                ' toast's first text.
                Assert.Equal("""Gone"" can’t be found", toast().Controls(0).Text)
                toast().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Remove from Menu").PerformClick()
                ' The removal follows the toast's Activated event, which the stub raises on a
                ' thread-pool thread, so the item count is waited for, not checked at once.
                Assert.True(Pump(Function() LibraryStore.Library.Root.Items.Count = 0))
            End Sub)
    End Sub

    <Fact>
    Public Sub AFolderLinkListsFoldersFirstThenFilesInNaturalOrder()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Zeta"))
        ' Zeta is the only subfolder. The expected list drops desktop.ini, shows Tool.lnk as Tool,
        ' and puts "b 9" before "b 10", which plain ordinal order would reverse.
        For Each f In {"b 10", "b 9", "Tool.lnk", "desktop.ini"}
            File.WriteAllText(Path.Combine(dir, f), "")
        Next
        Try
            WithMenu({New LibraryItem With {.Name = "Scratch", .Kind = ItemKind.Folder, .Path = dir, .ShowContents = True}},
                Sub(menu)
                    Dim link = DirectCast(menu.Strip.Items(0), ToolStripMenuItem)
                    link.ShowDropDown()
                    ' The drop-down is read only after its first entry becomes enabled.
                    Assert.True(Pump(Function() link.DropDownItems(0).Enabled))
                    Assert.Equal({"Zeta", "b 9", "b 10", "Tool"}, Texts(link.DropDownItems))
                    ' The subfolder gets its own drop-down, so folders can be browsed further.
                    Assert.True(DirectCast(link.DropDownItems(0), ToolStripMenuItem).HasDropDownItems)
                End Sub)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub TypedWordsFindItemsAndInstalledAppsAndEnterLaunchesTheFirst()
        Dim marker = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' The real catalog is swapped for one holding a single app and is restored in Finally.
        ' That app's target never exists, so it is found but never run here.
        Dim catalog = AppCatalog.Root
        AppCatalog.Root = New CatalogFolder()
        AppCatalog.Root.Apps.Add(New CatalogApp With {.Name = "Marker Tool", .Key = "marker", .Target = marker & ".exe"})
        Try
            ' "Other" must not match MARK. "Make a Marker" runs sh, which creates the marker file,
            ' proving that Enter launched it.
            WithMenu({New LibraryItem With {.Name = "Other", .Kind = ItemKind.File, .Path = "/bin/true"},
                      New LibraryItem With {.Name = "Make a Marker", .Path = "/bin/sh", .Arguments = $"-c ""touch '{marker}'"""}},
                Sub(menu)
                    ' Keys come as window messages: WM_CHAR per letter, WM_KEYDOWN Enter.
                    Dim box = menu.Strip.Items.OfType(Of MenuSearchBox)().Single().TextBox
                    Dim press = Sub(msg As Integer, code As Integer) box.WindowTarget.OnMessage(Message.Create(box.Handle, msg, New IntPtr(code), IntPtr.Zero))
                    ' Upper-case letters still find "Marker", so the search ignores case.
                    For Each c In "MARK" : press(&H102, AscW(c)) : Next
                    Assert.True(Pump(Function() Texts(menu.Strip.Items).Contains("Marker Tool")))
                    ' Library items come before installed apps, so "Make a Marker" is first and
                    ' Enter launches it.
                    Assert.Equal({"Make a Marker", "Marker Tool"}, Texts(menu.Strip.Items))
                    press(&H100, Keys.Enter)
                    Assert.False(menu.Strip.Visible)
                    Assert.True(Pump(Function() File.Exists(marker)))
                End Sub, search:=True)
        Finally
            AppCatalog.Root = catalog
            ' File.Delete does not fail when the marker was never created.
            File.Delete(marker)
        End Try
    End Sub

End Class
