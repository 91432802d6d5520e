Option Strict On
Option Explicit On

Imports System.IO
Imports SharpCompress.Archives
Imports SharpCompress.Common
Imports SharpCompress.Readers
Imports GalriLia.Edb

Namespace Model

    ''' <summary>EPlan database opened. Folder, databases, sheets, devices of the project.</summary>
    Public Partial Class EplanProject
        Implements IDisposable

        ''' <summary>
        ''' Opens the project. EPlan project folder, file (.elk, .zip) or archive (version 1 and version 2).
        ''' </summary>
        Public Shared Function Open(path As String, Optional progress As IProgress(Of LoadProgress) = Nothing) As EplanProject
            AppLog.Separator("Open " & path)
            ' Which version of the viewer is running - the log records it for the support
            ' (a stale build keeps working after an update otherwise).
            Try
                Dim viewerDll As String = GetType(EplanProject).Assembly.Location
                ' Failure to write this line is ignored; it must not stop opening.
                AppLog.Trace("Viewer build {0} ({1:yyyy-MM-dd HH:mm:ss}), started by {2}",
                             viewerDll, File.GetLastWriteTime(viewerDll), Application.ExecutablePath)
            Catch : End Try
            Dim t0 As Long = AppLog.TickCount64
            Dim project As New EplanProject With {._progress = progress}
            Dim stage As String = "resolve/extract"
            Try
                project.SourcePath = path
                project.Report(Lang.GetText("Load.Opening", "Opening {0}...", IO.Path.GetFileName(path)), 0)
                project.EdbFolder = project.ResolveFolder(path)
                AppLog.Write("Project database folder: {0} {1}", project.EdbFolder, AppLog.Mem())

                stage = "main database"
                project.Report(Lang.GetText("Load.Database", "Reading the project database..."), 70)
                ' A failing main database aborts Open. Sub databases below only add a warning.
                project.Main = New EdbDatabase(project.EdbFolder, "Project", True, project._overlay)
                stage = "sub databases"
                project.Report(Lang.GetText("Load.Libraries", "Reading symbol libraries and settings..."), 75)
                For Each dir As String In Directory.GetDirectories(project.EdbFolder)
                    ' Only subfolders with a Blob.eod are opened as sub databases.
                    If File.Exists(IO.Path.Combine(dir, "Blob.eod")) Then
                        Try
                            project.SubDatabases.Add(New EdbDatabase(dir, IO.Path.GetFileName(dir), False, project._overlay))
                        Catch ex As Exception
                            ' A sub database (the catalog) is not mandatory for the site tree.
                            AppLog.WriteError("sub database " & dir, ex)
                            project.Warnings.Add(IO.Path.GetFileName(dir) & ": " & ex.Message)
                        End Try
                    End If
                Next
                stage = "indexes"
                project.BuildIndexes()
                project.Report(Lang.GetText("Load.Done", "Done"), 100)

                ' The project data (mainly strings) is in memory - large blocks only,
                ' after which the heap is compacted to prevent fragmentation.
                Runtime.GCSettings.LargeObjectHeapCompactionMode = Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
                ' Runs once per open, after all indexes exist, so the compaction covers the data
                ' just loaded.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                AppLog.Write("Open done in {0} ms: {1} pages, {2} forms {3}",
                             AppLog.TickCount64 - t0, project.Pages.Count, project.Forms.Count, AppLog.Mem())
                ' From here on Report does nothing.
                project._progress = Nothing
                Return project
            Catch ex As Exception
                ' The database parts release themselves with a (partial) Dispose.
                AppLog.WriteError("Open project, stage '" & stage & "'", ex)
                ' Dispose releases whatever was opened so far (databases, folder hold, temp
                ' folder).
                project.Dispose()
                ' The stage name goes into the message so the user sees where loading stopped.
                Throw New InvalidOperationException("Stage '" & stage & "': " & ex.GetType().Name & ": " & ex.Message, ex)
            End Try
        End Function
        Private Sub Report(stage As String, percent As Integer)
            If _progress Is Nothing Then Return
            percent = Math.Max(0, Math.Min(100, percent))
            ' Repeated identical reports are dropped, so the per-file loop does not flood the
            ' receiver.
            If percent = _lastPercent AndAlso stage = _lastStage Then Return
            _lastPercent = percent
            _lastStage = stage
            _progress.Report(New LoadProgress(stage, percent))
        End Sub

        ''' <summary>
        ''' The project is read in place from its folder. First it checks whether EPlan or
        ''' another program is using the project. In use, files in use are read from a copy.
        ''' </summary>
        Private Function ReadInPlace(edbRoot As String, Optional projectFile As String = Nothing) As String
            ' Set before the lock check, so it is set even when the check fails.
            WatchFolder = edbRoot
            Dim usedBy As String = Nothing
            Try
                ' The project is open when a *.lck file is held by another program - not on the
                ' mere existence of the lock file, uncleaned ones are typical (EPLAN deletes them
                ' only after the run ends).
                Dim lockFiles As List(Of String) = Directory.EnumerateFiles(edbRoot, "*.lck", SearchOption.AllDirectories).ToList()

                ' The project file with a different extension (.elp, .els, .ell) sits next to
                ' the .edb folder - then the lock file is beside it, which needs not be in the .edb.
                If Not String.IsNullOrEmpty(projectFile) Then
                    Dim pdir As String = Path.GetDirectoryName(projectFile)
                    Dim pbase As String = Path.GetFileNameWithoutExtension(projectFile)
                    ' Not recursive: only lock files directly beside the project file whose names
                    ' start with its base name.
                    lockFiles.AddRange(Directory.EnumerateFiles(pdir, pbase & "*.lck"))
                End If

                Dim unheld As Integer = 0
                For Each lock As String In lockFiles
                    ' The first lock held by another program decides. Lock files that merely exist
                    ' are counted as unheld.
                    If SharedFile.IsActiveLock(lock) Then
                        usedBy = lock
                        AppLog.Write("Lock file {0} is held by another program (content {1})", lock, SharedFile.LockValue(lock))
                        Exit For
                    End If
                    unheld += 1
                Next
                ' lockFiles(0) exists here because unheld > 0 means the list was not empty.
                If usedBy Is Nothing AndAlso unheld > 0 Then
                    AppLog.Write("{0} lock file(s) not held by another program, project not open (content of {1}: {2})",
                                 unheld, Path.GetFileName(lockFiles(0)), SharedFile.LockValue(lockFiles(0)))
                End If

                If usedBy Is Nothing Then
                    ' The *.eo? files are only checked when no lock is held. Any one of them in
                    ' use marks the project as in use.
                    For Each eo In Directory.EnumerateFiles(edbRoot, "*.eo?", SearchOption.AllDirectories)
                        If SharedFile.IsInUse(eo) Then usedBy = eo : Exit For
                    Next
                End If
            Catch ex As Exception
                ' Lock detection must not be costly: no lock detection = reading in place.
                AppLog.Write("Checking whether the project is in use: {0}", ex.Message)
            End Try

            ' Not in use: no overlay and no temp folder. The databases read the files directly.
            If usedBy Is Nothing Then Return edbRoot

            Dim tempFolder As String = SharedFile.WorkFolder("Temp", Guid.NewGuid().ToString("N"))
            _tempHold = SharedFile.HoldFolder(tempFolder)
            ' The overlay gets both folders. The same edbRoot is returned, so callers cannot tell
            ' from the path whether copies are used.
            _overlay = New ProjectOverlay(edbRoot, tempFolder)
            _tempFolder = tempFolder
            _deleteTempOnClose = True
            AppLog.Write("Project in use by another program (EPLAN?), first {0}: read in place, files open for writing are copied to {1} when read", usedBy, tempFolder)
            Report(Lang.GetText("Load.InUse", "The project is open in another program (EPLAN): files in use are read from a copy"), 2)
            Return edbRoot
        End Function

        ''' <summary> The project .eox file is to be watched in this EDB folder. </summary>
        Public Property WatchFolder As String

        ''' <summary> One stable local unpack folder per archive - so that reopening the
        ''' archive reuses it and unpacks do not accumulate. </summary>
        Private Shared Function LocalUnpackFolder(archive As FileInfo) As String
            Dim cacheRoot As String = SharedFile.WorkFolder("Cache")
            Try
                ' Unpack folders older than 30 days that are not held get swept away.
                If Directory.Exists(cacheRoot) Then
                    For Each dir As String In Directory.GetDirectories(cacheRoot)
                        Try
                            ' Each folder is tried on its own; one failure does not stop the sweep
                            ' of the others.
                            If Directory.GetLastWriteTimeUtc(dir) < DateTime.UtcNow.AddDays(-30) _
                                AndAlso Not SharedFile.IsHeld(dir) Then
                                Directory.Delete(dir, True)
                                AppLog.Write("Old unpack cache removed: {0}", dir)
                            End If
                        Catch ex As Exception
                            AppLog.Write("Old unpack cache {0} not removed: {1}", dir, ex.Message)
                        End Try
                    Next
                End If
            Catch : End Try

            Dim hash As UInteger = 2166136261UI
            For Each ch In archive.FullName.ToLowerInvariant()
                ' FNV-1a over the lower-cased full path, so the same archive reached with
                ' different letter case gets the same folder. The product is taken in
                ' UInteger-wide 64 bits and masked back to 32, because a plain UInteger multiply
                ' would overflow and throw.
                hash = CUInt(((hash Xor CUInt(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL)
            Next
            ' For example, "Plant.zip" gives a folder "Plant_" followed by 8 hex digits. Two
            ' archives with the same name in different folders get different folders.
            Dim folder As String = Path.Combine(cacheRoot, Path.GetFileNameWithoutExtension(archive.Name) & "_" & hash.ToString("x8"))
            Directory.CreateDirectory(folder)
            ' The sweep above deletes unheld folders whose write time is more than 30 days old.
            ' Touching it here on every open keeps a folder in use from being swept.
            Directory.SetLastWriteTimeUtc(folder, DateTime.UtcNow) ' last access time - the sweep depends on this time
            Return folder
        End Function

        ''' <summary>
        ''' Project folder: the project .eox file is to be watched in this folder. Project archive: the
        ''' project archive is unzipped in a separate folder next to the original
        ''' archive (the .edb folder will be read).
        ''' </summary>
        Private Function ResolveFolder(sourcePath As String) As String
            If Directory.Exists(sourcePath) Then
                ' Project folder: read in place (ReadInPlace checks whether the project is open in EPlan).
                Return ReadInPlace(FindEdbRoot(sourcePath))
            Else
                Dim fi As New FileInfo(sourcePath)
                ' Project file with an .edb folder next to it: that folder is read in place.
                Select Case fi.Extension.ToLowerInvariant()
                    ' Without an .edb folder next to it, a file with one of these extensions falls
                    ' through and is opened as an archive.
                    Case ".elk", ".elp", ".els", ".ell"
                        Dim edbDir As String = Path.ChangeExtension(sourcePath, ".edb")
                        If Directory.Exists(edbDir) Then Return ReadInPlace(FindEdbRoot(edbDir), sourcePath)
                End Select
                ' no v2 folder - archive unzipping
                _tempFolder = Path.Combine(fi.DirectoryName, Path.GetFileNameWithoutExtension(fi.Name) & "_galrilia")
                ' Archives on a network drive are unpacked to a local cache folder,
                ' so the archive is not read remotely again and again.
                If SharedFile.IsNetworkPath(fi.FullName) Then
                    Try
                        _tempFolder = LocalUnpackFolder(fi)
                        ' The hold is taken right after the folder is chosen. A sweep running in
                        ' another viewer instance skips held folders (IsHeld).
                        _tempHold = SharedFile.HoldFolder(_tempFolder) ' occupy it immediately, the sweeps must not eat it
                        AppLog.Write("Archive on a network drive: unpacked on the local disk in {0}", _tempFolder)
                    Catch ex As Exception
                        ' If the cache folder fails, _tempFolder still points next to the archive,
                        ' and unpacking goes there.
                        AppLog.Write("Local unpack folder not usable ({0}): unpacking next to the archive", ex.Message)
                    End Try
                End If
                ' The target folder may remain from an earlier unpack; it must be writable.
                Dim targetExisted As Boolean = Directory.Exists(_tempFolder)
                Dim notWritable As Boolean = False
                Try
                    If Not targetExisted Then Directory.CreateDirectory(_tempFolder)
                    Dim probe As String = Path.Combine(_tempFolder, ".write_test")
                    File.WriteAllText(probe, "")
                    File.Delete(probe)
                Catch ex As Exception
                    AppLog.Write("Cannot unpack next to the archive ({0}): {1}", _tempFolder, ex.Message)
                    ' Fallback to a fresh folder in the user work area. The earlier hold (cache
                    ' folder) is released and the new folder is held instead.
                    _tempFolder = SharedFile.WorkFolder("Temp", Guid.NewGuid().ToString("N"))
                    Directory.CreateDirectory(_tempFolder)
                    _tempHold?.Dispose()
                    _tempHold = SharedFile.HoldFolder(_tempFolder)
                    targetExisted = False
                    notWritable = True
                End Try
                ' Only the fallback folder is deleted on close. A folder next to the archive or in
                ' the cache is kept so that the next open can reuse it.
                _deleteTempOnClose = notWritable ' in the user cache the closing deletes it
                Dim sw0 As Long = AppLog.TickCount64
                Dim nFiles As Integer = 0, nBytes As Long = 0
                Dim current As String = ""
                ' An archive unpacked earlier is reused; the marker records the archive
                ' version, so that a changed archive updates the cache.
                Dim marker As String = Path.Combine(_tempFolder, ExtractMarkerName)
                Dim stamp As String = ExtractStamp(fi)
                Try
                    Using archive = ArchiveFactory.OpenArchive(sourcePath, Nothing)
                        Dim totalBytes As Long = 0 : Dim totalFiles As Integer = 0
                        Dim entries As New List(Of KeyValuePair(Of String, Long))
                        For Each entry In archive.Entries
                            If entry.IsDirectory Then Continue For
                            ' Negative (unknown) entry sizes add nothing to the total.
                            totalBytes += Math.Max(0, entry.Size) : totalFiles += 1
                            ' Entries without a key are not checked against the folder.
                            If Not String.IsNullOrEmpty(entry.Key) Then entries.Add(New KeyValuePair(Of String, Long)(entry.Key, entry.Size))
                        Next
                        Dim why As String = CacheMismatch(entries, marker, stamp)
                        If why Is Nothing Then
                            AppLog.Write("Using earlier unpack of {0} in {1} ({2} files, {3} bytes; checked in {4} ms)",
                                         sourcePath, _tempFolder, totalFiles, totalBytes, AppLog.TickCount64 - sw0)
                            Report(Lang.GetText("Load.Unpacked", "Unpacking: {0} files already unpacked", totalFiles), 70)
                            Return FindEdbRoot(_tempFolder)
                        End If
                        ' The folder can have other remains from the older version.
                        If File.Exists(marker) Then File.Delete(marker) : ClearFolder(_tempFolder)
                        AppLog.Write("Extracting archive {0} ({1} bytes) to {2}{3}; no usable earlier unpack: {4}",
                                     sourcePath, fi.Length, _tempFolder, If(targetExisted, " (existing folder)", ""), why)
                        Report(Lang.GetText("Load.Unpacking", "Unpacking ({0} files)...", totalFiles), 0)
                        ' Entry by entry: ExtractAllEntries only serves solid and 7z archives,
                        ' not zip.
                        ' Full paths keep the archive's subfolders, which FindEdbRoot
                        ' searches. Overwrite replaces files that ClearFolder could not
                        ' delete.
                        Dim opt As New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True}
                        For Each entry In archive.Entries
                            If entry.IsDirectory Then Continue For
                            current = entry.Key
                            entry.WriteToDirectory(_tempFolder, opt)
                            nFiles += 1
                            nBytes += entry.Size
                            ' Progress by bytes when sizes are known, else by file count.
                            ' Unpacking uses 0..70 percent, e.g. 60 of 120 MB gives 35.
                            ' Database reading continues at 70.
                            Dim frac As Double = If(totalBytes > 0, CDbl(nBytes) / totalBytes, CDbl(nFiles) / Math.Max(1, totalFiles))
                            Report(Lang.GetText("Load.UnpackingFile", "Unpacking: file {0} of {1}", nFiles, totalFiles), CInt(Math.Min(1.0, frac) * 70))
                        Next
                    End Using
                Catch ex As Exception
                    AppLog.WriteError("extracting entry '" & current & "' (after " & nFiles & " files)", ex)
                    ' Rethrown with the failing entry already logged. Open wraps it with the stage
                    ' name.
                    Throw
                End Try
                ' The marker marks the unpack as complete.
                Try
                    ' The marker is written only after every entry was extracted. It holds the
                    ' archive stamp that CacheMismatch compares on the next open.
                    File.WriteAllText(marker, stamp)
                Catch ex As Exception
                    ' Without a marker the unpack still counts for this open. The next open finds
                    ' "no unpack marker" and unpacks again.
                    AppLog.Write("Unpack marker not written ({0}): {1}", marker, ex.Message)
                End Try
                AppLog.Write("Extracted {0} files, {1} bytes in {2} ms {3}", nFiles, nBytes, AppLog.TickCount64 - sw0, AppLog.Mem())
            End If
            Return FindEdbRoot(_tempFolder)
        End Function


        ''' <summary> Value used as Archive unpack versioning. Size of file + date.</summary>
        Private Shared Function ExtractStamp(fi As FileInfo) As String
            ' The leading "1;" is the version of the marker value.
            Return "1;" & fi.Length.ToString(Globalization.CultureInfo.InvariantCulture) &
                  ";" & fi.LastWriteTimeUtc.Ticks.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary> Nothing if an earlier unpack matches the archive contents, otherwise the reason why not. </summary>
        Private Function CacheMismatch(entries As List(Of KeyValuePair(Of String, Long)), marker As String, stamp As String) As String
            Try
                If Not File.Exists(marker) Then Return "no unpack marker"
                Dim markerStamp As String = File.ReadAllText(marker).Trim()
                ' The stamp is archive size plus last write ticks, e.g. "1;1048576;" followed by
                ' the ticks. Any change to either, or to the leading marker version, forces a
                ' fresh unpack.
                If markerStamp <> stamp Then Return "archive changed (marker " & markerStamp & ", archive " & stamp & ")"
                ' An archive that lists no files cannot be checked against the folder.
                If entries.Count = 0 Then Return "archive lists no files"
                ' One by one - an early exit on the first missing file.
                For Each e In entries
                    Dim relative As String = e.Key.Replace("/"c, Path.DirectorySeparatorChar).
                                                  Replace("\"c, Path.DirectorySeparatorChar)
                    Dim fi As New FileInfo(Path.Combine(_tempFolder, relative))
                    If Not fi.Exists Then Return "missing " & e.Key
                    ' Entries with an unknown (negative) size are only checked for existence.
                    If e.Value >= 0 AndAlso fi.Length <> e.Value Then
                        Return "size differs: " & e.Key
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                ' Any failure while checking counts as a mismatch, so the archive is unpacked
                ' again rather than read from an unchecked folder.
                Return "check failed: " & ex.Message
            End Try
        End Function

        ''' <summary> The contents of the cache folder go away, for the unpacking that must start from zero. </summary>
        Private Shared Sub ClearFolder(folder As String)
            For Each dir As String In Directory.GetDirectories(folder)
                ' A folder or file that cannot be deleted is logged and skipped. Clearing goes on
                ' with the rest.
                Try : Directory.Delete(dir, True) : Catch ex As Exception : AppLog.Write("Old unpack: cannot delete {0}: {1}", dir, ex.Message) : End Try
            Next
            For Each fi In Directory.GetFiles(folder)
                If Path.GetFileName(fi).Equals(".galrilia.inuse", StringComparison.OrdinalIgnoreCase) Then Continue For
                Try : File.Delete(fi) : Catch ex As Exception : AppLog.Write("Old unpack: cannot delete {0}: {1}", fi, ex.Message) : End Try
            Next
        End Sub

        ''' <summary>
        ''' The folder of the project database (Project.eox) in the folder or below it; of several, the shortest path wins.
        ''' Version 1 (folder/PDB/Project.eox) and version 2 archive (folder/Name_edb/Project.eox).
        ''' </summary>
        Private Shared Function FindEdbRoot(folder As String) As String
            ' Unpack or project .edb folder: the Project.eox is first in the .edb folder.
            If File.Exists(Path.Combine(folder, "Project.eox")) Then Return folder
            ' The search runs over all subfolders. The shortest path wins, e.g. "A\Project.eox"
            ' over "A\B\Project.eox". An empty result throws, which makes Open fail at the
            ' "resolve/extract" stage.
            Dim anyEox() As String = Directory.GetFiles(folder, "Project.eox", SearchOption.AllDirectories)
            If anyEox.Length = 0 Then
                Throw New InvalidDataException("No EPLAN project database (Project.eox) found in " & folder)
            End If
            Return Path.GetDirectoryName(anyEox.OrderBy(Function(p) p.Length).First())
        End Function

        ' Indexes
        Private Sub BuildIndexes()
            AppLog.Write("Building indexes...")
            Report(Lang.GetText("Load.Settings", "Reading project settings..."), 80)
            ReadSettings()
            ReadProjectInfo()
            ReadUserPropertyDefinitions()
            For Each row In Main.Records("Layer")
                ' Layers are keyed by property 61426, or by the row id when the row lacks it. A
                ' later row with the same key replaces an earlier one.
                _layers(row.GetInt(61426, row.Id)) = row
            Next
            For Each row In Main.Records("Location")
                _locations(row.Id) = row
            Next
            Report(Lang.GetText("Load.Graphics", "Reading graphics..."), 83)
            _instances = SheetRecordIndex.Build(Main.Table("Instance"), PID_OWNER_SHEET)

            Report(Lang.GetText("Load.Devices", "Reading devices..."), 92)
            ' Functions, interruption points and potentials are indexed by their owner sheet.
            For Each rec In Main.Records("Function")
                AddBySheet(_functionsBySheet, rec)
            Next
            For Each rec In Main.Records("IPoint")
                AddBySheet(_functionsBySheet, rec)
            Next
            For Each rec In Main.Records("Potential")
                AddBySheet(_functionsBySheet, rec)
            Next

            For Each rec In Main.Records("Connection")
                AddBySheet(_connectionsBySheet, rec)
            Next

            Report(Lang.GetText("Load.ReportTexts", "Reading report texts..."), 94)
            _texts = SheetRecordIndex.Build(Main.Table("PlaceHolderText"), PID_OWNER_SHEET)

            Report(Lang.GetText("Load.Pages", "Reading pages and forms..."), 95)
            Dim pd As Double
            For Each row In Main.Records("Page")
                Dim sh As New Sheet With {
                    .Kind = SheetKind.Page,
                    .Record = row,
                    .Name = PageName(row),
                    .Description = Text(row.GetUser(11011, 0)),
                    .Levels = StructureOf(row)}
                sh.LayoutPath = If(sh.Levels.Count <> 0,
                                   String.Join(" ", sh.Levels.Select(Function(p) p.FullName)),
                                   "(no structure)")
                sh.PageType = row.GetInt(60047, 1)
                ' Pages named as numbers sort by that number, e.g. "12.5" gives 12.5. Other names,
                ' and "1,5" with the invariant culture, sort by row id.
                sh.SortKey = If(Double.TryParse(sh.Name, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, pd),
                                pd, row.Id)
                Pages.Add(sh)
            Next
            Pages.Sort(AddressOf ComparePages)

            For Each row In Main.Records("Form")
                Dim f As New Sheet With {
                    .Kind = SheetKind.Form,
                    .Record = row,
                    .Name = If(row.GetString(60902), "Form " & row.Id),   ' without structure level
                    .Description = FirstLine(Text(row.GetUser(18011, 0))),
                    .LayoutPath = "Forms"}
                Forms.Add(f)
            Next
            Forms.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))
            For Each f In Forms
                ' Of forms with equal names only one enters _formsByName; all stay in Forms.
                If Not _formsByName.ContainsKey(f.Name) Then _formsByName(f.Name) = f
            Next

            Report(Lang.GetText("Load.DeviceList", "Building the device list..."), 97)
            BuildDevices()

            AppLog.Write("Indexes: {0} layers, {1} locations, {2} sheets with graphics, {3} sheets with devices, {4} pages, {5} forms, {6} devices",
                         _layers.Count, _locations.Count, _instances.SheetCount, _functionsBySheet.Count, Pages.Count, Forms.Count, Devices.Count)
        End Sub

        Private Shared Sub AddBySheet(dict As Dictionary(Of Long, List(Of EdbRecord)), r As EdbRecord)
            Dim owner As EdbRef? = r.GetRef(PID_OWNER_SHEET)
            ' Records without an owner sheet are left out of the per-sheet lists.
            If Not owner.HasValue OrElse owner.Value.IsNull Then Return
            Dim list As List(Of EdbRecord) = Nothing
            If Not dict.TryGetValue(owner.Value.Key, list) Then
                list = New List(Of EdbRecord)()
                dict(owner.Value.Key) = list
            End If
            list.Add(r)
        End Sub

        ''' <summary> The project properties of ProjectInfo.xml are recorded, the user-defined properties with names. </summary>
        Private Sub ReadProjectInfo()
            ' Cleared before the file check, so a project without ProjectInfo.xml does not keep
            ' values from an earlier read.
            PropertyNames.ClearProjectNames()
            _projectInfoValues.Clear()
            _dateProps.Clear()
            _realProps.Clear()
            Dim infoPath As String = Path.Combine(EdbFolder, "ProjectInfo.xml")
            If Not File.Exists(infoPath) Then
                AppLog.Write("ProjectInfo.xml not found")
                Return
            End If
            Try
                Dim named As Integer = 0, userDefined As Integer = 0
                For Each el In GalriLia.Edb.SharedFile.LoadXml(infoPath).Descendants("Property")
                    Dim id As Integer
                    If Not Integer.TryParse(CStr(el.Attribute("id")), id) Then Continue For
                    ' Project property values by (id, index); the type marks date values (14)
                    ' and, for user-defined properties, real number values (6).
                    Dim index As Integer
                    ' A missing or non-numeric index counts as 0.
                    Integer.TryParse(CStr(el.Attribute("index")), index)
                    ' Empty values are not stored.
                    If Not String.IsNullOrEmpty(el.Value) Then _projectInfoValues((id, index)) = el.Value
                    If CStr(el.Attribute("type")) = "14" Then _dateProps.Add(id)
                    ' Real-number type counts only for user-defined properties (with identname).
                    If CStr(el.Attribute("type")) = "6" AndAlso Not String.IsNullOrWhiteSpace(CStr(el.Attribute("identname"))) Then _realProps.Add(id)
                    Dim name As String = CStr(el.Attribute("name"))
                    ' A property without a name still stores its value and type above.
                    If String.IsNullOrWhiteSpace(name) Then Continue For
                    ' identname: identification name of a user-defined property;
                    ' without it the property is a predefined one.
                    Dim identName As String = CStr(el.Attribute("identname"))
                    PropertyNames.AddProjectName(id, name.Trim(),
                                                 If(String.IsNullOrWhiteSpace(identName), Nothing, identName.Trim()))
                    named += 1
                    If Not String.IsNullOrWhiteSpace(identName) Then userDefined += 1
                Next
                AppLog.Write("ProjectInfo.xml: {0} property names, {1} user-defined, {2}",
                             named, userDefined, If(String.IsNullOrEmpty(EplanVersionText), "no EPLAN version", "EPLAN " & EplanVersionText))
            Catch ex As Exception
                AppLog.Write("ProjectInfo.xml not readable: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary> The project-creating EPlan product version (10043). </summary>
        Public ReadOnly Property EplanVersion As String
            Get
                Return ProjectInfoValue(10043)
            End Get
        End Property

        ''' <summary> The project-creating EPlan build (10044). </summary>
        Public ReadOnly Property EplanBuild As String
            Get
                Return ProjectInfoValue(10044)
            End Get
        End Property

        ''' <summary> The EPlan product version and build displayed together ("version build"). </summary>
        Public ReadOnly Property EplanVersionText As String
            Get
                Dim v As String = EplanVersion
                Dim b As String = EplanBuild
                ' For example, only build "7" gives "build 7", version "X" with build "7" gives "X
                ' build 7", and neither gives "".
                If String.IsNullOrEmpty(v) Then Return If(String.IsNullOrEmpty(b), "", "build " & b)
                Return If(String.IsNullOrEmpty(b), v, v & " build " & b)
            End Get
        End Property
    End Class

End Namespace
