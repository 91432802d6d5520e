' Stand-in for the update site https://www.vendor.example/ that Help > Check for
' updates asks (src/modUpdate.vb ThreadUpdate). GET /prg_update.php?p=..&RAW&v=<version>
' answers the "key=value;..." text of the newest version from the program name, version
' and installer file it is given: update_needed=1 when the version sent is older, the
' MD5 computed from the file. GET /<file name> serves the file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Public Class UpdateServer
    Private ReadOnly _name As String
    Private ReadOnly _version As Version
    Private ReadOnly _file As String
    Private ReadOnly _beta As Boolean

    Public Sub New(name As String, version As String, installer As String, beta As Boolean)
        _name = name
        _version = New Version(version)
        _file = installer
        _beta = beta
    End Sub

    Public Function Handle(req As HttpRequest) As HttpResponse
        If req.Path = "/prg_update.php" Then
            Dim sent As String = Nothing
            If Not req.Query.ContainsKey("p") OrElse Not req.Query.TryGetValue("v", sent) Then Return HttpResponse.Text(200, "ERR: p and v expected")
            ' The program sends its version text (it may carry the name); the first dotted number is taken.
            Dim m = Regex.Match(sent, "\d+(\.\d+)+")
            If Not m.Success Then Return HttpResponse.Text(200, "ERR: no version in v=" & sent)
            Dim md5 As String
            Using s = File.OpenRead(_file), h = Security.Cryptography.MD5.Create()
                md5 = BitConverter.ToString(h.ComputeHash(s)).Replace("-", "").ToLowerInvariant
            End Using
            Return HttpResponse.Text(200, "{program_name=" & _name & ";program_version=" & _version.ToString &
                ";program_date=" & File.GetLastWriteTimeUtc(_file).ToString("yyyy-MM-dd") & ";program_url=https://www.vendor.example/" &
                ";program_downurl=" & Path.GetFileName(_file) & ";program_md5=" & md5 & ";program_beta=" & If(_beta, 1, 0) &
                ";update_needed=" & If(New Version(m.Value) < _version, 1, 0) & "}")
        End If
        If req.Method = "GET" AndAlso req.Path = "/" & Path.GetFileName(_file) Then
            Return New HttpResponse With {.ContentType = "application/octet-stream", .Body = File.ReadAllBytes(_file)}
        End If
        Return HttpResponse.Text(404, "not found")
    End Function
End Class
