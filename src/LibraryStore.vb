''' <summary>
''' The menu library: one registry subtree that holds the folder tree, the items
''' and their icon bytes together. The whole library is written out shortly after
''' every change.
''' </summary>
''' <remarks>
''' Storage layout, under <see cref="KeyPath"/>:
'''
'''   Active                       REG_SZ        "A" or "B", the slot last fully written
'''   A\ and B\                    one slot each:
'''     SchemaVersion                REG_DWORD     = 1
'''     ModifiedAt                   REG_SZ        ISO-8601 UTC timestamp
'''     RootId                       REG_SZ        GUID of the root folder
'''     HiddenInstalledApps          REG_MULTI_SZ
'''
'''     Folders\
'''       {guid}\
'''         Name            REG_SZ
'''         Parent          REG_SZ        GUID, "" for the root
'''         Hidden          REG_DWORD
'''         Sort            REG_DWORD     MenuSort value
'''         Layout          REG_MULTI_SZ  LayoutEntry values
'''         Subfolders      REG_MULTI_SZ  folder GUIDs
'''         Items           REG_MULTI_SZ  item GUIDs
'''         Icon            REG_BINARY    icon bytes (absent when there is no icon)
'''
'''     Items\
'''       {guid}\
'''         Folder            REG_SZ      owning folder GUID
'''         Kind              REG_DWORD   ItemKind value
'''         Name              REG_SZ
'''         CustomName        REG_SZ      (absent when empty)
'''         Path              REG_SZ      (%ENV% kept as written)
'''         Arguments         REG_SZ      (absent when empty)
'''         WorkingDirectory  REG_SZ      (absent when empty)
'''         RunAsAdministrator REG_DWORD  (absent when false)
'''         ShowContents      REG_DWORD   (absent when false)
'''         Hidden            REG_DWORD   (absent when false)
'''         Icon              REG_BINARY
'''
''' Every save writes the inactive slot from scratch, flushes it to disk, and only
''' then moves the pointer: a crash leaves the last good save untouched.
''' </remarks>
Public NotInheritable Class LibraryStore
    Private Const SchemaVersion As Integer = 1

    Public Shared Property Library As New Library

    Public Shared Event Changed As EventHandler

    ''' <summary>
    ''' The library's root key under the application's registry path.
    ''' </summary>
    Public Shared ReadOnly Property KeyPath As String
        Get
            Return AppInfo.RegistryPath & "\Library"
        End Get
    End Property

    ''' <summary>
    ''' Delays the save after a change so that a burst of changes is written once.
    ''' </summary>
    Private Shared WithEvents SaveTimer As Timer
    Private Shared _reportedWriteFailure As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Loads the library from the registry, creating an empty one when none exists
    ''' yet.
    ''' </summary>
    Public Shared Sub Initialize()
        SaveTimer = New Timer With {.Interval = 400}
        Load()
    End Sub

    ''' <summary>Records a change to the library and schedules it to be written out.</summary>
    ''' <remarks>Every mutation, however small, comes through here.</remarks>
    Public Shared Sub MarkChanged()
        ' The time is stamped before the save is scheduled, so the delayed save writes it.
        Library.ModifiedAt = DateTime.UtcNow
        ' Before Initialize there is no timer, and each change is saved at once.
        If SaveTimer IsNot Nothing Then
            ' Restarting the timer pushes the save out again. Changes at 0, 100 and 300 ms give a
            ' single save at 700 ms.
            SaveTimer.Stop()
            SaveTimer.Start()
        Else
            Save()
        End If
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Sub SaveTimer_Tick(sender As Object, e As EventArgs) Handles SaveTimer.Tick
        ' Stopping first makes each tick a one-shot until the next change.
        SaveTimer.Stop()
        Save()
    End Sub

    ''' <summary>
    ''' Writes any pending save immediately (called on shutdown so nothing is lost).
    ''' </summary>
    Public Shared Sub Flush()
        ' Writes only when a save is pending; with nothing changed, nothing is written.
        If SaveTimer IsNot Nothing AndAlso SaveTimer.Enabled Then
            SaveTimer.Stop()
            Save()
        End If
    End Sub

    ''' <summary>
    ''' Loads the library from the active slot, falling back to the other slot
    ''' when the active one cannot be read.
    ''' </summary>
    Public Shared Sub Load()
        ' With no valid pointer, other is "A", so a first run reads slot A before falling back to
        ' an empty library.
        Dim active = ActiveSlot()
        Dim other = If(active = "A", "B", "A")

        Dim loaded As Library = Nothing
        If active IsNot Nothing Then loaded = TryLoadSlot(active, strict:=True)

        ' Self-heal: the freshest save is torn (the PC was switched off between
        ' the slot write and the pointer flip, or the pointer moved before the
        ' slot reached disk). The other slot holds the last fully-committed save.
        Dim healed = False
        If loaded Is Nothing Then
            loaded = TryLoadSlot(other, strict:=True)
            ' Reported as healed only when a pointer existed; reading slot A with no pointer at
            ' all is a normal first load and stays silent.
            healed = loaded IsNot Nothing AndAlso active IsNot Nothing
        End If

        ' Last resort: the only slot left damaged as-is. Take what loads, drop
        ' what cannot.
        If loaded Is Nothing AndAlso active IsNot Nothing Then
            ' Non-strict reads run only after both strict reads fail, so salvaging a damaged slot
            ' never wins over an intact backup.
            loaded = TryLoadSlot(active, strict:=False)
        End If
        If loaded Is Nothing Then loaded = TryLoadSlot(other, strict:=False)

        ' Point at the slot actually restoring from, so the next save's
        ' two-slot rotation starts from known ground instead of re-checking the
        ' torn one first. Best effort: a machine that is not writable now will
        ' be noticed at the next save.
        If healed Then
            Try
                ' Done after the strict read of the other slot succeeded, so Active names a slot
                ' known to load.
                Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath, True)
                    key.SetValue("Active", other, Microsoft.Win32.RegistryValueKind.String)
                End Using
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
            Notifier.Post(
                "Your menu was restored from the previous save",
                "The latest saved copy couldn’t be read, so the one before it was used.",
                False)
        End If

        ' When neither slot yields anything, the app starts with an empty library, and the next
        ' save writes it over the target slot.
        Library = If(loaded, New Library)
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Whether a fully-readable save exists for the current user (the
    ''' same strict read <see cref="Load"/> uses).</summary>
    ''' <remarks>
    ''' Reads the active slot completely, but leaves nothing resident.
    ''' </remarks>
    Public Shared Function HasIntactSave() As Boolean
        Dim active = ActiveSlot()
        ' Without a valid pointer this is False, even when a slot exists.
        Return active IsNot Nothing AndAlso TryLoadSlot(active, strict:=True) IsNot Nothing
    End Function

    ''' <summary>
    ''' Throws away the cached library and reloads it from the registry.
    ''' </summary>
    Public Shared Sub Reload()
        ' Stopping the timer drops any change not yet saved; the registry copy replaces it.
        If SaveTimer IsNot Nothing Then SaveTimer.Stop()
        Load()
    End Sub

    ''' <summary>Reads the <c>Active</c> pointer, or <c>Nothing</c> when it is
    ''' absent or holds anything other than a known slot name.</summary>
    Private Shared Function ActiveSlot() As String
        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath)
                ' A key that is absent or a value that is not a string both give Nothing.
                Dim name = TryCast(key?.GetValue("Active"), String)
                If name = "A" OrElse name = "B" Then Return name
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one slot into a fully-formed <see cref="Library"/>.
    ''' </summary>
    ''' <param name="strict">When False, salvage anything readable out of a
    ''' structurally damaged slot (last resort); when True, a missing root record
    ''' fails the load outright so a healthy backup can take over.</param>
    Private Shared Function TryLoadSlot(slot As String, strict As Boolean) As Library
        Try
            ' A missing slot key returns Nothing, so Load can go on to its next candidate.
            Using root = Microsoft.Win32.Registry.CurrentUser.OpenSubKey($"{KeyPath}\{slot}")
                If root Is Nothing Then Return Nothing

                Dim loadedLibrary As New Library
                Dim rootId As Guid
                Guid.TryParse(TryCast(root.GetValue("RootId"), String), rootId)
                Dim modifiedAt As Date
                ' RoundtripKind keeps the UTC kind that the "o" format wrote. An unparseable value
                ' leaves ModifiedAt at the library's default.
                If Date.TryParse(TryCast(root.GetValue("ModifiedAt"), String),
                                 Globalization.CultureInfo.InvariantCulture,
                                 Globalization.DateTimeStyles.RoundtripKind,
                                 modifiedAt) Then
                    loadedLibrary.ModifiedAt = modifiedAt
                End If

                For Each appKey In ReadMulti(root, "HiddenInstalledApps")
                    loadedLibrary.HiddenInstalledApps.Add(appKey)
                Next

                ' Pass 1: the flat maps, keyed by id.
                Dim folderRecords As New Dictionary(Of Guid, FolderRecord)
                Using key = root.OpenSubKey("Folders")
                    If key IsNot Nothing Then
                        For Each name In key.GetSubKeyNames()
                            Dim id As Guid
                            ' Different spellings of one GUID as key names parse to the same id;
                            ' the first one enumerated is kept and the rest are ignored.
                            If Guid.TryParse(name, id) AndAlso Not folderRecords.ContainsKey(id) Then
                                ' A single unreadable folder key is logged and skipped instead of
                                ' failing the whole slot.
                                Try
                                    Using subKey = key.OpenSubKey(name)
                                        If subKey Is Nothing Then Continue For
                                        folderRecords(id) = ReadFolder(subKey, id)
                                    End Using
                                Catch ex As Exception
                                    AppLog.Caught(ex)
                                End Try
                            End If
                        Next
                    End If
                End Using

                Dim itemRecords As New Dictionary(Of Guid, KeyValuePair(Of LibraryItem, Guid))
                Using key = root.OpenSubKey("Items")
                    If key IsNot Nothing Then
                        For Each name In key.GetSubKeyNames()
                            Dim id As Guid
                            If Guid.TryParse(name, id) AndAlso Not itemRecords.ContainsKey(id) Then
                                Try
                                    Using subKey = key.OpenSubKey(name)
                                        If subKey Is Nothing Then Continue For
                                        Dim owner As Guid
                                        ' A missing or unparseable Folder value leaves Guid.Empty,
                                        ' which matches no folder, so the item ends up under the
                                        ' root.
                                        Guid.TryParse(TryCast(subKey.GetValue("Folder"), String), owner)
                                        itemRecords(id) = New KeyValuePair(Of LibraryItem, Guid)(ReadItem(subKey, id), owner)
                                    End Using
                                Catch ex As Exception
                                    AppLog.Caught(ex)
                                End Try
                            End If
                        Next
                    End If
                End Using

                ' Pass 2: wire the tree together by its ids. The item records carry
                ' the owning folder's id, so an item that no folder lists is
                ' rescued through the owner recorded in the item's own key.
                Dim rootRecord As FolderRecord = Nothing
                ' A RootId that is absent or unparseable stays Guid.Empty and fails a strict load
                ' here.
                If Not folderRecords.TryGetValue(rootId, rootRecord) Then
                    ' Without the root record there is no tree to wire — a strict
                    ' load must not invent an empty one over the top of a save it
                    ' cannot read (it would be persisted on the next save).
                    If strict Then Return Nothing
                    rootRecord = New FolderRecord With {
                        .Folder = New LibraryFolder With {
                            .Id = If(rootId = Guid.Empty, Guid.NewGuid(), rootId),
                            .Name = "Menu"}}
                    folderRecords(rootRecord.Folder.Id) = rootRecord
                End If
                Dim usedFolders As New HashSet(Of Guid)
                Dim usedItems As New HashSet(Of Guid)
                Attach(rootRecord, folderRecords, itemRecords, usedFolders, usedItems)

                Dim grafted = True
                ' Folders missing from their parent's Subfolders list are grafted through their
                ' own Parent value. This repeats until a pass grafts nothing, because each graft
                ' can make more parents reachable. For example, in the chain C→B→A with only A
                ' attached, one pass may reach C before B.
                Do While grafted
                    grafted = False
                    For Each record In folderRecords.Values
                        If usedFolders.Contains(record.Folder.Id) Then Continue For
                        Dim parent As FolderRecord = Nothing
                        If folderRecords.TryGetValue(record.ParentId, parent) _
                            AndAlso usedFolders.Contains(record.ParentId) Then
                            parent.Folder.Subfolders.Add(record.Folder)
                            Attach(record, folderRecords, itemRecords, usedFolders, usedItems)
                            grafted = True
                        End If
                    Next
                Loop
                ' What is still unattached (a missing parent or a cycle of Parent values) goes
                ' straight under the root, so no folder is dropped.
                For Each record In folderRecords.Values.ToList
                    If usedFolders.Contains(record.Folder.Id) Then Continue For
                    rootRecord.Folder.Subfolders.Add(record.Folder)
                    Attach(record, folderRecords, itemRecords, usedFolders, usedItems)
                Next
                ' Items that no attached folder lists go to the folder named in their own Folder
                ' value. Every folder is attached by now, so that owner is in the tree; otherwise
                ' they go to the root.
                For Each entry In itemRecords
                    If usedItems.Contains(entry.Key) Then Continue For
                    usedItems.Add(entry.Key)
                    Dim owner As FolderRecord = Nothing
                    If Not folderRecords.TryGetValue(entry.Value.Value, owner) Then owner = rootRecord
                    owner.Folder.Items.Add(entry.Value.Key)
                Next

                loadedLibrary.Root = rootRecord.Folder
                Return loadedLibrary
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>Attaches the children a folder record names, iteratively.</summary>
    Private Shared Sub Attach(record As FolderRecord,
                       records As Dictionary(Of Guid, FolderRecord),
                       items As Dictionary(Of Guid, KeyValuePair(Of LibraryItem, Guid)),
                       usedFolders As HashSet(Of Guid),
                       usedItems As HashSet(Of Guid))
        ' An explicit stack keeps deep nesting off the call stack. Children are appended in the
        ' order their parent lists them, so visit order does not change the menu order.
        Dim toVisit As New Stack(Of FolderRecord)
        usedFolders.Add(record.Folder.Id)
        toVisit.Push(record)

        Do While toVisit.Count > 0
            Dim current = toVisit.Pop()
            For Each itemId In current.ItemIds
                Dim entry As KeyValuePair(Of LibraryItem, Guid) = Nothing
                ' Add returns False for an id already placed, so an item listed by two folders
                ' appears only in the first one reached.
                If items.TryGetValue(itemId, entry) AndAlso usedItems.Add(itemId) Then
                    current.Folder.Items.Add(entry.Key)
                End If
            Next
            For Each subId In current.SubfolderIds
                Dim subRecord As FolderRecord = Nothing
                ' The same check stops cycles in Subfolders lists and keeps a folder from
                ' appearing in two places.
                If records.TryGetValue(subId, subRecord) AndAlso usedFolders.Add(subId) Then
                    current.Folder.Subfolders.Add(subRecord.Folder)
                    toVisit.Push(subRecord)
                End If
            Next
        Loop
    End Sub

    Private Shared Function ReadFolder(k As Microsoft.Win32.RegistryKey, id As Guid) As FolderRecord
        Dim folder As New LibraryFolder With {
            .Id = id,
            .Name = If(TryCast(k.GetValue("Name"), String), "Untitled"),
            .Hidden = ReadInt(k, "Hidden") <> 0,
            .IconData = TryCast(k.GetValue("Icon"), Byte())}
        Dim sort = ReadInt(k, "Sort")
        ' An unknown Sort number falls back to UseDefault instead of failing the load.
        folder.Sort = CType(If(System.Enum.IsDefined(GetType(MenuSort), sort), sort, MenuSort.UseDefault), MenuSort)

        Dim entry As LayoutEntry = Nothing
        ' An absent Layout leaves the folder's default; a present but empty one gives an empty
        ' list. WriteSlot writes Layout only when it is not Nothing, so the distinction survives a
        ' round trip.
        If k.GetValueNames.Contains("Layout") Then
            Dim layout As New List(Of LayoutEntry)
            For Each raw In ReadMulti(k, "Layout")
                ' Entries that do not parse are dropped one by one; the rest of the layout is
                ' kept.
                If LayoutEntry.TryParse(raw, entry) Then layout.Add(entry)
            Next
            folder.Layout = layout
        End If

        Dim record = New FolderRecord With {.Folder = folder}
        Dim parent As Guid
        Guid.TryParse(TryCast(k.GetValue("Parent"), String), parent)
        record.ParentId = parent
        record.SubfolderIds = ParseIds(ReadMulti(k, "Subfolders"))
        record.ItemIds = ParseIds(ReadMulti(k, "Items"))
        Return record
    End Function

    Private Shared Function ReadItem(k As Microsoft.Win32.RegistryKey, id As Guid) As LibraryItem
        Dim kind = ReadInt(k, "Kind")
        Return New LibraryItem With {
            .Id = id,
            .Name = If(TryCast(k.GetValue("Name"), String), ""),
            .CustomName = If(TryCast(k.GetValue("CustomName"), String), ""),
            .Kind = CType(If(System.Enum.IsDefined(GetType(ItemKind), kind), kind, ItemKind.File), ItemKind),
            .Path = If(TryCast(k.GetValue("Path", "", Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames), String), ""),
            .Arguments = If(TryCast(k.GetValue("Arguments"), String), ""),
            .WorkingDirectory = If(TryCast(k.GetValue("WorkingDirectory", "", Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames), String), ""),
            .RunAsAdministrator = ReadInt(k, "RunAsAdministrator") <> 0,
            .ShowContents = ReadInt(k, "ShowContents") <> 0,
            .Hidden = ReadInt(k, "Hidden") <> 0,
            .IconData = TryCast(k.GetValue("Icon"), Byte())}
    End Function

    Private Shared Function ReadInt(k As Microsoft.Win32.RegistryKey, name As String) As Integer
        Dim value = k.GetValue(name)
        ' A DWORD comes back as Integer. A string holding digits is also accepted, and anything
        ' else reads as 0, which makes an absent flag false.
        If TypeOf value Is Integer Then Return CInt(value)
        Dim parsed As Integer
        If value IsNot Nothing AndAlso Integer.TryParse(value.ToString(), parsed) Then Return parsed
        Return 0
    End Function

    Private Shared Function ReadMulti(k As Microsoft.Win32.RegistryKey, name As String) As String()
        Dim value = k.GetValue(name)
        If TypeOf value Is String() Then Return DirectCast(value, String())
        ' A REG_SZ is split on CR, LF and ";", dropping empty parts, so a list written as a single
        ' string still loads.
        If TypeOf value Is String Then Return DirectCast(value, String).Split({vbCr, vbLf, ";"}, StringSplitOptions.RemoveEmptyEntries)
        Return Array.Empty(Of String)
    End Function

    Private Shared Function ParseIds(values As IEnumerable(Of String)) As List(Of Guid)
        Dim ids As New List(Of Guid)
        For Each value In values
            Dim id As Guid
            If Guid.TryParse(value, id) Then ids.Add(id)
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Saves the whole library atomically: a complete slot is written and flushed,
    ''' and only then does the <c>Active</c> pointer flip.
    ''' </summary>
    Public Shared Sub Save()
        ' The slot NOT currently active is the one we may overwrite.
        Dim target = If(ActiveSlot() = "A", "B", "A")
        Try
            Using root = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath, True)
                Try
                    ' The target is rebuilt from scratch, so folders and items deleted since that
                    ' slot was last written do not linger. False means a missing slot is not an
                    ' error.
                    root.DeleteSubKeyTree(target, False)
                Catch ex As Exception
                    AppLog.Caught(ex)
                End Try
                Using slot = root.CreateSubKey(target, True)
                    WriteSlot(slot, Library)
                    ' The slot must reach disk before the pointer names it. Reversing these steps
                    ' lets a crash leave Active pointing at a half-written slot.
                    slot.Flush()
                End Using
                ' The pointer moves last. If anything above throws, Active still names the
                ' previous good slot.
                root.SetValue("Active", target, Microsoft.Win32.RegistryValueKind.String)
                root.Flush()
            End Using
            ' Re-armed after a success, so a later failure is reported again.
            _reportedWriteFailure = False
        Catch ex As Exception
            AppLog.Caught(ex)
            ' Only the first failure speaks — a locked hive must not buzz a
            ' toast on every keystroke.
            If Not _reportedWriteFailure Then
                _reportedWriteFailure = True
                Notifier.Post(
                    "Changes couldn’t be saved",
                    "Windows didn’t allow writing to the registry: " & ex.Message &
                    " Your changes stay in effect until you quit.",
                    False)
            End If
        End Try
    End Sub

    ''' <summary>Writes one slot — both maps and every child value — under
    ''' <paramref name="k"/>, in the layout documented above.</summary>
    Public Shared Sub WriteSlot(k As Microsoft.Win32.RegistryKey, lib_ As Library)
        k.SetValue("SchemaVersion", SchemaVersion, Microsoft.Win32.RegistryValueKind.DWord)
        k.SetValue("ModifiedAt", lib_.ModifiedAt.ToString("o", Globalization.CultureInfo.InvariantCulture), Microsoft.Win32.RegistryValueKind.String)
        ' The loader accepts any GUID format; "B" is the braced form used for every key and value
        ' here.
        k.SetValue("RootId", lib_.Root.Id.ToString("B"), Microsoft.Win32.RegistryValueKind.String)
        k.SetValue("HiddenInstalledApps", lib_.HiddenInstalledApps.ToArray, Microsoft.Win32.RegistryValueKind.MultiString)

        Using folders = k.CreateSubKey("Folders", True),
              items = k.CreateSubKey("Items", True)

            ' Walk the tree depth-first, writing each folder record and then
            ' the records of its items.
            Dim pending As New Stack(Of KeyValuePair(Of LibraryFolder, Guid))
            ' The root's parent is Guid.Empty, written as "" below.
            pending.Push(New KeyValuePair(Of LibraryFolder, Guid)(lib_.Root, Guid.Empty))
            Do While pending.Count > 0
                Dim current = pending.Pop()
                Dim folder = current.Key
                ' Depth-first order only decides the write sequence. Menu order comes from the
                ' Subfolders and Items lists.
                Using fk = folders.CreateSubKey(folder.Id.ToString("B"), True)
                    fk.SetValue("Name", If(folder.Name, ""), Microsoft.Win32.RegistryValueKind.String)
                    fk.SetValue("Parent", If(current.Value = Guid.Empty, "", current.Value.ToString("B")), Microsoft.Win32.RegistryValueKind.String)
                    fk.SetValue("Hidden", If(folder.Hidden, 1, 0), Microsoft.Win32.RegistryValueKind.DWord)
                    fk.SetValue("Sort", CInt(folder.Sort), Microsoft.Win32.RegistryValueKind.DWord)
                    If folder.Layout IsNot Nothing Then
                        fk.SetValue("Layout", folder.Layout.Select(Function(e) e.ToString()).ToArray, Microsoft.Win32.RegistryValueKind.MultiString)
                    End If
                    fk.SetValue("Subfolders", folder.Subfolders.Select(Function(s) s.Id.ToString("B")).ToArray, Microsoft.Win32.RegistryValueKind.MultiString)
                    fk.SetValue("Items", folder.Items.Select(Function(i) i.Id.ToString("B")).ToArray, Microsoft.Win32.RegistryValueKind.MultiString)
                    If folder.IconData IsNot Nothing AndAlso folder.IconData.Length > 0 Then
                        fk.SetValue("Icon", folder.IconData, Microsoft.Win32.RegistryValueKind.Binary)
                    End If
                End Using
                For Each it In folder.Items
                    Using ik = items.CreateSubKey(it.Id.ToString("B"), True)
                        ' Records the owner so an item missing from its folder's Items list can
                        ' still be placed on load.
                        ik.SetValue("Folder", folder.Id.ToString("B"), Microsoft.Win32.RegistryValueKind.String)
                        ik.SetValue("Kind", CInt(it.Kind), Microsoft.Win32.RegistryValueKind.DWord)
                        ik.SetValue("Name", If(it.Name, ""), Microsoft.Win32.RegistryValueKind.String)
                        ' Empty optional values are left out; ReadItem reads absent ones back as
                        ' "" or false, so the round trip is the same.
                        If Not String.IsNullOrEmpty(it.CustomName) Then
                            ik.SetValue("CustomName", it.CustomName, Microsoft.Win32.RegistryValueKind.String)
                        End If
                        ik.SetValue("Path", If(it.Path, ""), Microsoft.Win32.RegistryValueKind.String)
                        If Not String.IsNullOrEmpty(it.Arguments) Then
                            ik.SetValue("Arguments", it.Arguments, Microsoft.Win32.RegistryValueKind.String)
                        End If
                        If Not String.IsNullOrEmpty(it.WorkingDirectory) Then
                            ik.SetValue("WorkingDirectory", it.WorkingDirectory, Microsoft.Win32.RegistryValueKind.String)
                        End If
                        If it.RunAsAdministrator Then ik.SetValue("RunAsAdministrator", 1, Microsoft.Win32.RegistryValueKind.DWord)
                        If it.ShowContents Then ik.SetValue("ShowContents", 1, Microsoft.Win32.RegistryValueKind.DWord)
                        If it.Hidden Then ik.SetValue("Hidden", 1, Microsoft.Win32.RegistryValueKind.DWord)
                        If it.IconData IsNot Nothing AndAlso it.IconData.Length > 0 Then
                            ik.SetValue("Icon", it.IconData, Microsoft.Win32.RegistryValueKind.Binary)
                        End If
                    End Using
                Next
                For Each subfolder In folder.Subfolders
                    pending.Push(New KeyValuePair(Of LibraryFolder, Guid)(subfolder, folder.Id))
                Next
            Loop
        End Using
    End Sub

    Private Class FolderRecord
        Public Folder As LibraryFolder
        Public ParentId As Guid
        Public SubfolderIds As New List(Of Guid)
        Public ItemIds As New List(Of Guid)
    End Class

End Class
