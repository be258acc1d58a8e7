''' <summary>
''' Members are numbered from 0 in order; inserting one shifts the rest.
''' </summary>
Public Enum IconSourceKind
Path
AppsFolder
Extension
Stock
Data
ShellItem
Self
End Enum
