Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports PdfSharpCore.Pdf
Imports PdfSharpCore.Pdf.IO

''' <summary>Issue 4: print preview and the image, DXF and PDF exports of the two-page sample.</summary>
Public Class ExportTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    Private ReadOnly _project As EplanProject
    Private ReadOnly _renderer As PageRenderer
    Private ReadOnly _sheets As List(Of Sheet)

    Public Sub New()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        _project = EplanProject.Open(_dir)
        _renderer = New PageRenderer(_project)
        _sheets = _project.Pages.ToList()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _project.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>True when some pixel in the box around (xMm, yMm) of a 297 x 210 mm page is dark.</summary>
    Private Shared Function InkNear(bmp As Bitmap, xMm As Double, yMm As Double) As Boolean
        Dim k = bmp.Width / 297.0, cx = CInt(xMm * k), cy = CInt(bmp.Height - yMm * k)
        For y = cy - 3 To cy + 3
            For x = cx - 3 To cx + 3
                If bmp.GetPixel(x, y).GetBrightness() < 0.5 Then Return True
            Next
        Next
        Return False
    End Function

    <Theory>
    <InlineData("png")>
    <InlineData("jpg")>
    <InlineData("tif")>
    Public Sub ImagesShowEachSheetsDrawing(format As String)
        Dim files = Output.ExportImages(_renderer, _sheets, Path.Combine(_dir, "img"), 100, format)
        Assert.Equal({"=A1_1." & format, "=A1_2." & format}, files.Select(Function(f) Path.GetFileName(f)))
        Using bmp As New Bitmap(files(0))
            Assert.Equal(If(format = "png", ImageFormat.Png, If(format = "jpg", ImageFormat.Jpeg, ImageFormat.Tiff)).Guid, bmp.RawFormat.Guid)
            Assert.Equal(1170, bmp.Width) ' 297 mm at 100 dpi
            Assert.True(InkNear(bmp, 70, 20), "line from (20,20) to (120,20)")
            Assert.False(InkNear(bmp, 250, 180), "blank corner")
        End Using
    End Sub

    ''' <summary>Entities of a DXF file as group code → value maps.</summary>
    Private Shared Function DxfEntities(file As String) As List(Of Dictionary(Of String, String))
        Dim lines = System.IO.File.ReadAllLines(file).Select(Function(l) l.Trim()).ToArray()
        Dim result As New List(Of Dictionary(Of String, String)), cur As Dictionary(Of String, String) = Nothing
        For i = lines.ToList().IndexOf("ENTITIES") + 1 To lines.Length - 2 Step 2
            If lines(i) = "0" Then cur = New Dictionary(Of String, String) : result.Add(cur)
            cur(lines(i)) = lines(i + 1)
        Next
        Return result
    End Function

    <Fact>
    Public Sub DxfPerSheetHoldsItsLinesAndTexts()
        Dim files = Output.ExportDxf(_renderer, _sheets, Path.Combine(_dir, "dxf"))
        Assert.Equal(2, files.Count)
        Dim p1 = DxfEntities(files(0)), p2 = DxfEntities(files(1))
        Assert.Contains(p1, Function(e) e("0") = "TEXT" AndAlso e("1") = "Hello EDB" AndAlso e("10") = "30")
        Assert.Contains(p1, Function(e) e("0") = "LINE" AndAlso e("10") = "20" AndAlso e("20") = "20" AndAlso e("11") = "120" AndAlso e("21") = "20")
        Assert.Contains(p2, Function(e) e("0") = "LINE" AndAlso e("10") = "10" AndAlso e("11") = "50" AndAlso e("21") = "50")
        Assert.DoesNotContain(p2, Function(e) e("0") = "TEXT" AndAlso e("1") = "Hello EDB")
    End Sub

    <Fact>
    Public Sub SmartPdfHasLinksAndBookmarks()
        Dim file = Path.Combine(_dir, "smart.pdf")
        Dim links = PdfExport.ExportPdf(_renderer, _project, _sheets, file, True)
        Using doc = PdfReader.Open(file, PdfDocumentOpenMode.ReadOnly)
            Assert.Equal(2, doc.PageCount)
            Assert.Equal(297 * 72 / 25.4, doc.Pages(0).Width.Point, 1)
            ' The cross references of -K1 link page 1 to page 2 and back.
            Assert.Equal(2, links)
            Assert.Equal({1, 1}, doc.Pages.Cast(Of PdfPage).Select(Function(p) p.Annotations.Count))
            Dim a1 = Assert.Single(doc.Outlines.Cast(Of PdfOutline))
            Assert.Equal("A1 (Function A1)", a1.Title)
            Assert.Equal({"1  First page", "2  Second page"}, a1.Outlines.Cast(Of PdfOutline).Select(Function(o) o.Title))
        End Using
    End Sub

    <Fact>
    Public Sub PlainPdfHasDrawingsOnly()
        Dim file = Path.Combine(_dir, "plain.pdf")
        Assert.Equal(0, PdfExport.ExportPdf(_renderer, _project, _sheets, file, False))
        Using doc = PdfReader.Open(file, PdfDocumentOpenMode.ReadOnly)
            Assert.Equal(2, doc.PageCount)
            Assert.Equal({0, 0}, doc.Pages.Cast(Of PdfPage).Select(Function(p) p.Annotations.Count))
            Assert.Equal(0, doc.Outlines.Count)
        End Using
    End Sub

    ''' <summary>Needs a printer: a CUPS queue (README, printing on Linux).</summary>
    <Fact>
    Public Sub PrintPreviewGivesOnePagePerSheet()
        Using doc As New SheetPrintDocument(_renderer, _sheets, "Sample")
            Dim preview As New PreviewPrintController()
            doc.PrintController = preview
            doc.Print()
            Dim pages = preview.GetPreviewPageInfo()
            Assert.Equal(2, pages.Length)
            Dim img As New Bitmap(pages(0).Image)
            Dim dark = 0
            For y = 0 To img.Height - 1 Step 2
                For x = 0 To img.Width - 1 Step 2
                    If img.GetPixel(x, y).GetBrightness() < 0.5 Then dark += 1
                Next
            Next
            Assert.InRange(dark, 50, img.Width * img.Height \ 40)
        End Using
    End Sub

    <Fact>
    Public Sub SafeFileNameReplacesInvalidCharacters()
        Assert.Equal("=A1+B1_3 a_b", Output.SafeFileName(" =A1+B1/3 a:b "))
        Assert.Equal("Project", Output.SafeFileName(Nothing))
    End Sub
End Class
