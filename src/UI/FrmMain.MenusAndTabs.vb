' Wires the main form's menus and bottom tabs: device and database views, the help, report,
' history and log commands, the project-language submenu, render toggles, printing, preview, image
' and DXF export, and the update check. Debug-menu check items decide which bottom tabs exist
' through ApplyDebugTabs, and FillSelectedTab fills each shown tab only once, tracked by per-tab
' flags. Choosing a table loads _dbRecords, which the virtual record list reads row by row and the
' property list reads on selection. Every output command follows the same path: SelectedSheets,
' CheckSelection, a folder or print dialog, then the work between BeginBusy and EndBusy. A
' language chosen in the menu is stored in _projectLanguage and then pushed into the project's
' Language before a redraw.
Imports GalriLia.Model
Imports GalriLia.Render

Namespace UI
Partial Public Class FrmMain
	Inherits Form

	''' <summary>
	''' _miLangProject is the permanent "Project default" entry of the language menu and is checked
	''' whenever _projectLanguage is empty.
	''' </summary>
	Private _miLangProject, _miOpenWith, _miDetailedLog As ToolStripMenuItem
	''' <summary>
	''' Nothing or empty means follow the project's DisplayLanguage; otherwise it holds a code
	''' picked from ProjectLanguages.
	''' </summary>
	Private _projectLanguage As String

	'A reload of the project that is waiting to be applied.
	Private NotInheritable Class PendingReload
		Public Project As EplanProject
		Public Crc As UInteger
		Public Fingerprints As Dictionary(Of String, ULong)
		Public Changed As List(Of String)
		Public Removed As Integer
		Public Time As DateTime
	End Class

	'Filter on the change on an item.
	Private NotInheritable Class FilterItem
		''' <summary>
		''' Shared sentinel whose Value is Nothing, so ToString shows the localized "No filter" text
		''' instead of _text.
		''' </summary>
		Public Shared ReadOnly NoFilter As New FilterItem(Nothing, Nothing)
		Public ReadOnly Value As String
		Private ReadOnly _text As String
		Public Sub New(itemValue As String, text As String)
			Me.Value = itemValue
			Me._text = text
		End Sub
		Public Overrides Function ToString() As String
			If Value Is Nothing Then
				Return Lang.GetText("Filter.NoFilter", "No filter")
			End If
			Return _text
		End Function
	End Class

	'Double click on a device: show its first page.
	Private Sub OnDeviceDoubleClick(sender As Object, e As EventArgs) Handles _lvDevices.DoubleClick
		' Only the first selected device counts, and a device without sheets does nothing.
		If _lvDevices.SelectedItems.Count <> 0 Then
			Dim dev = TryCast(_lvDevices.SelectedItems(0).Tag, DeviceInfo)
			If dev IsNot Nothing AndAlso dev.Sheets.Count <> 0 Then
				ShowSheet(dev.Sheets(0))
			End If
		End If
	End Sub

	'Fill the tables combo.
	Private Sub FillTables()
		_cbTables.BeginUpdate()
		_cbTables.Items.Clear()
		' Tables from all databases go into one combo; each database's tables are sorted by name,
		' but the databases keep their own order, so the whole list is not sorted.
		For Each db In _project.AllDatabases
			For Each table In db.Tables.Values.OrderBy(Function(x) x.Name)
				_cbTables.Items.Add(table)
			Next
		Next
		_cbTables.EndUpdate()
	End Sub

	'Select another table in the database.
	Private Sub OnTableSelect(sender As Object, e As EventArgs) Handles _cbTables.SelectedIndexChanged
		' Anything that is not an EdbTable, such as no selection after the list is cleared, gives
		' an empty record list, so the virtual list shrinks to zero rows.
		Dim table = TryCast(_cbTables.SelectedItem, Edb.EdbTable)
		' The shown properties belong to a record of the previous table, so they are cleared
		' first.
		_lvRecordProps.Items.Clear()
		If table Is Nothing Then
			_dbRecords = New List(Of Edb.EdbRecord)
		Else
			BeginBusy()
			' Reading Records runs inside BeginBusy and EndBusy, and the Finally block ends the
			' busy state even if the read throws.
			Try
				_dbRecords = table.Records
			Finally
				EndBusy()
			End Try
		End If
		' OnRetrieveRecord indexes _dbRecords directly, so the virtual size must equal its count.
		_lvRecords.VirtualListSize = _dbRecords.Count
		_lvRecords.Invalidate()
	End Sub
	Private Sub OnRetrieveRecord(sender As Object, e As RetrieveVirtualItemEventArgs) Handles _lvRecords.RetrieveVirtualItem
		' In virtual mode this runs for each row the list needs, with e.ItemIndex from zero to
		' VirtualListSize minus one.
		Dim rec = _dbRecords(e.ItemIndex)
		Dim text As String = ""
		Dim allProps = rec.AllProps
		'Example text for a record.
		For Each prop In allProps
			' The sample text comes from the first non-empty string property, translated through
			' _project.Text; for properties (5, "", "ABC") it is the text for "ABC".
			If TypeOf prop.Value Is String AndAlso CStr(prop.Value).Length > 0 Then
				text = _project.Text(CStr(prop.Value))
				Exit For
			End If
		Next
		' The five columns are the reference, "yes" when compressed, the property count, the
		' sample text and the parse error or an empty string.
		e.Item = New ListViewItem({rec.Ref.ToString, If(rec.Compressed, "yes", ""), allProps.Count.ToString, text, If(rec.ParseError, "")})
	End Sub
	'Select a record in the table, show its properties.
	Private Sub OnRecordSelect(sender As Object, e As EventArgs) Handles _lvRecords.SelectedIndexChanged
		_lvRecordProps.BeginUpdate()
		_lvRecordProps.Items.Clear()
		If _lvRecords.SelectedIndices.Count > 0 Then
			' Only the first selected index is shown.
			Dim rec = _dbRecords(_lvRecords.SelectedIndices(0))
			For Each prop In rec.Table.ReadAllProps(rec)
				Dim x As String
				' Fixed wins over a sub index, and a negative SubIndex means none; a property that
				' is not fixed with SubIndex 2 shows "sub 2".
				If prop.IsFixed Then
					x = "fixed"
				ElseIf prop.SubIndex >= 0 Then
					x = "sub " & prop.SubIndex
				Else
					x = ""
				End If
				' The id is shown in decimal with its name suffix and again as four hex digits, so
				' 255 gives "00FF"; the value goes through the project's date formatting before
				' the property formatter.
				_lvRecordProps.Items.Add(New ListViewItem({prop.Pid.ToString & Model.PropertyNames.Suffix(prop.Pid), prop.Pid.ToString("X4"), prop.TypeText, prop.Index.ToString, x, Model.PropertyNames.FormatValue(prop.Pid, _project.FormatDateTime(prop.Pid, prop.ValueText))}))
			Next
			' A parse error is added as the last row, after the properties that could be read.
			If rec.ParseError IsNot Nothing Then
				_lvRecordProps.Items.Add(New ListViewItem({"ERROR", "", "", "", "", rec.ParseError}))
			End If
		End If
		_lvRecordProps.EndUpdate()
	End Sub

	'Open the html help file.
	Private Sub OpenHelp()
		Dim dir As String = IO.Path.Combine(Application.StartupPath, "Help")
		' The help in the UI language is tried first, for example index.de.html for code "de",
		' then the plain index.html.
		Dim htm As String = IO.Path.Combine(dir, "index." & Lang.Code & ".html")
		If Not IO.File.Exists(htm) Then htm = IO.Path.Combine(dir, "index.html")
		If Not IO.File.Exists(htm) Then
			MessageBox.Show(Me, Lang.GetText("Help.Missing", "The help is not installed: {0} was not found.", htm), "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If
		Try
			Desktop.Open(htm)
		Catch ex As Exception
			' A failure to open the help is logged and shown, not rethrown.
			AppLog.WriteError("Open help", ex)
			MessageBox.Show(Me, ex.Message, "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try
	End Sub

	'Report a problem.
	Private Sub ReportProblem()
		' A sheet is passed only when a project is loaded, and the renderer options may be
		' Nothing.
		Dim sheet = If(_project Is Nothing, Nothing, _canvas.Sheet)
		Using dlg As New FrmBugReport(_project, sheet, _renderer?.Options, _config)
			dlg.ShowDialog(Me)
		End Using
	End Sub

	'Project languages (Project.DisplayLanguage, Project.ProjectLanguages).

	Private Function DefaultProjectLanguage() As String
		' Fallback order is the chosen language, then the project's DisplayLanguage, then "nl_NL".
		Dim l = _project?.DisplayLanguage
		If Not String.IsNullOrEmpty(l) Then Return l
		Return "nl_NL"
	End Function
	Private Function CurrentLanguage() As String
		If Not String.IsNullOrEmpty(_projectLanguage) Then Return _projectLanguage
		Return DefaultProjectLanguage()
	End Function
	Private Sub BuildProjectLanguageMenu()
		' Only the items added by the previous build (a separator and one per language) are
		' removed and disposed; _miLangProject stays in the menu.
		For Each it In _projectLanguageItems
			_miLanguage.DropDownItems.Remove(it)
			it.Dispose()
		Next
		_projectLanguageItems.Clear()
		Dim project As String = Lang.GetText("FrmMain._miLangProject", "Project default")
		' Without a project only the checked default entry remains and the language menu is
		' disabled.
		If _project Is Nothing Then
			_miLangProject.Text = project
			_miLangProject.Checked = True
			_miLanguage.Enabled = False
		Else
			_miLangProject.Text = project & " (" & LanguageName(DefaultProjectLanguage(), False) & ")"
			_miLangProject.Checked = String.IsNullOrEmpty(_projectLanguage)
			Dim s As New ToolStripSeparator
			_projectLanguageItems.Add(s)
			_miLanguage.DropDownItems.Add(s)
			For Each language In _project.ProjectLanguages
				' The case-insensitive match checks the language currently chosen, and each click
				' handler passes its own language code.
				Dim mi As New ToolStripMenuItem(LanguageName(language, True)) With {
					.Checked = String.Equals(language, _projectLanguage, StringComparison.OrdinalIgnoreCase)
				}
				AddHandler mi.Click, Sub()
															 SetProjectLanguage(language)
														 End Sub
				_projectLanguageItems.Add(mi)
				[_miLanguage].DropDownItems.Add(mi)
			Next
			_miLanguage.Enabled = True
		End If
	End Sub
	Private Shared Function LanguageName(code As String, withBrackets As Boolean) As String
		Dim name As String
		Try
			' Underscores become hyphens, so "nl_NL" is looked up as "nl-NL".
			Dim ci = Globalization.CultureInfo.GetCultureInfo(code.Replace("_"c, "-"c))
			' A specific culture is shown by its neutral parent's native name, so "nl-NL" shows as
			' "Nederlands"; neutral cultures, and those whose parent is invariant, use their own
			' name.
			Dim cn = If(ci.IsNeutralCulture OrElse ci.Parent Is Nothing OrElse ci.Parent.Equals(Globalization.CultureInfo.InvariantCulture), ci, ci.Parent)
			name = cn.NativeName
			If Not String.IsNullOrEmpty(name) Then name = Char.ToUpper(name(0), ci) & name.Substring(1)
		Catch ex As Globalization.CultureNotFoundException
			name = Nothing
		End Try
		' An unknown code throws CultureNotFoundException and falls back to the raw code;
		' otherwise withBrackets gives "Nederlands (nl_NL)" and without it "Nederlands, nl_NL".
		If String.IsNullOrEmpty(name) Then Return code
		Return If(withBrackets, name & " (" & code & ")", name & ", " & code)
	End Function
	Private Sub SetProjectLanguage(code As String)
		' An empty code selects the project default.
		Me._projectLanguage = code
		_miLangProject.Checked = String.IsNullOrEmpty(code)
		For Each mi In _projectLanguageItems.OfType(Of ToolStripMenuItem)()
			mi.Checked = False
		Next
		If Not String.IsNullOrEmpty(code) Then
			' The item is found by position: the index in ProjectLanguages equals the index among
			' the menu items once OfType drops the separator, because the menu was built from the
			' same list in that order.
			Dim i = _project?.ProjectLanguages.FindIndex(Function(c) String.Equals(c, code, StringComparison.OrdinalIgnoreCase))
			Dim ls = _projectLanguageItems.OfType(Of ToolStripMenuItem).ToList
			' The range check leaves nothing checked when the code is not in the list or no
			' project is loaded.
			If i.HasValue AndAlso i.Value >= 0 AndAlso i.Value < ls.Count Then
				ls(i.Value).Checked = True
			End If
		End If
		If _project IsNot Nothing Then
			' The project gets the resolved language, then the canvas and symbol panel redraw with
			' it.
			_project.Language = CurrentLanguage()
			_canvas.Invalidate()
			_symbolPanel.RefreshContent()
		End If
	End Sub

	'Update render option.
	Private Sub ApplyRenderOptions()
		' Without a renderer the menu checks have no effect until this runs again.
		If _renderer IsNot Nothing Then
			_renderer.Options.ShowPlaceholders = _miPlaceholders.Checked
			_renderer.Options.UseLayerColors = _miLayerColors.Checked
			_renderer.Options.DrawConnections = _miConnections.Checked
			_canvas.Invalidate()
		End If
	End Sub

	'The printed/exported tree selection must contain at least one page.
	Private Function CheckSelection(sheets As List(Of Sheet)) As Boolean
		' Every print and export command calls this first and stops when it returns False.
		If _project Is Nothing Then
			MessageBox.Show(Me, Lang.GetText("Print.NoProject", "Open a project first."), "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return False
		End If
		If sheets.Count = 0 Then
			MessageBox.Show(Me, Lang.GetText("Print.NoSelection", "Select a page or a structure node in Pages, or check the pages you want."), "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return False
		End If
		Return True
	End Function
	Private Sub OnPrintClick(sender As Object, e As EventArgs)
		Dim sheets = SelectedSheets()
		If Not CheckSelection(sheets) Then Return
		Using doc As New SheetPrintDocument(_renderer, sheets, _project.ProjectName)
			Using dlg As New PrintDialog With {.Document = doc, .UseEXDialog = True}
				' The print document is disposed after the dialog, and it prints only when OK is
				' pressed.
				If dlg.ShowDialog(Me) = DialogResult.OK Then doc.Print()
			End Using
		End Using
	End Sub
	Private Sub OnPrintPreview(sender As Object, e As EventArgs)
		Dim sheets = SelectedSheets()
		If Not CheckSelection(sheets) Then Return
		Using doc As New SheetPrintDocument(_renderer, sheets, _project.ProjectName)
			Dim dlg As New PrintPreviewDialog With {.Document = doc}
			dlg.Width = 1100
			dlg.Height = 800
			Using dlg
				' The first toolbar button of the preview, the dialog's print button, is hidden
				' and replaced by a copy that calls PrintPreviewPdf; if the toolbar has no such
				' button the preview is shown unchanged.
				Dim ts = dlg.Controls.OfType(Of ToolStrip).FirstOrDefault()
				Dim btn0 = If(ts IsNot Nothing AndAlso ts.Items.Count > 0, TryCast(ts.Items(0), ToolStripButton), Nothing)
				If btn0 IsNot Nothing Then
					Dim bpdf As New ToolStripButton(btn0.Text, btn0.Image) With {.DisplayStyle = btn0.DisplayStyle, .ToolTipText = btn0.ToolTipText}
					AddHandler bpdf.Click, Sub()
																	 PrintPreviewPdf(doc, dlg)
																 End Sub
					btn0.Visible = False
					ts.Items.Insert(0, bpdf)
				End If
				dlg.ShowDialog(Me)
			End Using
		End Using
	End Sub


	'Where to export.
	Private Function AskFolder(kind As String) As String
		' Folders are remembered per export kind; the first time, a default under Export named
		' after the project is used and created so the dialog can start there.
		Dim start = _config.ExportFolder(kind, Nothing)
		If start Is Nothing Then
			start = IO.Path.Combine(Application.StartupPath, "Export", Output.SafeFileName(_project.ProjectName))
			IO.Directory.CreateDirectory(start)
		End If
		Using dlg As New FolderBrowserDialog With {.SelectedPath = start, .Description = Lang.GetText("Export.Folder", "Export folder")}
			' Cancel returns Nothing, which callers treat as stopping the export, and only a
			' confirmed folder is stored.
			If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
			_config.SetExportFolder(kind, dlg.SelectedPath)
			Return dlg.SelectedPath
		End Using
	End Function
	Private Sub OnExportImages(format As String)
		Dim sheets = SelectedSheets()
		If Not CheckSelection(sheets) Then Return
		' The image format also serves as the folder kind, so each format remembers its own
		' folder.
		Dim folder = AskFolder(format)
		If folder Is Nothing Then Return
		BeginBusy()
		Try
			Dim files = Output.ExportImages(_renderer, sheets, folder, 200, format)
			' The status text is also written to the log.
			_lblStatus.Text = Lang.GetText("Export.ImagesDone", "{0} image(s) written to {1}", files.Count, folder)
			AppLog.Write(_lblStatus.Text)
		Catch ex As Exception
			AppLog.WriteError("Export images", ex)
			MessageBox.Show(Me, ex.Message, Lang.GetText("Export.Title", "Export"), MessageBoxButtons.OK, MessageBoxIcon.Error)
		Finally
			EndBusy()
		End Try
	End Sub
	Private Sub OnExportDxf(sender As Object, e As EventArgs)
		Dim sheets = SelectedSheets()
		If Not CheckSelection(sheets) Then Return
		Dim folder = AskFolder("dxf")
		If folder Is Nothing Then Return
		BeginBusy()
		Try
			Dim files = Output.ExportDxf(_renderer, sheets, folder)
			_lblStatus.Text = Lang.GetText("Export.DxfDone", "{0} DXF file(s) written to {1}", files.Count, folder)
			AppLog.Write(_lblStatus.Text)
		Catch ex As Exception
			AppLog.WriteError("Export DXF", ex)
			MessageBox.Show(Me, ex.Message, Lang.GetText("Export.Title", "Export"), MessageBoxButtons.OK, MessageBoxIcon.Error)
		Finally
			EndBusy()
		End Try
	End Sub

	Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		' The debug menu starts hidden, all three render toggles start on, and the bottom pane
		' stays collapsed until a debug tab is checked.
		DEBUGmenu.Visible = False
		_miPlaceholders.Checked = True
		_miLayerColors.Checked = True
		_miConnections.Checked = True
		_rightSplit.Panel2Collapsed = True
	End Sub

	Private Sub ShowFormsTab()
		' Checking the item adds the tab through ApplyDebugTabs; selecting it fills it.
		_miDebugForms.Checked = True
		_bottomTabs.SelectedTab = _tpForms
		FillSelectedTab()
	End Sub
	'Show a ZW1 form into the preview.
	Private Sub OnFormChosen(s As Sheet) Handles _formsPanel.SheetChosen
		' Choosing the sheet already on the canvas does not reload it.
		If s Is _canvas.Sheet Then Return
		ShowSheet(s)
	End Sub

	'Show the extra debug tabs or not.
	Private Sub OnDebugTabChanged(sender As Object, e As EventArgs) Handles _
	   _miDebugForms.CheckedChanged, _miDebugDevices.CheckedChanged, _miDebugArticles.CheckedChanged,
	   _miDebugDatabase.CheckedChanged, _
	   _miDebugProperties.CheckedChanged
		ApplyDebugTabs()
	End Sub
	Private Sub ApplyDebugTabs()
		' The tabs keep the menu's order; the bottom pane is collapsed when none is checked.
		Dim at = 0
		' The array order is the tab order; at counts the tabs kept so far, so with Properties off
		' and Devices and Forms on, Devices goes to index 0 and Forms to index 1.
		For Each t In {(_tpProps, _miDebugProperties), (_tpDevices, _miDebugDevices), (_tpArticles, _miDebugArticles),
					   (_tpDatabase, _miDebugDatabase), (_tpForms, _miDebugForms)}
			If Not t.Item2.Checked Then
				_bottomTabs.TabPages.Remove(t.Item1)
				Continue For
			End If
			If Not _bottomTabs.TabPages.Contains(t.Item1) Then _bottomTabs.TabPages.Insert(at, t.Item1)
			at += 1
		Next
		_rightSplit.Panel2Collapsed = at = 0
		FillSelectedTab()
	End Sub

	'Fill the tab shown, once per project.
	Private Sub FillSelectedTab() Handles _bottomTabs.SelectedIndexChanged
		' Without a project nothing is filled and the flags stay False, so the tab is filled
		' later.
		If _project Is Nothing Then Return
		Dim tp = _bottomTabs.SelectedTab
		If tp Is _tpDevices AndAlso Not _devicesFilled Then
			FillDevices() : _devicesFilled = True
		ElseIf tp Is _tpArticles AndAlso Not _articlesFilled Then
			FillArticles() : _articlesFilled = True
		ElseIf tp Is _tpDatabase AndAlso Not _tablesFilled Then
			FillTables() : _tablesFilled = True
		ElseIf tp Is _tpForms AndAlso Not _formsFilled Then
			_formsPanel.Fill(_project) : _formsFilled = True
			' After filling, the forms panel selects the form already shown on the canvas.
			If _canvas.Sheet IsNot Nothing AndAlso _canvas.Sheet.Kind = SheetKind.Form Then _formsPanel.SelectSheet(_canvas.Sheet)
		End If
	End Sub

#Region "Update en Help"
	Private Sub MnuHelpUpdates_Click(sender As System.Object, e As System.EventArgs) Handles MnuHelpUpdates.Click
		' True marks this update check as started by the user.
		Call ProgramUpdate(True)
	End Sub

	Private Sub MnuHelpHistory_Click(sender As System.Object, e As System.EventArgs) Handles MnuHelpHistory.Click
		Try
			Dim sFile As String
			' The history file sits beside the program, named after the title with "_history",
			' plus "_beta" in beta builds, and ".txt".
			sFile = System.IO.Path.Combine(Application.StartupPath, My.Application.Info.Title & "_history" & If(BETA, "_beta", "") & ".txt")
			'Open de file
			If IO.File.Exists(sFile) = False Then
				MessageBox.Show(Lang.GetText("Help.NoHistory", "No history file found."), Lang.GetText("Help.HistoryTitle", "History"), MessageBoxButtons.OK, MessageBoxIcon.Information)
			Else
				Desktop.Open(sFile)
			End If
		Catch ex As Exception
			AppLog.WriteError("ERR::MNUHELPHISTORY: ", ex)
		End Try
	End Sub

	Private Sub MnuHelpLog_Click(sender As System.Object, e As System.EventArgs) Handles MnuHelpLog.Click
		Try
			Dim sPath As String
			sPath = System.IO.Path.Combine(Application.StartupPath, "Logs")
			'Open de file
			If IO.Directory.Exists(sPath) = False Then
				MessageBox.Show(Lang.GetText("Help.NoLogs", "Log directory not found"), Lang.GetText("Help.LogsTitle", "Log files"), MessageBoxButtons.OK, MessageBoxIcon.Information)
			Else
				Desktop.Open(sPath)
			End If
		Catch ex As Exception
			AppLog.WriteError("ERR::MNUHELPLOGFILES", ex)
		End Try
	End Sub

	Private Sub MnuHelpAbout_Click(sender As System.Object, e As System.EventArgs) Handles MnuHelpAbout.Click
		Try
			' The shared form instance is shown modally and disposed afterwards.
			FrmInfo.ShowDialog(Me)
			FrmInfo.Dispose()
		Catch ex As Exception
			AppLog.WriteError("ERR::MNUHELPABOUT", ex)
		End Try
	End Sub

	Public Sub ProgramUpdate(Optional ByVal Manual As Boolean = False)
		Try
			' bUpdating stops a second update thread from starting while one is running.
			If bUpdating = True Then
				MessageBox.Show(Lang.GetText("Update.Busy", "{0} is already in update mode", My.Application.Info.Title))
			Else
				Program_id = 29
				bUpdating = True
				bManual = Manual
				Dim t As New System.Threading.Thread(AddressOf ThreadUpdate)
				' A background thread does not keep the process alive when the form closes.
				t.IsBackground = True
				t.Start()
			End If
		Catch ex As Exception
			MessageBox.Show("UPD_ERR: " & ex.Message, Lang.GetText("Help.UpdateError", "Program update error"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Try
				' If starting the update fails, the update page is opened in the browser with the
				' program id and the version, spaces encoded as %20.
				Process.Start(New ProcessStartInfo("https://updates.example/prg_update.php?p=" & Program_id & "&v=" & VersionX(True).Replace(" ", "%20")) With {
				.UseShellExecute = True
			})
			Catch ex2 As Exception
				AppLog.WriteError("ProgramUpdate::Process.Start", ex2)
			End Try
			' On this failure path the busy flag is cleared so the update can be tried again.
			bUpdating = False
		End Try
	End Sub
#End Region

End Class
End Namespace
