Imports System.IO

''' <summary>
''' One entry of a live folder listing: a name, a full path, and a directory flag for
''' styling. System entries are always skipped, hidden ones unless the show-hidden setting
''' is on, and a desktop.ini file is always left out.
''' </summary>
Public Class FolderEntry
    Public Property Name As String = ""
    Public Property FullPath As String = ""
    Public Property IsDirectory As Boolean
End Class

''' <summary>
''' A folder listing: what fits in the menu plus the real total, and an error line when the
''' folder couldn’t be read ("Can’t be found", "Not available" and so on).
''' </summary>
Public Class FolderListingResult
    Public ReadOnly Property Entries As New List(Of FolderEntry)()
    Public Property TotalCount As Integer
    Public Property ErrorText As String
End Class

''' <summary>
''' Builds the entries of a linked folder for the menu; it is never instantiated.
''' </summary>
Public NotInheritable Class FolderListing
    ''' <summary>Most entries that ever go in a menu.</summary>
    Public Const MaxEntries As Integer = 500

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lists <paramref name="path"/> on a background thread, using the current
    ''' show-hidden and folders-first settings.
    ''' </summary>
    Public Shared Function ListAsync(path As String) As Task(Of FolderListingResult)
        ' Settings are read here on the calling thread, so the background work uses the values in
        ' force when the listing was requested.
        Dim showHidden As Boolean = Settings.LinkedFoldersShowHidden
        Dim foldersFirst As Boolean = Settings.LinkedFoldersFoldersFirst
        Return Task.Run(Function() List(path, showHidden, foldersFirst))
    End Function

    ''' <summary>
    ''' Builds a folder listing synchronously, sorted by <see cref="MenuLayout.CompareNames"/>
    ''' with folders before files when <paramref name="foldersFirst"/>.
    ''' </summary>
    Public Shared Function List(path As String, showHidden As Boolean, foldersFirst As Boolean) As FolderListingResult
        Dim result As New FolderListingResult()
        path = SafeIO.ExpandPath(path)
        ' Missing and unavailable paths return at once with only an error line; every other probe
        ' result goes on to enumeration.
        Select Case SafeIO.Probe(path, 3000)
            Case PathState.Missing
                result.ErrorText = "Can’t be found"
                Return result
            Case PathState.Unavailable
                result.ErrorText = "Not available"
                Return result
        End Select

        Try
            Dim attributesToSkip As FileAttributes = FileAttributes.System
            If Not showHidden Then attributesToSkip = attributesToSkip Or FileAttributes.Hidden

            ' IgnoreInaccessible skips unreadable entries instead of failing the whole listing;
            ' ReturnSpecialDirectories False leaves out "." and "..".
            Dim options As New EnumerationOptions() With {
                .IgnoreInaccessible = True,
                .RecurseSubdirectories = False,
                .AttributesToSkip = attributesToSkip,
                .ReturnSpecialDirectories = False
            }
            Dim found As New List(Of FolderEntry)()
            For Each info As FileSystemInfo In New IO.DirectoryInfo(path).EnumerateFileSystemInfos("*", options)
                Dim isDirectory As Boolean = (info.Attributes And IO.FileAttributes.Directory) = IO.FileAttributes.Directory
                ' Only a file named desktop.ini is dropped; a directory with that name is still
                ' listed.
                If isDirectory OrElse Not info.Name.Equals("desktop.ini", StringComparison.OrdinalIgnoreCase) Then
                    found.Add(New FolderEntry() With {
                        .Name = If(isDirectory, info.Name, SafeIO.DisplayNameForFile(info.Name)),
                        .FullPath = info.FullName,
                        .IsDirectory = isDirectory
                    })
                    ' Stops after 20,001 entries to bound time and memory, so for very large
                    ' folders TotalCount is that cap, not the real count.
                    If found.Count > 20000 Then Exit For
                End If
            Next

            found.Sort(
                Function(a, b)
                    ' Kind decides order only when it differs; two folders or two files fall
                    ' through to the name comparison.
                    If foldersFirst AndAlso a.IsDirectory <> b.IsDirectory Then Return If(a.IsDirectory, -1, 1)
                    Return MenuLayout.CompareNames(a.Name, b.Name)
                End Function)
            ' Counted before trimming to MaxEntries, so a caller can tell that, for example, 1,200
            ' were found but only 500 are shown.
            result.TotalCount = found.Count
            result.Entries.AddRange(found.Take(MaxEntries))
        Catch ex As UnauthorizedAccessException
            AppLog.Caught(ex)
            result.ErrorText = "Access denied"
        Catch ex As Exception
            AppLog.Caught(ex)
            result.ErrorText = "Not available"
        End Try
        Return result
    End Function

End Class
