Imports System.IO
Imports GalriLia.Model
Imports GalriLia.Render

Namespace UI
Partial Public Class FrmMain
  Inherits Form

  ''' <summary>
  ''' Loads the 3D layout off the UI thread and shows it in the layout tab (lazy-loaded). Does not jump
  ''' into the layout tab by itself - that is done by user action (button / double-click).
  ''' </summary>
  Private Async Sub LoadLayout()
    Dim project = Me._project
    ' _layoutProject records which project the panel is being filled for, and any pending space
    ' from before is dropped.
    Me._layoutProject = project
    Me._pendingSpace = Nothing
    Me._layoutPanel.ShowMessage(Lang.GetText("Layout.Loading", "Reading the 3D layout..."))

    ' The busy indicator is shown only when the layout tab is visible; showBusy is kept so Finally
    ' calls EndBusy exactly when BeginBusy was called.
    Dim showBusy = ReferenceEquals(Me._navTabs.SelectedTab, Me._tpLayout)
    If showBusy Then Me.BeginBusy()
    Try
      Dim spaces = Await Task.Run(Function() Layout3D.Load(project, Nothing))
      ' After the await the user may have opened another project or closed the form; the result
      ' then belongs to a stale project and is discarded.
      If Me.IsDisposed OrElse ReferenceEquals(Me._project, project) = False Then Return
      Me._layoutPanel.ShowSpaces(spaces, False)
      If spaces.Count = 0 Then Me.ShowSpaceWhenOpen(Nothing)
    Catch ex As Exception
      AppLog.WriteError("3D layout", ex)
      ' Same stale check as on success, so an error from a previous project does not overwrite the
      ' panel of the current one.
      If Me.IsDisposed OrElse ReferenceEquals(Me._project, project) = False Then Return
      Me._layoutPanel.ShowMessage(Lang.GetText("Layout.Failed", "The 3D layout could not be read: {0}", ex.Message))
    Finally
      If showBusy Then Me.EndBusy()
    End Try
  End Sub

  ''' <summary>Asks for a location and writes the PDF off the UI thread with status feedback and optional cancel.
  ''' smart = True additionally embeds bookmarks and link annotations.</summary>
  Private Async Sub OnExportPdf(smart As Boolean)
    ' A non-Nothing _pdfCancel means an export is still running, so only one export runs at a
    ' time.
    If Me._pdfCancel IsNot Nothing Then
      MessageBox.Show(Me, Lang.GetText("Export.PdfBusy", "A PDF is being written; wait until it is done."),
                      Lang.GetText("Export.Title", "Export"), MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return
    End If
    Dim sheets = Me.SelectedSheets()
    If Not Me.CheckSelection(sheets) Then Return

    Dim initial = Me._config.ExportFolder("pdf", Nothing)
    ' Without a remembered folder, falls back to an Export subfolder named after the project under
    ' the application folder, creating it so the dialog can open there.
    If (initial Is Nothing) Then
      initial = Path.Combine(Application.StartupPath, "Export", Output.SafeFileName(Me._project.ProjectName))
      Directory.CreateDirectory(initial)
    End If
    Dim pdfPath As String
    Using dialog As New SaveFileDialog With {
      .InitialDirectory = initial,
      .FileName = Output.SafeFileName(Me._project.ProjectName) & ".pdf",
      .DefaultExt = "pdf",
      .Filter = Lang.GetText("Export.PdfFilter", "PDF files (*.pdf)|*.pdf"),
      .OverwritePrompt = True
    }
      If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
      pdfPath = dialog.FileName
    End Using
    Me._config.SetExportFolder("pdf", Path.GetDirectoryName(pdfPath))

    Dim project = Me._project
    ' A separate renderer is used for the background work, with the UI's display options copied so
    ' the PDF matches the screen.
    Dim renderer As New PageRenderer(project)
    ' Transfer the display options currently selected in the UI to the export.
    With renderer.Options
      .ShowPlaceholders = Me._renderer.Options.ShowPlaceholders
      .UseLayerColors = Me._renderer.Options.UseLayerColors
      .DrawPlotFrame = Me._renderer.Options.DrawPlotFrame
      .DrawConnections = Me._renderer.Options.DrawConnections
      .ConnectedTextPlacement = Me._renderer.Options.ConnectedTextPlacement
      .PotentialTypeLayers = Me._renderer.Options.PotentialTypeLayers
    End With

    ' Progress shows the page being written; the writer returns the number of links.
    Dim cancel As New Threading.CancellationTokenSource
    Me._pdfCancel = cancel
    Dim pages = sheets.Count
    ' Progress(Of T) created here posts reports back to the UI thread. The writer's index is
    ' zero-based, so i = 0 with 3 sheets shows page 1 of 3. Updates stop once cancelled or if the
    ' project changed.
    Dim progress As IProgress(Of Integer) = New Progress(Of Integer)(
      Sub(i)
        If ReferenceEquals(Me._project, project) AndAlso Not cancel.IsCancellationRequested Then
          Me._lblStatus.Text = Lang.GetText("Export.PdfPage", "Writing the PDF: page {0} of {1}...", i + 1, pages)
        End If
      End Sub)
    Dim opened As Boolean
    Try
      Dim links = Await Task.Run(Function() PdfExport.ExportPdf(
                         renderer, project, sheets, pdfPath, smart, Sub(i, n) progress.Report(i), cancel.Token))
      If Me.IsDisposed Then Return
      Me._lblStatus.Text = If(smart, Lang.GetText("Export.PdfSmartDone", "{0} page(s) with bookmarks and {1} link(s) written to {2}", pages, links, pdfPath),
                                     Lang.GetText("Export.PdfDone", "{0} page(s) written to {1}", pages, pdfPath))
      AppLog.Write(Me._lblStatus.Text)
      opened = True
    Catch ex As Exception When cancel.IsCancellationRequested
      AppLog.Write("Export PDF cancelled: {0}", pdfPath)
      If Not Me.IsDisposed Then Me._lblStatus.Text = Lang.GetText("Export.PdfCancelled", "The PDF export was cancelled.")
    Catch ex As Exception
      AppLog.WriteError("Export PDF", ex)
      If Not Me.IsDisposed Then MessageBox.Show(Me, ex.Message, Lang.GetText("Export.Title", "Export"), MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally
      ' Clears the busy flag only if it still belongs to this export.
      If ReferenceEquals(Me._pdfCancel, cancel) Then Me._pdfCancel = Nothing
      cancel.Dispose()
    End Try
    ' The offer to open the file is made only after a successful write.
    If Not opened OrElse Me.IsDisposed Then Return
    If MessageBox.Show(Me, Lang.GetText("Export.PdfOpen", "Open the PDF now?"), Lang.GetText("Export.Title", "Export"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
      Try
        Desktop.Open(pdfPath)
      Catch ex As Exception
        AppLog.WriteError("Open PDF", ex)
      End Try
    End If
  End Sub

End Class

End Namespace
