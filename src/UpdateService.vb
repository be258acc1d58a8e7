Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

''' <summary>
''' Checks, downloads, verifies and installs updates.
''' Checks read a small manifest—from the web or a network/local folder—and downloads
''' are zip packages read in chunks and checked against the manifest's SHA-256 hash.
''' A manifest is trusted only when its ECDSA P-256 signature verifies against a
''' public key compiled into the release, and only a version newer than the one in
''' the assembly is offered.
''' </summary>
Public NotInheritable Class UpdateService

    ''' <summary>
    ''' This value is the first field of the signed text and must equal the manifest's format,
    ''' so changing it makes every existing signature fail to verify.
    ''' </summary>
    Public Const FormatId As String = "wellatec-update-v1"
    Public Const ManifestFileName As String = "update.json"
    Public Const PackageExeName As String = "LaunchFromSystray.exe"

    Public Shared ReadOnly AutomaticCheckInterval As TimeSpan = TimeSpan.FromHours(24)

    ''' <summary>
    ''' Only shared members exist, so instances are never needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Size limits for manifests, packages and the executable; anything larger is refused.</summary>
    Private Const MaximumManifestBytes As Integer = 256 * 1024
    Private Const MaximumPackageBytes As Long = 512L * 1024 * 1024
    ''' <summary>
    ''' The executable limit is above the package limit because the zip holds it compressed.
    ''' </summary>
    Private Const MaximumExeBytes As Long = 768L * 1024 * 1024

    Private Const RunOnceKey As String = "Software\Microsoft\Windows\CurrentVersion\RunOnce"
    ''' <summary>
    ''' A RunOnce name beginning with "!" makes Windows delete the value only after its command
    ''' has run, so an interrupted recovery is tried again at the following sign-in.
    ''' </summary>
    Private Const RunOnceValue As String = "!LaunchFromSystrayUpdate"

    ''' <summary>
    ''' One client is shared by every check and download and is built on first use.
    ''' </summary>
    Private Shared ReadOnly LazyHttp As New Lazy(Of HttpClient)(AddressOf CreateClient)

    Private Shared ReadOnly Property Http As HttpClient
        Get
            Return LazyHttp.Value
        End Get
    End Property

    Private Shared Function CreateClient() As HttpClient
        ' A redirect must not be able to hop from a trusted source to a
        ' plain-HTTP server, so the client never follows one on its own.
        Dim client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
        ' This covers whole package downloads; manifest requests apply their own shorter
        ' limit.
        client.Timeout = TimeSpan.FromMinutes(30)
        client.DefaultRequestHeaders.UserAgent.ParseAdd(
            $"LaunchFromSystray/{AppInfo.VersionText} (Windows; {AppInfo.Architecture})")
        Return client
    End Function

    ''' <summary>
    ''' The ECDSA P-256 public key (SubjectPublicKeyInfo) that verifies manifests this build
    ''' will accept, base64-encoded. It comes from an assembly metadata attribute. A build
    ''' without it rejects every update (so it can never update itself), except that tests
    ''' may set <see cref="TestPublicKey"/>.
    ''' </summary>
    Public Shared ReadOnly Property PublicKey As String
        Get
            If TestPublicKey IsNot Nothing Then Return TestPublicKey
            Dim metadata = GetType(UpdateService).Assembly.GetCustomAttributes(Of System.Reflection.AssemblyMetadataAttribute)()
            ' The key match is case-sensitive. A missing attribute yields an empty string,
            ' which Evaluate refuses before any signature check.
            Return If(metadata.FirstOrDefault(Function(a) a.Key = "WellatecUpdatePublicKey")?.Value, "")
        End Get
    End Property

    ''' <summary>Set by tests only; the release value always comes from the compiled-in attribute.</summary>
    Public Shared Property TestPublicKey As String

    ''' <summary>The version of the running software, from the assembly.</summary>
    Public Shared ReadOnly Property CurrentVersion As Version
        Get
            Dim assemblyVersion = GetType(UpdateService).Assembly.GetName().Version
            Return New Version(assemblyVersion.Major, assemblyVersion.Minor, Math.Max(0, assemblyVersion.Build))
        End Get
    End Property

    Public Shared ReadOnly Property Source As String
        Get
            Dim configured = Settings.UpdateSource
            If configured.Length <> 0 Then Return configured
            Return "https://cdn.launchfromsystray.example/software/launch-from-systray-windows/update/"
        End Get
    End Property

    Public Shared ReadOnly Property UpdatesFolder As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Wellatec", "Launch From Systray", "Updates")
        End Get
    End Property

    ''' <summary>Whether an automatic (rate limited) network check should run now.</summary>
    Public Shared ReadOnly Property IsAutomaticCheckDue As Boolean
        Get
            If Not Settings.AutomaticUpdateChecks Then Return False
            Dim last = Settings.LastUpdateCheck
            Return Not last.HasValue OrElse
                (Date.UtcNow - last.Value) >= AutomaticCheckInterval OrElse
                last.Value > Date.UtcNow.AddMinutes(5)
        End Get
    End Property

    ''' <summary>
    ''' Interprets raw manifest bytes fetched from <paramref name="location"/>. Policy
    ''' outcomes—no newer version, nothing for this architecture—are not errors; they
    ''' produce an empty result.
    ''' </summary>
    Public Shared Function Evaluate(json As Byte(), location As String, current As Version, architecture As String, osBuild As Integer, key As String) As UpdateCheckResult
        If json Is Nothing OrElse json.Length > MaximumManifestBytes Then
            Return UpdateCheckResult.Failed("The update information couldn’t be read.")
        End If

        Dim manifest As UpdateManifest = Nothing
        Try
            ' A leading UTF-8 byte order mark is dropped so the text handed to the parser
            ' starts with the JSON itself.
            Dim start As Integer = If(json.Length >= 3 AndAlso json(0) = &HEF AndAlso json(1) = &HBB AndAlso json(2) = &HBF, 3, 0)
            Dim bytes = If(start = 0, json, json.Skip(start).ToArray())
            manifest = JsonSerializer.Deserialize(Of UpdateManifest)(Encoding.UTF8.GetString(bytes))
        Catch ex As JsonException
            AppLog.Caught(ex)
        End Try

        Dim newVersion As Version = Nothing
        If manifest Is Nothing OrElse
           Not Version.TryParse(manifest.Version, newVersion) OrElse
           newVersion.Build < 0 OrElse newVersion.Revision >= 0 Then
            Return UpdateCheckResult.Failed("The update information couldn’t be read.")
        End If

        ' Only one package can ever match this machine, so reject a manifest that
        ' carries anything else instead of ignoring the extra entries.
        If manifest.Packages Is Nothing OrElse manifest.Packages.Count = 0 OrElse
           manifest.Packages.Count > 2 OrElse
           manifest.Packages.Any(Function(p) (p.Key <> "x64" AndAlso p.Key <> "arm64") OrElse Not IsPackageValid(p.Value)) Then
            Return UpdateCheckResult.Failed("The update information couldn’t be read.")
        End If

        ' A build without a key gets its own message, but only after the manifest was found
        ' readable.
        If String.IsNullOrEmpty(key) Then
            Return UpdateCheckResult.Failed("This copy of the app was built without update checking. Download the latest version from launchfromsystray.example.")
        End If
        ' Version, OS and package are looked at only after the signature holds, so an
        ' unverified manifest can neither offer nor hide an update.
        If manifest.Format <> FormatId OrElse manifest.App <> AppInfo.UpdateAppId OrElse
           String.IsNullOrEmpty(manifest.Signature) OrElse
           Not VerifySignature(key, Encoding.UTF8.GetBytes(SignedText(manifest)), manifest.Signature) Then
            Return UpdateCheckResult.Failed("The update information couldn’t be verified, so it was ignored.")
        End If

        If newVersion <= current Then
            Return New UpdateCheckResult()
        End If
        If manifest.MinimumOsBuild > osBuild Then
            Return UpdateCheckResult.Failed(
                $"Version {newVersion} is available, but it needs a newer version of Windows.")
        End If
        Dim package As UpdatePackage = Nothing
        ' Packages are checked for every architecture, but a missing entry for this machine is
        ' simply "no update".
        If Not manifest.Packages.TryGetValue(architecture, package) Then
            Return New UpdateCheckResult()
        End If
        Return New UpdateCheckResult With {
            .Update = New AvailableUpdate With {
                .Version = newVersion,
                .Notes = If(manifest.Notes, ""),
                .ReleaseNotesUrl = manifest.ReleaseNotesUrl,
                .Package = package,
                .Source = location
            }
        }
    End Function

    Private Shared Function IsPackageValid(p As UpdatePackage) As Boolean
        ' The file name must start with a letter or digit and may hold only letters, digits,
        ' ".", "-" and "_". With no separators it resolves inside the source folder or URL,
        ' and the length test needs at least one character before ".zip". The hash must be 64
        ' hex digits, which is 32 bytes.
        Return p IsNot Nothing AndAlso p.File IsNot Nothing AndAlso p.Sha256 IsNot Nothing AndAlso
            p.File.Length > 4 AndAlso p.File.Length <= 128 AndAlso p.File.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) AndAlso
            p.File(0) Like "[A-Za-z0-9]" AndAlso
            p.File.All(Function(c As Char) c Like "[A-Za-z0-9]" OrElse c = "."c OrElse c = "-"c OrElse c = "_"c) AndAlso
            p.Sha256.Length = 64 AndAlso p.Sha256.All(AddressOf Uri.IsHexDigit) AndAlso p.Size > 0 AndAlso p.Size <= MaximumPackageBytes
    End Function

    ''' <summary>
    ''' The exact bytes the signature covers. Anything that can influence which files are
    ''' downloaded or how the app presents them is covered, so a modified copy of the
    ''' manifest cannot be made to verify.
    ''' </summary>
    Public Shared Function SignedText(m As UpdateManifest) As String
        Dim invariant = CultureInfo.InvariantCulture
        ' Sorting by key with ordinal rules lets signer and verifier build the same text
        ' whatever the JSON key order. The hash is lowercased because the download check
        ' ignores case, and the size uses invariant digits.
        Dim packages = String.Join("|", m.Packages.OrderBy(Function(p) p.Key, StringComparer.Ordinal).
            Select(Function(p) $"{p.Key}={p.Value.File},{p.Value.Sha256.ToLowerInvariant()},{p.Value.Size.ToString(invariant)}"))
        ' Notes and URL are base64-encoded so a "|" inside them cannot shift the fields. A
        ' missing value and an empty one both encode as "". The version is signed as written
        ' in the manifest, not as parsed.
        Return $"{FormatId}|{m.App}|{m.Version}|{m.MinimumOsBuild.ToString(invariant)}|{B64(m.Notes)}|{B64(m.ReleaseNotesUrl)}|{packages}"
    End Function

    Private Shared Function B64(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(text, "")))
    End Function

    ''' <summary>Verify an ECDSA P-256 signature (SHA-256) over <paramref name="message"/> against a base64 SubjectPublicKeyInfo public key.</summary>
    Public Shared Function VerifySignature(publicKeyBase64 As String, message As Byte(), signatureBase64 As String) As Boolean
        Try
            Dim keyBytes = Convert.FromBase64String(publicKeyBase64)
            ' FromByteArray refuses a key with unexpected trailing bytes; P-256 only.
            Dim publicKey = DirectCast(PublicKeyFactory.CreateKey(SubjectPublicKeyInfo.GetInstance(Asn1Object.FromByteArray(keyBytes))), ECPublicKeyParameters)
            If publicKey.Parameters.Curve.FieldSize <> 256 Then Return False
            Dim sig = Convert.FromBase64String(signatureBase64)
            ' Accept both signature encodings an implementation may produce.
            Dim verifies = Function(algorithm As String)
                               Dim signer = SignerUtilities.GetSigner(algorithm)
                               signer.Init(False, publicKey)
                               signer.BlockUpdate(message, 0, message.Length)
                               Return signer.VerifySignature(sig)
                           End Function
            Return verifies("SHA-256withECDSA") OrElse verifies("SHA-256withPLAIN-ECDSA")
        Catch ex As Exception
            ' Bad base64 throws FormatException; BouncyCastle reports an unreadable key or
            ' signature with exception types of its own.
            AppLog.Caught(ex)
        End Try
        Return False
    End Function

    Public Shared Sub ExtractExe(zipPath As String, target As String)
        Using zip = IO.Compression.ZipFile.OpenRead(zipPath)
            ' Exactly one entry with the expected name is allowed, so no entry with a folder
            ' path or extra file is ever written.
            If zip.Entries.Count <> 1 OrElse
               Not zip.Entries(0).FullName.Equals(PackageExeName, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.InvalidDataException("The update package doesn’t contain what was expected.")
            End If
            Dim entry = zip.Entries(0)
            If entry.Length <= 0 OrElse entry.Length > MaximumExeBytes Then
                Throw New IO.InvalidDataException("The update package is damaged.")
            End If
            ' CreateNew fails rather than overwrite an existing file.
            Using entryStream = entry.Open(), destination = New IO.FileStream(target, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                Dim buffer(65535) As Byte
                Dim written As Long = 0
                Do
                    Dim n = entryStream.Read(buffer, 0, buffer.Length)
                    If n = 0 Then Exit Do
                    written += n
                    ' The length in the zip directory is checked against the bytes actually
                    ' read, so a larger stream stops here.
                    If written > entry.Length Then Throw New IO.InvalidDataException("The update package is damaged.")
                    destination.Write(buffer, 0, n)
                Loop
                If written <> entry.Length Then Throw New IO.InvalidDataException("The update package is incomplete.")
                ' The file is forced to disk before the package is deleted and the signature
                ' checked.
                destination.Flush(True)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' When the running app is signed, requires the new executable to carry a valid signature
    ''' from a certificate with the same subject.
    ''' </summary>
    Public Shared Sub CheckCodeSignature(newExe As String)
        Dim current = AuthenticodePublisher(AppInfo.ExecutablePath)
        ' An unsigned running copy skips the check entirely; a signed one accepts only the
        ' same certificate subject.
        If current Is Nothing Then Return
        Dim other = AuthenticodePublisher(newExe)
        If other Is Nothing OrElse Not other.Equals(current, StringComparison.Ordinal) Then
            Throw New IO.InvalidDataException("The new version isn’t signed by Wellatec, so it wasn’t installed.")
        End If
    End Sub

    Public Shared Function AuthenticodePublisher(file As String) As String
        Try
            If Not WinTrust.IsValid(file) Then Return Nothing
            Using certificate = X509Certificate.CreateFromSignedFile(file)
                Return certificate.Subject
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
            Return Nothing
        End Try
    End Function

    Private Shared Function SideName(target As String, suffix As String) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(target), IO.Path.GetFileNameWithoutExtension(target) & suffix)
    End Function

    ''' <summary>
    ''' Swaps in the new executable without ever leaving the app without a working copy. The
    ''' first move cannot be interrupted—a rename is one NTFS operation—so a newer copy is
    ''' never lost; a second, identical move is all the recovery needs to finish it.
    ''' </summary>
    Public Shared Sub Install(stagedExe As String, Optional target As String = Nothing)
        target = IO.Path.GetFullPath(If(target, AppInfo.ExecutablePath))
        Dim folder = IO.Path.GetDirectoryName(target)
        ' For example, C:\Apps\LaunchFromSystray.exe gets LaunchFromSystray.update.exe and
        ' LaunchFromSystray.previous.exe beside it. CompleteInterruptedUpdate relies on these
        ' exact suffixes.
        Dim incoming = SideName(target, ".update.exe")
        Dim previous = SideName(target, ".previous.exe")

        ' Write access is probed before anything is moved, so a read-only folder fails with
        ' nothing changed.
        If Not CanWrite(folder) Then
            Throw New UpdateNotPossibleException(
                $"Windows doesn’t allow {AppInfo.ProductName} to change the folder it runs from ({folder}).")
        End If

        ' Leftovers of an earlier, correctly applied update are just noise.
        DeleteIfPossible(incoming)
        DeleteIfPossible(previous)
        ' Otherwise something is still holding an update's file open.
        If IO.File.Exists(previous) Then
            Throw New IO.IOException("A file left by an earlier update is still in use. Restart Windows and try again.")
        End If

        ' Copying into the target's own folder keeps both moves as renames on one volume.
        Using staged = IO.File.OpenRead(stagedExe),
              destination As New IO.FileStream(incoming, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
            staged.CopyTo(destination)
            destination.Flush(True)
        End Using
        If Not HashOf(incoming).SequenceEqual(HashOf(stagedExe)) Then
            DeleteIfPossible(incoming)
            Throw New IO.IOException("The new version couldn’t be copied intact.")
        End If

        ' Recovery is registered before the first move. If the process dies between the moves
        ' the target is missing, and the RunOnce entry starts the incoming copy, which
        ' finishes the swap.
        SetRecovery(incoming)
        Dim kept As Boolean = False
        Try
            ' Retry waits out short-lived locks on the files.
            Retry(Sub() IO.File.Move(target, previous))
            Try
                Retry(Sub() IO.File.Move(incoming, target))
            Catch
                ' Put the program back so it works.
                Try
                    ' If this restore also fails, the target may be missing, so the incoming
                    ' file and the RunOnce entry are both kept.
                    Retry(Sub() IO.File.Move(previous, target))
                Catch
                    ' Left for the recovery step at the next sign-in.
                    kept = True
                End Try
                Throw
            End Try
        Catch
            ' Unless recovery still has to finish it, the update has failed and is discarded.
            If Not kept Then
                ' Here the target is back in place, so the recovery entry would only start a
                ' stale copy.
                ClearRecovery()
                DeleteIfPossible(incoming)
            End If
            Throw
        End Try

        ' The update is applied.
        ClearRecovery()
        AppLog.Info($"Update installed in {folder}.")
    End Sub

    ''' <summary>
    ''' Completes, at the start of a later process, any update swap that was interrupted part-way
    ''' through. Safe to call at every launch; it does nothing unless running as the incoming copy.
    ''' </summary>
    Public Shared Sub CompleteInterruptedUpdate()
        Try
            Dim running = IO.Path.GetFullPath(AppInfo.ExecutablePath)
            ' Only a process started as the incoming copy does anything here; a normal launch
            ' returns at once.
            If Not running.EndsWith(".update.exe", StringComparison.OrdinalIgnoreCase) Then Return
            ' The program's own name is the running name with ".update.exe" made ".exe".
            Dim program = running.Substring(0, running.Length - ".update.exe".Length) & ".exe"
            Dim previous = SideName(program, ".previous.exe")

            ' A program with no previous copy beside it means the swap never began, so the
            ' program is set aside first.
            If IO.File.Exists(program) AndAlso Not IO.File.Exists(previous) Then
                Retry(Sub() IO.File.Move(program, previous))
            End If
            ' The program is replaced only when it is missing; an existing program is left as
            ' it is.
            If Not IO.File.Exists(program) Then
                Retry(Sub() IO.File.Move(running, program))
            End If
            ClearRecovery()
            AppLog.Info("An interrupted update was completed.")
            ' Re-launch the finished program and leave this recovery path.
            Using child = Process.Start(New ProcessStartInfo(program, "--startup") With {.UseShellExecute = False})
            End Using
        Catch ex As Exception
            AppLog.[Error](ex, "Completing an interrupted update")
        End Try
    End Sub

    ''' <summary>
    ''' Quietly removes what prior updates left behind. Nothing in this is important
    ''' enough to ever surface an error.
    ''' </summary>
    Public Shared Sub CleanUp()
        Try
            ' If an update swap was interrupted part-way, leave it to finish before changing anything.
            Using runOnce = Registry.CurrentUser.OpenSubKey(RunOnceKey)
                ' A pending RunOnce value means the .update.exe may be the only new copy, and
                ' deleting it would lose the update.
                If runOnce?.GetValue(RunOnceValue) IsNot Nothing Then Return
            End Using

            DeleteIfPossible(SideName(AppInfo.ExecutablePath, ".previous.exe"))
            DeleteIfPossible(SideName(AppInfo.ExecutablePath, ".update.exe"))
            If IO.Directory.Exists(UpdatesFolder) Then
                ' Each staged folder is deleted on its own, so one locked folder does not stop
                ' the rest.
                For Each folder In IO.Directory.EnumerateDirectories(UpdatesFolder)
                    Try
                        IO.Directory.Delete(folder, True)
                    Catch ex As Exception
                        AppLog.Caught(ex)
                    End Try
                Next
            End If
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    Private Shared Sub SetRecovery(incoming As String)
        Using key = Registry.CurrentUser.CreateSubKey(RunOnceKey)
            ' If the swap is interrupted, Windows runs the new copy at the next sign-in to complete it.
            key.SetValue(RunOnceValue, $"""{incoming}"" --complete-update", RegistryValueKind.String)
            ' The value is flushed so it survives a crash or power loss straight after.
            key.Flush()
        End Using
    End Sub

    Private Shared Sub ClearRecovery()
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RunOnceKey, True)
                ' Passing False makes deleting an absent value a no-op.
                key?.DeleteValue(RunOnceValue, False)
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub


    Private Shared Sub Retry(action As Action)
        ' Ten attempts with 300 ms between them wait about 2.7 seconds in all. The filters
        ' fail on the last attempt, so its exception reaches the caller.
        Const attempts As Integer = 10
        For attempt = 1 To attempts
            Try
                action()
                Exit For
            Catch ex As IO.IOException When attempt < attempts
                Threading.Thread.Sleep(300)
            Catch ex As UnauthorizedAccessException When attempt < attempts
                Threading.Thread.Sleep(300)
            End Try
        Next
    End Sub

    Private Shared Sub DeleteIfPossible(file As String)
        Try
            If IO.File.Exists(file) Then IO.File.Delete(file)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    Private Shared Function CanWrite(folder As String) As Boolean
        Try
            ' A random name cannot collide with an existing file.
            Dim probe = IO.Path.Combine(folder, ".update-probe-" & Guid.NewGuid().ToString("N"))
            IO.File.WriteAllBytes(probe, Array.Empty(Of Byte)())
            IO.File.Delete(probe)
            Return True
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    Private Shared Function HashOf(file As String) As Byte()
        Using stream As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), sha = SHA256.Create()
            Return sha.ComputeHash(stream)
        End Using
    End Function

    Public Shared Async Function CheckAsync(cancellation As Threading.CancellationToken) As Task(Of UpdateCheckResult)
        Dim location As String = UpdateService.Source
        Dim json As Byte()
        Try
            If IsWeb(location) Then
                ' The trailing slash matters: Uri resolution replaces the last segment, so
                ' ".../update" would give ".../update.json" and not ".../update/update.json".
                Dim address = New Uri(New Uri(If(location.EndsWith("/"), location, location & "/")), ManifestFileName)
                ' Plain HTTP is allowed only for loopback addresses.
                If address.Scheme <> Uri.UriSchemeHttps AndAlso Not address.IsLoopback Then
                    Return UpdateCheckResult.Failed("The update address must use https.")
                End If
                Using cts = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellation)
                    ' The manifest gets 30 seconds, well under the client's 30-minute limit.
                    cts.CancelAfter(TimeSpan.FromSeconds(30))
                    Using response = Await Http.GetAsync(address, HttpCompletionOption.ResponseHeadersRead, cts.Token).ConfigureAwait(False)
                        If Not response.IsSuccessStatusCode Then
                            Return UpdateCheckResult.Failed("The update server didn’t answer as expected. Try again later.")
                        End If
                        ' A missing Content-Length compares as Nothing, which If treats as
                        ' False, so such replies still go through the bounded read.
                        If response.Content.Headers.ContentLength > MaximumManifestBytes Then
                            Return UpdateCheckResult.Failed("The update information is too large.")
                        End If
                        Using stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                            json = Await ReadBoundedAsync(stream, MaximumManifestBytes, cts.Token).ConfigureAwait(False)
                        End Using
                    End Using
                End Using
            Else
                Dim file = IO.Path.Combine(location, ManifestFileName)
                If Not IO.File.Exists(file) Then
                    Return UpdateCheckResult.Failed($"There is no {ManifestFileName} in the update folder.")
                End If
                If New IO.FileInfo(file).Length > MaximumManifestBytes Then
                    Return UpdateCheckResult.Failed("The update information is too large.")
                End If
                json = Await Task.Run(Function() IO.File.ReadAllBytes(file), cancellation).ConfigureAwait(False)
            End If
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is OperationCanceledException OrElse
                                   TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is UriFormatException OrElse TypeOf ex Is IO.InvalidDataException
            ' Only the caller's cancellation is rethrown. The 30-second timeout cancels just
            ' the linked source, so it is reported as a failed check.
            If cancellation.IsCancellationRequested Then Throw
            AppLog.Caught(ex)
            Return UpdateCheckResult.Failed(
                $"{AppInfo.ProductName} couldn’t reach the update server. Check your internet connection and try again.")
        End Try

        ' This is reached only once a manifest was read, so a failed fetch keeps the automatic
        ' check due.
        Settings.LastUpdateCheck = Date.UtcNow

        Dim evaluated = Evaluate(json, location, CurrentVersion, AppInfo.Architecture,
            Environment.OSVersion.Version.Build, PublicKey)
        If evaluated.Error IsNot Nothing Then
            AppLog.Info("Update check: " & evaluated.Error)
        End If
        Return evaluated
    End Function

    Private Shared Function IsWeb(location As String) As Boolean
        Return location.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse
            location.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Async Function ReadBoundedAsync(stream As IO.Stream, limit As Integer, cancellation As Threading.CancellationToken) As Task(Of Byte())
        Using memory As New IO.MemoryStream()
            Dim buffer(16383) As Byte
            Do
                Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellation).ConfigureAwait(False)
                If count = 0 Then Exit Do
                ' The limit is checked before writing, so memory never holds more than the
                ' limit.
                If memory.Length + count > limit Then Throw New IO.InvalidDataException("The update information is too large.")
                memory.Write(buffer, 0, count)
            Loop
            Return memory.ToArray()
        End Using
    End Function

    Public Shared Async Function DownloadAndStageAsync(update As AvailableUpdate,
                                                             progress As IProgress(Of Double),
                                                             cancellation As Threading.CancellationToken) As Task(Of String)
        If update Is Nothing OrElse Not IsPackageValid(update.Package) Then
            Throw New IO.InvalidDataException("The update information couldn’t be read.")
        End If

        ' Each attempt gets its own folder, such as "2.3.1-" plus 32 hex digits, so retries
        ' never collide. CleanUp removes these folders later.
        Dim folder = IO.Path.Combine(UpdatesFolder, $"{update.Version.ToString(3)}-{Guid.NewGuid():N}")
        Dim package = IO.Path.Combine(folder, "package.zip")
        IO.Directory.CreateDirectory(folder)
        Try
            Using cts = Threading.CancellationTokenSource.CreateLinkedTokenSource(cancellation)
                cts.CancelAfter(TimeSpan.FromMinutes(30))

                If IsWeb(update.Source) Then
                    ' As in CheckAsync, the source is given exactly one trailing slash so the
                    ' file name resolves inside it.
                    Dim root = New Uri(update.Source.TrimEnd("/"c) & "/")
                    If root.Scheme <> Uri.UriSchemeHttps AndAlso Not root.IsLoopback Then
                        Throw New IO.InvalidDataException("The update address must use https.")
                    End If
                    Using response = Await Http.GetAsync(New Uri(root, update.Package.File),
                                                             HttpCompletionOption.ResponseHeadersRead, cts.Token).ConfigureAwait(False)
                        response.EnsureSuccessStatusCode()
                        Using stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                            Await SaveVerifiedAsync(stream, package, update.Package, progress, cts.Token).ConfigureAwait(False)
                        End Using
                    End Using
                Else
                    Using stream = IO.File.OpenRead(IO.Path.Combine(update.Source, update.Package.File))
                        Await SaveVerifiedAsync(stream, package, update.Package, progress, cts.Token).ConfigureAwait(False)
                    End Using
                End If
            End Using

            Dim executable = IO.Path.Combine(folder, PackageExeName)
            ExtractExe(package, executable)
            ' The zip is no longer needed once the executable is out; on any failure the whole
            ' folder is removed below.
            IO.File.Delete(package)
            CheckCodeSignature(executable)
            Return executable
        Catch
            Try
                IO.Directory.Delete(folder, True)
            Catch ex As Exception
                AppLog.Caught(ex)
            End Try
            Throw
        End Try
    End Function

    Private Shared Async Function SaveVerifiedAsync(input As IO.Stream, target As String,
                                                    package As UpdatePackage,
                                                    progress As IProgress(Of Double),
                                                    cancellation As Threading.CancellationToken) As Task
        Using file As New IO.FileStream(target, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 65536, True),
              hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            Dim buffer(65535) As Byte
            Dim total As Long = 0
            Do
                Dim count = Await input.ReadAsync(buffer, 0, buffer.Length, cancellation).ConfigureAwait(False)
                If count = 0 Then Exit Do
                total += count
                ' The download stops as soon as it passes the signed size, not only at the
                ' end.
                If total > package.Size Then Throw New IO.InvalidDataException("The update is larger than expected.")
                hash.AppendData(buffer, 0, count)
                Await file.WriteAsync(buffer, 0, count, cancellation).ConfigureAwait(False)
                ' Progress is a fraction from 0 to 1; 1,048,576 of 4,194,304 bytes reports
                ' 0.25.
                progress?.Report(total / CDbl(package.Size))
            Loop
            If total <> package.Size OrElse
               Not BitConverter.ToString(hash.GetHashAndReset()).Replace("-", "").Equals(package.Sha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.InvalidDataException("The downloaded update is damaged or incomplete.")
            End If
        End Using
    End Function

End Class
