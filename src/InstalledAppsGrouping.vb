''' <summary>
''' Options for how installed apps are grouped, and whether they appear in a submenu, inline, or not
''' at all.
''' </summary>
Public Enum InstalledAppsGrouping
StartMenuFolders
Alphabetical
ByFirstLetter
Simple
End Enum

Public Enum InstalledAppsPlacement
Submenu
Inline
Hidden
End Enum
