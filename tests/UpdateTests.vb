Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32
Imports Org.BouncyCastle.Asn1.Sec
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' Each test gets a new EC key pair, whose public half is installed as UpdateService.TestPublicKey;
''' xUnit builds a new instance for each test, and Dispose clears the key again.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly _key As AsymmetricCipherKeyPair = NewKey()

    Public Sub New()
        UpdateService.TestPublicKey = PublicKeyOf(_key)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UpdateService.TestPublicKey = Nothing
    End Sub

    <Fact>
    Public Sub CheckOffersASignedNewerVersion()
        Dim folder = Path.Combine(Path.GetTempPath(), "LfsUpdateTests")
        Directory.CreateDirectory(folder)
        ' This test writes settings without ScratchRegistry, so it points the registry path at its
        ' own key and restores it in the Finally block.
        AppInfo.RegistryPath = "Software\LfsTests\Updates"
        Try
            ' One major version above the current one, so it is always newer; if the current
            ' version is 3.2.1, this gives "4.0.0".
            Dim newer = New Version(UpdateService.CurrentVersion.Major + 1, 0, 0).ToString(3)
            File.WriteAllText(Path.Combine(folder, UpdateService.ManifestFileName), JsonSerializer.Serialize(Manifest(newer, _key)))
            Settings.UpdateSource = folder

            ' Result blocks until the check has read and evaluated the manifest from the folder
            ' named by UpdateSource.
            Dim result = UpdateService.CheckAsync(Threading.CancellationToken.None).Result

            ' The null-conditional makes a missing update fail this assertion instead of throwing
            ' a NullReferenceException.
            Assert.Equal(newer, result.Update?.Version.ToString(3))
            Assert.Equal(folder, result.Update.Source)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\LfsTests\Updates", False)
            AppInfo.RegistryPath = AppInfo.DefaultRegistryPath
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ManifestWithAChangedFieldIsRefused()
        Dim m = Manifest("9.0.0", _key)
        ' Size is changed after signing, so the signed text no longer matches the signature, and
        ' the error must mention verification.
        m.Packages(AppInfo.Architecture).Size += 1
        Assert.Contains("verified", Evaluate(m).Error)
    End Sub

    <Fact>
    Public Sub ManifestSignedWithAnotherKeyIsRefused()
        ' The manifest is signed by a brand-new key, not the one whose public half the constructor
        ' installed.
        Assert.Contains("verified", Evaluate(Manifest("9.0.0", NewKey())).Error)
    End Sub

    <Fact>
    Public Sub EqualVersionIsNotOffered()
        Assert.True(Evaluate(Manifest(UpdateService.CurrentVersion.ToString(3), _key)).IsUpToDate)
    End Sub

    <Fact>
    Public Sub P1363SignatureIsAccepted()
        ' PLAIN-ECDSA yields the fixed-length r-and-s form, 64 bytes on P-256, rather than the
        ' default DER form, and both forms must be accepted.
        Assert.NotNull(Evaluate(Manifest("9.0.0", _key, "SHA-256withPLAIN-ECDSA")).Update)
    End Sub

    <Fact>
    Public Sub KeyWithTrailingBytesIsRefused()
        ' One zero byte appended after the DER-encoded key must make the key unusable, even though
        ' the key material before it is valid.
        Dim key = Convert.ToBase64String(Convert.FromBase64String(PublicKeyOf(_key)).Concat({CByte(0)}).ToArray())
        Assert.Contains("verified", Evaluate(Manifest("9.0.0", _key), key).Error)
    End Sub

    Private Shared Function NewKey() As AsymmetricCipherKeyPair
        Dim generator = GeneratorUtilities.GetKeyPairGenerator("EC")
        generator.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, New SecureRandom()))
        Return generator.GenerateKeyPair()
    End Function

    Private Shared Function PublicKeyOf(pair As AsymmetricCipherKeyPair) As String
        ' DER-encoded SubjectPublicKeyInfo in Base64, the same form Evaluate takes as its key
        ' argument.
        Return Convert.ToBase64String(SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(pair.Public).GetEncoded())
    End Function

    ''' <summary>A manifest offering <paramref name="version"/>, signed as a release tool would.</summary>
    Private Shared Function Manifest(version As String, pair As AsymmetricCipherKeyPair, Optional algorithm As String = "SHA-256withECDSA") As UpdateManifest
        ' Sha256 is 64 hex characters, the length of a SHA-256 digest in hex.
        Dim m As New UpdateManifest With {.Format = UpdateService.FormatId, .App = AppInfo.UpdateAppId, .Version = version, .Notes = "Fixes",
            .Packages = New Dictionary(Of String, UpdatePackage) From {
                {AppInfo.Architecture, New UpdatePackage With {.File = $"LaunchFromSystray-{version}.zip", .Sha256 = New String("a"c, 64), .Size = 1000}}}}
        Dim signer = SignerUtilities.GetSigner(algorithm)
        signer.Init(True, pair.Private)
        ' SignedText is computed while Signature is still unset, and the signature is attached
        ' only afterwards.
        Dim text = Encoding.UTF8.GetBytes(UpdateService.SignedText(m))
        signer.BlockUpdate(text, 0, text.Length)
        m.Signature = Convert.ToBase64String(signer.GenerateSignature())
        Return m
    End Function

    Private Shared Function Evaluate(m As UpdateManifest, Optional key As String = Nothing) As UpdateCheckResult
        ' The manifest is passed as UTF-8 JSON bytes, as if read from a file, and the key falls
        ' back to UpdateService.PublicKey when none is given.
        Return UpdateService.Evaluate(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(m)), "folder", UpdateService.CurrentVersion,
                                      AppInfo.Architecture, 0, If(key, UpdateService.PublicKey))
    End Function

End Class
