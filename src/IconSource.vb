Option Strict On
Option Explicit On

''' <summary>Where an icon comes from.</summary>
Public Enum IconSourceKind
  ''' <summary>
  ''' Key embeds CInt(Kind) for Path, ShellItem, Extension and AppsFolder, so reordering or
  ''' inserting members changes their cache keys.
  ''' </summary>
  Path         ' extract from a file path (e.g. an .exe resource, or "path,index")
  ShellItem    ' the shell item's own icon (folder/known folder by parsing name)
  Extension    ' generic icon for a file extension (e.g. ".mp3")
  Stock        ' a stock icon by id
  Data         ' raw image bytes chosen by the user (PNG/ICO/BMP/...)
  AppsFolder   ' an MS Store / Settings page icon, resolved from the AUMID
  Self         ' this executable's own embedded application icon
End Enum

''' <summary>A description of an icon plus a stable cache key.</summary>
Public Class IconSource
  Public Property Kind As IconSourceKind
  Public Property Value As String = ""   ' path / extension / parsing name / aumid
  Public Property Data As Byte()         ' raw image bytes (Kind = Data)
  Public Property StockId As Integer     ' stock icon id (Kind = Stock)
  Public Property FallbackStock As Integer = 0 ' stock id to use if extraction fails

  ''' <summary>Stable cache/bitmap key for this icon at a given size.</summary>
  Public Function Key(size As Integer) As String
    Select Case Kind
      Case IconSourceKind.Data
        ' Content hash (FNV-1a) so two different images can never collide.
        Dim h As UInteger = 2166136261UI
        If Data IsNot Nothing Then
          For Each b As Byte In Data
            ' The product is computed in 64 bits, where it cannot overflow (it stays below 2^56),
            ' then masked back to 32 bits before CUInt.
            h = CUInt((h Xor b) * 16777619UL And &HFFFFFFFFUL)
          Next
        End If
        ' The data length is part of the key as well; with no data the key is e.g.
        ' "data:811c9dc5:0|16".
        Return $"data:{h:x8}:{If(Data Is Nothing, 0, Data.Length)}|{size}"
      Case IconSourceKind.Stock
        Return $"stock:{StockId}|{size}"
      Case IconSourceKind.Self
        Return $"self|{size}"
      Case Else
        ' Lowercased so values differing only in case share one cache entry.
        Return $"{CInt(Kind)}:{Value.ToLowerInvariant()}|{size}"
    End Select
  End Function

  '-- Convenience factories ----------------------------------------------------

  Public Shared Function ForStock(id As Integer) As IconSource
    ' The fallback is the requested id itself.
    Return New IconSource With {.Kind = IconSourceKind.Stock, .StockId = id, .FallbackStock = id}
  End Function

  Public Shared Function ForPath(path As String, fallback As Integer) As IconSource
    ' The expanded path is stored, so the key reflects the expansion rather than the text as
    ' given.
    Return New IconSource With {.Kind = IconSourceKind.Path, .Value = SafeIO.ExpandPath(path), .FallbackStock = fallback}
  End Function

  Public Shared Function ForShellItem(parsingName As String, fallback As Integer) As IconSource
    Return New IconSource With {.Kind = IconSourceKind.ShellItem, .Value = parsingName, .FallbackStock = fallback}
  End Function

  Public Shared Function ForStoreApp(aumid As String) As IconSource
    ' MS Store / Settings pages: the icon is resolved from the AUMID, with a
    ' generic application stock icon as the fallback.
    Return New IconSource With {.Kind = IconSourceKind.AppsFolder, .Value = aumid, .FallbackStock = StockIcon.Apps}
  End Function

  ' Extensions that name a real, distinct per-file icon; every other
  ' extension shares one generic type icon and is grouped by extension in
  ' a linked folder's menu (see ForFileEntry).
  Private Shared ReadOnly PerFileExtensions As HashSet(Of String) =
      New HashSet(Of String)({".exe", ".lnk", ".ico", ".url", ".appref-ms", ".msc", ".cpl", ".scr",
                              ".cur", ".ani", ".website", ".library-ms", ".dll", ".pif", ".msi"},
                             StringComparer.OrdinalIgnoreCase)

  ''' <summary>The icon source for one entry discovered inside a linked
  ''' folder.  Folders and per-file extensions each keep their own real icon;
  ''' every other file extension collapses to a single generic type icon shared
  ''' across all of that extension, so a large mixed folder stays cheap.</summary>
  Public Shared Function ForFileEntry(path As String, isDirectory As Boolean) As IconSource
    ' Directories fall back to StockIcon.Folder, matching StockFor for folders.
    If isDirectory Then Return ForPath(path, StockIcon.Folder)
    Dim ext As String = IO.Path.GetExtension(path)
    If PerFileExtensions.Contains(ext) Then
      ' .exe files fall back to StockIcon.Apps, the same stock StockFor gives applications; other per-file
      ' types use 0, like plain files.
      Return ForPath(path, If(ext.Equals(".exe", StringComparison.OrdinalIgnoreCase), StockIcon.Apps, 0))
    End If
    ' Files without an extension all share the "." value instead of an empty one.
    Return New IconSource With {.Kind = IconSourceKind.Extension, .Value = If(ext.Length = 0, ".", ext), .FallbackStock = 0}
  End Function

  ''' <summary>The best icon source for a library entry: the user’s own imported
  ''' bytes, else the store app / web link / target path, with a type stock as
  ''' the fallback.</summary>
  Public Shared Function ForItem(item As LibraryItem) As IconSource
    ' Imported bytes take priority over every other source; an empty array counts as none.
    If item.IconData IsNot Nothing AndAlso item.IconData.Length > 0 Then
      Return New IconSource With {.Kind = IconSourceKind.Data, .Data = item.IconData,
                                  .FallbackStock = StockFor(item.Kind)}
    End If
    If item.Kind = ItemKind.StoreApp Then Return ForStoreApp(item.Path)
    ' Web links use the generic .url type icon rather than anything taken from their target.
    If item.Kind = ItemKind.WebLink Then Return New IconSource With {.Kind = IconSourceKind.Extension, .Value = ".url", .FallbackStock = 13}
    Return ForPath(item.Path, StockFor(item.Kind))
  End Function

  Public Shared Function ForFolder(folder As LibraryFolder) As IconSource
    If folder.IconData IsNot Nothing AndAlso folder.IconData.Length > 0 Then
      Return New IconSource With {.Kind = IconSourceKind.Data, .Data = folder.IconData,
                                  .FallbackStock = StockIcon.Folder}
    End If
    Return ForStock(StockIcon.Folder)
  End Function

  Public Shared Function StockFor(kind As ItemKind) As Integer
    Select Case kind
      Case ItemKind.Folder : Return StockIcon.Folder
      Case ItemKind.WebLink : Return 13
      Case ItemKind.File : Return 0
      Case Else : Return StockIcon.Apps ' Application / StoreApp
    End Select
  End Function

End Class
