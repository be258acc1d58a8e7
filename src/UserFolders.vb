Option Strict On
Option Explicit On

Imports System.Threading

''' <summary>
''' Resolves the special user and system folders offered in the apps menu.
''' Real folders are resolved (path + display name) on a background thread, so
''' an unreachable location can never freeze launching.  Explorer namespaces
''' (This PC, Control Panel, Recycle Bin) and the Settings app have no raw path
''' and are opened as shell locations instead.
''' </summary>
Public NotInheritable Class UserFolders

  Private Sub New()
  End Sub

  ' ---- Names for the shell locations ----

  Public Shared Function ShellName(folder As SystemFolder) As String
    ' A non-Nothing result marks a shell location, and RefreshPlaces skips those, so every folder
    ' with a raw path must return Nothing here.
    Select Case folder
      Case SystemFolder.ThisPC
        Return "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
      Case SystemFolder.ControlPanel
        Return "::{26EE0668-A00A-44D7-9371-BEB064C98683}"
      Case SystemFolder.RecycleBin
        Return "::{645FF040-5081-101B-9F08-00AA002F954E}"
      Case SystemFolder.WindowsSettings
        Return "shell:AppsFolder\windows.immersivecontrolpanel_cw5n1h2txyewy!microsoft.windows.immersivecontrolpanel"
      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>Open a system folder / page that genuinely lives in the shell —
  ''' the Explorer namespaces (This PC, Control Panel, Recycle Bin) and the
  ''' Settings app.  Unlike a real user folder, clicking these must launch the
  ''' <i>shell location</i>, never resolve to a raw folder path.
  ''' Runs unverified: Explorer / the shell resolves these fine on its own, and
  ''' probing them would only add latency.</summary>
  Public Shared Sub OpenShellLocation(folder As SystemFolder)
    Try
      ' Settings is started through the ms-settings: URI because its ShellName already begins with
      ' "shell:", and the branch below prefixes another one.
      If folder = SystemFolder.WindowsSettings Then
        Dim psi As New ProcessStartInfo("ms-settings:") With {.UseShellExecute = True}
        ' Process.Start can return Nothing when the shell hands the request to an existing
        ' process; the handle is disposed without waiting for the process.
        Process.Start(psi)?.Dispose()
      Else
        ' 'shell:' makes Explorer resolve the namespace GUID itself.
        ' No UseShellExecute, so Explorer itself is started with the location.
        Dim psi As New ProcessStartInfo("explorer.exe", "shell:" & ShellName(folder)) With {.UseShellExecute = False}
        Process.Start(psi)?.Dispose()
      End If
    Catch ex As Exception
      ' Failures are logged and shown as a notification; nothing is rethrown to the caller.
      AppLog.Caught(ex, "OpenShellLocation")
      Notifier.Post($"Couldn’t open {Label(folder)}", ex.Message, True)
    End Try
  End Sub

  Public Shared Function Label(folder As SystemFolder) As String
    Select Case folder
      Case SystemFolder.Home : Return "Your user folder"
      Case SystemFolder.OneDrive : Return "OneDrive"
      Case SystemFolder.OneDriveWork : Return "OneDrive for work or school"
      Case SystemFolder.ThisPC : Return "This PC"
      Case SystemFolder.ControlPanel : Return "Control Panel"
      Case SystemFolder.AdminTools : Return "Administrative Tools"
      Case SystemFolder.WindowsSettings : Return "Windows Settings"
      Case SystemFolder.RecycleBin : Return "Recycle Bin"
      ' Folders without a curated label show their enum name, e.g. "Documents".
      Case Else : Return folder.ToString()
    End Select
  End Function

  ' ---- The canonical, resolved view of special places (used for launching) ----

  ' folder -> (resolved path, resolved display name). Swapped atomically once a
  ' background refresh completes, so a read is never torn.
  Private Shared _places As Dictionary(Of SystemFolder, KeyValuePair(Of String, String))
  Private Shared _refreshing As Integer   ' 0/1 in-flight guard (Interlocked)

  ''' <summary>Every folder the user can choose to ADD to the apps menu.</summary>
  Public Shared ReadOnly All As SystemFolder() = {
      SystemFolder.Home, SystemFolder.Desktop, SystemFolder.Documents, SystemFolder.Downloads,
      SystemFolder.Music, SystemFolder.Pictures, SystemFolder.Videos, SystemFolder.OneDrive,
      SystemFolder.OneDriveWork, SystemFolder.ThisPC, SystemFolder.ControlPanel,
      SystemFolder.AdminTools, SystemFolder.WindowsSettings, SystemFolder.RecycleBin}

  ' Known-folder id for Downloads (no SpecialFolder enum for it).
  Private Shared ReadOnly FolderIdDownloads As New Guid("374DE290-123F-4565-9164-39C4925E467B")

  ''' <summary>Kick off (re)resolution of every special place on a background
  ''' thread and publish the result when done.  Safe to call any time; always
  ''' returns immediately.</summary>
  Public Shared Sub RefreshPlaces()
    ' Exchange sets the flag and returns the previous value, so a call made while a pass is
    ' running returns at once instead of queuing a second pass.
    If Interlocked.Exchange(_refreshing, 1) = 1 Then Return   ' one already running
    Task.Run(
      Sub()
        Try
          Dim fresh As New Dictionary(Of SystemFolder, KeyValuePair(Of String, String))
          For Each folder In All
            ' Each folder has its own handler so one failing lookup drops only that entry, not the
            ' whole pass.
            Try
              If ShellName(folder) IsNot Nothing Then Continue For   ' Explorer namespaces are never primary paths
              Dim path = RawPath(folder)
              If String.IsNullOrEmpty(path) Then Continue For
              Dim state = SafeIO.Probe(path, 2500)
              If state = PathState.Missing Then Continue For          ' nothing reachable -> hide it
              ' Any state other than Missing or Exists keeps the folder but names it from the last
              ' path segment without a shell call, e.g. "D:\Data\" becomes "Data".
              Dim name = If(state = PathState.Exists, DisplayName(folder, path),
                            IO.Path.GetFileName(path.TrimEnd("\"c)))
              ' An empty segment, such as one from a drive root, falls back to the curated label.
              If String.IsNullOrWhiteSpace(name) Then name = Label(folder)
              fresh(folder) = New KeyValuePair(Of String, String)(path, name)
            Catch ex As Exception
              AppLog.Caught(ex, "RefreshPlaces")
            End Try
          Next
          ' The finished dictionary is published with one reference assignment, so readers see
          ' either the previous snapshot or this complete one, never a partial build.
          _places = fresh
        Catch ex As Exception
          AppLog.Caught(ex, "RefreshPlaces")
        Finally
          Interlocked.Exchange(_refreshing, 0)
          ' Both steps run even when the pass throws, so the guard is always released and waiters
          ' in TryGetPlace never sit out more than their timeout. Setting the event again on later
          ' passes has no further effect.
          FirstRefreshDone.Set()
        End Try
      End Sub)
  End Sub

  ' Set forever the first time RefreshPlaces completes (success OR failure), so a
  ' caller can bounded-wait for one refresh at startup without ever racing the
  ' background thread's volatile reads.
  Private Shared ReadOnly FirstRefreshDone As New Threading.ManualResetEventSlim(False)

  ''' <summary>Returns True (and the canonical path + label) when the folder
  ''' resolves to an existing directory.  The resolved view is computed OFF the
  ''' UI thread, so an unreachable source (a disconnected network drive, etc.) can
  ''' never freeze launching.  If the first background pass hasn’t landed yet, wait
  ''' BOUNDEDLY (<see cref="FirstRefreshDone"/> — never polling a volatile field)
  ''' so launching isn’t all-or-nothing during the very first build.</summary>
  Public Shared Function TryGetPlace(folder As SystemFolder, ByRef path As String, ByRef name As String) As Boolean
    If _places Is Nothing Then
      RefreshPlaces()
      ' Waits at most 500 ms, then answers from whatever is published, possibly False. Once any
      ' pass has finished the event stays set, so this wait returns immediately even if that pass
      ' published nothing.
      FirstRefreshDone.Wait(500)
    End If
    ' Read the field once so the null check and the lookup use the same snapshot even if a refresh
    ' swaps it meanwhile.
    Dim p = _places
    Dim v As KeyValuePair(Of String, String) = Nothing
    If p Is Nothing OrElse Not p.TryGetValue(folder, v) Then Return False
    path = v.Key
    name = v.Value
    Return True
  End Function

  ''' <summary>The most likely raw location for this folder, straight from the
  ''' known-folder API, the registry and the CLR — no filesystem probing.
  ''' Returns Nothing for folders without a raw path.</summary>
  Private Shared Function RawPath(folder As SystemFolder) As String
    Select Case folder
      Case SystemFolder.Home
        ' DoNotVerify returns the configured path without touching the disk, so an offline
        ' location cannot stall here; reachability is checked afterwards by SafeIO.Probe.
        Return Environment.GetFolderPath(Environment.SpecialFolder.UserProfile, Environment.SpecialFolderOption.DoNotVerify)
      Case SystemFolder.Desktop
        Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory, Environment.SpecialFolderOption.DoNotVerify)
      Case SystemFolder.Documents
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments, Environment.SpecialFolderOption.DoNotVerify)
      Case SystemFolder.Downloads
        Return KnownFolder(FolderIdDownloads)
      Case SystemFolder.Music
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyMusic, Environment.SpecialFolderOption.DoNotVerify)
      Case SystemFolder.Pictures
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyPictures, Environment.SpecialFolderOption.DoNotVerify)
      Case SystemFolder.Videos
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyVideos, Environment.SpecialFolderOption.DoNotVerify)
      Case SystemFolder.OneDrive
        Return OneDriveFolder("Personal", "OneDriveConsumer", "OneDrive")
      Case SystemFolder.OneDriveWork
        Return OneDriveFolder("Business1", "OneDriveCommercial", Nothing)
      Case SystemFolder.AdminTools
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonAdminTools, Environment.SpecialFolderOption.DoNotVerify)
      Case Else
        Return Nothing   ' namespaced (Explorer URI) — no raw path
    End Select
  End Function

  ''' <summary>The prettiest display name available: the shell's friendly name
  ''' if it gives one, otherwise the curated label.  e.g. "Downloads".</summary>
  Private Shared Function DisplayName(folder As SystemFolder, path As String) As String
    Select Case folder
      ' These two use the folder's own name rather than the shell's display name.
      Case SystemFolder.OneDriveWork : Return IO.Path.GetFileName(path.TrimEnd("\"c))
      Case SystemFolder.Home : Return IO.Path.GetFileName(path.TrimEnd("\"c))
      Case SystemFolder.WindowsSettings : Return "Settings"
      Case Else
        Try
          Dim info As New NativeMethods.SHFILEINFO
          ' The return value is not checked; an empty display name falls back to the label below.
          NativeMethods.SHGetFileInfo(path, 0UI, info, CUInt(Runtime.InteropServices.Marshal.SizeOf(info)), &H200UI)
          If Not String.IsNullOrWhiteSpace(info.szDisplayName) Then Return info.szDisplayName
        Catch ex As Exception
          AppLog.Caught(ex, "DisplayName")
        End Try
        Return Label(folder)
    End Select
  End Function

  '-- Known-folder lookups ------------------------------------------------------

  <Runtime.InteropServices.DllImport("shell32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
  Private Shared Function SHGetKnownFolderPath(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStruct)>
                                               rfid As Guid, flags As UInteger, token As IntPtr, ByRef path As IntPtr) As Integer
  End Function

  Private Shared Function KnownFolder(id As Guid) As String
    Dim p As IntPtr = Nothing
    ' A nonzero HRESULT means no path; Nothing is returned and RefreshPlaces skips the folder.
    If SHGetKnownFolderPath(id, &H4000UI, IntPtr.Zero, p) <> 0 Then Return Nothing
    Try
      Return Runtime.InteropServices.Marshal.PtrToStringUni(p)
    Finally
      ' The string is copied out before the shell-allocated buffer is freed, and that buffer must
      ' be released with FreeCoTaskMem.
      Runtime.InteropServices.Marshal.FreeCoTaskMem(p)
    End Try
  End Function

  ''' <summary>OneDrive root from its HKCU registry UserFolder value (account
  ''' "Personal"/"Business1"), falling back to the env var — registry-first so a
  ''' work/school "OneDrive - <Org>" copy can’t be mistaken for the personal one.</summary>
  Private Shared Function OneDriveFolder(account As String, variable As String, fallbackVariable As String) As String
    Try
      Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\OneDrive\Accounts\" & account)
        ' TryCast treats a missing key or a non-string value as absent, falling through to the
        ' environment variables.
        Dim value = TryCast(key?.GetValue("UserFolder"), String)
        If Not String.IsNullOrEmpty(value) Then Return value
      End Using
    Catch ex As Exception
      AppLog.Caught(ex, "OneDriveFolder")
    End Try
    Dim v = Environment.GetEnvironmentVariable(variable)
    ' Only the personal account has a second variable to try; the work account passes Nothing.
    If String.IsNullOrEmpty(v) AndAlso fallbackVariable IsNot Nothing Then
      v = Environment.GetEnvironmentVariable(fallbackVariable)
    End If
    Return v
  End Function

End Class
