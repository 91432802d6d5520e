Imports System.Globalization
Imports System.IO

''' <summary>PageRenderer draws the page objects into the program's sinks and records links,
''' symbol areas and failures.</summary>
Public Class RenderTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    Private _project As EplanProject

    Public Sub Dispose() Implements IDisposable.Dispose
        _project?.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Writes the sample plus the extra records, opens it and returns a renderer.</summary>
    Private Function Open(Optional extra As Action(Of EdbWriter) = Nothing) As PageRenderer
        Dim db = SampleProject.Build(Path.Combine(_dir, "Sample.edb"))
        extra?.Invoke(db)
        db.Write()
        _project = EplanProject.Open(_dir)
        Return New PageRenderer(_project)
    End Function

    Private Function Page(name As String) As Sheet
        Return _project.Pages.First(Function(s) s.Name = name)
    End Function

    ''' <summary>The entities of a DXF written by DxfSink as "LINE x1 y1 x2 y2", "CIRCLE x y r", "TEXT text".</summary>
    Private Function DxfEntities(sink As DxfSink) As List(Of String)
        Dim file = Path.Combine(_dir, "page.dxf")
        sink.Save(file)
        Dim lines = System.IO.File.ReadAllLines(file).Select(Function(l) l.Trim()).ToList()
        Dim result As New List(Of String)
        Dim start = lines.IndexOf("ENTITIES")
        Dim i = start + 1
        While i < lines.Count - 1 AndAlso lines(i + 1) <> "ENDSEC"
            Dim kind = lines(i + 1), g As New Dictionary(Of String, String)
            i += 2
            While i < lines.Count - 1 AndAlso lines(i) <> "0"
                g(lines(i)) = lines(i + 1) : i += 2
            End While
            Dim n = Function(c As String) Double.Parse(g(c), CultureInfo.InvariantCulture).ToString("0.##", CultureInfo.InvariantCulture)
            Select Case kind
                Case "LINE" : result.Add($"LINE {n("10")} {n("20")} {n("11")} {n("21")}")
                Case "CIRCLE" : result.Add($"CIRCLE {n("10")} {n("20")} {n("40")}")
                Case "TEXT" : result.Add("TEXT " & g("1"))
            End Select
        End While
        Return result
    End Function

    <Fact>
    Public Sub PageObjectsAndPlotFrameReachTheDxfAtTheirCoordinates()
        ' a plot frame form (60901 = 255) with one text: drawn by default
        Dim r = Open(Sub(db)
                         Dim frame = db.Add("Form", 11, 702, New Props From {{60902, "FRAME2"}, {60901, 255}})
                         db.Add("Instance", 30, 120, New Props From {{60402, frame}, {60501, Pt(250, 10)}, {60511, "FRAME TEXT"}, {60405, 10}})
                     End Sub)
        Dim dxf As New DxfSink()
        r.Render(Page("1"), dxf)
        Dim e = DxfEntities(dxf)
        ' line, circle, text, rectangle (four lines) and the library symbol placed at (200, 60)
        For Each expected In {"LINE 20 20 120 20", "LINE 20 20 20 100", "CIRCLE 60 60 15", "TEXT Hello EDB",
                              "LINE 100 40 160 40", "LINE 160 40 160 80", "LINE 160 80 100 80", "LINE 100 80 100 40",
                              "LINE 195 60 205 60", "CIRCLE 200 60 5", "TEXT FRAME TEXT"}
            Assert.Contains(expected, e)
        Next
        Assert.Empty(r.Failures)
    End Sub

    <Fact>
    Public Sub TextWithABoxWidthAndTheWrapBitIsWrapped()
        Dim r = Open(Sub(db) db.Add("Instance", 30, 108, New Props From {{60402, SampleProject.Page1}, {60501, Pt(30, 150)},
            {60511, "alpha beta gamma"}, {60961, 3.5}, {60967, 15.0}, {60965, 16}}))
        Dim dxf As New DxfSink()
        r.Render(Page("1"), dxf)
        Assert.Contains("TEXT gamma", DxfEntities(dxf))
    End Sub

    <Fact>
    Public Sub DeviceOnTwoPagesLinksEachPageToTheOther()
        Dim r = Open()
        r.Render(Page("1"), New DxfSink())
        Dim l1 = Assert.Single(r.Links)
        Assert.Same(Page("2"), l1.Target)
        Assert.Equal(40.0, l1.TargetPos.Value.X)
        ' the link box lies on the cross-reference text below the function at (200, 60)
        Assert.True(l1.Contains(200, 52))
        r.Render(Page("2"), New DxfSink())
        Assert.Same(Page("1"), Assert.Single(r.Links).Target)
    End Sub

    <Fact>
    Public Sub FunctionAreaCoversItsSymbol()
        Dim r = Open(Sub(db) db.Add("Function", 17, 203, New Props From {{60402, SampleProject.Page1}, {60762, Pt(100, 150)},
            {61261, 0}, {61262, 1}, {61263, 0}, {20013, "Q"}, {20014, "2"}}))
        r.Render(Page("1"), New DxfSink())
        Dim area = r.Symbols.Single(Function(s) s.FunctionRecord.Id = 203 AndAlso Not s.IsLabel)
        ' the symbol is a circle of radius 5 and a line from -5 to 5 around (100, 150)
        Assert.True(area.MinX <= 95 AndAlso area.MaxX >= 105 AndAlso area.MinY <= 145 AndAlso area.MaxY >= 155)
        Assert.True(area.MaxX - area.MinX < 12 AndAlso area.MaxY - area.MinY < 12)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub FacingConnectionPointsGetAnAutomaticLineUnlessSwitchedOff(connections As Boolean)
        ' two symbol references on page 2 whose connection points face each other (2 = +x, 8 = -x)
        Dim r = Open(Sub(db)
                         db.Add("Instance", 42, 110, New Props From {{60402, SampleProject.Page2}, {60762, Pt(100, 100)},
                             {60823, 1}, {60861, 0}, {60862, Pt(0, 0)}, {60863, 2}})
                         db.Add("Instance", 42, 111, New Props From {{60402, SampleProject.Page2}, {60762, Pt(150, 100)},
                             {60823, 1}, {60861, 0}, {60862, Pt(0, 0)}, {60863, 8}})
                     End Sub)
        r.Options.DrawConnections = connections
        Dim dxf As New DxfSink()
        r.Render(Page("2"), dxf)
        Assert.Equal(connections, DxfEntities(dxf).Contains("LINE 100 100 150 100"))
    End Sub

    <Fact>
    Public Sub BrokenRecordIsListedAndTheRestStillDraws()
        ' a QR code whose display text names a property key beyond Int32
        Dim r = Open(Sub(db) db.Add("Instance", 268, 108, New Props From {{60402, SampleProject.Page1},
            {61651, Pt(10, 150)}, {61652, Pt(50, 190)}, {19620, "[1<99999999999]"}}))
        Dim dxf As New DxfSink()
        r.Render(Page("1"), dxf)
        Assert.Contains("108", Assert.Single(r.Failures))
        Assert.Contains("CIRCLE 60 60 15", DxfEntities(dxf))
    End Sub
End Class
