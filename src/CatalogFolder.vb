''' <summary>
''' <para>One folder inside a program-group folder, holding subfolders and launchable apps.
''' This mirrors the real folder layout 1:1; nothing is merged across subtrees.</para>
''' </summary>
Public Class CatalogFolder

    ''' <summary>
    ''' <para>Display name of this folder.</para>
    ''' </summary>
    Public Property Name As String = ""

    ''' <summary>
    ''' <para>Path relative to the catalog root, e.g. <c>"Tools"</c> or <c>"Tools\Sub"</c>.</para>
    ''' </summary>
    Public Property RelativePath As String = ""

    ''' <summary>
    ''' Read-only refers to the list reference; contents are still added and removed in place.
    ''' </summary>
    Public ReadOnly Property Subfolders As New List(Of CatalogFolder)
    Public ReadOnly Property Apps As New List(Of CatalogApp)

    ''' <summary>
    ''' <para>The folder with the given relative path in this subtree, or <c>Nothing</c>.</para>
    ''' </summary>
    Public Function FindFolder(relativePath As String) As CatalogFolder
        ' Compared case-insensitively, like Windows paths. This folder is tested before its
        ' children, and the first depth-first match wins.
        If String.Equals(Me.RelativePath, relativePath, StringComparison.OrdinalIgnoreCase) Then Return Me
        For Each child In Subfolders
            Dim f = child.FindFolder(relativePath)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' <para>Every app in this folder and all of its subfolders.</para>
    ''' </summary>
    Public Iterator Function AllApps() As IEnumerable(Of CatalogApp)
        ' Lazy: this folder's apps come first, then each subfolder in order. Changing Apps or
        ' Subfolders during enumeration makes the List enumerator throw.
        For Each app In Apps
            Yield app
        Next
        For Each subfolder In Subfolders
            For Each app In subfolder.AllApps()
                Yield app
            Next
        Next
    End Function

End Class
