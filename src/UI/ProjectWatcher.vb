Imports System.ComponentModel
Imports System.IO

Namespace UI
''' <summary>
''' Watches an open .eod project so its viewer can reload when another
''' workstation saves. It uses two independent mechanisms:
''' 1. A <see cref="FileSystemWatcher"/> reports that something in the folder
'''    changed. It only restarts the quiet period early.
''' 2. A low-frequency poll samples every <c>.eod</c>/<c>.eox</c> table
'''    (size, write time and a header fingerprint).
''' Any finding restarts the quiet period. <see cref="Changed"/> is raised only
''' after <see cref="QuietMs"/> milliseconds without a new finding.
''' </summary>
Public NotInheritable Class ProjectWatcher : Implements IDisposable
    ''' <summary>Table sample interval in ms for local folders.</summary>
    Public Const PollMs As Integer = 3000
    ''' <summary>Table sample interval in ms for network share paths.</summary>
    Public Const PollNetworkMs As Integer = 6000
    Private Const HeadBytes As Integer = 4096
    Private _watcher As FileSystemWatcher
    Private ReadOnly _timer As New Timer
    Private ReadOnly _poll As New Timer
    Private ReadOnly _owner As Control
    Private _lastFile As String
    Private _disposed As Boolean
    Private _polling As Boolean
    Private _state As Dictionary(Of String, FileState)      'last table samples; an unchanged file has the same Length, WriteTicks and Head

    Public ReadOnly Property QuietMs As Integer             'quiet time before a change is reported: the poll interval plus one second

    Public Sub New(folder As String, owner As Control)
        _owner = owner
        ' Sampling a network share costs more, so tables there are checked less often.
        _poll.Interval = If(Edb.SharedFile.IsNetworkPath(folder), PollNetworkMs, PollMs)
        ' The quiet period is longer than the sample interval, so at least one more pass runs before a change is reported.
        _QuietMs = _poll.Interval + 1000
        ' The quiet timer is started only by Restart or Retry.
        _timer.Interval = QuietMs
        AddHandler _timer.Tick, AddressOf OnQuiet
        Try                                                 ' Notifications only restart the quiet period early. If they are missing, the poll still finds the change.
            _watcher = New FileSystemWatcher(folder) With {
                .IncludeSubdirectories = True,
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite,
                .InternalBufferSize = 64 * 1024,
                .SynchronizingObject = owner}
            AddHandler _watcher.Changed, AddressOf OnFileEvent
            AddHandler _watcher.Created, AddressOf OnFileEvent
            AddHandler _watcher.Deleted, AddressOf OnFileEvent
            AddHandler _watcher.Renamed, AddressOf OnFileEvent
            ' When a burst of writes overflows the notification buffer, the watcher drops events, so treat that as a change.
            AddHandler _watcher.Error, Sub() Restart("(watcher buffer overflow)")
            _watcher.EnableRaisingEvents = True
        Catch ex As Exception
            AppLog.Write("Cannot get change notifications for {0}: {1}", folder, ex.Message)
            ' The watcher may exist but have failed to start; it is dropped and only the poll
            ' remains.
            _watcher?.Dispose()
            _watcher = Nothing
        End Try
        ' The table poll runs only if the folder exists. Its first pass takes the baseline sample.
        If Directory.Exists(folder) Then
            ' Folder stays Nothing when the folder is missing, which keeps OnPoll from running.
            _Folder = folder
            AddHandler _poll.Tick, AddressOf OnPoll
            _poll.Start()
            AppLog.Write("Watching {0} for changes: notifications{1}, tables checked every {2} ms; reload after {3} ms without changes",
                         folder, If(_watcher Is Nothing, " (not available)", ""), _poll.Interval, QuietMs)
            ' The first pass runs at once, so a save made before the first tick is still compared
            ' against a baseline.
            OnPoll(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnFileEvent(sender As Object, e As FileSystemEventArgs)
        Dim name = If(e.Name, "")
        If Ignored(name) Then Exit Sub
        ' A folder's own Changed event does not come from a table save.
        If e.ChangeType = WatcherChangeTypes.Changed AndAlso Directory.Exists(e.FullPath) Then Exit Sub
        Restart(name)
    End Sub

    ' The project .lck, .write_test and our settings dot-files never belong to a save. Files below ModelViews are not watched either.
    Private Shared Function Ignored(name As String) As Boolean
        Dim file = Path.GetFileName(name)
        If file.EndsWith(".lck", StringComparison.OrdinalIgnoreCase) Then Return True
        If file.StartsWith(".galrilia", StringComparison.OrdinalIgnoreCase) OrElse
           file.StartsWith(".write_test", StringComparison.OrdinalIgnoreCase) Then Return True
        Return name.StartsWith("ModelViews", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Any finding (a watcher hint, or a changed, new or missing table sample) restarts the quiet period. Nothing happens until QuietMs pass without a finding.
    Private Sub Restart(name As String)
        ' After Dispose the timer must not be touched.
        If _disposed Then Exit Sub
        _lastFile = name
        _timer.Stop()
        _timer.Start()
    End Sub

    Private Sub OnQuiet(sender As Object, e As EventArgs)
        _timer.Stop()
        ' A Tick queued before Dispose can still arrive.
        If _disposed Then Exit Sub
        AppLog.Write("Project files changed (last: {0})", _lastFile)
        RaiseEvent Changed(_lastFile)
    End Sub

    ' One table sample pass runs on the thread pool. Only one pass runs at a time.
    Private Sub OnPoll(sender As Object, e As EventArgs)
        ' A pass on a slow share can outlast the interval; _polling keeps passes from overlapping.
        If _disposed OrElse _polling OrElse Folder Is Nothing Then Exit Sub
        _polling = True
        Dim rootFolder = Folder
        Task.Run(Function() ReadState(rootFolder)).ContinueWith(
            Sub(t)
                ' A faulted pass, for example when the folder vanished during enumeration, yields
                ' Nothing, and PollDone then keeps the previous baseline.
                Dim now = If(t.Status = System.Threading.Tasks.TaskStatus.RanToCompletion, t.Result, Nothing)
                Try
                    If Not _disposed AndAlso _owner IsNot Nothing AndAlso
                        Not _owner.IsDisposed AndAlso _owner.IsHandleCreated Then
                        _owner.BeginInvoke(Sub() PollDone(now))
                        Exit Sub
                    End If
                Catch
                End Try
                ' Without this reset, _polling would stay True and no later pass would ever start.
                _polling = False                            'the owner cannot take the result, so the pass ends here
            End Sub)
    End Sub

    ' Runs on the UI thread. Compares the new sample with the previous one in _state.
    Private Sub PollDone(now As Dictionary(Of String, FileState))
        ' Reset before any early exit, so a failed or late pass never stops the poll.
        _polling = False
        If _disposed OrElse now Is Nothing Then Exit Sub
        Dim before = _state
        ' A pass that failed never replaces the baseline.
        _state = now                                           'keep the newest sample; the first one only sets the baseline
        If before Is Nothing Then Exit Sub
        Dim changed As New List(Of String), cause As String = Nothing
        For Each kv In now                                    'new or changed tables
            Dim old As FileState
            If Not before.TryGetValue(kv.Key, old) Then       'table not in the previous sample
                changed.Add(kv.Key)
                If cause Is Nothing Then cause = "new"
            ElseIf old.Length <> kv.Value.Length OrElse old.WriteTicks <> kv.Value.WriteTicks OrElse old.Head <> kv.Value.Head Then
                changed.Add(kv.Key)
                If cause Is Nothing Then cause = If(old.Length <> kv.Value.Length, "length",
                                                    If(old.WriteTicks <> kv.Value.WriteTicks, "write time", "header"))
            End If
        Next
        For Each path In before.Keys
            If Not now.ContainsKey(path) Then                 'table gone since the previous sample
                changed.Add(path)
                If cause Is Nothing Then cause = "removed"
            End If
        Next
        If changed.Count = 0 Then Exit Sub                    'nothing changed
        ' Only the first finding of a quiet period is logged, so a burst of writes logs once.
        If Not _timer.Enabled Then
            AppLog.Write("Table check: {0} file(s) changed, first {1} ({2})", changed.Count, changed(0), cause)
        End If
        Restart(changed(0))
    End Sub

    ''' <summary>
    ''' Samples every .eod/.eox table below the folder: its length, last write time
    ''' and a fingerprint of its first bytes. Files that cannot be read are left out.
    ''' </summary>
    Private Shared Function ReadState(root As String) As Dictionary(Of String, FileState)
        Dim result As New Dictionary(Of String, FileState)(StringComparer.OrdinalIgnoreCase)
        ' The buffer is reused for every file; only the filled bytes are hashed, so bytes left
        ' over from a longer file never count.
        Dim head(HeadBytes - 1) As Byte                      'first bytes of each table, hashed into the fingerprint
        ' The pattern can also match other extensions; the check below keeps only .eod and .eox.
        For Each filePath In Directory.EnumerateFiles(root, "*.eo?", SearchOption.AllDirectories)
            ' Keys are relative to root, e.g. root C:\p and file C:\p\ModelViews\a.eod give
            ' ModelViews\a.eod, which Ignored drops.
            Dim rel = filePath.Substring(root.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If Ignored(rel) Then Continue For                 'lock, settings and test files
            Dim ext = Path.GetExtension(filePath)             'only .eod and .eox tables, in any case
            If ext.Equals(".eod", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".eox", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' The share flags let another workstation keep writing, replacing or deleting
                    ' the table while it is sampled, so a pass never blocks a save.
                    Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete, 1, FileOptions.None)
                        Dim state As New FileState With {
                            .Length = stream.Length,
                            .WriteTicks = File.GetLastWriteTimeUtc(filePath).Ticks}
                        Dim filled = 0
                        ' Read may return fewer bytes than asked for.
                        Do While filled < head.Length         'fill the head buffer; a table may be shorter
                            Dim n = stream.Read(head, filled, head.Length - filled)
                            If n <= 0 Then Exit Do            'end of file
                            filled += n
                        Loop
                        state.Head = Fnv(head, filled)        'header fingerprint
                        result(rel) = state
                    End Using
                Catch
                    'locked or missing file: left out of this sample
                End Try
            End If
        Next
        Return result
    End Function

    Private Shared Function Fnv(buf As Byte(), count As Integer) As UInteger      '32-bit FNV-1a, enough to notice a changed header
        Dim hash As UInteger = 2166136261UI
        For i = 0 To count - 1
            ' The product is taken in 64 bits and masked to the low 32, so the multiply cannot
            ' raise an overflow exception.
            hash = CUInt(((hash Xor buf(i)) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return hash
    End Function

    ''' <summary>Restarts the quiet period as if a change had just been found.</summary>
    Public Sub Retry()
        ' The last file name is kept, so Changed reports the previous finding.
        If _disposed Then Exit Sub
        _timer.Stop()
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set first so callbacks that arrive during or after disposal exit.
        _disposed = True
        _timer.Stop() : _timer.Dispose()
        _poll.Stop() : _poll.Dispose()
        If _watcher IsNot Nothing Then
            _watcher.EnableRaisingEvents = False
            _watcher.Dispose()
            _watcher = Nothing
        End If
    End Sub

    Public Event Changed(lastFile As String)

    ''' <summary>The fingerprint of every page and form of the project, by StableKey.</summary>
    Public Shared Function Fingerprints(project As Model.EplanProject) As Dictionary(Of String, ULong)
        Return project.SheetFingerprints()
    End Function

    Public ReadOnly Property Folder As String                 'watched folder; Nothing while the table poll is not running

    Private Structure FileState
        Dim Length As Long
        Dim WriteTicks As Long      'last write time in UTC ticks
        Dim Head As UInteger        'fingerprint of the first HeadBytes bytes
    End Structure
End Class
End Namespace
