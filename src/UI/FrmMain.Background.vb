Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports GalriLia.Model

Namespace UI
    Partial Public Class FrmMain
        Inherits Form

        ''' --- Next instance passes on: pipe server ---

        ''' Listen loop on the pipe: a later instance sends the path of a file,
        ''' which this instance then opens.
        ''' One connection at a time; after a failed connection a new server
        ''' is created again.
        Private Async Sub ListenForOpen(token As CancellationToken)
            While Not token.IsCancellationRequested
                Dim path As String = Nothing
                Dim failed As Boolean = False
                Dim server As NamedPipeServerStream = Nothing
                Try
                    server = New NamedPipeServerStream(SingleInstance.PipeName, PipeDirection.InOut,
                        NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte,
                        PipeOptions.Asynchronous)
                    ' Mono ignores the token while waiting; disposing the server ends the wait.
                    Using token.Register(AddressOf server.Dispose)
                        Await server.WaitForConnectionAsync(token)
                    End Using
                    ' Read a path and at the same time reply with whether this
                    ' instance is free to take it.
                    path = Await SingleInstance.ServeOneAsync(server, AddressOf IsIdleForCommand)
                Catch ex As Exception When TypeOf ex Is OperationCanceledException OrElse token.IsCancellationRequested
                    Exit While
                Catch ex As Exception
                    AppLog.WriteError("Open handoff (listen)", ex)
                    failed = True
                Finally
                    ' Every pass creates and disposes its own server, so each connection gets a
                    ' fresh pipe instance.
                    server?.Dispose()
                End Try
                If path IsNot Nothing Then
                    ' Only the token source that started this loop is released and cleared; a
                    ' newer one belonging to another listen loop is left alone.
                    If _listenCts IsNot Nothing AndAlso _listenCts.Token.Equals(token) Then
                        _listenCts.Dispose()
                        _listenCts = Nothing
                    End If
                    OpenFromExplorer(path)
                    Exit While
                End If
                ' If the reading or the reply failed: back off a second, try again.
                If failed Then
                    Try
                        ' The back-off honours the token, so cancelling during the wait also ends
                        ' the loop.
                        Await Task.Delay(1000, token)
                    Catch ex As OperationCanceledException
                        Exit While
                    End Try
                End If
            End While
        End Sub

        ''' --- Open in the background ---

        ''' Open a project from disk without blocking the application. The previous
        ''' project is closed immediately on the UI thread, but the new project is
        ''' loaded on a background thread. The loading bar, menus and pointer are set
        ''' here for as long as the opening takes.
        Private Async Sub OpenProject(projectPath As String)
            Dim loader As New ProjectLoader()
            loader._projectPath = projectPath
            ' Checked before CloseProject, so a second open during a load leaves the current
            ' project untouched.
            If _isLoading Then Return
            CloseProject(True)

            Try
                ' For a folder the trailing separators are trimmed so its parent is stored, e.g.
                ' "C:\P\Proj\" gives "C:\P". A file path is made full first so a relative name
                ' still yields a folder. Failures are ignored and LastFolder keeps its old value.
                _config.LastFolder =
                    If(Directory.Exists(loader._projectPath),
                       Path.GetDirectoryName(loader._projectPath.TrimEnd("\"c, "/"c)),
                       Path.GetDirectoryName(Path.GetFullPath(loader._projectPath)))
            Catch
            End Try
            _isLoading = True
            ' Called after every change of _isLoading, here and in Finally, so the listener sees
            ' both states.
            UpdateOpenListener()
            _menu.Enabled = False
            _split.Enabled = False
            BeginBusy()
            _lblStatus.Text = Lang.GetText("Open.Opening", "Opening {0}...", Path.GetFileName(loader._projectPath))
            _loading.Start(Me, Lang.GetText("Open.OpeningTitle", "Opening {0}", Path.GetFileName(loader._projectPath)))

            ' The project is read on the thread pool. Progress captures the UI's
            ' SynchronizationContext and forwards the values to ShowLoadProgress
            ' on the UI thread.
            loader._progress = New Progress(Of LoadProgress)(AddressOf ShowLoadProgress)
            Dim project As EplanProject = Nothing
            ' The checksum runs in parallel with the load; both are awaited before the project is
            ' shown.
            Dim crcTask As Task(Of UInteger) = Task.Run(Of UInteger)(AddressOf loader.ComputeCrc)

            Try
                project = Await Task.Run(Of EplanProject)(AddressOf loader.Open)
                Dim crc As UInteger = Await crcTask

                ' If the user closed the application in the meantime, the form is already
                ' released, so we must not touch it after this.
                If IsDisposed Then
                    ' No form will take ownership of the project, so it is released here.
                    project.Dispose()
                    Return
                End If
                ShowProject(project, loader._projectPath, crc, Nothing)
            Catch ex As Exception
                AppLog.WriteError("OpenProject " & loader._projectPath, ex)
                ' A project that no form took over is released here.
                If project IsNot Nothing AndAlso project IsNot _project Then project.Dispose()
                _reloadState = Nothing
                If IsDisposed Then Return
                _loading.Stop()
                CloseProject(True)
                MessageBox.Show(Me, Lang.GetText("Open.Failed",
                                    "Could not open the project:\n{0}\n\nDetails: {1}",
                                    ex.Message, AppLog.LogFile),
                                "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _lblStatus.Text = Lang.GetText("Open.FailedStatus", "Open failed - see {0}", AppLog.LogFile)
            Finally
                ' Finally also runs on the early returns; controls are touched only while the form
                ' exists, but EndBusy always runs.
                _isLoading = False
                UpdateOpenListener()
                If Not IsDisposed Then
                    _loading.Stop()
                    _menu.Enabled = True
                    _split.Enabled = True
                End If
                EndBusy()
            End Try

            ' Not reached on the early returns for a disposed form.
            EnableDisableMenus()
        End Sub

        ''' --- Watch for change in EplanProject ---

        ''' The project was changed by another program (EPLAN) - read it again in the
        ''' background, then apply the changes directly or offer them.
        Private Async Sub ReadChangesInBackground(lastFile As String)
            Dim detector As ChangeDetector = Nothing
            Dim logger As ChangeLogger = Nothing
            Dim opener As ProjectOpener = Nothing
            opener = New ProjectOpener(opener)
            opener._project = _project
            ' With no project shown there is nothing to compare, and no reading state is set.
            If opener._project Is Nothing Then Return

            opener._sourcePath = opener._project.SourcePath
            _reading = True
            ' Cleared at the start, so only changes arriving during this read trigger another one.
            _readAgain = False
            DiscardPending()
            Dim started = DateTime.Now
            AppLog.Write("UI: project changed by another program ({0}), reading it again in the background", lastFile)
            _lblStatus.Text = Lang.GetText("Reload.Reading", "The project was changed in another program (EPLAN): reading the changes...")

            Dim project As EplanProject = Nothing
            Dim pending As PendingReload = Nothing
            Try
                detector = New ChangeDetector(detector)
                detector._projectOpener = opener
                project = Await Task.Run(Of EplanProject)(AddressOf opener.Open)
                detector._project = project
                detector._fingerprints = Await Task.Run(Of Dictionary(Of String, ULong))(AddressOf detector.GetFingerprints)
                Dim crc As UInteger = Await Task.Run(Of UInteger)(AddressOf opener.ComputeCrc)

                ' Compare with the fingerprints of the project shown, as long as it is
                ' still the same project.
                Dim baselineCrcs As Dictionary(Of String, ULong) = Nothing
                Dim baseline = _baseline
                ' Fingerprints are compared only while the shown project is still the one being
                ' read. Without them, Changed and Removed stay unset.
                If baseline IsNot Nothing AndAlso _project Is opener._project Then
                    Try
                        baselineCrcs = Await baseline
                    Catch ex As Exception
                        AppLog.Write("Fingerprints of the project shown: {0}", ex.Message)
                    End Try
                End If

                pending = New PendingReload() With {.Project = project, .Crc = crc, .Fingerprints = detector._fingerprints, .Time = started}
                If baselineCrcs IsNot Nothing Then
                    logger = New ChangeLogger(logger)
                    logger._detector = detector
                    pending.Changed = New List(Of String)
                    For Each page In Enumerable.Concat(Of Sheet)(project.Pages, project.Forms)
                        Dim k = page.StableKey
                        Dim oldCrc As ULong
                        ' A key missing from the baseline counts as new, and a different
                        ' fingerprint counts as changed.
                        If Not baselineCrcs.TryGetValue(k, oldCrc) OrElse oldCrc <> detector._fingerprints(k) Then
                            pending.Changed.Add(k)
                        End If
                    Next
                    pending.Removed = baselineCrcs.Keys.Where(AddressOf detector.IsRemoved).Count()
                    ' At most 10 keys are listed; with 12 changes the log shows 10 keys followed
                    ' by ", ...".
                    AppLog.Write("UI: changes read: {0} page(s) / form(s) changed or new{1}, {2} removed",
                        pending.Changed.Count,
                        If(pending.Changed.Count > 0, " (" & String.Join(", ", pending.Changed.Take(10)) & If(pending.Changed.Count > 10, ", ...", "") & ")", ""),
                        pending.Removed)
                    ' At most 6 keys are passed to the logger.
                    logger._changedKeys = pending.Changed.Take(6).ToList()
                    If logger._changedKeys.Count > 0 AndAlso _project Is opener._project Then
                        Await Task.Run(AddressOf logger.LogChanges)
                    End If
                End If
            Catch ex As Exception
                AppLog.WriteError("Reading the changed project " & opener._sourcePath, ex)
                ' A failed read offers nothing, so its project is released.
                project?.Dispose()
                pending = Nothing
                If Not IsDisposed AndAlso _project Is opener._project Then
                    _lblStatus.Text = Lang.GetText("Reload.Failed", "The project was changed in another program, but could not be read again: {0}", ex.Message)
                End If
            Finally
                ' Cleared even on failure, so later changes can start a new read.
                _reading = False
            End Try

            ' The result belongs to a project no longer shown, so it is dropped. A new read starts
            ' only if one was requested and a project and a watcher still exist.
            If IsDisposed OrElse _project IsNot opener._project Then
                pending?.Project.Dispose()
                If Not IsDisposed AndAlso _readAgain AndAlso _project IsNot Nothing AndAlso _watcher IsNot Nothing Then
                    ReadChangesInBackground(lastFile) 'changes came in meanwhile: read again.
                End If
            ElseIf _readAgain Then
                'Another change came in while reading: drop this result and read again.
                pending?.Project.Dispose()
                ReadChangesInBackground(lastFile)
            ElseIf pending IsNot Nothing Then
                _pending = pending
                ' With automatic reload the changes are applied at once; otherwise they are only
                ' offered.
                If _miAutoReload.Checked Then
                    ApplyPending(Nothing, False)
                Else
                    ShowPendingBar()
                End If
            End If
        End Sub

    End Class
End Namespace
