Imports System.IO.Pipes
Imports System.Runtime.InteropServices
Imports System.Text
Public Module SingleInstance

    ''' <summary>Pipe-Name: pro Nutzer und Sitzung eindeutig.</summary>
    Public ReadOnly Property PipeName As String
        Get
            ' User name and session ID give each user and logon session its own running instance.
            Return "GalriLia.Open." & Environment.UserName & "." &
                   Process.GetCurrentProcess().SessionId
        End Get
    End Property

    <DllImport("user32.dll")> Private Function AllowSetForegroundWindow(ByVal dwProcessId As Integer) As Boolean : End Function
    Private Const ASFW_ANY As Integer = -1

    ''' <summary>
    ''' Übergibt einen Pfad an einen schon laufenden Viewer. True, wenn der
    ''' laufende Viewer den Pfad tatsächlich übernommen hat, sonst False.
    ''' </summary>
    ''' <param name="path">Pfad zur <c>.zw1</c> oder zum Ordner.</param>
    Public Function TrySendToIdle(ByVal path As String) As Boolean
        Dim full As String
        Try
            full = IO.Path.GetFullPath(path)
        Catch
            Return False
        End Try
        ' Lets the receiving viewer bring its window to the front. A failure here is ignored.
        Try : AllowSetForegroundWindow(ASFW_ANY) : Catch : End Try
        For attempt = 1 To 3
            Try
                Using client As New NamedPipeClientStream(".", PipeName, PipeDirection.InOut, PipeOptions.None)
                    client.Connect(250)                  ' keiner da → sofort aufgeben
                    ' UTF-8 without a BOM, so the line starts with the path itself.
                    Using writer As New IO.StreamWriter(client, New UTF8Encoding(False), 1024, True) With {.AutoFlush = True}
                        Dim reader As New IO.StreamReader(client, Encoding.UTF8, False, 1024, True)
                        Try
                            writer.WriteLine(full)
                            ' ReadLine runs on a separate task so the wait can end after 3
                            ' seconds.
                            Dim answer = Threading.Tasks.Task.Run(Function() reader.ReadLine())
                            If Not answer.Wait(3000) Then
                                AppLog.Write("Open handoff: no answer from the running viewer")
                                Return False
                            End If
                            ' Any other answer, such as BUSY or a closed pipe, leads to the next
                            ' of three attempts.
                            If String.Equals(answer.Result, "OK", StringComparison.Ordinal) Then
                                AppLog.Write("Open handoff: {0} opened in the running viewer", full)
                                Return True              ' übernommen
                            End If
                        Finally
                            reader.Dispose()
                        End Try
                    End Using
                End Using
            Catch ex As TimeoutException
                ' Connect throws this when nobody listens within 250 ms, so no retry is made.
                Return False                             ' kein laufender Viewer
            Catch ex As IO.IOException
                ' Other pipe errors are logged and retried. After the third attempt the result is
                ' False.
                AppLog.Write("Open handoff: " & ex.Message)
            Catch ex As Exception
                AppLog.WriteError("Open handoff", ex)
                Return False
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Bedient eine Verbindung: liest eine Zeile (höchstens 3 Sekunden),
    ''' entscheidet mit <paramref name="accept"/>, ob der Auftrag angenommen
    ''' wird, und antwortet <c>OK</c> oder <c>BUSY</c>. Gibt den angenommenen
    ''' Pfad zurück, sonst <c>Nothing</c>.
    ''' </summary>
    ''' <param name="server">Verbundener NamedPipeServerStream.</param>
    ''' <param name="accept">Aufrufer entscheidet, ob der Pfad angenommen wird.</param>
    Public Async Function ServeOneAsync(ByVal server As NamedPipeServerStream,
                                   ByVal accept As Func(Of String, Boolean)) As Threading.Tasks.Task(Of String)
        Using reader As New IO.StreamReader(server, Encoding.UTF8, False, 1024, True)
            Using writer As New IO.StreamWriter(server, New UTF8Encoding(False), 1024, True) With {.AutoFlush = True}
                Dim readTask = reader.ReadLineAsync()
                ' If no line arrives within 3 seconds, no answer is sent and Nothing is returned.
                If Await Threading.Tasks.Task.WhenAny(readTask, Threading.Tasks.Task.Delay(3000)) IsNot readTask Then Return Nothing
                Dim requestPath = readTask.Result
                ' The path must exist here before accept is asked. A rejected or missing path is
                ' answered BUSY.
                Dim accepted = Not String.IsNullOrWhiteSpace(requestPath) AndAlso (IO.File.Exists(requestPath) OrElse IO.Directory.Exists(requestPath)) AndAlso accept(requestPath)
                Await writer.WriteLineAsync(If(accepted, "OK", "BUSY"))
                Return If(accepted, requestPath, Nothing)
            End Using
        End Using
    End Function
End Module
