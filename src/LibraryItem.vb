''' <summary>
''' One entry in the model: app, file, folder, URL, ...
''' </summary>
Public Class LibraryItem

    Public Property Id As Guid = Guid.NewGuid()

    ''' <summary>Name discovered for the item.</summary>
    Public Property Name As String = ""

    ''' <summary>Name chosen by the user; shown instead of <see cref="Name"/> when set.</summary>
    Public Property CustomName As String = ""

    Public Property Kind As ItemKind = ItemKind.Application
    ''' <summary>Path or URI of the target, as typed.</summary>
    Public Property Path As String = ""
    ''' <summary>Command-line arguments.</summary>
    Public Property Arguments As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property RunAsAdministrator As Boolean
    ''' <summary>Folders only: browse the contents in the menu.</summary>
    Public Property ShowContents As Boolean
    Public Property Hidden As Boolean
    Public Property IconData As Byte()

    Sub New()
    End Sub

    ''' <summary>What is shown on menus and in edit screens: the custom name
    ''' if set, else the discovered name, else the file path, else a fallback.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' Only the custom name is trimmed; the other names are returned as stored.
            If Not String.IsNullOrWhiteSpace(CustomName) Then Return CustomName.Trim()
            If Not String.IsNullOrWhiteSpace(Name) Then Return Name
            If Not String.IsNullOrWhiteSpace(Path) Then Return Path
            Return "(Untitled)"
        End Get
    End Property

    Public ReadOnly Property BrowsesContents As Boolean
        Get
            ' ShowContents has no effect unless the item is a folder.
            Return Kind = ItemKind.Folder AndAlso ShowContents
        End Get
    End Property

    Public ReadOnly Property IsFileSystemItem As Boolean
        Get
            ' Applications count as file system items together with files and folders.
            Return Kind = ItemKind.Application OrElse Kind = ItemKind.File OrElse Kind = ItemKind.Folder
        End Get
    End Property

    Public Function Clone() As LibraryItem
        ' The copy keeps the same Id, so original and copy cannot both sit in one tree without
        ' lookups by id finding only the first.
        Dim copy = DirectCast(MemberwiseClone(), LibraryItem)
        ' Icon bytes get their own array so edits to the copy's icon leave the original untouched.
        If IconData IsNot Nothing Then copy.IconData = CType(IconData.Clone(), Byte())
        Return copy
    End Function

End Class
