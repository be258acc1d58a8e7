' Builds a popup menu that combines library folders and items, installed-app catalog entries and
' selected system places, and filters them through a search box. The constructor builds only the
' root entries. Submenus fill when first opened, and linked folders list their contents
' asynchronously. Icons start as a per-item bitmap canvas holding a quick image, and later images
' are queued and painted into that same canvas in one posted flush. Search swaps the strip's
' entries for result items and keeps the original entries in a saved list so they can be put back.
' A generation counter discards background linked-folder results that belong to an outdated query,
' and Dispose frees entries that are currently outside the strip, every submenu dropdown and every
' icon canvas.
Imports System.IO
Imports System.Text

''' <summary>
''' The unified Apps menu: the user's library and the installed-apps catalog
''' live in one ContextMenuStrip, plus the chosen Places folders.
''' Submenus populate lazily on first open; icons load asynchronously.
''' Right-click on an entry opens the system's context menu for it.
''' </summary>
Public Class AppsMenu
    Implements IDisposable

    ''' <summary>A ContextMenuStrip with scroll arrows that forwards printable
    ''' keys and command keys to the search handling.</summary>
    Private NotInheritable Class TypingStrip
        Inherits ContextMenuStrip

        ''' <summary>
        ''' Offered each printable character from both ProcessDialogChar and ProcessMnemonic.
        ''' Returning True consumes the character, so the base class never treats it as a mnemonic.
        ''' </summary>
        Private ReadOnly _onChar As Func(Of Char, Boolean)
        ''' <summary>
        ''' Offered every command key before the base class sees it. Returning True stops the key
        ''' there.
        ''' </summary>
        Private ReadOnly _onKey As Func(Of Keys, Boolean)

        Public Sub New(onChar As Func(Of Char, Boolean), onKey As Func(Of Keys, Boolean))
            _onChar = onChar
            _onKey = onKey
            ' Registers the strip with MenuScrolling once. OnLayout and OnPaint below then call
            ' UpdateArrows after every layout and paint.
            MenuScrolling.Register(Me)
        End Sub

        ' Ctrl+F routes into the search box.
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            ' Only keys the callback declines reach normal menu navigation, so arrows, Enter and
            ' Escape keep their usual meaning.
            If _onKey(keyData) Then Return True
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            ' After the base layout, the scroll arrows are refreshed and any search box among the
            ' items is asked to Stretch to the new width.
            MyBase.OnLayout(e)
            MenuScrolling.UpdateArrows(Me)
            For Each box As MenuSearchBox In Items.OfType(Of MenuSearchBox)()
                box.Stretch()
            Next
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' The arrows are refreshed again after each paint, following the base painting.
            MyBase.OnPaint(e)
            MenuScrolling.UpdateArrows(Me)
        End Sub

        ' Type-to-search: printable keys type into the search box before
        ' they can act as mnemonics.
        Protected Overrides Function ProcessDialogChar(charCode As Char) As Boolean
            ' Characters reach the strip through this path or through ProcessMnemonic. Both hand
            ' the character to the same callback, so search sees it whichever path is taken.
            If _onChar(charCode) Then Return True
            Return MyBase.ProcessDialogChar(charCode)
        End Function

        Protected Overrides Function ProcessMnemonic(charCode As Char) As Boolean
            ' The same callback as in ProcessDialogChar. The base mnemonic runs only when search
            ' declines the character.
            If _onChar(charCode) Then Return True
            Return MyBase.ProcessMnemonic(charCode)
        End Function
    End Class

    ' Linked folder listings cached for 2 minutes, so repeated searches are instant.
    Private Shared ReadOnly LinkedCache As New Concurrent.ConcurrentDictionary(Of String, KeyValuePair(Of Date, List(Of FolderEntry)))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Compared against TotalMinutes in SearchLinkedFolders, so a listing is reused while it is
    ''' less than two minutes old.
    ''' </summary>
    Private Const LinkedCacheMinutes As Double = 2.0

    ''' <summary>
    ''' The root menu the caller shows. It is created in the constructor as a TypingStrip and
    ''' disposed in Dispose.
    ''' </summary>
    Public ReadOnly Property Strip As ContextMenuStrip
    Private ReadOnly _controller As AppController
    Private ReadOnly _showHidden As Boolean
    Private ReadOnly _defaultSort As MenuSort
    ''' <summary>
    ''' The library root as returned by ForMenu for this showHidden setting. It feeds the root
    ''' entries, the search walk and the list of linked folders.
    ''' </summary>
    Private ReadOnly _visibleRoot As LibraryFolder
    ' Keys of hidden installed apps; they are shown greyed when hidden items are shown.
    Private ReadOnly _hiddenApps As HashSet(Of String)
    ''' <summary>
    ''' _rightDown records that the last mouse press on an entry used the right button, so
    ''' Item_Click can swallow the click that follows. _rightPressedOnEntry is set only when that
    ''' item carries a MenuTarget. _contextMenuShowing stays True while the system context menu is
    ''' open. The last two feed the Closing handler in ConfigureDropDown.
    ''' </summary>
    Private _rightDown, _rightPressedOnEntry, _contextMenuShowing As Boolean
    ''' <summary>
    ''' Checked by every deferred callback (icon flush, lazy fills, listing continuations, search
    ''' timer and results), so nothing touches the menu after Dispose.
    ''' </summary>
    Private _disposed As Boolean

    Private Sub UseScrollingSubmenu(mi As ToolStripMenuItem)
        ' The submenu gets a scrolling dropdown whose command keys go through CommandKey, so
        ' Ctrl+F works from inside submenus as well.
        mi.DropDown = New ScrollingDropDown() With {.CommandKey = AddressOf CommandKey}
        ' It also gets the same closing rules, icon size and margins as the root strip.
        ConfigureDropDown(mi.DropDown)
    End Sub

    ''' <summary>
    ''' The order matters. DPI, icon size and settings must be set before ConfigureDropDown and
    ''' SetIcon read them. The search box is added last, so its snapshot of normal entries includes
    ''' the root entries and the commands submenu.
    ''' </summary>
    Public Sub New(controller As AppController, showHidden As Boolean,
                   includeCommands As Boolean, position As Point)
        _controller = controller
        _showHidden = showHidden
        _showIcons = Settings.ShowMenuIcons
        _dpi = DpiAt(position)
        ' The icon size scales from 96 dpi with a floor of 16. For example, a setting of 16 at 144
        ' dpi gives 16*144\96 = 24 px, and a setting of 12 at 96 dpi gives 12, which is raised to
        ' 16.
        _iconPx = Math.Max(16, Settings.MenuIconSize * _dpi \ 96)
        _defaultSort = Settings.DefaultSort
        _visibleRoot = LibraryStore.Library.Root.ForMenu(showHidden, True)
        _hiddenApps = New HashSet(Of String)(LibraryStore.Library.HiddenInstalledApps, StringComparer.OrdinalIgnoreCase)
        _Strip = New TypingStrip(AddressOf TypeToSearch, AddressOf CommandKey)
        ConfigureDropDown(Strip)
        Strip.SuspendLayout()
        BuildRoot()
        ' The commands submenu is appended after the library, installed and places entries.
        If includeCommands Then _controller.AddCommandsSubmenu(Strip)
        ' When ShowSearch is off, the box can still appear later through TypeToSearch or Ctrl+F.
        If Settings.ShowSearch Then AddSearch()
        Strip.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Asks the monitor under the point for its DPI. Any exception, a non-zero return code or a
    ''' zero DPI falls back to 96.
    ''' </summary>
    Private Shared Function DpiAt(p As Point) As Integer
        Dim dpiX As UInteger
        Dim dpiY As UInteger
        Try
            If NativeMethods.GetDpiForMonitor(NativeMethods.MonitorFromPoint(New NativeMethods.NativePoint With {.X = p.X, .Y = p.Y}, 2), 0, dpiX, dpiY) = 0 AndAlso dpiX > 0 Then Return CInt(dpiX)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return 96
    End Function

    Private Sub ConfigureDropDown(dropDown As ToolStripDropDown)
        ' Attached to the root and to every scrolling submenu, so every level follows the same
        ' closing rules.
        AddHandler dropDown.Closing, Sub(sender, e)
                                         ' No strip closes while the shell context
                                         ' menu is up, nor on an item click right
                                         ' after a right-press on an entry.
                                         If _contextMenuShowing OrElse
                                            (_rightPressedOnEntry AndAlso e.CloseReason = ToolStripDropDownCloseReason.ItemClicked) Then
                                             ' Cancelling here keeps the menu cascade open behind
                                             ' the system context menu. It also keeps the menu
                                             ' open when the mouse-up of a right press on an entry
                                             ' would otherwise count as an item click.
                                             e.Cancel = True
                                         End If
                                     End Sub
        dropDown.RenderMode = ToolStripRenderMode.ManagerRenderMode
        ' The image size equals the canvas size from SetIcon, so icon bitmaps are drawn without
        ' further scaling.
        dropDown.ImageScalingSize = New Size(_iconPx, _iconPx)
        dropDown.ShowItemToolTips = False
        Dim dd = TryCast(dropDown, ToolStripDropDownMenu)
        If dd IsNot Nothing Then
            ' The image margin is shown only when icons are enabled. The check margin is always
            ' hidden because no entry is ever checked.
            dd.ShowImageMargin = _showIcons
            dd.ShowCheckMargin = False
        End If
    End Sub

    Private ReadOnly _showIcons As Boolean
    Private ReadOnly _iconPx, _dpi As Integer

    ''' <summary>
    ''' Root order is: library layout entries with the installed apps placed where the layout puts
    ''' them, then the Places entries. When everything is empty, a disabled notice and a Manage Menu
    ''' entry are shown instead.
    ''' </summary>
    Private Sub BuildRoot()
        ' Passing whether the library is empty lets InstalledAppsItems show the catalog inline
        ' instead of as a lone submenu.
        Dim items = InstalledAppsItems(_visibleRoot.IsEmpty)
        Dim entries = FolderItems(_visibleRoot, True, items)
        Dim placesTail = PlacesItems()
        If placesTail.Count > 0 Then
            ' A separator is added only when entries come before Places, so the menu never starts
            ' with one.
            If entries.Count > 0 Then entries.Add(New ToolStripSeparator())
            entries.AddRange(placesTail)
        End If
        If entries.Count = 0 Then
            entries.Add(New ToolStripMenuItem("No apps yet") With {.Enabled = False})
            entries.Add(New ToolStripMenuItem("Manage Menu…", Nothing, Sub() _controller.ShowManager()))
        End If
        Strip.Items.AddRange(entries.ToArray)
    End Sub

    ''' <summary>Build the entries that belong inline in <paramref name="folder"/>, in the folder's
    ''' layout order; at the root the installed-apps entries go where the layout places them.</summary>
    Private Function FolderItems(folder As LibraryFolder, isRoot As Boolean,
                                 installed As List(Of ToolStripItem)) As List(Of ToolStripItem)
        ' Lookup of this level's subfolders and items by id.
        Dim subfoldersById As New Dictionary(Of Guid, LibraryFolder)
        ' When two subfolders share an id, the first one wins and the later one is ignored. Items
        ' below follow the same rule.
        For Each sf In folder.Subfolders
            If Not subfoldersById.ContainsKey(sf.Id) Then subfoldersById(sf.Id) = sf
        Next

        Dim itemsById As New Dictionary(Of Guid, LibraryItem)
        For Each it In folder.Items
            If Not itemsById.ContainsKey(it.Id) Then itemsById(it.Id) = it
        Next

        ' The layout, rendered: entries whose id is not found are skipped,
        ' and the installed-apps placeholder expands to the given entries.
        Dim entries As New List(Of ToolStripItem)
        ' MenuLayout supplies the order. At the root it may include the installed-apps
        ' placeholder, and it uses the default sort for folders that have no custom order.
        For Each e In MenuLayout.MenuEntries(folder, isRoot, _defaultSort)
            Try
                Select Case e.Kind
                    Case LayoutKind.Folder
                        Dim sf As LibraryFolder = Nothing
                        If subfoldersById.TryGetValue(e.Id, sf) Then entries.Add(MakeFolderItem(sf))
                    Case LayoutKind.Item
                        Dim it As LibraryItem = Nothing
                        If itemsById.TryGetValue(e.Id, it) Then entries.Add(MakeItem(it))
                    Case LayoutKind.Separator
                        entries.Add(New ToolStripSeparator())
                    Case LayoutKind.InstalledApps
                        ' Subfolders pass Nothing here, so a placeholder below the root expands to
                        ' nothing.
                        If installed IsNot Nothing Then entries.AddRange(installed)
                End Select
            Catch ex As Exception
                AppLog.Caught(ex)
                ' An unexpected breakage degrades to one disabled notice at
                ' this entry's place instead of killing the whole menu.
                Dim raw As String = If(e.Kind = LayoutKind.Item AndAlso itemsById.ContainsKey(e.Id),
                                       itemsById(e.Id).DisplayName, "")
                entries.Add(New ToolStripMenuItem(If(raw.Length > 0,
                            Escape(raw) & " (can’t be shown)", "(Can’t be shown)")) With {.Enabled = False})
            End Try
        Next
        ' Tidy runs of separators (leading/trailing/doubled) left by skipped entries.
        Return MenuLayout.TidySeparators(entries, Function(x) TypeOf x Is ToolStripSeparator)
    End Function

    Private Shared Function Escape(text As String) As String
        ' Ampersands are doubled so ToolStrip shows them literally instead of as mnemonic
        ' underlines. For example, "A&B" becomes "A&&B", and Nothing becomes "".
        Return If(text, "").Replace("&", "&&")
    End Function

    ' Icons that arrive asynchronously are queued and painted in one flush.
    Private ReadOnly _canvases As New List(Of Bitmap)
    Private ReadOnly _pendingIcons As New List(Of (Item As ToolStripItem, Canvas As Bitmap, Image As Image))
    Private _iconFlushQueued As Boolean

    ''' <summary>
    ''' A cached icon is assigned directly. Otherwise the item gets its own canvas, whatever
    ''' GetImage returns right away is painted into it, and a later image delivered to the callback
    ''' is repainted into the same canvas through QueueIcon. The item's Image reference never
    ''' changes.
    ''' </summary>
    Private Sub SetIcon(mi As ToolStripItem, source As IconSource)
        If Not _showIcons Then Exit Sub
        If IconProvider.IsCached(source, _iconPx) Then
            mi.Image = IconProvider.GetImage(source, _iconPx, Nothing)
            Exit Sub
        End If
        Dim canvas As New Bitmap(_iconPx, _iconPx)
        ' The canvases are kept here because the items do not dispose them. Dispose frees them all
        ' at the end.
        _canvases.Add(canvas)
        Dim cheap = IconProvider.GetImage(source, _iconPx,
            Sub(bmp) QueueIcon(mi, canvas, bmp))
        ' PaintInto ignores Nothing, so with no quick image the canvas stays blank until the
        ' callback fires.
        PaintInto(canvas, cheap)
        mi.Image = canvas
    End Sub

    Private Sub PaintInto(canvas As Bitmap, image As Image)
        If image Is Nothing Then Exit Sub
        Using g = Graphics.FromImage(canvas)
            ' Clearing first stops a later icon from blending over the earlier placeholder on the
            ' same canvas.
            g.Clear(Color.Transparent)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            ' The source image is stretched to fill the whole canvas, whatever its own size.
            g.DrawImage(image, New Rectangle(0, 0, canvas.Width, canvas.Height))
        End Using
    End Sub

    Private Sub QueueIcon(mi As ToolStripItem, canvas As Bitmap, image As Image)
        ' Coalesce async icon loads landing together into one repaint.
        If _disposed OrElse mi.IsDisposed Then Exit Sub
        _pendingIcons.Add((mi, canvas, image))
        ' Only the first icon of a batch posts a flush. Icons that arrive before the flush runs
        ' join the pending list.
        If _iconFlushQueued Then Exit Sub
        _iconFlushQueued = True
        Dim ctx = Threading.SynchronizationContext.Current
        If ctx IsNot Nothing Then ctx.Post(Sub() FlushIcons(), Nothing)
        ' With no current SynchronizationContext, the flush runs inline on the calling thread.
        If ctx Is Nothing Then FlushIcons()
    End Sub

    Private Sub FlushIcons()
        ' The flag is cleared before painting, so an icon arriving during this flush posts a new
        ' one.
        _iconFlushQueued = False
        If _disposed Then
            _pendingIcons.Clear() ' a late icon is moot -> drop, don't repaint a dead strip
            Exit Sub
        End If
        ' The flush works on a copy and empties the shared list first, so new arrivals go into a
        ' fresh batch.
        Dim batch = _pendingIcons.ToList()
        _pendingIcons.Clear()
        For Each p In batch
            Try
                ' Item disposed between queueing and this pump → skip; its
                ' canvas is disposed once at Dispose.
                If p.Item.IsDisposed Then Continue For
                PaintInto(p.Canvas, p.Image)
                ' The item's Image is still the same canvas object, so the item must be
                ' invalidated to show the new pixels.
                p.Item.Invalidate()
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
        Next
    End Sub

    Private Sub Hook(mi As ToolStripMenuItem, target As MenuTarget)
        ' A target entry: right-click shows the system's context menu,
        ' plain click opens / launches.
        mi.Tag = target
        AddHandler mi.MouseDown, AddressOf Item_MouseDown
        AddHandler mi.MouseUp, AddressOf Item_MouseUp
        AddHandler mi.Click, AddressOf Item_Click
    End Sub

    Private Sub MakeLazy(mi As ToolStripMenuItem, fill As Action(Of ToolStripMenuItem))
        ' Scrolling dropdown, so long submenus scroll instead of running
        ' off the screen.
        UseScrollingSubmenu(mi)
        ' The placeholder gives the item a submenu arrow, so DropDownOpening fires when the user
        ' hovers or opens it.
        mi.DropDownItems.Add(New ToolStripMenuItem("…") With {.Enabled = False})
        ' One flag per item, captured by the closure, so fill runs at most once for each item.
        Dim done = False
        AddHandler mi.DropDownOpening,
            Sub()
                If done OrElse _disposed Then Exit Sub ' a queued opening event after Dispose
                done = True
                mi.DropDown.SuspendLayout()
                mi.DropDownItems.Clear()
                Try
                    ' Whatever fill adds replaces the placeholder. A thrown exception leaves a
                    ' disabled "Not available" notice, and an empty result shows "(Empty)".
                    fill(mi)
                Catch ex As Exception
                    AppLog.Caught(ex)
                    mi.DropDownItems.Add(New ToolStripMenuItem("Not available") With {.Enabled = False})
                End Try
                If mi.DropDownItems.Count = 0 Then mi.DropDownItems.Add(New ToolStripMenuItem("(Empty)") With {.Enabled = False})
                mi.DropDown.ResumeLayout()
            End Sub
    End Sub

    Private Function MakeFolderItem(folder As LibraryFolder) As ToolStripMenuItem
        Dim mi As New ToolStripMenuItem(Escape(folder.Name))
        If folder.Hidden Then mi.ForeColor = SystemColors.GrayText
        SetIcon(mi, IconSource.ForFolder(folder))
        ' Folders are hooked so right-click offers a context menu, but Item_Click ignores
        ' LibraryFolder targets, so a left-click only opens the submenu.
        Hook(mi, MenuTarget.ForFolder(folder))
        ' Subfolders are built with isRoot False and no installed list, so the installed-apps
        ' placeholder adds nothing below the root.
        MakeLazy(mi, Sub(m) m.DropDownItems.AddRange(FolderItems(folder, isRoot:=False, installed:=Nothing).ToArray))
        Return mi
    End Function

    Private Function MakeItem(item As LibraryItem) As ToolStripMenuItem
        ' An item marked BrowsesContents becomes a browsable folder that lists its path's contents
        ' instead of launching.
        If item.BrowsesContents Then
            Dim lnk = MakeLinkedFolder(item.DisplayName, item.Path, MenuTarget.ForItem(item), IconSource.ForItem(item))
            If item.Hidden Then lnk.ForeColor = SystemColors.GrayText
            Return lnk
        End If
        Dim mi As New ToolStripMenuItem(Escape(item.DisplayName))
        If item.Hidden Then mi.ForeColor = SystemColors.GrayText
        SetIcon(mi, IconSource.ForItem(item))
        Hook(mi, MenuTarget.ForItem(item))
        Return mi
    End Function

    Private Function MakeFileEntry(entry As FolderEntry) As ToolStripMenuItem
        ' Directories inside a listing become linked folders themselves, so browsing goes one
        ' level deeper on each open.
        If entry.IsDirectory Then Return MakeLinkedFolder(entry.Name, entry.FullPath, MenuTarget.ForEntry(entry.FullPath, True), IconSource.ForFileEntry(entry.FullPath, True))
        Dim mi As New ToolStripMenuItem(Escape(entry.Name))
        SetIcon(mi, IconSource.ForFileEntry(entry.FullPath, False))
        Hook(mi, MenuTarget.ForEntry(entry.FullPath, False))
        Return mi
    End Function

    Private Function MakeLinkedFolder(text As String, path As String, target As MenuTarget, icon As IconSource) As ToolStripMenuItem
        Dim mi As New ToolStripMenuItem(Escape(text))
        SetIcon(mi, icon)
        Hook(mi, target)
        ' Lazy: listed on first open; a slow listing shows "Loading…" until it arrives.
        UseScrollingSubmenu(mi)
        mi.DropDownItems.Add(New ToolStripMenuItem("…") With {.Enabled = False})
        ' The flag makes the listing start only on the first opening, and only when the menu is
        ' not disposed.
        Dim started = False
        AddHandler mi.DropDownOpening,
            Sub()
                If started OrElse _disposed Then Exit Sub
                started = True
                Dim t = FolderListing.ListAsync(path)
                ' The UI thread blocks for at most 250 ms. A listing that finishes in time fills
                ' the submenu directly, with no "Loading…" flash.
                If t.Wait(250) Then
                    Populate(mi, path, t.Result)
                Else
                    mi.DropDownItems.Clear()
                    mi.DropDownItems.Add(New ToolStripMenuItem("Loading…") With {.Enabled = False})
                    ' The scheduler is taken from the UI thread during the opening event, so
                    ' Populate runs on that thread. A faulted or cancelled listing shows "Not
                    ' available".
                    t.ContinueWith(Sub(tt)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           Populate(mi, path, tt.Result)
                                       Else
                                           Populate(mi, path, New FolderListingResult() With {.ErrorText = "Not available"})
                                       End If
                                   End Sub, TaskScheduler.FromCurrentSynchronizationContext)
                End If
            End Sub
        Return mi
    End Function

    Private Sub Populate(mi As ToolStripMenuItem, path As String, result As FolderListingResult)
        ' Late listings for a disposed menu or item are dropped.
        If _disposed OrElse mi.IsDisposed Then Exit Sub
        mi.DropDown.SuspendLayout()
        mi.DropDownItems.Clear()
        ' An error text takes precedence over any entries, leaving a single disabled notice.
        If result.ErrorText IsNot Nothing Then
            mi.DropDownItems.Add(New ToolStripMenuItem(result.ErrorText) With {.Enabled = False})
        ElseIf result.Entries.Count = 0 Then
            mi.DropDownItems.Add(New ToolStripMenuItem("(Empty)") With {.Enabled = False})
        Else
            Dim children As New List(Of ToolStripItem)
            For Each e In result.Entries
                children.Add(MakeFileEntry(e))
            Next
            ' When the cap cut the listing off, say so and offer the full view.
            If result.TotalCount > result.Entries.Count Then
                children.Add(New ToolStripSeparator())
                children.Add(New ToolStripMenuItem($"Show all {result.TotalCount:N0} items in File Explorer", Nothing,
                    Sub()
                        ' The whole menu closes before Explorer opens the folder.
                        _Strip.Close()
                        Launcher.OpenPath(path)
                    End Sub))
            End If
            mi.DropDownItems.AddRange(children.ToArray)
        End If
        mi.DropDown.ResumeLayout()
    End Sub

    ''' <summary>Is the app shown (not hidden, or hidden apps are shown)?</summary>
    Private Function AppVisible(app As CatalogApp) As Boolean
        ' For example, a hidden app's key is in _hiddenApps, so the app is shown only when
        ' _showHidden is True, and then greyed by MakeAppItem.
        Return _showHidden OrElse Not _hiddenApps.Contains(app.Key)
    End Function

    Private Function FolderHasVisibleApps(folder As CatalogFolder) As Boolean
        ' A catalog folder counts as visible when any app returned by its AllApps passes
        ' AppVisible.
        Return folder.AllApps().Any(AddressOf AppVisible)
    End Function

    ''' <summary>The installed apps as entries: inline at root level, else
    ''' collapsed into an "All Apps" submenu, or not at all.</summary>
    Private Function InstalledAppsItems(libraryIsEmpty As Boolean) As List(Of ToolStripItem)
        Dim list As New List(Of ToolStripItem)
        Dim placement = Settings.InstalledApps
        ' The Hidden placement yields no entries at all, not even the pending notice.
        If placement = InstalledAppsPlacement.Hidden Then Return list
        Dim catalog = AppCatalog.Root
        If Not FolderHasVisibleApps(catalog) Then
            ' A default Date means no scan has finished yet. Once a scan has finished, an empty or
            ' fully hidden catalog yields nothing.
            If AppCatalog.LastScan = Nothing Then
                ' No scan has finished yet: show the pending placeholder.
                list.Add(New ToolStripMenuItem("Finding installed apps…") With {.Enabled = False})
            End If
            Return list
        End If
        ' An empty library forces inline placement, so the root is not left with a single "All
        ' Apps" submenu.
        If placement = InstalledAppsPlacement.Inline OrElse libraryIsEmpty Then
            list.AddRange(CatalogTopLevel())
        Else
            Dim all As New ToolStripMenuItem("All Apps")
            SetIcon(all, IconSource.ForStock(StockIcon.Apps))
            ' The catalog entries are built only when "All Apps" is first opened.
            MakeLazy(all, Sub(m) m.DropDownItems.AddRange(CatalogTopLevel().ToArray))
            list.Add(all)
        End If
        Return list
    End Function

    Private Function CatalogTopLevel() As List(Of ToolStripItem)
        Dim list As New List(Of ToolStripItem)
        Select Case Settings.Grouping
            Case InstalledAppsGrouping.Simple
                ' The catalog's already name-sorted.
                For Each app In AppCatalog.SimpleAppsSorted()
                    If AppVisible(app) Then list.Add(MakeAppItem(app))
                Next
            Case InstalledAppsGrouping.Alphabetical
                For Each app In AppCatalog.AllAppsSorted()
                    If AppVisible(app) Then list.Add(MakeAppItem(app))
                Next
            Case InstalledAppsGrouping.ByFirstLetter
                Dim visible = AppCatalog.SimpleAppsSorted().Where(AddressOf AppVisible)
                ' GroupBy keeps the order in which keys first appear, so the letter submenus
                ' follow the sorted app order. Each submenu fills lazily from its group.
                Dim groups = visible.GroupBy(Function(a) FirstLetter(a.Name)).ToList()
                For Each g In groups
                    Dim apps = g.ToList() ' snapshot of the group for the lazy fill
                    Dim letterItem As New ToolStripMenuItem(Escape(g.Key))
                    MakeLazy(letterItem, Sub(m)
                                             For Each app In apps
                                                 m.DropDownItems.Add(MakeAppItem(app))
                                             Next
                                         End Sub)
                    list.Add(letterItem)
                Next
            Case Else
                ' Any other grouping value mirrors the catalog's folder tree through
                ' CatalogFolderItems.
                list.AddRange(CatalogFolderItems(AppCatalog.Root))
        End Select
        Return list
    End Function

    Private Function PlacesItems() As List(Of ToolStripItem)
        Dim list As New List(Of ToolStripItem)
        Try
            Dim ids = Settings.SystemFolders
            ' With no folders chosen, UserFolders is not refreshed at all.
            If ids.Count = 0 Then Return list
            UserFolders.RefreshPlaces()
            Dim asFolders = Settings.SystemFoldersShowContents
            ' Entries follow the order of UserFolders.All, not the order of the chosen ids.
            For Each f In UserFolders.All.Where(Function(x) ids.Contains(x))
                Try
                    Dim shellName = UserFolders.ShellName(f)
                    If shellName IsNot Nothing Then
                        Dim mi As New ToolStripMenuItem(Escape(UserFolders.Label(f)))
                        SetIcon(mi, IconSource.ForShellItem(shellName, StockIcon.Folder))
                        ' Shell-named places get no Tag and no Hook, so right-click and Item_Click
                        ' do nothing for them. This handler alone opens the location.
                        AddHandler mi.Click, Sub()
                                                 _Strip.Close(ToolStripDropDownCloseReason.ItemClicked)
                                                 UserFolders.OpenShellLocation(f)
                                             End Sub
                        list.Add(mi)
                        Continue For
                    End If
                    Dim path As String = Nothing, label As String = Nothing
                    ' A place that cannot be resolved to a path and label is left out.
                    If Not UserFolders.TryGetPlace(f, path, label) Then Continue For
                    ' Depending on the setting, each place becomes a browsable linked folder or a
                    ' plain entry that opens the folder.
                    If asFolders Then
                        list.Add(MakeLinkedFolder(label, path, MenuTarget.ForEntry(path, True), IconSource.ForFileEntry(path, True)))
                    Else
                        Dim mi As New ToolStripMenuItem(Escape(label))
                        SetIcon(mi, IconSource.ForFileEntry(path, True))
                        Hook(mi, MenuTarget.ForEntry(path, True))
                        list.Add(mi)
                    End If
                Catch ex As Exception
                    ' A failure on one place is logged and that place is skipped, while the others
                    ' are still listed.
                    AppLog.Caught(ex)
                End Try
            Next
            If list.Count > 0 AndAlso Settings.SystemFoldersAt = SystemFoldersPlacement.Submenu Then
                Dim mi As New ToolStripMenuItem("Folders")
                SetIcon(mi, IconSource.ForStock(StockIcon.Folder))
                UseScrollingSubmenu(mi)
                ' The Folders submenu is filled eagerly because its entries are already built.
                mi.DropDownItems.AddRange(list.ToArray)
                Return New List(Of ToolStripItem) From {mi}
            End If
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return list
    End Function

    Private Shared Function FirstLetter(name As String) As String
        Dim n = RemoveDiacritics(If(name, "").Trim())
        ' For example, "  élan" is trimmed to "élan", loses its accent to become "elan", and
        ' yields "E". "7-Zip", an empty name or Nothing yields "#".
        If n.Length = 0 OrElse Not Char.IsLetter(n(0)) Then Return "#"
        Return Char.ToUpper(n(0), Globalization.CultureInfo.CurrentCulture).ToString()
    End Function

    Private Function CatalogFolderItems(folder As CatalogFolder) As List(Of ToolStripItem)
        Dim entries As New List(Of KeyValuePair(Of String, Object))
        For Each subFolder As CatalogFolder In folder.Subfolders
            ' Catalog folders with no visible app are left out, so no empty submenus appear.
            If FolderHasVisibleApps(subFolder) Then entries.Add(New KeyValuePair(Of String, Object)(subFolder.Name, subFolder))
        Next
        For Each app As CatalogApp In folder.Apps
            If AppVisible(app) Then entries.Add(New KeyValuePair(Of String, Object)(app.Name, app))
        Next
        ' Folders and apps are sorted together by name, so they interleave instead of folders
        ' coming first.
        entries.Sort(Function(x, y) MenuLayout.CompareNames(x.Key, y.Key))
        Dim list As New List(Of ToolStripItem)
        For Each e In entries
            Dim subFolder As CatalogFolder = TryCast(e.Value, CatalogFolder)
            If subFolder IsNot Nothing Then
                Dim mi As New ToolStripMenuItem(Escape(subFolder.Name))
                SetIcon(mi, IconSource.ForStock(StockIcon.Folder))
                ' Each catalog subfolder recurses lazily, one level per open.
                MakeLazy(mi, Sub(m) m.DropDownItems.AddRange(CatalogFolderItems(subFolder).ToArray))
                list.Add(mi)
            Else
                ' Only folders and apps were added to the list, so every non-folder entry is a
                ' CatalogApp.
                list.Add(MakeAppItem(DirectCast(e.Value, CatalogApp)))
            End If
        Next
        Return list
    End Function

    Private Function MakeAppItem(app As CatalogApp) As ToolStripMenuItem
        Dim mi As New ToolStripMenuItem(Escape(app.Name))
        ' Every caller filters with AppVisible first, so a greyed hidden app appears only when
        ' hidden items are shown.
        If _hiddenApps.Contains(app.Key) Then mi.ForeColor = SystemColors.GrayText
        SetIcon(mi, app.Icon)
        Hook(mi, MenuTarget.ForApp(app))
        Return mi
    End Function

    Private Sub Item_MouseDown(sender As Object, e As MouseEventArgs)
        ' Every mouse press on a hooked item overwrites both flags, so they describe only the
        ' latest press.
        _rightDown = (e.Button = MouseButtons.Right)
        _rightPressedOnEntry = _rightDown AndAlso TypeOf DirectCast(sender, ToolStripItem).Tag Is MenuTarget
    End Sub

    Private Sub Item_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub
        Dim mi = DirectCast(sender, ToolStripItem)
        Dim target = TryCast(mi.Tag, MenuTarget)
        ' A right release on an untagged item clears the flag, so later item clicks close the menu
        ' normally.
        If target Is Nothing Then _rightPressedOnEntry = False : Exit Sub
        Dim cascade As New List(Of ToolStripDropDown)
        Dim owner = TryCast(mi.Owner, ToolStripDropDown)
        ' Walks up through owner items. Insert(0) puts the root first; for example, an item in
        ' submenu B under A gives [root strip, A's dropdown, B's dropdown].
        While owner IsNot Nothing
            cascade.Insert(0, owner)
            owner = TryCast(owner.OwnerItem?.Owner, ToolStripDropDown)
        End While
        ' The cursor position is captured now, before the deferred call, so the context menu
        ' appears where the button was released.
        Dim anchor = Cursor.Position
        ' Deferred through BeginInvoke, so the mouse-up finishes first.
        Strip.BeginInvoke(Sub()
                              Try
                                  If _disposed Then Exit Sub
                                  ' Set before Show, so the Closing handler cancels every close
                                  ' attempt while the context menu is up.
                                  _contextMenuShowing = True
                                  Dim shellName = ShellContextMenu.ShellNameOf(target)
                                  ShellContextMenu.Show(ItemActions.BuildContextMenu(target, shellName IsNot Nothing),
                                      shellName, anchor, cascade,
                                      Sub()
                                          ' The callback passed to Show clears both flags before
                                          ' closing the strip, so this close is not cancelled.
                                          _contextMenuShowing = False
                                          _rightPressedOnEntry = False
                                          Strip.Close(ToolStripDropDownCloseReason.ItemClicked)
                                      End Sub)
                              Catch ex As Exception
                                  AppLog.Caught(ex)
                              Finally
                                  ' The flags are reset even when Show throws, so the menu can
                                  ' close again afterwards.
                                  _contextMenuShowing = False
                                  _rightPressedOnEntry = False
                              End Try
                          End Sub)
    End Sub

    Private Sub Item_Click(sender As Object, e As EventArgs)
        ' The click that follows a right press is swallowed, and the flag is reset for the next
        ' click.
        If _rightDown Then _rightDown = False : Exit Sub
        Dim target = TryCast(DirectCast(sender, ToolStripMenuItem).Tag, MenuTarget)
        If target Is Nothing OrElse
           target.Kind = TargetKind.LibraryFolder Then Exit Sub ' library browse-node
        ' The menu closes before the target opens.
        Strip.Close(ToolStripDropDownCloseReason.ItemClicked)
        ItemActions.Open(target)
    End Sub

    ' ── type-to-search ───────────────────────────────────────────────────
    ' One search box, either shown from the start or added on the first
    ' printable key or Ctrl+F. Its text replaces the menu entries with
    ' results (debounced 150 ms); Down/Up/Enter/Esc are handled here.

    Private _searchBox As MenuSearchBox
    Private _searchSeparator As ToolStripSeparator
    ''' <summary>
    ''' A snapshot of the entries taken before the box and its separator were inserted.
    ''' ReplaceEntries restores it when the query is empty.
    ''' </summary>
    Private _normalItems As List(Of ToolStripItem)
    ''' <summary>
    ''' The result items currently owned by the search. ReplaceEntries and Dispose free the ones
    ''' that are out of use.
    ''' </summary>
    Private ReadOnly _resultItems As New List(Of ToolStripItem)
    Private WithEvents _searchTimer As Timer
    ''' <summary>
    ''' A value of -1 means not anchored. Otherwise it holds the screen y of the strip's bottom
    ''' edge, which Reanchor keeps fixed.
    ''' </summary>
    Private _anchorBottom As Integer = -1
    ''' <summary>
    ''' Incremented by each RunSearch, so a background linked-folder result can tell whether it is
    ''' stale.
    ''' </summary>
    Private _searchGeneration As Integer

    Private Sub AddSearch()
        ' Taken before the box is inserted, so the snapshot never contains the box or its
        ' separator.
        _normalItems = Strip.Items.Cast(Of ToolStripItem).ToList()
        ' The width scales from 96 dpi; for example, 240 becomes 360 at 144 dpi.
        _searchBox = New MenuSearchBox() With {.AutoSize = False, .MinimumWidth = 240 * _dpi \ 96,
                                               .Width = 240 * _dpi \ 96, .BorderStyle = BorderStyle.FixedSingle}
        _searchBox.AccessibleName = "Search"
        _searchSeparator = New ToolStripSeparator()
        If Settings.SearchAt = SearchPosition.Top Then
            ' At the top the box sits at index 0 with its separator below it. At the bottom the
            ' separator comes first and the box is last.
            Strip.Items.Insert(0, _searchBox)
            Strip.Items.Insert(1, _searchSeparator)
        Else
            Strip.Items.Add(_searchSeparator)
            Strip.Items.Add(_searchBox)
        End If
        _searchTimer = New Timer With {.Interval = 150}
        AddHandler _searchBox.TextChanged, Sub()
                                               ' Each edit restarts the 150 ms timer, so a search
                                               ' runs only once typing pauses.
                                               _searchTimer.Stop()
                                               _searchTimer.Start()
                                           End Sub
        AddHandler _searchBox.KeyDown, AddressOf SearchBox_KeyDown
    End Sub

    ' Printable keys land here via the strip's ProcessDialogChar/Mnemonic
    ' overrides: either start searching (creates the box on first press) or
    ' type into the box.
    Private Function TypeToSearch(c As Char) As Boolean
        Try
            ' Control characters are never treated as search input.
            If Char.IsControl(c) Then Return False
            If _searchBox Is Nothing Then
                ' The first character creates the box only when SearchAsYouType is on and the
                ' character is not whitespace, so Space keeps its normal menu role.
                If Not Settings.SearchAsYouType OrElse Char.IsWhiteSpace(c) Then Return False
                Strip.SuspendLayout()
                AddSearch()
                Strip.ResumeLayout()
                ' The bottom edge is anchored when search sits at the bottom or the menu opened
                ' upwards. For example, with the cursor at y=800, a bottom edge of 802 is within
                ' the 4 px slack (802 <= 804), so it is anchored.
                If Settings.SearchAt = SearchPosition.Bottom OrElse Strip.Bottom <= Cursor.Position.Y + 4 Then _anchorBottom = Strip.Bottom
            ElseIf _searchBox.Focused Then
                Return False ' the box's own handler sees the key directly
            End If
            _searchBox.Focus()
            ' The character is appended and the caret moved to the end, so later keys continue the
            ' query.
            _searchBox.Text &= c
            _searchBox.TextBox.SelectionStart = _searchBox.Text.Length
            Return True
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    Private Function CommandKey(keyData As Keys) As Boolean
        ' Only Ctrl+F is handled. Every other key returns False and reaches the base menu.
        If keyData <> (Keys.Control Or Keys.F) Then Return False
        Try
            ' Ctrl+F closes the open submenus but NOT the main menu.
            For Each mi In Strip.Items.OfType(Of ToolStripMenuItem)()
                ' Only dropdowns of root-level items are hidden here. The root strip stays open.
                If mi.HasDropDown AndAlso mi.DropDown.Visible Then mi.HideDropDown()
            Next
            If _searchBox Is Nothing Then
                Strip.SuspendLayout()
                AddSearch()
                Strip.ResumeLayout()
                If Settings.SearchAt = SearchPosition.Bottom OrElse Strip.Bottom <= Cursor.Position.Y + 4 Then _anchorBottom = Strip.Bottom
            End If
            _searchBox.Focus()
            ' Selecting all lets the next typed text replace the previous query.
            _searchBox.TextBox.SelectAll()
            Return True
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    ''' <summary>On first reveal: anchor the bottom edge when the menu opened upwards and focus the box.</summary>
    Public Sub AfterShown(keyboard As Boolean)
        If _searchBox IsNot Nothing Then
            ' The same 4 px test as in TypeToSearch detects a menu that opened upwards.
            If Strip.Bottom <= Cursor.Position.Y + 4 Then _anchorBottom = Strip.Bottom
            _searchBox.Focus()
        ElseIf keyboard Then
            ' A key-opened menu (no box) lands on its first entry.
            Dim first = Strip.Items.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.Enabled AndAlso Not TypeOf i Is ToolStripSeparator)
            first?.Select()
        End If
    End Sub

    Private Sub SearchBox_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                e.SuppressKeyPress = True : Strip.Close()
            Case Keys.Enter
                e.SuppressKeyPress = True
                ' Enter clicks the first enabled leaf entry that has a target. Submenu entries and
                ' notices are skipped.
                Dim hit = CurrentEntries().OfType(Of ToolStripMenuItem).FirstOrDefault(
                    Function(i) i.Enabled AndAlso Not i.HasDropDownItems AndAlso TypeOf i.Tag Is MenuTarget)
                If hit IsNot Nothing Then hit.PerformClick()
            Case Keys.Down, Keys.Up
                Dim items = CurrentEntries().Where(Function(i) i.Enabled AndAlso Not TypeOf i Is ToolStripSeparator).ToList()
                If items.Count = 0 Then Exit Sub
                e.SuppressKeyPress = True
                Strip.Focus()
                ' Focus moves to the strip so arrow keys keep working there. Down selects the
                ' first usable entry and Up the last.
                If e.KeyCode = Keys.Down Then items(0).Select() Else items(items.Count - 1).Select()
        End Select
    End Sub

    Private Function CurrentEntries() As List(Of ToolStripItem)
        ' The entries below or above the search box, without the box and its separator.
        Return Strip.Items.Cast(Of ToolStripItem).Where(Function(i) i IsNot _searchBox AndAlso i IsNot _searchSeparator).ToList()
    End Function

    Private Sub SearchTimer_Tick(sender As Object, e As EventArgs) Handles _searchTimer.Tick
        ' The timer is one-shot. It stops at its first tick and restarts only on the next edit.
        _searchTimer.Stop()
        If _disposed Then Exit Sub
        RunSearch()
    End Sub

    Private Sub ReplaceEntries(items As List(Of ToolStripItem), isResults As Boolean)
        Strip.SuspendLayout()
        ' Everything except the box and its separator is removed first.
        For Each j In CurrentEntries() : Strip.Items.Remove(j) : Next
        ' The previous search's result items leave the strip for good; the
        ' normal entries merely return to the menu and drop off again later.
        For Each j In _resultItems
            ' Old results are freed unless they are being reinserted, as when linked-folder hits
            ' are appended, or unless they are normal entries.
            If Not items.Contains(j) AndAlso Not _normalItems.Contains(j) Then j.Dispose()
        Next
        _resultItems.Clear()
        If isResults Then _resultItems.AddRange(items)
        ' After the removal only the box and its separator remain. With Top placement entries go
        ' after them (Count is 2); otherwise they go at index 0, before them.
        Dim at = If(Settings.SearchAt = SearchPosition.Top, Strip.Items.Count, 0)
        For Each j In items
            Strip.Items.Insert(at, j)
            at += 1
        Next
        Strip.ResumeLayout()
        Reanchor()
    End Sub

    ' Re-anchor the bottom edge so it stays put when the entries change size.
    Private Sub Reanchor()
        If _anchorBottom > 0 AndAlso Strip.Visible Then
            ' For example, an anchor of 900 with a new height of 300 places the top at 600. The
            ' top is never moved above 0.
            Strip.Location = New Point(Strip.Left, Math.Max(0, _anchorBottom - Strip.Height))
        End If
    End Sub

    Private Sub RunSearch()
        _searchGeneration += 1
        Dim query = _searchBox.Text.Trim()
        ' A blank or whitespace-only query restores the normal entries.
        If query.Length = 0 Then ReplaceEntries(_normalItems, False) : Exit Sub
        ' The query is split into words that must all occur in the normalized name. For example,
        ' "Café  Note" becomes ["cafe", "note"], which matches "Notes Café 2".
        Dim words = Normalize(query).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim contains = Function(name As String) As Boolean
                           Dim n = Normalize(name)
                           Return words.All(Function(w) n.Contains(w))
                       End Function
        Dim list As New List(Of ToolStripItem)
        Dim shownPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Search the WHOLE library tree, not just the root's direct children.
        Const Cap = 60
        Dim libraryCount = 0
        Dim stack As New Stack(Of KeyValuePair(Of LibraryFolder, String))
        stack.Push(New KeyValuePair(Of LibraryFolder, String)(_visibleRoot, ""))
        ' The cap is checked only before each folder is taken from the stack, so one folder's
        ' matches can push the library count past 60.
        While stack.Count > 0 AndAlso libraryCount < Cap
            Dim entry = stack.Pop()
            For Each subFolder In entry.Key.Subfolders
                ' The breadcrumb for children of a folder is built from the names above it. For
                ' example, "" becomes "Work", then "Work › Tools", which is shown as the subtitle.
                Dim place = If(entry.Value.Length = 0, subFolder.Name, entry.Value & " › " & subFolder.Name)
                If contains(subFolder.Name) Then
                    Dim mi = MakeFolderItem(subFolder) : SetSubtitle(mi, entry.Value) : list.Add(mi)
                    libraryCount += 1
                End If
                stack.Push(New KeyValuePair(Of LibraryFolder, String)(subFolder, place))
            Next
            For Each it In entry.Key.Items
                If contains(it.DisplayName) Then
                    ' The item's path is recorded so an installed app with the same target is not
                    ' listed twice.
                    Dim mi = MakeItem(it) : SetSubtitle(mi, entry.Value) : list.Add(mi) : shownPaths.Add(it.Path)
                    libraryCount += 1
                End If
            Next
        End While
        ' Then the installed apps, skipping targets the library already showed.
        Dim appCount = 0
        For Each app In AppCatalog.AllAppsSorted()
            If appCount >= Cap Then Exit For
            ' The HashSet's Add returns False for a target already seen, which removes duplicates
            ' between the library and the catalog and among the apps themselves.
            If AppVisible(app) AndAlso contains(app.Name) AndAlso shownPaths.Add(app.Target) Then
                Dim mi = MakeAppItem(app)
                SetSubtitle(mi, If(app.IsStoreApp, "Microsoft Store",
                    If(app.FolderPath.Length = 0, "Start menu", app.FolderPath)))
                list.Add(mi) : appCount += 1
            End If
        Next
        ' Every distinct, expanded linked-folder path in the visible tree is searched in the
        ' background.
        Dim linkedFolders = _visibleRoot.AllItems().Where(Function(i) i.BrowsesContents).
            Select(Function(i) SafeIO.ExpandPath(i.Path)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' "No results" is shown at once only when no background search will follow.
        If list.Count = 0 AndAlso linkedFolders.Count = 0 Then list.Add(New ToolStripMenuItem("No results") With {.Enabled = False})
        ReplaceEntries(list, True)
        ' Linked Folders searched on a background thread.
        If linkedFolders.Count > 0 Then
            ' The generation is captured now. Any newer search increments the counter, and the
            ' continuation then exits without touching the menu.
            Dim gen = _searchGeneration
            Dim showHidden = Settings.LinkedFoldersShowHidden
            Task.Run(Function() SearchLinkedFolders(linkedFolders, words, showHidden)).
                ContinueWith(Sub(t)
                                 If _disposed OrElse gen <> _searchGeneration OrElse t.Status <> TaskStatus.RanToCompletion Then Exit Sub
                                 Dim hits = t.Result
                                 If hits.Count = 0 Then
                                     ' When the background search finds nothing, the notice
                                     ' appears only if the first pass showed no results either.
                                     If _resultItems.Count = 0 Then
                                         ReplaceEntries(New List(Of ToolStripItem) From {
                                             New ToolStripMenuItem("No results") With {.Enabled = False}}, True)
                                     End If
                                     Exit Sub
                                 End If
                                 Dim extra As New List(Of ToolStripItem)
                                 If _resultItems.Count > 0 Then extra.Add(New ToolStripSeparator())
                                 extra.Add(New ToolStripMenuItem("In Linked Folders") With {.Enabled = False})
                                 For Each r In hits
                                     Dim mi = MakeFileEntry(r)
                                     SetSubtitle(mi, System.IO.Path.GetDirectoryName(r.FullPath))
                                     extra.Add(mi)
                                 Next
                                 ' The new hits are appended after the existing results.
                                 ' ReplaceEntries keeps the existing items because they are in the
                                 ' new list.
                                 ReplaceEntries(_resultItems.Concat(extra).ToList(), True)
                             End Sub, TaskScheduler.FromCurrentSynchronizationContext)
        End If
    End Sub

    ' Shows where a hit lives in the shortcut column, shortened in the middle.
    Private Shared Sub SetSubtitle(mi As ToolStripMenuItem, place As String)
        If String.IsNullOrEmpty(place) Then Exit Sub
        ' Long places keep their start and end. For example, a 60-character path becomes its first
        ' 22 characters, "…" and its last 25, for 48 in total.
        If place.Length > 48 Then place = place.Substring(0, 22) & "…" & place.Substring(place.Length - 25)
        mi.ShortcutKeyDisplayString = place
        mi.ShowShortcutKeys = True
    End Sub

    ''' <summary>
    ''' Runs on a worker thread and returns at most 60 matches across all folders, in folder order.
    ''' </summary>
    Private Shared Function SearchLinkedFolders(folders As List(Of String), words As String(), showHidden As Boolean) As List(Of FolderEntry)
        Dim results As New List(Of FolderEntry)()
        For Each folder In folders
            Dim items As List(Of FolderEntry)
            Dim cached As KeyValuePair(Of Date, List(Of FolderEntry)) = Nothing
            ' The cache is shared by all menus and written from background threads, with an entry
            ' per folder and hidden-files setting. An entry younger than 2 minutes is reused and an
            ' older one is rescanned.
            Dim cacheKey = folder & "|" & showHidden.ToString()
            If LinkedCache.TryGetValue(cacheKey, cached) AndAlso (Date.UtcNow - cached.Key).TotalMinutes < LinkedCacheMinutes Then
                items = cached.Value
            Else
                items = ScanTree(folder, showHidden)
                LinkedCache(cacheKey) = New KeyValuePair(Of Date, List(Of FolderEntry))(Date.UtcNow, items)
            End If
            For Each e In items
                Dim name = Normalize(e.Name)
                If words.All(Function(w) name.Contains(w)) Then
                    results.Add(e)
                    ' The total of 60 stops the scan early, even in the middle of a folder.
                    If results.Count >= 60 Then Return results
                End If
            Next
        Next
        Return results
    End Function

    ' Subtree scan for Linked-Folders search: iterative, depth <= 5,
    ' capped at 20000 entries, and never descends into reparse points.
    Private Shared Function ScanTree(root As String, showHidden As Boolean) As List(Of FolderEntry)
        Dim results As New List(Of FolderEntry)()
        ' A root that does not exist as probed within 2 seconds yields an empty list.
        If SafeIO.Probe(root, 2000) <> PathState.Exists Then Return results
        Const MaxResults = 20000
        Const MaxDepth = 5
        ' System entries are always skipped. Hidden entries are skipped unless showHidden is set.
        Dim skip = FileAttributes.System Or
                       If(showHidden, CType(0, FileAttributes), FileAttributes.Hidden)
        Dim eo As New EnumerationOptions With {.IgnoreInaccessible = True, .AttributesToSkip = skip}
        Dim queue As New Queue(Of KeyValuePair(Of String, Integer))()
        queue.Enqueue(New KeyValuePair(Of String, Integer)(root, 0))
        ' A breadth-first walk, so shallow entries fill the 20000-entry cap before deeper ones.
        While queue.Count > 0 AndAlso results.Count < MaxResults
            Dim dir = queue.Dequeue()
            Try
                For Each info In New DirectoryInfo(dir.Key).EnumerateFileSystemInfos("*", eo)
                    Dim isDir = (info.Attributes And FileAttributes.Directory) = FileAttributes.Directory
                    results.Add(New FolderEntry With {
                            .Name = If(isDir, info.Name, SafeIO.DisplayNameForFile(info.Name)),
                            .FullPath = info.FullName, .IsDirectory = isDir})
                    ' The root is depth 0. A directory at depth 5 is still listed but not
                    ' descended into, so entries go at most six levels below the root.
                    If isDir AndAlso dir.Value < MaxDepth AndAlso (info.Attributes And FileAttributes.ReparsePoint) = 0 Then
                        queue.Enqueue(New KeyValuePair(Of String, Integer)(info.FullName, dir.Value + 1))
                    End If
                    If results.Count >= MaxResults Then Exit For
                Next
            Catch ex As Exception
                ' An unreadable directory is logged and skipped, and the rest of the queue
                ' continues.
                AppLog.Caught(ex)
            End Try
        End While
        Return results
    End Function

    Private Shared Function RemoveDiacritics(text As String) As String
        ' FormD splits accented letters into a base letter plus combining marks. Dropping the
        ' non-spacing marks and recomposing turns "é" into "e".
        Dim decomposed = text.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder(decomposed.Length)
        For Each ch In decomposed
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(ch)
        Next
        Return sb.ToString().Normalize(NormalizationForm.FormC)
    End Function

    Private Shared Function Normalize(text As String) As String
        ' Nothing is treated as "", and lowercasing is culture-invariant, so queries and names
        ' compare the same way on any culture.
        Return RemoveDiacritics(If(text, "")).ToLowerInvariant()
    End Function

    Public Sub Close()
        ' Calling Close after Dispose does nothing.
        If _disposed Then Exit Sub
        _Strip.Close()
    End Sub

    ''' <summary>Every submenu dropdown under these items, depth-first, so each
    ''' can be disposed after the strip itself.</summary>
    Private Shared Sub CollectDropDowns(items As IEnumerable(Of ToolStripItem), into As List(Of ToolStripDropDown))
        ' The items are copied first, so the enumeration is unaffected by changes to the
        ' collection.
        For Each mi In items.ToList()
            Dim dd = TryCast(mi, ToolStripDropDownItem)
            If dd Is Nothing OrElse Not dd.HasDropDown Then Continue For
            into.Add(dd.DropDown)
            CollectDropDowns(dd.DropDown.Items.Cast(Of ToolStripItem)(), into)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        ' Set first, so every deferred callback that checks the flag bails out from here on.
        _disposed = True
        _searchTimer?.Dispose()
        ' Normal entries that are currently out of the strip (replaced by
        ' results) would not be disposed with it.
        Dim dropDowns As New List(Of ToolStripDropDown)
        If _normalItems IsNot Nothing Then
            For Each i In _normalItems
                ' An entry with no Owner is currently out of the strip, replaced by search
                ' results, so disposing the strip would not reach it.
                If i.Owner Is Nothing Then i.Dispose()
            Next
        End If
        Try
            ' The dropdowns are collected before anything is disposed, while the item trees are
            ' still intact. This covers items in the strip, saved normal entries and search
            ' results.
            CollectDropDowns(Strip.Items.Cast(Of ToolStripItem)(), dropDowns)
            If _normalItems IsNot Nothing Then CollectDropDowns(_normalItems, dropDowns)
            CollectDropDowns(_resultItems, dropDowns)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        ' Results that are no longer in the strip are freed here. Those still in it are freed with
        ' the strip.
        For Each i In _resultItems
            If i.Owner Is Nothing Then i.Dispose()
        Next
        Strip.Dispose()
        For Each dd In dropDowns
            Try
                ' Each dropdown is disposed in its own Try, so one failure does not leave the rest
                ' alive.
                dd.Dispose()
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
        Next
        ' The icon canvases are freed last, after every item that displayed them is gone.
        For Each c In _canvases : c.Dispose() : Next
        _canvases.Clear()
    End Sub

End Class
