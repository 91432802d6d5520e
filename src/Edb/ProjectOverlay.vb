Namespace Edb
''' <summary>
''' Maps paths under one project folder to side copies under another folder, for files that other
''' programs hold open.
''' </summary>
Public NotInheritable Class ProjectOverlay

    Public ReadOnly Property Source As String
    Public ReadOnly Property Copies As String
    Private ReadOnly _lock As New Object()

    Public Sub New(source As String, copies As String)
        ' Stored without a trailing separator, so the prefix test below, with one separator added,
        ' matches only paths inside the folder. For C:\Proj, a sibling such as C:\Proj2 does not
        ' match.
        _Source = IO.Path.GetFullPath(source).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        _Copies = copies
    End Sub

    ' Resolves a path for reading. A project file that another program holds
    ' open is read from a side copy, made at the first access. The copy is
    ' never written back.
    Public Function Resolve(path As String) As String
        If String.IsNullOrEmpty(path) Then Return path
        Dim full As String
        Try
            full = IO.Path.GetFullPath(path)
        Catch
            Return path
        End Try
        If Not full.StartsWith(Source & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Return path
        ' The lock keeps two callers from copying the same file at once.
        SyncLock _lock
            Dim rel = full.Substring(Source.Length + 1)
            Dim ghost = IO.Path.Combine(Copies, rel)
            ' An existing copy is reused as it is, even if the source has changed since.
            If IO.File.Exists(ghost) Then Return ghost
            If Not IO.File.Exists(full) Then Return path
            Dim ext = IO.Path.GetExtension(full).ToLowerInvariant()
            Dim pairPath As String
            ' .eod and .eox files belong together: if either is in use, both are read from copies.
            If ext = ".eod" Then
                pairPath = IO.Path.ChangeExtension(full, ".eox")
            ElseIf ext = ".eox" Then
                pairPath = IO.Path.ChangeExtension(full, ".eod")
            Else
                pairPath = Nothing
            End If
            ' Read in place unless the file or its pair is in use.
            If Not SharedFile.IsInUse(full) AndAlso
                (pairPath Is Nothing OrElse Not IO.File.Exists(pairPath) OrElse Not SharedFile.IsInUse(pairPath)) Then
                Return path
            End If
            ' If the copy fails, the file is read in place.
            If Not SharedFile.CopyOne(full, ghost) Then Return path
            ' Copy the pair file as well, so both are read from the copies.
            If pairPath IsNot Nothing AndAlso IO.File.Exists(pairPath) Then
                ' Swaps only the extension of the relative path, e.g. a\b.eod gives a\b.eox.
                Dim pairRel = rel.Substring(0, rel.Length - ext.Length) & IO.Path.GetExtension(pairPath)
                Dim pairGhost = IO.Path.Combine(Copies, pairRel)
                If Not IO.File.Exists(pairGhost) Then SharedFile.CopyOne(pairPath, pairGhost)
            End If
            AppLog.Write("In use by another program, read from a copy: {0}", rel)
            Return ghost
        End SyncLock
    End Function

End Class
End Namespace
