' Builds a tabbed settings dialog that reads the stored application settings into its controls and
' writes them back. The constructor first creates the field controls. The page builders then fill
' combo box items, attach tooltips and enable handlers, and lay the controls out in groups. Only
' after that does LoadValues select values, because a combo box index can only point at items
' already added. Save maps each control back to a setting, using parallel arrays and lists to turn
' list positions into stored values, and then raises one change notification.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' The Settings window: tabbed pages of related options. OK saves and
''' closes, Cancel discards, Apply saves and stays open.
''' </summary>
Public Class SettingsForm

    ''' <summary>
    ''' Maps each folder from UserFolders.All to the check box FoldersPage made for it. LoadValues
    ''' walks it to tick boxes from Settings.SystemFolders, Save walks it to rebuild that list, and
    ''' the column builders look boxes up in it by folder.
    ''' </summary>
    Private ReadOnly _placeBoxes As New Dictionary(Of SystemFolder, CheckBox)
    ''' <summary>
    ''' Parallel to the items of _hotKeyKey: GeneralPage fills both in one order, so a combo index
    ''' is also an index here. It holds A to Z, 0 to 9, F1 to F12 and Space in that order, so index
    ''' 0 is the A key, which LoadValues falls back to when the stored key is not in the list.
    ''' </summary>
    Private ReadOnly _keyChoices As New List(Of Keys)

    ' Which arrangement each choice in these menus stands for.
    Private Shared ReadOnly GroupingChoices() As InstalledAppsGrouping =
        {InstalledAppsGrouping.Simple, InstalledAppsGrouping.StartMenuFolders, InstalledAppsGrouping.Alphabetical,
         InstalledAppsGrouping.ByFirstLetter}
    ''' <summary>
    ''' Each entry pairs the text shown in _hotKeyModifiers with the number stored in
    ''' Settings.HotKeyModifiers. The menu items are added in this order, so combo index i is entry
    ''' i. GroupingChoices above plays the same role for _grouping and must stay in the order of
    ''' that menu's texts. A stored number not in this table loads as the first entry, Ctrl+Alt, and
    ''' is saved back as 3.
    ''' </summary>
    Private Shared ReadOnly ModifierChoices() As (Text As String, Modifiers As Integer) =
        {("Ctrl+Alt", 3),
         ("Ctrl+Shift", 6),
         ("Alt+Shift", 5),
         ("Ctrl+Alt+Shift", 7),
         ("Windows+Alt", 9),
         ("Windows+Shift", 12),
         ("Ctrl+Windows", 10)}

    ''' <summary>Shows text when the mouse hovers over or rests on the
    ''' control, and as its accessibility description.</summary>
    Private Sub Tip(ByVal c As Control, ByVal text As String, Optional ByVal accessibleName As String = Nothing)
        ' _tips is one ToolTip shared by the whole form; the same text also becomes the accessible
        ' description, so assistive tools get what the tooltip says.
        _tips.SetToolTip(c, text)
        c.AccessibleDescription = text
        ' Combo boxes have no caption of their own, so they are given a name here; passing Nothing
        ' leaves the control's existing AccessibleName as it is.
        If accessibleName IsNot Nothing Then c.AccessibleName = accessibleName
    End Sub

    ''' <summary>A label whose mnemonic moves the focus to the control
    ''' placed after it.</summary>
    Private Shared Function FieldLabel(ByVal text As String) As Label
        ' A label can't take focus, so Alt plus the letter after & moves focus to the next control
        ' in tab order; that is why each label is added just before its field in a Row.
        Return New Label With {.Text = text, .AutoSize = True, .UseMnemonic = True}
    End Function

    Public Sub New()
        ' Every field control is created before any page builder runs, because the builders add
        ' items, handlers and tooltips to these fields and place them in groups.
        _startup = New CheckBox() With {.Text = $"&Start {AppInfo.ProductName} when I sign in to Windows", .AutoSize = True}
        _inTray = New RadioButton() With {.Text = "The system &tray (notification area)", .AutoSize = True}
        _inTaskbar = New RadioButton() With {.Text = "The tas&kbar", .AutoSize = True}
        _inBoth = New RadioButton() With {.Text = "B&oth", .AutoSize = True}
        _clickMenu = New RadioButton() With {.Text = "Opens the &menu", .AutoSize = True}
        _clickManager = New RadioButton() With {.Text = "Opens Ma&nage Menu", .AutoSize = True}
        _onClose = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        _hotKey = New CheckBox() With {.Text = "Open the menu &with", .AutoSize = True}
        _hotKeyModifiers = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
        _hotKeyKey = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
        _notifications = New CheckBox() With {.Text = "Show noti&fications", .AutoSize = True}
        _appearance = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        _autoUpdates = New CheckBox() With {.Text = "Check for &updates automatically", .AutoSize = True}
        _icons = New CheckBox() With {.Text = "Show &icons", .AutoSize = True}
        _iconSize = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
        _sort = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
        _search = New CheckBox() With {.Text = "Show a &search box", .AutoSize = True}
        _searchAsYouType = New CheckBox() With {.Text = "Search as I &type in the menu, even when the box is hidden", .AutoSize = True}
        _searchAt = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
        _showHiddenFiles = New CheckBox() With {.Text = "Show &hidden files and folders", .AutoSize = True}
        _foldersFirst = New CheckBox() With {.Text = "List &folders before files", .AutoSize = True}
        _placement = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        _grouping = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        _store = New CheckBox() With {.Text = "Include &Microsoft Store apps", .AutoSize = True}
        _suggestNewApps = New CheckBox() With {.Text = "&Suggest adding apps to the menu when they’re installed", .AutoSize = True}
        _placesAt = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
        _placesContents = New CheckBox() With {.Text = "Show folders' contents as s&ubmenus", .AutoSize = True}
        _appCount = New Label With {.AutoSize = True, .Margin = New Padding(0, 8, 0, 0)}
        ' DialogResult.None keeps Apply from closing the dialog; its click only saves.
        _apply = DialogKit.NewButton("&Apply", DialogResult.None)

        ' Layout is suspended while the whole control tree is built, so the autosizing panels are
        ' measured at ResumeLayout rather than after every added control.
        SuspendLayout()
        ' Sizes and margins in this class are written for 96 DPI; with Dpi scaling they grow on
        ' screens set to a higher DPI.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = $"{AppInfo.ProductName} Settings"
        Icon = AppInfo.AppIcon()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        HelpButton = True
        StartPosition = FormStartPosition.CenterScreen
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(12)
        ' The Load event fires inside MyBase.OnLoad at the end of the OnLoad override, so the
        ' theme is applied after the tabs have been sized.
        AddHandler Load, Sub() Theme.Apply(Me)

        ' The starting size is only a placeholder; OnLoad replaces it with one measured from the
        ' pages.
        _tabs = New TabControl With {.Dock = DockStyle.Fill, .Size = New Size(560, 470)}
        ' The order of these pages fixes the indices HelpForTab switches on: General 0, Menu 1,
        ' Installed Apps 2, Folders 3, Backup 4.
        With _tabs.TabPages
            .Add(GeneralPage())
            .Add(MenuPage())
            .Add(InstalledAppsPage())
            .Add(FoldersPage())
            .Add(BackupPage())
        End With

        Dim ok = DialogKit.NewButton("OK", DialogResult.OK)
        Dim cancel = DialogKit.NewButton("Cancel", DialogResult.Cancel)
        Dim table As New TableLayoutPanel() With {.ColumnCount = 1, .RowCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
        table.Controls.Add(_tabs, 0, 0)
        ' OK and Cancel carry DialogResult values too, and AcceptButton and CancelButton make
        ' Enter and Esc act like them.
        table.Controls.Add(DialogKit.ButtonRow(New Button() {ok, cancel, _apply}), 0, 1)
        Controls.Add(table)
        AcceptButton = ok
        CancelButton = cancel

        ' Values are loaded only after every page builder has filled its combo boxes, since a
        ' SelectedIndex can only point at an item already added.
        LoadValues()
        ' Save returns True on every path, so OK closes after each save.
        AddHandler ok.Click, Sub() If Save() Then Close()
        AddHandler cancel.Click, Sub() Close()
        AddHandler _apply.Click, Sub() Save()
        ' Scanned is a shared event, so this subscription keeps a reference to the form until
        ' OnFormClosed removes it; each finished scan refreshes the count on the Installed Apps
        ' page.
        AddHandler AppCatalog.Scanned, AddressOf UpdateAppCount
        ResumeLayout()
    End Sub

    ''' <summary>Help opens the knowledge base article for the page in front.</summary>
    Protected Overrides Sub OnHelpRequested(ByVal hevent As HelpEventArgs)
        ' Marking the request handled stops the form's default help handling, so F1 and the
        ' title-bar button both open the help for the page in front.
        hevent.Handled = True
        Launcher.OpenUrl(HelpForTab())
    End Sub

    Protected Overrides Sub OnHelpButtonClicked(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling the event keeps the form from switching to the question-mark help cursor and
        ' opens the page's help at once instead.
        e.Cancel = True
        Launcher.OpenUrl(HelpForTab())
    End Sub

    Private Function HelpForTab() As String
        ' The cases follow the order in which the constructor adds the pages; any other index,
        ' including -1 when no tab is selected, falls back to the general help address.
        Select Case _tabs.SelectedIndex
            Case 0 : Return "https://wellatec.com/kb/launch-from-systray/system-tray-and-taskbar/"
            Case 1 : Return "https://wellatec.com/kb/launch-from-systray/organize-your-menu/"
            Case 2 : Return "https://wellatec.com/kb/launch-from-systray/installed-apps/"
            Case 3 : Return "https://wellatec.com/kb/launch-from-systray/folders-and-folder-links/"
            Case 4 : Return "https://wellatec.com/kb/launch-from-systray/backup-and-restore/"
            Case Else : Return "https://wellatec.com/kb/launch-from-systray/"
        End Select
    End Function

    ''' <summary>Sizes the tabs so the pages fit: the tallest page decides
    ''' the height, the widest the width, up to what the screen has room for.</summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim largestPage = Size.Empty
        For Each p As TabPage In _tabs.TabPages
            ' Each page's only control is its scrolling panel, and GetPreferredSize(Size.Empty)
            ' asks for the size its groups need unconstrained; the page padding is added because
            ' the panel sits inside it.
            Dim s = p.Controls(0).GetPreferredSize(Size.Empty)
            largestPage = New Size(Math.Max(largestPage.Width, s.Width + p.Padding.Horizontal),
                                Math.Max(largestPage.Height, s.Height + p.Padding.Vertical))
        Next
        ' The tab strip and border take up the difference between the tab control's outer size and
        ' the area its pages are shown in.
        Dim chrome = _tabs.Size - _tabs.DisplayRectangle.Size
        ' The working area is taken from the screen under the mouse pointer and leaves out
        ' taskbars.
        Dim area = Screen.FromPoint(Cursor.Position).WorkingArea
        ' The limit leaves room for the parts of the form around the tabs plus 40 pixels. Example:
        ' a 1920 by 1040 working area, with a form 40 wider and 70 taller than its tabs, gives a
        ' limit of 1840 by 930.
        Dim limit = New Size(area.Width - (Width - _tabs.Width) - 40,
                             area.Height - (Height - _tabs.Height) - 40)
        ' The width also leaves room for a vertical scroll bar. Example: a widest page of 540 with
        ' 8 of chrome and a 17-pixel bar gives 565, under the limit; a page taller than the limit
        ' is cut to it and its panel scrolls.
        _tabs.Size = New Size(Math.Min(largestPage.Width + chrome.Width + SystemInformation.VerticalScrollBarWidth,
                                       limit.Width),
                              Math.Min(largestPage.Height + chrome.Height, limit.Height))
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>Stops following changes to the installed apps.</summary>
    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' Without this the shared event would keep calling UpdateAppCount on a closed form whose
        ' label has been disposed.
        RemoveHandler AppCatalog.Scanned, AddressOf UpdateAppCount
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>A titled group of controls stacked top to bottom.</summary>
    Private Shared Function Group(ByVal title As String, ByVal ParamArray controls() As Control) As GroupBox
        ' Docked to the top so the group fills its container's width; Page clears this dock for
        ' the groups it stacks and gives them a minimum width instead.
        Dim box As New GroupBox() With {.Text = title, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top, .Padding = New Padding(10, 6, 10, 8), .Margin = New Padding(0, 0, 0, 8)}
        ' With WrapContents off the controls stay in a single column however many there are, and
        ' autosizing lets the group grow to fit them.
        Dim panel As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True,
            .Dock = DockStyle.Fill, .WrapContents = False}
        panel.Controls.AddRange(controls)
        box.Controls.Add(panel)
        Return box
    End Function

    ''' <summary>Controls placed side by side in a row whose labels line up.</summary>
    Private Shared Function Row(ByVal ParamArray controls() As Control) As FlowLayoutPanel
        Dim r As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        For Each c As Control In controls
            ' A top margin of 6 lowers a label's text to line up with the combo box or check box
            ' beside it; other controls keep their margins.
            If TypeOf c Is Label Then c.Margin = New Padding(0, 6, 6, 0)
        Next
        r.Controls.AddRange(controls)
        Return r
    End Function

    ''' <summary>A passage of secondary text under a group.</summary>
    Private Shared Function Note(ByVal text As String) As Label
        ' A MaximumSize of 500 by 0 wraps the text at 500 pixels and leaves the height free to
        ' grow with the lines.
        Return New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(500, 0),
                               .ForeColor = SystemColors.GrayText, .Margin = New Padding(0, 2, 0, 4)}
    End Function

    ''' <summary>A settings page: a scrollable column of groups.</summary>
    Private Shared Function Page(ByVal title As String, ByVal ParamArray groups() As Control) As TabPage
        Dim tab As New TabPage(title) With {.Padding = New Padding(10), .UseVisualStyleBackColor = True}
        ' AutoScroll lets a page taller than the size OnLoad allows scroll; OnLoad reads this
        ' panel back as the page's first control.
        Dim panel As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
        For Each g As Control In groups
            ' A docked control ignores FlowLayoutPanel placement, so the Top dock set by Group is
            ' cleared; the 520 minimum width keeps every group on a page the same width.
            g.Dock = DockStyle.None
            g.MinimumSize = New Size(520, 0)
            panel.Controls.Add(g)
        Next
        tab.Controls.Add(panel)
        Return tab
    End Function

    Private Function GeneralPage() As TabPage
        ' Item order matches the numeric values of Settings.OnClose: LoadValues uses CInt of the
        ' setting as the index, and Save casts the index back.
        _onClose.Items.AddRange(New Object() {"Ask me", "Keep running in the system tray", "Close and quit"})
        For Each m In ModifierChoices : _hotKeyModifiers.Items.Add(m.Text) : Next
        ' A to Z, D0 to D9 and F1 to F12 are consecutive values in the Keys enumeration, so each
        ' loop adds every key of its range.
        For k As Keys = Keys.A To Keys.Z : _keyChoices.Add(k) : Next
        For k As Keys = Keys.D0 To Keys.D9 : _keyChoices.Add(k) : Next
        For k As Keys = Keys.F1 To Keys.F12 : _keyChoices.Add(k) : Next
        _keyChoices.Add(Keys.Space)
        ' Names come from AppController.KeyName in the same order as _keyChoices, keeping the menu
        ' and the list parallel.
        For Each k In _keyChoices : _hotKeyKey.Items.Add(AppController.KeyName(k)) : Next
        _appearance.Items.AddRange(New Object() {"Use the Windows setting", "Light", "Dark"})
        AddHandler _hotKey.CheckedChanged,
            Sub()
                _hotKeyModifiers.Enabled = _hotKey.Checked
                _hotKeyKey.Enabled = _hotKey.Checked
            End Sub

        Tip(_startup, $"Starts {AppInfo.ProductName} in the background each time you sign in, so the menu is ready when you need it.")
        Tip(_inTray, "Shows an icon in the notification area, next to the clock. Click it to open the menu.")
        Tip(_inTaskbar, "Shows a button on the taskbar. Click it to open the menu; right-click it for Manage Menu, Settings and Exit.")
        Tip(_inBoth, "Shows both the notification area icon and the taskbar button.")
        Tip(_clickMenu, "Clicking the icon opens your menu of apps, files and folders.")
        Tip(_clickManager, "Clicking the icon opens Manage Menu, where you change the menu.")
        Tip(_onClose, $"What happens when you close a {AppInfo.ProductName} window: ask each time, keep running in the system tray, or quit.", "When I close a window")
        Tip(_hotKey, "Opens the menu from any app with a key combination.")
        Tip(_hotKeyModifiers, "The keys you hold down for the shortcut.", "Shortcut keys to hold")
        Tip(_hotKeyKey, "The key you press while holding them.", "Shortcut key")
        Tip(_notifications, "Windows notifications tell you when something in the menu can’t be opened, and offer to fix it.")
        Tip(_autoUpdates, $"Once a day, {AppInfo.ProductName} looks for a newer version on wellatec.com and tells you about it. Nothing is installed unless you choose Install.")
        ' DialogResult.None lets checking for updates leave Settings open.
        Dim checkNow = DialogKit.NewButton("&Check Now", DialogResult.None)
        AddHandler checkNow.Click, Sub() UpdateUi.CheckNow(Me)
        Tip(checkNow, "Looks for a newer version now.")
        Tip(_appearance, "Light or dark windows and menus. ""Use the Windows setting"" follows the mode chosen in Windows.", "Appearance")

        ' Version.ToString(3) in the Updates group shows three parts of the version, leaving the
        ' revision out.
        Return Page("General",
            Group("Startup", _startup),
            Group("Show the app in", _inTray, _inTaskbar, _inBoth),
            Group("Clicking the system tray icon", _clickMenu, _clickManager,
                Note("Right-clicking it always shows Manage Menu, Settings and Exit.")),
            Group("When I close a window", Row(_onClose)),
            Group("Keyboard shortcut", Row(_hotKey, _hotKeyModifiers, New Label() With {.Text = "+", .AutoSize = True}, _hotKeyKey)),
            Group("Notifications and appearance", _notifications,
                Row(FieldLabel("A&ppearance:"), _appearance), Note("A change of appearance applies the next time the app starts.")),
            Group("Updates", _autoUpdates,
                Row(checkNow, New Label() With {.Text = $"You have version {UpdateService.CurrentVersion.ToString(3)}.",
                              .AutoSize = True, .Margin = New Padding(6, 8, 0, 0)})))
    End Function

    Private Function MenuPage() As TabPage
        ' Index i of this list stands for the i-th size in the 16, 20, 24, 32 table that
        ' LoadValues and Save use, so Medium is 20 pixels.
        _iconSize.Items.AddRange(New Object() {"Small", "Medium", "Large", "Extra large"})
        ' Save stores the index plus one as the MenuSort and LoadValues subtracts one, so the
        ' first item here is stored as 1 and the third as 3.
        _sort.Items.AddRange(New Object() {FolderPropertiesDialog.SortName(MenuSort.Manual),
            FolderPropertiesDialog.SortName(MenuSort.NameFoldersFirst), FolderPropertiesDialog.SortName(MenuSort.Name)})
        _searchAt.Items.AddRange(New Object() {"At the top", "At the bottom"})
        ' Each size or position menu is enabled only while its feature is on. LoadValues also sets
        ' these states directly, because CheckedChanged doesn't fire when loading leaves a box
        ' unchanged.
        AddHandler _icons.CheckedChanged, Sub() _iconSize.Enabled = _icons.Checked
        AddHandler _search.CheckedChanged, Sub() _searchAt.Enabled = _search.Checked

        Tip(_icons, "Shows each app’s, file’s and folder’s icon next to its name.")
        Tip(_iconSize, "How big the icons are in the menu.", "Icon size")
        Tip(_sort, "How folders are ordered unless you choose otherwise for a folder: as you arrange them, or by name.", "Order folders")
        Tip(_search, "Adds a box to the menu: type to find apps, files and folders.")
        Tip(_searchAsYouType, "While the menu is open, just start typing: the search box appears with what you typed, and the menu shows what matches. Ctrl+F goes to the search box at any time.")
        Tip(_searchAt, "Where the search box sits in the menu.", "Search box position")
        Tip(_showHiddenFiles, "In folders shown as submenus, also list the files and folders Windows hides.")
        Tip(_foldersFirst, "In folders shown as submenus, list folders before files.")

        Return Page("Menu",
            Group("Icons", _icons, Row(FieldLabel("Si&ze:"), _iconSize)),
            Group("Order", Row(FieldLabel("&Order folders:"), _sort),
                Note("Each folder can have its own order in Manage Menu, under Properties.")),
            Group("Search", Row(_search, _searchAt), _searchAsYouType,
                Note("Type in the menu to find apps, files and folders, also inside linked folders.")),
            Group("Linked folders", _showHiddenFiles, _foldersFirst),
            Group("Hidden items", Note("Hold Shift while opening the menu to see the items you have hidden.")))
    End Function

    Private Function InstalledAppsPage() As TabPage
        ' Item order must match the numeric values of InstalledAppsPlacement, since LoadValues and
        ' Save use the enum's integer value as the index.
        _placement.Items.AddRange(New Object() {"In an ""All Apps"" submenu", "Directly in the menu", "Don’t show"})
        ' These four texts must stay in the order of GroupingChoices, which maps each index to the
        ' arrangement it stands for.
        _grouping.Items.AddRange(New Object() {"Simple: just the apps, in one list", "As in the Start menu, with its folders",
            "Everything in the Start menu, in one list", "Just the apps, grouped by first letter"})
        Dim refresh = DialogKit.NewButton("Re&fresh Now", DialogResult.None)
        AddHandler refresh.Click,
            Sub()
                ' This text stays until AppCatalog raises Scanned and UpdateAppCount replaces
                ' it.
                _appCount.Text = "Looking for installed apps…"
                AppCatalog.Refresh()
            End Sub
        ' Fills the label before the first Scanned event arrives.
        UpdateAppCount(Nothing, EventArgs.Empty)

        Tip(_placement, "Show installed apps in their own ""All Apps"" submenu, directly in the menu, or not at all.", "Show installed apps")
        Tip(_grouping, "Simple shows each app once, without Start menu folders, uninstallers, readmes and web links. The other choices show the Start menu as it is, or group the apps by first letter.", "Arrange installed apps")
        Tip(_suggestNewApps, "When a new app is installed, a notification offers to add it to your menu.")
        Tip(_store, "Also list apps installed from the Microsoft Store.")
        Tip(refresh, "Looks for installed apps again now. This also happens by itself whenever apps are installed or removed.")

        Return Page("Installed Apps",
            Group("Installed apps in the menu", Row(FieldLabel("Sho&w them:"), _placement), Row(FieldLabel("Arran&ge them:"), _grouping),
                _store, _suggestNewApps, Note("Apps are found the way the Start menu finds them and kept up to date automatically. Hide single apps in Manage Menu, under Installed Apps.")),
            Group("Index", _appCount, refresh))
    End Function

    Private Sub UpdateAppCount(ByVal sender As Object, ByVal e As EventArgs)
        ' The count is taken even before the first scan, but it is only shown once LastScan holds
        ' a real time.
        Dim count = AppCatalog.Root.AllApps().Count()
        ' Date.MinValue marks that no scan has finished yet. Example: a scan finding 1234 apps
        ' shows "1,234 installed apps found." in a culture that groups thousands with commas.
        _appCount.Text = If(AppCatalog.LastScan = Date.MinValue, "Looking for installed apps…",
            $"{count:N0} installed apps found.")
    End Sub

    Private Function FoldersPage() As TabPage
        ' Each folder in UserFolders.All is offered the letter at its own position in this string
        ' as its mnemonic: the first folder tries the first letter, the second the second, and so
        ' on.
        Dim accelerators = "YDOWMPVNKCLTER"
        Dim taken = 0
        For Each folder In UserFolders.All
            Dim label = UserFolders.Label(folder)
            ' The letter is searched for regardless of case, and & goes before its first
            ' occurrence. Example: letter O in a label reading "Tools" gives "T&ools". A label
            ' without the letter gets no mnemonic but still uses up the letter, because taken
            ' advances for every folder.
            Dim at = label.IndexOf(accelerators(taken), StringComparison.OrdinalIgnoreCase)
            Dim checkText = If(at >= 0, label.Insert(at, "&"), label)
            Dim box As CheckBox = New CheckBox() With {.Text = checkText, .AutoSize = True, .Margin = New Padding(3, 3, 24, 3)}
            ' A folder with neither a shell name nor a place on this PC can't be shown, so its box
            ' is disabled.
            If UserFolders.ShellName(folder) Is Nothing AndAlso Not UserFolders.TryGetPlace(folder, Nothing, Nothing) Then
                box.Enabled = False
                Tip(box, $"{label} isn’t set up on this PC.")
            Else
                Tip(box, If(UserFolders.ShellName(folder) Is Nothing, $"Adds {label} to the menu.", $"Adds {label} to the menu. It opens in its own window."))
            End If
            ' Boxes are stored under their folder so Save and LoadValues can map between the boxes
            ' and Settings.SystemFolders.
            _placeBoxes(folder) = box
            taken += 1
        Next
        _placesAt.Items.AddRange(New Object() {"In a ""Folders"" submenu", "Directly in the menu"})
        Tip(_placesAt, "Where the folders you chose appear in the menu.", "Show the folders")
        Tip(_placesContents, "Each folder opens as a submenu of the files and folders in it; clicking the folder itself opens it in File Explorer. Clear it to open them in File Explorer straight away.")

        ' The first nine folders are the user's own, the rest belong to Windows.
        Dim yourFolders = Columns(UserFolders.All.Take(9).Select(Function(f) CType(_placeBoxes(f), Control)).ToArray())
        ' Skip(9) takes every folder after the first nine; both groups lay their boxes out in two
        ' columns.
        Dim windowsFolders = Columns(UserFolders.All.Skip(9).Select(Function(f) CType(_placeBoxes(f), Control)).ToArray())
        Return Page("Folders",
            Group("Your folders", yourFolders),
            Group("Windows", windowsFolders, Note("Administrative Tools shows its tools as a submenu; the others open in their own window.")),
            Group("In the menu", Row(FieldLabel("S&how them:"), _placesAt), _placesContents))
    End Function

    Private Shared Function Columns(ByVal controls() As Control) As TableLayoutPanel
        Dim t As New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 2, .Margin = Padding.Empty}
        ' Rounding up puts the extra control of an odd count in the first column. Example: 9
        ' controls give 5 per column.
        Dim perColumn = (controls.Length + 1) \ 2
        For i As Integer = 0 To controls.Length - 1
            ' i \ perColumn picks the column and i Mod perColumn the row, so each column fills top
            ' to bottom before the next. With 9 controls, 0 to 4 fill column 0 and 5 to 8 fill
            ' rows 0 to 3 of column 1.
            t.Controls.Add(controls(i), i \ perColumn, i Mod perColumn)
        Next
        Return t
    End Function

    Private Function BackupPage() As TabPage
        Dim backUp = DialogKit.NewButton("&Back Up Settings…", DialogResult.None)
        Dim restore = DialogKit.NewButton("&Restore Settings…", DialogResult.None)
        Dim reset = DialogKit.NewButton("R&eset All Settings…", DialogResult.None)
        ' Backing up only writes a file, so the window's values stay as they are.
        AddHandler backUp.Click, Sub() BackupActions.BackUp(Me)
        ' Restore and reset change the stored settings under the open window. The controls are
        ' reloaded when the action returns True, which replaces any unsaved edits in the window.
        AddHandler restore.Click,
            Sub() If BackupActions.Restore(Me) Then LoadValues()
        AddHandler reset.Click,
            Sub() If BackupActions.ResetAll(Me) Then LoadValues()

        Tip(backUp, "Saves your menu, its paths and icons, and these settings to a .reg file in a folder you choose.")
        Tip(restore, "Replaces your menu and settings with the ones in a backup file.")
        Tip(reset, "Removes all your folders, items and settings, as if the app had just been installed.")

        Return Page("Backup",
            Group("Back up and restore", Note($"A backup holds everything {AppInfo.ProductName} saves: your folders, items and their paths, custom icons and these settings. It is a Windows registration file (.reg) you can keep in any folder."),
                Row(backUp, restore)),
            Group("Start over", Note("Removes all your folders, items and settings."), reset))
    End Function

    ''' <summary>
    ''' Copies each stored setting into its control. It runs at construction and again after a
    ''' restore or reset, so it also sets enabled states directly instead of relying on change
    ''' events.
    ''' </summary>
    Private Sub LoadValues()
        _startup.Checked = StartupRegistration.IsEnabled()
        ' Any RunLocation other than Taskbar and Both shows as the tray choice; checking one radio
        ' button clears the others in its group, so one assignment is enough.
        Select Case Settings.RunLocation
            Case RunLocation.Taskbar : _inTaskbar.Checked = True
            Case RunLocation.Both : _inBoth.Checked = True
            Case Else : _inTray.Checked = True
        End Select
        _clickMenu.Checked = (Settings.TrayClick = TrayClickAction.ShowMenu)
        ' Both buttons are set so that exactly one is checked, whatever the stored TrayClick value
        ' is.
        _clickManager.Checked = Not _clickMenu.Checked
        _onClose.SelectedIndex = CInt(Settings.OnClose)
        _hotKey.Checked = Settings.HotKeyEnabled
        ' FindIndex returns -1 for a stored number that isn't in ModifierChoices, and Math.Max
        ' turns it into 0, the first entry; the key and grouping lookups below fall back the same
        ' way.
        Dim modifierIndex = Array.FindIndex(ModifierChoices, Function(m) m.Modifiers = Settings.HotKeyModifiers)
        _hotKeyModifiers.SelectedIndex = Math.Max(0, modifierIndex)
        _hotKeyKey.SelectedIndex = Math.Max(0, _keyChoices.IndexOf(Settings.HotKeyKey))
        _hotKeyModifiers.Enabled = _hotKey.Checked
        _hotKeyKey.Enabled = _hotKey.Checked
        _notifications.Checked = Settings.ShowNotifications
        _autoUpdates.Checked = Settings.AutomaticUpdateChecks
        _appearance.SelectedIndex = CInt(Settings.Appearance)
        _icons.Checked = Settings.ShowMenuIcons
        ' Finds the stored pixel size in the table whose positions match the size menu. Example:
        ' 24 selects index 2, Large, and a value such as 18 that isn't in the table selects Small.
        _iconSize.SelectedIndex = Math.Max(0, Array.IndexOf(New Integer() {16, 20, 24, 32}, Settings.MenuIconSize))
        _iconSize.Enabled = _icons.Checked
        ' The index is one less than the setting's value, the reverse of Save; a stored 2 selects
        ' the second item.
        _sort.SelectedIndex = CInt(Settings.DefaultSort) - 1
        _search.Checked = Settings.ShowSearch
        _searchAsYouType.Checked = Settings.SearchAsYouType
        _searchAt.SelectedIndex = CInt(Settings.SearchAt)
        _searchAt.Enabled = _search.Checked
        _showHiddenFiles.Checked = Settings.LinkedFoldersShowHidden
        _foldersFirst.Checked = Settings.LinkedFoldersFoldersFirst
        _placement.SelectedIndex = CInt(Settings.InstalledApps)
        _grouping.SelectedIndex = Math.Max(0, Array.IndexOf(GroupingChoices, Settings.Grouping))
        _suggestNewApps.Checked = Settings.SuggestNewApps
        Dim placed = Settings.SystemFolders
        For Each place In _placeBoxes
            place.Value.Checked = placed.Contains(place.Key)
        Next
        _placesAt.SelectedIndex = CInt(Settings.SystemFoldersAt)
        _placesContents.Checked = Settings.SystemFoldersShowContents
        _store.Checked = Settings.IncludeStoreApps
    End Sub

    ''' <summary>Writes the choices in the window to the settings.</summary>
    Private Function Save() As Boolean
        ' The Run key is rewritten only when the box disagrees with it.
        If _startup.Checked <> StartupRegistration.IsEnabled() Then StartupRegistration.SetEnabled(_startup.Checked)
        ' With neither Taskbar nor Both checked the tray is stored, the same choice LoadValues
        ' shows for an unknown location.
        Settings.RunLocation = If(_inTaskbar.Checked, RunLocation.Taskbar, If(_inBoth.Checked, RunLocation.Both, RunLocation.NotificationArea))
        Settings.TrayClick = If(_clickManager.Checked, TrayClickAction.OpenManager, TrayClickAction.ShowMenu)
        ' Math.Max(0, …) turns the -1 of a menu with nothing selected into the first choice, so
        ' every cast and array lookup below gets an index of at least 0.
        Settings.OnClose = CType(Math.Max(0, _onClose.SelectedIndex), CloseChoice)
        Settings.HotKeyEnabled = _hotKey.Checked
        ' The selected position indexes the same table the menu was filled from, so the number
        ' stored is the one paired with the text shown.
        Settings.HotKeyModifiers = ModifierChoices(Math.Max(0, _hotKeyModifiers.SelectedIndex)).Modifiers
        Settings.HotKeyKey = _keyChoices(Math.Max(0, _hotKeyKey.SelectedIndex))
        Settings.ShowNotifications = _notifications.Checked
        Settings.AutomaticUpdateChecks = _autoUpdates.Checked
        Dim appearance = Math.Max(0, _appearance.SelectedIndex)
        ' This compares against the old stored value, so it must come before the assignment below;
        ' a change leads to the restart offer at the end.
        Dim appearanceChanged = (appearance <> CInt(Settings.Appearance))
        Settings.Appearance = CType(appearance, AppearanceMode)
        Settings.ShowMenuIcons = _icons.Checked
        ' The reverse of the lookup in LoadValues: index 3, Extra large, stores 32.
        Settings.MenuIconSize = (New Integer() {16, 20, 24, 32})(Math.Max(0, _iconSize.SelectedIndex))
        ' Index plus one, so the first item is stored as 1.
        Settings.DefaultSort = CType(Math.Max(0, _sort.SelectedIndex) + 1, MenuSort)
        Settings.ShowSearch = _search.Checked
        Settings.SearchAsYouType = _searchAsYouType.Checked
        Settings.SearchAt = CType(Math.Max(0, _searchAt.SelectedIndex), SearchPosition)
        Settings.LinkedFoldersShowHidden = _showHiddenFiles.Checked
        Settings.LinkedFoldersFoldersFirst = _foldersFirst.Checked
        Settings.InstalledApps = CType(Math.Max(0, _placement.SelectedIndex), InstalledAppsPlacement)
        Settings.Grouping = GroupingChoices(Math.Max(0, _grouping.SelectedIndex))
        Settings.SuggestNewApps = _suggestNewApps.Checked
        ' A folder that isn't set up on this PC keeps the choice it had.
        Settings.SystemFolders = _placeBoxes.Where(
            Function(p) p.Value.Checked OrElse (Not p.Value.Enabled AndAlso Settings.SystemFolders.Contains(p.Key))) _
            .Select(Function(p) p.Key).ToList()
        ' The folder list above is built by ToList before it is assigned, so the
        ' Settings.SystemFolders read inside its filter is still the old stored list.
        Settings.SystemFoldersAt = CType(Math.Max(0, _placesAt.SelectedIndex), SystemFoldersPlacement)
        Settings.SystemFoldersShowContents = _placesContents.Checked
        ' The index is rebuilt when Store apps are turned on or off.
        Dim storesChanged = (_store.Checked <> Settings.IncludeStoreApps)
        ' storesChanged was read from the old value, which this line overwrites.
        Settings.IncludeStoreApps = _store.Checked
        ' The rescan starts after the new value is stored, so it runs with the new choice.
        If storesChanged Then AppCatalog.Refresh()
        ' One notification after every setting is written, so listeners see the full new set at
        ' once rather than a change at a time.
        Settings.RaiseChanged()
        ' A new appearance applies when the app starts again, so a restart is offered.
        If appearanceChanged AndAlso
           MessageBox.Show(Me, $"The new appearance applies when {AppInfo.ProductName} starts again. Restart it now?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' The null-conditional call does nothing when there is no current controller; by then
            ' the settings are already saved.
            AppController.Current?.Restart("")
        End If
        ' True on every path, which lets OK close the window after saving.
        Return True
    End Function

End Class
