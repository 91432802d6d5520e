' Starts one of the stand-in servers (see README.md):
'   mono Stubs.exe bugreport <port> <pfx> <password> <key> <store folder>
'   mono Stubs.exe update <port> <pfx> <password> <program name> <version> <installer file> [beta]
Module Program
    Sub Main(args As String())
        Dim handle As Func(Of HttpRequest, HttpResponse)
        Select Case If(args.Length > 0, args(0), "")
            Case "bugreport" : handle = AddressOf New BugReportServer(args(4), args(5)).Handle
            Case "update" : handle = AddressOf New UpdateServer(args(4), args(5), args(6), args.Length > 7 AndAlso args(7) = "beta").Handle
            Case Else
                Console.Error.WriteLine("usage: Stubs.exe bugreport <port> <pfx> <password> <key> <store> | update <port> <pfx> <password> <name> <version> <file> [beta]")
                Environment.Exit(2) : Return
        End Select
        Dim server As New TlsHttpServer(Integer.Parse(args(1)), args(2), args(3), handle)
        Console.WriteLine("{0} stand-in listening on port {1}", args(0), server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
