' Main application window: the constructor adds runtime menu items to the designer menus, wires
' their handlers, restores saved settings and translated texts, and may show a beta disclaimer
' whose Cancel ends the process. Menu enabling and the page tree follow whether a project is
' loaded, and a language switch rebuilds menus and tree while keeping the user's tree state. An
' open listener, started once the form has been shown, runs only while the window is idle.
' UpdateOpenListener must be called whenever one of the idle conditions changes, and paths handed
' over from another start go through the start window when it is open.
Imports System.IO
Imports GalriLia.Edb
Imports GalriLia.Model
Imports GalriLia.Render
Imports GalriLia.Zw1
Imports GalriLia.Util

Namespace UI
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Settings are loaded once when the form is built; the constructor and SetProgramLanguage
    ''' write them back with Save.
    ''' </summary>
    Private ReadOnly _config As AppConfig = AppConfig.Load()
    Private _dbRecords As New List(Of EdbRecord)
    '' Shown in the status bar.
    Private ReadOnly _lblLayoutInfo As New ToolStripStatusLabel With {
        .Name = "_lblLayoutInfo", .Visible = False,
        .TextImageRelation = TextImageRelation.ImageBeforeText, .ImageAlign = ContentAlignment.MiddleLeft,
        .BorderSides = ToolStripStatusLabelBorderSides.Right,
        .BorderStyle = Border3DStyle.Etched
    }
    ''' <summary>
    ''' Compared ignoring case, so page keys that differ only in letter case count as one entry.
    ''' </summary>
    Private ReadOnly _changedPages As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _changeBar As ChangeBar

    ''' <summary>
    ''' Ticks once per second into OnSwapTimer; the constructor wires the handler but does not start
    ''' the timer.
    ''' </summary>
    Private ReadOnly _swapTimer As New Timer With {.Interval = 1000}

    Private ReadOnly _back As New List(Of Sheet)
    Private ReadOnly _forward As New List(Of Sheet)
    ''' <summary>
    ''' Status text that the link hover handler falls back to when the pointer leaves a link.
    ''' </summary>
    Private _pageInfo As String = ""
    Private _project As EplanProject
    Private ReadOnly _icons As ImageList
    ''' <summary>
    ''' While set, Close is ignored and IsIdle is false, so the open listener stays off.
    ''' </summary>
    Private _isLoading As Boolean
    Private ReadOnly _projectLanguageItems As New List(Of ToolStripItem)

    Public Sub New()
        ' Together with BETA, decides whether the disclaimer below appears.
        Dim showDisclaimer As Boolean = True
        InitializeComponent()

        ' One image list is shared by the page tree, the forms panel and the device list; the tree
        ' row height is raised to fit an icon plus 2 pixels, so a 16-pixel icon in a 16-pixel tree
        ' gives 18-pixel rows.
        _icons = NavIcons.Create(Me)
        _tvPages.ImageList = _icons
        _formsPanel.SetIcons(_icons)
        _tvPages.ItemHeight = Math.Max(_tvPages.ItemHeight, _icons.ImageSize.Height + 2)
        _lvDevices.SmallImageList = _icons
        _lvDevices.ShowGroups = True
        ' Created in code and brought to the front of the layout tab; the designer's layout label
        ' is hidden in favour of it.
        _layoutPanel = New LayoutPanel With {.Dock = DockStyle.Fill, .Name = "_layoutPanel"}
        _lblLayout.Visible = False
        _tpLayout.Controls.Add(_layoutPanel)
        _layoutPanel.BringToFront()
        ' Sized to the status strip's image scaling height and inserted at index 0, so it is the
        ' leftmost status item.
        _lblLayoutInfo.Image = InfoIcon(_status.ImageScalingSize.Height)
        _status.Items.Insert(0, _lblLayoutInfo)
        _status.ShowItemToolTips = True
        ' Shares Panel1 with the drawing canvas and stays hidden until a 3D view is shown.
        _view3D = New View3D With {.Dock = DockStyle.Fill, .Visible = False, .Name = "_view3D"}
        _canvasSplit.Panel1.Controls.Add(_view3D)

        _miLangProject = New ToolStripMenuItem With {.Name = "_miLangProject", .Text = "Project default", .Checked = True}
        AddHandler _miLangProject.Click, AddressOf ResetProjectLanguage

        ' The four fixed language entries are removed and a single project-default entry takes the
        ' top slot; the other entries come from BuildProjectLanguageMenu.
        For Each m In {_miLangNl, _miLangEn, _miLangDe, _miLangFr}
            _miLanguage.DropDownItems.Remove(m)
        Next
        _miLanguage.DropDownItems.Insert(0, _miLangProject)

        '' 3D effects; default on.
        _miTransparency = New ToolStripMenuItem With {.Name = "_miTransparency", .Text = "3D transparency",
            .CheckOnClick = True, .Checked = True}
        AddHandler _miTransparency.CheckedChanged, AddressOf OnTransparencyChanged
        ' IndexOf is re-evaluated for each insert because earlier inserts shift positions:
        ' transparency lands after the symbol panel item, edges after transparency, and a
        ' separator goes before the program language item.
        _miView.DropDownItems.Insert(_miView.DropDownItems.IndexOf(_miSymbolPanel) + 1, _miTransparency)
        _miEdges = New ToolStripMenuItem With {.Name = "_miEdges", .Text = "3D edges", .CheckOnClick = True, .Checked = True}
        AddHandler _miEdges.CheckedChanged, AddressOf OnEdgesChanged
        _miView.DropDownItems.Insert(_miView.DropDownItems.IndexOf(_miTransparency) + 1, _miEdges)
        _miView.DropDownItems.Insert(_miView.DropDownItems.IndexOf(_miProgLng), New ToolStripSeparator)

        _miExportPdfSmart = New ToolStripMenuItem With {.Name = "_miExportPdfSmart",
            .Text = "Export selected pages to PDF (bookmarks, links)..."}
        AddHandler _miExportPdfSmart.Click, AddressOf ExportPdfWithOptionOn
        _miExportPdf = New ToolStripMenuItem With {.Name = "_miExportPdf", .Text = "Export selected pages to PDF (drawings only)..."}
        AddHandler _miExportPdf.Click, AddressOf ExportPdfWithOptionOff
        ' Both PDF items are inserted at the same index, so the second insert pushes the first
        ' down and the menu reads DXF, PDF with bookmarks, then PDF drawings only.
        Dim exportsAt = _miFile.DropDownItems.IndexOf(_miExportDxf) + 1
        _miFile.DropDownItems.Insert(exportsAt, _miExportPdf)
        _miFile.DropDownItems.Insert(exportsAt, _miExportPdfSmart)
        _miStartWindow = New ToolStripMenuItem With {.Name = "_miStartWindow", .Text = "&Start window..."}
        AddHandler _miStartWindow.Click, AddressOf OpenStartWindow
        _miFile.DropDownItems.Insert(_miFile.DropDownItems.IndexOf(_miClose) + 1, _miStartWindow)
        _miClose.ShortcutKeys = Keys.Control Or Keys.W
        _miOpenWith = New ToolStripMenuItem With {.Name = "_miOpenWith",
            .Text = "Show in Windows ""Open with"" (.zw1, .elk, .elp, .els)"}
        AddHandler _miOpenWith.Click, AddressOf HandleOpenWithClick
        _miFile.DropDownItems.Insert(_miFile.DropDownItems.IndexOf(_miStartWindow) + 1, _miOpenWith)
        ' Re-read on every opening of the File menu, so the check mark follows the current Windows
        ' registration.
        AddHandler _miFile.DropDownOpening, AddressOf RefreshOpenWithChecked
        _miAutoReload = New ToolStripMenuItem With {.Name = "_miAutoReload",
            .Text = "Reload automatically when EPLAN changes the project",
            .CheckOnClick = True}
        AddHandler _miAutoReload.CheckedChanged, AddressOf OnAutoReloadMenu
        _miFile.DropDownItems.Insert(_miFile.DropDownItems.IndexOf(_miOpenWith) + 1, _miAutoReload)

        _changeBar = New ChangeBar With {.Name = "_changeBar"}
        ' The change bar's reload and auto-reload switches drive the same actions as the menu,
        ' keeping both in step.
        AddHandler _changeBar.ReloadClicked, Sub() ApplyPending(Nothing, True)
        AddHandler _changeBar.Dismissed, AddressOf DiscardPending
        AddHandler _changeBar.PageClicked, AddressOf OnChangedPageClicked
        AddHandler _changeBar.AutoReloadChanged, Sub(v) _miAutoReload.Checked = v
        _canvasSplit.Panel1.Controls.Add(_changeBar)

        AddHandler _swapTimer.Tick, AddressOf OnSwapTimer

        _miHelpContents = New ToolStripMenuItem With {.Name = "_miHelpContents", .Text = "Help", .ShortcutKeys = Keys.F1}
        AddHandler _miHelpContents.Click, AddressOf HandleHelpClick
        HelpToolStripMenuItem.DropDownItems.Insert(0, _miHelpContents)
        HelpToolStripMenuItem.DropDownItems.Insert(1, New ToolStripSeparator)
        _miReportProblem = New ToolStripMenuItem With {.Name = "_miReportProblem", .Text = "Report a problem..."}
        AddHandler _miReportProblem.Click, AddressOf HandleReportClick
        ' Both items are inserted directly after the log item, so Detailed log, inserted last,
        ' sits above Report a problem.
        HelpToolStripMenuItem.DropDownItems.Insert(HelpToolStripMenuItem.DropDownItems.IndexOf(MnuHelpLog) + 1, _miReportProblem)
        _miDetailedLog = New ToolStripMenuItem With {.Name = "_miDetailedLog",
            .Text = "Detailed log (for problem reports)", .CheckOnClick = True}
        AddHandler _miDetailedLog.CheckedChanged, AddressOf ToggleDetailedLog
        HelpToolStripMenuItem.DropDownItems.Insert(HelpToolStripMenuItem.DropDownItems.IndexOf(MnuHelpLog) + 1, _miDetailedLog)

        SetMenuIcons()
        ' Runs after every runtime item has been inserted, so they are all present in _menu; the
        ' lines below then push the restored check states into the log, the change bar and the 3D
        ' view.
        _config.RestoreMenu(_menu)
        AppLog.Detailed = _miDetailedLog.Checked
        _changeBar.AutoReload = _miAutoReload.Checked
        _view3D.ShowTransparency = _miTransparency.Checked
        _view3D.ShowEdges = _miEdges.Checked
        _view3D.AnimateDoors = _config.DoorAnimation
        _config.RestoreWindow(Me)
        DialogCenter.Install(Me)
        _symbolPanel.Config = _config
        ' Column widths are restored for five list views, including the symbol panel's article
        ' list.
        _config.RestoreColumns(New ListView() {_lvProps, _lvDevices, _lvRecords, _lvRecordProps, _symbolPanel.ArticleList})
        ApplySymbolPanel()
        Lang.Load(_config.ProgramLanguage)
        ' Excluded before Apply, so these controls keep their own texts when translations are
        ' applied.
        Lang.Exclude(DEBUGmenu, _tpProps, _tpDevices, _tpArticles, _tpDatabase, _tpForms, _lblLayout)
        Lang.Exclude(_changeBar)
        Lang.Apply(Me)
        _layoutPanel.Clear()

        BuildLanguageMenu()
        BuildRecentMenu()
        BuildProjectLanguageMenu()
        ' A failed icon extraction is only logged; the tray icon then takes whatever Icon the form
        ' already has.
        Try
            Dim ic = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If ic IsNot Nothing Then Icon = ic
        Catch ex As Exception
            AppLog.WriteError("Program icon", ex)
        End Try
        NotifyIcon1.Icon = Icon

        BETA = True
        Text = VersionX(False)
        ' A negative stored count is treated as zero before counting this start, so -5 becomes 1
        ' and 7 becomes 8.
        Use = Math.Max(0L, _config.UseCount) + 1L
        _config.UseCount = Use
        _config.Save()

        ' Cancel stops the program at once with End, without the normal form closing path.
        If BETA And showDisclaimer Then
            If MessageBox.Show(Lang.GetText("Beta.Disclaimer", "Thanks for trying out GalriLia.\nZW1 Viewer is currently in " &
                "beta and will have page bugs or pages that aren't rendered.\nI'm currently contemplating if I can make a " &
                "secure way so you can report bugs from your own projects.\nWe can't be hold responsible for problems with " &
                "zw1's because we just unpack it and read from that unpacked folder.\nClick on OK if you have read and " &
                "understand the above disclaimer!"),
            Lang.GetText("Beta.DisclaimerTitle", "Disclaimer {0}", VersionX(False)), MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) =
                DialogResult.Cancel Then
                End
            End If
        End If
        EnableDisableMenus()
        ' The registration may be refreshed first, so the check mark is read afterwards.
        FileAssociation.RefreshIfMoved()
        _miOpenWith.Checked = FileAssociation.IsRegistered()

    End Sub

    ''' <summary>
    ''' Toggles the Windows "Open with" registration and reports the result; the check mark is taken
    ''' from the registration afterwards instead of being assumed from the outcome.
    ''' </summary>
    Private Sub ToggleOpenWith()
        If FileAssociation.IsRegistered() Then
            If FileAssociation.Unregister() Then
                MessageBox.Show(Me, Lang.GetText("Assoc.Removed",
                    "GalriLia is no longer shown in ""Open with"" of {0}.",
                    String.Join(", ", FileAssociation.Extensions)), "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, Lang.GetText("Assoc.Failed",
                    "The Windows setting could not be changed. Details are in {0}", AppLog.LogFile),
                    "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        ElseIf FileAssociation.Register() Then
            MessageBox.Show(Me, Lang.GetText("Assoc.Added",
                "GalriLia is now shown in ""Open with"" of {0} (right click on a file / Open with)." &
                "\n\nTo open these files with GalriLia on a double click: Open with / Choose another app / GalriLia / Always.",
                String.Join(", ", FileAssociation.Extensions)), "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(Me, Lang.GetText("Assoc.Failed",
                "The Windows setting could not be changed. Details are in {0}", AppLog.LogFile),
                "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        _miOpenWith.Checked = FileAssociation.IsRegistered()
    End Sub

    ''' <summary>
    ''' Disposes the old entries except _miProgLangEng, then adds one checked-or-not item per
    ''' available language, matching the current code without regard to case. Each click lambda
    ''' captures its own tuple from the loop.
    ''' </summary>
    Private Sub BuildLanguageMenu()
        For Each m As ToolStripItem In _miProgLng.DropDownItems.Cast(Of ToolStripItem).ToList
            If m IsNot _miProgLangEng Then m.Dispose()
        Next
        _miProgLng.DropDownItems.Clear()
        For Each lc As ValueTuple(Of String, String) In Lang.Available()
            Dim item As New ToolStripMenuItem(lc.Item2) With {
                .Checked = String.Equals(lc.Item1, Lang.Code, StringComparison.OrdinalIgnoreCase)
            }
            AddHandler item.Click, Sub() SetProgramLanguage(lc.Item1)
            _miProgLng.DropDownItems.Add(item)
        Next
    End Sub

    Private Sub SetProgramLanguage(code As String)
        ' Choosing the language already in use does nothing.
        If String.Equals(code, Lang.Code, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Lang.Load(code)
        ' Stores Lang.Code after Load, so the saved value is whatever code Load settled on, not
        ' necessarily the one requested.
        _config.ProgramLanguage = Lang.Code
        _config.Save()
        ApplyLanguage()
    End Sub

    ''' <summary>
    ''' Lang.Apply overwrites control texts, so the status text is saved before it and restored
    ''' afterwards; the menus built from data are then rebuilt.
    ''' </summary>
    Private Sub ApplyLanguage()
        Dim info = _lblStatus.Text
        Lang.Apply(Me)
        BuildLanguageMenu()
        BuildRecentMenu()
        BuildProjectLanguageMenu()
        _lblStatus.Text = info
        _symbolPanel.RefreshContent()
        _changeBar.RefreshTexts()
        _canvas.Invalidate()
        If _project IsNot Nothing Then
            ' The tree state is captured by PageNodeKey before the page tree is rebuilt with new
            ' texts, then restored so expanded and selected pages survive the switch.
            Dim savedTree = TreeState.Take(_tvPages, AddressOf PageNodeKey)
            RefreshFilterLists()
            BuildPageTree()
            savedTree.Restore(_tvPages, False)
            If _canvas.Sheet IsNot Nothing Then ShowSheetInfo(_canvas.Sheet)
        End If
        ' Existing layout spaces are renamed and shown again; the layout is cleared only when no
        ' project is open.
        If _layoutPanel.Spaces IsNot Nothing Then
            Layout3D.Rename(_project, _layoutPanel.Spaces)
            _layoutPanel.ShowSpaces(_layoutPanel.Spaces, True)
        ElseIf _project Is Nothing Then
            _layoutPanel.Clear()
        End If
    End Sub

    Private Sub OnWriteLanguageKeys(sender As Object, e As EventArgs) _
        Handles _miDebugLangKeys.Click
        Try
            ' Writes the language keys, lists the written items in the status bar and log, and
            ' shows any error in a message box.
            Dim written = Lang.WriteKeys()
            _lblStatus.Text = "Language keys written: " &
                String.Join(", ", written)
            AppLog.Write(_lblStatus.Text)
        Catch ex As Exception
            AppLog.WriteError("Write language keys", ex)
            MessageBox.Show(Me, ex.Message, "GalriLia", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The same nine commands are enabled or disabled together, depending only on whether a project
    ''' is loaded.
    ''' </summary>
    Private Sub EnableDisableMenus()
        If _project Is Nothing Then
            _miClose.Enabled = False
            _miPrint.Enabled = False
            _miPrintPreview.Enabled = False
            _miExportDxf.Enabled = False
            _miExportJpg.Enabled = False
            _miExportPng.Enabled = False
            _miExportTif.Enabled = False
            _miExportPdfSmart.Enabled = False
            _miExportPdf.Enabled = False
        Else
            _miClose.Enabled = True
            _miPrint.Enabled = True
            _miPrintPreview.Enabled = True
            _miExportDxf.Enabled = True
            _miExportJpg.Enabled = True
            _miExportPng.Enabled = True
            _miExportTif.Enabled = True
            _miExportPdfSmart.Enabled = True
            _miExportPdf.Enabled = True
        End If
    End Sub

    Private Sub OnCanvasSymbolClicked(f As EdbRecord) Handles _canvas.SymbolClicked
        ' Clicks are ignored while the symbol panel is hidden.
        If Not _miSymbolPanel.Checked Then Exit Sub
        _symbolPanel.ShowFunction(f)
        ' The status line is updated only for a real symbol; a missing tag shows "(no device
        ' tag)".
        If f IsNot Nothing Then _lblStatus.Text = If(EplanProject.TagWithStructure(f), "(no device tag)") & " selected"
    End Sub

    Private Sub OnSymbolPanelToggled(sender As Object, e As EventArgs) _
        Handles _miSymbolPanel.CheckedChanged
        ApplySymbolPanel()
    End Sub

    Private Sub OnTransparencyChanged(sender As Object, e As EventArgs)
        ' Guards against the menu firing before the 3D view exists.
        If _view3D Is Nothing Then Exit Sub
        _view3D.ShowTransparency = _miTransparency.Checked
    End Sub

    Private Sub OnEdgesChanged(sender As Object, e As EventArgs)
        If _view3D Is Nothing Then Exit Sub
        _view3D.ShowEdges = _miEdges.Checked
    End Sub

    ''' <summary>
    ''' Collapses the side panel when the menu item is off; when it is on, fills it from the 3D
    ''' view's selected part if that view is visible, otherwise from the canvas selection.
    ''' </summary>
    Private Sub ApplySymbolPanel()
        _canvasSplit.Panel2Collapsed = Not _miSymbolPanel.Checked
        If Not _miSymbolPanel.Checked Then Exit Sub
        If _view3D IsNot Nothing AndAlso _view3D.Visible Then
            If _view3D.SelectedPart IsNot Nothing Then _symbolPanel.ShowPart(_view3D.SelectedPart)
        ElseIf _canvas.SelectedFunction IsNot Nothing Then
            _symbolPanel.ShowFunction(_canvas.SelectedFunction)
        End If
    End Sub

    Private Sub OnOpenClick(sender As Object, e As EventArgs) Handles _miOpen.Click
        OnOpen(sender, e)
    End Sub

    Private Sub OnCloseClick(sender As Object, e As EventArgs) Handles _miClose.Click
        ' Closing is refused while a project is still loading.
        If _isLoading Then Exit Sub
        CloseProject(True)
        ShowStartWindow()
    End Sub

    Private Sub OnPrintMenuClick(sender As Object, e As EventArgs) Handles _miPrint.Click
        OnPrintClick(sender, e)
    End Sub

    Private Sub OnPrintPreviewClick(sender As Object, e As EventArgs) Handles _miPrintPreview.Click
        OnPrintPreview(sender, e)
    End Sub

    Private Sub OnExportPngClick(sender As Object, e As EventArgs) Handles _miExportPng.Click
        OnExportImages("png")
    End Sub

    Private Sub OnExportJpgClick(sender As Object, e As EventArgs) Handles _miExportJpg.Click
        OnExportImages("jpg")
    End Sub

    Private Sub OnExportTifClick(sender As Object, e As EventArgs) Handles _miExportTif.Click
        OnExportImages("tif")
    End Sub

    Private Sub OnExportDxfClick(sender As Object, e As EventArgs) Handles _miExportDxf.Click
        OnExportDxf(sender, e)
    End Sub

    Private Sub OnExitClick(sender As Object, e As EventArgs) Handles _miExit.Click
        Close()
    End Sub

    Private Sub OnZoomFitClick(sender As Object, e As EventArgs) Handles _miZoomFit.Click
        ' Zoom-to-fit acts on whichever view is currently visible.
        If _view3D IsNot Nothing AndAlso _view3D.Visible Then
            _view3D.ZoomFit()
        Else
            _canvas.ZoomFit()
        End If
    End Sub

    Private Sub OnBackClick(sender As Object, e As EventArgs) Handles _miBack.Click
        GoBack()
    End Sub

    Private Sub OnForwardClick(sender As Object, e As EventArgs) Handles _miForward.Click
        GoForward()
    End Sub

    Private Sub OnRenderOptionChanged(sender As Object, e As EventArgs) _
        Handles _miPlaceholders.CheckedChanged, _miLayerColors.CheckedChanged, _miConnections.CheckedChanged
        ApplyRenderOptions()
    End Sub

    Private Sub OnCanvasMouseMm(x As Double, y As Double) Handles _canvas.MouseMm
        ' The invariant culture always uses a decimal point, so 12.345 and 6.7 show as "X 12.3  Y
        ' 6.7 mm".
        _lblPos.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "X {0:0.0}  Y {1:0.0} mm", x, y)
    End Sub

    Private Sub OnCanvasLinkHover(link As PageLink) Handles _canvas.LinkHover
        ' The link's description is preferred; its plain text is used when the description is
        ' Nothing.
        _lblStatus.Text = If(link Is Nothing, _pageInfo, Lang.GetText("Status.GoTo", "Go to {0}", If(link.Description, link.Text)))
    End Sub

    Private Sub OnCanvasBack() Handles _canvas.NavigateBack
        GoBack()
    End Sub

    Private Sub OnCanvasForward() Handles _canvas.NavigateForward
        GoForward()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Saved splitter positions win; the defaults are a 400-pixel navigator and a drawing
        ' height of 75% of the right split's width, so 1200 gives 900.
        SetSplitter(_split, If(_config.NavigatorWidth > 0, _config.NavigatorWidth, 400))
        SetSplitter(_rightSplit, If(_config.DrawingHeight > 0, _config.DrawingHeight, CInt(_rightSplit.Width * 0.75)))
        Dim symbolWidth = If(_config.SymbolPanelWidth > 0, _config.SymbolPanelWidth, 360)
        ' The symbol panel width is measured from the right edge: 1000 wide, 360 panel and a
        ' 4-pixel splitter give 636.
        SetSplitter(_canvasSplit, _canvasSplit.Width - symbolWidth - _canvasSplit.SplitterWidth)
        SetSplitter(_symbolPanel.Splitter, If(_config.SymbolListHeight > 0, _config.SymbolListHeight, 160))

        Dim args = Program.CommandLine
        ' The second command-line element is opened when it names an existing file or folder;
        ' otherwise the start window is deferred with BeginInvoke so it opens after OnShown
        ' returns.
        If args.Length > 1 AndAlso (File.Exists(args(1)) OrElse Directory.Exists(args(1))) Then
            OpenProject(args(1))
        ElseIf _config.ShowStartWindow Then
            BeginInvoke(New Action(Sub() ShowStartWindow()))
        End If
        ' The listener is allowed only after the first-open decision has been made.
        _listenAllowed = True
        UpdateOpenListener()
    End Sub

    Private ReadOnly Property IsIdle As Boolean
        '' The open listener is only active when nothing is happening.
        Get
            ' Idle means listening is allowed, the form is alive, and no project is open, loading
            ' or being chosen in the open dialog.
            Return _listenAllowed AndAlso Not IsDisposed AndAlso Not Disposing _
                AndAlso _project Is Nothing AndAlso Not _isLoading AndAlso Not _inOpenDialog
        End Get
    End Property

    ''' <summary>
    ''' Creates a token source and starts listening only when none exists; when the window stops
    ''' being idle, it cancels, disposes and clears the source, so the next idle period starts a
    ''' fresh one.
    ''' </summary>
    Private Sub UpdateOpenListener()
        If IsIdle Then
            If _listenCts Is Nothing Then
                _listenCts = New Threading.CancellationTokenSource()
                ListenForOpen(_listenCts.Token)
            End If
        ElseIf _listenCts IsNot Nothing Then
            _listenCts.Cancel()
            _listenCts.Dispose()
            _listenCts = Nothing
        End If
    End Sub

    '' Another start asked us to open a file.
    Private Sub OpenFromExplorer(path As String)
        AppLog.Write("Open handoff: opening {0} from another start", path)
        ' Restores a minimized window and brings it to the front before opening the path.
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
        ' While the start window is open, the path is stored in _pendingOpen and the start window
        ' is closed instead of opening the path here.
        If _startForm IsNot Nothing Then
            _pendingOpen = path
            _startForm.Close()
        Else
            OpenProject(path)
        End If
    End Sub

End Class
End Namespace
