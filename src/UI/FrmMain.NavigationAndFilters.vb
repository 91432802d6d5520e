Option Strict On
Imports GalriLia.Edb
Imports GalriLia.Model
Imports GalriLia.Projects

Namespace UI
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>The "i" tile: renders the info icon at the given size (at least 16 pixels).</summary>
    Private Shared Function InfoIcon(size As Integer) As Bitmap
        ' Smaller sizes are raised, e.g. size 0 gives a 16x16 bitmap. The caller owns the returned
        ' bitmap.
        size = Math.Max(16, size)
        Dim bmp As New Bitmap(size, size)
        Using g = Graphics.FromImage(bmp)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            ' The system icon is scaled to the requested size before drawing.
            Using ico As New Icon(SystemIcons.Information, New Size(size, size))
                g.DrawIcon(ico, New Rectangle(0, 0, size, size))
            End Using
        End Using
        Return bmp
    End Function

    Private Sub Show3D(show As Boolean)
        _view3D.Visible = show
        _canvas.Visible = Not show
        If show Then
            _view3D.BringToFront()
            ' the Layout tab keeps its own Project3D; bring it up to date with _project
            If _project IsNot Nothing AndAlso _layoutProject IsNot _project Then LoadLayout()
            ' a page's space may have been requested while the layout editor was hidden:
            ' if so fit it now the model is on screen (unless it is already shown)
            If _pendingSpace IsNot Nothing Then
                Dim s As LayoutSpace = _pendingSpace
                ' Cleared before showing, so the postponed fit runs only once.
                _pendingSpace = Nothing
                ' Skipped when already shown, so the user's current view is not refit.
                If s IsNot _view3D.Space Then _view3D.ShowSpace(s)
            End If
        Else
            _canvas.BringToFront()
        End If
        ' The symbol panel follows the selection of whichever view is now visible.
        If _miSymbolPanel.Checked AndAlso _project IsNot Nothing Then
            If show
                _symbolPanel.ShowPart(_view3D.SelectedPart)
            Else
                _symbolPanel.ShowFunction(_canvas.SelectedFunction)
            End If
        End If
    End Sub

    ' a space picked in the layout panel is shown in the 3D view
    Private Sub OnLayoutSpaceSelected(space As LayoutSpace) Handles _layoutPanel.SpaceSelected
        If space IsNot Nothing Then ShowSpaceWhenOpen(space)
    End Sub

    ''' <summary>Show <paramref name="space"/> in the layout editor. Fits it on screen when
    ''' the Layout tab is shown; otherwise the fit is postponed until <see cref="Show3D"/>
    ''' runs on tab entry.</summary>
    Private Sub ShowSpaceWhenOpen(space As LayoutSpace)
        If _navTabs.SelectedTab Is _tpLayout Then
            ' Cleared so a later tab entry cannot refit an older space over this one.
            _pendingSpace = Nothing
            If space IsNot _view3D.Space Then _view3D.ShowSpace(space)
        Else
            _pendingSpace = space
        End If
    End Sub

    ' selecting a part (from the tree) selects it in the scene and shows its info
    Private Sub OnLayoutPartSelected(part As Part3D) Handles _layoutPanel.PartSelected
        _view3D.SelectedPart = part
        ShowPartInfo(part)
        If _miSymbolPanel.Checked Then _symbolPanel.ShowPart(part)
    End Sub

    ' activating (double-click) brings the part front and centre
    Private Sub OnLayoutPartActivated(part As Part3D) Handles _layoutPanel.PartActivated
        _view3D.SelectedPart = part
        _view3D.ZoomToPart(part)
    End Sub

    ' visibility checkboxes changed - let the 3D view dim the disabled parts
    Private Sub OnLayoutVisibility() Handles _layoutPanel.VisibilityChanged
        _view3D.VisibilityChanged()
    End Sub

    ' a 3D view key toggled a display option - keep the checkboxes in sync
    Private Sub On3DOptionsChanged() Handles _view3D.OptionsChanged
        ' Values are copied only when they differ; the checkboxes follow the view, not the other
        ' way round.
        If _miTransparency.Checked <> _view3D.ShowTransparency Then _miTransparency.Checked = _view3D.ShowTransparency
        If _miEdges.Checked <> _view3D.ShowEdges Then _miEdges.Checked = _view3D.ShowEdges
        ' Door animation has no checkbox; it is only kept in the configuration.
        _config.DoorAnimation = _view3D.AnimateDoors
    End Sub

    ''' <summary>Bring the page with the part's function forward (switching to the Pages tab),
    ''' frame the part in 2D, and show its symbol in the panel. Used when a part is activated
    ''' in 3D.</summary>
    Private Sub On3DPartActivated(part As Part3D) Handles _view3D.PartActivated
        If _project Is Nothing OrElse part Is Nothing Then Exit Sub
        Dim fn As EdbRecord = PageFunctionFor(part)
        ' PageOf is called only when a function was found.
        Dim page As Sheet = If(fn Is Nothing, Nothing, _project.PageOf(fn))
        If page Is Nothing Then
            _view3D.ZoomToPart(part)            ' not page-wired: still frame it in 3D
            _lblStatus.Text = Lang.GetText("Layout.NoPage", "{0}: on no page", part.Name)
            Exit Sub
        End If
        _navTabs.SelectedTab = _tpPages
        NavigateTo(page)
        _canvas.SelectFunction(fn)
        ' flash the symbol around its symbol point
        _canvas.Flash(fn.GetPointOrZero(60762))
        If _miSymbolPanel.Checked Then _symbolPanel.ShowFunction(fn)
        _lblStatus.Text = Lang.GetText("Layout.ToPage", "{0} on {1}  (Alt+Left = back)", part.Name, page.ToString)
    End Sub

    ''' <summary>The function record on a page that a 3D part stands for: the part itself or,
    ''' for a wire, its start part, else the nearest parent with a record. It resolves to the
    ''' function shown on a page (<see cref="OnPageFunction"/>). Nothing is returned when no
    ''' such function is on a page.</summary>
    Private Function PageFunctionFor(part As Part3D) As EdbRecord
        Dim p As Part3D = part
        ' A wire stands for its start part. A wire without one is skipped at the check below and
        ' the walk climbs to its parents.
        If p.Wire IsNot Nothing AndAlso p.Wire.StartPart IsNot Nothing Then p = p.Wire.StartPart
        While p IsNot Nothing
            If p.Record IsNot Nothing AndAlso p.Wire Is Nothing Then
                Dim fn As EdbRecord = OnPageFunction(p.Record)
                If fn IsNot Nothing Then Return fn
            End If
            ' The walk ends at the root; Nothing when no ancestor resolves to a placed function.
            p = p.Parent
        End While
        Return Nothing
    End Function

    ''' <summary>The function of a so-called "logischer Verbund" that is shown on a page: the main
    ''' function when it is placed, otherwise a function of the verbund with 60195=2 that is on a
    ''' page, else any other function of the verbund that is.</summary>
    Private Function OnPageFunction(r As EdbRecord) As EdbRecord
        Dim main As EdbRecord = _project.MainFunctionOf(r)
        If main IsNot Nothing AndAlso _project.PageOf(main) IsNot Nothing Then Return main
        Dim parts As List(Of EdbRecord) = _project.OtherParts(r)
        ' Records lacking 60195 read as 0 and never match this first choice.
        Dim other = parts.FirstOrDefault(Function(x) x.GetInt(60195, 0) = 2 AndAlso _project.PageOf(x) IsNot Nothing)
        If other Is Nothing Then
            other = parts.FirstOrDefault(Function(x) _project.PageOf(x) IsNot Nothing)
        End If
        Return other
    End Function

    ' a part was clicked in the 3D view
    Private Sub On3DPartClicked(part As Part3D) Handles _view3D.PartClicked
        ' selecting a part in 3D pulls the layout tree to it, so it shows its position,
        ' documents and marker points
        _layoutPanel.SelectPart(part)
        ShowPartInfo(part)
        If _miSymbolPanel.Checked Then _symbolPanel.ShowPart(part)
    End Sub

    Private Sub ShowPartInfo(part As Part3D)
        If part Is Nothing Then Exit Sub
        Dim text As String = part.Name
        ' Nothing when the part has no record; the check below covers that.
        Dim label As String = part.Record?.GetUser(20100, 1)
        If Not String.IsNullOrEmpty(label) Then text &= "  -  " & label
        If part.Fill IsNot Nothing Then text &= "  -  " & part.Fill.ToString
        Dim mn, mx As Vec3
        ' The size is shown only when bounds exist, e.g. mn (0,0,0) and mx (600,400,2000) give
        ' "600 x 400 x 2000 mm".
        If part.WorldBounds(mn, mx, True) Then
            text &= "  -  " & Lang.GetText("Layout.Size", "{0:0} x {1:0} x {2:0} mm", mx.X - mn.X, mx.Y - mn.Y, mx.Z - mn.Z)
        End If
        _lblStatus.Text = text
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' The loading panel is re-centred only while it is shown.
        If _loading IsNot Nothing AndAlso _loading.Visible Then _loading.CenterIn(Me)
    End Sub

#Region "Closing / New"

    ''' <summary>Close the project currently open and free all resources used by it.
    ''' <param name="freeMemory">Release memory now and schedule a later collection</param>
    ''' </summary>
    Private Sub CloseProject(Optional freeMemory As Boolean = True)
        ' Captured before _project is cleared, so memory is only released when a project was
        ' actually open.
        Dim wasOpen As Boolean = _project IsNot Nothing
        StopWatcher()
        DiscardPending()
        _changeBar?.HideBar()
        _changedPages.Clear()
        _pdfCancel?.Cancel()

        _formsPanel.Clear() : _formsFilled = False : _devicesFilled = False : _articlesFilled = False : _tablesFilled = False

        _canvas.ShowSheet(Nothing, Nothing)
        _view3D.ShowSpace(Nothing)
        _layoutPanel.Clear() : _layoutProject = Nothing : _pendingSpace = Nothing
        _symbolPanel.Project = Nothing
        _back.Clear() : _forward.Clear() : UpdateHistoryMenu()
        _tvPages.SelectedNode = Nothing
        _tvPages.Nodes.Clear()
        ' While set, the SelectedIndexChanged handler ignores the clearing below.
        _filterUpdating = True
        For Each cb In FilterBoxes()
            cb.Items.Clear()
            cb.Enabled = False
        Next
        _filterUpdating = False
        _lvProps.Items.Clear()
        _lvArticles.Items.Clear() : _lvArticles.Columns.Clear()
        _lvDevices.Items.Clear() : _lvDevices.Groups.Clear()
        _cbTables.Items.Clear()
        ' With VirtualListSize 0 the list asks for no items from the fresh empty list.
        _dbRecords = new List(Of EdbRecord) : _lvRecords.VirtualListSize = 0
        _lvRecordProps.Items.Clear()

        ' Disposed only after every view above has dropped its reference to the project.
        If _project IsNot Nothing Then _project.Dispose()
        _project = Nothing
        _projectLanguage = Nothing : BuildProjectLanguageMenu()
        ' Saved while _currentRecent is still set, so its filter and last page are written.
        If _currentRecent IsNot Nothing Then _config.Save()
        _currentRecent = Nothing
        _renderer = Nothing
        Text = VersionX(False)
        EnableDisableMenus()
        UpdateOpenListener()
        ' OnFormClosed passes False, so no collection runs at exit.
        If wasOpen AndAlso freeMemory Then
            ReleaseMemory()
            ScheduleTrim()  ' collect again later, in the background
        End If
    End Sub

    ' runs a collection a while after a project was closed
    Private WithEvents _trimTimer As New Timer With {.Interval = 65000}

    Private Sub ScheduleTrim()
        ' Stop and Start restart the interval, so several closes in a row lead to one collection
        ' after the last one.
        _trimTimer.Stop()
        _trimTimer.Start()
    End Sub

    Private Sub OnTrimTimer(sender As Object, e As EventArgs) Handles _trimTimer.Tick
        _trimTimer.Stop()
        ' A tick during loading is dropped, not rescheduled.
        If _isLoading Then Exit Sub   ' a project is being loaded
        Dim before As Long = GC.GetTotalMemory(False)
        ' blocking collection without compacting
        GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced, True, False)
        GC.WaitForPendingFinalizers()
        ' The second collection frees objects whose finalizers just ran.
        GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced, True, False)

        Dim after As Long = GC.GetTotalMemory(False)
        ' 1048576 bytes make one MB, e.g. 52428800 bytes are logged as 50.0 MB.
        AppLog.Write("Unused buffers released: managed memory {0:0.0} MB -> {1:0.0} MB {2}", before / 1048576, after / 1048576, AppLog.Mem())
    End Sub

    Private Sub ReleaseMemory()
        Dim before As Long = GC.GetTotalMemory(False)
        ' CompactOnce compacts the large object heap in the next blocking full collection, then
        ' the setting reverts to Default by itself.
        Runtime.GCSettings.LargeObjectHeapCompactionMode = Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
        GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced, True, True)
        GC.WaitForPendingFinalizers()
        GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced, True, True)
        Dim after As Long = GC.GetTotalMemory(False)
        AppLog.Write("Project closed: managed memory {0:0.0} MB -> {1:0.0} MB {2}", before / 1048576, after / 1048576, AppLog.Mem())
        _lblStatus.Text = Lang.GetText("Close.Memory", "Project closed - memory in use {0:0.0} MB", after / 1048576)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopped first so no tick can reach a disposed timer; CloseProject(False) does not
        ' schedule one either.
        _trimTimer.Stop()
        _trimTimer.Dispose()
        CloseProject(False)
        DialogCenter.Uninstall()
        MyBase.OnFormClosed(e)
    End Sub

#End Region

#Region "Navigation tree"

    ''' <summary>The tree in the Pages tab: pages grouped by the structure levels (Location >
    ''' Function > page). Reset the filters, then fill them and the tree with pages.</summary>
    Private Sub FillNavigators()
        ' Setting SelectedIndex here would otherwise fire OnPageFilterChanged once per box.
        _filterUpdating = True
        Try
            For Each cb In FilterBoxes()
                cb.Items.Clear()
                cb.Items.Add(FilterItem.NoFilter)
                cb.SelectedIndex = 0
            Next
        Finally
            _filterUpdating = False
        End Try
        RefreshFilterLists()
        BuildPageTree()
    End Sub

    ' The three navigation dropdowns; FilterKinds holds the structure-level kind each filters on
    Private Function FilterBoxes() As ComboBox()
        ' The order is fixed: index i pairs with FilterKinds(i) and with the order of the values
        ' passed to ApplyPageFilter.
        Return New ComboBox() {_cbFilterFunction, _cbFilterLocation, _cbFilterDocument}
    End Function

    ' The value selected in a filter box, Nothing for "no filter"
    Private Shared Function FilterValue(cb As ComboBox) As String
        Return TryCast(cb.SelectedItem, FilterItem)?.Value
    End Function

    ''' <summary>True if the page carries the structure level with this full name</summary>
    Private Shared Function PageHasLevel(s As Sheet, kind As Integer, value As String) As Boolean
        For Each l In s.Levels
            ' Structure level names compare case-insensitively, as in the filter lists.
            If l.Kind = kind AndAlso String.Equals(l.FullName, value, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ' All pages that met the current filters, optionally ignoring filter <paramref name="skip"/>
    Private Function FilteredPages(Optional skip As Integer = -1) As List(Of Sheet)
        Dim result As New List(Of Sheet)
        If _project Is Nothing Then Return result
        Dim boxes = FilterBoxes()
        For Each s In _project.Pages
            Dim ok As Boolean = True
            For i = 0 To boxes.Length - 1
                ' Leaving out the box's own filter lets each dropdown list the alternatives to its
                ' current choice, narrowed only by the other filters.
                If i = skip Then Continue For
                Dim value As String = FilterValue(boxes(i))
                ' A page must match every active filter; one mismatch rejects it.
                If value IsNot Nothing AndAlso Not PageHasLevel(s, FilterKinds(i), value) Then ok = False : Exit For
            Next
            If ok Then result.Add(s)
        Next
        Return result
    End Function

    Private Function FilterActive() As Boolean
        Return FilterBoxes().Any(Function(cb) FilterValue(cb) IsNot Nothing)
    End Function

    ' (Re)fill the dropdowns lists, considering the currently selected filters.
    Private Sub RefreshFilterLists()
        If _project Is Nothing Then Exit Sub
        _filterUpdating = True
        Try
            Dim boxes = FilterBoxes()
            For i = 0 To boxes.Length - 1
                Dim cb = boxes(i)
                Dim selected As String = FilterValue(cb)
                ' Duplicates are dropped case-insensitively, and the first spelling met wins.
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim items As New List(Of FilterItem) From {FilterItem.NoFilter}
                For Each s In FilteredPages(i)      ' values of this filter, within the other filters
                    For Each l In s.Levels
                        If l.Kind = FilterKinds(i) AndAlso seen.Add(l.FullName) Then
                            Dim label As String = l.FullName & If(String.IsNullOrEmpty(l.Description), "", "  (" & l.Description & ")")
                            items.Add(New FilterItem(l.FullName, label))
                        End If
                    Next
                Next
                cb.BeginUpdate()
                cb.Items.Clear()
                For Each it In items : cb.Items.Add(it) : Next
                ' A previous choice that is no longer in the list falls back to index 0, "No
                ' filter".
                Dim idx As Integer = 0
                If selected IsNot Nothing Then
                    For j = 1 To items.Count - 1
                        If String.Equals(items(j).Value, selected, StringComparison.OrdinalIgnoreCase) Then idx = j : Exit For
                    Next
                End If
                cb.SelectedIndex = idx
                cb.EndUpdate()
                ' A box holding only "No filter" is disabled.
                cb.Enabled = items.Count > 1
            Next
        Finally
            _filterUpdating = False
        End Try
    End Sub

    Private Sub OnPageFilterChanged(sender As Object, e As EventArgs) Handles _cbFilterFunction.SelectedIndexChanged, _cbFilterLocation.SelectedIndexChanged, _cbFilterDocument.SelectedIndexChanged
        If _filterUpdating OrElse _project Is Nothing Then Exit Sub
        ' The lists are refreshed first, because BuildPageTree and SaveFilterToRecent read the
        ' resulting selections.
        RefreshFilterLists() : BuildPageTree() : SaveFilterToRecent()
    End Sub

    ''' <summary>Select the given values (function, location, document) in the filter boxes and
    ''' rebuild the tree. Returns the values that could not be set in this project.</summary>
    Private Function ApplyPageFilter(values As String()) As List(Of String)
        Dim missing As New List(Of String)
        Dim boxes = FilterBoxes()
        _filterUpdating = True
        Try
            For i = 0 To boxes.Length - 1
                ' values must hold at least one entry per box, in FilterBoxes order: function,
                ' location, document.
                Dim value As String = values(i)
                Dim idx As Integer = 0
                If Not String.IsNullOrEmpty(value) Then
                    For j = 1 To boxes(i).Items.Count - 1
                        Dim it = TryCast(boxes(i).Items(j), FilterItem)
                        If it IsNot Nothing AndAlso String.Equals(it.Value, value, StringComparison.OrdinalIgnoreCase) Then idx = j : Exit For
                    Next
                End If
                ' An empty box (no project loaded) is left alone, because setting SelectedIndex 0
                ' there would throw.
                If boxes(i).Items.Count > 0 Then boxes(i).SelectedIndex = idx
            Next
        Finally
            _filterUpdating = False
        End Try
        ' Refreshing can drop a value that no longer fits the other filters and reset it to "No
        ' filter", so missing values are only collected afterwards.
        RefreshFilterLists()
        For i = 0 To boxes.Length - 1
            If Not String.IsNullOrEmpty(values(i)) AndAlso Not String.Equals(FilterValue(boxes(i)), values(i), StringComparison.OrdinalIgnoreCase) Then missing.Add(values(i))
        Next
        BuildPageTree()
        Return missing
    End Function

#End Region

#Region "Recent menu"

    ' The key of a project in the recent list: its file or folder name
    Private Shared Function ProjectKey(path As String) As String
        ' TrimEnd makes a folder path with a trailing slash yield the folder name, e.g.
        ' "C:\Proj\A\" gives "A".
        Return IO.Path.GetFileName(path.TrimEnd("\"c, "/"c))
    End Function

    ''' <summary>Register the opened project in the recent list and restore the page filter and
    ''' the page it was last left on. If the project changed since then, the user is asked first.</summary>
    Private Sub RestoreRecentFilter(path As String, crc As UInteger)
        Dim key As String = ProjectKey(path)
        Dim fullPath As String = path
        Try
            ' GetFullPath throws on malformed paths.
            fullPath = IO.Path.GetFullPath(path)
        Catch ex As Exception
            ' keep the path as given
        End Try
        Dim previous As RecentProject = _config.FindRecent(key)
        ' Read before TouchRecent, which stores the new checksum into the same entry.
        Dim oldCrc As UInteger = If(previous Is Nothing, 0UI, previous.Crc)
        ' The key is only the file or folder name, so projects of the same name in different
        ' folders share one entry.
        _currentRecent = _config.TouchRecent(key, fullPath, crc)
        Dim hasPage As Boolean = Not String.IsNullOrEmpty(_currentRecent.LastPage)
        If _currentRecent.HasFilter() OrElse hasPage Then
            If _project.Pages.Count > 0 Then
                Dim restore As Boolean = True
                ' Ask only when both checksums are known and differ; 0 means none was recorded. A
                ' reload (_reloadState set) restores without asking.
                If oldCrc <> 0UI AndAlso crc <> 0UI AndAlso oldCrc <> crc AndAlso Not _reloadState.HasValue Then
                    ' The loading indicator is stopped before the message box opens.
                    _loading.Stop()
                    Dim what As New List(Of String)
                    If _currentRecent.HasFilter() Then what.Add(Lang.GetText("Recent.WhatFilter", "page filter {0}", _currentRecent.FilterText()))
                    If hasPage Then what.Add(Lang.GetText("Recent.WhatPage", "page {0}", _currentRecent.LastPage))
                    restore = MessageBox.Show(Me, Lang.GetText("Recent.Changed", "{0} has changed since it was last opened.\nLast time: {1}.\n\nTry to set these again?", key, String.Join(", ", what)),
                                              Lang.GetText("Recent.ChangedTitle", "Page filter"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
                End If
                If restore Then
                    Dim lastPage As String = _currentRecent.LastPage
                    If _currentRecent.HasFilter() Then
                        ' The argument order must match FilterBoxes.
                        Dim missing As List(Of String) = ApplyPageFilter(New String() {_currentRecent.FilterFunction, _currentRecent.FilterLocation, _currentRecent.FilterDocument})
                        If missing.Count > 0 Then
                            _lblStatus.Text = Lang.GetText("Recent.FilterMissing", "Page filter: {0} not found in this project, set to ""No filter""", String.Join(", ", missing))
                            AppLog.Write("UI: " & _lblStatus.Text)
                        End If
                    End If
                    If hasPage Then
                        Dim page As Sheet = _project.Pages.FirstOrDefault(Function(s) PageKey(s) = lastPage)
                        If page IsNot Nothing Then
                            NavigateTo(page)
                        Else
                            AppLog.Write("UI: last page {0} of {1} not found", lastPage, key)
                        End If
                    End If
                End If
                ' Records the filter actually applied, including any reset to "No filter"; it is
                ' written once by the Save below.
                SaveFilterToRecent(False)
            End If
        End If
        BuildRecentMenu()
        _config.Save()
    End Sub

    ' A page's key in the recent list: its structure levels, then "/" and its name
    Private Shared Function PageKey(s As Sheet) As String
        ' Level names are joined without a separator, e.g. levels "=A1" and "+L2" on page "3" give
        ' "=A1+L2/3".
        Return String.Concat(s.Levels.Select(Function(l) l.FullName)) & "/" & s.Name
    End Function

    Private Sub SaveFilterToRecent(Optional save As Boolean = True)
        If _currentRecent Is Nothing Then Exit Sub
        _currentRecent.FilterFunction = FilterValue(_cbFilterFunction)
        _currentRecent.FilterLocation = FilterValue(_cbFilterLocation)
        _currentRecent.FilterDocument = FilterValue(_cbFilterDocument)
        If save Then _config.Save()
    End Sub

    Private Sub BuildRecentMenu()
        ' Clear does not dispose the items, so the old items and their Click handlers are disposed
        ' here first.
        For Each item In _miRecent.DropDownItems.Cast(Of ToolStripItem).ToList : item.Dispose() : Next
        _miRecent.DropDownItems.Clear()
        Dim nr As Integer = 0, passedPinned As Boolean = False
        For Each rp In _config.MenuProjects()
            ' Add a separator bar before the first unpinned projects
            If Not rp.Pinned AndAlso Not passedPinned Then passedPinned = True : If nr > 0 Then _miRecent.DropDownItems.Add(New ToolStripSeparator)
            nr += 1
            ' Items 1 to 9 get mnemonics 1 to 9, item 10 gets mnemonic 0, later items none. A "&"
            ' in a file name is doubled so it shows literally.
            Dim name As String = (If(nr < 10, "&" & nr.ToString, If(nr = 10, "1&0", nr.ToString))) & "  " & rp.FileName.Replace("&", "&&")
            Dim mi = New ToolStripMenuItem(name) With {.ToolTipText = rp.FullPath}
            Dim recentItem = mi
            If rp.Pinned Then recentItem.Image = PinImage()
            ' The For Each variable is new in each iteration, so each item opens its own project.
            AddHandler recentItem.Click, Sub(s, ev) OpenProject(rp.FullPath)
            _miRecent.DropDownItems.Add(recentItem)
        Next
        If nr > 0 Then
            _miRecent.DropDownItems.Add(New ToolStripSeparator)
            Dim mi = New ToolStripMenuItem(Lang.GetText("Recent.Clear", "Clear list"))
            AddHandler mi.Click, AddressOf OnClearRecent
            _miRecent.DropDownItems.Add(mi)
        End If
        _miRecent.Enabled = nr > 0
    End Sub

    ''' <summary>Give the main menu items their glyph icons at the menu's image size; stops at
    ''' the first glyph that cannot be drawn.</summary>
    Private Sub SetMenuIcons()
        Dim ht As Integer = _menu.ImageScalingSize.Height
        Dim pairs As New List(Of (mi As ToolStripMenuItem, g As Integer)) From {
            (_miOpen, &HE838), (_miRecent, &HE81C), (_miClose, &HE711), (_miStartWindow, &HE8A7),
            (_miPrint, &HE749), (_miPrintPreview, &HE890), (_miExportPdfSmart, &HE8A5),
            (_miExportPdf, &HE8A5), (_miExportPng, &HE8B9), (_miExportJpg, &HE8B9), (_miExportTif, &HE8B9),
            (_miExportDxf, &HE70F), (_miExit, &HE7E8), (_miHelpContents, &HE897), (_miReportProblem, &HE7BA)}
        For Each p In pairs
            If p.mi Is Nothing Then Continue For
            Dim img = IconGlyphs.Image(p.g, ht, Nothing)
            ' Items after the first glyph that fails keep whatever image they had.
            If img Is Nothing Then Exit Sub
            p.mi.Image = img
        Next
    End Sub

#End Region

End Class
End Namespace
