Imports GalriLia.Model
Imports GalriLia.Render

Namespace UI
Partial Public Class FrmMain
    Inherits Form

    Private components As System.ComponentModel.IContainer

    ' Menu items made in New.
    Private _miExportPdfSmart, _miExportPdf, _miStartWindow, _miAutoReload, _miHelpContents, _miReportProblem As ToolStripMenuItem
    Private _miTransparency, _miEdges As ToolStripMenuItem

    ' The structure-level kinds the three page filters work on, in FilterBoxes order: function (=),
    ' location (+), document (&).
    Private Shared ReadOnly FilterKinds As Integer() = {1100, 1200, 1500}
    Private _filterUpdating As Boolean
    Private _devicesFilled, _articlesFilled, _tablesFilled As Boolean
    Private _busy As Integer

    ' Handing a path over from another start.
    Private _listenCts As Threading.CancellationTokenSource
    Private _listenAllowed, _inOpenDialog As Boolean
    Private _startForm As FrmStart
    Private _pendingOpen As String

    ' Watching the project for changes and reading it again.
    Private _pending As PendingReload
    Private _watcher As ProjectWatcher
    Private _baseline As Task(Of Dictionary(Of String, ULong))
    Private _reading, _readAgain As Boolean
    Private _reloadState As (String, String, (Scale As Double, PanX As Double, PanY As Double), TabPage)?
    ' Not Nothing while a PDF is being written.
    Private _pdfCancel As Threading.CancellationTokenSource

    ' The project whose 3D layout the Layout tab holds, and a space waiting to be shown there.
    Private _layoutProject As EplanProject
    Private _pendingSpace As LayoutSpace

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub ResetProjectLanguage(sender As Object, e As EventArgs)
        SetProjectLanguage(Nothing)
    End Sub

    Private Sub ExportPdfWithOptionOn(sender As Object, e As EventArgs)
        OnExportPdf(True)
    End Sub

    Private Sub ExportPdfWithOptionOff(sender As Object, e As EventArgs)
        OnExportPdf(False)
    End Sub

    Private Sub OpenStartWindow(sender As Object, e As EventArgs)
        ShowStartWindow()
    End Sub

    Private Sub HandleOpenWithClick(sender As Object, e As EventArgs)
        ToggleOpenWith()
    End Sub

    Private Sub RefreshOpenWithChecked(sender As Object, e As EventArgs)
        _miOpenWith.Checked = FileAssociation.IsRegistered()
    End Sub

    Private Sub HandleHelpClick(sender As Object, e As EventArgs)
        OpenHelp()
    End Sub

    Private Sub HandleReportClick(sender As Object, e As EventArgs)
        ReportProblem()
    End Sub

    Private Sub ToggleDetailedLog(sender As Object, e As EventArgs)
        AppLog.Detailed = _miDetailedLog.Checked
    End Sub

    ' Asked by the pipe listener whether a path sent by another start may be taken.
    Private Function IsIdleForCommand(path As String) As Boolean
        Return IsIdle
    End Function

    ' Progress of a project being opened, on the UI thread.
    Private Sub ShowLoadProgress(p As LoadProgress)
        _loading.SetProgress(p.Stage, p.Percent)
    End Sub

    ' The preview's print button: choose a printer (e.g. a PDF printer) and print the pages shown.
    Private Sub PrintPreviewPdf(doc As SheetPrintDocument, dlg As PrintPreviewDialog)
        Using pd As New PrintDialog With {.Document = doc, .UseEXDialog = True}
            If pd.ShowDialog(dlg) <> DialogResult.OK Then Return
            doc.Print()
        End Using
        dlg.Close()
    End Sub

    ' Opens a project with progress (OpenProject).
    Private NotInheritable Class ProjectLoader
        Public _projectPath As String
        Public _progress As IProgress(Of LoadProgress)

        Public Function Open() As EplanProject
            Return EplanProject.Open(_projectPath, _progress)
        End Function

        ' 0 for a folder: unknown.
        Public Function ComputeCrc() As UInteger
            Return Crc32.OfPath(_projectPath)
        End Function
    End Class

    ' Reads the project shown again (ReadChangesInBackground).
    Private NotInheritable Class ProjectOpener
        Public _project As EplanProject
        Public _sourcePath As String

        Public Sub New(previous As ProjectOpener)
            If previous Is Nothing Then Return
            _project = previous._project
            _sourcePath = previous._sourcePath
        End Sub

        Public Function Open() As EplanProject
            Return EplanProject.Open(_sourcePath)
        End Function

        Public Function ComputeCrc() As UInteger
            Return Crc32.OfPath(_sourcePath)
        End Function
    End Class

    ' The fingerprints of the new reading.
    Private NotInheritable Class ChangeDetector
        Public _projectOpener As ProjectOpener
        Public _project As EplanProject
        Public _fingerprints As Dictionary(Of String, ULong)

        Public Sub New(previous As ChangeDetector)
            If previous Is Nothing Then Return
            _projectOpener = previous._projectOpener
            _project = previous._project
            _fingerprints = previous._fingerprints
        End Sub

        Public Function GetFingerprints() As Dictionary(Of String, ULong)
            Return _project.SheetFingerprints()
        End Function

        ' True for a key of the shown project that the new reading no longer has (a removed page).
        Public Function IsRemoved(key As String) As Boolean
            Return Not _fingerprints.ContainsKey(key)
        End Function
    End Class

    ' Writes what changed on the first changed pages to the log.
    Private NotInheritable Class ChangeLogger
        Public _detector As ChangeDetector
        Public _changedKeys As List(Of String)

        Public Sub New(previous As ChangeLogger)
            If previous Is Nothing Then Return
            _detector = previous._detector
            _changedKeys = previous._changedKeys
        End Sub

        Public Sub LogChanges()
            For Each key In _changedKeys
                AppLog.Write("UI: changed {0}: {1}", key, EplanProject.DescribeSheetChanges(_detector._projectOpener._project, _detector._project, key))
            Next
        End Sub
    End Class

End Class
End Namespace
