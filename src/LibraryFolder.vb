Public Class LibraryFolder
    Public Property Id As Guid = Guid.NewGuid()
    Public Property Name As String = "New Folder"
    Public Property Hidden As Boolean
    Public Property IconData As Byte()
    ''' <summary>Sort of the folder's menu branch.</summary>
    Public Property Sort As MenuSort = MenuSort.UseDefault
    ''' <summary>Order of contents in the menu. Separators,
    ''' subfolders, and items are orderable.</summary>
    Public Property Layout As List(Of LayoutEntry)
    Public ReadOnly Property Subfolders As New List(Of LibraryFolder)
    Public ReadOnly Property Items As New List(Of LibraryItem)

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Layout is not counted, so a folder holding only separators or the installed apps
            ' entry is still empty.
            Return Subfolders.Count = 0 AndAlso Items.Count = 0
        End Get
    End Property

    ''' <summary>Find the folder with the given ID within this tree (top-level node included)</summary>
    Public Function FindFolder(folderId As Guid) As LibraryFolder
        ' The node itself is checked first, so the top folder's own id finds it.
        If Id = folderId Then Return Me
        For Each subfolder In Subfolders
            Dim found = subfolder.FindFolder(folderId)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>The folder that has the folder with the given ID among
    ''' its subfolders, or <c>Nothing</c> if none.</summary>
    Public Function ParentOf(folderId As Guid) As LibraryFolder
        ' Only subfolders are matched, so the top folder's own id gives Nothing.
        For Each subfolder In Subfolders
            If subfolder.Id = folderId Then Return Me
            Dim found = subfolder.ParentOf(folderId)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>The folder whose items contain the item, or <c>Nothing</c> if none.</summary>
    Public Function FolderContainingItem(itemId As Guid) As LibraryFolder
        If Items.Exists(Function(i) i.Id = itemId) Then Return Me
        For Each subfolder In Subfolders
            Dim found = subfolder.FolderContainingItem(itemId)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Public Function FindItem(itemId As Guid) As LibraryItem
        ' Nothing when no folder in the tree holds the item.
        Return FolderContainingItem(itemId)?.Items.Find(Function(i) i.Id = itemId)
    End Function

    ''' <summary>
    ''' A trimmed copy of this folder for the menu: hidden subfolders and
    ''' items are removed unless <paramref name="includeHidden"/> is true,
    ''' removing any subfolder that empties.
    ''' </summary>
    Public Function ForMenu(includeHidden As Boolean, isRoot As Boolean) As LibraryFolder
        ' Items and IconData are shared with the original, not copied; only the Layout list is
        ' new, so reordering the copy leaves the original alone.
        Dim copy As New LibraryFolder With {
            .Id = Id, .Name = Name, .Hidden = Hidden, .IconData = IconData, .Sort = Sort,
            .Layout = If(Layout Is Nothing, Nothing, New List(Of LayoutEntry)(Layout))
        }
        For Each subfolder In Subfolders
            ' A hidden subfolder is dropped with all its contents, even items that are not hidden
            ' themselves.
            If subfolder.Hidden AndAlso Not includeHidden Then Continue For
            Dim trimmed = subfolder.ForMenu(includeHidden, False)
            ' Emptied subfolders are dropped, but the folder being copied is returned even if it
            ' ends up empty.
            If Not trimmed.IsEmpty Then copy.Subfolders.Add(trimmed)
        Next
        For Each item In Items
            If item.Hidden AndAlso Not includeHidden Then Continue For
            copy.Items.Add(item)
        Next
        Return copy
    End Function

    ''' <summary>Every folder in the tree, top-level node first.</summary>
    Public Iterator Function AllFolders() As IEnumerable(Of LibraryFolder)
        ' Depth-first, each parent before its subfolders.
        Yield Me
        For Each subfolder In Subfolders
            For Each f In subfolder.AllFolders()
                Yield f
            Next
        Next
    End Function

    ''' <summary>Every item in the tree, top-level node's items first.</summary>
    Public Iterator Function AllItems() As IEnumerable(Of LibraryItem)
        For Each folder In AllFolders()
            For Each item In folder.Items
                Yield item
            Next
        Next
    End Function

End Class
