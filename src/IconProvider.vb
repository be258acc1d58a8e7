Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports LaunchFromSystray.NativeMethods

Public NotInheritable Class IconProvider
    Private Shared _ui As Threading.SynchronizationContext

    ' A memory ceiling. When the cache reaches this many entries it is
    ' emptied and starts over, because an unbounded dictionary is a leak.
    Private Const MaxCacheEntries As Integer = 6000

    Private Shared ReadOnly Cache As New Dictionary(Of String, Bitmap)
    Private Shared ReadOnly CacheLock As New Object

    ' Keys we've asked the worker about but which haven't come back yet,
    ' and who wants telling when they do.
    Private Shared ReadOnly Pending As New Dictionary(Of String, List(Of Action(Of Bitmap)))

    ' One queue, drained by two background threads.
    Private Shared ReadOnly Queue As New BlockingCollection(Of KeyValuePair(Of String, Func(Of Bitmap)))

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Starts the loader threads. They park in the queue and cost nothing
    ''' until the first uncached icon is asked for.
    ''' </summary>
    Public Shared Sub Initialize()
        ' Captures the calling thread's context, so this must run on the UI thread. Called from a
        ' thread with no context, _ui stays Nothing and onLoaded callbacks are never run.
        _ui = Threading.SynchronizationContext.Current
        ' The disk cache starts reading here, before anything calls GetImage.
        ' The read itself runs on the thread pool.
        DiskCache.Load()
        ' Two consumers share the one queue, so one slow shell or network lookup does not hold up
        ' every other icon.
        For n = 1 To 2
            Dim t As New Threading.Thread(AddressOf WorkerLoop) With {
                .IsBackground = True,
                .Name = "Icon loader " & n,
                .Priority = Threading.ThreadPriority.BelowNormal
            }
            ' STA because most of this work is on the shell: IShellItemImageFactory
            ' expects an STA caller.
            t.SetApartmentState(Threading.ApartmentState.STA)
            ' Background threads do not keep the process alive at exit, even while blocked on the
            ' queue.
            t.Start()
        Next
    End Sub

    Private Shared Sub WorkerLoop()
        ' Resolve the icon on this thread, where the blocking IO belongs,
        ' then run the callbacks on the UI thread.
        For Each item In Queue.GetConsumingEnumerable()
            Dim bmp As Bitmap = Nothing
            Try
                ' A loader that throws is treated like one that returned Nothing. Pending is still
                ' cleared below, so a later GetImage queues a new attempt.
                bmp = item.Value.Invoke()
            Catch ex As Exception
                AppLog.Caught(ex)
                bmp = Nothing
            End Try

            ' This outer Try keeps one bad item from ending the loop, which would leave this
            ' thread dead and its queue items unserved.
            Try
                Dim callbacks As List(Of Action(Of Bitmap)) = Nothing

                Dim diskThrottled As Boolean = False
                ' Put encodes PNG bytes, so it runs before CacheLock is taken to keep GetImage
                ' callers from waiting on the encoding.
                If bmp IsNot Nothing Then diskThrottled = Not DiskCache.Put(item.Key, bmp)
                SyncLock CacheLock
                    If bmp IsNot Nothing Then
                        ' The same bytes were already stored; if memory already
                        ' holds this icon, keep that one.
                        If diskThrottled AndAlso Cache.ContainsKey(item.Key) Then
                            ' With bmp cleared, the waiting callbacks are removed below but not
                            ' invoked. Callers keep whatever GetImage already returned to them.
                            bmp.Dispose()
                            bmp = Nothing
                        Else
                            Store(item.Key, bmp)
                        End If
                    End If
                    ' This runs even when loading failed, so a failed key leaves Pending and can
                    ' be requested again.
                    If Pending.TryGetValue(item.Key, callbacks) Then
                        ' One delivery per key.
                        Pending.Remove(item.Key)
                    End If
                End SyncLock

                If bmp IsNot Nothing AndAlso callbacks IsNot Nothing AndAlso _ui IsNot Nothing Then
                    ' Copied to a local so the posted lambda keeps this iteration's bitmap.
                    Dim loaded As Bitmap = bmp
                    _ui.Post(Sub()
                                 For Each cb In callbacks
                                     Try
                                         cb.Invoke(loaded)
                                     Catch ex As Exception
                                         AppLog.Caught(ex)
                                     End Try
                                 Next
                             End Sub, Nothing)
                End If
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
        Next
    End Sub

    ' Cache is only ever touched with CacheLock held, and everything
    ' that calls this expects to already be holding it.
    Private Shared Sub Store(key As String, bmp As Bitmap)
        ' Clearing drops stock and self entries too. Bitmaps are not disposed, since GetImage
        ' hands these same instances to callers.
        If Cache.Count >= MaxCacheEntries Then Cache.Clear()
        Cache(key) = bmp
    End Sub

    ''' <summary>
    ''' True if GetImage would hand back the real bitmap for this source
    ''' right now, with no disk read and no worker-queue wait.
    ''' </summary>
    Public Shared Function IsCached(source As IconSource, size As Integer) As Boolean
        ' A missing source, and the kinds GetImage builds synchronously, never need a disk read or
        ' worker wait.
        If source Is Nothing Then Return True
        Select Case source.Kind
            Case IconSourceKind.Stock, IconSourceKind.Data, IconSourceKind.Self : Return True
        End Select
        ' Same default as GetImage, so the key matches the one it would look up.
        If size <= 0 Then size = 16
        SyncLock CacheLock
            Return Cache.ContainsKey(source.Key(size))
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves icons that the disk cache already holds for these sources into
    ''' the memory cache ahead of time. Runs on the thread pool, so the UI
    ''' thread never waits for it.
    ''' </summary>
    Public Shared Sub Prewarm(sources As IEnumerable(Of IconSource), size As Integer)
        If size <= 0 Then size = 16
        ' Snapshot taken on the calling thread, skipping nulls, so the pool thread never
        ' enumerates the caller's sequence.
        Dim list = sources.Where(Function(s) s IsNot Nothing).ToList()
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                   Try
                                       ' Walk it in order, one at a time.
                                       For Each s In list
                                           ' DiskCache.Has can block up to ten seconds for the
                                           ' initial load, which is why this walk is on the thread
                                           ' pool. Each GetImage here also queues a worker reload,
                                           ' with no callback.
                                           If s.Kind <> IconSourceKind.Stock AndAlso
                                              s.Kind <> IconSourceKind.Self AndAlso
                                              s.Kind <> IconSourceKind.Data AndAlso
                                              DiskCache.Has(s.Key(size)) Then
                                               ' Pulls it from the disk cache into memory.
                                               GetImage(s, size)
                                           End If
                                       Next
                                   Catch ex As Exception
                                       AppLog.Caught(ex)
                                   End Try
                               End Sub)
    End Sub

    ''' <summary>
    ''' Returns the icon for source at size. Stock glyphs, the app's own logo
    ''' and embedded data are produced right away; everything else is taken
    ''' from memory or the disk cache if possible and is also queued for a
    ''' fresh load on a worker thread. Until that is done the caller gets the
    ''' disk copy or a stock fallback, and onLoaded fires on the UI thread
    ''' once the loaded icon is there.
    ''' </summary>
    Public Shared Function GetImage(source As IconSource, size As Integer, Optional onLoaded As Action(Of Bitmap) = Nothing) As Bitmap
        If size <= 0 Then size = 16
        ' The key includes size, so one source at two sizes takes two cache entries.
        Dim key = source.Key(size)

        ' Most of the time the icon is already in memory.
        Dim fromMem As Bitmap
        SyncLock CacheLock
            fromMem = Nothing
            If Cache.TryGetValue(key, fromMem) Then Return fromMem
        End SyncLock

        Select Case source.Kind
            Case IconSourceKind.Stock
                ' System icons: cheap enough to pull straight off the shell,
                ' so they skip the disk cache entirely.
                Return GetStock(source.StockId, size)

            Case IconSourceKind.Self
                Dim appBmp As Bitmap = AppInfo.AppBitmap(size)
                SyncLock CacheLock : Store(key, appBmp) : End SyncLock
                Return appBmp

            Case IconSourceKind.Data
                ' Undecodable data is not cached under key, so every call decodes it again and
                ' returns the fallback.
                Dim decoded As Bitmap = IconTools.FromBytes(source.Data)
                If decoded IsNot Nothing Then
                    Dim scaled = IconTools.Scale(decoded, size)
                    decoded.Dispose()
                    SyncLock CacheLock : Store(key, scaled) : End SyncLock
                    Return scaled
                End If
                Return GetStock(source.FallbackStock, size)
        End Select

        ' Everything else may be waiting in the disk cache.

        Dim fromDisk As Bitmap = Nothing

        ' Memory is checked again under the lock because a worker may have stored the key since
        ' the first check. Take removes the disk entry, so doing it under CacheLock keeps two
        ' callers from racing for it.
        SyncLock CacheLock
            Dim cached As Bitmap = Nothing
            If Cache.TryGetValue(key, cached) Then Return cached
            ' Gate is acquired inside CacheLock here, so nothing may take CacheLock while holding
            ' Gate. Take can also wait up to 300 ms while CacheLock is held.
            fromDisk = DiskCache.Take(key)
            If fromDisk IsNot Nothing Then Store(key, fromDisk)
        End SyncLock

        Dim makeIcon As Func(Of Bitmap)
        Select Case source.Kind
            Case IconSourceKind.Path
                Dim filePath = source.Value
                makeIcon = Function() LoadPathIcon(filePath, size)
            Case IconSourceKind.AppsFolder
                Dim appId = source.Value
                makeIcon = Function() LoadShellItemIcon("shell:AppsFolder\" & appId, size)
            Case IconSourceKind.ShellItem
                Dim itemName = source.Value
                makeIcon = Function() LoadShellItemIcon(itemName, size)
            ' Any other kind has Value read as a file extension.
            Case Else
                Dim ext = source.Value
                makeIcon = Function() LoadExtensionIcon(ext, size)
        End Select

        ' Queue the blocking IO for the loader threads.
        SyncLock CacheLock
            Dim existingCallbacks As List(Of Action(Of Bitmap)) = Nothing

            ' A fresh load is queued even when a disk copy was found, so stale disk entries get
            ' replaced.
            If Pending.TryGetValue(key, existingCallbacks) Then
                ' Request already in flight: join it.
                If onLoaded IsNot Nothing Then existingCallbacks.Add(onLoaded)
            Else
                ' New request: enqueue and track.
                Pending(key) = New List(Of Action(Of Bitmap))()
                If onLoaded IsNot Nothing Then Pending(key).Add(onLoaded)
                ' Added while CacheLock is held. The worker takes CacheLock before reading
                ' Pending, so the Pending entry always exists before this key can finish.
                Queue.Add(New KeyValuePair(Of String, Func(Of Bitmap))(key, makeIcon))
            End If
        End SyncLock

        ' Until the real icon arrives, the disk copy or the fallback stands in.
        Return If(fromDisk, GetStock(source.FallbackStock, size))
    End Function

    Public Shared Sub ClearCache()
        SyncLock CacheLock
            ' ToList materialises the query before Clear; the LINQ query is lazy over Cache.
            Dim keep = (From p In Cache
                    Where p.Key.StartsWith("stock:") OrElse p.Key.StartsWith("self|")).ToList()
            Cache.Clear()
            For Each p In keep
                Cache(p.Key) = p.Value
            Next
        End SyncLock
        ' Schedules a save of an empty disk cache about 30 seconds later.
        DiskCache.Clear()
    End Sub

    ''' <summary>
    ''' Flush the on-disk icon cache now, in case we are closing fast.
    ''' </summary>
    Public Shared Sub SaveCache()
        DiskCache.Save()
    End Sub

    ''' <summary>
    ''' Fetches a stock shell glyph at size, or a blank bitmap if the shell
    ''' has none.
    ''' </summary>
    Public Shared Function GetStock(id As Integer, size As Integer) As Bitmap
        ' The "stock:" prefix is what ClearCache keeps and what DiskCache.Put skips.
        Dim key As String = $"stock:{id}|{size}"
        SyncLock CacheLock
            Dim bmp As Bitmap = Nothing
            If Cache.TryGetValue(key, bmp) Then Return bmp
        End SyncLock
        Dim result As Bitmap = Nothing

        Try
            ' cbSize must hold the structure size before the call. A zero HRESULT means success.
            Dim info = New SHSTOCKICONINFO With {.cbSize = Marshal.SizeOf(GetType(SHSTOCKICONINFO))}
            If SHGetStockIconInfo(id, 0, info) = 0 Then _
                    result = IconTools.ExtractIcon(info.szPath, info.iIcon, size)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try

        ' A blank bitmap is cached as well, so an unknown id is not looked up again while its
        ' entry lasts.
        If result Is Nothing Then result = New Bitmap(size, size)
        ' Keeping them in the cache saves extracting them again on every
        ' request; ClearCache keeps them too.
        SyncLock CacheLock : Store(key, result) : End SyncLock
        Return result
    End Function

    Private Shared Function LoadPathIcon(path As String, size As Integer) As Bitmap
        ' A path that doesn't answer quickly isn't a place to block.
        If SafeIO.Probe(path, 1500) <> PathState.Exists Then Return Nothing

        ' A file path is also a parsing name for the shell.
        Return LoadShellItemIcon(path, size)
    End Function

    ''' <summary>
    ''' Asks the shell for its best idea of what parsingName (a path, a
    ''' known-folder alias or an AppsFolder entry) looks like, scaled to
    ''' exactly size.
    ''' </summary>
    Private Shared Function LoadShellItemIcon(parsingName As String, size As Integer) As Bitmap
        Dim hbitmap As IntPtr
        Dim factory As Object = Nothing
        Try
            If SHCreateItemFromParsingName(parsingName, IntPtr.Zero, IID_IShellItemImageFactory, factory) <> 0 OrElse
                   factory Is Nothing Then Return Nothing
            Dim reqSize = New NativeSize With {.cx = size, .cy = size}
            ' SIIGBF_ICONONLY asks for the icon, not a thumbnail. The shell may return another
            ' size, which is rescaled below.
            If CType(factory, IShellItemImageFactory).GetImage(reqSize,
                   SIIGBF.SIIGBF_ICONONLY, hbitmap) <> 0 Then Return Nothing
            Dim bmp = IconTools.TakeHBitmap(hbitmap)
            If bmp IsNot Nothing AndAlso (bmp.Width <> size OrElse bmp.Height <> size) Then
                Dim scaled = IconTools.Scale(bmp, size)
                bmp.Dispose()
                bmp = scaled
            End If
            Return bmp
        Catch ex As Exception
            AppLog.Caught(ex)
            Return Nothing
        Finally
            ' Releases the COM object on this STA thread instead of leaving it to the finaliser.
            If factory IsNot Nothing AndAlso Marshal.IsComObject(factory) Then Marshal.ReleaseComObject(factory)
        End Try
    End Function

    ''' <summary>
    ''' The shell's icon for files with the given extension, looked up by
    ''' attributes alone, without any file on disk.
    ''' </summary>
    Private Shared Function LoadExtensionIcon(ext As String, size As Integer) As Bitmap
        Try
            Dim inf = New SHFILEINFO()
            ' SHGFI_SMALLICON only at 16 or less; larger requests get the large icon and are
            ' rescaled. Only width is compared.
            Dim flags As UInteger = SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES Or (If(size <= 16, SHGFI_SMALLICON, 0))

            ' With SHGFI_USEFILEATTRIBUTES the name need not exist. For example, ".txt" becomes
            ' "file.txt" and "." becomes "file". The return value is not checked.
            SHGetFileInfo(If(ext = ".", "file", "file" & ext), FILE_ATTRIBUTE_NORMAL,
                          inf, CUInt(Marshal.SizeOf(inf)), flags)

            Dim bmp = IconTools.TakeIcon(inf.hIcon)
            If bmp IsNot Nothing AndAlso bmp.Width <> size Then
                Dim scaled = IconTools.Scale(bmp, size)
                bmp.Dispose()
                bmp = scaled
            End If

            Return bmp
        Catch ex As Exception
            AppLog.Caught(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps icons that are slow to load (from the shell, from files, from
    ''' app entries) in a file between runs, and drops those that have not
    ''' been used for a number of sessions.
    ''' </summary>
    Private NotInheritable Class DiskCache

        ''' <summary>
        ''' Load rejects any file whose header differs, so changing this string discards existing
        ''' caches.
        ''' </summary>
        Private Const Magic As String = "LFS-ICONS-2"
        Private Const MaxEntries As Integer = 6000

        ' Entries not used for more than this many sessions are dropped on save.
        Private Const KeepForSessions As Integer = 20

        Private NotInheritable Class Entry
            Public Data() As Byte
            Public LastUsed As Integer
        End Class

        Private Shared ReadOnly Gate As New Object

        ' Load() fills Unused with every entry from the file. Take() and Put()
        ' move entries to Used. Save() writes Used and the recent part of
        ' Unused back out.
        Private Shared ReadOnly Unused As New Dictionary(Of String, Entry)
        Private Shared ReadOnly Used As New Dictionary(Of String, Entry)
        ''' <summary>
        ''' Load replaces this with the file's session plus one.
        ''' </summary>
        Private Shared _session As Integer = 1    ' first ever session numbers 1
        ' Set once Load() has finished, whether or not it found a file.
        Private Shared ReadOnly _loaded As New Threading.ManualResetEventSlim(False)

        ' A Take before the load has finished waits briefly once; if that
        ' times out, later misses stop waiting.
        Private Shared _gaveUpWaiting As Boolean

        ' Changes are written by a timer, 30 seconds after the last change,
        ' so that a screenful of icons goes into one write.
        Private Shared _dirty As Boolean
        Private Shared _saveTimer As Threading.Timer

        Private Shared ReadOnly Property FilePath As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "Wellatec", "Launch From Systray", "IconCache.bin")
            End Get
        End Property

        ''' <summary>
        ''' Kicks the reader onto the thread pool so that no caller waits behind it.
        ''' </summary>
        Public Shared Sub Load()
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                             Try
                                                 Dim cachePath = FilePath
                                                 ' Returning here still runs Finally, so _loaded is
                                                 ' set even with no file.
                                                 If Not File.Exists(cachePath) Then Return
                                                 Using br = New BinaryReader(File.OpenRead(cachePath), Text.Encoding.UTF8)
                                                     ' Any early return drops everything; parsed entries
                                                     ' are merged only after the whole file reads.
                                                     If br.ReadString() <> Magic Then Return
                                                     Dim lastSession = br.ReadInt32()
                                                     Dim n = br.ReadInt32()
                                                     ' Bounds stop a corrupt count from allocating a huge
                                                     ' dictionary.
                                                     If lastSession < 0 OrElse n < 0 OrElse n > 12000 Then Return
                                                     Dim parsed = New Dictionary(Of String, Entry)(n)
                                                     For i = 1 To n
                                                         Dim key = br.ReadString()
                                                         Dim lastUsed = br.ReadInt32()
                                                         Dim length = br.ReadInt32()
                                                         ' Each entry is capped at 1 MiB (1048576 bytes).
                                                         If length <= 0 OrElse length > 1048576 Then Return
                                                         parsed(key) = New Entry With {.Data = br.ReadBytes(length), .LastUsed = lastUsed}
                                                     Next
                                                     SyncLock Gate
                                                         _session = lastSession + 1
                                                         ' Entries taken or put before the file was read are
                                                         ' fresher than anything in it: they stay, stamped
                                                         ' with this session.
                                                         For Each entry In Used.Values
                                                             entry.LastUsed = _session
                                                         Next
                                                         For Each p In parsed
                                                             If Not Used.ContainsKey(p.Key) Then Unused(p.Key) = p.Value
                                                         Next
                                                     End SyncLock
                                                 End Using
                                             Catch ex As Exception
                                                 AppLog.Caught(ex)
                                             Finally
                                                 ' Set even when reading failed, so Has and Take
                                                 ' never wait on a load that died.
                                                 _loaded.Set()
                                             End Try
                                         End Sub)
        End Sub

        ''' <summary>
        ''' Is a cached icon ready for this key? Waits up to ten seconds for
        ''' the initial load to finish first.
        ''' </summary>
        Public Shared Function Has(key As String) As Boolean
            ' The wait result is ignored. After ten seconds the answer comes from whatever has
            ' loaded.
            _loaded.Wait(10000)
            SyncLock Gate
                Return Unused.ContainsKey(key)
            End SyncLock
        End Function

        Public Shared Function Take(key As String) As Bitmap
            Try
                ' The first miss waits out the last bit of loading.
                If Not _loaded.IsSet Then
                    ' After one 300 ms timeout, misses return at once until loading completes.
                    ' Once _loaded is set, this branch is skipped.
                    If _gaveUpWaiting Then Return Nothing
                    If Not _loaded.Wait(300) Then
                        _gaveUpWaiting = True
                        Return Nothing
                    End If
                End If
                Dim e As Entry = Nothing
                SyncLock Gate
                    If Not Unused.TryGetValue(key, e) Then Return Nothing
                    ' The entry moves to Used, so a second Take for the same key returns Nothing.
                    ' Memory holds it after that.
                    Unused.Remove(key)
                    ' Last used is 'now' now, so it will stay on disk next save.
                    e.LastUsed = _session
                    Used(key) = e
                End SyncLock
                ' Decoding runs after Gate is released.
                Return IconTools.FromBytes(e.Data)
            Catch ex As Exception
                AppLog.Caught(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Stores a freshly loaded icon for the disk. Returns False only when
        ''' the very same bytes were already stored under this key.
        ''' </summary>
        Public Shared Function Put(key As String, bmp As Bitmap) As Boolean
            Try
                ' True for these prefixes so the worker never treats them as duplicates. They are
                ' never written to disk.
                If key.StartsWith("stock:") OrElse key.StartsWith("self|") OrElse key.StartsWith("data:") Then Return True
                Dim bytes = IconTools.ToPng(bmp)
                SyncLock Gate
                    Dim old As Entry = Nothing
                    If Not Used.TryGetValue(key, old) Then Unused.TryGetValue(key, old)
                    Unused.Remove(key)
                    ' Replaced even when identical, so LastUsed moves to this session.
                    Used(key) = New Entry With {.Data = bytes, .LastUsed = _session}
                    _dirty = True
                    If old IsNot Nothing AndAlso old.Data.SequenceEqual(bytes) Then
                        ' Nothing new. Still write a save later so the
                        ' LastUsed values stay accurate.
                        ScheduleSaveLocked()
                        Return False
                    End If
                End SyncLock
                ScheduleSave()
                Return True
            Catch ex As Exception
                AppLog.Caught(ex)
                ' On failure the worker still stores the bitmap in memory.
                Return True
            End Try
        End Function

        Public Shared Sub Clear()
            SyncLock Gate
                Unused.Clear()
                Used.Clear()
                _dirty = True
            End SyncLock
            ScheduleSave()
        End Sub

        Private Shared Sub ScheduleSave()
            SyncLock Gate
                ScheduleSaveLocked()
            End SyncLock
        End Sub

        Private Shared Sub ScheduleSaveLocked()
            If _saveTimer Is Nothing Then
                ' A one-shot timer that each change pushes back. Changes at 0 s and 20 s give a
                ' single write at 50 s.
                _saveTimer = New Threading.Timer(Sub(state) Save(), Nothing, 30000, Threading.Timeout.Infinite)
            Else
                _saveTimer.Change(30000, Threading.Timeout.Infinite)
            End If
        End Sub

        ''' <summary>
        ''' Writes the disk cache to a temporary file, then replaces the cache
        ''' file with it.
        ''' </summary>
        Public Shared Sub Save()
            Try

                Dim current As Integer
                Dim entries As List(Of KeyValuePair(Of String, Entry))
                SyncLock Gate
                    ' With nothing changed since the last write, Save does nothing.
                    If Not _dirty Then Return
                    _dirty = False
                    current = _session

                    ' Everything used this session is kept; of the rest, only
                    ' what was used within KeepForSessions sessions, newest
                    ' first. Keep at most MaxEntries.
                    entries = Used.Concat(From u In Unused
                                          Where current - u.Value.LastUsed <= KeepForSessions
                                          Order By u.Value.LastUsed Descending).Take(MaxEntries).ToList()
                End SyncLock

                Dim target = FilePath
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                ' The temporary file sits beside the target, so the move is a rename within one
                ' directory.
                Dim tmp = target & ".tmp"
                Using bw = New BinaryWriter(File.Create(tmp), Text.Encoding.UTF8)
                    bw.Write(Magic)
                    bw.Write(current)
                    bw.Write(entries.Count)
                    For Each e In entries
                        bw.Write(e.Key)
                        bw.Write(e.Value.LastUsed)
                        bw.Write(e.Value.Data.Length)
                        bw.Write(e.Value.Data)
                    Next
                End Using
                ' Replacing in one move means the file is never half-written.
                If File.Exists(target) Then File.Replace(tmp, target, Nothing) Else File.Move(tmp, target)
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
        End Sub
    End Class
End Class
