Imports System.IO

''' <summary>
''' Identifies the type of target a menu entry launches.
''' </summary>
Public Enum TargetKind
    ''' <summary>An item of the menu, stored under Items in the library's registry slot.</summary>
    LibraryItem

    ''' <summary>A folder of the menu, stored under Folders in the library's registry slot.</summary>
    LibraryFolder

    ''' <summary>An installed app from the app catalog, which is scanned and not stored.</summary>
    CatalogApp

    ''' <summary>A real file or folder on disk, listed from a linked folder.</summary>
    FileEntry

End Enum

''' <summary>
''' Identifies the launch behavior for a managed library item.
''' This is stored as the item's Kind value and is separate from TargetKind.
''' </summary>
Public Enum ItemKind
    ''' <summary>An application, launched from its path.</summary>
    Application

    ''' <summary>A document file or direct file path launched through the default Windows handler.</summary>
    File

    ''' <summary>A folder path opened in File Explorer.</summary>
    Folder

    ''' <summary>A Microsoft Store app launched through its AppUserModelID.</summary>
    StoreApp

    ''' <summary>A web URL launched through the default browser.</summary>
    WebLink

End Enum

''' <summary>
''' Identifies the kind of an entry in a folder's stored Layout.
''' </summary>
Public Enum LayoutKind
    ''' <summary>The record is a folder entry.</summary>
    Folder

    ''' <summary>The record is an item entry.</summary>
    Item

    ''' <summary>The record is a separator entry.</summary>
    Separator

    ''' <summary>The record is a generated installed-apps placeholder.</summary>
    InstalledApps

End Enum

''' <summary>
''' Controls where the app shows itself when it runs.
''' </summary>
Public Enum RunLocation
    ''' <summary>Show only a Notification Area icon.</summary>
    NotificationArea

    ''' <summary>Show only a taskbar button.</summary>
    Taskbar

    ''' <summary>Show both a Notification Area icon and a taskbar button.</summary>
    Both

End Enum

''' <summary>
''' Controls which action a left click triggers on the Notification Area icon.
''' </summary>
Public Enum TrayClickAction
    ''' <summary>Left click shows the context menu.</summary>
    ShowMenu

    ''' <summary>Left click opens Manage Menu.</summary>
    OpenManager

End Enum

''' <summary>
''' Controls how menu entries are ordered before display.
''' </summary>
Public Enum MenuSort
    ''' <summary>Use the order chosen as the default in Settings.</summary>
    UseDefault

    ''' <summary>Use the folder's Layout, arranged by hand.</summary>
    Manual

    ''' <summary>Sort by entry name with folders first.</summary>
    NameFoldersFirst

    ''' <summary>Sort by entry name without moving folders first.</summary>
    Name

End Enum

''' <summary>
''' Controls where the folder search box is placed in generated menus.
''' </summary>
Public Enum SearchPosition
    ''' <summary>Place the search box above folder content.</summary>
    Top

    ''' <summary>Place the search box below folder content.</summary>
    Bottom

End Enum

''' <summary>
''' Controls where system folders are placed in generated menus.
''' </summary>
Public Enum SystemFoldersPlacement
    ''' <summary>Place system folders in a nested submenu.</summary>
    Submenu

    ''' <summary>Place system folders at the current menu level.</summary>
    Inline

End Enum

''' <summary>
''' Identifies Windows system folders that can appear in generated menus.
''' </summary>
Public Enum SystemFolder
    ''' <summary>Open the user's home folder.</summary>
    Home

    ''' <summary>Open the Desktop folder.</summary>
    Desktop

    ''' <summary>Open the Documents folder.</summary>
    Documents

    ''' <summary>Open the Downloads folder.</summary>
    Downloads

    ''' <summary>Open the Music folder.</summary>
    Music

    ''' <summary>Open the Pictures folder.</summary>
    Pictures

    ''' <summary>Open the Videos folder.</summary>
    Videos

    ''' <summary>Open the personal OneDrive folder.</summary>
    OneDrive

    ''' <summary>Open the OneDrive work or school folder.</summary>
    OneDriveWork

    ''' <summary>Open the This PC shell location.</summary>
    ThisPC

    ''' <summary>Open the Control Panel shell location.</summary>
    ControlPanel

    ''' <summary>Open the Administrative Tools shell location.</summary>
    AdminTools

    ''' <summary>Open the Windows Settings app.</summary>
    WindowsSettings

    ''' <summary>Open the Recycle Bin shell location.</summary>
    RecycleBin

End Enum

''' <summary>
''' Identifies whether a path used by the tool currently exists, is missing, or cannot be checked.
''' </summary>
Public Enum PathState
    ''' <summary>The path exists on disk.</summary>
    Exists

    ''' <summary>The path is expected but not currently present on disk.</summary>
    Missing

    ''' <summary>The path cannot be checked reliably at this time.</summary>
    Unavailable

End Enum
