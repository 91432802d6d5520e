Imports System.IO
Imports System.Text.Json
Imports GalriLia.Support
Imports Stubs

''' <summary>Issue 10: Help > Report a problem (BugReport) and Help > Check for updates (modUpdate)
''' against the stand-ins in stubs/ (certificate made and trusted by stubs/make-cert.sh).</summary>
Public Class SupportTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>A stand-in server on a free loopback port with the certificate of stubs/cert.</summary>
    Private Shared Function StandIn(handle As Func(Of HttpRequest, HttpResponse)) As TlsHttpServer
        Dim here = Path.GetDirectoryName(New Uri(GetType(SupportTests).Assembly.CodeBase).LocalPath)
        Return New TlsHttpServer(0, Path.Combine(here, "../../../../stubs/cert/standin.pfx"), "standin", handle)
    End Function

    <Fact>
    Public Sub ReportHoldsPageCountPictureAndMaskedRecords()
        SampleProject.Build(Path.Combine(_dir, "Sample.edb")).Write()
        Using project = EplanProject.Open(_dir)
            Dim json = BugReport.Build(New BugReportOptions With {.Description = "Page 1 looks wrong", .IncludePicture = True, .IncludeLog = False},
                                       project, project.Pages(0), Nothing, "install")
            Dim root = JsonDocument.Parse(json).RootElement
            Assert.Equal(2, root.GetProperty("project").GetProperty("pages").GetInt32())
            Dim png = Convert.FromBase64String(root.GetProperty("page").GetProperty("picture").GetString())
            Assert.Equal(New Byte() {137, 80, 78, 71}, png.Take(4).ToArray())
            Assert.Contains("""Xxxxx XXX""", json)
            Assert.DoesNotContain("Hello EDB", json)
        End Using
    End Sub

    <Fact>
    Public Sub SendReturnsTheIdOfTheStandInThatStoresTheReport()
        Dim server = StandIn(AddressOf New BugReportServer("<signature-key>", _dir).Handle)
        Try
            Dim id = BugReport.SendAsync("{""user"": ""ä""}", "https://localhost:" & server.Port & "/bug_report.php").Result
            Assert.Equal("{""user"": ""ä""}", File.ReadAllText(Path.Combine(_dir, id & ".json")))
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SendToAStandInThatRefusesFails()
        Dim server = StandIn(AddressOf New BugReportServer("another key", _dir).Handle)
        Try
            Dim ex = Assert.Throws(Of AggregateException)(Function() BugReport.SendAsync("{}", "https://localhost:" & server.Port & "/bug_report.php").Result)
            Assert.Equal("HttpRequestException: bad signature", ex.InnerException.GetType.Name & ": " & ex.InnerException.Message)
        Finally
            server.Stop()
        End Try
    End Sub
End Class
