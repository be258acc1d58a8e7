Imports Microsoft.Win32

''' <summary>
''' Exports and imports the current user's settings, in the same .reg format
''' Windows itself uses, so a backup reads like one and restores by double‑click.
''' </summary>
''' <remarks>
''' All settings live under a single registry key, so a backup is that key
''' tree; importing clears the key first, which (as a side effect) resets any
''' setting the backup doesn't mention. Importing never executes anything: the
''' file is data and only the subject key is touched.
''' </remarks>
Public NotInheritable Class SettingsBackup

    ''' <summary>
    ''' Only Shared members are used, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Parse also accepts this header or "REGEDIT4" as the first line, compared without case.
    ''' </summary>
    Private Const Header As String = "Windows Registry Editor Version 5.00"

    Private Shared ReadOnly Property RootName As String
        Get
            ' Written as every key header. Parse accepts this form and the "HKCU\" short form.
            Return "HKEY_CURRENT_USER\" & AppInfo.RegistryPath
        End Get
    End Property

    ''' <summary>A name for a backup file: "Product Backup 2025-03-14.reg".</summary>
    Public Shared Function DefaultFileName() As String
        Return $"{AppInfo.ProductName} Backup {Date.Now:yyyy-MM-dd}.reg"
    End Function

#Region "Export"

    ''' <summary>Writes the settings out to a .reg file at <paramref name="file"/> – atomically, so a killed process can't leave half a backup.</summary>
    Public Shared Sub Export(file As String)
        ' Must run before BuildExport, which reads only the registry.
        LibraryStore.Flush()
        Dim content = BuildExport(onlyActiveLibrary:=True)
        ' The temporary file sits beside the target, so the move stays on one volume.
        Dim tempFile = file & ".tmp"
        ' Encoding.Unicode writes UTF-16 with a byte order mark, which lets ReadAllText decode the
        ' file on import.
        IO.File.WriteAllText(tempFile, content, Text.Encoding.Unicode)
        If IO.File.Exists(file) Then IO.File.Replace(tempFile, file, Nothing) Else IO.File.Move(tempFile, file)   ' atomic on the same volume
    End Sub

    Private Shared Function BuildExport(onlyActiveLibrary As Boolean) As String
        Dim content As New Text.StringBuilder
        content.Append(Header).Append(vbCrLf).Append(vbCrLf)

        Using key = Registry.CurrentUser.OpenSubKey(AppInfo.RegistryPath, writable:=False)
            If key IsNot Nothing Then
                Dim activeLibraryId As String = Nothing
                Using library = key.OpenSubKey("Library", writable:=False)
                    activeLibraryId = TryCast(library?.GetValue("Active"), String)
                End Using

                ' WriteKey walks depth-first: within the tree, values are written
                ' before subkeys. Of the libraries, only the active one is written
                ' when onlyActiveLibrary is set.
                WriteKey(content, key, RootName,
                         include:=Function(path)
                                      ' Without an "Active" value, every library is written.
                                      If Not onlyActiveLibrary OrElse activeLibraryId Is Nothing Then Return True
                                      Dim prefix = RootName & "\Library\"
                                      If path.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                                          ' The first segment after "Library\" names the library,
                                          ' e.g. "...\Library\abc\Items" gives "abc". The Library
                                          ' key itself has no trailing backslash after "Library",
                                          ' so it and its values are always written.
                                          Return String.Equals(path.Substring(prefix.Length).Split("\"c)(0),
                                                               activeLibraryId, StringComparison.OrdinalIgnoreCase)
                                      End If
                                      Return True
                                  End Function)
            End If
        End Using

        Return content.ToString
    End Function

    Private Shared Sub WriteKey(sb As Text.StringBuilder, key As RegistryKey, path As String, include As Func(Of String, Boolean))
        ' Returning here also skips the whole subtree beneath an excluded key.
        If Not include(path) Then Return
        sb.Append("[").Append(path).Append("]").Append(vbCrLf)
        For Each valueName In key.GetValueNames
            Dim kind = key.GetValueKind(valueName)
            ' Unexpanded, so "%VAR%" text is saved as written and not frozen to this machine's
            ' expansion.
            Dim value = key.GetValue(valueName, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
            sb.Append(If(valueName.Length = 0, "@", Quote(valueName))).Append("=")
            Select Case kind
                Case RegistryValueKind.String
                    sb.Append(Quote(CStr(value)))
                Case RegistryValueKind.DWord
                    sb.Append("dword:").Append(CUInt(CInt(value) And 4294967295L).ToString("x8"))
                Case RegistryValueKind.QWord
                    ' BitConverter yields little-endian bytes, so 1 becomes
                    ' "hex(b):01,00,00,00,00,00,00,00".
                    sb.Append(Hex("hex(b):", BitConverter.GetBytes(CLng(value))))
                Case RegistryValueKind.Binary
                    sb.Append(Hex("hex:", DirectCast(value, Byte())))
                Case RegistryValueKind.ExpandString
                    sb.Append(Hex("hex(2):", Text.Encoding.Unicode.GetBytes(CStr(value) & ChrW(0))))
                Case RegistryValueKind.MultiString
                    Dim strings = DirectCast(value, String())
                    sb.Append(Hex("hex(7):", Text.Encoding.Unicode.GetBytes(
                        String.Join(ChrW(0), strings) & ChrW(0) & ChrW(0))))
                Case Else
                    ' Any other kind is restored as Binary, because "hex:" parses as Binary.
                    sb.Append(Hex("hex:", If(TryCast(value, Byte()), Array.Empty(Of Byte)())))
            End Select
            sb.Append(vbCrLf)
        Next
        ' A blank line ends each key's block, as the Registry Editor writes it.
        sb.Append(vbCrLf)
        For Each sub_key In key.GetSubKeyNames
            Using child = key.OpenSubKey(sub_key, writable:=False)
                If child IsNot Nothing Then WriteKey(sb, child, path & "\" & sub_key, include)
            End Using
        Next
    End Sub

    Private Shared Function Quote(s As String) As String
        ' Only backslash and quote are escaped: C:\x becomes "C:\\x".
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>Builds a hex value from a byte sequence.</summary>
    Private Shared Function Hex(prefix As String, bytes As Byte()) As String
        ' Example: {1, 255} gives "hex:01,ff". An empty array gives the bare prefix.
        Dim sb As New Text.StringBuilder(prefix)
        For i = 0 To bytes.Length - 1
            If i > 0 Then sb.Append(","c)
            sb.Append(bytes(i).ToString("x2"))
        Next
        Return sb.ToString
    End Function

#End Region

#Region "Import"

    ''' <summary>
    ''' Replaces the settings with those of <paramref name="file"/>, or throws
    ''' <see cref="IO.InvalidDataException"/> if it isn't a valid saved‑settings
    ''' file. If the restored menu ends up damaged, everything is rolled back to
    ''' the pre‑import state instead of leaving half a config.
    ''' </summary>
    Public Shared Sub Import(file As String)
        ' Refuse a huge file up front – a real backup is a few KB, and this keeps
        ' a stray large file from sailing into memory.
        Const MaxFileSize As Long = 64 * 1024 * 1024
        ' A missing file throws from FileInfo here, not InvalidDataException.
        If New IO.FileInfo(file).Length > MaxFileSize Then
            Throw New IO.InvalidDataException("The file is too large to be a backup.")
        End If

        Dim data = Parse(IO.File.ReadAllText(file))
        ' A file with a valid header but no keys is refused before anything is deleted.
        If data.Count = 0 Then Throw New IO.InvalidDataException($"The file doesn’t contain {AppInfo.ProductName} settings.")

        ' Keep a snapshot of the current state so a failed import can be undone.
        LibraryStore.Flush()
        ' Unlike Export, this keeps every library. If the key doesn't exist yet, the snapshot is
        ' empty, and rolling back leaves it absent.
        Dim rollback = Parse(BuildExport(onlyActiveLibrary:=False))

        Try
            Replace(data)
            ' A menu damaged beyond repair must not replace a good one; one rebuilt
            ' from fallbacks is still not what the user chose.
            If data.Any(Function(e) e.Key.StartsWith("\Library", StringComparison.OrdinalIgnoreCase)) _
               AndAlso Not LibraryStore.HasIntactSave() Then
                Throw New IO.InvalidDataException("The menu in the backup is incomplete or damaged, so nothing was restored.")
            End If
        Catch ex As Exception
            AppLog.Caught(ex)
            Try
                Replace(rollback)
            Catch ex2 As Exception
                AppLog.Caught(ex2)
            End Try
            ' Rethrows the original error. A failed rollback is only logged.
            Throw
        End Try

        ' Reached only on success; a rolled-back import rethrows before this.
        LibraryStore.Reload()
        Settings.RaiseChanged()
    End Sub

    ''' <summary>Deletes every setting and lets the program start from scratch – the same thing Import does when the backup doesn't mention a setting.</summary>
    Public Shared Sub ResetAll()
        Try
            ' A failed delete is only logged, and the program still reloads.
            Registry.CurrentUser.DeleteSubKeyTree(AppInfo.RegistryPath, throwOnMissingSubKey:=False)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        LibraryStore.Reload()
        Settings.RaiseChanged()
    End Sub

    Private Shared Sub Replace(data As List(Of KeyValuePair(Of String, List(Of ParsedValue))))
        ' Delete the key tree first, so a value that isn't mentioned ends up at
        ' its default – "Replace" should replace, not merge.
        Try
            ' If this fails, the entries below are written over whatever remains.
            Registry.CurrentUser.DeleteSubKeyTree(AppInfo.RegistryPath, throwOnMissingSubKey:=False)
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        For Each entry In data
            ' entry.Key is "" for the subject key or starts with "\", e.g. "\Library".
            Dim path = AppInfo.RegistryPath & entry.Key
            ' An entry with no values still creates its key, along with any missing parents.
            Using key = Registry.CurrentUser.CreateSubKey(path, writable:=True)
                For Each value In entry.Value
                    key.SetValue(value.Name, value.Value, value.Kind)
                Next
            End Using
        Next
    End Sub

#End Region

#Region "Parsing"

    ''' <summary>
    ''' Value holds the type SetValue needs for Kind: String, Int32, Int64, Byte() or String().
    ''' </summary>
    Private Class ParsedValue
        Public Name As String
        Public Kind As RegistryValueKind
        Public Value As Object
    End Class

    ''' <summary>Parses a .reg file's contents into the part of the subject key tree it addresses. An empty result means the file holds none of this program's settings.</summary>
    Private Shared Function Parse(text As String) As List(Of KeyValuePair(Of String, List(Of ParsedValue)))
        Dim lines = JoinContinuations(text)
        If lines.Count = 0 OrElse Not (lines(0).Trim.Equals(Header, StringComparison.OrdinalIgnoreCase) _
                OrElse lines(0).Trim.Equals("REGEDIT4", StringComparison.OrdinalIgnoreCase)) Then
            Throw New IO.InvalidDataException("The file isn’t a Windows registration (.reg) file.")
        End If

        Dim result As New List(Of KeyValuePair(Of String, List(Of ParsedValue)))
        Dim currentValues As List(Of ParsedValue) = Nothing

        Dim roots = {RootName, "HKCU\" & AppInfo.RegistryPath}
        For i = 1 To lines.Count - 1
            Dim line = lines(i).Trim
            If line.Length = 0 OrElse line.StartsWith(";") Then Continue For

            If line.StartsWith("[") Then
                ' A key. It must be the subject key itself or one beneath it, and
                ' not a deletion (a backup never deletes anything).
                If Not line.EndsWith("]") Then Throw New IO.InvalidDataException("A key line in the file is damaged.")
                Dim keyName = line.Substring(1, line.Length - 2)
                ' A "[-..." line would delete a key.
                If keyName.StartsWith("-") Then Throw New IO.InvalidDataException("The file deletes registry keys, which a backup never does.")
                Dim relative As String = Nothing
                For Each root In roots
                    If keyName.Equals(root, StringComparison.OrdinalIgnoreCase) Then
                        relative = ""
                    ElseIf keyName.StartsWith(root & "\", StringComparison.OrdinalIgnoreCase) Then
                        relative = keyName.Substring(root.Length)
                    End If
                    If relative IsNot Nothing Then Exit For
                Next
                If relative Is Nothing Then Throw New IO.InvalidDataException("The file changes registry keys that don’t belong to " & AppInfo.ProductName & ", so it wasn’t used.")
                currentValues = New List(Of ParsedValue)
                ' A repeated key header becomes a second entry. Replace applies the entries in
                ' order, so later values overwrite earlier ones of the same name.
                result.Add(New KeyValuePair(Of String, List(Of ParsedValue))(relative, currentValues))
            Else
                ' A value line – it belongs to the most recent key.
                If currentValues Is Nothing Then Throw New IO.InvalidDataException("A value in the file isn’t under any key.")
                currentValues.Add(ParseValue(line))
            End If
        Next

        Return result
    End Function

    ''' <summary>Joins lines that the file wraps with a trailing backslash, the way the Registry Editor itself writes long values.</summary>
    Private Shared Function JoinContinuations(text As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New Text.StringBuilder
        For Each raw In text.Replace(vbCrLf, vbLf).Split(vbLf)
            Dim line = raw.TrimEnd
            ' Continuation lines are indented by the Registry Editor; the indent is dropped before
            ' joining.
            If current.Length > 0 Then line = line.TrimStart
            ' The trailing backslash is removed: "hex:01,02,\" and "  03" join to "hex:01,02,03".
            ' A string ending in an escaped backslash ends with a quote, so it isn't joined.
            If line.EndsWith("\") AndAlso Not line.StartsWith("[") AndAlso Not line.EndsWith("""") Then
                current.Append(line, 0, line.Length - 1)
            Else
                current.Append(line)
                result.Add(current.ToString)
                current.Clear()
            End If
        Next
        ' A continuation at the very end of the text is still kept as a line.
        If current.Length > 0 Then result.Add(current.ToString)
        Return result
    End Function

    Private Shared Function ParseValue(line As String) As ParsedValue
        Dim result As New ParsedValue
        Dim pos As Integer
        If line.StartsWith("@") Then
            result.Name = ""
            pos = 1
        ElseIf line.StartsWith("""") Then
            Dim name As New Text.StringBuilder
            pos = 1
            Do While pos < line.Length AndAlso line(pos) <> """"c
                ' A backslash takes the next character literally, so only \\ and \" matter.
                If line(pos) = "\"c AndAlso pos + 1 < line.Length Then pos += 1
                name.Append(line(pos))
                pos += 1
            Loop
            result.Name = name.ToString
            ' Skips the closing quote. If the name is unterminated, pos passes the end and the
            ' check below throws.
            pos += 1
        Else
            Throw New IO.InvalidDataException("A value line in the file is damaged.")
        End If

        If pos >= line.Length OrElse line(pos) <> "="c Then Throw New IO.InvalidDataException("A value line in the file is damaged.")
        Dim spec = line.Substring(pos + 1).Trim
        If spec = "-" Then Throw New IO.InvalidDataException("The file deletes registry values, which a backup never does.")

        If spec.StartsWith("""") Then
            ' A quoted string.
            Dim sb As New Text.StringBuilder
            pos = 1
            Do While pos < spec.Length AndAlso spec(pos) <> """"c
                If spec(pos) = "\"c AndAlso pos + 1 < spec.Length Then pos += 1
                sb.Append(spec(pos))
                pos += 1
            Loop
            ' Reached when the closing quote is missing. Text after the closing quote is ignored.
            If pos >= spec.Length Then Throw New IO.InvalidDataException("A value line in the file is cut short.")
            result.Kind = RegistryValueKind.String
            result.Value = sb.ToString
        ElseIf spec.StartsWith("dword:", StringComparison.OrdinalIgnoreCase) Then
            result.Kind = RegistryValueKind.DWord
            ' Bad or oversized hex here throws FormatException or OverflowException, not
            ' InvalidDataException.
            result.Value = BitConverter.ToInt32(BitConverter.GetBytes(UInteger.Parse(spec.Substring(6), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)), 0)
        ElseIf spec.StartsWith("hex", StringComparison.OrdinalIgnoreCase) Then
            ' Hex values: "hex:" (binary), "hex(2):" (an expandable string),
            ' "hex(4):" (a DWORD), "hex(7):" (multiple strings), "hex(b):" (a QWORD).
            Dim colon = spec.IndexOf(":"c)
            If colon < 0 Then Throw New IO.InvalidDataException("A value line in the file is damaged.")
            Dim tagText = spec.Substring(0, colon)
            ' Empty entries are dropped, so a trailing comma or an empty "hex:" is accepted.
            Dim bytes = spec.Substring(colon + 1).Split({","c}, StringSplitOptions.RemoveEmptyEntries) _
                           .Select(Function(h) Byte.Parse(h.Trim, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)).ToArray
            ' Lowercased, so "HEX(B)" matches too.
            Select Case tagText.ToLowerInvariant
                Case "hex"
                    result.Kind = RegistryValueKind.Binary
                    result.Value = bytes
                Case "hex(2)"
                    result.Kind = RegistryValueKind.ExpandString
                    ' Trailing nulls are trimmed; SetValue writes the terminator again.
                    result.Value = Text.Encoding.Unicode.GetString(bytes).TrimEnd(ChrW(0))
                Case "hex(7)"
                    result.Kind = RegistryValueKind.MultiString
                    result.Value = Text.Encoding.Unicode.GetString(bytes).TrimEnd(ChrW(0)).Split(ChrW(0))
                    ' An all-null payload would otherwise become one empty string.
                    If DirectCast(result.Value, String()).Length = 1 AndAlso DirectCast(result.Value, String())(0).Length = 0 Then
                        result.Value = Array.Empty(Of String)()
                    End If
                Case "hex(b)"
                    result.Kind = RegistryValueKind.QWord
                    ' Zero-padded, then cut to 8 bytes: "hex(b):01" gives 1, and bytes past the
                    ' eighth are ignored.
                    result.Value = BitConverter.ToInt64((bytes.Concat(New Byte(7) {})).Take(8).ToArray, 0)
                Case "hex(4)"
                    result.Kind = RegistryValueKind.DWord
                    ' Same padding, to 4 bytes.
                    result.Value = BitConverter.ToInt32((bytes.Concat(New Byte(3) {})).Take(4).ToArray, 0)
                Case Else
                    result.Kind = RegistryValueKind.Binary
                    result.Value = bytes
            End Select
        Else
            Throw New IO.InvalidDataException("A value line in the file is damaged.")
        End If
        Return result
    End Function

#End Region

End Class
