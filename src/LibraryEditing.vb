Imports System.IO

''' <summary>
''' Path/URL → item conversion and folder population for the library.
''' </summary>
Public NotInheritable Class LibraryEditing

    ''' <summary>Upper bound on entries added by a single import, guarding memory on huge trees.</summary>
    Public Const MaxImportedEntries As Integer = 3000
    Private Const MaxImportDepth As Integer = 12

    ' Extensions treated as directly launchable programs; everything else is a document.
    Private Shared ReadOnly ProgramExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".exe", ".lnk", ".appref-ms", ".msc", ".cpl", ".bat", ".cmd", ".com", ".scr", ".ps1", ".pif"}

    ''' <summary>
    ''' All members are shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a library item for a local path. Folders become Folder items (contents shown inline);
    ''' a shortcut targeting a folder is taken as a folder; executables become Programs; anything
    ''' else becomes a Document.
    ''' </summary>
    Public Shared Function ItemFromPath(path As String) As LibraryItem
        ' The path is expanded first so the directory check and the stored path both use the
        ' resolved form.
        path = SafeIO.ExpandPath(path)
        Dim item As New LibraryItem() With {.Path = path, .Name = SafeIO.NameForPath(path)}
        If SafeIO.IsDirectory(path) Then
            item.Kind = ItemKind.Folder
            item.ShowContents = True
            Return item
        End If

        Dim ext As String = System.IO.Path.GetExtension(path)
        If ext.Equals(".lnk", StringComparison.OrdinalIgnoreCase) Then
            Dim shortcut As SafeIO.ShortcutInfo = SafeIO.ReadShortcut(path)
            ' The item keeps the shortcut's own name from above but points at the folder it
            ' targets.
            If shortcut IsNot Nothing AndAlso shortcut.Target.Length > 0 AndAlso SafeIO.IsDirectory(shortcut.Target) Then
                item.Kind = ItemKind.Folder
                item.Path = shortcut.Target
                item.ShowContents = True
                Return item
            End If
        End If

        item.Kind = If(ProgramExtensions.Contains(ext), ItemKind.Application, ItemKind.File)
        ' Only .exe files get a metadata name. Other program types keep their file name without
        ' the extension.
        If item.Kind = ItemKind.Application Then item.Name = AppName(path)
        Return item
    End Function

    ''' <summary>
    ''' Best user-facing name for a program: the shortened FileDescription from its version
    ''' metadata when one exists ("Code", not "Code.exe"), falling back to the file name.
    ''' A pathologically long description is not a real app name and is rejected. Version info
    ''' can be unavailable or slow off an unresponsive network path; <see cref="SafeIO.Probe"/>
    ''' bounds that read so a dead mount can't stall the caller.
    ''' </summary>
    Private Shared Function AppName(path As String) As String
        Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(path)
        If Not System.IO.Path.GetExtension(path).Equals(".exe", StringComparison.OrdinalIgnoreCase) Then Return fileName
        Try
            ' An unreachable or slow path falls back to the file name within 1.5 seconds instead
            ' of blocking.
            If SafeIO.Probe(path, 1500) <> PathState.Exists Then Return fileName
            Dim description As String = FileVersionInfo.GetVersionInfo(path).FileDescription?.Trim()
            ' Descriptions over 60 characters, or ones that are just a file name ending in ".exe",
            ' are rejected.
            If Not String.IsNullOrEmpty(description) AndAlso description.Length <= 60 AndAlso
               Not description.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Return description
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return fileName
    End Function

    ''' <summary>Builds a web-link item for a URL, or Nothing when it has no usable target. Name is optional.</summary>
    Public Shared Function ItemFromUrl(url As String, Optional name As String = Nothing) As LibraryItem
        If String.IsNullOrWhiteSpace(url) Then Return Nothing
        url = url.Trim()
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, parsedUri) AndAlso Not Uri.TryCreate("https://" & url, UriKind.Absolute, parsedUri) Then Return Nothing
        If parsedUri.IsFile Then Return ItemFromPath(parsedUri.LocalPath)

        Dim display As String = If(String.IsNullOrWhiteSpace(name), parsedUri.Host, name.Trim())
        If display.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then display = display.Substring(4)
        Return New LibraryItem() With {
            .Kind = ItemKind.WebLink, .Path = parsedUri.AbsoluteUri,
            .Name = If(display.Length = 0, parsedUri.AbsoluteUri, display)}
    End Function

    ''' <summary>Appends items to a folder. When <paramref name="afterEntry"/> is set and the folder has an
    ''' explicit layout, the added items' entries are repositioned to directly follow that entry.</summary>
    Public Shared Sub AddItems(folder As LibraryFolder, items As IEnumerable(Of LibraryItem), isRoot As Boolean, Optional afterEntry As LayoutEntry? = Nothing)
        Dim added As List(Of LibraryItem) = items.Where(Function(i) i IsNot Nothing).ToList()
        If added.Count = 0 Then Return
        folder.Items.AddRange(added)

        If afterEntry.HasValue AndAlso folder.Layout IsNot Nothing Then
            Dim layout As List(Of LayoutEntry) = MenuLayout.EffectiveLayout(folder, isRoot)
            Dim addedEntries As List(Of LayoutEntry) = added.Select(Function(i) LayoutEntry.ForItem(i.Id)).ToList()
            ' The anchor is looked up after the new items are appended. If the anchor is not in
            ' the layout, the new items are not repositioned.
            Dim anchor As Integer = layout.IndexOf(afterEntry.Value)
            If anchor >= 0 Then MenuLayout.MoveEntries(folder, addedEntries, anchor + 1, isRoot)
        End If
    End Sub

    ''' <summary>A folder name not already used by a sibling folder, derived from <paramref name="baseName"/>.</summary>
    Public Shared Function UniqueFolderName(parent As LibraryFolder, baseName As String) As String
        ' "Docs" and "docs" count as the same name.
        Dim taken As New HashSet(Of String)(parent.Subfolders.Select(Function(f) f.Name), StringComparer.CurrentCultureIgnoreCase)
        If Not taken.Contains(baseName) Then Return baseName
        For i As Integer = 2 To 9999
            Dim candidate As String = $"{baseName} ({i})"
            If Not taken.Contains(candidate) Then Return candidate
        Next
        ' If every suffix from (2) to (9999) is taken, the unchanged base name is returned.
        Return baseName
    End Function

    ''' <summary>Re-parents sub-folders and items from their current parent folders into
    ''' <paramref name="target"/>. Sub-folder moves skip targets that are, or sit inside, the moved
    ''' folder; item moves skip items already in the destination.
    ''' Returns True when the tree changed.</summary>
    Public Shared Function MoveInto(target As LibraryFolder, folderIds As IEnumerable(Of Guid), itemIds As IEnumerable(Of Guid)) As Boolean
        Dim root As LibraryFolder = LibraryStore.Library.Root
        Dim changed As Boolean = False
        ' Ids are copied first, so a lazy query over the tree is never enumerated while the tree
        ' is being modified.
        For Each folderId As Guid In folderIds.ToList()
            If folderId = root.Id OrElse folderId = target.Id Then Continue For
            Dim folder As LibraryFolder = root.FindFolder(folderId)
            ' Moving a folder into itself or into one of its own descendants would create a cycle,
            ' so it is skipped.
            If folder Is Nothing OrElse folder.FindFolder(target.Id) IsNot Nothing Then Continue For
            Dim current As LibraryFolder = root.ParentOf(folderId)
            If current Is Nothing OrElse current Is target Then Continue For
            current.Subfolders.Remove(folder)
            target.Subfolders.Add(folder)
            changed = True
        Next
        For Each itemId As Guid In itemIds.ToList()
            Dim current As LibraryFolder = root.FolderContainingItem(itemId)
            If current Is Nothing OrElse current Is target Then Continue For
            Dim item As LibraryItem = current.Items.Find(Function(i) i.Id = itemId)
            current.Items.Remove(item)
            target.Items.Add(item)
            changed = True
        Next
        Return changed
    End Function

    ''' <summary>Recursively imports a folder tree off disk (capped at <see cref="MaxImportedEntries"/>
    ''' entries). Subfolders come first, then files, each alphabetical.</summary>
    Public Shared Function ImportFolderStructure(path As String, ByRef truncated As Boolean) As LibraryFolder
        Dim room As Integer = MaxImportedEntries
        Dim imported As LibraryFolder = ImportFolderStructure(path, 0, room)
        ' Truncation is reported whenever the budget is used up, including when the tree held
        ' exactly MaxImportedEntries entries.
        truncated = (room <= 0)
        Return imported
    End Function

    Private Shared Function ImportFolderStructure(path As String, depth As Integer, ByRef room As Integer) As LibraryFolder
        Dim folder As New LibraryFolder() With {.Name = SafeIO.NameForPath(path)}
        ' The top folder is depth 0, so folders down to depth 12 are read. Deeper folders, or any
        ' reached once the budget is spent, come back with only their name.
        If depth > MaxImportDepth OrElse room <= 0 Then Return folder
        Dim options As New EnumerationOptions() With {
            .IgnoreInaccessible = True, .AttributesToSkip = FileAttributes.Hidden Or FileAttributes.System}
        Try
            Dim subdirs As List(Of String) = Directory.EnumerateDirectories(path, "*", options).ToList()
            subdirs.Sort(AddressOf MenuLayout.CompareNames)
            For Each subdir In subdirs
                If room <= 0 Then Exit For
                Dim child As LibraryFolder = ImportFolderStructure(subdir, depth + 1, room)
                ' A subfolder costs one entry only when it is kept. Its own contents were already
                ' deducted during the recursive call, and empty ones are dropped.
                If Not child.IsEmpty Then folder.Subfolders.Add(child) : room -= 1
            Next

            Dim files As List(Of String) = Directory.EnumerateFiles(path, "*", options) _
                .Where(Function(f) Not System.IO.Path.GetFileName(f).Equals("desktop.ini", StringComparison.OrdinalIgnoreCase)).ToList()
            files.Sort(AddressOf MenuLayout.CompareNames)
            For Each filePath In files
                If room <= 0 Then Exit For
                folder.Items.Add(ItemFromPath(filePath))
                room -= 1
            Next
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return folder
    End Function
End Class
