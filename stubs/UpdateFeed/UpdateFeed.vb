' Stands in for the app's update feed (the web folder holding update.json and the package zips,
' signed with the maker's release key). It packages a built LaunchFromSystray.exe, writes
' update.json signed with this feed's own test key and serves both on 127.0.0.1.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Org.BouncyCastle.Asn1.Sec
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Module UpdateFeed

    ''' <summary>
    ''' UpdateFeed.exe --public-key: prints the test public key (made on first use).
    ''' UpdateFeed.exe path\to\LaunchFromSystray.exe [port] [notes]: packages and serves that build.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim keyFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "feed-key.txt")
        Dim key = LoadOrCreateKey(keyFile)
        Dim publicKey = Convert.ToBase64String(SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(key.Public).GetEncoded())
        If args.Length = 1 AndAlso args(0) = "--public-key" Then
            Console.WriteLine(publicKey)
            Return 0
        End If
        If args.Length = 0 OrElse Not File.Exists(args(0)) Then
            Console.Error.WriteLine("usage: UpdateFeed.exe --public-key | UpdateFeed.exe <LaunchFromSystray.exe> [port] [notes]")
            Return 2
        End If
        Dim port = If(args.Length > 1, Integer.Parse(args(1)), 8765)
        Dim notes = If(args.Length > 2, args(2), "")

        ' The version offered is the one built into the exe, as the app reads its own.
        Dim version = Reflection.AssemblyName.GetAssemblyName(args(0)).Version.ToString(3)
        Dim site = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site")
        Directory.CreateDirectory(site)
        Dim zipName = $"LaunchFromSystray-{version}.zip"
        Dim zipPath = Path.Combine(site, zipName)
        File.Delete(zipPath)
        ' One entry, named as UpdateService.ExtractExe expects.
        Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            zip.CreateEntryFromFile(args(0), "LaunchFromSystray.exe")
        End Using
        Dim zipBytes = File.ReadAllBytes(zipPath)
        Dim sha = BitConverter.ToString(SHA256.Create().ComputeHash(zipBytes)).Replace("-", "").ToLowerInvariant()
        Dim architecture = If(Runtime.InteropServices.RuntimeInformation.ProcessArchitecture = Runtime.InteropServices.Architecture.Arm64, "arm64", "x64")

        ' The signed text is laid out as UpdateService.SignedText builds it.
        Dim b64 = Function(text As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
        Dim signedText = $"wellatec-update-v1|launch-from-systray-windows|{version}|0|{b64(notes)}|{b64("")}|{architecture}={zipName},{sha},{zipBytes.Length}"
        Dim signer = SignerUtilities.GetSigner("SHA-256withECDSA")
        signer.Init(True, key.Private)
        Dim message = Encoding.UTF8.GetBytes(signedText)
        signer.BlockUpdate(message, 0, message.Length)

        Dim manifest As New Dictionary(Of String, Object) From {
            {"format", "wellatec-update-v1"},
            {"app", "launch-from-systray-windows"},
            {"version", version},
            {"minimumOsBuild", 0},
            {"notes", notes},
            {"packages", New Dictionary(Of String, Object) From {
                {architecture, New Dictionary(Of String, Object) From {{"file", zipName}, {"sha256", sha}, {"size", zipBytes.Length}}}}},
            {"signature", Convert.ToBase64String(signer.GenerateSignature())}
        }
        File.WriteAllText(Path.Combine(site, "update.json"), JsonSerializer.Serialize(manifest, New JsonSerializerOptions With {.WriteIndented = True}))

        Dim prefix = $"http://127.0.0.1:{port}/update/"
        Using listener As New HttpListener()
            listener.Prefixes.Add(prefix)
            listener.Start()
            Console.WriteLine($"Serving version {version} at {prefix} (update.json, {zipName}) from {site}")
            Console.WriteLine("Public key: " & publicKey)
            Do
                Dim context = listener.GetContext()
                Dim name = context.Request.Url.AbsolutePath.Substring("/update/".Length)
                Using response = context.Response
                    If name = "update.json" OrElse name = zipName Then
                        Dim body = File.ReadAllBytes(Path.Combine(site, name))
                        response.ContentType = If(name = zipName, "application/zip", "application/json")
                        response.ContentLength64 = body.Length
                        response.OutputStream.Write(body, 0, body.Length)
                    Else
                        response.StatusCode = 404
                    End If
                    Console.WriteLine($"{Date.Now:HH:mm:ss} GET {context.Request.Url.AbsolutePath} -> {response.StatusCode}")
                End Using
            Loop
        End Using
    End Function

    ''' <summary>The feed's test key pair: a P-256 private key (PKCS#8, base64), made and kept on first use.</summary>
    Private Function LoadOrCreateKey(keyFile As String) As AsymmetricCipherKeyPair
        If File.Exists(keyFile) Then
            Dim priv = CType(PrivateKeyFactory.CreateKey(Convert.FromBase64String(File.ReadAllText(keyFile).Trim())), ECPrivateKeyParameters)
            Return New AsymmetricCipherKeyPair(New ECPublicKeyParameters("EC", priv.Parameters.G.Multiply(priv.D).Normalize(), priv.PublicKeyParamSet), priv)
        End If
        Dim generator = GeneratorUtilities.GetKeyPairGenerator("EC")
        generator.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, New SecureRandom()))
        Dim pair = generator.GenerateKeyPair()
        File.WriteAllText(keyFile, Convert.ToBase64String(PrivateKeyInfoFactory.CreatePrivateKeyInfo(pair.Private).GetEncoded()))
        Return pair
    End Function

End Module
