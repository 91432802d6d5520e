Imports System.IO
Imports System.Text

''' <summary>
''' Logbestand voor diagnose. Iedere gebeurtenis krijgt een tijdstempel en een regel.
'''
''' Bestand: GalriLia_yyyyMMdd.log in de map Logs naast de applicatie.
''' </summary>
Public Module AppLog

    Public Property Detailed As Boolean

    Private ReadOnly _clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
    ''' <summary>Milliseconds of a clock that does not wrap (net48 lacks Environment.TickCount64).</summary>
    Public ReadOnly Property TickCount64 As Long
        Get
            Return _clock.ElapsedMilliseconds
        End Get
    End Property

    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' The path is fixed on first access. A session that runs past midnight keeps writing to the
    ''' first day's file until UseFile replaces it.
    ''' </summary>
    Private _file As String

    Public ReadOnly Property LogFile As String
        Get
            If _file Is Nothing Then
                Dim folder = Path.Combine(Application.StartupPath, "Logs")
                ' If the folder cannot be created, the exception surfaces inside Write's Try and
                ' is swallowed.
                Directory.CreateDirectory(folder)
                _file = Path.Combine(folder, "GalriLia_" & DateTime.Now.ToString("yyyyMMdd") & ".log")
            End If
            Return _file
        End Get
    End Property

    ''' <summary>Stelt de stroom op een opgegeven bestand af, dat meteen wordt gewist —
    ''' speciaal voor <c>--log &lt;bestand&gt;</c>, onder eigen naam en op eigen
    ''' locatie. Tot dit wordt aangeroepen, gaat alles naar het standaardbestand.</summary>
    Public Sub UseFile(fileName As String)
        SyncLock _lock
            Try
                Dim folder = Path.GetDirectoryName(fileName)
                If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
                ' The file is truncated at the start. If that fails, the path is still adopted,
                ' and later writes to it fail silently.
                File.WriteAllText(fileName, "", Encoding.UTF8)
            Catch
            End Try
            _file = fileName
        End SyncLock
    End Sub

#Region "schrijven"

    ''' <summary>Een gewone regel met tijdstempel. Veilig vanuit elke thread.</summary>
    Public Sub Write(msg As String)
        ' The timestamp is taken before waiting on the lock. Under contention, lines can land
        ' slightly out of timestamp order.
        Dim line = $"{DateTime.Now:HH:mm:ss.fff}  {msg}"
        SyncLock _lock
            Try
                File.AppendAllText(LogFile, line & Environment.NewLine, Encoding.UTF8)
            Catch
                ' logging mag nooit de applicatie omverwerpen
            End Try
        End SyncLock
    End Sub

    Public Sub Write(format As String, ParamArray args As Object())
        ' Formatting is invariant and happens outside Write's Try. A malformed format string or a
        ' missing argument throws to the caller.
        Write(String.Format(Globalization.CultureInfo.InvariantCulture, format, args))
    End Sub

    ''' <summary>Diagnose: tijdstempel in het logbestand en een ingesprongen regel op
    ''' de console.</summary>
    Public Sub Trace(format As String, ParamArray args As Object())
        Dim msg = String.Format(Globalization.CultureInfo.InvariantCulture, format, args)
        Write(msg)
        Try
            ' Console errors are ignored, so tracing never throws once the line is logged.
            Console.WriteLine("   " & msg)
        Catch
        End Try
    End Sub

    ''' <summary>Een uitzondering met type, bericht en stack-trace.</summary>
    Public Sub WriteError(context As String, ex As Exception)
        ' ex.ToString adds the stack trace, and the memory state is appended after it.
        Write($"ERROR in {context}: {ex.GetType().FullName}: {ex.Message}" & Environment.NewLine &
              ex.ToString() & Environment.NewLine & "    " & Mem())
    End Sub

    ''' <summary>Geheugenstaat: procesgeheugen en de beheerde heap.</summary>
    Public Function Mem() As String
        ' 1048576 is 1024 × 1024 bytes per MB. Passing False reads the heap size without forcing a
        ' collection.
        Dim managedMb = GC.GetTotalMemory(False) / 1048576.0
        Dim workingMb = 0.0, privateMb = 0.0
        Try
            ' If the process query fails, both figures stay at 0.0.
            Using p = Process.GetCurrentProcess()
                workingMb = p.WorkingSet64 / 1048576.0
                privateMb = p.PrivateMemorySize64 / 1048576.0
            End Using
        Catch
        End Try
        Dim bitness = If(Environment.Is64BitProcess, 64, 32)
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "[mem managed {0:0.0} MB, working set {1:0.0} MB, private {2:0.0} MB, {3}-bit]",
                             managedMb, workingMb, privateMb, bitness)
    End Function

    ''' <summary>Een optische streep voor opening/sluiting van de sessie.</summary>
    Public Sub Separator(title As String)
        Write(New String("="c, 20) & " " & title & " " & New String("="c, 20))
    End Sub

#End Region

End Module
