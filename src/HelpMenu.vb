''' <summary>
''' The shared "Help" menu: the knowledge base articles, support and the product page, then
''' About. The item set lives here once so every menu that shows it stays in step.
''' </summary>
Public NotInheritable Class HelpMenu
    ''' <summary>
    ''' The knowledge base topics, in reading order: (display label, article address, tooltip).
    ''' </summary>
    Public Shared ReadOnly Articles() As (String, String, String) = {
        ("&Getting Started", "https://wellatec.com/kb/launch-from-systray/getting-started/", "The basics: the menu, Manage Menu and Settings"),
        ("&Organizing Your Menu", "https://wellatec.com/kb/launch-from-systray/organize-your-menu/", "Folders, separators, names, icons, order and hidden entries"),
        ("&Installed Apps", "https://wellatec.com/kb/launch-from-systray/installed-apps/", "How installed apps are found, grouped and hidden"),
        ("&Folders and Folder Links", "https://wellatec.com/kb/launch-from-systray/folders-and-folder-links/", "Showing a folder’s contents in the menu, or opening it in File Explorer"),
        ("S&earch and Keyboard Shortcuts", "https://wellatec.com/kb/launch-from-systray/search-and-keyboard-shortcuts/", "Finding things in the menu and opening it from the keyboard"),
        ("System &Tray and Taskbar", "https://wellatec.com/kb/launch-from-systray/system-tray-and-taskbar/", "Where the app shows and what clicking it does"),
        ("&Backing Up and Restoring", "https://wellatec.com/kb/launch-from-systray/backup-and-restore/", "Keeping your menu and settings safe, and moving them to another PC"),
        ("A&ccessibility", "https://wellatec.com/kb/launch-from-systray/accessibility/", "Keyboard use, screen readers, high contrast and text size"),
        ("Updates and &New Versions", "https://wellatec.com/kb/launch-from-systray/updates/", "How the app finds, checks and installs new versions"),
        ("T&roubleshooting", "https://wellatec.com/kb/launch-from-systray/troubleshooting/", "What to do when something doesn’t work as expected")
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The menu as separator-led groups: Help Topics, the knowledge base articles, then a
    ''' product group (the product page, support, the log folder and the manual update check).
    ''' Unless <paramref name="includeAbout"/> is off, a final group carries About.
    ''' <paramref name="helpTopicsKeys"/>, when given, is shown as the Help Topics shortcut text.
    ''' </summary>
    Public Shared Function Items(Optional helpTopicsKeys As String = Nothing, Optional includeAbout As Boolean = True) As ToolStripItem()
        ' New items are built on every call because a ToolStripItem belongs to one owner at a
        ' time; each menu needs its own set.
        Dim menuItems As New List(Of ToolStripItem)()

        menuItems.Add(Item("&Help Topics", "https://wellatec.com/kb/launch-from-systray/",
            "Open the Launch From Systray Knowledge Base on wellatec.com", helpTopicsKeys))
        menuItems.Add(New ToolStripSeparator())
        ' Articles are shown in array order. Every access key across the whole menu is distinct
        ' (the non-article items use H, P, S, L, U and A), so a new label needs an unused letter.
        For Each article In Articles
            menuItems.Add(Item(article.Item1, article.Item2, article.Item3))
        Next
        menuItems.Add(New ToolStripSeparator())
        menuItems.Add(Item("&Product Page", "https://wellatec.com/software/windows/launch-from-systray/",
            "Launch From Systray on wellatec.com: what’s new and the latest version"))
        menuItems.Add(Item("Contact &Support", "https://wellatec.com/support/product/launch-from-systray/",
            "Ask Wellatec for help"))

        Dim logFolder As New ToolStripMenuItem("Open the &Log Folder") With {
            .ToolTipText = "The log records problems the app recovered from. Attach it when you contact support."
        }
        AddHandler logFolder.Click, Sub() OpenLogFolder()
        menuItems.Add(logFolder)

        Dim update As New ToolStripMenuItem("Check for &Updates…") With {
            .ToolTipText = "Look for a newer version of Launch From Systray on wellatec.com"
        }
        ' When no form of this app is active, ActiveForm is Nothing, and that is what CheckNow
        ' receives.
        AddHandler update.Click, Sub() UpdateUi.CheckNow(Form.ActiveForm)
        menuItems.Add(update)

        ' Without About, the list ends on the update item with no trailing separator.
        If Not includeAbout Then Return menuItems.ToArray()

        menuItems.Add(New ToolStripSeparator())
        Dim about As New ToolStripMenuItem("&About " & AppInfo.ProductName) With {
            .ToolTipText = "Version, copyright and links"
        }
        ' Does nothing when there is no current controller.
        AddHandler about.Click, Sub() AppController.Current?.ShowAbout()
        menuItems.Add(about)

        Return menuItems.ToArray()
    End Function

    Private Shared Function Item(text As String, url As String, tip As String, Optional keys As String = Nothing) As ToolStripMenuItem
        Dim menuItem As New ToolStripMenuItem(text) With {.ToolTipText = tip}
        ' This is display text only; it does not register any shortcut.
        If keys IsNot Nothing Then menuItem.ShortcutKeyDisplayString = keys
        AddHandler menuItem.Click, Sub() Launcher.OpenUrl(url)
        Return menuItem
    End Function

    Public Shared Sub OpenLogFolder()
        Try
            ' Creating the folder first means there is always something to open, even before
            ' anything has been logged.
            IO.Directory.CreateDirectory(AppLog.Folder)
            If IO.File.Exists(AppLog.FilePath) Then
                Launcher.OpenFileLocation(AppLog.FilePath)
            Else
                Launcher.OpenPath(AppLog.Folder, False)
            End If
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

End Class
