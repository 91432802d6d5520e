''' <summary>
''' The start: <c>GalriLia.exe [--log &lt;file&gt;] [&lt;project&gt;]</c>. A path is first offered to an idle
''' running viewer; otherwise this start shows the main window.
''' </summary>
Public Module Program

    ''' <summary>The command line as FrmMain reads it: the program first, then the arguments
    ''' without the options, so the project path is element 1.</summary>
    Public Property CommandLine As String() = {Application.ExecutablePath}

    <STAThread>
    Public Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ReadArguments(args)
        AppLog.Separator("GalriLia start " & UI.VersionX(True))
        If CommandLine.Length > 1 AndAlso SingleInstance.TrySendToIdle(CommandLine(1)) Then Return
        Application.Run(New UI.FrmMain())
    End Sub

    ''' <summary>Takes <c>--log &lt;file&gt;</c> out of the arguments (the log goes there from now on)
    ''' and keeps the rest in <see cref="CommandLine"/>.</summary>
    Public Sub ReadArguments(args As String())
        Dim rest As New List(Of String) From {Application.ExecutablePath}
        Dim i = 0
        While i < args.Length
            If String.Equals(args(i), "--log", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < args.Length Then
                AppLog.UseFile(args(i + 1))
                i += 2
            Else
                rest.Add(args(i))
                i += 1
            End If
        End While
        CommandLine = rest.ToArray()
    End Sub

End Module
