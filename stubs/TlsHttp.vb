' Shared piece of the two stand-in servers (BugReportServer.vb, UpdateServer.vb):
' a minimal HTTPS/1.1 server on this machine's loopback, one request per connection.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class HttpRequest
    Public Method As String
    Public Path As String
    Public Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = {}
End Class

Public Class HttpResponse
    Public Status As Integer = 200
    Public ContentType As String = "text/plain; charset=utf-8"
    Public Body As Byte() = {}
    Public Shared Function Text(status As Integer, s As String, Optional type As String = "text/plain; charset=utf-8") As HttpResponse
        Return New HttpResponse With {.Status = status, .ContentType = type, .Body = Encoding.UTF8.GetBytes(s)}
    End Function
End Class

Public Class TlsHttpServer
    Public Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _cert As X509Certificate2
    Private ReadOnly _handle As Func(Of HttpRequest, HttpResponse)

    ''' <summary>Listens on loopback; port 0 takes a free port (see Port).</summary>
    Public Sub New(port As Integer, pfxFile As String, pfxPassword As String, handle As Func(Of HttpRequest, HttpResponse))
        _cert = New X509Certificate2(pfxFile, pfxPassword)
        _handle = handle
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim t As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim c As TcpClient = _listener.AcceptTcpClient()
                Threading.ThreadPool.QueueUserWorkItem(Sub(o) Serve(c))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Serve(c As TcpClient)
        Try
            Using ssl As New SslStream(c.GetStream())
                ssl.AuthenticateAsServer(_cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                Dim req = ReadRequest(ssl)
                Dim resp As HttpResponse
                Try
                    resp = _handle(req)
                Catch ex As Exception
                    resp = HttpResponse.Text(500, "server error: " & ex.Message)
                End Try
                Console.WriteLine("{0} {1} -> {2}", req.Method, req.Path, resp.Status)
                Dim head = String.Format("HTTP/1.1 {0} {1}" & vbCrLf & "Content-Type: {2}" & vbCrLf & "Content-Length: {3}" & vbCrLf &
                                         "Connection: close" & vbCrLf & vbCrLf, resp.Status, Reason(resp.Status), resp.ContentType, resp.Body.Length)
                Dim h = Latin1.GetBytes(head)
                ssl.Write(h, 0, h.Length)
                ssl.Write(resp.Body, 0, resp.Body.Length)
                ssl.Flush()
            End Using
            c.Close()
        Catch ex As Exception
            Console.WriteLine("connection failed: " & ex.Message)
        End Try
    End Sub

    Private Shared Function Reason(status As Integer) As String
        Select Case status
            Case 200 : Return "OK"
            Case 400 : Return "Bad Request"
            Case 403 : Return "Forbidden"
            Case 404 : Return "Not Found"
            ' Any status not listed, such as 500 from a failing handler, gets the phrase "Error",
            ' unlike the standard HTTP phrase for 500, "Internal Server Error".
            Case Else : Return "Error"
        End Select
    End Function

    Private Shared Function ReadRequest(s As Stream) As HttpRequest
        Dim head As New StringBuilder
        Do Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
            Dim b = s.ReadByte()
            If b < 0 Then Throw New IOException("connection closed in the header")
            head.Append(ChrW(b))
        Loop
        Dim lines = head.ToString.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim first = lines(0).Split(" "c)
        Dim req As New HttpRequest With {.Method = first(0)}
        Dim target = first(1), q = target.IndexOf("?"c)
        req.Path = Uri.UnescapeDataString(If(q < 0, target, target.Substring(0, q)))
        If q >= 0 Then
            For Each pair In target.Substring(q + 1).Split("&"c)
                Dim eq = pair.IndexOf("="c)
                req.Query(Uri.UnescapeDataString(If(eq < 0, pair, pair.Substring(0, eq)))) = If(eq < 0, "", Uri.UnescapeDataString(pair.Substring(eq + 1).Replace("+", " ")))
            Next
        End If
        For Each l In lines.Skip(1)
            Dim c = l.IndexOf(":"c)
            If c > 0 Then req.Headers(l.Substring(0, c).Trim) = l.Substring(c + 1).Trim
        Next
        Dim ms As New MemoryStream
        If req.Headers.ContainsKey("Content-Length") Then
            Dim n = Integer.Parse(req.Headers("Content-Length")), buf(8191) As Byte
            Do While n > 0
                Dim r = s.Read(buf, 0, Math.Min(n, buf.Length))
                If r <= 0 Then Throw New IOException("connection closed in the body")
                ms.Write(buf, 0, r) : n -= r
            Loop
        ElseIf req.Headers.ContainsKey("Transfer-Encoding") Then
            ' Any Transfer-Encoding header is read as chunked. After the zero-size chunk only one
            ' line is read, so trailer fields are not consumed as a full HTTP/1.1 server would
            ' consume them.
            Do
                Dim size = Convert.ToInt32(ReadLine(s).Split(";"c)(0).Trim, 16)
                For i = 1 To size : ms.WriteByte(CByte(s.ReadByte())) : Next
                ReadLine(s)
                If size = 0 Then Exit Do
            Loop
        End If
        req.Body = ms.ToArray
        Return req
    End Function

    Private Shared Function ReadLine(s As Stream) As String
        Dim sb As New StringBuilder
        Do
            Dim b = s.ReadByte()
            If b < 0 OrElse b = 10 Then Return sb.ToString.TrimEnd(ChrW(13))
            sb.Append(ChrW(b))
        Loop
    End Function
End Class
