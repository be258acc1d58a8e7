Imports System.IO

''' <summary>
''' Identifies the type of target a toolbar button launches.
''' </summary>
Public Enum TargetKind
    ''' <summary>A tray app, stored with <c>kind: "item"</c> in AppsLibrary.json. Extracts and opens the embedded EXE.</summary>
    LibraryItem

    ''' <summary>A tray folder, stored with <c>kind: "folder"</c> in AppsLibrary.json.</summary>
    LibraryFolder

    ''' <summary>An embedded app catalog, stored in Catalog/catalog.json and included with LaunchFromSystray.vbapp.</summary>
    CatalogApp

    ''' <summary>A real file or system path, stored with <c>kind: "file"</c> in AppsLibrary.json.</summary>
    FileEntry

End Enum

''' <summary>
''' Identifies the launch behavior for a managed library item.
''' This is stored in ManagedItem.json and is separate from TargetKind.
''' </summary>
Public Enum ItemKind
    ''' <summary>An application launched from Library\Items.</summary>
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
''' Identifies the stored record role in AppsLibrary.json or UserMenus.json.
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
''' Controls where the LaunchFromSystray is placed when it runs.
''' </summary>
Public Enum RunLocation
    ''' <summary>Show only a Notification Area icon.</summary>
    NotificationArea

    ''' <summary>Show only a Taskbar toolbar.</summary>
    Taskbar

    ''' <summary>Show both a Notification Area icon and a Taskbar toolbar.</summary>
    Both

End Enum

''' <summary>
''' Controls which action a left click triggers on the Notification Area icon.
''' </summary>
Public Enum TrayClickAction
    ''' <summary>Left click shows the context menu.</summary>
    ShowMenu

    ''' <summary>Left click opens Library Manager when available, otherwise settings.</summary>
    OpenManager

End Enum

''' <summary>
''' Controls how menu entries are ordered before display.
''' </summary>
Public Enum MenuSort
    ''' <summary>Use each entry's default stored order.</summary>
    UseDefault

    ''' <summary>Use manual Layout.json order.</summary>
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
