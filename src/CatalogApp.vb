''' <summary>
''' <para>A launchable program found inside a program-group folder.</para>
''' </summary>
Public Class CatalogApp

    ''' <summary>
    ''' <para>Display name: the shortcut name, or the file name without its extension.</para>
    ''' </summary>
    Public Property Name As String = ""

    ''' <summary>
    ''' <para>Stable disambiguator: <c>start:</c> and the path relative to the Start menu, or <c>store:</c> and the app id.</para>
    ''' </summary>
    Public Property Key As String = ""

    ''' <summary>
    ''' <para>The launch target: the full path of the shortcut, or the store app's AUMID.</para>
    ''' </summary>
    Public Property Target As String = ""

    ''' <summary>
    ''' <para>Whether this is a Microsoft Store app (launched through <c>shell:AppsFolder</c>).</para>
    ''' </summary>
    Public Property IsStoreApp As Boolean

    ''' <summary>
    ''' <para>Icon source for this app.</para>
    ''' </summary>
    Public ReadOnly Property Icon As IconSource
        Get
            ' Store targets are shell:AppsFolder names, not files, so they need ForStoreApp. A new
            ' IconSource is built on every read.
            If Not IsStoreApp Then Return IconSource.ForPath(Target, StockIcon.Apps)
            Return IconSource.ForStoreApp(Target)
        End Get
    End Property

    ''' <summary>
    ''' <para>Converts this app to the normalized library item used by launch handlers.</para>
    ''' </summary>
    Public Function ToLibraryItem() As LibraryItem
        ' Kind is decided only by IsStoreApp. Key, FolderPath and IsApp are not carried into the
        ' library item.
        Return New LibraryItem With {.Name = Name,
                                     .Path = Target,
                                     .Kind = If(IsStoreApp, ItemKind.StoreApp, ItemKind.Application)}
    End Function

    ''' <summary>
    ''' <para>The folder this app was indexed from.</para>
    ''' </summary>
    Public Property FolderPath As String = ""

    ''' <summary>
    ''' <para><c>True</c> for a launchable application, <c>False</c> for a document or webpage.</para>
    ''' </summary>
    Public Property IsApp As Boolean = True

End Class
