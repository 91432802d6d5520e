' Checks image, DXF and PDF export and print preview of a two-page sample project that the
' constructor builds in a temporary folder. Open writes the database, loads it, and derives the
' renderer and sheet list that every test passes on. OpenWithReport rebuilds the project with an
' extra report page and reopens it. The outputs are read back with bitmaps, a line-by-line DXF
' scan and PdfSharpCore.
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports PdfSharpCore.Pdf
Imports PdfSharpCore.Pdf.IO

''' <summary>Print preview and the image, DXF and PDF exports of the two-page sample.</summary>
Public Class ExportTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    Private _project As EplanProject
    Private _renderer As PageRenderer
    Private _sheets As List(Of Sheet)

    Public Sub New()
        Open(SampleProject.Build(Path.Combine(_dir, "Sample.edb")))
    End Sub

    ''' <summary>
    ''' The database must be written before EplanProject.Open reads its folder. The previous project
    ''' is disposed because OpenWithReport calls this a second time.
    ''' </summary>
    Private Sub Open(db As EdbWriter)
        db.Write()
        _project?.Dispose()
        _project = EplanProject.Open(db.Folder)
        _renderer = New PageRenderer(_project)
        _sheets = _project.Pages.ToList()
    End Sub

    ''' <summary>The sample with a report page "3" (type 22, sorted first) naming -K1 in a device tag text.</summary>
    Private Sub OpenWithReport()
        Dim db = SampleProject.Build(Path.Combine(_dir, "Report.edb"))
        Dim report = db.Add("Page", 12, 3, New Props From {{61101, "3"}, {60047, 22}, {11011, "Device list"}})
        ' Report.edb is a separate folder, so Sample.edb stays as built. This text record joins
        ' the report page through pid 60402, the page fixed field, and names -K1 at (50,150).
        db.Add("PlaceHolderText", 30, 108, New Props From {{60402, report}, {60501, SampleProject.Pt(50, 150)}, {60511, "-K1"}, {60941, 20005}, {60961, 3.5}})
        Open(db)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _project?.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>True when some pixel in the box around (xMm, yMm) of a 297 x 210 mm page is dark.</summary>
    Private Shared Function InkNear(bmp As Bitmap, xMm As Double, yMm As Double) As Boolean
        ' k is pixels per millimetre, and y is flipped because page y runs upward. At width 1170,
        ' (70,20) gives cx = 276 and cy = CInt(Height − 78.8), and the loops then test a 7 × 7
        ' box.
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
        ' Group codes and values alternate line by line, so the scan starts after ENTITIES and
        ' steps by two, and each code 0 opens a new map. The ENDSEC and EOF markers also become
        ' maps, which the tests' code 0 checks reject.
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

    ''' <summary>Per page the 1-based target pages of its links, e.g. "1|2,3|1".</summary>
    Private Shared Function LinkTargets(doc As PdfDocument) As String
        Dim pages = doc.Pages.Cast(Of PdfPage).ToList()
        Return String.Join("|", pages.Select(Function(p) String.Join(",",
            Enumerable.Range(0, p.Annotations.Count).Select(Function(i)
                ' The first element of /Dest is the target page's reference, matched by identity,
                ' so a target outside the document gives 0. A page without annotations adds an
                ' empty string, which is why three link-free pages read "||".
                Dim dest = DirectCast(p.Annotations(i).Elements("/Dest"), PdfArray)
                Return pages.FindIndex(Function(t) t.Reference Is dest.Elements(0)) + 1
            End Function))))
    End Function

    <Fact>
    Public Sub SmartPdfLinksAndBookmarksThePages()
        OpenWithReport()
        Dim file = Path.Combine(_dir, "smart.pdf")
        Dim links = PdfExport.ExportPdf(_renderer, _project, _sheets, file, True)
        Using doc = PdfReader.Open(file, PdfDocumentOpenMode.ReadOnly)
            Assert.Equal(3, doc.PageCount)
            ' Pages(1) is page "1", after the report page sorted first. 297 mm is 297 × 72 / 25.4
            ' ≈ 841.89 points, compared to one decimal place.
            Assert.Equal(297 * 72 / 25.4, doc.Pages(1).Width.Point, 1)
            ' Report page "3": the tag -K1 → page "1" of its main function. Pages "1" and "2": the
            ' symbols of -K1 → the report, the cross references → each other.
            Assert.Equal("2|1,3|1,2", LinkTargets(doc))
            ' The count matches the string above: one link on the report page and two on each
            ' sample page.
            Assert.Equal(5, links)
            Dim titles = doc.Outlines.Cast(Of PdfOutline).Select(Function(o) o.Title & "[" & String.Join(",", o.Outlines.Cast(Of PdfOutline).Select(Function(c) c.Title)) & "]")
            ' Number and page title are joined by two spaces, and the pages of function A1 become
            ' its children.
            Assert.Equal({"3  Device list[]", "A1 (Function A1)[1  First page,2  Second page]"}, titles)
        End Using
    End Sub

    <Fact>
    Public Sub PlainPdfHasDrawingsOnly()
        OpenWithReport()
        Dim file = Path.Combine(_dir, "plain.pdf")
        Assert.Equal(0, PdfExport.ExportPdf(_renderer, _project, _sheets, file, False))
        Using doc = PdfReader.Open(file, PdfDocumentOpenMode.ReadOnly)
            Assert.Equal(3, doc.PageCount)
            Assert.Equal("||", LinkTargets(doc))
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
            ' Only every second pixel per axis is counted, a quarter of the image, and the upper
            ' bound allows a tenth of those. For example, a 1000 × 700 image samples 175,000
            ' pixels and accepts 50 to 17,500 dark ones.
            Assert.InRange(dark, 50, img.Width * img.Height \ 40)
        End Using
    End Sub

    <Fact>
    Public Sub SafeFileNameReplacesInvalidCharacters()
        ' Outer spaces are trimmed and "/" and ":" become "_", while "=", "+" and inner spaces
        ' stay; Nothing gives "Project".
        Assert.Equal("=A1+B1_3 a_b", Output.SafeFileName(" =A1+B1/3 a:b "))
        Assert.Equal("Project", Output.SafeFileName(Nothing))
    End Sub
End Class
