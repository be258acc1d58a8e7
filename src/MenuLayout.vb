''' <summary>
''' The pure menu-layout model. Operates entirely on <see cref="LayoutEntry"/> values and
''' <see cref="LibraryFolder"/> data &#8212; it has no dependency on any WinForms control, so the
''' manager window and the systray menu builder share one implementation.
''' <para>
''' Each folder owns an optional ordered <c>Layout</c> of entries (folders, items, separators and
''' the Installed Apps marker) next to its <c>Subfolders</c> and <c>Items</c>. Reordering an
''' effective layout stores it and rewrites those collections to match. The Installed Apps entry
''' lives only at the root.
''' </para>
''' </summary>
Public Module MenuLayout

    ''' <summary>The file-manager ordering: folders, then items (with a separator between them),
    ''' and on the root a separator and the Installed Apps entry last.</summary>
    Public Function DefaultLayout(folder As LibraryFolder, isRoot As Boolean) As List(Of LayoutEntry)
        Dim result As New List(Of LayoutEntry)
        For Each subfolder In folder.Subfolders
            result.Add(LayoutEntry.ForFolder(subfolder.Id))
        Next
        ' A separator is only added when both sections have entries.
        If folder.Subfolders.Count > 0 AndAlso folder.Items.Count > 0 Then
            result.Add(New LayoutEntry(LayoutKind.Separator, DerivedSeparatorId(folder.Id, 1)))
        End If
        For Each item In folder.Items
            result.Add(LayoutEntry.ForItem(item.Id))
        Next
        If isRoot Then
            ' An empty root gets Installed Apps with no separator in front of it.
            If result.Count > 0 Then
                result.Add(New LayoutEntry(LayoutKind.Separator, DerivedSeparatorId(folder.Id, 2)))
            End If
            result.Add(LayoutEntry.InstalledApps)
        End If
        Return result
    End Function

    ''' <summary>A deterministic separator id derived from the folder's id, so every instance of
    ''' the same folder gives its default separators the same ids.</summary>
    Private Function DerivedSeparatorId(folderId As Guid, number As Byte) As Guid
        Dim bytes = folderId.ToByteArray()
        ' Flips two bytes of the folder id. Numbers 1 and 2 give two different ids, and the same
        ' folder always gets the same pair.
        bytes(14) = bytes(14) Xor &H5E
        bytes(15) = bytes(15) Xor number
        Return New Guid(bytes)
    End Function

    ''' <summary>The entries the manager should display and reorder for <paramref name="folder"/>.
    ''' With no custom layout that is <see cref="DefaultLayout"/>. With one, the stored layout is
    ''' normalized against structural truth: duplicates and entries for children that no longer
    ''' exist are dropped, separators are kept, structurally-present children that were forgotten
    ''' are inserted, and on the root a missing Installed Apps entry is appended. This is an
    ''' in-memory normalization; it is written back only when the user actually reorders
    ''' something.</summary>
    Public Function EffectiveLayout(folder As LibraryFolder, isRoot As Boolean) As List(Of LayoutEntry)
        If folder.Layout Is Nothing Then Return DefaultLayout(folder, isRoot)

        Dim structuralFolders As New HashSet(Of Guid)(From f In folder.Subfolders Select f.Id)
        Dim structuralItems As New HashSet(Of Guid)(From i In folder.Items Select i.Id)
        Dim result As New List(Of LayoutEntry)
        ' Duplicates are found by LayoutEntry equality. The first occurrence wins and later copies
        ' are dropped, separators included.
        Dim seen As New HashSet(Of LayoutEntry)
        For Each e In folder.Layout
            Dim keep = Not seen.Contains(e)
            Select Case e.Kind
                Case LayoutKind.Folder : keep = keep AndAlso structuralFolders.Contains(e.Id)
                Case LayoutKind.Item : keep = keep AndAlso structuralItems.Contains(e.Id)
                Case LayoutKind.Separator
                    ' structural - always keep
                Case Else
                    ' Installed Apps is a root concept only
                    keep = keep AndAlso isRoot
            End Select
            If keep Then
                seen.Add(e)
                result.Add(e)
            End If
        Next

        ' forgotten children: inserted in default section order (folders, then items)
        Dim missingFolders = (From subfolder In folder.Subfolders
                              Where Not seen.Contains(LayoutEntry.ForFolder(subfolder.Id))
                              Select LayoutEntry.ForFolder(subfolder.Id)).ToList()
        If missingFolders.Count > 0 Then
            ' anchor = after the last existing folder; else before the first item; else before
            ' Installed Apps; else append
            Dim lastFolder = result.FindLastIndex(Function(x) x.Kind = LayoutKind.Folder)
            Dim firstItem = result.FindIndex(Function(x) x.Kind = LayoutKind.Item)
            Dim installed = result.IndexOf(LayoutEntry.InstalledApps)
            ' Example: [Sep, Item A, Installed Apps] with folder F missing has no folder, so F
            ' goes before A: [Sep, F, A, Installed Apps].
            Dim anchor = If(lastFolder >= 0, lastFolder + 1,
                            If(firstItem >= 0, firstItem,
                               If(installed >= 0, installed, result.Count)))
            result.InsertRange(anchor, missingFolders)
        End If

        Dim missingItems = (From item In folder.Items
                            Where Not seen.Contains(LayoutEntry.ForItem(item.Id))
                            Select LayoutEntry.ForItem(item.Id)).ToList()
        If missingItems.Count > 0 Then
            ' anchor = after the last existing item; else before Installed Apps; else append
            Dim lastItem = result.FindLastIndex(Function(x) x.Kind = LayoutKind.Item)
            ' Looked up again because inserting the missing folders may have shifted Installed
            ' Apps.
            Dim installed = result.IndexOf(LayoutEntry.InstalledApps)
            Dim anchor = If(lastItem >= 0, lastItem + 1,
                            If(installed >= 0, installed, result.Count))
            result.InsertRange(anchor, missingItems)
        End If

        ' the root always has its Installed Apps entry
        If isRoot AndAlso Not result.Contains(LayoutEntry.InstalledApps) Then
            result.Add(LayoutEntry.InstalledApps)
        End If

        Return result
    End Function

    ''' <summary>True when the Installed Apps entry comes first in <paramref name="root"/>'s
    ''' effective layout: nothing apart from separators sits above it.</summary>
    Public Function InstalledAppsFirst(root As LibraryFolder) As Boolean
        Dim list = EffectiveLayout(root, True)
        Dim index = list.IndexOf(LayoutEntry.InstalledApps)
        If index < 0 Then Return False

        For i = 0 To index - 1
            ' Separators above Installed Apps do not stop it from counting as first.
            If list(i).Kind = LayoutKind.Folder OrElse list(i).Kind = LayoutKind.Item Then Return False
        Next
        Return True
    End Function

    ''' <summary>Orders two display names the way Explorer sorts files (StrCmpLogicalW, so "File 2"
    ''' comes before "File 10"). A null name counts as empty.</summary>
    Public Function CompareNames(a As String, b As String) As Integer
        ' Null names compare as empty strings.
        Return NativeMethods.StrCmpLogicalW(If(a, ""), If(b, ""))
    End Function

    ''' <summary>The entries the systray menu should show and the manager should display for
    ''' <paramref name="folder"/>, based on <paramref name="defaultSort"/> unless the folder's own
    ''' <see cref="LibraryFolder.Sort"/> overrides it.
    ''' <para>
    ''' With a manual sort this is <see cref="EffectiveLayout"/>. With a name sort the folders and
    ''' the items are ordered by their names and then either kept apart (folders, one separator,
    ''' items) or mixed in one name order. On the root the Installed Apps entry goes first with a
    ''' separator after it when it is first in the effective layout, otherwise last with a
    ''' separator in front of it.
    ''' </para></summary>
    Public Function MenuEntries(folder As LibraryFolder, isRoot As Boolean, defaultSort As MenuSort) As List(Of LayoutEntry)
        ' A folder set to Default follows defaultSort. If that is Default too, the manual layout
        ' is used.
        Dim rule = If(folder.Sort = MenuSort.UseDefault, defaultSort, folder.Sort)
        If rule = MenuSort.Manual OrElse rule = MenuSort.UseDefault Then Return EffectiveLayout(folder, isRoot)

        ' OrderBy is stable, so children with equal names keep their collection order.
        Dim folders = folder.Subfolders.OrderBy(Function(f) f.Name, Comparer(Of String).Create(AddressOf CompareNames)).ToList()
        Dim items = folder.Items.OrderBy(Function(i) i.DisplayName, Comparer(Of String).Create(AddressOf CompareNames)).ToList()
        Dim result As New List(Of LayoutEntry)
        If rule = MenuSort.NameFoldersFirst Then
            ' grouped: the folders, one separator, then the items
            For Each f In folders
                result.Add(LayoutEntry.ForFolder(f.Id))
            Next
            ' The separator is only added when both groups are non-empty. These entries are built
            ' for each call and never stored in the folder's Layout.
            If folders.Count > 0 AndAlso items.Count > 0 Then _
                result.Add(LayoutEntry.NewSeparator())
            For Each item In items
                result.Add(LayoutEntry.ForItem(item.Id))
            Next
        Else ' NameMixed - one name-only order for folders and items alike
            Dim byName As New List(Of KeyValuePair(Of String, LayoutEntry))
            For Each f In folders
                byName.Add(New KeyValuePair(Of String, LayoutEntry)(f.Name, LayoutEntry.ForFolder(f.Id)))
            Next
            For Each item In items
                byName.Add(New KeyValuePair(Of String, LayoutEntry)(item.DisplayName, LayoutEntry.ForItem(item.Id)))
            Next
            byName.Sort(Function(x, y) CompareNames(x.Key, y.Key))
            result.AddRange(byName.Select(Function(m) m.Value))
        End If
        If isRoot Then
            ' Reads the effective layout even under a name sort, so the place chosen for Installed
            ' Apps in a manual layout still applies.
            If InstalledAppsFirst(folder) Then
                ' Installed Apps at the very beginning, its separator right after it
                result.InsertRange(0, {LayoutEntry.InstalledApps, LayoutEntry.NewSeparator()})
            Else
                result.Add(LayoutEntry.NewSeparator())
                result.Add(LayoutEntry.InstalledApps)
            End If
        End If
        Return result
    End Function

    ''' <summary>A stable reorder of the folder's own collections: rewrites <c>Subfolders</c> and
    ''' <c>Items</c> to follow <paramref name="entries"/>' relative order for their entity kinds;
    ''' children not in the entries keep their order at the end. Used when a layout is
    ''' applied.</summary>
    Public Sub ReorderToMatch(folder As LibraryFolder, entries As List(Of LayoutEntry))
        Dim folderIndex As New Dictionary(Of Guid, Integer)
        Dim itemIndex As New Dictionary(Of Guid, Integer)
        For pos = 0 To entries.Count - 1
            Dim e = entries(pos)
            ' Only the first position of a duplicated id counts.
            If e.Kind = LayoutKind.Folder AndAlso Not folderIndex.ContainsKey(e.Id) Then folderIndex(e.Id) = pos
            If e.Kind = LayoutKind.Item AndAlso Not itemIndex.ContainsKey(e.Id) Then itemIndex(e.Id) = pos
        Next

        ' Children missing from the entries sort at Integer.MaxValue, so they go last. ThenBy on
        ' the old index keeps their previous relative order.
        Dim orderedFolders = folder.Subfolders.Select(Function(f, ix) New With {f, ix}) _
            .OrderBy(Function(x) If(folderIndex.ContainsKey(x.f.Id), folderIndex(x.f.Id), Integer.MaxValue)) _
            .ThenBy(Function(x) x.ix) _
            .Select(Function(x) x.f).ToList()
        ' orderedFolders was materialized with ToList before this Clear. A lazy query over
        ' Subfolders would read the cleared list and yield nothing.
        folder.Subfolders.Clear()
        folder.Subfolders.AddRange(orderedFolders)

        Dim orderedItems = folder.Items.Select(Function(it, ix) New With {it, ix}) _
            .OrderBy(Function(x) If(itemIndex.ContainsKey(x.it.Id), itemIndex(x.it.Id), Integer.MaxValue)) _
            .ThenBy(Function(x) x.ix) _
            .Select(Function(x) x.it).ToList()
        folder.Items.Clear()
        folder.Items.AddRange(orderedItems)
    End Sub

    ''' <summary>
    ''' Applies a reordered list to a folder: the new order is stored as the folder's Layout,
    ''' normalized by <see cref="EffectiveLayout"/>, and used to rewrite its Subfolders/Items
    ''' collections.
    ''' </summary>
    Public Sub ApplyLayout(folder As LibraryFolder, entries As List(Of LayoutEntry), isRoot As Boolean)
        ' EffectiveLayout reads folder.Layout, so the new order has to be stored before it can be
        ' normalized. Copying keeps later edits to the caller's list out of the stored layout.
        folder.Layout = New List(Of LayoutEntry)(entries)
        ' Normalizing drops duplicates and stale children, adds forgotten ones, and on the root
        ' ensures Installed Apps.
        folder.Layout = EffectiveLayout(folder, isRoot)   ' normalizes
        ReorderToMatch(folder, folder.Layout)
    End Sub

    ''' <summary>Moves a single entry one step up (-1) or down (+1) within <paramref name="folder"/>'s
    ''' effective layout. Returns false (no change) when the move would leave the list.</summary>
    Public Function MoveEntry(folder As LibraryFolder, entry As LayoutEntry, offset As Integer, isRoot As Boolean) As Boolean
        Dim list = EffectiveLayout(folder, isRoot)
        Dim index = list.IndexOf(entry)
        If index < 0 Then Return False

        ' Any offset works as long as the target stays in range. Example: index 2 with offset +1
        ' removes the entry, then inserts it at 3, just after its former neighbour.
        Dim target = index + offset
        If target < 0 OrElse target >= list.Count Then Return False

        list.RemoveAt(index)
        list.Insert(target, entry)
        ApplyLayout(folder, list, isRoot)
        Return True
    End Function

    ''' <summary>Moves <paramref name="moving"/> (given in visual order) to just before the entry at
    ''' <paramref name="beforeIndex"/> (in the effective layout as it currently exists) in one step,
    ''' keeping the dragged multi-selection together in its visual order - like File Explorer's
    ''' drag&amp;drop.</summary>
    Public Sub MoveEntries(folder As LibraryFolder,
                           moving As List(Of LayoutEntry),
                           beforeIndex As Integer,
                           isRoot As Boolean)
        Dim list = EffectiveLayout(folder, isRoot)
        ' Keeps the order of moving and ignores entries not in the layout. Duplicates in moving
        ' are removed when ApplyLayout normalizes.
        Dim rows = moving.Where(Function(m) list.Contains(m)).ToList()
        If rows.Count = 0 Then Return

        ' Counts moved rows above the drop point so the target can shift up by that many. Example:
        ' beforeIndex 5 and rows at 1, 3 and 7 give removedBefore 2, so the rows are inserted at
        ' 3.
        Dim removedBefore = rows.Where(Function(r) list.IndexOf(r) < beforeIndex).Count()
        list.RemoveAll(Function(e) rows.Contains(e))
        ' The target is clamped to the shortened list, so a beforeIndex past the end appends.
        Dim target = Math.Min(Math.Max(0, beforeIndex - removedBefore), list.Count)
        list.InsertRange(target, rows)
        ApplyLayout(folder, list, isRoot)
    End Sub

    ''' <summary>Adds a new empty separator into <paramref name="folder"/>'s layout - right after
    ''' <paramref name="afterEntry"/> when given, else at the end - and returns the new entry.</summary>
    Public Function AddSeparator(folder As LibraryFolder,
                                 afterEntry As LayoutEntry?,
                                 isRoot As Boolean) As LayoutEntry
        Dim list = EffectiveLayout(folder, isRoot)
        Dim sep = LayoutEntry.NewSeparator()

        ' An afterEntry that is missing from the layout is treated like no afterEntry, so the
        ' separator is appended.
        Dim index = If(afterEntry.HasValue, list.IndexOf(afterEntry.Value), -1)
        list.Insert(If(index >= 0, index + 1, list.Count), sep)
        ApplyLayout(folder, list, isRoot)
        Return sep
    End Function

    ''' <summary>Removes the given separators from <paramref name="folder"/>'s layout.</summary>
    Public Sub RemoveSeparators(folder As LibraryFolder,
                                separators As IEnumerable(Of LayoutEntry),
                                isRoot As Boolean)
        ' Non-separator entries in the argument are ignored, so this never removes a folder, item
        ' or Installed Apps.
        Dim removeSet As New HashSet(Of LayoutEntry)(separators.Where(Function(s) s.IsSeparator))

        Dim list = EffectiveLayout(folder, isRoot).Where(Function(e) Not removeSet.Contains(e)).ToList()
        ApplyLayout(folder, list, isRoot)
    End Sub

    ''' <summary>Moves the Installed Apps entry, with a single separator, to the very beginning or
    ''' the very end of <paramref name="root"/>'s layout. Separators left at either end of the
    ''' remaining entries are dropped.</summary>
    Public Sub PlaceInstalledApps(root As LibraryFolder, first As Boolean)
        ' Installed Apps is taken out first so separators it leaves at either end can be trimmed.
        ' It then comes back with exactly one new separator. On an empty root this gives just
        ' Installed Apps and that separator.
        Dim list = EffectiveLayout(root, True).Where(Function(e) e.Kind <> LayoutKind.InstalledApps).ToList()
        While list.Count > 0 AndAlso list(0).IsSeparator
            list.RemoveAt(0)
        End While
        While list.Count > 0 AndAlso list(list.Count - 1).IsSeparator
            list.RemoveAt(list.Count - 1)
        End While
        If first Then
            list.InsertRange(0, {LayoutEntry.InstalledApps, LayoutEntry.NewSeparator()})
        Else
            list.Add(LayoutEntry.NewSeparator())
            list.Add(LayoutEntry.InstalledApps)
        End If
        ApplyLayout(root, list, True)
    End Sub

    ''' <summary>Tidies a list the way File Explorer treats group separators: runs of separators
    ''' collapse to one, and a leading or trailing separator is never shown.</summary>
    Public Function TidySeparators(Of T)(items As IEnumerable(Of T), isSeparator As Func(Of T, Boolean)) As List(Of T)
        Dim result As New List(Of T)
        For Each item In items
            If isSeparator(item) Then
                ' A separator is kept only right after a non-separator. This drops leading
                ' separators and collapses runs.
                If result.Count > 0 AndAlso Not isSeparator(result(result.Count - 1)) Then result.Add(item)
            Else
                result.Add(item)
            End If
        Next
        ' After the collapse, at most one separator can trail.
        While result.Count > 0 AndAlso isSeparator(result(result.Count - 1))
            result.RemoveAt(result.Count - 1)
        End While
        Return result
    End Function

End Module
