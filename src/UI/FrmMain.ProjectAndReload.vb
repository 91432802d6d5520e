Imports GalriLia.DXF
Imports GalriLia.Layout
Imports GalriLia.Model
Imports GalriLia.Render

Namespace UI
Partial Public Class FrmMain
    Inherits Form

    ' The start window: the user picks a recent project, opens one or exits.
    Private Sub ShowStartWindow()
        If _isLoading Then Return
        Dim chosen As RecentProject = Nothing
        Dim browse = False
        Dim [exit] = False
        Using frm = New FrmStart(_config)
            ' _startForm points at the dialog only while it is shown. The Finally clears it even
            ' if ShowDialog throws, so it never refers to a disposed form.
            _startForm = frm
            Try
                frm.ShowDialog(Me)
            Finally
                _startForm = Nothing
            End Try
            chosen = frm.Chosen
            browse = frm.BrowseChosen
            [exit] = frm.ExitChosen
        End Using
        ' A path left in _pendingOpen while the start window was open wins over the choice made
        ' there, Exit included.
        If _pendingOpen IsNot Nothing Then
            Dim path = _pendingOpen
            _pendingOpen = Nothing
            BuildRecentMenu()
            OpenProject(path)
            Return
        End If
        If [exit] Then
            Close()
            Return
        End If
        BuildRecentMenu()
        If browse Then
            OnOpen(Me, EventArgs.Empty)
        ElseIf chosen IsNot Nothing Then
            OpenRecent(chosen)
        End If
    End Sub

    ' Sets a SplitContainer's divider within the two panels' minimum sizes, and only while
    ' the container has a usable size.
    Private Shared Sub SetSplitter(sc As System.Windows.Forms.SplitContainer, value As Integer)
        ' This is the largest divider distance that still leaves Panel2MinSize. Example: a
        ' vertical container 800 wide, Panel2MinSize 100 and SplitterWidth 4 gives 696. A value of
        ' 900 becomes 696, and a value of 10 with Panel1MinSize 25 becomes 25.
        Dim total = If(sc.Orientation = System.Windows.Forms.Orientation.Vertical, sc.Width, sc.Height) -
            sc.Panel2MinSize - sc.SplitterWidth
        ' A container that is too small, for example a minimized window of width 0, has no valid
        ' distance.
        If total <= sc.Panel1MinSize Then
            Return
        End If
        Try
            sc.SplitterDistance = Math.Max(sc.Panel1MinSize, Math.Min(total, value))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ' Window, splitter positions and column widths are saved when the window is closed.
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' A FormClosing handler cancelled the close, so nothing is stored and the listener stays
        ' as it is.
        If e.Cancel Then
            Return
        End If
        ' The remote-open listener is not needed once the window is closing.
        _listenAllowed = False
        UpdateOpenListener()
        _config.StoreWindow(Me)
        _config.NavigatorWidth = _split.SplitterDistance
        ' A collapsed panel's distance does not show the size the user chose, so the saved value
        ' is kept.
        If Not _rightSplit.Panel2Collapsed Then
            _config.DrawingHeight = _rightSplit.SplitterDistance
        End If
        If Not _canvasSplit.Panel2Collapsed Then
            ' Stored as the right panel's width: 1000 wide, divider at 700 and splitter 4 gives
            ' 296.
            _config.SymbolPanelWidth = _canvasSplit.Width - _canvasSplit.SplitterDistance - _canvasSplit.SplitterWidth
            _config.SymbolListHeight = _symbolPanel.Splitter.SplitterDistance
        End If
        _config.StoreMenu(_menu)
        _config.StoreColumns(New ListView() {_lvProps, _lvDevices, _lvRecords, _lvRecordProps, _symbolPanel.ArticleList})
        _config.Save()
    End Sub

    ' A project file can also be dropped onto the running program.
    Protected Overrides Sub OnDragEnter(e As DragEventArgs)
        MyBase.OnDragEnter(e)
        ' Without the Copy effect the drop is refused and OnDragDrop is not raised.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Protected Overrides Sub OnDragDrop(e As DragEventArgs)
        MyBase.OnDragDrop(e)
        ' Only the first dropped file is opened. A drop without a file list gives Nothing here.
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files IsNot Nothing AndAlso files.Length > 0 Then
            OpenProject(files(0))
        End If
    End Sub

    ' -- Open project --------------------------------------------------------------------

    Private Sub OnOpen(sender As Object, e As EventArgs)
        Using dlg = New OpenFileDialog()
            dlg.Filter = Lang.GetText("Open.FilterProjects", "EPLAN projects") & " (*.zw1;*.elk;*.elp;*.els)|*.zw1;*.elk;*.elp;*.els|" &
                         Lang.GetText("Open.FilterAll", "All files") & " (*.*)|*.*"
            dlg.Title = Lang.GetText("Open.Title", "Open EPLAN project")
            If Not String.IsNullOrEmpty(_config.LastFolder) AndAlso IO.Directory.Exists(_config.LastFolder) Then
                dlg.InitialDirectory = _config.LastFolder
            End If
            ' The flag is set before the listener update so that the update sees the dialog as
            ' open. The Finally resets it even if the dialog throws.
            _inOpenDialog = True
            UpdateOpenListener()
            Dim r As DialogResult
            Try
                r = dlg.ShowDialog(Me)
            Finally
                _inOpenDialog = False
            End Try
            ' While the dialog is open, showing a project read again waits.
            If r = DialogResult.OK Then
                OpenProject(dlg.FileName)
            Else
                ' After a cancel, the listener is brought back in line with the closed dialog.
                UpdateOpenListener()
            End If
        End Using
    End Sub

    Private Sub ShowProject(project As EplanProject, path As String, crc As UInt32,
                            Optional fingerprints As Dictionary(Of String, ULong) = Nothing)
        _project = project
        ' The project language is reset for every project shown; ApplyPending sets it again
        ' afterwards.
        _projectLanguage = Nothing
        _project.Language = CurrentLanguage()
        BuildProjectLanguageMenu()
        _renderer = New PageRenderer(_project)
        _symbolPanel.Project = _project
        ApplyRenderOptions()
        If _isLoading Then _loading.SetBusy(Lang.GetText("Open.FillingLists", "Filling the lists..."))
        FillNavigators()
        ApplyDebugTabs()
        ShowProjectProperties()
        LoadLayout()
        If _navTabs.SelectedTab Is _tpLayout Then Show3D(True)

        Text = If(String.IsNullOrEmpty(_project.ProjectName), VersionX(False), _project.ProjectName & " - " & VersionX(False))

        ScheduleTrim()
        Dim summary = Lang.GetText("Open.Summary", "{0}: {1} pages, {2} forms, {3} devices, {4} articles, plot frame {5}",
                          _project.ProjectName, _project.Pages.Count, _project.Forms.Count,
                          _project.Devices.Count, _project.Articles().Count,
                          If(_project.DefaultFrameName, Lang.GetText("Common.None", "(none)")))
        If _project.Pages.Count = 0 Then
            summary &= "  -  " & Lang.GetText("Open.NoPages", "this project has no pages; its forms (templates) are in the Forms tab")
        End If
        If _project.Warnings.Count > 0 Then
            summary &=
                "  -  " & Lang.GetText("Open.Warnings", "warnings: {0}", String.Join("; ", _project.Warnings))
        End If
        _lblStatus.Text = summary
        AppLog.Write("UI: " & summary)
        ' A project with only forms opens on the Forms tab.
        If _project.Pages.Count = 0 AndAlso _project.Forms.Count > 0 Then ShowFormsTab()
        RestoreRecentFilter(path, crc)
        RestoreAfterReload()
        ' The watcher starts last, with the fingerprints of the reading just shown, so its
        ' baseline matches what is on screen.
        StartWatcher(fingerprints)
    End Sub

    Private Sub UnmarkChangedPage(s As Sheet)
        Dim node = FindNode(_tvPages.Nodes, s)
        If node Is Nothing Then Return
        Dim key = NavIcons.PageKey(s.PageType)
        ' Color.Empty gives the node the tree's default text colour again.
        node.ForeColor = Color.Empty
        node.ImageKey = key
        node.SelectedImageKey = key
        node.ToolTipText = s.TypeText
    End Sub

    ' The page icon with a small orange dot bottom-right, built once per page kind and
    ' cached in the image list; settling the changed page changes the icon back.
    Private Function ChangedIconKey(pageKey As String) As String
        ' The "|changed" suffix caches one marked icon per page kind; later calls return at once.
        Dim changedKey = pageKey & "|changed"
        If _icons.Images.ContainsKey(changedKey) Then Return changedKey
        Dim iconSize = _icons.ImageSize
        Using bmp = New Bitmap(iconSize.Width, iconSize.Height, Imaging.PixelFormat.Format32bppPArgb)
            Using g = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                If _icons.Images.ContainsKey(pageKey) Then
                    ' The image taken from the list is disposed once it has been drawn.
                    Using pageIcon = _icons.Images(pageKey)
                        g.DrawImage(pageIcon, 0, 0, iconSize.Width, iconSize.Height)
                    End Using
                End If
                ' On a 16-pixel icon the dot is 8 wide, with a pen of about 1.3. The 0.5 offset
                ' keeps the pen's edge inside the bitmap.
                Dim diameter = Math.Max(5.0F, iconSize.Height * 0.5F)
                Dim dot = New RectangleF(iconSize.Width - diameter - 0.5F, iconSize.Height - diameter - 0.5F,
                                         diameter, diameter)
                Using fill = New SolidBrush(Color.FromArgb(235, 120, 0)),
                      edge = New Pen(Color.White, Math.Max(1.0F, diameter / 6.0F))
                    g.FillEllipse(fill, dot)
                    g.DrawEllipse(edge, dot)
                End Using
            End Using
            ' A clone is added because bmp is disposed at the end of the Using.
            _icons.Images.Add(changedKey, CType(bmp.Clone, Image))
        End Using
        Return changedKey
    End Function

    ' The fingerprints come with the project, or they are read in the background here;
    ' a project without an existing folder is not watched.
    Private Sub StartWatcher(Optional fingerprints As Dictionary(Of String, ULong) = Nothing)
        ' The old watcher and its handler are removed first, so only one watcher ever reports to
        ' this window.
        StopWatcher()
        If _project Is Nothing OrElse String.IsNullOrEmpty(_project.WatchFolder) OrElse Not IO.Directory.Exists(_project.WatchFolder) Then Return
        _watcher = New ProjectWatcher(_project.WatchFolder, Me)
        AddHandler _watcher.Changed, AddressOf OnProjectFilesChanged
        If fingerprints IsNot Nothing Then
            _baseline = System.Threading.Tasks.Task.FromResult(fingerprints)
        Else
            ' The task gets a local copy, so it fingerprints this project even if _project is
            ' replaced before the task runs.
            Dim project = _project
            _baseline = System.Threading.Tasks.Task.Run(Function() ProjectWatcher.Fingerprints(project))
        End If
    End Sub

    Private Sub StopWatcher()
        ' The follow-up flag is cleared too, so no extra reading runs for a project that is no
        ' longer watched.
        _baseline = Nothing
        _readAgain = False
        If _watcher IsNot Nothing Then
            ' The handler is removed before Dispose, so no late event reaches this form.
            RemoveHandler _watcher.Changed, AddressOf OnProjectFilesChanged
            _watcher.Dispose()
            _watcher = Nothing
        End If
    End Sub

    ' A project file changed on disk: the project is read again in the background. While a
    ' project is being loaded or exported to PDF, the watcher is asked to try again; while a
    ' reading runs, another one follows it.
    Private Sub OnProjectFilesChanged(lastFile As String)
        If _project Is Nothing Then Return
        ' The change is handed back to the watcher rather than dropped, so it is not lost while
        ' loading or exporting.
        If _isLoading OrElse _pdfCancel IsNot Nothing Then
            _watcher?.Retry()
            Return
        End If
        ' Changes that arrive during a reading only set the flag, so any number of them cause just
        ' one more reading.
        If _reading Then
            _readAgain = True
            Return
        End If
        ReadChangesInBackground(lastFile)
    End Sub

    ' Announces the project read again in the bar above the page; the user decides when to
    ' reload.
    Private Sub ShowPendingBar()
        Dim pd = _pending
        If pd Is Nothing Then Return
        Dim time = pd.Time.ToString("T")
        Dim links = PageLinks(pd.Project, pd.Changed)
        Dim message As String
        Dim link As String = Nothing
        ' Nothing means it is not known which pages changed; an empty list means no page changed.
        If pd.Changed Is Nothing Then
            message = Lang.GetText("Reload.ChangedUnknown", "The project was changed in EPLAN ({0}).", time)
        ElseIf pd.Changed.Count = 0 Then
            message = Lang.GetText("Reload.ChangedNoPage", "The project was changed in EPLAN ({0}); no page changed (lists, parts or settings).", time)
        Else
            message = Lang.GetText("Reload.ChangedPages", "The project was changed in EPLAN ({0}), {1} page(s) changed: ", time, pd.Changed.Count)
            ' The "more" text appears only when fewer links are shown than pages changed. For
            ' example, 11 changed with 8 links gives " and 3 more". Keys not found also count as
            ' more.
            link = MoreText(pd.Changed.Count, links.Count)
        End If
        ' link may be Nothing here; VB concatenation treats Nothing as an empty string.
        If pd.Removed > 0 Then link &= " " & Lang.GetText("Reload.Removed", "{0} removed.", pd.Removed)
        _changeBar.AutoReload = _miAutoReload.Checked
        _changeBar.ShowMessage(message, links, link, True, 0)
        _lblStatus.Text = Lang.GetText("Reload.Waiting", "The project was changed in EPLAN ({0}): Reload in the bar above the page shows the changes", time)
    End Sub

    ' The changed pages as links for the bar: the page path or form name together with the
    ' page's key, at most eight; keys that are not found are left out.
    Private Shared Function PageLinks(project As EplanProject, keys As List(Of String)) As List(Of (Text As String, Target As String))
        Dim links As New List(Of (Text As String, Target As String))
        If keys Is Nothing OrElse project Is Nothing Then Return links
        ' GroupBy before ToDictionary keeps the first sheet for each key, compared ignoring case,
        ' so duplicate keys do not make ToDictionary throw. Pages come before forms, so a page
        ' wins over a form with the same key.
        Dim byKey = project.Pages.Concat(project.Forms).GroupBy(Function(x) x.StableKey, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First, StringComparer.OrdinalIgnoreCase)
        ' Take(8) is applied before the lookup, so keys that are not found leave fewer than eight
        ' links.
        For Each key In keys.Take(8)
            Dim page As Sheet = Nothing
            If byKey.TryGetValue(key, page) Then
                Dim path = If(page.Kind = SheetKind.Form, Lang.GetText("Reload.Form", "form {0}", page.Name),
                    String.Concat(String.Concat(page.Levels.Select(Function(l) l.FullName)), "/", page.Name))
                links.Add((path, key))
            End If
        Next
        Return links
    End Function

    Private Shared Function MoreText(total As Integer, shown As Integer) As String
        If total <= shown Then Return Nothing
        Return Lang.GetText("Reload.More", " and {0} more", total - shown)
    End Function

    ' Drops the project read again without showing it.
    Private Sub DiscardPending()
        ' The timer stops even when nothing is pending, so it cannot fire for a reading already
        ' handled.
        _swapTimer.Stop()
        If _pending Is Nothing Then Return
        AppLog.Write("UI: the project read again is not shown (ignored or replaced)")
        ' The reading was never shown, so its project is disposed here.
        _pending.Project.Dispose()
        _pending = Nothing
        If _changeBar IsNot Nothing AndAlso _changeBar.Visible Then _changeBar.HideBar()
    End Sub

    ' Shows the project read again as soon as that is possible.
    Private Sub OnSwapTimer(sender As Object, e As EventArgs)
        If _pending Is Nothing Then
            _swapTimer.Stop()
            Return
        End If
        If CanShowPending() Then
            _swapTimer.Stop()
            ApplyPending(Nothing, False)
        End If
    End Sub

    ' The project may be swapped when nothing is being loaded or exported, the open dialog
    ' is closed and the window can take the focus.
    Private Function CanShowPending() As Boolean
        ' CanFocus is false while the window is disabled, for example under a modal dialog.
        Return Not _isLoading AndAlso _pdfCancel Is Nothing AndAlso Not _inOpenDialog AndAlso CanFocus
    End Function

    ' Shows the project read again; showKey is the page to show afterwards, byUser tells
    ' that the user asked for the reload.
    Private Sub ApplyPending(showKey As String, Optional byUser As Boolean = False)
        Dim pd = _pending
        If pd Is Nothing OrElse _project Is Nothing Then Return
        If Not CanShowPending() Then
            ' Not possible now: the timer tries again.
            _swapTimer.Start()
            Return
        End If
        ' _pending is cleared before the swap starts, so a failure below does not try the same
        ' reading again.
        _pending = Nothing
        _swapTimer.Stop()
        Dim shown = _canvas.Sheet
        ' The page is remembered by its stable key and a form by its name. RestoreAfterReload,
        ' called from ShowProject, uses this and then clears it.
        _reloadState = (If(shown IsNot Nothing AndAlso shown.Kind = SheetKind.Page, shown.StableKey, Nothing),
            If(shown IsNot Nothing AndAlso shown.Kind = SheetKind.Form, shown.Name, Nothing),
            _canvas.SaveView(), _navTabs.SelectedTab)
        ' The history is kept as keys because its Sheet objects belong to the project that is
        ' closed below. Keys no longer in the new project drop out of back and forward.
        Dim back = _back.Select(Function(x) x.StableKey).ToList()
        Dim forward = _forward.Select(Function(x) x.StableKey).ToList()
        ' Read before the old project is closed, since both are used after CloseProject.
        Dim language = _projectLanguage
        Dim path = _project.SourcePath
        AppLog.Write("UI: showing the project as read again")
        ' The wait cursor is shown while the project is swapped.
        BeginBusy()
        _applyingReload = True
        Try
            CloseProject(True)
            ' The marks are replaced by this reading's changes, not added to the old ones.
            _changedPages.Clear()
            If pd.Changed IsNot Nothing Then
                For Each key In pd.Changed
                    _changedPages.Add(key)
                Next
            End If
            _changedAt = pd.Time
            ShowProject(pd.Project, path, pd.Crc, pd.Fingerprints)
            ' The project language chosen before is kept only if the new project still offers it.
            If Not String.IsNullOrEmpty(language) AndAlso _project.ProjectLanguages().Any(Function(l) l = language) Then SetProjectLanguage(language)
            _back.Clear()
            _forward.Clear()
            Dim byKey = _project.Pages.Concat(_project.Forms).GroupBy(Function(x) x.StableKey, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First, StringComparer.OrdinalIgnoreCase)
            For Each key In back
                Dim target As Sheet = Nothing
                If byKey.TryGetValue(key, target) Then _back.Add(target)
            Next
            For Each key In forward
                Dim target As Sheet = Nothing
                If byKey.TryGetValue(key, target) Then _forward.Add(target)
            Next
            UpdateHistoryMenu()
            If showKey IsNot Nothing Then
                Dim page As Sheet = Nothing
                ' If the page is not in the project anymore, the page shown stays.
                If byKey.TryGetValue(showKey, page) Then NavigateTo(page)
            End If
            ' The page now shown has been seen: its change mark goes.
            Dim shownNow = _canvas.Sheet
            ' Remove returns True only if the page was marked, so the tree node is touched only
            ' then.
            If shownNow IsNot Nothing AndAlso _changedPages.Remove(shownNow.StableKey) Then UnmarkChangedPage(shownNow)
            If byUser Then
                _changeBar.HideBar()
                _lblStatus.Text = ReloadedText(pd)
            Else
                ShowReloadedBar(pd)
            End If
        Catch ex As Exception
            AppLog.WriteError("Showing the project read again", ex)
            ' Cleared so that a later ShowProject does not restore a view from this failed swap.
            _reloadState = Nothing
            CloseProject(True)
            _lblStatus.Text = Lang.GetText("Open.FailedStatus", "Open failed - see {0}", AppLog.LogFile)
        Finally
            _applyingReload = False
            EndBusy()
        End Try
        EnableDisableMenus()
    End Sub

    Private Sub ShowReloadedBar(pd As PendingReload)
        Dim time = pd.Time.ToString("T")
        Dim links = PageLinks(_project, pd.Changed)
        Dim message As String
        Dim link As String = Nothing
        If pd.Changed Is Nothing Then
            message = Lang.GetText("Reload.DoneUnknown", "Read again after a change in EPLAN ({0}).", time)
        ElseIf pd.Changed.Count = 0 Then
            message = Lang.GetText("Reload.DoneNoPage", "Read again after a change in EPLAN ({0}); no page changed.", time)
        Else
            message = Lang.GetText("Reload.DonePages", "Read again after a change in EPLAN ({0}), {1} page(s) changed (marked in the page tree): ", time, pd.Changed.Count)
            link = MoreText(pd.Changed.Count, links.Count)
        End If
        If pd.Removed > 0 Then link &= " " & Lang.GetText("Reload.Removed", "{0} removed.", pd.Removed)
        _changeBar.AutoReload = _miAutoReload.Checked
        _changeBar.ShowMessage(message, links, link, False, 20000)
        _lblStatus.Text = ReloadedText(pd)
    End Sub

    Private Shared Function ReloadedText(pd As PendingReload) As String
        Dim time = pd.Time.ToString("T")
        If pd.Changed Is Nothing OrElse pd.Changed.Count = 0 Then
            Return Lang.GetText("Open.Reloaded", "The project was changed in another program (EPLAN) and has been read again ({0})", time)
        End If
        Return Lang.GetText("Open.ReloadedPages", "The project was changed in EPLAN and has been read again ({0}): {1} page(s) changed, marked with an orange dot in the page tree until you have looked at them", time, pd.Changed.Count)
    End Function

    ' A link in the bar shows the changed page: with a reload pending, the project read
    ' again is shown first, otherwise the page is looked for in the current project.
    Private Sub OnChangedPageClicked(key As String)
        If String.IsNullOrEmpty(key) Then Return
        If _pending IsNot Nothing Then
            ApplyPending(key, True)
            Return
        End If
        If _project Is Nothing Then Return
        Dim page = _project.Pages.Concat(_project.Forms).FirstOrDefault(Function(p) String.Equals(p.StableKey, key, StringComparison.OrdinalIgnoreCase))
        If page IsNot Nothing Then NavigateTo(page)
    End Sub

    ' The automatic-reload switch in the menu keeps the bar in step with it; switched on, a
    ' pending reload is shown at once.
    Private Sub OnAutoReloadMenu(sender As Object, e As EventArgs)
        If _changeBar IsNot Nothing Then _changeBar.AutoReload = _miAutoReload.Checked
        If _miAutoReload.Checked AndAlso _pending IsNot Nothing Then ApplyPending(Nothing, False)
    End Sub

    ' After the reload the page, the zoom and the active tab are back where they were before
    ' the reload, if the page still exists.
    Private Sub RestoreAfterReload()
        If Not _reloadState.HasValue OrElse _project Is Nothing Then Return
        Dim state = _reloadState.Value
        _reloadState = Nothing
        Dim target As Sheet = Nothing
        If state.Item1 IsNot Nothing Then
            target = _project.Pages.FirstOrDefault(Function(p) p.StableKey = state.Item1)
        ElseIf state.Item2 IsNot Nothing Then
            target = _project.Forms.FirstOrDefault(Function(f) String.Equals(f.Name, state.Item2, StringComparison.OrdinalIgnoreCase))
        End If
        If target IsNot Nothing Then
            ' NavigateTo may not switch pages, so the view is restored only when the target is
            ' really shown.
            If _canvas.Sheet IsNot target Then NavigateTo(target)
            If _canvas.Sheet Is target Then _canvas.RestoreView(state.Item3)
        End If
        ' The tab is restored only if it is still in the tab control.
        If state.Item4 IsNot Nothing AndAlso _navTabs.TabPages.Contains(state.Item4) AndAlso _navTabs.SelectedTab IsNot state.Item4 Then _navTabs.SelectedTab = state.Item4
    End Sub

    ' The busy state is counted: the wait cursor stays until the counter is back at zero.
    Private Sub BeginBusy()
        _busy += 1
        Cursor = Cursors.WaitCursor
    End Sub

    Private Sub EndBusy()
        ' An extra EndBusy leaves the counter at zero instead of going negative.
        _busy = Math.Max(0, _busy - 1)
        ' EndBusy can run from a Finally after the window is gone, so the cursor is only set on a
        ' live window.
        If _busy = 0 AndAlso Not IsDisposed Then
            Cursor = Cursors.Default
        End If
    End Sub

    ' -- Layout page: 3D view in the tab ------------------------------------------------

    Private Sub OnNavTabChanged(sender As Object, e As EventArgs) Handles _navTabs.SelectedIndexChanged
        ' Tab changes before the 3D view exists are ignored.
        If _view3D Is Nothing Then Return
        Show3D(_navTabs.SelectedTab Is _tpLayout)
        ShowLayoutInfo()
    End Sub

    Private Sub OnLayoutMessage() Handles _layoutPanel.MessageChanged
        ShowLayoutInfo()
    End Sub

    Private Sub ShowLayoutInfo()
        Dim message = _layoutPanel.Message
        _lblLayoutInfo.Text = message
        _lblLayoutInfo.ToolTipText = Lang.GetText("Layout.Hint",
                                         "Left drag: rotate, right drag: pan, wheel: zoom, F / F5: fit, right click: menu, 1 / 3 / 7 / 0: views")
        _lblLayoutInfo.Visible = _navTabs.SelectedTab Is _tpLayout AndAlso Not String.IsNullOrEmpty(message)
        ' Mono does not lay the strip out again by itself here; the label would overlap the status text.
        _status.PerformLayout()
    End Sub

End Class
End Namespace
