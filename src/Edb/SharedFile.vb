' File helpers for reading project files that another program may hold open, and for choosing a
' work folder. Reads open with read, write and delete sharing, so they don't block other holders.
' IsInUse and IsActiveLock detect holders through sharing and lock violation codes. CopyOne and
' CopyTree make side copies, and ProjectOverlay uses CopyOne. HoldFolder and IsHeld mark a folder
' as in use through an exclusively opened file that is deleted on close, and WorkFolder picks its
' root once and caches it.
Imports System.IO
Imports System.Xml.Linq

Namespace Edb
Public Module SharedFile

    ''' <summary>
    ''' Lets other processes keep reading, writing or deleting the file while this code reads it.
    ''' </summary>
    Private Const ShareAll As FileShare = FileShare.Read Or FileShare.Write Or FileShare.Delete
    Private Const HoldName As String = ".galrilia.inuse"

    Public Function OpenRead(path As String, Optional bufferSize As Integer = 65536) As FileStream
        Return OpenReadRaw(path, bufferSize)
    End Function

    Friend Function OpenReadRaw(path As String, Optional bufferSize As Integer = 65536) As FileStream
        Return New FileStream(path, FileMode.Open, FileAccess.Read, ShareAll, bufferSize, FileOptions.SequentialScan)
    End Function

    Public Function ReadAllBytes(path As String) As Byte()
        Using fs = OpenRead(path)
            Dim n = fs.Length
            ' A byte array can hold at most Integer.MaxValue elements.
            If n > Integer.MaxValue Then Throw New IOException("File too large: " & path)
            Dim buf(CInt(n) - 1) As Byte
            Dim off = 0
            While off < buf.Length
                Dim r = fs.Read(buf, off, buf.Length - off)
                If r <= 0 Then Exit While
                off += r
            End While
            ' If the file shrinks during the read, the array is trimmed. For example, a length of
            ' 100 with only 80 bytes read gives an 80-byte array.
            If off < buf.Length Then Array.Resize(buf, off)
            Return buf
        End Using
    End Function

    Public Function LoadXml(path As String) As XDocument
        Using fs = OpenRead(path, 4096)
            Return XDocument.Load(fs)
        End Using
    End Function

    ''' <summary>
    ''' Opening with FileShare.Read fails while another handle has write access or denies reading.
    ''' The low 16 bits 32 and 33 are the Windows sharing and lock violations. Other failures, such
    ''' as a missing file, return False.
    ''' </summary>
    Public Function IsInUse(path As String) As Boolean
        Try
            Using New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 1, FileOptions.None)
            End Using
            Return False
        Catch ex As IOException
            Dim code = ex.HResult And &HFFFF
            Return code = 32 OrElse code = 33
        Catch
            Return False
        End Try
    End Function

    Public Function HoldFolder(folder As String) As FileStream
        Try
            IO.Directory.CreateDirectory(folder)
            ' FileShare.None keeps the marker exclusive, and DeleteOnClose removes it when the
            ' returned stream is disposed. The caller owns that stream. Any failure returns
            ' Nothing.
            Return New FileStream(IO.Path.Combine(folder, HoldName), FileMode.Create, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function IsHeld(folder As String) As Boolean
        Dim p = IO.Path.Combine(folder, HoldName)
        ' Held means the marker exists and cannot be opened for reading. A leftover marker that no
        ' one has open counts as not held.
        Return IO.File.Exists(p) AndAlso IsInUse(p)
    End Function

    ''' <summary>The path of f below folder source (net48 lacks Path.GetRelativePath).</summary>
    Private Function RelativePath(source As String, f As String) As String
        ' Expects f to lie below source, and drops source plus one separator.
        Return f.Substring(source.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).Length + 1)
    End Function

    ''' <summary>
    ''' include receives the relative path. The progress total sums the file sizes and skips any
    ''' that can't be read. progress is called after each chunk with the running byte count. A
    ''' failed file adds "rel: message" to the result, and the loop moves on to the next file.
    ''' </summary>
    Public Function CopyTree(source As String, target As String, Optional include As Func(Of String, Boolean) = Nothing, Optional progress As Action(Of Long, Long) = Nothing) As List(Of String)
        Dim failed As New List(Of String)
        Dim files = Directory.GetFiles(source, "*", SearchOption.AllDirectories).Where(Function(f) include Is Nothing OrElse include(RelativePath(source, f))).ToArray()
        Dim total As Long = 0
        For Each f In files
            Try : total += New FileInfo(f).Length : Catch : End Try
        Next
        Dim done As Long = 0
        Dim buf(1024 * 1024) As Byte
        For Each f In files
            Dim rel = RelativePath(source, f)
            Dim dest = IO.Path.Combine(target, rel)
            Try
                Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
                Using src = OpenReadRaw(f), dst As New FileStream(dest, FileMode.Create, FileAccess.Write, FileShare.None, 65536)
                    While True
                        Dim r = src.Read(buf, 0, buf.Length)
                        If r <= 0 Then Exit While
                        dst.Write(buf, 0, r)
                        done += r
                        If progress IsNot Nothing Then progress(done, total)
                    End While
                End Using
                ' Carries the source's modification time to the copy.
                File.SetLastWriteTimeUtc(dest, File.GetLastWriteTimeUtc(f))
            Catch ex As Exception
                failed.Add(rel & ": " & ex.Message)
            End Try
        Next
        Return failed
    End Function

    ''' <summary>
    ''' With no overlay, the path comes back unchanged.
    ''' </summary>
    Public Function Resolve(path As String, overlay As ProjectOverlay) As String
        Return If(overlay Is Nothing, path, overlay.Resolve(path))
    End Function

    ' Copies a file that another program may hold open, through a temporary
    ' part file that replaces the target at the end. Reports whether the
    ' copy succeeded.
    Friend Function CopyOne(source As String, dest As String) As Boolean
        ' Writing to the part file first means dest only ever holds a complete copy. On failure,
        ' the part file is removed and False tells the caller to read in place.
        Dim ghost = dest & ".part"
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
            Using src = OpenReadRaw(source), dst As New FileStream(ghost, FileMode.Create, FileAccess.Write, FileShare.None, 65536)
                src.CopyTo(dst, 1024 * 1024)
            End Using
            ' File.Move does not overwrite, so any earlier dest is deleted first.
            File.Delete(dest) : File.Move(ghost, dest)
            Return True
        Catch ex As Exception
            AppLog.Write("Copy of {0} failed, read in place: {1}", source, ex.Message)
            Try
                If File.Exists(ghost) Then File.Delete(ghost)
            Catch
            End Try
            Return False
        End Try
    End Function

    ' Tests whether another program holds the file open. Besides the plain
    ' sharing test, a short read shows a lock that still allows opening the
    ' file: it fails with a sharing or lock violation.
    Public Function IsActiveLock(path As String) As Boolean
        If IsInUse(path) Then Return True
        Try
            Using fs = OpenReadRaw(path, 16)
                Dim one(15) As Byte
                fs.Read(one, 0, one.Length)
            End Using
            Return False
        Catch ex As IOException
            Dim code = ex.HResult And &HFFFF
            Return code = 32 OrElse code = 33
        Catch
            Return False
        End Try
    End Function

    ' What a lock file carries: four bytes are read as a big-endian number,
    ' any other content is shown as hex.
    Public Function LockValue(path As String) As String
        Try
            Using fs = OpenReadRaw(path, 64)
                Dim buf(63) As Byte
                Dim n = fs.Read(buf, 0, buf.Length)
                ' Reads at most 64 bytes. For example, bytes 00 00 01 02 give "258", while three
                ' bytes 01 02 03 give "01-02-03".
                If n = 4 Then Return ((CInt(buf(0)) << 24) Or (CInt(buf(1)) << 16) Or (CInt(buf(2)) << 8) Or buf(3)).ToString(Globalization.CultureInfo.InvariantCulture)
                If n <= 0 Then Return "(empty)"
                Return BitConverter.ToString(buf, 0, n)
            End Using
        Catch
            Return "?"
        End Try
    End Function

    Public Function IsNetworkPath(path As String) As Boolean
        Try
            Dim p = IO.Path.GetFullPath(path)
            ' Long UNC paths count as network paths. Other \\?\ or \\.\ prefixes are stripped, so
            ' that a leading \\ then marks a UNC path; otherwise the drive type of the root
            ' decides.
            If p.StartsWith("\\?\UNC\", StringComparison.OrdinalIgnoreCase) Then Return True
            If p.StartsWith("\\?\", StringComparison.Ordinal) OrElse p.StartsWith("\\.\", StringComparison.Ordinal) Then p = p.Substring(4)
            If p.StartsWith("\\", StringComparison.Ordinal) Then Return True
            Dim root = IO.Path.GetPathRoot(p)
            If String.IsNullOrEmpty(root) Then Return False
            Return New IO.DriveInfo(root).DriveType = IO.DriveType.Network
        Catch
            Return False
        End Try
    End Function


    ' The work folder for temporary files and the unpack cache. It lies in
    ' the program folder unless that is on a network drive or not writable;
    ' then it lies in the local application data, and the reason is logged.
    Private _workRoot As String

    Public Function WorkFolder(ParamArray parts As String()) As String
        ' The root is chosen on the first call and reused for the rest of the process.
        If _workRoot Is Nothing Then
            Dim root = Application.StartupPath
            Dim why As String = Nothing
            If IsNetworkPath(root) Then
                why = "on a network drive"
            Else
                Try
                    ' Writability is tested by creating and deleting a file in Temp under the
                    ' program folder; any exception selects the fallback.
                    Dim probe = IO.Path.Combine(root, "Temp", ".write_test")
                    Directory.CreateDirectory(IO.Path.GetDirectoryName(probe))
                    File.WriteAllText(probe, "")
                    File.Delete(probe)
                Catch ex As Exception
                    why = "not writable (" & ex.Message & ")"
                End Try
            End If
            If why IsNot Nothing Then
                root = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ZENDEDOR", "GalriLia")
                AppLog.Write("Program folder {0} is {1}: temporary files and unpack cache in {2}", Application.StartupPath, why, root)
            End If
            _workRoot = root
        End If
        ' parts are appended below the root, so WorkFolder("Temp", "x") gives root\Temp\x. No
        ' folder is created here.
        Return IO.Path.Combine((New String() {_workRoot}).Concat(parts).ToArray())
    End Function

End Module


End Namespace
