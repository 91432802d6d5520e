' Tests bug reporting and the update check against local TLS servers from the Stubs namespace.
' Each network test builds a TlsHttpServer through StandIn with a request handler, calls the
' program's code with an https URL on that server's port, and stops the server in a Finally block
' whether or not the assertions pass. Members of the update module are reached by reflection
' through CallUpdate. Each test gets its own temporary folder, and Dispose deletes it with
' everything in it.
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports GalriLia.Support
Imports Stubs

''' <summary>Help > Report a problem (BugReport) and Help > Check for updates (modUpdate)
''' against the stand-ins in stubs/ (certificate made and trusted by stubs/make-cert.sh).</summary>
Public Class SupportTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>A stand-in server on a free loopback port with the certificate of stubs/cert.</summary>
    Private Shared Function StandIn(handle As Func(Of HttpRequest, HttpResponse)) As TlsHttpServer
        ' The certificate is found relative to the test assembly's folder, which comes from its
        ' CodeBase URI turned into a local path, four levels up into stubs/cert.
        Dim here = Path.GetDirectoryName(New Uri(GetType(SupportTests).Assembly.CodeBase).LocalPath)
        ' Port 0 is passed here, so callers read the port actually in use from server.Port.
        Return New TlsHttpServer(0, Path.Combine(here, "../../../../stubs/cert/standin.pfx"), "standin", handle)
    End Function

    <Fact>
    Public Sub ReportHoldsPageCountPictureAndMaskedRecords()
        Dim db = SampleProject.Build(Path.Combine(_dir, "Sample.edb"))
        ' a line on page 1 with a single-precision value that is not a number
        db.Add("Instance", 31, 108, New Props From {{60402, SampleProject.Page1}, {60531, Pt(0, 0)}, {60532, Pt(5, 5)}, {60990, Single.NaN}})
        db.Write()
        ' The project is opened by its folder, not by the .edb path written above.
        Using project = EplanProject.Open(_dir)
            Dim json = BugReport.Build(New BugReportOptions With {.Description = "Page 1 looks wrong", .IncludePicture = True, .IncludeLog = False},
                                       project, project.Pages(0), Nothing, "install")
            ' The result is JSON text, so it is parsed to check the page count and the picture,
            ' and also searched as a plain string for the record values.
            Dim root = JsonDocument.Parse(json).RootElement
            Assert.Equal(2, root.GetProperty("project").GetProperty("pages").GetInt32())
            ' The picture is carried as base64 under page.picture; only its first four decoded
            ' bytes are compared with a fixed header.
            Dim png = Convert.FromBase64String(root.GetProperty("page").GetProperty("picture").GetString())
            Assert.Equal(New Byte() {137, 80, 78, 71}, png.Take(4).ToArray())
            ' The quoted masked strings must appear and the raw record text Hello EDB must not.
            Assert.Contains("""Xxxxx XXX""", json)
            Assert.Contains("""99 X XX""", json)
            Assert.DoesNotContain("Hello EDB", json)
            ' The NaN single written on page 1 above must appear in the report as the string NaN.
            Assert.Contains("""NaN""", json)
        End Using
    End Sub

    <Fact>
    Public Sub SendReturnsTheIdOfTheStandInThatStoresTheReport()
        Dim server = StandIn(AddressOf New BugReportServer("<signature-key>", _dir).Handle)
        Try
            ' Result blocks until the send finishes; the body holds a non-ASCII character, so the
            ' stored id.json file must match it exactly.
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
            ' Result wraps the failure in an AggregateException, so the inner exception's type
            ' name and message are compared; this server's key does not match, and the send must
            ' fail with bad signature.
            Dim ex = Assert.Throws(Of AggregateException)(Function() BugReport.SendAsync("{}", "https://localhost:" & server.Port & "/bug_report.php").Result)
            Assert.Equal("HttpRequestException: bad signature", ex.InnerException.GetType.Name & ": " & ex.InnerException.Message)
        Finally
            server.Stop()
        End Try
    End Sub
    Private Shared Function CallUpdate(name As String, ParamArray args As Object()) As Object
        ' The module is looked up by its full name in the assembly that holds BugReport, and the
        ' flags cover both public and non-public static methods.
        Dim m = GetType(BugReport).Assembly.GetType("GalriLia.modUpdate").GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
        Return m.Invoke(Nothing, args)
    End Function

    ''' <summary>The update check's request goes through the company client (ValidateRemoteCertificate in force);
    ''' the answer is read as needed, not needed, or for another program.</summary>
    <Theory>
    <InlineData("GalriLia", "GalriLia 1.0.0 beta", True)>
    <InlineData("GalriLia", "GalriLia 1.2.3", False)>
    <InlineData("Other", "GalriLia 1.0.0", True)>
    Public Sub UpdateAnswerOfTheStandInIsRead(program As String, sent As String, needed As Boolean)
        Dim installer = Path.Combine(_dir, "GalriLia.exe")
        File.WriteAllText(installer, "installer")
        Dim server = StandIn(AddressOf New UpdateServer(program, "1.2.3", installer, False).Handle)
        Try
            ' The version being reported is sent URL-escaped as the v query value.
            Dim answer = CStr(CallUpdate("Http_Request", "https://www.vendor.example:" & server.Port & "/prg_update.php?p=29&RAW&v=" & Uri.EscapeDataString(sent), "", False, ""))
            Dim info = CallUpdate("ParseUpdateInfo", answer)
            ' Name, Version and UpdateNeeded are read as fields by reflection and turned into
            ' strings, so for the first case the expected values are GalriLia, 1.2.3 and True.
            Assert.Equal({program, "1.2.3", needed.ToString}, {"Name", "Version", "UpdateNeeded"}.Select(Function(f) info.GetType.GetField(f).GetValue(info).ToString))
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MD5OfAKnownFile()
        File.WriteAllText(Path.Combine(_dir, "abc"), "abc")
        Using s = File.OpenRead(Path.Combine(_dir, "abc"))
            ' The expected value is the MD5 of the three bytes abc; ignoreCase accepts the hex in
            ' either case.
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", CStr(CallUpdate("GetMD5FileHash", s)), ignoreCase:=True)
        End Using
    End Sub
End Class
