' These tests check that the sample project opens the same way from a plain folder, a zip or zw1
' archive, or an empty .elk file. They also cover a failing open and a date format read from
' settings. Make writes the sample under a fresh temp folder and returns the path to open. Each
' opened project is kept in _project so Dispose can close it before the folder is removed.
Imports System.IO
Imports System.IO.Compression

''' <summary>A project opens through EplanProject.Open from a folder, an archive or a project file.</summary>
Public Class OpenProjectTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    Private _project As EplanProject

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The project is closed first; then the whole temp folder goes, including any packed
        ' archive.
        _project?.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Writes the sample as Sample.edb and returns the path to open for the given form.</summary>
    Private Function Make(form As String) As String
        Dim edb = Path.Combine(_dir, "Sample.edb")
        SampleProject.Build(edb).Write()
        Select Case form
            Case "elk"
                ' The .elk file stays empty; only its path beside Sample.edb is passed to Open.
                File.WriteAllText(Path.Combine(_dir, "Sample.elk"), "")
                Return Path.Combine(_dir, "Sample.elk")
            Case "zip", "zw1"
                Dim archive = Path.Combine(_dir, "packed", "Sample." & form)
                Directory.CreateDirectory(Path.GetDirectoryName(archive))
                ' With includeBaseDirectory set to True, the archive keeps Sample.edb as its top
                ' folder. Deleting the folder afterwards means the data can only come from the
                ' archive.
                ZipFile.CreateFromDirectory(edb, archive, CompressionLevel.Optimal, True)
                Directory.Delete(edb, True)
                Return archive
        End Select
        ' The "folder" form, and any other unknown form, opens the temp folder itself.
        Return _dir
    End Function

    <Theory>
    <InlineData("folder")>
    <InlineData("zip")>
    <InlineData("zw1")>
    <InlineData("elk")>
    Public Sub OpensTwoPagesUnderTheirStructure(form As String)
        _project = EplanProject.Open(Make(form))
        ' The sample stores page 2 first, so this order shows the pages are sorted.
        Assert.Equal({"1", "2"}, _project.Pages.Select(Function(s) s.Name))
        Assert.Equal({"=A1", "=A1"}, _project.Pages.Select(Function(s) s.LayoutPath))
        Assert.Equal("Second page", _project.Pages(1).Description)
    End Sub

    <Fact>
    Public Sub DeviceSpansBothPagesWithItsArticle()
        _project = EplanProject.Open(Make("folder"))
        Dim k1 = Assert.Single(_project.Devices)
        Assert.Equal("-K1", k1.Tag)
        Assert.Equal({"1", "2"}, k1.Sheets.Select(Function(s) s.Name))
        Assert.Equal({"PN-001"}, k1.PartNumbers)
        Assert.Equal("Contactor 3P 24V", _project.ArticleByPartNumber("PN-001").GetUser(22004, 0))
    End Sub

    <Fact>
    Public Sub FolderWithoutProjectEoxFails()
        ' Nothing has been written to _dir, so it has no project data.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() EplanProject.Open(_dir))
        Assert.IsType(Of InvalidDataException)(ex.InnerException)
        Assert.Contains("Project.eox", ex.Message)
    End Sub

    <Fact>
    Public Sub DateFormatFromTheSettingsIsUsed()
        Dim db = SampleProject.Build(Path.Combine(_dir, "Sample.edb"))
        Dim settings = db.SubDb("Settings.xdb")
        settings.Add("Setting", 3, 1, New Props From {{65503, "XEsSettingsGui.DateTimeFormat.Type"}, {65522, "1"}})
        ' Only the first separator is set, so the expected text is day/month.year.
        settings.Add("Setting", 3, 2, New Props From {{65503, "XEsSettingsGui.DateTimeFormat.Date.Separator1"}, {65522, "/"}})
        db.Write()
        _project = EplanProject.Open(_dir)
        ' 1700000000 seconds is converted to local time, matching the value FormatDateTime is
        ' given as text.
        Dim d = DateTimeOffset.FromUnixTimeSeconds(1700000000).LocalDateTime
        Assert.Equal(d.ToString("dd") & "/" & d.ToString("MM") & "." & d.ToString("yyyy"), _project.FormatDateTime(10021, "1700000000"))
    End Sub
End Class
