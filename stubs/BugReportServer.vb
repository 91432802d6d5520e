' Stand-in for the bug-report server (the program's BugReportUrl, default
' https://reports.example/bug_report.php) that receives Help > Report a problem
' (src/Support/BugReport.vb SendAsync). It takes the multipart POST (p, v, sig,
' report = gzipped JSON), checks the HMAC-SHA256 signature of the gzipped bytes
' with the key it is given, unpacks the report, stores it as <store>/<id>.json and
' answers {"id": "<id>"}; a bad request answers 400/403 with {"error": "..."}.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Public Class BugReportServer
    Private ReadOnly _key As String
    Private ReadOnly _store As String
    Private _count As Integer

    Public Sub New(key As String, store As String)
        _key = key
        _store = store
        Directory.CreateDirectory(store)
    End Sub

    Public Function Handle(req As HttpRequest) As HttpResponse
        If req.Method <> "POST" Then Return Fail(400, "POST expected")
        Dim parts = ReadMultipart(req)
        If parts Is Nothing OrElse Not parts.ContainsKey("report") OrElse Not parts.ContainsKey("sig") Then Return Fail(400, "bad request: report and sig expected")
        Dim zipped = parts("report")
        Dim sig = TlsHttpServer.Latin1.GetString(parts("sig")).Trim
        Dim mac As String
        Using h As New HMACSHA256(Encoding.UTF8.GetBytes(_key))
            mac = BitConverter.ToString(h.ComputeHash(zipped)).Replace("-", "").ToLowerInvariant
        End Using
        Dim header As String = Nothing
        If sig <> mac OrElse (req.Headers.TryGetValue("X-ZW1-Signature", header) AndAlso header <> mac) Then Return Fail(403, "bad signature")
        Dim json As String
        Try
            Using gz As New GZipStream(New MemoryStream(zipped), CompressionMode.Decompress), r As New StreamReader(gz, Encoding.UTF8)
                json = r.ReadToEnd
            End Using
        Catch ex As Exception
            Return Fail(400, "report is not gzip")
        End Try
        If Not json.TrimStart.StartsWith("{") Then Return Fail(400, "report is not JSON")
        Dim id = Date.UtcNow.ToString("yyyyMMddHHmmss") & "-" & Threading.Interlocked.Increment(_count)
        File.WriteAllText(Path.Combine(_store, id & ".json"), json, New UTF8Encoding(False))
        Return HttpResponse.Text(200, "{""id"": """ & id & """}", "application/json")
    End Function

    Private Shared Function Fail(status As Integer, message As String) As HttpResponse
        Return HttpResponse.Text(status, "{""error"": """ & message & """}", "application/json")
    End Function

    ''' <summary>The named parts of a multipart/form-data body (Nothing if it is none).</summary>
    Private Shared Function ReadMultipart(req As HttpRequest) As Dictionary(Of String, Byte())
        Dim type As String = Nothing
        If Not req.Headers.TryGetValue("Content-Type", type) Then Return Nothing
        Dim m = Regex.Match(type, "boundary=""?([^"";]+)""?")
        If Not type.StartsWith("multipart/form-data") OrElse Not m.Success Then Return Nothing
        Dim result As New Dictionary(Of String, Byte())
        For Each part In TlsHttpServer.Latin1.GetString(req.Body).Split({"--" & m.Groups(1).Value}, StringSplitOptions.None)
            Dim split = part.IndexOf(vbCrLf & vbCrLf)
            Dim name = Regex.Match(part, "name=""?([^"";\r\n]+)""?")
            If split < 0 OrElse Not name.Success OrElse Not part.EndsWith(vbCrLf) Then Continue For
            result(name.Groups(1).Value) = TlsHttpServer.Latin1.GetBytes(part.Substring(split + 4, part.Length - split - 6))
        Next
        Return result
    End Function
End Class
