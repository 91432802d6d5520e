Public Module Logging
    ''' <summary>
    ''' Programmaufruf in der Art:
    ''' Logging.DumpStringTofile(ex, &quot;Text&quot;)
    ''' </summary>
    ''' <param name="ex">Exception-Objekt oder <c>Nothing</c></param>
    ''' <param name="text">Text als erste Zeile im Logeintrag</param>
    Public Sub DumpStringTofile(ByVal ex As System.Exception, ByVal text As String)
        If ex Is Nothing Then
            AppLog.Write(If(text, ""))
        Else
            ' One entry: the caller's text, exception type and message on the first line, then the
            ' full exception text with its stack trace below.
            AppLog.Write("{0}: {1}: {2}{3}{4}", If(text, ""), ex.GetType().Name, ex.Message, Environment.NewLine, ex.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Schreibt einen Schlusseintrag ins Log.
    ''' </summary>
    Public Sub Close()
        AppLog.Write("Log closed (program update)")
    End Sub

End Module
