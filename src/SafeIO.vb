Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Every filesystem touch the app makes goes through here. Two jobs:
'''  1. Convert %ENVVAR% paths into absolute form (Environment.ExpandEnvironmentVariables).
'''  2. Guarantee a dead drive / unplugged removable / sleeping network share never hangs a
'''     caller. Drive probes run under a timeout and the result is cached per root so a single
'''     hung call can be followed without re-hanging on every subsequent one.
''' </summary>
Public NotInheritable Class SafeIO

    ''' <summary>
    ''' Only shared members; the private constructor stops anyone creating an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    ' ---- Path probing ----------------------------------------------------------------------

    ''' <summary> Expand %VAR% segments and trim quoting. Deterministic; safe to call off
    ''' the UI thread without a timeout (pure string manipulation). </summary>
    Public Shared Function ExpandPath(path As String) As String
        If String.IsNullOrWhiteSpace(path) Then Return ""
        Try
            ' Whitespace is trimmed before quotes, so '  "%TEMP%\a.exe" ' still expands. On
            ' failure the original untrimmed text comes back.
            Return Environment.ExpandEnvironmentVariables(path.Trim().Trim(""""c))
        Catch ex As Exception
            AppLog.Caught(ex)
            Return path
        End Try
    End Function

    ''' <summary> Root of an absolute path (e.g. "C:\"). Empty when unknowable. </summary>
    Public Shared Function RootOf(path As String) As String
        Try
            ' A drive path gives "C:\", a UNC path gives "\\server\share", and a relative path
            ' gives "". Nothing is mapped to "".
            Return If(IO.Path.GetPathRoot(path), "")
        Catch ex As Exception
            AppLog.Caught(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Keys are roots compared case-insensitively, so "c:\" and "C:\" share one entry. The value is
    ''' the UTC time of the last timeout.
    ''' </summary>
    Private Shared ReadOnly SlowRoots As New ConcurrentDictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
    ' Negative cache so offline UNC shares and unmounted folders do not rediscover their
    ' 2.5-second timeout on every render.
    Private Const SlowRootTtlSeconds As Integer = 30

    ''' <summary>Probe result shared across read, write and preflight paths.</summary>
    ''' <param name="path">Any path — absolute, env-var expanded, UNC, whatever.</param>
    ''' <returns>Tri-state probe result: exists / missing / unavailable.</returns>
    ''' <remarks>
    ''' Drive probes run on the thread pool with a timeout. If the root has recently
    ''' hung once, the hung/pending probe is left alone and subsequent calls return Unavailable
    ''' until the grace period elapses or the pending probe completes.
    ''' </remarks>
    Public Shared Function Probe(path As String, Optional timeoutMs As Integer = 2500) As PathState
        path = ExpandPath(path)
        ' A blank path is Missing, never Unavailable, and starts no task.
        If path.Length = 0 Then Return PathState.Missing
        Dim root = RootOf(path)
        Dim lastSlow As DateTime
        ' Relative paths have no root, so they are never cached and pay the full timeout on every
        ' hang.
        If root.Length > 0 AndAlso SlowRoots.TryGetValue(root, lastSlow) Then
            ' For example, a root marked at 12:00:00 answers Unavailable without touching the disk
            ' until 12:00:30.
            If (Date.UtcNow - lastSlow).TotalSeconds < SlowRootTtlSeconds Then
                Return PathState.Unavailable
            End If
            ' Grace period elapsed: try again below.
            SlowRoots.TryRemove(root, lastSlow)
        End If

        ' The explicit Func(Of PathState) cast makes Task.Run return a Task(Of PathState).
        Dim probeTask = Task.Run(CType(Function() ProbeNow(path, root), Func(Of PathState)))
        Try
            ' A timed-out probe keeps running on its pool thread; only the wait is abandoned.
            If probeTask.Wait(timeoutMs) Then Return probeTask.Result
        Catch ex As Exception
            AppLog.Caught(ex)
            Return PathState.Unavailable
        End Try

        If root.Length > 0 Then
            ' This overwrites any earlier mark, so the 30 seconds count from the latest timeout.
            SlowRoots(root) = Date.UtcNow
            ' If the probe completes later, get rid of the negative cache.
            probeTask.ContinueWith(Sub(t)
                                       ' Only a definite Exists or Missing clears the mark. A late
                                       ' Unavailable leaves it in place until the TTL runs out.
                                       If t.Status = TaskStatus.RanToCompletion AndAlso t.Result <> PathState.Unavailable Then
                                           Dim dummy As Date
                                           SlowRoots.TryRemove(root, dummy)
                                       End If
                                   End Sub)
        End If
        Return PathState.Unavailable
    End Function

    Private Shared Function ProbeNow(path As String, root As String) As PathState
        Try
            ' A path that exists returns here, before any root or DriveInfo checks.
            If File.Exists(path) OrElse Directory.Exists(path) Then Return PathState.Exists
            ' An unreachable root reports Unavailable rather than Missing, so callers can tell an
            ' absent drive from an absent file.
            If root.Length > 0 AndAlso Not Directory.Exists(root) Then Return PathState.Unavailable
            ' For drive letters, consult DriveInfo.IsReady to avoid stumbling into spinning
            ' dead media.
            If root.Length = 2 OrElse root.Length = 3 Then
                Try
                    Dim drive As New DriveInfo(root)
                    If Not drive.IsReady Then Return PathState.Unavailable
                Catch ex As Exception
                    AppLog.Caught(ex)
                    Return PathState.Unavailable
                End Try
            End If
            ' The root is reachable and ready, but the path is not there.
            Return PathState.Missing
        Catch ex As Exception
            AppLog.Caught(ex)
            Return PathState.Unavailable
        End Try
    End Function

    ''' <summary>
    ''' Run <paramref name="work"/> with a timeout, returning <paramref name="fallback"/> if
    ''' it does not finish in time or throws. Use for filesystem touches that should never
    ''' be allowed to stall the UI thread
    ''' </summary>
    ''' <typeparam name="T">Type of the result to be returned.</typeparam>
    ''' <param name="work">Work to be run.</param>
    ''' <param name="timeoutMs">Time to wait in milliseconds.</param>
    ''' <param name="fallback">Fallback if an error occurs.</param>
    ''' <returns>Result from work or fallback.</returns>
    Public Shared Function WithTimeout(Of T)(work As Func(Of T), timeoutMs As Integer, fallback As T) As T
        Try
            ' Work that outlives the timeout is not cancelled; its result is simply dropped.
            ' Exceptions thrown by work surface through Wait and also yield the fallback.
            Dim runner = Task.Run(work)
            If runner.Wait(timeoutMs) Then Return runner.Result
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return fallback
    End Function

    ''' <summary>Boolean probe, caching-free. Use for quick "is this a folder?"
    ''' checks off the UI thread.</summary>
    Public Shared Function IsDirectory(path As String) As Boolean
        Try
            ' There is no timeout here, so a hung share stalls whichever thread calls this.
            Return Directory.Exists(ExpandPath(path))
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    ' ---- Shell display / label helpers ----------------------------------------------------

    ' Hits HKCU once (cached) and HKCR per unique extension (also cached) so non-association
    ' shortcuts aren't probed repeatedly.
    Private Shared ReadOnly RegisteredExtensions As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Nothing until the first read. It is read once per process, so later Explorer setting changes
    ''' are not seen.
    ''' </summary>
    Private Shared _hideKnownExtensions As Boolean?

    Private Shared ReadOnly Property HideKnownExtensions As Boolean
        Get
            If Not _hideKnownExtensions.HasValue Then
                Try
                    Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced")
                        ' Nothing when the value is not present.
                        Dim raw = key?.GetValue("HideFileExt")
                        ' Only a stored integer 0 shows extensions. A missing key, a missing value
                        ' or a non-integer value all mean hide.
                        _hideKnownExtensions = Not (TypeOf raw Is Integer AndAlso CInt(raw) = 0)
                    End Using
                Catch ex As Exception
                    AppLog.Caught(ex)
                    _hideKnownExtensions = True ' Windows default.
                End Try
            End If
            Return _hideKnownExtensions.Value
        End Get
    End Property

    ''' <summary> Turn a file name into what the shell shows: strip the registered extension
    ''' for real association candidates when "Show extensions" is off; always strip for the
    ''' launcher-metadata types (.lnk / .url / .appref-ms / .pif), which aren't registered
    ''' associations but are shortcuts and get the same treatment from Explorer.
    '''
    ''' Deliberately does NOT consult FILE_ATTRIBUTE_HIDDEN: Explorer only applies that flag
    ''' when "show hidden files" is disabled, so a hidden file wouldn't be listed at all.
    ''' </summary>
    ''' <param name="fileName">The bare File Name, no path.</param>
    ''' <returns>File Name but with the extension trimmed if it qualifies.</returns>
    Public Shared Function DisplayNameForFile(fileName As String) As String
        Dim ext = Path.GetExtension(fileName)
        If ext.Length = 0 Then Return fileName ' No extension.
        Select Case ext.ToLowerInvariant()
            ' These types lose their extension even when Explorer is set to show extensions.
            Case ".lnk", ".url", ".appref-ms", ".pif" ' .pif because Windows.
                Return Path.GetFileNameWithoutExtension(fileName)
        End Select
        ' With extensions shown, HKCR is never consulted.
        If Not HideKnownExtensions Then Return fileName
        ' HKCR probe for the extension tells us whether the shell would strip it.
        Dim isRegistered = RegisteredExtensions.GetOrAdd(ext,
            Function(e)
                ' One entry per extension, case-insensitive. A registry error caches False for the
                ' rest of the process.
                Try
                    Using key = Registry.ClassesRoot.OpenSubKey(e)
                        Return key IsNot Nothing
                    End Using
                Catch ex As Exception
                    AppLog.Caught(ex)
                    Return False
                End Try
            End Function)
        Dim name = If(isRegistered, Path.GetFileNameWithoutExtension(fileName), fileName)
        ' ".gitignore" with a registered extension strips to "", so the full name is kept instead.
        Return If(name.Length = 0, fileName, name)
    End Function

    ''' <summary>
    ''' Display name for a path as a menu-row label. Roots get the "{VolumeLabel} ({X:})"
    ''' treatment; the final path segment goes through the same <see cref="DisplayNameForFile"/>
    ''' collapsing logic as a file inside a folder.
    ''' </summary>
    ''' <param name="path">Full path.</param>
    ''' <returns>Just the name of the file if exists.</returns>
    Public Shared Function NameForPath(path As String) As String
        Try
            ' Trimming "\" turns "C:\" into "C:" so roots take the drive branch. It also lets
            ' "C:\Tools\" yield the leaf "Tools".
            Dim expanded = ExpandPath(path).TrimEnd("\"c)
            ' Drive root ("C:") → "Local Disk (C:)" style label.
            If expanded.Length <= 2 AndAlso expanded.EndsWith(":") Then
                ' A drive that is not ready, or no answer within 1.5 s, gives "". For example,
                ' label "Data" gives "Data (D:)", and an unlabeled drive gives "Local Disk (D:)".
                Dim label = WithTimeout(Function()
                                            Dim drive As New DriveInfo(expanded)
                                            If Not drive.IsReady Then Return ""
                                            Return drive.VolumeLabel
                                        End Function, 1500, "")
                Return If(String.IsNullOrEmpty(label), $"Local Disk ({expanded.ToUpperInvariant()})",
                           $"{label} ({expanded.ToUpperInvariant()})")
            End If
            Dim leaf = IO.Path.GetFileName(expanded) ' filename or the leaf directory name
            ' Blank input comes back as the expanded text.
            If String.IsNullOrEmpty(leaf) Then Return expanded
            ' The folder check runs under a timeout, as this can be reached from the UI thread; no
            ' answer within 1.5 s counts as not a folder.
            If WithTimeout(Function() Directory.Exists(expanded), 1500, False) Then Return leaf
            ' Folder names skip DisplayNameForFile, so a folder such as "v1.2" keeps its whole
            ' name.
            Return DisplayNameForFile(leaf)
        Catch ex As Exception
            AppLog.Caught(ex)
            ' Falls back to the caller's original, unexpanded text.
            Return path
        End Try
    End Function

    ' ---- .lnk target resolution -----------------------------------------------------------

    Public Class ShortcutInfo
        ''' <summary>
        ''' Fields start as "" so readers never see Nothing in them.
        ''' </summary>
        Public Target As String = ""
        Public Arguments As String = ""
        Public WorkingDirectory As String = ""
    End Class

    ''' <summary> Resolve a .lnk on a dedicated STA thread under timeout. Returns Nothing
    ''' when the shortcut cannot be read, and the host should leave the preferred metadata
    ''' alone. </summary>
    Public Shared Function ReadShortcut(lnkPath As String) As ShortcutInfo
        ' Set only after all three strings are read. Any failure leaves Nothing.
        Dim result As ShortcutInfo = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Dim com As NativeMethods.IShellLinkW = Nothing
                                          Try
                                              ' IShellLinkW is created on this thread, which is
                                              ' why the thread is made STA below.
                                              com = CType(NativeMethods.CreateComObject(NativeMethods.CLSID_ShellLink), NativeMethods.IShellLinkW)
                                              CType(com, NativeMethods.IPersistFile).Load(lnkPath, 0)
                                              Dim buf As New Text.StringBuilder(1024)
                                              ' The raw path can still hold %VAR% segments, hence
                                              ' ExpandPath. Each string is limited to the
                                              ' 1024-character buffer.
                                              com.GetPath(buf, buf.Capacity, IntPtr.Zero, 4) ' SLGP_RAWPATH
                                              Dim info As New ShortcutInfo With {.Target = ExpandPath(buf.ToString())}
                                              ' Clear keeps the capacity, so the same limit
                                              ' applies here. Arguments and working directory are
                                              ' not expanded.
                                              buf.Clear() : com.GetArguments(buf, buf.Capacity) : info.Arguments = buf.ToString()
                                              buf.Clear() : com.GetWorkingDirectory(buf, buf.Capacity) : info.WorkingDirectory = buf.ToString()
                                              result = info
                                          Catch ex As Exception
                                              AppLog.Caught(ex)
                                          Finally
                                              ' Released in Finally so a failed Load still frees
                                              ' the COM object.
                                              If com IsNot Nothing Then Marshal.ReleaseComObject(com)
                                          End Try
                                      End Sub)
        ' Apartment state must be set before Start.
        t.SetApartmentState(Threading.ApartmentState.STA)
        ' Background, so a stuck read cannot keep the process alive at exit.
        t.IsBackground = True
        t.Start()
        ' Waits at most 3 s. If the read has not finished, the caller gets Nothing.
        t.Join(3000)
        Return result
    End Function
End Class
