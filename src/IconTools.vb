Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Pure GDI+ helpers for turning arbitrary icon sources into predictable, theme-proof
''' PNG bytes.  Everything here is safe to call off the UI thread.
''' </summary>
Public NotInheritable Class IconTools

  Private Sub New()
  End Sub

  ''' <summary>Aspect-preserving centre-crop-free scale of <paramref name="source"/>
  ''' into a transparent square bitmap of side <paramref name="size"/>.</summary>
  Public Shared Function Scale(source As Image, size As Integer) As Bitmap
    Dim result As New Bitmap(size, size, Imaging.PixelFormat.Format32bppArgb)
    Using g = Graphics.FromImage(result)
      g.InterpolationMode = InterpolationMode.HighQualityBicubic
      g.PixelOffsetMode = PixelOffsetMode.HighQuality
      g.SmoothingMode = SmoothingMode.HighQuality
      g.Clear(Color.Transparent)
      ' e.g. a 64x32 source at size 16 gives factor 0.25, drawn 16x8 at (0,4); the strips above
      ' and below stay transparent from the Clear.
      Dim factor As Double = Math.Min(size / CDbl(source.Width), size / CDbl(source.Height))
      Dim w As Integer = CInt(source.Width * factor)
      Dim h As Integer = CInt(source.Height * factor)
      g.DrawImage(source, New Rectangle((size - w) \ 2, (size - h) \ 2, w, h))
    End Using
    Return result
  End Function

  Public Shared Function ToPng(image As Image) As Byte()
    Using ms As New System.IO.MemoryStream()
      image.Save(ms, ImageFormat.Png)
      Return ms.ToArray()
    End Using
  End Function

  ''' <summary>Decode image bytes (any format GDI+ can read) into a standalone Bitmap.</summary>
  Public Shared Function FromBytes(data As Byte()) As Bitmap
    If data Is Nothing OrElse data.Length = 0 Then Return Nothing
    Try
      Using ms As New System.IO.MemoryStream(data),
            img As Image = Image.FromStream(ms)
        ' The copy detaches the bitmap from the stream, which GDI+ would otherwise need kept open
        ' for the image's lifetime.
        Return New Bitmap(img)
      End Using
    Catch ex As Exception
      AppLog.Caught(ex, "FromBytes")
      Return Nothing
    End Try
  End Function

  ''' <summary>Turn an HICON into a standalone Bitmap and ALWAYS destroy the handle.</summary>
  Public Shared Function TakeIcon(hIcon As IntPtr) As Bitmap
    If hIcon = IntPtr.Zero Then Return Nothing
    Try
      ' Icon.FromHandle does not take ownership, so disposing it leaves the handle alive; ToBitmap
      ' copies the pixels before that.
      Using ig = Icon.FromHandle(hIcon)
        Return ig.ToBitmap()
      End Using
    Catch ex As Exception
      AppLog.Caught(ex, "TakeIcon")
      Return Nothing
    Finally
      ' Runs on success and failure alike, so the caller hands over ownership of the handle and
      ' must not use it after this call.
      NativeMethods.DestroyIcon(hIcon)
    End Try
  End Function

  ''' <summary>The icon at <paramref name="index"/> of a file (a negative index is a resource id),
  ''' extracted at <paramref name="size"/>; Nothing when the file has no such icon.</summary>
  Public Shared Function ExtractIcon(path As String, index As Integer, size As Integer) As Bitmap
    Dim hIcon As IntPtr
    ' The size's low word is the large icon's; no small icon is asked for.
    If NativeMethods.SHDefExtractIcon(path, index, 0UI, hIcon, IntPtr.Zero, CUInt(size)) <> 0 Then Return Nothing
    Return TakeIcon(hIcon)
  End Function

  ''' <summary>Turn an HBITMAP into a standalone 32-bit Bitmap keeping its alpha, and ALWAYS delete
  ''' the handle.</summary>
  Public Shared Function TakeHBitmap(hBitmap As IntPtr) As Bitmap
    If hBitmap = IntPtr.Zero Then Return Nothing
    Try
      Using source = Image.FromHbitmap(hBitmap)
        ' Bitmaps of other depths hold no alpha and are copied as they are.
        If source.PixelFormat <> PixelFormat.Format32bppRgb Then Return New Bitmap(source)
        ' FromHbitmap reads 32-bit pixels as RGB, dropping alpha; the same bytes read as ARGB keep it.
        Dim data = source.LockBits(New Rectangle(0, 0, source.Width, source.Height), ImageLockMode.ReadOnly, source.PixelFormat)
        Try
          Using view As New Bitmap(data.Width, data.Height, data.Stride, PixelFormat.Format32bppArgb, data.Scan0)
            Return New Bitmap(view)
          End Using
        Finally
          source.UnlockBits(data)
        End Try
      End Using
    Catch ex As Exception
      AppLog.Caught(ex, "TakeHBitmap")
      Return Nothing
    Finally
      ' As in TakeIcon, the caller hands over the handle.
      NativeMethods.DeleteObject(hBitmap)
    End Try
  End Function

End Class
