Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Builds and serves a catalog of the launchable apps on the system — a
''' tree of folders mirroring the Start menu folder structure — by scanning
''' the Start menu folders (and, optionally, the apps folder for packaged
''' apps). Desktop entries anywhere on the system are deliberately not
''' searched.
''' </summary>
Public NotInheritable Class AppCatalog
    ''' <summary>The root folder, named after the catalog ("All Apps"). Its
    ''' subfolders are the top-level folders of the Start menu; the apps
    ''' directly in the Start menu itself are on the root.</summary>
    Public Shared Property Root As New CatalogFolder With {.Name = "All Apps"}
    ''' <summary>UTC time of the most recent completed scan.</summary>
    Public Shared Property LastScan As Date = Date.MinValue
    ' Raised on the UI thread when a scan has installed differing contents.
    Public Shared Event Changed As EventHandler
    ' Raised on the UI thread after every scan, changed or not.
    Public Shared Event Scanned As EventHandler
    Private Shared _ui As Threading.SynchronizationContext
    ' Scan-is-running flag and a re-scan request raised while busy.
    Private Shared _scanning As Integer
    Private Shared _rescanRequested As Boolean
    Private Shared ReadOnly Watchers As New List(Of FileSystemWatcher)
    Private Shared WithEvents DebounceTimer As Timer
    Private Shared WithEvents PeriodicTimer As Timer
    ' Shortcut files — the things menu slots point at and launch — by kind.
    ' Bare executables and scripts, without a shortcut, aren't catalogued
    ' (see ScanDirectory).
    Private Shared ReadOnly LaunchableExtensions As New HashSet(Of String)(
        {".lnk", ".url", ".appref-ms", ".website"}, StringComparer.OrdinalIgnoreCase)
    ' The signature of the last installed scan.
    Private Shared _signature As String
    Private Shared _ProgramFoldersOverride As String()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Overrides the folders scanned for the Start menu (each mirroring one
    ''' Start-menu folder), so tests can point the catalog at a scratch
    ''' folder instead of the real Start menu. Null uses the real menu.
    ''' </summary>
    Public Shared Property ProgramFoldersOverride As String()
        Get
            Return _ProgramFoldersOverride
        End Get
        Set(value As String())
            _ProgramFoldersOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Starts the file watchers on the Start menu folders and the periodic
    ''' refresh, then runs a first scan.
    ''' </summary>
    Public Shared Sub Start()
        ' Start must be called on the UI thread. The timers and every installed result go through
        ' this captured context. Without one, RequestRefresh does nothing and scan results are
        ' never installed.
        _ui = Threading.SynchronizationContext.Current
        ' 3000 ms debounce: a burst of file events turns into one scan, run 3 s after the last
        ' event.
        DebounceTimer = New Timer With {.Interval = 3000}
        ' 21600000 ms = 6 hours between unconditional rescans.
        PeriodicTimer = New Timer With {.Interval = 21600000}
        PeriodicTimer.Start()
        For Each folder In ProgramFolders()
            Try
                If Not Directory.Exists(folder) Then Continue For
                Dim watcher As New FileSystemWatcher(folder) With {
                    .IncludeSubdirectories = True,
                    .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite}
                AddHandler watcher.Created, AddressOf OnFileSystemChange
                AddHandler watcher.Deleted, AddressOf OnFileSystemChange
                AddHandler watcher.Renamed, AddressOf OnFileSystemChange
                AddHandler watcher.Changed, AddressOf OnFileSystemChange
                ' A watcher that lost track of changes (buffer overflow) asks
                ' for a full rescan.
                AddHandler watcher.Error, Sub(s, e) RequestRefresh()
                watcher.EnableRaisingEvents = True
                Watchers.Add(watcher)
            Catch ex As Exception
                AppLog.Caught(ex, NameOf(Start))
            End Try
        Next
        Refresh()
    End Sub

    ''' <summary>Stops the file watchers and timers.</summary>
    Public Shared Sub [Stop]()
        For Each watcher In Watchers
            Try
                watcher.Dispose()
            Catch ex As Exception
                AppLog.Caught(ex, NameOf([Stop]))
            End Try
        Next
        Watchers.Clear()
        PeriodicTimer?.Stop()
        DebounceTimer?.Stop()
    End Sub

    Private Shared Sub OnFileSystemChange(sender As Object, e As FileSystemEventArgs)
        RequestRefresh()
    End Sub

    ''' <summary>Requests a best-effort asynchronous rescan.</summary>
    Public Shared Sub RequestRefresh()
        ' Best effort: the request restarts the debounce timer on the UI
        ' thread, and a failure to post it is ignored.
        Try
            ' Watcher events arrive on worker threads. Posting keeps every touch of the debounce
            ' timer on the UI thread. Before Start, _ui is Nothing and the request is dropped.
            _ui?.Post(Sub()
                          ' Stopping and then starting restarts the countdown. Each new event
                          ' pushes the scan back by the full interval.
                          DebounceTimer.Stop()
                          DebounceTimer.Start()
                      End Sub, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Starts a scan on a background thread and installs its result on the
    ''' UI thread. A refresh requested while a scan runs is queued and starts
    ''' when that scan has finished.
    ''' </summary>
    Public Shared Sub Refresh()
        ' Only one scan at a time; a refresh overlapping one queues a re-scan
        ' and returns rather than mutating the catalog from two threads at
        ' once.
        If Threading.Interlocked.Exchange(_scanning, 1) = 1 Then
            _rescanRequested = True
            Return
        End If
        ' The setting is read once, on the calling thread, before the scan thread starts. A change
        ' made during a scan takes effect on the next scan.
        Dim includeStoreApps = Settings.IncludeStoreApps
        ' BelowNormal priority so the rescan doesn't steal CPU from the
        ' launcher's input handling.
        Dim t As New Threading.Thread(
            Sub()
                Dim result As CatalogFolder = Nothing
                Dim signature As String = Nothing
                Try
                    result = Scan(includeStoreApps)
                    ' The signature is built on the scan thread, so the UI thread only compares
                    ' two strings.
                    signature = SignatureOf(result)
                Catch ex As Exception
                    AppLog.Caught(ex, NameOf(Refresh))
                    result = Nothing
                End Try
                Try
                    _ui.Post(Sub()
                                 ' The flag is cleared on the UI thread before the queued re-scan
                                 ' below is started. If it were cleared after, that Refresh call
                                 ' would see the flag still set and only queue another request, so
                                 ' the re-scan would never run.
                                 Threading.Interlocked.Exchange(_scanning, 0)
                                 If result IsNot Nothing Then
                                     ' LastScan moves on every successful scan, even one that
                                     ' found nothing new. A failed scan leaves it unchanged, so
                                     ' RefreshIfOlderThan retries.
                                     LastScan = Date.UtcNow
                                     ' Only a real change of installed apps
                                     ' replaces the catalog and fires Changed.
                                     If Not String.Equals(signature, _signature, StringComparison.Ordinal) Then
                                         ' An unchanged signature keeps the same Root instance.
                                         ' That also keeps the sorted views cached by EnsureSorted
                                         ' valid.
                                         _signature = signature
                                         Root = result
                                         RaiseEvent Changed(Nothing, EventArgs.Empty)
                                     End If
                                 End If
                                 RaiseEvent Scanned(Nothing, EventArgs.Empty)
                                 If _rescanRequested Then
                                     _rescanRequested = False
                                     Refresh()
                                 End If
                             End Sub, Nothing)
                Catch
                    ' If the result can't be posted to the UI thread, the flag is still cleared,
                    ' so later refreshes are not blocked for good. The result of this scan is
                    ' dropped.
                    Threading.Interlocked.Exchange(_scanning, 0)
                End Try
            End Sub) With {.IsBackground = True, .Name = "App catalog", .Priority = Threading.ThreadPriority.BelowNormal}
        ' The scan creates shell COM objects for shortcuts, display names and the apps folder, so
        ' its thread runs in a single-threaded apartment.
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
    End Sub

    Private Shared Sub DebounceTimer_Tick(sender As Object, e As EventArgs) Handles DebounceTimer.Tick
        DebounceTimer.Stop()
        Refresh()
    End Sub

    Private Shared Sub PeriodicTimer_Tick(sender As Object, e As EventArgs) Handles PeriodicTimer.Tick
        Refresh()
    End Sub

    ''' <summary>Rescans when the last scan is at least the given number of minutes old.</summary>
    Public Shared Sub RefreshIfOlderThan(minutes As Integer)
        ' LastScan starts at Date.MinValue, so the first call always scans. A value of zero or
        ' less for minutes always scans too.
        If (Date.UtcNow - LastScan).TotalMinutes >= minutes Then
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The Start menu folders to scan, in order — each mirrors one folder of
    ''' the Start menu. Test-overridable via ProgramFoldersOverride.
    ''' </summary>
    Private Shared Function ProgramFolders() As String()
        If ProgramFoldersOverride IsNot Nothing Then Return ProgramFoldersOverride
        ' The user's Start menu programs, then the common (all-users) ones,
        ' with missing folders dropped.
        Return {
            Environment.GetFolderPath(Environment.SpecialFolder.Programs),
            Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms)
        }.Where(Function(p) Not String.IsNullOrEmpty(p)).ToArray()
    End Function

    Private Shared Function Scan(includeStoreApps As Boolean) As CatalogFolder
        Dim catalog As New CatalogFolder With {.Name = "All Apps"}
        ' All Start-menu subfolders, keyed by the relative path from the Start
        ' menu root ("" for the root itself); the apps directly in the Start
        ' menu root are on the root.
        ' The Startup folders, whose contents launch at sign-in rather than
        ' as usable menu entries, are skipped.
        ' All apps seen so far, keyed ("start:" and the relative shortcut
        ' path, or "store:" and the app id); a shortcut at the same relative
        ' path in both Start menus appears once — in the first folder scanned.
        ' The catalog is built in locals and installed by the caller, so the
        ' live Root is never touched mid-scan.
        Dim folders As New Dictionary(Of String, CatalogFolder)(StringComparer.OrdinalIgnoreCase) From {{"", catalog}}
        ' Shared across both menus and the store apps. The "start:" and "store:" prefixes keep the
        ' two kinds of key from colliding.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim startupFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each p In {Environment.GetFolderPath(Environment.SpecialFolder.Startup),
                       Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)}
            ' The trailing backslash is trimmed so this set matches the trimmed subdirectory paths
            ' compared in ScanDirectory.
            If Not String.IsNullOrEmpty(p) Then startupFolders.Add(p.TrimEnd("\"c))
        Next
        ' Scan each Start menu folder into the catalog, in order.
        For Each programs In ProgramFolders()
            ' Each menu is its own base directory, so relative paths, and the keys made from them,
            ' are the same in both menus.
            ScanDirectory(programs, programs, catalog, folders, seen, startupFolders, 0)
        Next
        ' Packaged apps come from the apps folder (shell:AppsFolder) — a shell
        ' namespace rather than a directory. Each is keyed and launched by its
        ' app id and titled by its display name, and goes on the root.
        If includeStoreApps Then
            Try
                For Each app In EnumerateStoreApps()
                    If seen.Add(app.Key) Then catalog.Apps.Add(app)
                Next
            Catch ex As Exception
                AppLog.Caught(ex, NameOf(Scan))
            End Try
        End If
        ' Pruning runs after the store apps are added and before sorting. The root itself is never
        ' removed, even when it is empty.
        Prune(catalog)
        SortFolder(catalog)
        Return catalog
    End Function

    ''' <summary>
    ''' Adds this directory's shortcuts (see LaunchableExtensions) to
    ''' <paramref name="target"/>, then recurses into its subdirectories,
    ''' building the matching subfolders of <paramref name="target"/> as it
    ''' goes. Bare executables and scripts without their own shortcut are left
    ''' out; so are the folders in <paramref name="skip"/> and anything nested
    ''' more than 12 levels deep.
    ''' </summary>
    Private Shared Sub ScanDirectory(baseDir As String, dir As String, target As CatalogFolder,
            folders As Dictionary(Of String, CatalogFolder), seen As HashSet(Of String),
            skip As HashSet(Of String), depth As Integer)
        ' The top folder is depth 0. Folders down to depth 12 are still read, but their subfolders
        ' are not.
        If depth > 12 Then Return
        ' Entries that can't be accessed are skipped instead of throwing. Hidden and system files
        ' and folders are left out at every level.
        Dim options As New EnumerationOptions With {
            .IgnoreInaccessible = True, .RecurseSubdirectories = False,
            .AttributesToSkip = FileAttributes.Hidden Or FileAttributes.System}
        Try
            For Each file In Directory.EnumerateFiles(dir, "*", options)
                Dim ext = Path.GetExtension(file)
                If Not LaunchableExtensions.Contains(ext) Then Continue For
                Dim rel = Path.GetRelativePath(baseDir, file)
                Dim key = "start:" & rel
                ' The first menu scanned wins a duplicate path. The display name is looked up only
                ' for new entries.
                If seen.Add(key) Then
                    Dim name = ShellDisplayName(file, Path.GetFileNameWithoutExtension(file))
                    target.Apps.Add(New CatalogApp With {.Name = name, .Key = key, .Target = file,
                        .FolderPath = target.RelativePath, .IsApp = LooksLikeApp(file, name)})
                End If
            Next
        Catch ex As Exception
            AppLog.Caught(ex, NameOf(ScanDirectory))
        End Try
        ' Files and subdirectories are enumerated in separate Try blocks. A failure listing files
        ' still lets the subfolders be scanned.
        Try
            For Each subDir In Directory.EnumerateDirectories(dir, "*", options)
                If skip.Contains(subDir.TrimEnd("\"c)) Then Continue For
                Dim rel = Path.GetRelativePath(baseDir, subDir)
                Dim child As CatalogFolder = Nothing
                ' A folder already built from an earlier menu is reused and keeps its first
                ' display name.
                If Not folders.TryGetValue(rel, child) Then
                    child = New CatalogFolder With {
                        .Name = ShellDisplayName(subDir, Path.GetFileName(subDir)),
                        .RelativePath = rel}
                    folders(rel) = child
                    target.Subfolders.Add(child)
                End If
                ScanDirectory(baseDir, subDir, child, folders, seen, skip, depth + 1)
            Next
        Catch ex As Exception
            AppLog.Caught(ex, NameOf(ScanDirectory))
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a menu entry names a program worth launching, judging
    ''' from a shortcut's kind, title and target: website shortcuts, links to
    ''' web, file or mail addresses, entries titled as uninstallers, readmes,
    ''' documentation, help or websites, uninstaller and installer-engine
    ''' targets and documents are left out, while shortcuts to executables,
    ''' scripts and Windows Installer (advertised) programs stay in.
    ''' </summary>
    Public Shared Function LooksLikeApp(file As String, name As String) As Boolean
        Dim ext = Path.GetExtension(file)
        ' A website shortcut is always a link.
        If ext.Equals(".website", StringComparison.OrdinalIgnoreCase) Then Return False
        ' A URL shortcut to a web, file or mail address — or to no readable
        ' address — is a link, however it is titled.
        If ext.Equals(".url", StringComparison.OrdinalIgnoreCase) AndAlso IsWebAddress(UrlOf(file)) Then Return False
        ' Title words that identify an entry as not a program (ordinal match on
        ' the space-framed, lower-cased, symbol-free title).
        Dim title = " " & Regex.Replace((If(name, "")).ToLowerInvariant(), "[^\p{L}\p{N}']+", " ").Trim() & " "
        ' Entries in NotAppWords must be lower case and contain only letters, digits, apostrophes
        ' and single spaces, or they can never match.
        If NotAppWords.Any(Function(w) title.Contains(" " & w & " ")) Then Return False
        ' Only .lnk shortcuts can be checked further; other kinds, and
        ' shortcuts whose target can't be read, count as programs.
        If Not ext.Equals(".lnk", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim target = ShortcutTarget(file)
        If String.IsNullOrEmpty(target) Then Return True
        ' Advertised (Windows Installer) shortcuts point into the Installer
        ' folder and start installed programs.
        Dim installer = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Installer") & "\"
        If target.StartsWith(installer, StringComparison.OrdinalIgnoreCase) Then Return True
        Dim fileName = Path.GetFileName(target).ToLowerInvariant()
        ' Uninstallers, even without a description of their own, never
        ' launch a program.
        If fileName.StartsWith("unins") OrElse fileName.StartsWith("uninst") OrElse fileName.Contains("uninstall") Then
            Return False
        End If
        ' The installer engine itself launches nothing: bare, it opens its
        ' usage listing.
        If fileName = "msiexec.exe" Then
            Return False
        End If
        ' Executables and scripts, and targets without an extension, are
        ' programs; anything else, such as a document, is not.
        Dim targetExt = Path.GetExtension(target)
        ' A target with no extension counts as a program.
        Return targetExt.Length = 0 OrElse AppExtensions.Contains(targetExt)
    End Function

    ''' <summary>True when the address is missing or is a web, file or mail address.</summary>
    Private Shared Function IsWebAddress(url As String) As Boolean
        ' A .url file with no URL= line is treated as a link and so left out.
        Return url Is Nothing OrElse
               url.StartsWith("http:", StringComparison.OrdinalIgnoreCase) OrElse
               url.StartsWith("https:", StringComparison.OrdinalIgnoreCase) OrElse
               url.StartsWith("file:", StringComparison.OrdinalIgnoreCase) OrElse
               url.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The address a URL shortcut points at, or Nothing.</summary>
    Private Shared Function UrlOf(file As String) As String
        ' A shortcut file is a few lines, never megabytes; a larger one is no
        ' shortcut.
        Try
            ' 65536 bytes = 64 KiB.
            If New FileInfo(file).Length > 65536 Then Return Nothing
            ' The address sits on the section's URL= line.
            For Each raw In IO.File.ReadLines(file)
                Dim line = raw.Trim()
                ' The first URL= line in the file wins, whatever section it sits in.
                If line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase) Then Return line.Substring(4).Trim()
            Next
        Catch ex As Exception
            AppLog.Caught(ex, NameOf(UrlOf))
        End Try
        Return Nothing
    End Function

    ' Title words and phrases that mark a menu entry as not a program.
    Private Shared ReadOnly NotAppWords As String() = {
        "uninstall", "uninstaller", "uninst", "deinstall", "remove",
        "readme", "read me", "release notes", "what's new", "whats new",
        "changelog", "change log", "license", "licence", "eula",
        "documentation", "user guide", "user's guide", "manual", "help",
        "website", "web site", "homepage", "home page", "on the web",
        "support", "faq", "register", "registration", "visit",
        "check for updates", "send feedback", "report a bug"}

    ''' <summary>
    ''' The extensions of a shortcut's target that read as installed programs,
    ''' whatever the language their scripts are written in.
    ''' </summary>
    Private Shared ReadOnly AppExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".exe", ".msc", ".cpl", ".appref-ms", ".bat", ".cmd", ".vbs", ".ps1", ".jar"}

    ''' <summary>
    ''' The full path of what a shortcut points at, or an empty string when
    ''' the shortcut couldn't be read.
    ''' </summary>
    Private Shared Function ShortcutTarget(lnk As String) As String
        Dim shell As NativeMethods.IShellLinkW = Nothing
        Try
            shell = DirectCast(NativeMethods.CreateComObject(NativeMethods.CLSID_ShellLink), NativeMethods.IShellLinkW)
            DirectCast(shell, NativeMethods.IPersistFile).Load(lnk, 0)
            Dim sb As New StringBuilder(1024)
            ' The raw path leaves environment variables unexpanded, so they are expanded below.
            ' Surrounding quotes are stripped first.
            shell.GetPath(sb, sb.Capacity, IntPtr.Zero, 4)   ' 4 = SLGP_RAWPATH
            Return Environment.ExpandEnvironmentVariables(sb.ToString().Trim().Trim(""""c))
        Catch ex As Exception
            AppLog.Caught(ex, NameOf(ShortcutTarget))
            Return ""
        Finally
            ' The COM object is released on every path, including a failed Load.
            If shell IsNot Nothing Then Marshal.ReleaseComObject(shell)
        End Try
    End Function

    ' Sorted views of an unchanged catalog, cached between opens — so
    ' reopening the menu sorts the long all-apps list only when a scan has
    ' rebuilt it.
    Private Shared _sortedFor As CatalogFolder
    Private Shared _allSorted, _simpleSorted As List(Of CatalogApp)

    ''' <summary>
    ''' The catalog's programs (see IsApp) sorted by name, skipping repeated
    ''' names so a duplicated shortcut shows once.
    ''' </summary>
    Public Shared Function SimpleAppsSorted() As List(Of CatalogApp)
        EnsureSorted()
        ' A copy is returned so callers can change their list without altering the cache.
        Return New List(Of CatalogApp)(_simpleSorted)
    End Function

    Private Shared Sub EnsureSorted()
        ' Re-sort only when the catalog has been replaced (a new scan
        ' installed different contents and swapped the Root in); reopening
        ' the menu reuses the cached, already-sorted views.
        Dim current = Root
        If Not ReferenceEquals(_sortedFor, current) OrElse _allSorted Is Nothing Then
            Dim all = current.AllApps().ToList()
            all.Sort(Function(a, b) MenuLayout.CompareNames(a.Name, b.Name))
            ' Only entries that pass IsApp claim a name, because AndAlso short-circuits. A
            ' non-program never hides a program that shares its title. Of same-named programs, the
            ' first in sort order is kept.
            Dim seen As New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
            _simpleSorted = all.Where(Function(a) a.IsApp AndAlso seen.Add(a.Name.Trim())).ToList()
            _allSorted = all
            _sortedFor = current
        End If
    End Sub

    Private Shared Function ShellDisplayName(path As String, fallback As String) As String
        Try
            Dim info As New NativeMethods.SHFILEINFO
            ' The return value is ignored. A blank display name falls back to the file name below.
            NativeMethods.SHGetFileInfo(path, 0, info, CUInt(Marshal.SizeOf(info)), &H200UI)   ' SHGFI_DISPLAYNAME
            If Not String.IsNullOrWhiteSpace(info.szDisplayName) Then
                ' A shortcut is titled by its name, without the shortcut's
                ' extension.
                Dim name = info.szDisplayName
                ' Only the .lnk and .url extensions are stripped from a shell name that still
                ' shows them. Other shortcut kinds keep theirs.
                If name.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) OrElse
                   name.EndsWith(".url", StringComparison.OrdinalIgnoreCase) Then
                    name = IO.Path.GetFileNameWithoutExtension(name)
                End If
                Return name
            End If
        Catch ex As Exception
            AppLog.Caught(ex, NameOf(ShellDisplayName))
        End Try
        Return fallback
    End Function

    ''' <summary>Removes folders that hold no apps, at any level.</summary>
    Private Shared Sub Prune(folder As CatalogFolder)
        For Each subfolder In folder.Subfolders
            Prune(subfolder)
        Next
        ' Children are pruned first, so a folder that held only empty folders is removed too.
        folder.Subfolders.RemoveAll(Function(f) f.Apps.Count = 0 AndAlso f.Subfolders.Count = 0)
    End Sub

    ''' <summary>Sorts a folder's apps and subfolders, recursively.</summary>
    Private Shared Sub SortFolder(folder As CatalogFolder)
        folder.Apps.Sort(Function(a, b) MenuLayout.CompareNames(a.Name, b.Name))
        folder.Subfolders.Sort(Function(a, b) MenuLayout.CompareNames(a.Name, b.Name))
        For Each subfolder In folder.Subfolders
            SortFolder(subfolder)
        Next
    End Sub

    ''' <summary>
    ''' Every entry in the catalog, sorted by name — the full source for the
    ''' all-apps menu. Cached between opens like the simple apps list.
    ''' </summary>
    Public Shared Function AllAppsSorted() As List(Of CatalogApp)
        EnsureSorted()
        Return New List(Of CatalogApp)(_allSorted)
    End Function

    Public Shared Function FindByKey(key As String) As CatalogApp
        ' This walks the whole tree on every call and returns the first case-insensitive match.
        Return Root.AllApps().FirstOrDefault(Function(a) String.Equals(a.Key, key, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The packaged apps listed in the apps folder (shell:AppsFolder), each
    ''' with its display name and the app id it is started by. Entries without
    ''' a launchable app id or without a name are dropped.
    ''' </summary>
    Private Shared Iterator Function EnumerateStoreApps() As IEnumerable(Of CatalogApp)
        Dim appsFolder As Object = Nothing
        ' A non-zero result leaves the store apps out, and the iterator yields nothing.
        If NativeMethods.SHCreateItemFromParsingName("shell:AppsFolder", IntPtr.Zero, NativeMethods.IID_IShellItem, appsFolder) <> 0 OrElse appsFolder Is Nothing Then Exit Function
        Dim folder = DirectCast(appsFolder, NativeMethods.IShellItem)
        Dim en As Object = Nothing
        Try
            ' On failure the folder is released here, because the Finally below is not reached
            ' yet.
            folder.BindToHandler(IntPtr.Zero, NativeMethods.BHID_EnumItems, NativeMethods.IID_IEnumShellItems, en)
        Catch ex As Exception
            AppLog.Caught(ex, NameOf(EnumerateStoreApps))
            Marshal.ReleaseComObject(folder)
            Exit Function
        End Try
        Dim items = DirectCast(en, NativeMethods.IEnumShellItems)
        ' Items are collected before anything is yielded, so every COM object is released before
        ' the caller sees the first app. The work runs only when the result is enumerated, which
        ' happens inside Scan's Try.
        Dim found As New List(Of CatalogApp)
        ' The listing is capped at 5000 items, so a misbehaving enumerator
        ' can't hold up the scan.
        Try
            Dim fetched As UInteger
            Dim count = 0
            Do
                Dim item As NativeMethods.IShellItem = Nothing
                ' Next returns zero only when it fetched an item. Any other result, or a fetch
                ' count of zero, ends the listing.
                If items.Next(1, item, fetched) <> 0 OrElse fetched = 0 Then Exit Do
                If item Is Nothing Then Exit Do
                Try
                    Dim parsing As IntPtr
                    item.GetDisplayName(&H80018001UI, parsing)   ' SIGDN_PARENTRELATIVEPARSING
                    Dim appId = NativeMethods.TakeCoTaskString(parsing)
                    ' Real app ids carry a '!'; the app framework's own
                    ' internal identifiers don't, and can't be launched.
                    If appId.Contains("!"c) Then
                        item.GetDisplayName(0, parsing)   ' SIGDN_NORMALDISPLAY
                        Dim name = NativeMethods.TakeCoTaskString(parsing)
                        If name.Length > 0 Then found.Add(New CatalogApp With {.Name = name, .Key = "store:" & appId, .Target = appId, .IsStoreApp = True})
                    End If
                Catch ex As Exception
                    AppLog.Caught(ex, NameOf(EnumerateStoreApps))
                Finally
                    ' Every fetched item is released, whether it was kept, skipped or failed.
                    Marshal.ReleaseComObject(item)
                End Try
                ' Every item fetched counts toward the 5000 cap, including the ones dropped.
                count += 1
            Loop While count < 5000
        Finally
            Marshal.ReleaseComObject(items)
            Marshal.ReleaseComObject(folder)
        End Try
        For Each app In found
            Yield app
        Next
    End Function

    ''' <summary>
    ''' Everything worth detecting in the catalog — installed apps, menu
    ''' folders and their titles — reduced to a fingerprint, so a rescan that
    ''' found nothing new leaves the catalog, and everything derived from it,
    ''' untouched.
    ''' </summary>
    Private Shared Function SignatureOf(folder As CatalogFolder) As String
        Dim sb As New StringBuilder
        Dim append As Action(Of CatalogFolder) = Nothing
        append = Sub(f)
                     ' The string holds each folder's path and name, and each app's key, name,
                     ' target and IsApp flag. It is built after sorting, so the same contents
                     ' always give the same string. Toggling store apps changes the "store:"
                     ' entries and therefore the signature.
                     sb.Append(">"c).Append(f.RelativePath).Append("|"c).Append(f.Name).Append(vbLf)
                     For Each app In f.Apps
                         sb.Append(app.Key).Append("|"c).Append(app.Name).Append("|"c).Append(app.Target).Append("|"c).Append(If(app.IsApp, "1", "0")).Append(vbLf)
                     Next
                     For Each c In f.Subfolders
                         append(c)
                     Next
                 End Sub
        append(folder)
        Return sb.ToString()
    End Function
End Class
