''' <summary>
''' One thing a context menu can act on, whatever view it was opened from. A stored item, a
''' stored folder, a built-in catalog app or a bare path all reduce to the same small set of
''' facts: what the thing is and where it lives.
''' </summary>
Public Class MenuTarget
    ''' <summary>
    ''' Only the property that matches Kind is set; the others keep their defaults.
    ''' </summary>
    Public Property Kind As TargetKind
    ''' <summary>The stored item, when <see cref="Kind"/> is <c>LibraryItem</c>.</summary>
    Public Property Item As LibraryItem
    ''' <summary>The stored folder, when <see cref="Kind"/> is <c>LibraryFolder</c>.</summary>
    Public Property Folder As LibraryFolder
    ''' <summary>The catalog app, when <see cref="Kind"/> is <c>CatalogApp</c>.</summary>
    Public Property App As CatalogApp
    ''' <summary>The path, when <see cref="Kind"/> is <c>FileEntry</c>.</summary>
    Public Property Path As String = ""
    ''' <summary>Whether <see cref="Path"/> is a directory, when <see cref="Kind"/> is
    ''' <c>FileEntry</c>.</summary>
    Public Property IsDirectory As Boolean

    Public Shared Function ForItem(item As LibraryItem) As MenuTarget
        Return New MenuTarget() With {.Kind = TargetKind.LibraryItem, .Item = item}
    End Function

    Public Shared Function ForFolder(folder As LibraryFolder) As MenuTarget
        Return New MenuTarget() With {.Kind = TargetKind.LibraryFolder, .Folder = folder}
    End Function

    Public Shared Function ForApp(app As CatalogApp) As MenuTarget
        Return New MenuTarget() With {.Kind = TargetKind.CatalogApp, .App = app}
    End Function

    Public Shared Function ForEntry(path As String, isDirectory As Boolean) As MenuTarget
        Return New MenuTarget() With {.Kind = TargetKind.FileEntry, .Path = path, .IsDirectory = isDirectory}
    End Function

    ''' <summary>
    ''' The file-system path this target resolves to, or Nothing when it has none: a stored item
    ''' that is not a file-system item, a store app, or a stored folder.
    ''' </summary>
    Public Function FileSystemPath() As String
        Select Case Kind
            Case TargetKind.LibraryItem
                ' Stored items that are not file-system items have no path. Paths that do exist
                ' are expanded before use.
                Return If(Item.IsFileSystemItem, SafeIO.ExpandPath(Item.Path), Nothing)
            Case TargetKind.CatalogApp
                ' Store apps have no file-system path. Other apps return Target exactly as stored,
                ' without expansion.
                Return If(App.IsStoreApp, Nothing, App.Target)
            Case TargetKind.FileEntry
                Return Path
            Case Else
                ' A stored folder has no path.
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Whether "Run as administrator" fits: only a file (not a directory or a folder item)
    ''' whose extension is one of the executable kinds worth elevating.
    ''' </summary>
    Public Function CanRunAsAdministrator() As Boolean
        Dim file As String = FileSystemPath()
        ' IsDirectory is set only for FileEntry targets; for every other kind it is False.
        If file Is Nothing OrElse IsDirectory Then Return False
        ' A stored folder item can still resolve to a path, so it is ruled out by its kind.
        If Kind = TargetKind.LibraryItem AndAlso Item.Kind = ItemKind.Folder Then Return False
        ' The match ignores case and includes the dot. A name with no extension gives "", which
        ' never matches.
        Return ElevatableExtensions.Contains(IO.Path.GetExtension(file))
    End Function

    ''' <summary>Executable content worth running elevated.</summary>
    Private Shared ReadOnly ElevatableExtensions As HashSet(Of String) = New HashSet(Of String)(
        {".exe", ".lnk", ".bat", ".cmd", ".msc", ".msi", ".ps1", ".com", ".cpl"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>The name this target shows in dialogs: the item, folder or app name, or the
    ''' name for a bare path.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            Select Case Kind
                Case TargetKind.LibraryItem
                    Return Item.DisplayName
                Case TargetKind.LibraryFolder
                    Return Folder.Name
                Case TargetKind.CatalogApp
                    Return App.Name
                Case Else
                    Return SafeIO.NameForPath(Path)
            End Select
        End Get
    End Property

    ''' <summary>This target as a <see cref="LibraryItem"/>: a copy of a stored item, the
    ''' app's own item for a built-in app, a path-derived item for a bare path.
    ''' Nothing for a stored folder.</summary>
    Public Function ToLibraryItem() As LibraryItem
        Select Case Kind
            Case TargetKind.LibraryItem
                Return Item.Clone()
            Case TargetKind.CatalogApp
                Return App.ToLibraryItem()
            Case TargetKind.FileEntry
                Return LibraryEditing.ItemFromPath(Path)
            Case Else
                ' Stored folders give Nothing, so callers must check the result.
                Return Nothing
        End Select
    End Function

End Class
