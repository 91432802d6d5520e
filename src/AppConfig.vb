' Holds the user's persisted settings (window bounds, splitter sizes, menu check states, list view
' column widths, export folders and recent projects) and reads and writes them as indented JSON
' beside the executable. Load reads the current file, or an older file name when the current one
' is missing, rebuilds each dictionary with a case-insensitive comparer and drops recent entries
' without a file name; any failure logs and yields defaults. Store methods copy state from live
' controls into the properties and Restore methods apply it back. Callers must call Save to
' persist, except that EnsureInstallId and SetExportFolder save on change.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms

Public Class AppConfig

    Public Property WindowLeft As Integer
    Public Property WindowTop As Integer
    Public Property WindowWidth As Integer
    Public Property WindowHeight As Integer
    Public Property WindowMaximized As Boolean
    Public Property HasWindow As Boolean

    ''' <summary>
    ''' These start at -1, which no real pixel size takes, so an unset value can be told apart from
    ''' a stored one.
    ''' </summary>
    Public Property NavigatorWidth As Integer = -1
    Public Property DrawingHeight As Integer = -1
    Public Property SymbolPanelWidth As Integer = -1
    Public Property SymbolListHeight As Integer = -1

    ''' <summary>
    ''' The comparer set here only applies to a fresh instance; Load copies the deserialized
    ''' dictionaries into new ones with this comparer again.
    ''' </summary>
    Public Property ExpandedGroups As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Public Property MenuChecks As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Public Property UseCount As Long

    Public Property ProgramLanguage As String = "en"
    Public Property ShowStartWindow As Boolean = True
    Public Property DoorAnimation As Boolean = True

    ' Last folder opened by the user (open-file dialogs)
    Public Property LastFolder As String

    ' Stable installation id for bug reports; empty until first report is
    ' made, not defaulted here so nothing is rewritten on load.
    Public Property InstallId As String

    ' Bug report target; empty means the built-in default.
    Public Property BugReportUrl As String

    ''' <summary>
    ''' On first call this creates a GUID as 32 hex digits without hyphens ("N" format) and saves at
    ''' once, so later calls and later runs return the same id.
    ''' </summary>
    Public Function EnsureInstallId() As String
        If String.IsNullOrEmpty(InstallId) Then
            InstallId = Guid.NewGuid().ToString("N")
            Save()
        End If
        Return InstallId
    End Function

    ''' <summary>
    ''' Any non-blank configured value wins after trimming; otherwise the built-in address is
    ''' returned.
    ''' </summary>
    Public Function ReportUrl() As String
        If Not String.IsNullOrWhiteSpace(BugReportUrl) Then Return BugReportUrl.Trim()
        Return "https://reports.example/bug_report.php"
    End Function

    ' Last export folder chosen for a format (e.g. "pdf", "photo", "print");
    ' empty means nothing chosen yet and the fallback is used.
    Public Property ExportFolders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' Stored folder for an export kind, or the fallback when none is stored
    ' or the stored folder no longer exists.
    Public Function ExportFolder(kind As String, fallback As String) As String
        Dim f As String = Nothing
        ' A stored folder is only returned while it still exists on disk, so a deleted or
        ' unplugged folder falls back silently.
        If ExportFolders IsNot Nothing AndAlso ExportFolders.TryGetValue(kind, f) AndAlso
           Not String.IsNullOrEmpty(f) AndAlso Directory.Exists(f) Then Return f
        Return fallback
    End Function

    Public Sub SetExportFolder(kind As String, folder As String)
        ' An empty folder is ignored, so it can never overwrite an existing entry.
        If String.IsNullOrEmpty(folder) Then Return
        If ExportFolders Is Nothing Then ExportFolders = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ExportFolders(kind) = folder
        ' Each change is written to disk immediately.
        Save()
    End Sub

    ' Relative widths (percent, summing to 100) of a list view's columns,
    ' keyed by the list view name, so column shares survive a resize.
    Public Property ColumnWidths As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)

    ' Recently opened projects; the last few feed the File menu.
    Public Property RecentProjects As New List(Of RecentProject)

    ''' <summary>
    ''' Caps only the non-pinned entries returned by MenuProjects.
    ''' </summary>
    Public Const MenuRecent = 10

    Public Shared ReadOnly Property FileName As String
        Get
            Return Path.Combine(Application.StartupPath, "GalriLia.config.json")
        End Get
    End Property

    Private Shared ReadOnly Property OldFileName As String
        Get
            Return Path.Combine(Application.StartupPath, "EplanViewer.config.json")
        End Get
    End Property

    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.WriteIndented = True}

    Public Shared Function Load() As AppConfig
        Try
            ' The current file is preferred; the older name is read only when the current one is
            ' missing, and since Save writes FileName the next run reads the new file.
            Dim src As String = If(File.Exists(FileName), FileName,
                                   If(File.Exists(OldFileName), OldFileName, Nothing))
            If src IsNot Nothing Then
                Dim config As AppConfig = JsonSerializer.Deserialize(Of AppConfig)(File.ReadAllText(src), JsonOptions)
                If config IsNot Nothing Then
                    config.MenuChecks = New Dictionary(Of String, Boolean)(If(config.MenuChecks,
                        New Dictionary(Of String, Boolean)()), StringComparer.OrdinalIgnoreCase)
                    config.ColumnWidths = New Dictionary(Of String, List(Of Integer))(If(config.ColumnWidths,
                        New Dictionary(Of String, List(Of Integer))()), StringComparer.OrdinalIgnoreCase)
                    config.ExpandedGroups = New Dictionary(Of String, Boolean)(If(config.ExpandedGroups,
                        New Dictionary(Of String, Boolean)()), StringComparer.OrdinalIgnoreCase)
                    config.ExportFolders = New Dictionary(Of String, String)(If(config.ExportFolders,
                        New Dictionary(Of String, String)()), StringComparer.OrdinalIgnoreCase)
                    ' Entries without a file name are dropped, because FindRecent and TouchRecent
                    ' match entries by file name.
                    config.RecentProjects = If(config.RecentProjects, New List(Of RecentProject)).
                        Where(Function(r) r IsNot Nothing AndAlso Not String.IsNullOrEmpty(r.FileName)).ToList()
                    Return config
                End If
            End If
        Catch ex As Exception
            ' Catches both read and parse errors; the message names FileName even when the older
            ' file was the source.
            AppLog.Write("Config {0} not readable, defaults used: {1}", FileName, ex.Message)
        End Try
        ' Also reached when no file exists or the JSON deserializes to null.
        Return New AppConfig()
    End Function

    Public Sub Save()
        Try
            ' Write errors are logged and not raised, so the caller cannot tell whether the save
            ' happened.
            File.WriteAllText(FileName, JsonSerializer.Serialize(Me, JsonOptions))
        Catch ex As Exception
            AppLog.Write("Config {0} not saved: {1}", FileName, ex.Message)
        End Try
    End Sub

    Public Sub StoreWindow(f As Form)
        ' For a maximized or minimized form, RestoreBounds gives the normal-state bounds, so a
        ' later restore and un-maximize yields a usable size.
        Dim b As Rectangle = If(f.WindowState = FormWindowState.Normal, f.Bounds, f.RestoreBounds)

        ' Only store a sensible size; tiny/empty rectangles happen while closing
        If b.Width < 200 OrElse b.Height < 150 Then Return

        WindowLeft = b.Left
        WindowTop = b.Top
        WindowWidth = b.Width
        WindowHeight = b.Height
        WindowMaximized = (f.WindowState = FormWindowState.Maximized)
        HasWindow = True
    End Sub

    Public Sub RestoreWindow(f As Form)
        ' The same size thresholds as StoreWindow reject values that were never stored or were
        ' edited by hand.
        If Not HasWindow OrElse WindowWidth < 200 OrElse WindowHeight < 150 Then Return

        Dim b As New Rectangle(WindowLeft, WindowTop, WindowWidth, WindowHeight)

        ' Do not position off the visible screen (monitor changed etc.)
        Dim onScreen As Boolean = Screen.AllScreens.Any(
            Function(s) s.WorkingArea.IntersectsWith(New Rectangle(b.Left + 40, b.Top, Math.Max(1, b.Width - 80), 30)))

        ' StartPosition Manual, so the saved bounds override the designer
        If onScreen Then
            f.StartPosition = FormStartPosition.Manual
            f.Bounds = b
            ' Maximizing after Bounds is set makes the saved bounds the size the form returns to
            ' when un-maximized.
            If WindowMaximized Then f.WindowState = FormWindowState.Maximized
        Else
            AppLog.Write("Config: saved window position {0} is off screen, ignored", b)
        End If
    End Sub

    Public Sub StoreColumns(ParamArray lists As ListView())
        For Each lbx In lists
            ' The Name is the dictionary key, so unnamed or column-less lists are skipped.
            If lbx Is Nothing OrElse String.IsNullOrEmpty(lbx.Name) OrElse lbx.Columns.Count = 0 Then Continue For

            ' Stores each column's current Width in column order, replacing any earlier entry for
            ' this list.
            ColumnWidths(lbx.Name) = lbx.Columns.Cast(Of ColumnHeader)().
                                         Select(Function(c) c.Width).ToList()
        Next
    End Sub

    Public Sub RestoreColumns(ParamArray lists As ListView())
        For Each lbx In lists
            Dim w As List(Of Integer) = Nothing
            ' Saved widths apply only when the column count matches, so a list whose columns
            ' changed keeps its designer widths.
            If lbx Is Nothing OrElse Not ColumnWidths.TryGetValue(lbx.Name, w) OrElse
               w Is Nothing OrElse w.Count <> lbx.Columns.Count Then Continue For

            For i = 0 To w.Count - 1
                ' Widths under 20 are skipped so a collapsed column is not restored as nearly
                ' hidden.
                If w(i) >= 20 Then lbx.Columns(i).Width = w(i)
            Next
        Next
    End Sub


    ' Find a recent project by (case insensitive) file name
    Public Function FindRecent(fileName As String) As RecentProject
        If String.IsNullOrEmpty(fileName) Then Return Nothing

        Return RecentProjects.FirstOrDefault(
            Function(r) String.Equals(r.FileName, fileName, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Mark a project as opened: create or refresh its list entry
    Public Function TouchRecent(fileName As String, fullPath As String, crc As UInteger) As RecentProject
        ' An existing entry is moved rather than recreated, so Pinned and other fields survive;
        ' touching C in [A, B, C] gives [C, A, B].
        Dim r As RecentProject = FindRecent(fileName)
        If r Is Nothing Then
            r = New RecentProject With {.FileName = fileName}
        Else
            RecentProjects.Remove(r)
        End If

        r.FullPath = fullPath
        r.Crc = crc
        ' Nothing is saved here; the caller must call Save.
        r.LastOpened = Date.Now
        RecentProjects.Insert(0, r)
        Return r
    End Function

    ' Pinned projects first (always), then the most recent non pinned ones up
    ' to MenuRecent; all entries stay stored so pinning later brings them back.
    Public Function MenuProjects() As List(Of RecentProject)
        ' Pinned entries keep their list order and do not count toward MenuRecent; 3 pinned and 15
        ' others give 13 entries.
        Return RecentProjects.Where(Function(x) x.Pinned).
            Concat(RecentProjects.Where(Function(x) Not x.Pinned).Take(MenuRecent)).ToList()
    End Function

    Public Sub RemoveRecent(r As RecentProject)
        If r IsNot Nothing Then RecentProjects.Remove(r)
    End Sub


    ' Store the checked state of every toggleable menu item (by menu path)
    Public Sub StoreMenu(menu As MenuStrip)
        ' Clearing first drops entries for items that no longer exist or are no longer checkable.
        MenuChecks.Clear()
        For Each t In MenuItems(menu.Items, "")
            ' Keyed by the item's Name, or by its text path when it has no Name.
            If IsCheckable(t.Item1) Then MenuChecks(t.Item3) = t.Item1.Checked
        Next
    End Sub

    Public Sub RestoreMenu(menu As MenuStrip)
        For Each t In MenuItems(menu.Items, "")
            If Not IsCheckable(t.Item1) Then Continue For

            Dim v As Boolean
            ' Falls back to the text path key, so a value stored under the path still applies to
            ' an item that now has a Name.
            If MenuChecks.TryGetValue(t.Item3, v) OrElse MenuChecks.TryGetValue(t.Item2, v) Then t.Item1.Checked = v
        Next
    End Sub

    Private Shared Function IsCheckable(mi As ToolStripMenuItem) As Boolean
        ' An item counts as checkable when it has CheckOnClick set, or when it is a leaf with a
        ' Tag whose owning menu item itself has an owner, that is, at least two levels below the
        ' top menu.
        Return mi.CheckOnClick OrElse (Not mi.HasDropDownItems AndAlso mi.Tag IsNot Nothing AndAlso
                                       TypeOf mi.OwnerItem Is ToolStripMenuItem AndAlso mi.OwnerItem.OwnerItem IsNot Nothing)
    End Function

    ''' <summary>
    ''' Walks the menu depth first, yielding each item before its children as (item, text path,
    ''' key); non-menu items such as separators are skipped.
    ''' </summary>
    Private Shared Iterator Function MenuItems(items As ToolStripItemCollection,
                                               prefix As String) As IEnumerable(Of (ToolStripMenuItem, String, String))
        For Each o As Object In items
            Dim mi As ToolStripMenuItem = TryCast(o, ToolStripMenuItem)
            If mi Is Nothing Then Continue For

            ' Ampersands are removed so mnemonic markers do not change the path; "&View" then
            ' "Show &Grid" gives "View/Show Grid".
            Dim path As String = prefix & If(prefix.Length > 0, "/", "") & mi.Text.Replace("&", "")
            Yield (mi, path, If(String.IsNullOrEmpty(mi.Name), path, mi.Name))

            For Each t In MenuItems(mi.DropDownItems, path)
                Yield t
            Next
        Next
    End Function

End Class
