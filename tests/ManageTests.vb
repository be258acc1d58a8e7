
''' <summary>The commands menu, the Manage Menu window, the About window and the Help menu, opened as the app opens them.</summary>
Public Class ManageTests

    ''' <summary>
    ''' Keeps only menu items, dropping separators and other strip items, so label lists compare
    ''' just the commands.
    ''' </summary>
    Private Shared Function Texts(items As IEnumerable) As String()
        Return items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text).ToArray()
    End Function

    Private Shared Sub Choose(items As IEnumerable, text As String)
        ' The text must match exactly, accelerator ampersand included; First throws when no item
        ' matches.
        items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = text).PerformClick()
    End Sub

    ''' <summary>The tray's commands menu, as the apps menu carries it: without "Open the Menu".</summary>
    Private Shared Function Commands() As ToolStripItemCollection
        ' A new strip on each call, so the menu reflects the state at that moment, such as whether
        ' an update is available.
        Dim strip As New ContextMenuStrip()
        Controller().AddCommandsSubmenu(strip)
        ' The strip must hold exactly one menu item, the commands submenu, whose drop-down items
        ' are returned.
        Return strip.Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems
    End Function

    <Fact>
    Public Sub CommandsMenuOffersInstallOnlyWhenAnUpdateIsAvailable()
        Dim about = "&About " & AppInfo.ProductName
        Assert.Equal({"&Manage Menu…", "&Settings…", "&Help", about, "E&xit"}, Texts(Commands()))
        Try
            ' With an update available, an install entry labelled with its version, here 9.1.0,
            ' appears between Settings and Help.
            UpdateUi.Available = New AvailableUpdate With {.Version = New Version(9, 1, 0)}
            Assert.Equal({"&Manage Menu…", "&Settings…", "&Install Version 9.1.0…", "&Help", about, "E&xit"}, Texts(Commands()))
        Finally
            ' UpdateUi.Available is shared state, so it is reset even when the assert fails.
            UpdateUi.Available = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ManageMenuMovesSortsRemovesAndMakesAFolder()
        Using New ScratchRegistry()
            ' Skips the removal confirmation, so Remove from Menu does not stop at a modal dialog.
            Settings.SkipRemoveConfirmation = True
            Dim root = LibraryStore.Library.Root
            Dim a = LibraryEditing.ItemFromUrl("a.example"), b = LibraryEditing.ItemFromUrl("b.example")
            root.Items.AddRange({a, b})
            Choose(Commands(), "&Manage Menu…")
            ' Choosing the command opens the window without blocking; it is found among the open
            ' forms and disposed when the Using ends.
            Using form = Application.OpenForms.OfType(Of ManagerForm)().Single()
                Dim list = All(form).OfType(Of ListView)().Single()
                Dim run =
                    Sub(command As String, selected As String)
                        For Each row As ListViewItem In list.Items
                            ' Selects exactly the row whose text matches and clears every other;
                            ' with Nothing, no row is selected.
                            row.Selected = row.Text = selected
                        Next
                        ' Searches the drop-downs of every top-level menu, so the caller need not
                        ' know which menu holds the command.
                        Choose(form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of Object)), command)
                        Application.DoEvents() ' as the message loop runs between a user's commands
                    End Sub
                run("Move &Up", "b.example")
                ' Moving b up puts it before a; only item entries are compared, so folders or
                ' separators in the layout do not count.
                Assert.Equal({b.Id, a.Id}, MenuLayout.EffectiveLayout(root, True).Where(Function(e) e.Kind = LayoutKind.Item).Select(Function(e) e.Id))
                run("By &Name", Nothing)
                Assert.Equal(MenuSort.Name, root.Sort)
                run("&Remove from Menu…", "a.example")
                Assert.Equal({b}, root.Items)
                run("&New Folder", Nothing)
                ' The new folder takes the default name "New Folder".
                Assert.Equal("New Folder", root.Subfolders.Single().Name)
                form.CloseWithoutAsking() ' as the exit closes it
                Assert.True(form.IsDisposed)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ManageMenuShowsEachRowsIconInLargeIconsAndDetails()
        Using New ScratchRegistry()
            LibraryStore.Library.Root.Items.Add(LibraryEditing.ItemFromUrl("a.example"))
            Choose(Commands(), "&Manage Menu…")
            Using form = Application.OpenForms.OfType(Of ManagerForm)().Single()
                Dim list = All(form).OfType(Of ListView)().Single()
                Dim view = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of Object))
                Dim row = list.Items.Cast(Of ListViewItem)().Single(Function(r) r.Text = "a.example")
                Choose(view, "&Large Icons")
                ' The row's image key must be present in whichever image list the current view
                ' draws from: large for Large Icons, small for Details.
                Assert.True(list.LargeImageList.Images.ContainsKey(row.ImageKey))
                Choose(view, "&Details")
                Assert.True(list.SmallImageList.Images.ContainsKey(row.ImageKey))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsVersionCopyrightAndLinksInOneWindow()
        Using New ScratchRegistry()
            Dim app = Controller()
            app.HandleCommand({"--about"})
            ' Asked twice; Single below then shows that the second request reused the open About
            ' window.
            app.HandleCommand({"--about"})
            Using about = Application.OpenForms.OfType(Of AboutForm)().Single()
                Dim labels = All(about).OfType(Of Label)().Select(Function(l) l.Text)
                Assert.Contains($"Version {AppInfo.VersionText} ({AppInfo.Architecture})", labels)
                Assert.Contains(AppInfo.Copyright, labels)
                Assert.Equal({AppInfo.ProductName & " website", "Help and how-to", "Contact support", "Privacy", "Wellatec", "Launchlind, the apps menu for the Mac"},
                             All(about).OfType(Of LinkLabel)().Select(Function(l) l.Text))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HelpMenuOffersTopicsAndChecksForUpdates()
        ' The timer ticks inside the dialog's modal loop, so it can read and close the dialog
        ' while Choose is blocked.
        Using scratch As New ScratchRegistry(), timer As New Timer() With {.Interval = 100}
            ' A fresh GUID name under the temp folder, so the update source points to a folder
            ' that does not exist.
            Settings.UpdateSource = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) ' a folder without an update
            Dim items = HelpMenu.Items()
            ' The expected labels are Help Topics, then one entry for each help article in order,
            ' then the fixed commands.
            Assert.Equal({"&Help Topics"}.Concat(HelpMenu.Articles.Select(Function(t) t.Item1)).Concat(
                         {"&Product Page", "Contact &Support", "Open the &Log Folder", "Check for &Updates…", "&About " & AppInfo.ProductName}), Texts(items))
            ' The timer reads the dialog's outcome inside its modal loop, then closes it.
            Dim shown As New List(Of String), ticks = 0
            AddHandler timer.Tick,
                Sub()
                    Dim dialog = OpenDialog()
                    If dialog Is Nothing Then Return
                    shown = All(dialog).OfType(Of Label)().Select(Function(l) l.Text).ToList()
                    ticks += 1
                    ' Keeps ticking while the dialog still shows its checking label; once the
                    ' outcome replaces it, or after 50 ticks (about 5 s at 100 ms), it stops and
                    ' closes the dialog so Choose returns.
                    If Not shown.Contains("Checking for updates…") OrElse ticks > 50 Then timer.Stop() : dialog.Close()
                End Sub
            timer.Start()
            Choose(items, "Check for &Updates…")
            ' shown holds the labels read on the last tick, which is the outcome the dialog
            ' showed.
            Assert.Contains("Couldn’t check for updates", shown)
        End Using
    End Sub

    <Fact>
    Public Sub NoCheckStartsWhileAnUpdateOfferIsOpen()
        Using scratch As New ScratchRegistry(), asker As New Timer() With {.Interval = 100}, closer As New Timer() With {.Interval = 100}
            Settings.UpdateSource = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) ' a folder without an update
            Dim isOffer = Function(f As Form) All(f).OfType(Of Label)().Any(Function(l) l.Text = "Version 9.1.0 is available")
            ' One timer asks for a check from inside the offer; the other notes and closes any other dialog that opens.
            Dim otherDialog = False
            AddHandler closer.Tick, Sub()
                                        Dim dialog = OpenDialog()
                                        ' The offer itself is left open; any other dialog is noted
                                        ' and closed, so the test cannot hang on it.
                                        If dialog Is Nothing OrElse isOffer(dialog) Then Return
                                        otherDialog = True
                                        dialog.Close()
                                    End Sub
            AddHandler asker.Tick, Sub()
                                       Dim dialog = OpenDialog()
                                       If dialog Is Nothing Then Return
                                       asker.Stop()
                                       ' A check is asked for while the offer is still open;
                                       ' otherDialog records whether it opened another dialog.
                                       UpdateUi.CheckNow(dialog)
                                       ' Closing the offer ends the modal loop that ShowOffer is
                                       ' blocked in.
                                       dialog.Close()
                                   End Sub
            asker.Start()
            closer.Start()
            ' Blocks in the offer's modal loop while both timers tick.
            UpdateUi.ShowOffer(New AvailableUpdate With {.Version = New Version(9, 1, 0)}, Nothing)
            Assert.False(otherDialog)
        End Using
    End Sub

End Class
