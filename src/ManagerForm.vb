' Edits the library the menu is built from. A folder tree sets _place, plus _folderId or
' _catalogPath, through ApplyPlace. FillList then turns the folder into Row-tagged list items,
' updates the status bar and command states, and starts a background probe of the file paths. Each
' edit changes LibraryStore.Library in place, calls LibraryStore.MarkChanged, and usually calls
' RebuildTree straight away so the new entry can be selected; the stores' Changed events queue one
' more rebuild through OnDataChanged. Commands are built once and shared by the menu bar, toolbar
' and context-menu clones, and UpdateCommands alone sets whether they are enabled or checked.
Option Strict Off

''' <summary>The Manage Menu window: a folder tree on the left, the list and buttons
''' for the selected folder on the right. It shows the library the menu is generated
''' from - the same folders, in the same order, the menu uses - plus the installed
''' apps the menu may contain.</summary>
Public Class ManagerForm

    ''' <summary>
    ''' Device-pixel sizes for 16 and 32 logical pixels, computed once in the constructor. Every
    ''' ImageList, stock icon and image key uses them, so all images match the DPI of the monitor
    ''' the window was created on.
    ''' </summary>
    Private _smallPx As Integer
    Private _largePx As Integer

    ''' <summary>
    ''' The DataObject format that carries a DragPayload. GetPayload recognises only this exact
    ''' name, which is how a drag that started in this window is told apart from files or links
    ''' dropped from outside.
    ''' </summary>
    Private Const PayloadFormat As String = "LaunchFromSystray.Entries"

    ' ---- state ----------------------------------------------------------------
    Private Enum Place
        Library
        Catalog
    End Enum

    ''' <summary>
    ''' Folder, Item, Separator and InstalledApps rows come from a library layout and carry an
    ''' Entry. CatalogFolder and CatalogApp rows come from the installed-apps catalog and have no
    ''' Entry, which is why several filters drop them before reading r.Entry.
    ''' </summary>
    Private Enum RowKind
        Folder
        Item
        Separator
        InstalledApps
        CatalogFolder
        CatalogApp
    End Enum

    ''' <summary>
    ''' Each list item's Tag. Only the fields that belong to Kind are set; the others stay Nothing,
    ''' so code reads only the field that matches the row's Kind.
    ''' </summary>
    Private Class Row
        Public Kind As RowKind
        Public Entry As LayoutEntry
        Public Folder As LibraryFolder
        Public Item As LibraryItem
        Public CatalogFolder As CatalogFolder
        Public App As CatalogApp
    End Class

    ''' <summary>
    ''' Whether the tree's selection is a library folder or a catalog folder. It decides whether
    ''' _folderId or _catalogPath applies, whether the list shows check boxes and which commands are
    ''' enabled.
    ''' </summary>
    Private _place As Place = Place.Library
    ''' <summary>
    ''' Meaningful only while _place is Library. If it names a folder that no longer exists,
    ''' CurrentFolder returns Nothing and FillList falls back to the root.
    ''' </summary>
    Private _folderId As Guid
    Private _catalogPath As String = ""
    ''' <summary>
    ''' True while the tree or list is refilled by code, so Tree_AfterSelect and List_ItemChecked
    ''' ignore the events the refill itself raises.
    ''' </summary>
    Private _filling As Boolean
    ''' <summary>
    ''' Set while a rebuild is posted and not yet run, so a burst of Changed events leads to a
    ''' single RebuildTree.
    ''' </summary>
    Private _refreshQueued As Boolean
    ''' <summary>
    ''' Incremented by every FillList. A background probe compares its captured value with this one
    ''' and drops results meant for a list that has since been refilled.
    ''' </summary>
    Private _probeGeneration As Integer
    Private _skipCloseQuestion As Boolean

    ' ---- menu commands, referenced from several menus, the toolbar and the
    ' context menu so that the ShortcutKeys and enabled state stay on one item.
    Private _cmdNewFolder, _cmdAddFiles, _cmdAddFolder, _cmdAddApps, _cmdAddWeb, _cmdAddSeparator, _cmdImport As ToolStripMenuItem
    ''' <summary>
    ''' Each command exists once. Menus show these objects, and context menus show CloneOf copies of
    ''' them, so ShortcutKeys are registered only once and UpdateCommands has one item per command
    ''' to enable or disable.
    ''' </summary>
    Private _cmdOpen, _cmdRename, _cmdProperties, _cmdChangeIcon, _cmdPicture, _cmdDefaultIcon, _cmdHide As ToolStripMenuItem
    Private _cmdMoveUp, _cmdMoveDown, _cmdMoveTo, _cmdRemove As ToolStripMenuItem
    Private _cmdOpenLocation As ToolStripMenuItem
    Private _cmdViewDetails, _cmdViewLarge, _cmdViewTiles As ToolStripMenuItem
    Private _cmdSortDefault, _cmdSortManual, _cmdSortFolders, _cmdSortName As ToolStripMenuItem
    Private _cmdAppsTop, _cmdAppsBottom As ToolStripMenuItem
    Private _tbHide, _tbRemove, _tbMoveUp, _tbMoveDown, _tbProperties, _tbIcon As ToolStripItem

    ' ---- the tree: one node per folder. The node Tag is "lib:" + the library
    ' folder Guid, or "cat:" + the catalog folder's path under the Start menu.
    Private _rootNode As TreeNode
    ''' <summary>
    ''' Kept so other code can compare a node against the root or the catalog branch without
    ''' searching the tree by tag.
    ''' </summary>
    Private _catalogNode As TreeNode

    ''' <summary>
    ''' Maps an item Id to its row in the current list. Only Item rows are added. StartProbe reads
    ''' its paths from here and writes results back through it, and UpdateStatus counts the rows
    ''' marked unreachable.
    ''' </summary>
    Private ReadOnly _rowsById As New Dictionary(Of Guid, ListViewItem)
    ' The toolbar's Add buttons, dimmed when an installed-apps folder is shown.
    Private ReadOnly _addOnlyItems As New List(Of ToolStripItem)()

    ' ===================================================================== ctor

    Public Sub New()
        ' Builds the whole window in code. Commands must exist before SetView and RebuildTree run,
        ' because RebuildTree ends in FillList, which calls UpdateCommands on them.
        MyBase.New()

        SuspendLayout()

        ' A base of 96 dpi with Dpi scaling makes the literal sizes below logical pixels that are
        ' scaled to the monitor's DPI.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = "Manage Menu – " & AppInfo.ProductName
        Icon = AppInfo.AppIcon()
        MinimumSize = New Size(720, 420)
        Size = New Size(980, 600)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True

        ' The theme is applied on Load, once every control has been added.
        AddHandler Load, Sub() Theme.Apply(Me)

        ' ---- images sized to this monitor's DPI -----------------------------
        _smallPx = LogicalToDeviceUnits(16)
        ' At 144 dpi (150 %), 16 logical pixels become 24 device pixels and 32 become 48. The same
        ' numbers later key the cached icons.
        _largePx = LogicalToDeviceUnits(32)
        _treeImages.ImageSize = New Size(_smallPx, _smallPx)
        _smallImages.ImageSize = New Size(_smallPx, _smallPx)
        _largeImages.ImageSize = New Size(_largePx, _largePx)
        _tree.ImageList = _treeImages
        _list.SmallImageList = _smallImages
        _list.LargeImageList = _largeImages
        _toolbar.ImageScalingSize = New Size(_smallPx, _smallPx)

        ' ---- accessibility names --------------------------------------------
        _tree.AccessibleName = "Menu folders"
        _tree.AccessibleDescription = "The folders of your menu, and the installed apps. Choose one to see what is in it."
        _list.AccessibleName = "Contents"
        _list.AccessibleDescription = "What the selected folder holds, in menu order. " &
            "Press Enter to open, F2 to rename, Delete to remove, Ctrl+Up and Ctrl+Down to move."
        _list.ShowItemToolTips = True
        _toolbar.AccessibleName = "Toolbar"
        _mainMenu.AccessibleName = "Menu bar"
        _status.AccessibleName = "Status"

        ' ---- list columns ---------------------------------------------------
        _list.Columns.Add("Name", 280)
        ' Column order matters: AddRowCore adds sub-items as Type, Location, Status, and the probe
        ' and UpdateStatus read the status as SubItems(3). FitColumns stretches only Location.
        _list.Columns.Add("Type", 160)
        _list.Columns.Add("Location", 330)
        _list.Columns.Add("Status", 140)

        ' Fills _mainMenu and _toolbar, so it must run before those strips are added to the form
        ' below.
        BuildCommands()

        ' ---- assemble controls ----------------------------------------------
        _split.Panel1.Controls.Add(_tree)
        _split.Panel2.Controls.Add(_list)
        _status.Items.Add(_statusLabel)

        Controls.Add(_split)
        Controls.Add(_toolbar)
        Controls.Add(_mainMenu)
        Controls.Add(_status)
        MainMenuStrip = _mainMenu

        ' ---- events ----------------------------------------------------------
        AddHandler _tree.AfterSelect, AddressOf Tree_AfterSelect
        ' Most handlers change state through LibraryStore. The three store events at the end are
        ' shared, so OnFormClosed must remove them.
        AddHandler _tree.BeforeLabelEdit, AddressOf Tree_BeforeLabelEdit
        AddHandler _tree.AfterLabelEdit, AddressOf Tree_AfterLabelEdit
        AddHandler _tree.ItemDrag, AddressOf Tree_ItemDrag
        AddHandler _tree.DragOver, AddressOf Tree_DragOver
        AddHandler _tree.DragDrop, AddressOf Tree_DragDrop
        AddHandler _tree.DragLeave, Sub() SetDropHighlight(Nothing)
        AddHandler _tree.NodeMouseClick, AddressOf Tree_NodeMouseClick
        AddHandler _tree.KeyDown, AddressOf Tree_KeyDown
        AddHandler _list.SelectedIndexChanged, Sub() UpdateCommands()
        AddHandler _list.DoubleClick, Sub() OpenSelected()
        AddHandler _list.BeforeLabelEdit, AddressOf List_BeforeLabelEdit
        AddHandler _list.AfterLabelEdit, AddressOf List_AfterLabelEdit
        AddHandler _list.ItemChecked, AddressOf List_ItemChecked
        AddHandler _list.ItemDrag, AddressOf List_ItemDrag
        AddHandler _list.DragOver, AddressOf List_DragOver
        AddHandler _list.DragDrop, AddressOf List_DragDrop
        AddHandler _list.KeyDown, AddressOf List_KeyDown
        AddHandler _list.MouseUp, AddressOf List_MouseUp
        ' These events outlive the form. OnFormClosed unhooks them; otherwise a closed form would
        ' stay reachable from the stores and keep receiving changes.
        AddHandler LibraryStore.Changed, AddressOf OnDataChanged
        AddHandler AppCatalog.Changed, AddressOf OnDataChanged
        AddHandler Settings.Changed, AddressOf OnDataChanged

        ' ---- initial state ---------------------------------------------------
        _folderId = LibraryStore.Library.Root.Id
        RestoreSavedBounds()
        ' The saved integer is cast to View without checking; SetView turns any value other than
        ' Details, LargeIcon or Tile into Details.
        SetView(CType(Settings.ManagerView, View))
        RebuildTree()

        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Reads "x,y,width,height,maximized", as written by OnFormClosing. Any part that is not an
    ''' integer abandons the whole restore and leaves the centred default. With "100,50,980,600,1",
    ''' the window is placed at 100,50 with size 980×600 and then maximized. The maximized flag is
    ''' applied even when the rectangle itself is rejected.
    ''' </summary>
    Private Sub RestoreSavedBounds()
        Try
            Dim value As String = Settings.ManagerBounds
            If String.IsNullOrWhiteSpace(value) Then Return
            Dim nums = New List(Of Integer)()
            For Each part As String In value.Split(","c)
                Dim n As Integer
                If Not Integer.TryParse(part, n) Then Return
                nums.Add(n)
            Next
            Dim numbers() As Integer = nums.ToArray()
            If numbers.Length >= 4 Then
                Dim rect As New Rectangle(numbers(0), numbers(1), numbers(2), numbers(3))
                ' The rectangle is used only if it overlaps the working area of some connected
                ' screen and is at least 400×300, so bounds saved on a monitor that is gone, or a
                ' collapsed size, fall back to the centred default.
                If Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(rect)) AndAlso
                   rect.Width >= 400 AndAlso rect.Height >= 300 Then
                    StartPosition = FormStartPosition.Manual
                    Bounds = rect
                End If
                If numbers.Length >= 5 AndAlso numbers(4) = 1 Then WindowState = FormWindowState.Maximized
            End If
        Catch ex As Exception
            AppLog.Caught(ex, "RestoreSavedBounds")
        End Try
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        ' The splitter is restored here, after the window is shown, so Width includes the restored
        ' size or maximized state. At a width of 980, saved values from 150 to 680 are kept;
        ' anything else gives 240 logical pixels.
        MyBase.OnShown(e)
        Dim splitter As Integer = Settings.ManagerSplitter
        _split.SplitterDistance = If(splitter >= 150 AndAlso splitter <= Width - 300, splitter, LogicalToDeviceUnits(240))
        FitColumns()
        _list.Focus()
    End Sub

    ''' <summary>
    ''' Columns are refitted once a drag-resize ends rather than on every intermediate size.
    ''' </summary>
    Protected Overrides Sub OnResizeEnd(e As EventArgs)
        MyBase.OnResizeEnd(e)
        FitColumns()
    End Sub

    ''' <summary>
    ''' Only the Details view with all four columns is adjusted. Location takes whatever width the
    ''' other three columns leave, less 4 pixels, and never less than 160 logical pixels. With a
    ''' client width of 980 and columns of 280, 160 and 140, Location becomes 980 − 580 − 4 = 396.
    ''' </summary>
    Private Sub FitColumns()
        If _list.View <> View.Details OrElse _list.Columns.Count < 4 Then Return
        Dim total As Integer = _list.ClientSize.Width
        Dim reserved As Integer = _list.Columns(0).Width + _list.Columns(1).Width + _list.Columns(3).Width
        _list.Columns(2).Width = Math.Max(LogicalToDeviceUnits(160), total - reserved - 4)
    End Sub

    Protected Overrides Sub OnHelpRequested(hevent As HelpEventArgs)
        ' Marking the request handled stops the default help handling. The page opened depends on
        ' whether a catalog folder or a library folder is shown.
        hevent.Handled = True
        Launcher.OpenUrl(If(_place = Place.Catalog,
                            "https://vendor.example/kb/launch-from-systray/installed-apps/",
                            "https://vendor.example/kb/launch-from-systray/organize-your-menu/"))
    End Sub

    ' ================================================================ closing

    ''' <summary>Closes the window without the "keep running?" question, for the
    ''' exit, which quits on purpose.</summary>
    Public Sub CloseWithoutAsking()
        ' The flag makes OnFormClosing skip the keep-running question; the window's bounds,
        ' splitter and view are still saved.
        _skipCloseQuestion = True
        Close()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The question is asked only when the user closes the window, the flag is not set, and the
        ' program is not already exiting. Cancel keeps the window open without saving anything.
        ' Abort quits the program. Any other answer keeps it running.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not _skipCloseQuestion AndAlso
           AppController.Current IsNot Nothing AndAlso Not AppController.Current.IsExiting Then
            ' Ask whether the program should keep running or quit.
            Select Case AppController.Current.AskKeepRunningOrQuit(Me, False)
                Case DialogResult.Cancel
                    e.Cancel = True
                    Return
                Case DialogResult.Abort
                    ' ExitApp is posted with BeginInvoke, so it runs after this closing event has
                    ' finished instead of inside it.
                    Dim quitApp As Action = Sub() AppController.Current.ExitApp()
                    BeginInvoke(quitApp)
                Case Else
                    ' When the program was set to run only on the taskbar, closing its window
                    ' switches it to Both, and RaiseChanged tells Settings' listeners about the
                    ' new placement.
                    If Settings.RunLocation = RunLocation.Taskbar Then
                        Settings.RunLocation = RunLocation.Both
                        Settings.RaiseChanged()
                    End If
            End Select
        End If

        Try
            ' RestoreBounds is the size and place the window would have if it were
            ' not maximized; the maximized state is remembered separately.
            Dim r As Rectangle = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
            ' The fifth number is 1 when maximized, the flag RestoreSavedBounds reads back.
            Settings.ManagerBounds = String.Format("{0},{1},{2},{3},{4}",
                r.X, r.Y, r.Width, r.Height, If(WindowState = FormWindowState.Maximized, 1, 0))
            Settings.ManagerSplitter = _split.SplitterDistance
            ' Stored as an integer and read back through SetView in the constructor.
            Settings.ManagerView = CInt(_list.View)
        Catch ex As Exception
            AppLog.Caught(ex, "OnFormClosing")
        End Try

        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The same handlers added in the constructor are removed, so the stores no longer call a
        ' closed form.
        RemoveHandler LibraryStore.Changed, AddressOf OnDataChanged
        RemoveHandler AppCatalog.Changed, AddressOf OnDataChanged
        RemoveHandler Settings.Changed, AddressOf OnDataChanged
        MyBase.OnFormClosed(e)
    End Sub

    ' ================================================================ buttons
    ' Each command is a standalone ToolStripMenuItem or ToolStripButton that runs
    ' its handler fault-tolerantly; it is reached both from the menu and from the
    ' toolbar, and the context menus are populated by cloning it (keeping it in
    ' sync).

    Private Function Cmd(caption As String, handler As Action, Optional shortcut As Keys = Keys.None,
                         Optional keyText As String = Nothing, Optional stock As Integer = -1) As ToolStripMenuItem
        ' A shortcut given as Keys becomes a real ShortcutKeys that fires from the menu bar
        ' anywhere in the window. keyText only shows a hint, and List_KeyDown or Tree_KeyDown
        ' handle that key. Every click goes through RunSafe.
        Dim c As New ToolStripMenuItem(caption)
        If shortcut <> Keys.None Then c.ShortcutKeys = shortcut
        If keyText IsNot Nothing Then c.ShortcutKeyDisplayString = keyText
        If stock >= 0 Then c.Image = IconProvider.GetStock(stock, _smallPx)
        AddHandler c.Click, Sub() RunSafe(handler)
        Return c
    End Function

    ''' <summary>
    ''' A toolbar button whose tool tip defaults to the caption without its access-key ampersand;
    ''' without a stock icon it shows text only.
    ''' </summary>
    Private Function Tool(caption As String, handler As Action, Optional stock As Integer = -1,
                          Optional tip As String = Nothing) As ToolStripButton
        Dim c As New ToolStripButton(caption) With {.ToolTipText = If(tip, caption.Replace("&", "")),
                                                    .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText}
        If stock >= 0 Then
            c.Image = IconProvider.GetStock(stock, _smallPx)
        Else
            c.DisplayStyle = ToolStripItemDisplayStyle.Text
        End If
        AddHandler c.Click, Sub() RunSafe(handler)
        Return c
    End Function

    ''' <summary>
    ''' Click handlers run inside a Windows Forms event, so any exception is handed to
    ''' Program.ReportError here instead of leaving the handler.
    ''' </summary>
    Private Sub RunSafe(work As Action)
        Try
            work()
        Catch ex As Exception
            Program.ReportError(ex)
        End Try
    End Sub

    Private Sub BuildCommands()
        ' ---- the commands, applicable in a library folder -------------------
        _cmdNewFolder = Cmd("&New Folder", AddressOf NewFolder, Keys.Control Or Keys.Shift Or Keys.N, stock:=StockIcon.Folder)
        _cmdAddFiles = Cmd("Add &Files or Apps…", AddressOf AddFiles, Keys.Control Or Keys.O)
        _cmdAddFolder = Cmd("Add F&older Link…", AddressOf AddFolderLink)
        _cmdAddApps = Cmd("Add &Installed Apps…", AddressOf AddInstalledApps, Keys.Control Or Keys.I, stock:=StockIcon.Apps)
        _cmdAddWeb = Cmd("Add &Web Link…", AddressOf AddWebLink, Keys.Control Or Keys.L, stock:=13)
        _cmdAddSeparator = Cmd("Add &Separator", AddressOf AddSeparator)
        _cmdImport = Cmd("I&mport Folder Structure…", AddressOf ImportStructure)
        _cmdOpen = Cmd("&Open", AddressOf OpenSelected, Keys.None, "Enter")
        ' "Open" is by far the most used command, so it gets its menu boldfaced.
        _cmdOpen.Font = New Font(_cmdOpen.Font, FontStyle.Bold)
        _cmdOpenLocation = Cmd("Open file &location", AddressOf OpenLocation)
        _cmdRename = Cmd("Re&name", AddressOf RenameSelected, keyText:="F2", stock:=83)
        _cmdProperties = Cmd("Proper&ties", AddressOf ShowProperties, Keys.Alt Or Keys.Enter)
        ' The chooser starts from the first selected file's path when there is one. A cancelled or
        ' unreadable choice returns Nothing, which SetIcons ignores because chosen is True.
        _cmdChangeIcon = Cmd("Change &Icon…", Sub() SetIcons(IconChooser.ChooseFromFile(Me, FirstSelectedPath()), chosen:=True))
        _cmdPicture = Cmd("Use a &Picture as Icon…", Sub() SetIcons(IconChooser.ChooseImage(Me), chosen:=True))
        ' Passing Nothing with chosen False is the one call that clears the custom icon data.
        _cmdDefaultIcon = Cmd("&Default Icon", Sub() SetIcons(Nothing, chosen:=False))
        _cmdHide = Cmd("&Hide from Menu", AddressOf ToggleHidden, Keys.Control Or Keys.H)
        _cmdMoveUp = Cmd("Move &Up", Sub() MoveSelected(-1), keyText:="Ctrl+Up")
        _cmdMoveDown = Cmd("Move Do&wn", Sub() MoveSelected(1), keyText:="Ctrl+Down")
        _cmdMoveTo = Cmd("Mo&ve to Folder…", AddressOf MoveTo)
        _cmdRemove = Cmd("&Remove from Menu…", AddressOf RemoveSelected, keyText:="Del", stock:=84)
        _cmdViewDetails = Cmd("&Details", Sub() SetView(View.Details))
        _cmdViewLarge = Cmd("&Large Icons", Sub() SetView(View.LargeIcon))
        _cmdViewTiles = Cmd("&Tiles", Sub() SetView(View.Tile))
        _cmdSortDefault = Cmd("Use the &Default Order", Sub() SetSort(MenuSort.UseDefault))
        _cmdSortManual = Cmd("&As Arranged", Sub() SetSort(MenuSort.Manual))
        _cmdSortFolders = Cmd("By Name, &Folders First", Sub() SetSort(MenuSort.NameFoldersFirst))
        _cmdSortName = Cmd("By &Name", Sub() SetSort(MenuSort.Name))
        _cmdAppsTop = Cmd("Installed Apps at the &Top", Sub() PlaceInstalled(first:=True))
        _cmdAppsBottom = Cmd("Installed Apps at the &Bottom", Sub() PlaceInstalled(first:=False))

        ' ---- the menu -------------------------------------------------------
        Dim file As New ToolStripMenuItem("&File")
        ' The File, Edit and Arrange menus hold the command objects themselves. A ToolStripItem
        ' can belong to only one strip, so a command already placed in another menu appears as a
        ' CloneOf copy, as Add Separator does under Arrange.
        file.DropDownItems.AddRange({
            _cmdNewFolder, _cmdAddFiles, _cmdAddFolder, _cmdAddApps, _cmdAddWeb, _cmdAddSeparator,
            New ToolStripSeparator(), _cmdImport,
            New ToolStripSeparator(),
            Cmd("&Back Up Settings…", Sub() BackupActions.BackUp(Me)),
            Cmd("&Restore Settings…", Sub() BackupActions.Restore(Me)),
            New ToolStripSeparator(),
            Cmd("S&ettings…", Sub() AppController.Current?.ShowSettings()),
            New ToolStripSeparator(),
            Cmd("&Close", Sub() Close(), Keys.None, "Alt+F4"),
            Cmd("E&xit " & AppInfo.ProductName, Sub() AppController.Current?.ExitApp())})

        Dim edit As New ToolStripMenuItem("&Edit")
        edit.DropDownItems.AddRange({_cmdOpen, _cmdOpenLocation,
                                     New ToolStripSeparator(),
                                     _cmdRename, _cmdChangeIcon, _cmdPicture, _cmdDefaultIcon,
                                     New ToolStripSeparator(),
                                     _cmdHide, _cmdMoveTo, _cmdRemove,
                                     New ToolStripSeparator(),
                                     Cmd("Select &All", Sub() SelectAll(), Keys.None, "Ctrl+A"),
                                     New ToolStripSeparator(),
                                     _cmdProperties})

        Dim arrange As New ToolStripMenuItem("&Arrange")
        arrange.DropDownItems.AddRange({_cmdMoveUp, _cmdMoveDown, CloneOf(_cmdAddSeparator),
                                        New ToolStripSeparator(),
                                        _cmdSortDefault, _cmdSortManual, _cmdSortFolders, _cmdSortName,
                                        New ToolStripSeparator(),
                                        _cmdAppsTop, _cmdAppsBottom})

        Dim viewMenu As New ToolStripMenuItem("&View")
        viewMenu.DropDownItems.AddRange({_cmdViewDetails, _cmdViewLarge, _cmdViewTiles,
                                         New ToolStripSeparator(),
                                         Cmd("&Refresh", AddressOf RefreshNow, Keys.F5),
                                         Cmd("&Open the Menu", Sub() AppController.Current?.ShowAppsMenu(AppController.MenuOrigin.Cursor))})

        Dim help As New ToolStripMenuItem("&Help")
        help.DropDownItems.AddRange(HelpMenu.Items("F1", True))

        _mainMenu.Items.AddRange({file, edit, arrange, viewMenu, help})

        ' Keep the enabled states, which depend on what is selected, in sync with
        ' what the user can see.
        AddHandler arrange.DropDownOpening, Sub() UpdateCommands()
        AddHandler edit.DropDownOpening, Sub() UpdateCommands()
        AddHandler viewMenu.DropDownOpening, Sub()
                                                 _cmdViewDetails.Checked = _list.View = View.Details
                                                 _cmdViewLarge.Checked = _list.View = View.LargeIcon
                                                 _cmdViewTiles.Checked = _list.View = View.Tile
                                             End Sub

        ' ---- the toolbar ----------------------------------------------------
        Dim newFolderButton As ToolStripButton = Tool("New Folder", AddressOf NewFolder, StockIcon.Folder, "Make a folder in the menu (Ctrl+Shift+N)")
        Dim addAppsButton As ToolStripButton = Tool("Add Installed Apps…", AddressOf AddInstalledApps, StockIcon.Apps, "Choose from the apps installed on this PC (Ctrl+I)")
        Dim addFileButton As ToolStripButton = Tool("Add File…", AddressOf AddFiles, 0, "Add an app, shortcut or document from a folder on disk (Ctrl+O)")
        Dim addFolderButton As ToolStripButton = Tool("Add Folder…", AddressOf AddFolderLink, 4, "Add a folder on disk: it opens in File Explorer or shows its contents as a submenu")
        Dim addWebButton As ToolStripButton = Tool("Add Web Link…", AddressOf AddWebLink, 13, "Add a web address (Ctrl+L)")
        Dim moreButton As New ToolStripDropDownButton("More") With {.DisplayStyle = ToolStripItemDisplayStyle.Text,
                                                                    .ToolTipText = "Separators and importing a folder structure"}
        ' Clones, because Add Separator and Import already belong to the File menu.
        moreButton.DropDownItems.AddRange({CloneOf(_cmdAddSeparator), CloneOf(_cmdImport)})
        _tbMoveUp = Tool("Move Up", Sub() MoveSelected(-1))
        _tbMoveDown = Tool("Move Down", Sub() MoveSelected(1))
        _tbIcon = Tool("Change Icon…", Sub() SetIcons(IconChooser.ChooseFromFile(Me, FirstSelectedPath()), chosen:=True))
        _tbHide = Tool("Hide", AddressOf ToggleHidden)
        _tbRemove = Tool("Remove", AddressOf RemoveSelected, 84)
        _tbProperties = Tool("Properties", AddressOf ShowProperties)
        _toolbar.Items.AddRange(New ToolStripItem() {newFolderButton, addAppsButton, addFileButton, addFolderButton, addWebButton, moreButton,
                                                     New ToolStripSeparator(), _tbMoveUp, _tbMoveDown,
                                                     New ToolStripSeparator(), _tbIcon, _tbHide, _tbRemove,
                                                     New ToolStripSeparator(), _tbProperties})
        ' UpdateCommands enables these only while a library folder is shown.
        _addOnlyItems.AddRange(New ToolStripItem() {newFolderButton, addAppsButton, addFileButton, addFolderButton, addWebButton, moreButton})

        ' ---- tool tips ------------------------------------------------------
        Dim tips As (Command As ToolStripMenuItem, Tip As String)() = {
            (_cmdNewFolder, "Make a folder in the menu. Folders can hold apps, files, links and more folders."),
            (_cmdAddFiles, "Add apps, documents or shortcuts from your PC."),
            (_cmdAddFolder, "Add a folder from your PC. It can show its contents as a submenu or open in File Explorer."),
            (_cmdAddApps, "Pick apps from the ones installed on this PC."),
            (_cmdAddWeb, "Add a web page or other address."),
            (_cmdAddSeparator, "Add a line between entries. Available when the folder is arranged by hand."),
            (_cmdImport, "Turn a folder on your PC, with the folders inside it, into menu folders."),
            (_cmdOpen, "Open the selected entry, as the menu would."),
            (_cmdOpenLocation, "Show the selected file or app in File Explorer."),
            (_cmdRename, "Change the name shown in the menu. The file itself keeps its name."),
            (_cmdProperties, "Name, target, icon, order and other details of the selected entry or folder."),
            (_cmdChangeIcon, "Choose an icon from an app, a DLL or an icon file."),
            (_cmdPicture, "Use a picture (PNG, JPEG and others) as the icon."),
            (_cmdDefaultIcon, "Go back to the icon Windows shows for it."),
            (_cmdHide, "Keep it, but leave it out of the menu. Hold Shift when opening the menu to see hidden entries."),
            (_cmdMoveUp, "Move the selection up. Available when the folder is arranged by hand."),
            (_cmdMoveDown, "Move the selection down. Available when the folder is arranged by hand."),
            (_cmdMoveTo, "Move the selection into another folder of the menu."),
            (_cmdRemove, "Take it out of the menu. Nothing on your PC is deleted."),
            (_cmdSortDefault, "Order this folder as chosen in Settings."),
            (_cmdSortManual, "Keep the order you arrange, with Move Up, Move Down or by dragging."),
            (_cmdSortFolders, "Sort by name, with folders before other entries."),
            (_cmdSortName, "Sort everything by name."),
            (_cmdAppsTop, "Show your installed apps at the top of the menu."),
            (_cmdAppsBottom, "Show your installed apps at the bottom of the menu.")}
        For Each t In tips
            t.Command.ToolTipText = t.Tip
        Next

        ' The toolbar buttons that mirror a menu command share its tool tip.
        Dim mirrors As (Button As ToolStripItem, Command As ToolStripMenuItem)() = {
            (newFolderButton, _cmdNewFolder),
            (_tbMoveUp, _cmdMoveUp),
            (_tbMoveDown, _cmdMoveDown),
            (_tbIcon, _cmdChangeIcon),
            (_tbRemove, _cmdRemove),
            (_tbProperties, _cmdProperties)}
        For Each m In mirrors
            m.Button.ToolTipText = m.Command.ToolTipText
        Next
        _tbHide.ToolTipText = _cmdHide.ToolTipText

        ' Only each strip's direct items are visited: the toolbar buttons, and the menu bar's
        ' headers rather than the commands inside their drop-downs.
        For Each strip As ToolStrip In New ToolStrip() {_toolbar, _mainMenu}
            For Each item As ToolStripItem In strip.Items
                item.AccessibleDescription = item.ToolTipText
            Next
        Next
    End Sub

    ' A copy of a menu command for a context menu or the toolbar, kept enabled in
    ' step with the original. Clicking it runs the original's handler.
    Private Function CloneOf(source As ToolStripMenuItem) As ToolStripMenuItem
        ' The copy shows the original's ShortcutKeyDisplayString only when the
        ' original has no ShortcutKeys; the keys themselves stay on the original.
        Dim c As New ToolStripMenuItem(source.Text, source.Image) With {
            .ShortcutKeyDisplayString = If(source.ShortcutKeys = Keys.None, source.ShortcutKeyDisplayString, Nothing),
            .ToolTipText = source.ToolTipText}
        ' The click goes to the original, so it runs through the original's RunSafe handler; no
        ' handler is duplicated.
        AddHandler c.Click, Sub() source.PerformClick()
        ' The copy follows the original's Enabled through EnabledChanged. The subscription is
        ' removed when the copy is disposed, which happens when a context menu is disposed, so
        ' short-lived copies do not stay attached to the long-lived original.
        Dim onChanged As EventHandler = Sub() c.Enabled = source.Enabled
        AddHandler source.EnabledChanged, onChanged
        AddHandler c.Disposed, Sub() RemoveHandler source.EnabledChanged, onChanged
        c.Enabled = source.Enabled
        Return c
    End Function

    ' ================================================================ tree
    ' Every change to the library is followed by a RebuildTree, so that the
    ' changed entry or folder is seen at once and so that an addition's position
    ' can be selected immediately afterwards, which the change event alone would
    ' be too late for.

    Private Sub OnDataChanged(sender As Object, e As EventArgs)
        ' The first Changed event posts a rebuild and sets the flag; later events are dropped
        ' until that rebuild runs, so three changes in a row cause one rebuild. BeginInvoke also
        ' runs the rebuild on the UI thread after the current handler returns.
        If _refreshQueued OrElse IsDisposed Then Return
        _refreshQueued = True
        BeginInvoke(New Action(Sub()
                                   _refreshQueued = False
                                   If Not IsDisposed Then RebuildTree()
                               End Sub))
    End Sub

    Private Sub RefreshNow()
        ' The icon cache and the image lists are cleared first, so the rebuild loads every icon
        ' afresh.
        IconProvider.ClearCache()
        _smallImages.Images.Clear()
        _largeImages.Images.Clear()
        _treeImages.Images.Clear()
        AppCatalog.Refresh()
        RebuildTree()
    End Sub

    ' Each icon is added once per key to an ImageList; an icon that loads later
    ' replaces its placeholder when it arrives.
    Private Function ImageKeyFor(images As ImageList, source As IconSource, px As Integer, Optional key As String = Nothing) As String
        ' The image is looked up by key, not by index, when the late icon arrives. If RefreshNow
        ' cleared the list in the meantime, IndexOfKey returns −1 and the late bitmap is dropped.
        ' The IsDisposed check covers an icon that arrives after the window has closed.
        If key Is Nothing Then key = source.Key(px)
        ' The key comes from the source and the pixel size, so repeated rows and rebuilds reuse
        ' one image instead of adding another; the large list is given the small list's key,
        ' which is the one a row carries in every view.
        If Not images.Images.ContainsKey(key) Then
            Dim bmp As Bitmap = IconProvider.GetImage(source, px,
                                                      Sub(b)
                                                          If Not IsDisposed Then
                                                              Dim index As Integer = images.Images.IndexOfKey(key)
                                                              If index >= 0 Then
                                                                  images.Images(index) = b
                                                                  _list.Invalidate()
                                                                  _tree.Invalidate()
                                                              End If
                                                          End If
                                                      End Sub)
            images.Images.Add(key, bmp)
        End If
        Return key
    End Function

    Private Sub RebuildTree()
        ' The tree is recreated from the library and the catalog, keeping the selection by tag and
        ' the set of expanded nodes. _filling stops AfterSelect from refilling the list for every
        ' node, and ApplyPlace at the end refills it exactly once.
        _filling = True

        Dim selectedTag As String = If(_tree.SelectedNode IsNot Nothing AndAlso _tree.SelectedNode.Tag IsNot Nothing,
                                       _tree.SelectedNode.Tag.ToString(), Nothing)
        ' Tags are "lib:" plus a folder Guid, or "cat:" plus a catalog path, where "cat:" alone is
        ' the catalog root. With no selected node, the tag is built from _place so the same folder
        ' is selected again.
        If selectedTag Is Nothing Then selectedTag = If(_place = Place.Library, "lib:" & _folderId.ToString(), "cat:" & _catalogPath)

        ' Remember which nodes the user has expanded, so the tree keeps its shape
        ' while the data changes under it.
        Dim expanded = New HashSet(Of String)()
        CollectExpanded(_tree.Nodes, expanded)
        ' On the first fill there is nothing to restore, so only the root is expanded.
        Dim firstFill As Boolean = (_tree.Nodes.Count = 0)

        _tree.BeginUpdate()
        _tree.Nodes.Clear()

        Dim root As LibraryFolder = LibraryStore.Library.Root
        _rootNode = New TreeNode("Menu (top level)") With {.Tag = "lib:" & root.Id.ToString()}
        ' The root node shows the program's own icon through IconSourceKind.Self.
        Dim rootKey As String = ImageKeyFor(_treeImages, New IconSource() With {.Kind = IconSourceKind.Self}, _smallPx)
        _rootNode.ImageKey = rootKey
        _rootNode.SelectedImageKey = rootKey
        _tree.Nodes.Add(_rootNode)
        AddFolderNodes(_rootNode, root)

        _catalogNode = New TreeNode("Installed Apps") With {.Tag = "cat:"}
        Dim catalogKey As String = ImageKeyFor(_treeImages, IconSource.ForStock(StockIcon.Apps), _smallPx)
        _catalogNode.ImageKey = catalogKey
        _catalogNode.SelectedImageKey = catalogKey
        _tree.Nodes.Add(_catalogNode)
        AddCatalogNodes(_catalogNode, AppCatalog.Root)

        If firstFill Then
            _rootNode.Expand()
        Else
            RestoreExpanded(_tree.Nodes, expanded)
        End If

        ' If the selected folder was removed, its tag is gone and the root is selected instead.
        Dim node As TreeNode = FindNode(_tree.Nodes, selectedTag)
        _tree.SelectedNode = If(node, _rootNode)
        _tree.EndUpdate()
        _filling = False

        ' Called even when the same node stays selected, because the folder's contents may have
        ' changed.
        ApplyPlace(_tree.SelectedNode)
    End Sub

    ''' <summary>
    ''' Walks the library depth-first in Subfolders order, so the tree lists folders in their stored
    ''' order. Hidden folders stay in the tree, drawn in the gray-text colour.
    ''' </summary>
    Private Sub AddFolderNodes(parentNode As TreeNode, folder As LibraryFolder)
        For Each f As LibraryFolder In folder.Subfolders
            Dim node As New TreeNode(f.Name) With {.Tag = "lib:" & f.Id.ToString()}
            Dim key As String = ImageKeyFor(_treeImages, IconSource.ForFolder(f), _smallPx)
            node.ImageKey = key
            node.SelectedImageKey = key
            If f.Hidden Then node.ForeColor = SystemColors.GrayText
            parentNode.Nodes.Add(node)
            AddFolderNodes(node, f)
        Next
    End Sub

    ''' <summary>
    ''' Every catalog folder shares one stock folder image key. Apps are not nodes; they appear only
    ''' in the list.
    ''' </summary>
    Private Sub AddCatalogNodes(parentNode As TreeNode, folder As CatalogFolder)
        Dim key As String = ImageKeyFor(_treeImages, IconSource.ForStock(StockIcon.Folder), _smallPx)
        For Each f As CatalogFolder In folder.Subfolders
            Dim node As New TreeNode(f.Name) With {.Tag = "cat:" & f.RelativePath, .ImageKey = key, .SelectedImageKey = key}
            parentNode.Nodes.Add(node)
            AddCatalogNodes(node, f)
        Next
    End Sub

    ''' <summary>
    ''' Recurses into collapsed nodes as well, so an expanded folder inside a collapsed one is
    ''' remembered too.
    ''' </summary>
    Private Shared Sub CollectExpanded(nodes As TreeNodeCollection, into As HashSet(Of String))
        For Each n As TreeNode In nodes
            If n.IsExpanded Then into.Add(n.Tag.ToString())
            CollectExpanded(n.Nodes, into)
        Next
    End Sub

    Private Shared Sub RestoreExpanded(nodes As TreeNodeCollection, expanded As HashSet(Of String))
        For Each n As TreeNode In nodes
            If expanded.Contains(n.Tag.ToString()) Then n.Expand()
            RestoreExpanded(n.Nodes, expanded)
        Next
    End Sub

    ''' <summary>
    ''' The match ignores case, so tags from different sources still match whatever case
    ''' Guid.ToString or a catalog path happens to use.
    ''' </summary>
    Private Shared Function FindNode(nodes As TreeNodeCollection, nodeTag As String) As TreeNode
        For Each n As TreeNode In nodes
            If String.Equals(n.Tag.ToString(), nodeTag, StringComparison.OrdinalIgnoreCase) Then Return n
            Dim found As TreeNode = FindNode(n.Nodes, nodeTag)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Sub Tree_AfterSelect(sender As Object, e As TreeViewEventArgs)
        ' Ignored during RebuildTree, which calls ApplyPlace itself once the tree is complete.
        If _filling Then Return
        ApplyPlace(e.Node)
    End Sub

    ''' <summary>
    ''' Both prefixes are four characters long, so Substring(4) is the path or the Guid. A "lib:"
    ''' tag that does not parse sets _folderId to Guid.Empty, since Guid.TryParse does that on
    ''' failure; CurrentFolder then finds nothing and FillList resets to the root.
    ''' </summary>
    Private Sub ApplyPlace(node As TreeNode)
        If node Is Nothing Then Return
        Dim nodeTag As String = node.Tag.ToString()
        If nodeTag.StartsWith("cat:") Then
            _place = Place.Catalog
            _catalogPath = nodeTag.Substring(4)
        Else
            _place = Place.Library
            Guid.TryParse(nodeTag.Substring(4), _folderId)
        End If
        FillList()
    End Sub

    ''' <summary>
    ''' Nothing while a catalog folder is shown, and Nothing when _folderId no longer names a folder
    ''' in the library.
    ''' </summary>
    Private Function CurrentFolder() As LibraryFolder
        If _place <> Place.Library Then Return Nothing
        Return LibraryStore.Library.Root.FindFolder(_folderId)
    End Function

    ''' <summary>
    ''' Library placement is part of the test, so a catalog folder never counts as the top level.
    ''' </summary>
    Private ReadOnly Property CurrentIsRoot() As Boolean
        Get
            Return _place = Place.Library AndAlso _folderId = LibraryStore.Library.Root.Id
        End Get
    End Property

    Private Function IsManualOrder(folder As LibraryFolder) As Boolean
        ' UseDefault resolves to the Settings default, so a folder left on UseDefault is arranged
        ' by hand exactly when the default sort is Manual.
        Dim s As MenuSort = If(folder.Sort = MenuSort.UseDefault, Settings.DefaultSort, folder.Sort)
        Return s = MenuSort.Manual
    End Function

    ' ================================================================ list

    Private Sub FillList()
        ' The selection is saved as RowKeys before the list is cleared and restored by key
        ' afterwards, so it survives a refresh of the same folder. After moving to another folder,
        ' no keys match and nothing stays selected.
        Dim selected As HashSet(Of String) = SelectedRows().Select(AddressOf RowKey).ToHashSet()

        _filling = True
        _list.BeginUpdate()
        _list.Items.Clear()
        _rowsById.Clear()
        ' Makes any probe still running for the previous list drop its results.
        _probeGeneration += 1

        If _place = Place.Library Then
            _list.CheckBoxes = False
            Dim folder As LibraryFolder = CurrentFolder()
            ' The shown folder may have been removed by an edit; the root is shown instead and
            ' _folderId is corrected to match.
            If folder Is Nothing Then
                _folderId = LibraryStore.Library.Root.Id
                folder = LibraryStore.Library.Root
            End If
            Dim atRoot As Boolean = CurrentIsRoot
            ' The layout lists only ids; these lookups turn them back into objects. A layout entry
            ' whose folder or item no longer exists gets no row.
            Dim subs As Dictionary(Of Guid, LibraryFolder) = folder.Subfolders.ToDictionary(Function(f) f.Id)
            Dim itemsById = New Dictionary(Of Guid, LibraryItem)()
            For Each it As LibraryItem In folder.Items : itemsById(it.Id) = it : Next
            ' The menu's own order: the arranged order for a folder that is sorted
            ' by hand (separators interleaved), the default order otherwise.
            Dim entries As List(Of LayoutEntry) = If(IsManualOrder(folder),
                                                     MenuLayout.EffectiveLayout(folder, atRoot),
                                                     MenuLayout.MenuEntries(folder, atRoot, Settings.DefaultSort))
            For Each entry As LayoutEntry In entries
                Select Case entry.Kind
                    Case LayoutKind.Folder
                        Dim f As LibraryFolder = Nothing
                        If subs.TryGetValue(entry.Id, f) Then AddRow(New Row() With {.Kind = RowKind.Folder, .Entry = entry, .Folder = f})
                    Case LayoutKind.Item
                        Dim item As LibraryItem = Nothing
                        If itemsById.TryGetValue(entry.Id, item) Then AddRow(New Row() With {.Kind = RowKind.Item, .Entry = entry, .Item = item})
                    Case LayoutKind.Separator
                        AddRow(New Row() With {.Kind = RowKind.Separator, .Entry = entry})
                    Case LayoutKind.InstalledApps
                        AddRow(New Row() With {.Kind = RowKind.InstalledApps, .Entry = entry})
                End Select
            Next
        Else
            ' Check boxes are turned on before the rows are added, and AddRowCore sets Checked
            ' while _filling is still True, so List_ItemChecked does not record those initial
            ' states as changes.
            _list.CheckBoxes = True
            Dim folder As CatalogFolder = If(AppCatalog.Root.FindFolder(_catalogPath), AppCatalog.Root)
            For Each f As CatalogFolder In folder.Subfolders
                AddRow(New Row() With {.Kind = RowKind.CatalogFolder, .CatalogFolder = f})
            Next
            For Each a As CatalogApp In folder.Apps
                AddRow(New Row() With {.Kind = RowKind.CatalogApp, .App = a})
            Next
        End If

        ' Restore the selection and finish.
        For Each li As ListViewItem In _list.Items
            If selected.Contains(RowKey(CType(li.Tag, Row))) Then li.Selected = True
        Next

        _list.EndUpdate()
        _filling = False

        UpdateStatus()
        ' The status, the command states and the probe all read the finished list, so they run
        ' after EndUpdate.
        UpdateCommands()
        StartProbe()
    End Sub

    ''' <summary>
    ''' Catalog rows have no Entry, so they are keyed by folder path or app key. The "catf:" and
    ''' "app:" prefixes keep those keys apart from layout entries.
    ''' </summary>
    Private Shared Function RowKey(r As Row) As String
        Select Case r.Kind
            Case RowKind.CatalogFolder : Return "catf:" & r.CatalogFolder.RelativePath
            Case RowKind.CatalogApp : Return "app:" & r.App.Key
        End Select
        Return r.Entry.ToString()
    End Function

    Private Sub AddRow(r As Row)
        ' AddRowCore may throw while building a row, for example when loading an icon. The row is
        ' then added as a gray placeholder that keeps its Row tag, so selection and commands still
        ' work on it.
        Try
            AddRowCore(r)
        Catch ex As Exception
            ' An icon that fails to load must not take the rest of the list down
            ' with it, and must not keep the window from showing at all.
            AppLog.Caught(ex, "AddRow")
            Dim li As New ListViewItem("(Can’t be shown)") With {.Tag = r, .ForeColor = SystemColors.GrayText}
            li.SubItems.AddRange({"", "", "Can’t be shown"})
            _list.Items.Add(li)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one list item and adds sub-items in column order: Type, Location, Status. A folder's
    ''' count covers its direct subfolders and items, not separators: 2 subfolders and 3 items show
    ''' "5 entries". A hidden empty folder shows "Hidden, Empty (not in the menu)".
    ''' </summary>
    Private Sub AddRowCore(r As Row)
        Dim li As New ListViewItem() With {.Tag = r}
        Dim typeText As String = ""
        Dim locationText As String = ""
        Dim status As String = ""
        Dim rowIcon As IconSource = Nothing
        Dim hidden As HashSet(Of String) = LibraryStore.Library.HiddenInstalledApps

        Select Case r.Kind
            Case RowKind.Folder
                li.Text = r.Folder.Name
                typeText = "Folder"
                Dim n As Integer = r.Folder.Subfolders.Count + r.Folder.Items.Count
                locationText = If(n = 1, "1 entry", String.Format("{0} entries", n))
                If r.Folder.Hidden Then status = "Hidden"
                If r.Folder.IsEmpty Then
                    status = If(status.Length > 0, status & ", ", "") & "Empty (not in the menu)"
                End If
                rowIcon = IconSource.ForFolder(r.Folder)
                If r.Folder.Hidden Then li.ForeColor = SystemColors.GrayText
            Case RowKind.Item
                li.Text = r.Item.DisplayName
                typeText = ItemPropertiesDialog.KindText(r.Item)
                locationText = If(r.Item.Kind = ItemKind.StoreApp, "Microsoft Store", r.Item.Path)
                If r.Item.Hidden Then
                    status = "Hidden"
                    li.ForeColor = SystemColors.GrayText
                End If
                rowIcon = IconSource.ForItem(r.Item)
                ' Only items can be probed or marked unreachable, so only they are indexed by Id.
                _rowsById(r.Item.Id) = li
            Case RowKind.Separator
                ' A separator shows a line of 14 box-drawing characters and gets no icon.
                li.Text = New String("─"c, 14)
                typeText = "Separator"
                li.ForeColor = SystemColors.GrayText
            Case RowKind.InstalledApps
                li.Text = "Installed apps"
                typeText = "Installed apps"
                ' Location describes how Settings places installed apps; any placement other than
                ' Submenu or Inline is treated as not shown and grayed.
                Select Case Settings.InstalledApps
                    Case InstalledAppsPlacement.Submenu : locationText = "In an ""All Apps"" submenu"
                    Case InstalledAppsPlacement.Inline : locationText = "Directly in the menu"
                    Case Else
                        locationText = "Not shown (see Settings)"
                        li.ForeColor = SystemColors.GrayText
                End Select
                rowIcon = IconSource.ForStock(StockIcon.Apps)
            Case RowKind.CatalogFolder
                li.Text = r.CatalogFolder.Name
                typeText = "Start menu folder"
                Dim apps As List(Of CatalogApp) = r.CatalogFolder.AllApps().ToList()
                locationText = If(apps.Count = 1, "1 app", String.Format("{0} apps", apps.Count))
                ' A catalog folder is checked while at least one app anywhere beneath it (through
                ' AllApps) is not hidden. A folder with one visible app out of five shows as
                ' checked.
                li.Checked = apps.Any(Function(a) Not hidden.Contains(a.Key))
                rowIcon = IconSource.ForStock(StockIcon.Folder)
            Case RowKind.CatalogApp
                li.Text = r.App.Name
                typeText = If(r.App.IsStoreApp, "Microsoft Store app", "App")
                locationText = If(r.App.IsStoreApp, "Microsoft Store", r.App.Target)
                li.Checked = Not hidden.Contains(r.App.Key)
                If Not li.Checked Then
                    status = "Hidden"
                    li.ForeColor = SystemColors.GrayText
                End If
                rowIcon = r.App.Icon
        End Select

        li.SubItems.Add(typeText)
        li.SubItems.Add(locationText)
        li.SubItems.Add(status)
        ' The tool tip joins the non-empty Location and Status texts, one per line, and is empty
        ' when both are empty.
        li.ToolTipText = String.Join(Environment.NewLine, {locationText, status}.Where(Function(t) t.Length > 0))

        If rowIcon IsNot Nothing Then
            ' The large list gets the small list's key, because every view reads the same ImageKey
            ' from the row.
            li.ImageKey = ImageKeyFor(_smallImages, rowIcon, _smallPx)
            ' The large image list is filled as well, for the Large Icons and Tiles views, under
            ' the same key, since those views look the row's ImageKey up in it.
            ImageKeyFor(_largeImages, rowIcon, _largePx, li.ImageKey)
        End If
        _list.Items.Add(li)
    End Sub

    ' Whether each file or folder can be reached is checked in the background, so
    ' that a slow or offline location does not hold up the list; a row is marked
    ' when its check finds a problem, as long as the same list is still shown.
    Private Sub StartProbe()
        ' The (Id, path) pairs are copied on the UI thread before Task.Run, so the background loop
        ' never touches the ListView. Only file-system items are probed, each with SafeIO.Probe.
        Dim generation As Integer = _probeGeneration
        Dim items As List(Of KeyValuePair(Of Guid, String)) = _rowsById.Select(
            Function(p) New With {.Id = p.Key, .Item = CType(p.Value.Tag, Row).Item}).Where(
            Function(t) t.Item.IsFileSystemItem).Select(
            Function(t) New KeyValuePair(Of Guid, String)(t.Id, t.Item.Path)).ToList()
        If items.Count = 0 Then Return

        ' Captured here on the UI thread, so results are posted back to that thread; inside
        ' Task.Run, Current would not be the UI thread's context.
        Dim sync = System.Threading.SynchronizationContext.Current
        Task.Run(Sub()
                     For Each kv In items
                         ' Checked before each path, so a refilled list stops the rest of the
                         ' loop.
                         If generation <> _probeGeneration Then Return
                         Dim state As PathState = SafeIO.Probe(kv.Value, 2000)
                         ' Only problems are posted; a reachable path leaves its row unchanged.
                         If state = PathState.Exists Then Continue For
                         sync.Post(Sub(args)
                                       ' Checked again on the UI thread, since the list may have
                                       ' been refilled between the probe and the post.
                                       If IsDisposed OrElse _probeGeneration <> generation Then Return
                                       Dim li As ListViewItem = Nothing
                                       If Not _rowsById.TryGetValue(kv.Key, li) Then Return
                                       Dim stateText As String = If(state = PathState.Missing, "Can’t be found", "Not available")
                                       Dim existing As String = li.SubItems(3).Text
                                       ' The text is appended to the existing status, so a hidden
                                       ' missing item reads "Hidden, Can’t be found". UpdateStatus
                                       ' finds such rows by the words "found" and "available".
                                       li.SubItems(3).Text = If(existing.Length > 0, existing & ", " & stateText, stateText)
                                       UpdateStatus()
                                   End Sub, Nothing)
                     Next
                 End Sub)
    End Sub

    ''' <summary>
    ''' Rebuilds the status line from the current folder. Counts are direct subfolders and items,
    ''' not layout entries. For example: "2 folders, 1 item · 1 can’t be opened right now · 3
    ''' selected". In the catalog, only apps directly in the folder are counted.
    ''' </summary>
    Private Sub UpdateStatus()
        Dim summary As New System.Text.StringBuilder()
        If _place = Place.Library Then
            Dim folder As LibraryFolder = CurrentFolder()
            ' A folder that has just been removed leaves the previous text in place until the list
            ' is refilled.
            If folder Is Nothing Then Return
            summary.Append(If(folder.Subfolders.Count = 1, "1 folder", String.Format("{0} folders", folder.Subfolders.Count)))
            summary.Append(", ").Append(If(folder.Items.Count = 1, "1 item", String.Format("{0} items", folder.Items.Count)))
            Dim missing As Integer = _rowsById.Values.Where(
                Function(li) li.SubItems(3).Text.Contains("found") OrElse li.SubItems(3).Text.Contains("available")).Count()
            If missing > 0 Then summary.Append(String.Format(" · {0} can’t be opened right now", missing))
            If Not IsManualOrder(folder) Then summary.Append(" · Sorted by name (Arrange > As Arranged to order it yourself)")
            If folder.Items.Count = 0 AndAlso folder.Subfolders.Count = 0 Then
                summary.Append(" · Use the Add buttons above, or drag files, folders and links here")
            End If
        Else
            Dim folder As CatalogFolder = If(AppCatalog.Root.FindFolder(_catalogPath), AppCatalog.Root)
            summary.Append(If(folder.Apps.Count = 1, "1 app", String.Format("{0} apps", folder.Apps.Count)))
            summary.Append(" · Clear a check box to hide an app from the menu")
        End If
        If _list.SelectedItems.Count > 1 Then summary.Append(String.Format(" · {0} selected", _list.SelectedItems.Count))
        _statusLabel.Text = summary.ToString()
    End Sub

    Private Function SelectedRows() As List(Of Row)
        ' In SelectedItems order, which is list order; InsertionPoint relies on that order for
        ' "last".
        Return _list.SelectedItems.Cast(Of ListViewItem)().Select(Function(li) CType(li.Tag, Row)).ToList()
    End Function

    ''' <summary>
    ''' The one place that sets the command states, called after every refill, selection change and
    ''' menu opening. Add commands need a library folder; Add Separator also needs manual order.
    ''' modifiable counts the selected folder and item rows, the only ones that can be renamed,
    ''' given icons or moved to another folder.
    ''' </summary>
    Private Sub UpdateCommands()
        Dim rows As List(Of Row) = SelectedRows()
        Dim inLibrary As Boolean = (_place = Place.Library)
        Dim folder As LibraryFolder = CurrentFolder()
        Dim manual As Boolean = (folder IsNot Nothing AndAlso IsManualOrder(folder))
        Dim modifiable As List(Of Row) = rows.Where(Function(r) r.Kind = RowKind.Folder OrElse r.Kind = RowKind.Item).ToList()
        Dim oneSelected As Boolean = (rows.Count = 1)

        ' Enable each command for the selection and the folder shown.
        For Each item As ToolStripMenuItem In {_cmdNewFolder, _cmdAddFiles, _cmdAddFolder, _cmdAddApps, _cmdAddWeb, _cmdImport}
            item.Enabled = inLibrary
        Next
        For Each item As ToolStripItem In _addOnlyItems
            item.Enabled = inLibrary
        Next
        _cmdAddSeparator.Enabled = inLibrary AndAlso manual

        _cmdOpen.Enabled = oneSelected
        _cmdOpenLocation.Enabled = oneSelected AndAlso FirstSelectedPath() IsNot Nothing
        _cmdRename.Enabled = oneSelected AndAlso modifiable.Count = 1
        ' Properties is available for one folder or item, for the Installed apps row, or, in a
        ' library folder with nothing selected, for the shown folder itself, matching what
        ' ShowProperties opens.
        _cmdProperties.Enabled = (oneSelected AndAlso (modifiable.Count = 1 OrElse rows(0).Kind = RowKind.InstalledApps)) OrElse
                                 (rows.Count = 0 AndAlso inLibrary)

        ' The icon commands apply only when every selected row is a folder or an item; a separator
        ' in the selection disables them.
        Dim canChangeIcon As Boolean = (modifiable.Count > 0 AndAlso modifiable.Count = rows.Count)
        _cmdChangeIcon.Enabled = canChangeIcon
        _cmdPicture.Enabled = canChangeIcon
        _cmdDefaultIcon.Enabled = canChangeIcon

        Dim hidable As List(Of Row) = rows.Where(Function(r) r.Kind = RowKind.Folder OrElse r.Kind = RowKind.Item OrElse r.Kind = RowKind.CatalogApp).ToList()
        _cmdHide.Enabled = hidable.Count > 0
        ' The caption becomes Show only when everything hidable in the selection is already
        ' hidden, matching how ToggleHidden decides.
        _cmdHide.Text = If(hidable.Count > 0 AndAlso hidable.All(AddressOf IsRowHidden), "&Show in Menu", "&Hide from Menu")

        Dim movable As Boolean = inLibrary AndAlso manual AndAlso rows.Count > 0 AndAlso
                                 Not rows.Any(Function(r) r.Kind = RowKind.CatalogApp OrElse r.Kind = RowKind.CatalogFolder)
        ' With selected indices 0 and 3, Move Up is disabled because one row is already at the
        ' top. DefaultIfEmpty only avoids an exception on an empty selection, which movable
        ' already excludes.
        _cmdMoveUp.Enabled = movable AndAlso _list.SelectedIndices.Cast(Of Integer)().DefaultIfEmpty(0).Min() > 0
        _cmdMoveDown.Enabled = movable AndAlso _list.SelectedIndices.Cast(Of Integer)().DefaultIfEmpty(0).Max() < _list.Items.Count - 1
        _cmdMoveTo.Enabled = modifiable.Count > 0
        ' The Installed apps row and catalog rows block Remove, so a mixed selection cannot be
        ' removed in part.
        _cmdRemove.Enabled = rows.Count > 0 AndAlso rows.All(
            Function(r) r.Kind = RowKind.Folder OrElse r.Kind = RowKind.Item OrElse r.Kind = RowKind.Separator)

        ' Sort check marks are updated only for a library folder. In the catalog they keep their
        ' previous marks and are disabled.
        If folder IsNot Nothing Then
            _cmdSortDefault.Checked = folder.Sort = MenuSort.UseDefault
            _cmdSortDefault.Text = String.Format("Use the &Default Order ({0})", FolderPropertiesDialog.SortName(Settings.DefaultSort))
            _cmdSortManual.Checked = folder.Sort = MenuSort.Manual
            _cmdSortFolders.Checked = folder.Sort = MenuSort.NameFoldersFirst
            _cmdSortName.Checked = folder.Sort = MenuSort.Name
        End If
        For Each item As ToolStripMenuItem In {_cmdSortDefault, _cmdSortManual, _cmdSortFolders, _cmdSortName}
            item.Enabled = inLibrary
        Next

        _cmdAppsTop.Enabled = inLibrary
        _cmdAppsBottom.Enabled = inLibrary
        ' Reflects the root's layout whichever folder is shown, since PlaceInstalled always
        ' changes the root.
        Dim installedFirst As Boolean = MenuLayout.InstalledAppsFirst(LibraryStore.Library.Root)
        _cmdAppsTop.Checked = installedFirst
        _cmdAppsBottom.Checked = Not installedFirst

        ' The toolbar buttons follow their menu commands.
        _tbMoveUp.Enabled = _cmdMoveUp.Enabled
        _tbMoveDown.Enabled = _cmdMoveDown.Enabled
        _tbIcon.Enabled = canChangeIcon
        _tbHide.Enabled = _cmdHide.Enabled
        ' The toolbar's short caption follows the menu's caption.
        _tbHide.Text = If(_cmdHide.Text.Contains("Show"), "Show", "Hide")
        _tbRemove.Enabled = _cmdRemove.Enabled
        _tbProperties.Enabled = _cmdProperties.Enabled

        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Catalog apps count as hidden through the library's HiddenInstalledApps set; separators and
    ''' the Installed apps row never count as hidden.
    ''' </summary>
    Private Shared Function IsRowHidden(r As Row) As Boolean
        Select Case r.Kind
            Case RowKind.Folder : Return r.Folder.Hidden
            Case RowKind.Item : Return r.Item.Hidden
            Case RowKind.CatalogApp : Return LibraryStore.Library.HiddenInstalledApps.Contains(r.App.Key)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Uses the first selected row only: the expanded path of a file-system item, or the target of
    ''' a catalog app that is not a Store app. Anything else gives Nothing, which disables Open file
    ''' location.
    ''' </summary>
    Private Function FirstSelectedPath() As String
        Dim rows As List(Of Row) = SelectedRows()
        If rows.Count = 0 Then Return Nothing
        Dim r As Row = rows(0)
        If r.Kind = RowKind.Item AndAlso r.Item.IsFileSystemItem Then Return SafeIO.ExpandPath(r.Item.Path)
        If r.Kind = RowKind.CatalogApp AndAlso Not r.App.IsStoreApp Then Return r.App.Target
        Return Nothing
    End Function

    Private Sub SetView(v As View)
        ' Only three views are supported; any other value, including one read from Settings,
        ' becomes Details. The tile size is 300 by 44 logical pixels.
        If v <> View.Details AndAlso v <> View.LargeIcon AndAlso v <> View.Tile Then v = View.Details
        _list.View = v
        If v = View.Tile Then _list.TileSize = New Size(LogicalToDeviceUnits(300), LogicalToDeviceUnits(44))
        FitColumns()
    End Sub

    ' ---- opening the window elsewhere: a folder / entry is selected and shown --

    ''' <summary>Shows a folder in the tree and, when given, selects one of its
    ''' items in the list.</summary>
    Public Sub Reveal(folderId As Guid?, itemId As Guid?)
        ' Setting SelectedNode raises AfterSelect, which refills the list synchronously, so the
        ' item can be selected straight afterwards. If the folder id has no node, the current
        ' folder stays shown, and the item is then looked for there.
        Dim fid As Guid = If(folderId, LibraryStore.Library.Root.Id)
        Dim node As TreeNode = FindNode(_tree.Nodes, "lib:" & fid.ToString())
        If node IsNot Nothing Then
            node.EnsureVisible()
            _tree.SelectedNode = node
        End If
        If itemId.HasValue Then SelectEntries({LayoutEntry.ForItem(itemId.Value)})
        ' SelectEntries already focuses the list when it finds the item, so the list is focused
        ' here only when a folder alone is given.
        If folderId.HasValue AndAlso Not itemId.HasValue Then _list.Focus()
    End Sub

    ' Selects the given entries of the current folder, focuses the first one and
    ' the list itself so that the user can act on the selection at once.
    Private Sub SelectEntries(entries As IEnumerable(Of LayoutEntry))
        ' Any earlier selection is cleared even when no row matches. Catalog rows are skipped
        ' because they have no Entry. Matching relies on LayoutEntry equality inside the HashSet.
        Dim wanted As New HashSet(Of LayoutEntry)(entries)
        _list.SelectedItems.Clear()
        Dim first As ListViewItem = Nothing
        For Each li As ListViewItem In _list.Items
            Dim r As Row = CType(li.Tag, Row)
            If r.Kind <> RowKind.CatalogApp AndAlso r.Kind <> RowKind.CatalogFolder AndAlso
                wanted.Contains(r.Entry) Then
                li.Selected = True
                If first Is Nothing Then first = li
            End If
        Next
        If first IsNot Nothing Then
            first.Focused = True
            first.EnsureVisible()
            _list.Focus()
        End If
    End Sub

    ' ================================================================ add

    Private Function InsertionPoint() As LayoutEntry?
        ' Catalog rows are not part of a library layout, so they cannot anchor an insertion. With
        ' nothing else selected the result is Nothing, and the new entries go wherever MenuLayout
        ' puts entries without an anchor.
        Dim anchors As List(Of Row) = SelectedRows().Where(Function(r) r.Kind <> RowKind.CatalogApp AndAlso
                                                                        Not r.Kind = RowKind.CatalogFolder).ToList()
        If anchors.Count = 0 Then Return Nothing
        ' New entries go after the last selected entry, in list order.
        Return anchors(anchors.Count - 1).Entry
    End Function

    ''' <summary>
    ''' Empty input does nothing. A given target, as when items are added to another folder, never
    ''' uses the list's insertion point, because that point belongs to the shown folder. An
    ''' insertion point is used only in a folder arranged by hand.
    ''' </summary>
    Private Sub AddItemsHere(items As List(Of LibraryItem), Optional target As LibraryFolder = Nothing)
        If items.Count = 0 Then Return
        Dim folder As LibraryFolder = If(target, CurrentFolder())
        If folder Is Nothing Then Return
        Dim atRoot As Boolean = (folder.Id = LibraryStore.Library.Root.Id)
        LibraryEditing.AddItems(folder, items, atRoot,
                                If(target Is Nothing AndAlso IsManualOrder(folder), InsertionPoint(), Nothing))
        LibraryStore.MarkChanged()
        ' The rebuild runs at once only when the target is the shown folder, so the new rows exist
        ' and can be selected.
        If folder.Id = _folderId Then
            RebuildTree()
            SelectEntries(items.Select(Function(i) LayoutEntry.ForItem(i.Id)))
        End If
    End Sub

    ''' <summary>
    ''' The new folder takes a name made unique among its siblings. It is appended to Subfolders,
    ''' and in a manual folder with an anchor it is then moved just after the anchor. With the
    ''' anchor at layout index 2, it lands at 3. If the anchor is not in the layout, IndexOf gives
    ''' −1 and the position becomes 0.
    ''' </summary>
    Private Sub NewFolder()
        Dim parentFolder As LibraryFolder = CurrentFolder()
        If parentFolder Is Nothing Then Return
        Dim atRoot As Boolean = CurrentIsRoot
        Dim folder As New LibraryFolder() With {.Name = LibraryEditing.UniqueFolderName(parentFolder, "New Folder")}
        Dim anchor As LayoutEntry? = If(IsManualOrder(parentFolder), InsertionPoint(), Nothing)
        parentFolder.Subfolders.Add(folder)
        If anchor.HasValue Then
            Dim currentLayout As List(Of LayoutEntry) = MenuLayout.EffectiveLayout(parentFolder, atRoot)
            MenuLayout.MoveEntries(parentFolder, New List(Of LayoutEntry) From {LayoutEntry.ForFolder(folder.Id)},
                                   currentLayout.IndexOf(anchor.Value) + 1, atRoot)
        End If
        LibraryStore.MarkChanged()
        RebuildTree()
        SelectEntries({LayoutEntry.ForFolder(folder.Id)})
        ' Renaming starts after the rebuild that the change queued, which would end it, and only
        ' when the selection came out as exactly the new folder.
        BeginInvoke(New Action(Sub() If _list.SelectedItems.Count = 1 Then _list.SelectedItems(0).BeginEdit()))
    End Sub

    Private Sub AddFiles()
        ' DereferenceLinks False returns a chosen .lnk file itself rather than the file it points
        ' to, so shortcuts are added as shortcuts. The dialog starts in Program Files.
        Using dialog As New OpenFileDialog() With {.Title = "Add Files or Apps", .Multiselect = True,
                                                   .DereferenceLinks = False,
                                                   .Filter = "Apps and shortcuts (*.exe;*.lnk;*.appref-ms;*.url;*.msc;*.bat;*.cmd)|*.exe;*.lnk;*.appref-ms;*.url;*.msc;*.bat;*.cmd|All files (*.*)|*.*",
                                                   .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            AddItemsHere(dialog.FileNames.Select(AddressOf LibraryEditing.ItemFromPath).ToList())
        End Using
    End Sub

    Private Sub AddFolderLink()
        Using dialog As New FolderBrowserDialog() With {.Description = "Add Folder Link",
                                                        .ShowNewFolderButton = False}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The one chosen folder goes through the same ItemFromPath path as files.
            AddItemsHere({dialog.SelectedPath}.Select(AddressOf LibraryEditing.ItemFromPath).ToList())
        End Using
    End Sub

    Private Sub AddInstalledApps()
        Using dialog As New AppPickerDialog(True)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            AddItemsHere(dialog.SelectedApps.Select(Function(a) a.ToLibraryItem()).ToList())
        End Using
    End Sub

    Private Sub AddWebLink()
        Using dialog As New WebLinkDialog()
            ' A dialog that returns OK without a Result is treated as cancelled.
            If dialog.ShowDialog(Me) <> DialogResult.OK OrElse dialog.Result Is Nothing Then Return
            AddItemsHere(New List(Of LibraryItem) From {dialog.Result})
        End Using
    End Sub

    Private Sub AddSeparator()
        Dim folder As LibraryFolder = CurrentFolder()
        ' Separators exist only in a layout arranged by hand, so the command does nothing in a
        ' sorted folder.
        If folder Is Nothing OrElse Not IsManualOrder(folder) Then Return
        Dim entry As LayoutEntry = MenuLayout.AddSeparator(folder, InsertionPoint(), CurrentIsRoot)
        LibraryStore.MarkChanged()
        RebuildTree()
        SelectEntries({entry})
    End Sub

    ''' <summary>
    ''' The chosen folder is imported into a new library folder, appended to the shown folder's
    ''' subfolders rather than placed at an insertion point. ImportFolderStructure sets capped
    ''' through its ByRef argument when it stops at MaxImportedEntries. An empty result adds
    ''' nothing. The wait cursor is restored in Finally, so an import that throws does not leave it
    ''' on.
    ''' </summary>
    Private Sub ImportStructure()
        Dim parentFolder As LibraryFolder = CurrentFolder()
        If parentFolder Is Nothing Then Return
        Using dialog As New FolderBrowserDialog() With {
            .Description = "Choose a folder: each folder inside it becomes a folder of the menu, each file an item. " &
                           "(This also imports the ""data"" folder of Launch From Systray 1.x.)",
            .ShowNewFolderButton = False}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Cursor = Cursors.WaitCursor
            Dim imported As LibraryFolder
            Dim capped As Boolean = False
            Try
                imported = LibraryEditing.ImportFolderStructure(dialog.SelectedPath, capped)
            Finally
                Cursor = Cursors.Default
            End Try
            If imported.IsEmpty Then
                MessageBox.Show(Me, "That folder has nothing to import.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Only the top imported folder is renamed, if needed, to stay unique among its new
            ' siblings.
            imported.Name = LibraryEditing.UniqueFolderName(parentFolder, imported.Name)
            parentFolder.Subfolders.Add(imported)
            LibraryStore.MarkChanged()
            RebuildTree()
            ' The cap notice comes after the rebuild, so the imported part is already visible
            ' behind it.
            If capped Then MessageBox.Show(Me, String.Format("That folder holds a great deal. The first {0:N0} entries were imported; " &
                                                "import its subfolders one by one for the rest.", LibraryEditing.MaxImportedEntries),
                                           Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            SelectEntries({LayoutEntry.ForFolder(imported.Id)})
        End Using
    End Sub

    ' ================================================================ act

    ' Opens the selected entry: a folder is shown, an item or app is launched.
    Private Sub OpenSelected()
        ' Acts only on exactly one selected row. Folders, catalog folders and the Installed apps
        ' row are opened by moving the tree to them; the Installed apps row goes to the catalog
        ' root. Items and apps are launched.
        Dim rows As List(Of Row) = SelectedRows()
        If rows.Count <> 1 Then Return
        Dim r As Row = rows(0)
        Select Case r.Kind
            Case RowKind.Folder : Navigate("lib:" & r.Folder.Id.ToString())
            Case RowKind.CatalogFolder : Navigate("cat:" & r.CatalogFolder.RelativePath)
            Case RowKind.InstalledApps : Navigate("cat:")
            Case RowKind.Item : Launcher.Open(r.Item, False)
            Case RowKind.CatalogApp : Launcher.Open(r.App, False)
        End Select
    End Sub

    ' Shows the folder with the given tag and puts the focus on its first row.
    Private Sub Navigate(nodeTag As String)
        ' Selecting the node refills the list synchronously, so Items(0) is already the first row
        ' of the folder just shown.
        Dim node As TreeNode = FindNode(_tree.Nodes, nodeTag)
        If node Is Nothing Then Return
        node.EnsureVisible()
        _tree.SelectedNode = node
        If _list.Items.Count > 0 Then
            _list.Items(0).Selected = True
            _list.Items(0).Focused = True
        End If
        _list.Focus()
    End Sub

    ' ================================================================ edit

    ' Goes up to the parent folder and selects the folder that was left.
    Private Sub NavigateUp()
        ' Used by Backspace and Alt+Up and by the tree's context menu. The folder just left is
        ' selected in its parent only when it is a library folder, since catalog folders have no
        ' layout entry.
        Dim node As TreeNode = _tree.SelectedNode
        If node Is Nothing OrElse node.Parent Is Nothing Then Return
        Dim fromFolder As String = node.Tag.ToString()
        _tree.SelectedNode = node.Parent
        _list.Focus()
        Dim id As Guid
        If fromFolder.StartsWith("lib:") AndAlso Guid.TryParse(fromFolder.Substring(4), id) Then
            SelectEntries({LayoutEntry.ForFolder(id)})
        End If
    End Sub

    Private Sub OpenLocation()
        Dim path As String = FirstSelectedPath()
        ' Nothing happens when the selection has no file path.
        If path IsNot Nothing Then Launcher.OpenFileLocation(path)
    End Sub

    Private Sub RenameSelected()
        ' With the tree focused, F2 renames the selected tree folder, but never the root;
        ' otherwise it renames the single selected list row.
        If _tree.Focused AndAlso _tree.SelectedNode IsNot Nothing AndAlso _tree.SelectedNode IsNot _rootNode Then
            _tree.SelectedNode.BeginEdit()
        ElseIf _list.SelectedItems.Count = 1 Then
            _list.SelectedItems(0).BeginEdit()
        End If
    End Sub

    Private Sub List_BeforeLabelEdit(sender As Object, e As LabelEditEventArgs)
        Dim r As Row = CType(_list.Items(e.Item).Tag, Row)
        ' Only folders and items have names of their own to edit.
        If r.Kind <> RowKind.Folder AndAlso r.Kind <> RowKind.Item Then e.CancelEdit = True
    End Sub

    Private Sub List_AfterLabelEdit(sender As Object, e As LabelEditEventArgs)
        ' Label is Nothing when the edit is cancelled. A name that is empty after trimming is
        ' refused and the old text stays.
        If e.Label Is Nothing Then Return
        Dim r As Row = CType(_list.Items(e.Item).Tag, Row)
        Dim newName As String = e.Label.Trim()
        If newName.Length = 0 Then
            e.CancelEdit = True
            Return
        End If
        If r.Kind = RowKind.Folder Then
            ' Folder and item are looked up again by id in the current library, so the rename
            ' applies to the stored object.
            Dim f As LibraryFolder = LibraryStore.Library.Root.FindFolder(r.Folder.Id)
            If f IsNot Nothing Then f.Name = newName
        ElseIf r.Kind = RowKind.Item Then
            Dim it As LibraryItem = LibraryStore.Library.Root.FindItem(r.Item.Id)
            ' Typing the item's own name clears CustomName, so the item follows that name again
            ' instead of holding a copy of it.
            If it IsNot Nothing Then it.CustomName = If(newName = it.Name, "", newName)
        End If
        ' MarkChanged is posted, so the rebuild it leads to, which clears the list, runs after the
        ' ListView has finished the label edit.
        BeginInvoke(New Action(Sub() LibraryStore.MarkChanged()))
    End Sub

    Private Sub Tree_BeforeLabelEdit(sender As Object, e As NodeLabelEditEventArgs)
        ' The top level and every catalog node keep their names.
        If e.Node Is _rootNode OrElse Not e.Node.Tag.ToString().StartsWith("lib:") Then
            e.CancelEdit = True
        End If
    End Sub

    Private Sub Tree_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs)
        If e.Label Is Nothing Then Return
        Dim newName As String = e.Label.Trim()
        If newName.Length = 0 Then
            e.CancelEdit = True
            Return
        End If
        Dim id As Guid
        ' The same rules as a list rename apply: the folder is found by the Guid in its tag and
        ' the change is posted until the edit has finished.
        If Guid.TryParse(e.Node.Tag.ToString().Substring(4), id) Then
            Dim f As LibraryFolder = LibraryStore.Library.Root.FindFolder(id)
            If f IsNot Nothing Then
                f.Name = newName
                BeginInvoke(New Action(Sub() LibraryStore.MarkChanged()))
            End If
        End If
    End Sub

    ''' <summary>
    ''' With nothing selected, the shown folder's properties open, with its root flag. The Installed
    ''' apps row opens the root folder's properties, with the root flag set. Several selected rows,
    ''' a separator or a catalog row open nothing.
    ''' </summary>
    Private Sub ShowProperties()
        Dim rows As List(Of Row) = SelectedRows()
        If rows.Count = 0 Then
            Dim folder As LibraryFolder = CurrentFolder()
            If folder Is Nothing Then Return
            Using dialog As New FolderPropertiesDialog(folder, CurrentIsRoot)
                dialog.ShowDialog(Me)
            End Using
        ElseIf rows.Count = 1 Then
            Dim r As Row = rows(0)
            Select Case r.Kind
                Case RowKind.Item
                    Using dialog As New ItemPropertiesDialog(r.Item)
                        dialog.ShowDialog(Me)
                    End Using
                Case RowKind.Folder
                    Using dialog As New FolderPropertiesDialog(r.Folder, False)
                        dialog.ShowDialog(Me)
                    End Using
                Case RowKind.InstalledApps
                    Using dialog As New FolderPropertiesDialog(LibraryStore.Library.Root, True)
                        dialog.ShowDialog(Me)
                    End Using
            End Select
        End If
    End Sub

    Private Sub SetIcons(data() As Byte, chosen As Boolean)
        ' An icon that could not be read, or where the selection is cancelled, has
        ' nothing to do; an icon that could be read replaces the previous one.
        If chosen AndAlso data Is Nothing Then Return
        ' A cleared icon (chosen False, data Nothing) resets every selected folder and item; other
        ' row kinds are skipped. MarkChanged runs even when nothing matched.
        Dim root As LibraryFolder = LibraryStore.Library.Root
        For Each r As Row In SelectedRows()
            If r.Kind = RowKind.Folder Then
                Dim f As LibraryFolder = root.FindFolder(r.Folder.Id)
                If f IsNot Nothing Then f.IconData = data
            ElseIf r.Kind = RowKind.Item Then
                Dim it As LibraryItem = root.FindItem(r.Item.Id)
                If it IsNot Nothing Then it.IconData = data
            End If
        Next
        LibraryStore.MarkChanged()
    End Sub

    Private Sub ToggleHidden()
        Dim targets As List(Of Row) = SelectedRows().Where(Function(r) r.Kind = RowKind.Folder OrElse r.Kind = RowKind.Item OrElse r.Kind = RowKind.CatalogApp).ToList()
        If targets.Count = 0 Then Return
        ' If everything selected is hidden, show it all; otherwise hide it all.
        Dim makeHidden As Boolean = Not targets.All(AddressOf IsRowHidden)
        Dim menuLibrary As Library = LibraryStore.Library
        For Each r As Row In targets
            Select Case r.Kind
                Case RowKind.Folder
                    Dim f As LibraryFolder = menuLibrary.Root.FindFolder(r.Folder.Id)
                    If f IsNot Nothing Then f.Hidden = makeHidden
                Case RowKind.Item
                    Dim it As LibraryItem = menuLibrary.Root.FindItem(r.Item.Id)
                    If it IsNot Nothing Then it.Hidden = makeHidden
                Case RowKind.CatalogApp
                    ' Catalog apps are hidden by key in one set on the library, not on the app
                    ' itself; adding a key twice or removing a missing one changes nothing.
                    If makeHidden Then menuLibrary.HiddenInstalledApps.Add(r.App.Key) Else menuLibrary.HiddenInstalledApps.Remove(r.App.Key)
            End Select
        Next
        LibraryStore.MarkChanged()
    End Sub

    ''' <summary>
    ''' Runs only for user clicks in the catalog. Unchecking a folder hides every app beneath it
    ''' through AllApps: four apps add four keys. The refill that MarkChanged leads to recomputes
    ''' the folder rows' check states.
    ''' </summary>
    Private Sub List_ItemChecked(sender As Object, e As ItemCheckedEventArgs)
        If _filling OrElse _place <> Place.Catalog Then Return
        Dim r As Row = CType(e.Item.Tag, Row)
        Dim hidden As HashSet(Of String) = LibraryStore.Library.HiddenInstalledApps
        Dim apps As List(Of CatalogApp) = If(r.Kind <> RowKind.CatalogFolder, New List(Of CatalogApp) From {r.App}, r.CatalogFolder.AllApps().ToList())
        For Each a As CatalogApp In apps
            If e.Item.Checked Then hidden.Remove(a.Key) Else hidden.Add(a.Key)
        Next
        LibraryStore.MarkChanged()
    End Sub

    ' ================================================================ arrange

    Private Sub MoveSelected(offset As Integer)
        ' Only a folder arranged by hand can be reordered. The chosen entries are put in current
        ' layout order, so moving up starts with the topmost entry. Moving down is reversed. When
        ' MoveEntry reports that an entry cannot move, the loop stops, so entries are not pushed
        ' into the one that is stuck. With entries 1 and 2 moving up, 1 goes to 0 and then 2 to 1.
        Dim folder As LibraryFolder = CurrentFolder()
        If folder Is Nothing OrElse Not IsManualOrder(folder) Then Return
        Dim atRoot As Boolean = CurrentIsRoot
        Dim chosen As List(Of LayoutEntry) = SelectedRows().Where(Function(r) r.Kind <> RowKind.CatalogApp AndAlso
                                                                              Not r.Kind = RowKind.CatalogFolder).Select(Function(r) r.Entry).ToList()
        If chosen.Count = 0 Then Return
        Dim currentLayout As List(Of LayoutEntry) = MenuLayout.EffectiveLayout(folder, atRoot)
        Dim ordered As List(Of LayoutEntry) = chosen.OrderBy(Function(e) currentLayout.IndexOf(e)).ToList()
        If offset > 0 Then
            ' Moving down is done from the bottom up, so that the entries do not
            ' run into each other.
            ordered.Reverse()
        End If
        For Each entry As LayoutEntry In ordered
            If Not MenuLayout.MoveEntry(folder, entry, offset, atRoot) Then Exit For
        Next
        LibraryStore.MarkChanged()
        RebuildTree()
        ' SelectEntries works on the rows the rebuild just made; the Row objects from before the
        ' move are gone.
        SelectEntries(chosen)
    End Sub

    Private Sub MoveTo()
        Dim targets As List(Of Row) = SelectedRows().Where(Function(r) r.Kind = RowKind.Folder OrElse r.Kind = RowKind.Item).ToList()
        If targets.Count = 0 Then Return
        ' Only the first selected folder is excluded from the picker. Moving any folder into
        ' itself or below itself is refused by MoveInto, which returns False and leads to the
        ' message below.
        Dim exclude As Guid? = targets.Where(Function(r) r.Kind = RowKind.Folder).FirstOrDefault()?.Folder.Id
        Using dialog As New FolderPickerDialog("Move to", exclude)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim target As LibraryFolder = LibraryStore.Library.Root.FindFolder(dialog.SelectedFolderId)
            If target Is Nothing Then Return
            If LibraryEditing.MoveInto(target, targets.Where(Function(r) r.Kind = RowKind.Folder).Select(Function(r) r.Folder.Id),
                                       targets.Where(Function(r) r.Kind = RowKind.Item).Select(Function(r) r.Item.Id)) Then
                LibraryStore.MarkChanged()
            Else
                MessageBox.Show(Me, "A folder can’t be moved into itself or into a folder inside it.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    Private Sub RemoveSelected()
        ' The Installed apps row and catalog rows are never removed. A single row is named in the
        ' question, by folder name or item display name, whichever is set. The extra warning
        ' appears only when some folder still holds entries.
        Dim rows As List(Of Row) = SelectedRows().Where(Function(r) r.Kind = RowKind.Folder OrElse r.Kind = RowKind.Item OrElse r.Kind = RowKind.Separator).ToList()
        If rows.Count = 0 Then Return
        Dim folders As List(Of Row) = rows.Where(Function(r) r.Kind = RowKind.Folder).ToList()

        Dim question As String
        If rows.Count = 1 Then
            question = If(rows(0).Kind <> RowKind.Separator,
                          String.Format("Remove ""{0}"" from the menu?", If(rows(0).Folder?.Name, rows(0).Item?.DisplayName)),
                          "Remove the separator?")
        Else
            question = String.Format("Remove these {0} entries from the menu?", rows.Count)
        End If
        Dim detail As String = Nothing
        If folders.Any(Function(f) Not f.Folder.IsEmpty) Then
            detail = "Folders are removed with everything in them. Only links in the menu are removed; nothing on your PC is deleted."
        End If
        ' A selection made only of separators is removed without asking.
        If rows.All(Function(r) r.Kind = RowKind.Separator) OrElse Launcher.ConfirmRemove(question, Me, detail) Then
            Dim root As LibraryFolder = LibraryStore.Library.Root
            Dim current As LibraryFolder = CurrentFolder()
            For Each r As Row In rows
                Select Case r.Kind
                    ' Each folder is removed from its own parent and each item from the folder
                    ' that holds it, so rows can be removed wherever they are found in the
                    ' library.
                    Case RowKind.Folder : root.ParentOf(r.Folder.Id)?.Subfolders.RemoveAll(Function(f) f.Id = r.Folder.Id)
                    Case RowKind.Item : root.FolderContainingItem(r.Item.Id)?.Items.RemoveAll(Function(i) i.Id = r.Item.Id)
                End Select
            Next
            ' Separators are taken out of the folder's layout.
            Dim separators As List(Of LayoutEntry) = rows.Where(Function(r) r.Kind = RowKind.Separator).Select(Function(r) r.Entry).ToList()
            ' Separators have no object of their own; they are taken out of the shown folder's
            ' layout, the only one they can come from.
            If separators.Count > 0 AndAlso current IsNot Nothing Then
                MenuLayout.RemoveSeparators(current, separators, CurrentIsRoot)
            End If
            LibraryStore.MarkChanged()
        End If
    End Sub

    Private Sub SetSort(sort As MenuSort)
        Dim folder As LibraryFolder = CurrentFolder()
        ' No library folder is shown in the catalog, so sort commands do nothing there.
        If folder Is Nothing Then Return
        folder.Sort = sort
        LibraryStore.MarkChanged()
    End Sub

    Private Sub PlaceInstalled(first As Boolean)
        ' Installed apps appear only in the root's layout, so the root is changed whatever folder
        ' is shown.
        MenuLayout.PlaceInstalledApps(LibraryStore.Library.Root, first)
        LibraryStore.MarkChanged()
    End Sub

    Private Sub SelectAll()
        ' Ctrl+A belongs to the control with the focus; the tree offers nothing to
        ' select that the list does not already cover, so in it the command is a
        ' no-op.
        If _list.Focused OrElse Not _tree.Focused Then
            ' Every row is selected unless the tree has the focus; UpdateCommands then runs once
            ' for the whole selection.
            _filling = True
            For Each li As ListViewItem In _list.Items : li.Selected = True : Next
            _filling = False
            UpdateCommands()
        End If
    End Sub

    Private Sub List_KeyDown(sender As Object, e As KeyEventArgs)
        ' KeyData includes the modifiers, so each case matches one exact combination: plain Delete
        ' removes, Ctrl+Delete does nothing. Delete goes through RunSafe because no menu Click
        ' wraps it. Ctrl+Up and Ctrl+Down check their commands' enabled state, so the keys obey
        ' the same rules as the menu.
        Select Case e.KeyData
            Case Keys.Enter
                OpenSelected()
                e.Handled = True
            Case Keys.Delete
                RunSafe(AddressOf RemoveSelected)
                e.Handled = True
            Case Keys.F2
                RenameSelected()
                e.Handled = True
            Case Keys.Back, Keys.Alt Or Keys.Up
                NavigateUp()
                e.Handled = True
            Case Keys.Control Or Keys.Up
                If _cmdMoveUp.Enabled Then MoveSelected(-1)
                e.Handled = True
            Case Keys.Control Or Keys.Down
                If _cmdMoveDown.Enabled Then MoveSelected(1)
                e.Handled = True
            Case Keys.Control Or Keys.A
                SelectAll()
                e.Handled = True
        End Select
    End Sub

    Private Sub Tree_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyData
            Case Keys.Delete
                ' Delete removes the selected folder: its parent is shown and the
                ' folder selected in the list, where Remove applies to it.
                Dim node As TreeNode = _tree.SelectedNode
                Dim id As Guid
                If node IsNot Nothing AndAlso node IsNot _rootNode AndAlso node.Tag.ToString().StartsWith("lib:") AndAlso
                   Guid.TryParse(node.Tag.ToString().Substring(4), id) Then
                    _tree.SelectedNode = node.Parent
                    SelectEntries({LayoutEntry.ForFolder(id)})
                    RunSafe(AddressOf RemoveSelected)
                End If
                e.Handled = True
            Case Keys.Enter
                ' Enter moves the focus to the list of the folder being shown.
                _list.Focus()
                e.Handled = True
            Case Keys.F2
                RenameSelected()
                e.Handled = True
        End Select
    End Sub

    ' ================================================================ menu

    Private Sub List_MouseUp(sender As Object, e As MouseEventArgs)
        ' A right-click on empty space clears the selection, which gives the Add menu.
        ' UpdateCommands runs first, so the clones below copy current enabled states. A catalog
        ' folder clicked on empty space gets no menu.
        If e.Button <> MouseButtons.Right Then Return
        If _list.GetItemAt(e.X, e.Y) Is Nothing Then _list.SelectedItems.Clear()
        UpdateCommands()

        Dim menu As New ContextMenuStrip()
        Dim rows As List(Of Row) = SelectedRows()
        If rows.Count > 0 Then
            menu.Items.AddRange({CloneOf(_cmdOpen), CloneOf(_cmdOpenLocation), New ToolStripSeparator(),
                CloneOf(_cmdRename), CloneOf(_cmdChangeIcon), CloneOf(_cmdPicture), CloneOf(_cmdDefaultIcon),
                New ToolStripSeparator(),
                CloneOf(_cmdHide), CloneOf(_cmdMoveUp), CloneOf(_cmdMoveDown), CloneOf(_cmdMoveTo), CloneOf(_cmdRemove),
                New ToolStripSeparator(),
                CloneOf(_cmdProperties)})
            ' Index 3 is just after Open, Open file location and the first separator. The entry
            ' handles every selected app, one call each.
            If rows.All(Function(r) r.Kind = RowKind.CatalogApp) Then
                menu.Items.Insert(3, New ToolStripMenuItem("A&dd to Menu Folder…", Nothing,
                                                           Sub()
                                                               For Each selectedRow As Row In SelectedRows()
                                                                   ItemActions.AddToMenuFolder(MenuTarget.ForApp(selectedRow.App), Me)
                                                               Next
                                                           End Sub))
            End If
        ElseIf _place = Place.Library Then
            menu.Items.AddRange({CloneOf(_cmdNewFolder), CloneOf(_cmdAddFiles), CloneOf(_cmdAddFolder), CloneOf(_cmdAddApps),
                CloneOf(_cmdAddWeb), CloneOf(_cmdAddSeparator), New ToolStripSeparator(), CloneOf(_cmdProperties)})
        Else
            Return
        End If

        ' Enabled is already kept in step by CloneOf, but the font is not; matching by Text lets
        ' the copy of Open be bold like its command. The Hide command's text is read at this
        ' moment, so it matches whichever caption it has.
        For Each item As ToolStripMenuItem In menu.Items.OfType(Of ToolStripMenuItem)()
            ' Each copy takes the enabled state and the font of its command.
            Dim original As ToolStripMenuItem = {_cmdOpen, _cmdOpenLocation, _cmdRename, _cmdChangeIcon, _cmdPicture, _cmdDefaultIcon,
                _cmdHide, _cmdMoveUp, _cmdMoveDown, _cmdMoveTo, _cmdRemove, _cmdProperties, _cmdNewFolder, _cmdAddFiles,
                _cmdAddFolder, _cmdAddApps, _cmdAddWeb, _cmdAddSeparator}.FirstOrDefault(Function(c) c.Text = item.Text)
            If original IsNot Nothing Then
                item.Enabled = original.Enabled
                item.Font = original.Font
            End If
        Next
        ' Disposal is posted so that it happens after Closed and any click still being handled.
        ' Disposing the menu disposes the clones, which unhooks them from their commands.
        AddHandler menu.Closed, Sub() BeginInvoke(New Action(Sub() menu.Dispose()))
        menu.Show(_list, e.Location)
    End Sub

    Private Sub Tree_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' A right-click first selects the node, which shows its folder in the list, so the list
        ' commands below act on that folder. Catalog nodes get no menu.
        If e.Button <> MouseButtons.Right Then Return
        _tree.SelectedNode = e.Node
        If Not e.Node.Tag.ToString().StartsWith("lib:") Then Return
        ' The top level can't be renamed, moved or removed.
        Dim isRoot As Boolean = (e.Node Is _rootNode)

        Dim menu As New ContextMenuStrip()
        menu.Items.Add(CloneOf(_cmdNewFolder))
        ' Adds to the shown folder, which is now the clicked node.
        menu.Items.Add(New ToolStripMenuItem("Add &Installed Apps…", Nothing, Sub() _cmdAddApps.PerformClick()))
        If Not isRoot Then
            Dim id As Guid = Guid.Parse(e.Node.Tag.ToString().Substring(4))
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(New ToolStripMenuItem("Re&name", Nothing, Sub() e.Node.BeginEdit()))
            menu.Items.Add(New ToolStripMenuItem("Mo&ve to Folder…", Nothing,
                                                 Sub()
                                                     ' Move and Remove go up to the parent, select this
                                                     ' folder's row there, then reuse the list command's
                                                     ' rules and its confirmation.
                                                     NavigateUp()
                                                     SelectEntries({LayoutEntry.ForFolder(id)})
                                                     MoveTo()
                                                 End Sub))
            menu.Items.Add(New ToolStripMenuItem("&Remove from Menu…", Nothing,
                                                 Sub()
                                                     NavigateUp()
                                                     SelectEntries({LayoutEntry.ForFolder(id)})
                                                     RemoveSelected()
                                                 End Sub))
        End If
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(New ToolStripMenuItem("Proper&ties", Nothing,
                                             Sub()
                                                 ' With the list selection cleared, ShowProperties
                                                 ' opens the shown folder, which is the clicked node.
                                                 _list.SelectedItems.Clear()
                                                 ShowProperties()
                                             End Sub))
        AddHandler menu.Closed, Sub() BeginInvoke(New Action(Sub() menu.Dispose()))
        menu.Show(_tree, e.Location)
    End Sub

    ' ================================================================ drag and drop

    Private Class DragPayload
        ''' <summary>
        ''' Travels only within this window, stored with autoConvert False. SourceFolderId tells a
        ''' reorder apart from a move. Entries holds the layout entries, including separators and
        ''' the Installed apps row, for reordering. FolderIds and ItemIds are what MoveInto moves to
        ''' another folder. Apps holds catalog apps that become new items on drop.
        ''' </summary>
        Public SourceFolderId As Guid
        Public Entries As New List(Of LayoutEntry)
        Public FolderIds As New List(Of Guid)
        Public ItemIds As New List(Of Guid)
        Public Apps As New List(Of CatalogApp)
    End Class

    Private Sub List_ItemDrag(sender As Object, e As ItemDragEventArgs)
        ' From the catalog, a dragged folder contributes every app beneath it; a drag without any
        ' app is not started. In a library folder, separators and the Installed apps row join only
        ' Entries, so they can be reordered in place but never moved to another folder.
        Dim rows As List(Of Row) = SelectedRows()
        If rows.Count = 0 Then Return
        Dim payload As New DragPayload With {.SourceFolderId = _folderId}
        If _place = Place.Catalog Then
            payload.Apps.AddRange(rows.Where(Function(r) r.Kind = RowKind.CatalogApp).Select(Function(r) r.App))
            For Each folderRow As Row In rows.Where(Function(r) r.Kind = RowKind.CatalogFolder)
                payload.Apps.AddRange(folderRow.CatalogFolder.AllApps())
            Next
            If payload.Apps.Count = 0 Then Return
        Else
            For Each r As Row In rows
                Select Case r.Kind
                    Case RowKind.Folder
                        payload.FolderIds.Add(r.Folder.Id)
                        payload.Entries.Add(r.Entry)
                    Case RowKind.Item
                        payload.ItemIds.Add(r.Item.Id)
                        payload.Entries.Add(r.Entry)
                    Case RowKind.Separator, RowKind.InstalledApps
                        payload.Entries.Add(r.Entry)
                End Select
            Next
        End If

        Dim data As New DataObject()
        data.SetData(PayloadFormat, False, payload)
        ' When only files are selected, they can also be dropped in File Explorer
        ' and the like.
        Dim paths() As String = rows.Where(Function(r) r.Kind = RowKind.Item AndAlso r.Item.IsFileSystemItem).Select(Function(r) SafeIO.ExpandPath(r.Item.Path)).ToArray()
        ' File paths are offered to other programs only when every selected row is a file-system
        ' item. Such a drag allows Copy and Link but not Move, so another program cannot move the
        ' files.
        If paths.Length > 0 AndAlso paths.Length = rows.Count Then
            data.SetData(DataFormats.FileDrop, paths)
            _list.DoDragDrop(data, DragDropEffects.Copy Or DragDropEffects.Link)
        Else
            _list.DoDragDrop(data, DragDropEffects.Copy Or DragDropEffects.Move)
        End If
    End Sub

    Private Sub Tree_ItemDrag(sender As Object, e As ItemDragEventArgs)
        ' Only non-root library folders can be dragged from the tree. SourceFolderId is the
        ' parent's id, or Guid.Empty when no parent is found.
        Dim node As TreeNode = TryCast(e.Item, TreeNode)
        If node Is Nothing OrElse node Is _rootNode OrElse Not node.Tag.ToString().StartsWith("lib:") Then Return
        Dim id As Guid = Guid.Parse(node.Tag.ToString().Substring(4))
        Dim payload As New DragPayload With {.SourceFolderId = If(LibraryStore.Library.Root.ParentOf(id)?.Id, Guid.Empty)}
        payload.FolderIds.Add(id)
        payload.Entries.Add(LayoutEntry.ForFolder(id))
        Dim data As New DataObject()
        data.SetData(PayloadFormat, False, payload)
        _tree.DoDragDrop(data, DragDropEffects.Move)
    End Sub

    Private Shared Function GetPayload(data As IDataObject) As DragPayload
        Try
            ' Data from other programs may not hold this format or may fail to read; either way
            ' the result is Nothing and the drop is handled as outside data.
            If data.GetDataPresent(PayloadFormat) Then Return TryCast(data.GetData(PayloadFormat), DragPayload)
        Catch ex As Exception
            AppLog.Caught(ex, "GetPayload")
        End Try
        Return Nothing
    End Function

    ' A web link dragged from the address bar of a browser.
    Private Shared Function GetDroppedUrl(data As IDataObject) As String
        Try
            ' The UTF-16 form is tried before the 8-bit one, which is decoded with
            ' Encoding.Default. Trailing NUL characters from the stream are trimmed.
            For Each formatName As String In {"UniformResourceLocatorW", "UniformResourceLocator"}
                If data.GetDataPresent(formatName) Then
                    Dim memory As System.IO.MemoryStream = TryCast(data.GetData(formatName), System.IO.MemoryStream)
                    If memory IsNot Nothing Then
                        Dim bytes() As Byte = memory.ToArray()
                        Return (If(formatName.EndsWith("W"), System.Text.Encoding.Unicode, System.Text.Encoding.Default).GetString(bytes)).TrimEnd(ChrW(0)).Trim()
                    End If
                End If
            Next
            If data.GetDataPresent(DataFormats.UnicodeText) Then
                Dim dropped As String = TryCast(data.GetData(DataFormats.UnicodeText), String)?.Trim()
                If dropped IsNot Nothing AndAlso (dropped.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                                                  dropped.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) AndAlso
                   Not dropped.Contains(ControlChars.Lf) Then Return dropped
            End If
        Catch ex As Exception
            AppLog.Caught(ex, "GetDroppedUrl")
        End Try
        Return Nothing
    End Function

    Private Shared Function EffectFor(data As IDataObject, target As LibraryFolder, allowed As DragDropEffects) As DragDropEffects
        ' No target refuses the drop. Catalog apps are always copied. A library payload prefers
        ' Move and falls back to Copy; a file drag from this window allows Copy and Link only, so
        ' it gets Copy. Files and links from outside prefer Link.
        If target Is Nothing Then Return DragDropEffects.None
        Dim payload As DragPayload = GetPayload(data)
        If payload IsNot Nothing Then
            If payload.Apps.Count > 0 Then Return DragDropEffects.Copy And allowed
            ' A folder onto one of its own subfolders would make a cycle.
            For Each id As Guid In payload.FolderIds
                ' A dragged folder that is no longer in the library, or whose own tree contains
                ' the target, refuses the whole drop.
                Dim f As LibraryFolder = LibraryStore.Library.Root.FindFolder(id)
                If f Is Nothing OrElse f.FindFolder(target.Id) IsNot Nothing Then Return DragDropEffects.None
            Next
            Return If((allowed And DragDropEffects.Move) <> 0, DragDropEffects.Move, DragDropEffects.Copy And allowed)
        End If
        If data.GetDataPresent(DataFormats.FileDrop) OrElse GetDroppedUrl(data) IsNot Nothing Then
            Return If((allowed And DragDropEffects.Link) <> 0, DragDropEffects.Link, DragDropEffects.Copy And allowed)
        End If
        Return DragDropEffects.None
    End Function

    Private Function TreeTargetFolder(e As DragEventArgs) As LibraryFolder
        ' Drag coordinates are in screen space and are converted to tree coordinates. Empty space
        ' and catalog nodes give no target.
        Dim node As TreeNode = _tree.GetNodeAt(_tree.PointToClient(New Point(e.X, e.Y)))
        If node Is Nothing OrElse Not node.Tag.ToString().StartsWith("lib:") Then Return Nothing
        Return LibraryStore.Library.Root.FindFolder(Guid.Parse(node.Tag.ToString().Substring(4)))
    End Function

    ' TVM_SELECTITEM with TVGN_DROPHILITE highlights the node a drop would go into.
    Private Sub SetDropHighlight(node As TreeNode)
        Try
            NativeMethods.SendMessage(_tree.Handle, &H110B, New IntPtr(8), If(node Is Nothing, IntPtr.Zero, node.Handle))
        Catch ex As Exception
            AppLog.Caught(ex, "SetDropHighlight")
        End Try
    End Sub

    Private Sub Tree_DragOver(sender As Object, e As DragEventArgs)
        Dim target As LibraryFolder = TreeTargetFolder(e)
        e.Effect = EffectFor(e.Data, target, e.AllowedEffect)
        ' The node is highlighted only when the drop would be accepted. A collapsed node with
        ' subfolders opens while hovered, so deeper folders can be reached in the same drag.
        Dim hovered As TreeNode = If(e.Effect = DragDropEffects.None, Nothing, _tree.GetNodeAt(_tree.PointToClient(New Point(e.X, e.Y))))
        SetDropHighlight(hovered)
        If hovered IsNot Nothing AndAlso Not hovered.IsExpanded AndAlso hovered.Nodes.Count > 0 Then hovered.Expand()
    End Sub

    Private Sub Tree_DragDrop(sender As Object, e As DragEventArgs)
        ' A tree drop gives no position and does not allow reordering in place, so dropping a
        ' folder on its own parent changes nothing, and new entries join the end of the target.
        SetDropHighlight(Nothing)
        Dim target As LibraryFolder = TreeTargetFolder(e)
        If target Is Nothing Then Return
        RunSafe(Sub() DropInto(target, e.Data, Nothing, False))
    End Sub

    ' The folder a drop on the list goes to: the hovered row when it is a folder,
    ' the one on display otherwise. overRow is left set only when the drop is
    ' placed at a row of the folder on display.
    Private Function ListDropTarget(e As DragEventArgs, ByRef overRow As ListViewItem) As LibraryFolder
        ' Nothing while the catalog is shown, so nothing can be dropped there. A folder row that
        ' is itself being dragged counts as the shown folder rather than a target, which keeps a
        ' folder from being dropped into itself.
        If _place <> Place.Library Then Return Nothing
        Dim clientPoint As Point = _list.PointToClient(New Point(e.X, e.Y))
        overRow = _list.GetItemAt(clientPoint.X, clientPoint.Y)
        If overRow IsNot Nothing Then
            Dim r As Row = CType(overRow.Tag, Row)
            Dim payload As DragPayload = GetPayload(e.Data)
            Dim itself As Boolean = payload IsNot Nothing AndAlso payload.Entries.Contains(r.Entry)
            If r.Kind = RowKind.Folder AndAlso Not itself Then
                Dim folder As LibraryFolder = LibraryStore.Library.Root.FindFolder(r.Folder.Id)
                overRow = Nothing
                Return folder
            End If
        End If
        Return CurrentFolder()
    End Function

    Private Sub List_DragOver(sender As Object, e As DragEventArgs)
        Dim overRow As ListViewItem = Nothing
        Dim target As LibraryFolder = ListDropTarget(e, overRow)
        Dim effect As DragDropEffects = EffectFor(e.Data, target, e.AllowedEffect)
        Dim payload As DragPayload = GetPayload(e.Data)
        ' A library payload dropped back into its own folder can only reorder it, which a sorted
        ' folder cannot do, so the drop is refused there.
        If payload IsNot Nothing AndAlso target IsNot Nothing AndAlso target.Id = payload.SourceFolderId AndAlso
           payload.Apps.Count = 0 AndAlso Not IsManualOrder(target) Then effect = DragDropEffects.None
        e.Effect = effect
    End Sub

    Private Sub List_DragDrop(sender As Object, e As DragEventArgs)
        Dim overRow As ListViewItem = Nothing
        Dim target As LibraryFolder = ListDropTarget(e, overRow)
        If target Is Nothing Then Return

        ' The position of the drop when it came on a row: on the top half of a
        ' row, directly before that row; on its bottom half in the Details view,
        ' directly after it. Dropped on the list but not on a row, the item goes
        ' to the end.
        Dim before As LayoutEntry? = Nothing
        ' With rows 0 to 4 in Details view, a drop on the lower half of row 2 lands before row 3,
        ' and on the lower half of row 4 at the end, since index 5 has no row. In Large Icons and
        ' Tiles, the drop always lands before the hovered row.
        If overRow IsNot Nothing Then
            Dim clientPoint As Point = _list.PointToClient(New Point(e.X, e.Y))
            Dim lower As Boolean = (clientPoint.Y > overRow.Bounds.Top + overRow.Bounds.Height \ 2)
            Dim following As Integer = overRow.Index + If(lower AndAlso _list.View = View.Details, 1, 0)
            If following < _list.Items.Count Then before = CType(_list.Items(following).Tag, Row).Entry
        End If

        ' Reordering in place is allowed when the drop hit a row or the target is the shown
        ' folder.
        RunSafe(Sub() DropInto(target, e.Data, before, overRow IsNot Nothing OrElse target.Id = _folderId))
    End Sub

    ''' <summary>
    ''' Handles four sources in turn: catalog apps become new items; a library payload is reordered
    ''' in its own folder or moved to another; dropped files become items; otherwise a dropped link
    ''' becomes one item. Anything unusable returns before MarkChanged, so the library stays
    ''' unchanged.
    ''' </summary>
    Private Sub DropInto(target As LibraryFolder, data As IDataObject, before As LayoutEntry?,
                         Optional reorderInPlace As Boolean = False)
        Dim root As LibraryFolder = LibraryStore.Library.Root
        Dim atRoot As Boolean = (target.Id = root.Id)
        Dim payload As DragPayload = GetPayload(data)
        Dim moved As New List(Of LayoutEntry)()

        If payload IsNot Nothing AndAlso payload.Apps.Count > 0 Then
            Dim items As List(Of LibraryItem) = payload.Apps.Select(Function(a) a.ToLibraryItem()).ToList()
            target.Items.AddRange(items)
            moved.AddRange(items.Select(Function(i) LayoutEntry.ForItem(i.Id)))
        ElseIf payload IsNot Nothing Then
            If payload.SourceFolderId = target.Id Then
                ' Dropped in its own folder: only the order changes, and only in a
                ' folder arranged by hand.
                If Not reorderInPlace OrElse Not IsManualOrder(target) Then Return
                Dim currentLayout As List(Of LayoutEntry) = MenuLayout.EffectiveLayout(target, atRoot)
                ' Dropped past the last row, or before an entry no longer in the layout, the
                ' entries go to the end.
                Dim index As Integer = If(before.HasValue, currentLayout.IndexOf(before.Value), currentLayout.Count)
                If index < 0 Then index = currentLayout.Count
                MenuLayout.MoveEntries(target, payload.Entries, index, atRoot)
                LibraryStore.MarkChanged()
                RebuildTree()
                SelectEntries(payload.Entries)
                Return
            Else
                ' MoveInto refuses a move into the folder itself or one inside it, and then
                ' nothing changes.
                If Not LibraryEditing.MoveInto(target, payload.FolderIds, payload.ItemIds) Then Return
                moved.AddRange(payload.FolderIds.Select(Function(id) LayoutEntry.ForFolder(id)))
                moved.AddRange(payload.ItemIds.Select(Function(id) LayoutEntry.ForItem(id)))
            End If
        ElseIf data.GetDataPresent(DataFormats.FileDrop) Then
            Dim paths() As String = TryCast(data.GetData(DataFormats.FileDrop), String())
            If paths Is Nothing OrElse paths.Length = 0 Then Return
            Cursor = Cursors.WaitCursor
            Try
                Dim items As List(Of LibraryItem) = paths.Select(AddressOf LibraryEditing.ItemFromPath).ToList()
                target.Items.AddRange(items)
                moved.AddRange(items.Select(Function(i) LayoutEntry.ForItem(i.Id)))
            Finally
                Cursor = Cursors.Default
            End Try
        Else
            ' GetDroppedUrl may give Nothing; ItemFromUrl returning Nothing leaves the library
            ' untouched.
            Dim item As LibraryItem = LibraryEditing.ItemFromUrl(GetDroppedUrl(data), Nothing)
            If item Is Nothing Then Return
            target.Items.Add(item)
            moved.Add(LayoutEntry.ForItem(item.Id))
        End If

        ' Drop at the chosen place when the folder is arranged by hand; dropped on
        ' a folder shown by name, the new entries simply join it.
        If before.HasValue AndAlso IsManualOrder(target) Then
            ' New entries are placed only in a folder arranged by hand; a sorted folder places
            ' them by its sort. A position not found in the layout leaves them where they were
            ' added.
            Dim index As Integer = MenuLayout.EffectiveLayout(target, atRoot).IndexOf(before.Value)
            If index >= 0 Then MenuLayout.MoveEntries(target, moved, index, atRoot)
        End If
        LibraryStore.MarkChanged()
        RebuildTree()
        ' Entries are selected only when the target is the shown folder, since other folders' rows
        ' are not in the list.
        If target.Id = _folderId Then SelectEntries(moved)
    End Sub

End Class
