Imports System.Drawing.Imaging
Imports System.IO
Imports GalriLia.Model

Namespace Render
''' <summary>
''' File output of sheets: raster images (PNG, JPG, TIF) and DXF, one file per
''' sheet, plus the file name rule shared by all exports.
''' </summary>
Public Module Output

    ''' <summary>
    ''' Characters replaced besides the platform's invalid ones, so a name made here is also
    ''' usable on Windows (Linux only forbids '/' and NUL).
    ''' </summary>
    Private ReadOnly WindowsInvalid As Char() = "\/:*?""<>|".ToCharArray()

    ''' <summary>
    ''' Name usable as a file or folder name: invalid characters become '_', blanks at both ends
    ''' are trimmed. Example: "=A1+B1/3" becomes "=A1+B1_3". An empty name gives "Project".
    ''' </summary>
    Public Function SafeFileName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "Project"
        Dim invalid = Path.GetInvalidFileNameChars().Concat(WindowsInvalid)
        Dim chars = name.Select(Function(c) If(invalid.Contains(c) OrElse Char.IsControl(c), "_"c, c)).ToArray()
        Return New String(chars).Trim()
    End Function

    ''' <summary>
    ''' Writes one image per sheet into <paramref name="folder"/> at <paramref name="dpi"/>;
    ''' <paramref name="format"/> is "png", "jpg" or "tif" and is also the file extension.
    ''' Returns the written paths in sheet order.
    ''' </summary>
    Public Function ExportImages(renderer As PageRenderer, sheets As List(Of Sheet), folder As String,
                                 dpi As Integer, format As String) As List(Of String)
        Dim fmt As ImageFormat
        Select Case format.ToLowerInvariant()
            Case "jpg", "jpeg" : fmt = ImageFormat.Jpeg
            Case "tif", "tiff" : fmt = ImageFormat.Tiff
            Case Else : fmt = ImageFormat.Png
        End Select
        Directory.CreateDirectory(folder)
        Dim files As New List(Of String)()
        For Each sheet In sheets
            Dim file = UniquePath(folder, sheet, format.ToLowerInvariant(), files)
            Using bmp = RenderBitmap(renderer, sheet, dpi)
                bmp.SetResolution(dpi, dpi)
                bmp.Save(file, fmt)
            End Using
            files.Add(file)
        Next
        Return files
    End Function

    ''' <summary>
    ''' Writes one DXF per sheet into <paramref name="folder"/> (world millimetres 1:1).
    ''' Returns the written paths in sheet order.
    ''' </summary>
    Public Function ExportDxf(renderer As PageRenderer, sheets As List(Of Sheet), folder As String) As List(Of String)
        Directory.CreateDirectory(folder)
        Dim files As New List(Of String)()
        For Each sheet In sheets
            Dim file = UniquePath(folder, sheet, "dxf", files)
            Dim sink As New DxfSink()
            renderer.Render(sheet, sink)
            sink.Save(file)
            files.Add(file)
        Next
        Return files
    End Function

    ''' <summary>
    ''' The sheet's image export area drawn on white at <paramref name="dpi"/>; the caller
    ''' disposes the bitmap.
    ''' </summary>
    Public Function RenderBitmap(renderer As PageRenderer, sheet As Sheet, dpi As Integer) As Bitmap
        Dim b = renderer.ExportBounds(sheet, True)
        ' Device pixels per mm. Example: 200 dpi gives 7.87, so a 420 mm wide sheet is 3307 px.
        Dim k As Double = dpi / 25.4
        Dim w = Math.Max(1, CInt(Math.Ceiling(b.Width * k)))
        Dim h = Math.Max(1, CInt(Math.Ceiling(b.Height * k)))
        Dim bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
        Try
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                ' The bottom edge of the area (b.Top, the smallest Y) lies on the last pixel row.
                Using sink As New GdiSink(g, k, b.Left, b.Top, 0, h)
                    renderer.Render(sheet, sink)
                End Using
            End Using
        Catch
            bmp.Dispose()
            Throw
        End Try
        Return bmp
    End Function

    ''' <summary>
    ''' Path for a sheet's file: the page name with its structure (levels "=A1", "+B1" and page
    ''' "3" give "=A1+B1_3") made safe, with " (2)", " (3)" ... added when an earlier sheet of
    ''' this export already took the name.
    ''' </summary>
    Private Function UniquePath(folder As String, sheet As Sheet, ext As String, taken As List(Of String)) As String
        Dim levels = If(sheet.Levels Is Nothing, "", String.Concat(sheet.Levels.Select(Function(l) l.FullName)))
        Dim baseName = SafeFileName(If(levels.Length = 0, sheet.Name, levels & "/" & sheet.Name))
        Dim file = Path.Combine(folder, baseName & "." & ext)
        Dim n = 2
        While taken.Contains(file, StringComparer.OrdinalIgnoreCase)
            file = Path.Combine(folder, baseName & " (" & n & ")." & ext)
            n += 1
        End While
        Return file
    End Function

End Module
End Namespace
