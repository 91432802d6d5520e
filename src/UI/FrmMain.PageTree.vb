Imports GalriLia.Model
Imports GalriLia.Render

Namespace UI
Partial Public Class FrmMain
    Inherits Form

    Private _renderer As PageRenderer
    Private _formsFilled As Boolean
    Private _changedAt As DateTime
    ' set while a reload is being applied, so that switching pages then does not
    ' clear the "changed" marks
    Private _applyingReload As Boolean
    ' the recent-projects entry of the currently open project
    Private _currentRecent As RecentProject

    '#19: pinned projects open behind this action-menu button
    Private _pinImage As Image

    Private Function PinImage() As Image
        If _pinImage IsNot Nothing Then Return _pinImage
        _pinImage = IconGlyphs.Image(&HE840, _menu.ImageScalingSize.Height, Nothing)
        ' If no glyph image is available, a pin is drawn by hand. The result is cached, so this
        ' runs only once.
        If _pinImage Is Nothing Then
            Dim s = _menu.ImageScalingSize
            Dim bmp As New Bitmap(Math.Max(16, s.Width), Math.Max(16, s.Height))
            Using g = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                ' Drawing is done in a 16x16 unit box. A 24x24 bitmap is scaled by 1.5.
                g.ScaleTransform(bmp.Width / 16.0F, bmp.Height / 16.0F)
                ' pin on a diagonal
                g.TranslateTransform(8.0F, 8.0F)
                ' The shapes are drawn around the origin, which is now the center, so the rotation
                ' turns them about the middle.
                g.RotateTransform(35.0F)
                Using body As New SolidBrush(Color.FromArgb(70, 110, 170)),
                      outline As New Pen(Color.FromArgb(60, 60, 60), 1.2F)
                    g.FillRectangle(body, -2.5F, -7.0F, 5.0F, 6.0F)
                    g.FillRectangle(body, -4.5F, -1.5F, 9.0F, 2.0F)
                    g.DrawLine(outline, 0.0F, 0.5F, 0.0F, 7.0F)
                End Using
            End Using
            _pinImage = bmp
        End If
        Return _pinImage
    End Function

    Private Sub OnClearRecent(sender As Object, e As EventArgs)
        ' Pinned entries and the entry of the open project are kept.
        _config.RecentProjects.RemoveAll(Function(r) Not r.Pinned AndAlso r IsNot _currentRecent)
        BuildRecentMenu()
        _config.Save()
    End Sub

    Private Sub OpenRecent(r As RecentProject)
        If r Is Nothing OrElse String.IsNullOrEmpty(r.FullPath) Then Return
        ' A project path can be a file or a directory.
        If IO.File.Exists(r.FullPath) OrElse IO.Directory.Exists(r.FullPath) Then
            OpenProject(r.FullPath)
        ElseIf MessageBox.Show(Me, Lang.GetText("Recent.NotFound", "{0}\n\nwas not found. Remove it from the recent projects?", r.FullPath),
                Lang.GetText("Recent.Title", "Recent projects"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            _config.RemoveRecent(r)
            BuildRecentMenu()
            _config.Save()
        End If
    End Sub

#Region "page tree"

    ''' <summary>Text color of a changed page in the tree: the orange of the dot on its icon (ChangedIconKey).</summary>
    Private Shared ReadOnly ChangedPageColor As Color = Color.FromArgb(235, 120, 0)

    ''' <summary>Stable identity of a tree node's path.</summary>
    ''' <remarks>Page nodes carry their <see cref="Sheet"/> as Tag; structure nodes are
    ''' keyed by the texts of their full path.</remarks>
    Private Shared Function PageNodeKey(n As TreeNode) As Object
        If TypeOf n.Tag Is Sheet Then Return n.Tag
        Dim path As New List(Of String)
        Dim cur = n
        While cur IsNot Nothing AndAlso cur.Parent IsNot Nothing
            path.Insert(0, cur.Text)
            cur = cur.Parent
        End While
        ' The root has no parent and so adds no text, which leaves an empty path for the root
        ' itself. For a node "A" under "=P", the key is "=P" & ChrW(1) & "A". The separator keeps
        ' ("ab","c") apart from ("a","bc") unless texts contain it.
        Return If(path.Count = 0, DirectCast("<project>", Object), String.Join(ChrW(1), path))
    End Function

    ''' <summary>
    ''' Fills the page tree. The structures build the hierarchy (single-level or
    ''' multilevel, as assigned in the project: "Identifying letter",
    ''' "Plant structure", "Document", ...), grouped by their values. All node kinds
    ''' respect the page filter.
    ''' </summary>
    Private Sub BuildPageTree()
        If _project Is Nothing Then Return
        _tvPages.BeginUpdate()
        _tvPages.Nodes.Clear()

        Dim root = New TreeNode(_project.ProjectName) With {.ImageKey = "project", .SelectedImageKey = "project"}
        root.ToolTipText = Lang.GetText("Pages.ProjectNode", "Project")
        _tvPages.Nodes.Add(root)

        'structure nodes keyed by the full path of their parts keep rows with the
        'same value in several branches from merging
        Dim nodes As New Dictionary(Of String, TreeNode)(StringComparer.OrdinalIgnoreCase)
        Dim pages = FilteredPages(-1)

        For Each s As Sheet In pages
            Dim parent = root, key = ""

            For Each level As StructurePart In s.Levels
                ' The key grows with each level, so a structure value under different parents gets
                ' its own node. For levels X then Y the key is ChrW(1) & "X" & ChrW(1) & "Y".
                key &= ChrW(1) & level.FullName
                Dim node As TreeNode = Nothing
                If Not nodes.TryGetValue(key, node) Then
                    Dim ik = NavIcons.StructureKey(level.Kind)
                    Dim text = level.Name & If(String.IsNullOrEmpty(level.Description), "", " (" & level.Description & ")")
                    node = New TreeNode(text) With {.ImageKey = ik, .SelectedImageKey = ik, .ToolTipText = level.KindText}
                    nodes(key) = node
                    parent.Nodes.Add(node)
                End If
                parent = node
            Next

            Dim key2 = NavIcons.PageKey(s.PageType)
            Dim pageNode = New TreeNode(s.ToString()) With {.Tag = s, .ImageKey = key2, .SelectedImageKey = key2, .ToolTipText = s.TypeText}
            If _changedPages.Count > 0 AndAlso _changedPages.Contains(s.StableKey) Then
                pageNode.ForeColor = ChangedPageColor
                Dim ck = ChangedIconKey(key2)
                pageNode.ImageKey = ck
                pageNode.SelectedImageKey = ck
                pageNode.ToolTipText &= "  -  " & Lang.GetText("Reload.ChangedTip", "changed in EPLAN ({0})", _changedAt.ToString("T"))
            End If
            parent.Nodes.Add(pageNode)
        Next

        root.ExpandAll()
        If FilterActive() Then
            root.Text = _project.ProjectName & "  (" & pages.Count & " of " & _project.Pages.Count & " pages)"
        End If

        'restore the selection of the current page
        If _canvas.Sheet IsNot Nothing Then
            ' A current page that the filter hides has no node, so nothing is selected.
            Dim cur = FindNode(_tvPages.Nodes, _canvas.Sheet)
            If cur IsNot Nothing Then
                _tvPages.SelectedNode = cur
                cur.EnsureVisible()
            End If
        End If
        ' With nothing selected, the top of the tree is scrolled into view.
        If _tvPages.SelectedNode Is Nothing AndAlso _tvPages.Nodes.Count > 0 Then
            _tvPages.Nodes(0).EnsureVisible()
        End If
        _tvPages.EndUpdate()
    End Sub

    Private Sub OnTreeSelect(sender As Object, e As TreeViewEventArgs) Handles _tvPages.AfterSelect
        Dim s = TryCast(e.Node?.Tag, Sheet)
        ' When the selection is restored in code, the node's sheet is already on the canvas, so it
        ' is not rendered again or added to history.
        If s IsNot Nothing AndAlso s IsNot _canvas.Sheet Then ShowSheet(s)
    End Sub

    ''' <summary>A node's checkbox selects/deselects the whole subtree below it - so a
    ''' function or structure level can be selected straight from the navigation pane.</summary>
    Private _checking As Boolean

    Private Sub OnTreeCheck(sender As Object, e As TreeViewEventArgs) Handles _tvPages.AfterCheck
        ' Setting Checked in code raises AfterCheck again with Action Unknown, so only a user
        ' click spreads down the subtree. The _checking flag also stops nested events while
        ' SetChecked runs. Parent nodes are never updated from their children.
        If _checking OrElse e.Action = TreeViewAction.Unknown Then Return
        _checking = True
        Try
            _tvPages.BeginUpdate()
            SetChecked(e.Node.Nodes, e.Node.Checked)
        Finally
            _tvPages.EndUpdate()
            _checking = False
        End Try
    End Sub

    Private Shared Sub SetChecked(nodes As TreeNodeCollection, value As Boolean)
        For Each n As TreeNode In nodes
            n.Checked = value
            SetChecked(n.Nodes, value)
        Next
    End Sub

#End Region

#Region "keyboard navigation (Page Up / Page Down)"

    Private Sub OnCanvasKeyDown(sender As Object, e As KeyEventArgs) Handles _canvas.KeyDown
        Select Case e.KeyCode
            Case Keys.PageUp
                GoToAdjacentSheet(-1)
                e.Handled = True
            Case Keys.PageDown
                GoToAdjacentSheet(1)
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Page Up/Down step through the project pages or form sheets,
    ''' honoring the page filter - the way to go through all pages in order.
    ''' </summary>
    Private Sub GoToAdjacentSheet(stepBy As Integer)
        Dim cur = _canvas.Sheet
        If _project Is Nothing OrElse cur Is Nothing Then Return
        Dim list As List(Of Sheet) = If(cur.Kind = SheetKind.Page, _project.Pages, _project.Forms)
        If cur.Kind = SheetKind.Page AndAlso FilterActive() Then
            Dim filtered = FilteredPages(-1)
            ' If the current page is hidden by the filter, stepping uses the unfiltered list so
            ' Page Up/Down does not get stuck.
            If filtered.Contains(cur) Then list = filtered
        End If
        Dim i = list.IndexOf(cur)
        If i < 0 Then Return
        Dim j = i + stepBy
        ' There is no wrap-around at either end; only the status line changes.
        If j < 0 OrElse j >= list.Count Then
            _lblStatus.Text = If(stepBy < 0, Lang.GetText("Nav.FirstPage", "This is the first page"), Lang.GetText("Nav.LastPage", "This is the last page"))
            Return
        End If
        ' Selecting the tree node shows the sheet through AfterSelect. A sheet without a node in
        ' the tree is shown directly.
        Dim node = FindNode(_tvPages.Nodes, list(j))
        If node IsNot Nothing Then
            _tvPages.SelectedNode = node
            node.EnsureVisible()
        Else
            ShowSheet(list(j))
        End If
        ' Focus goes back to the canvas so further Page Up/Down keys reach OnCanvasKeyDown after
        ' the tree selection changed.
        _canvas.Focus()
    End Sub

#End Region

#Region "hyperlink navigation"

    Private Sub NavigateTo(s As Sheet)
        If s Is Nothing OrElse _project Is Nothing Then Return
        If s IsNot _canvas.Sheet Then
            Dim node = FindNode(_tvPages.Nodes, s)
            If node IsNot Nothing Then
                _tvPages.SelectedNode = node
                node.EnsureVisible()
            End If
            ' Selecting the node may already have shown the sheet through AfterSelect. This check
            ' keeps it from being rendered twice.
            If _canvas.Sheet IsNot s Then ShowSheet(s)
        End If
        _canvas.Focus()
    End Sub

    Private Sub OnLinkClicked(link As PageLink) Handles _canvas.LinkClicked
        If link Is Nothing OrElse link.Target Is Nothing Then Return
        NavigateTo(link.Target)
        '#25: after following a link, mark the referenced graphic object / plug / text
        If link.TargetPos.HasValue Then _canvas.Flash(link.TargetPos.Value)
        _lblStatus.Text = If(link.Description, link.Text) & "  (Alt+Left = back)"
    End Sub

#End Region

#Region "page history (Alt+Left/Right)"

    Private Const MaxHistory As Integer = 100
    Private _historyMove As Boolean
    '#26: the sheet info of the current page (without the last hyperlink hint)

    Private Sub GoBack()
        If _back.Count = 0 Then Return
        Dim s = _back(_back.Count - 1)
        _back.RemoveAt(_back.Count - 1)
        ' The page being left goes on the forward list, making the move reversible.
        If _canvas.Sheet IsNot Nothing Then _forward.Add(_canvas.Sheet)
        MoveInHistory(s)
    End Sub

    Private Sub GoForward()
        If _forward.Count = 0 Then Return
        Dim s = _forward(_forward.Count - 1)
        _forward.RemoveAt(_forward.Count - 1)
        If _canvas.Sheet IsNot Nothing Then _back.Add(_canvas.Sheet)
        MoveInHistory(s)
    End Sub

    Private Sub MoveInHistory(target As Sheet)
        ' While this flag is set, ShowSheet neither pushes to the back list nor clears the forward
        ' list. GoBack and GoForward have already moved the entries themselves.
        _historyMove = True
        Try
            NavigateTo(target)
        Finally
            _historyMove = False
        End Try
        UpdateHistoryMenu()
    End Sub

    Private Sub UpdateHistoryMenu()
        _miBack.Enabled = _back.Count > 0
        _miForward.Enabled = _forward.Count > 0
    End Sub

#End Region

    Private Shared Function FindNode(nodes As TreeNodeCollection, s As Sheet) As TreeNode
        For Each n As TreeNode In nodes
            If n.Tag Is s Then Return n
            Dim f = FindNode(n.Nodes, s)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    Private Sub ShowSheet(s As Sheet)
        Dim current = _canvas.Sheet
        ' A new navigation pushes the page being left and drops the oldest entry beyond
        ' MaxHistory, 100. It also clears the forward list.
        If Not _historyMove AndAlso current IsNot Nothing AndAlso current IsNot s Then
            _back.Add(current)
            If _back.Count > MaxHistory Then _back.RemoveAt(0)
            _forward.Clear()
        End If
        UpdateHistoryMenu()
        '#15: visiting a changed page marks it as checked
        If Not _applyingReload AndAlso current IsNot Nothing AndAlso current IsNot s _
                AndAlso _changedPages.Count > 0 AndAlso _changedPages.Remove(current.StableKey) Then
            UnmarkChangedPage(current)
        End If
        AppLog.Write("Show sheet {0} {1} ({2} objects, {3} functions)", s.Name, s.Record.Ref, _project.InstancesOf(s).Count, _project.FunctionsOf(s).Count)
        ' BeginBusy and EndBusy are paired through Finally, so a render failure does not leave the
        ' busy state set.
        BeginBusy()
        Try
            _canvas.ShowSheet(_renderer, s)
            _symbolPanel.ShowFunction(Nothing)
        Finally
            EndBusy()
        End Try
        ShowSheetInfo(s)
        ' The forms panel is only synced once it has been filled.
        If s.Kind = SheetKind.Form AndAlso _formsFilled Then _formsPanel.SelectSheet(s)
        ' remember the last page of the current project (project pages only)
        If s.Kind = SheetKind.Page AndAlso _currentRecent IsNot Nothing Then _currentRecent.LastPage = PageKey(s)
    End Sub

    ''' <summary>
    ''' Writes the sheet info to the status bar: sheet name, type, object counts and,
    ''' for pages, the plot frame. Also remembers it.
    ''' </summary>
    Private Sub ShowSheetInfo(s As Sheet)
        Dim info = Lang.GetText("Sheet.Info", "{0} ({1}) - {2} graphic objects, {3} functions", s.Name, s.TypeText, _project.InstancesOf(s).Count, _project.FunctionsOf(s).Count)
        If s.Kind = SheetKind.Page Then
            info &= Lang.GetText("Sheet.Frame", ", plot frame {0}", If(_project.FrameFor(s)?.Name, Lang.GetText("Common.None", "(none)")))
        End If
        'record types the renderer does not draw yet
        If _renderer.Unhandled.Count > 0 Then
            ' An entry reads like "type 12 x3", with the record type and how often it was skipped.
            info &= "  -  " & Lang.GetText("Sheet.NotDrawn", "not yet drawn: {0}",
                String.Join(", ", _renderer.Unhandled.Select(Function(kv) "type " & kv.Key & " x" & kv.Value)))
        End If
        _lblStatus.Text = info
        ' This is kept separately because link clicks overwrite the status label with a hint.
        _pageInfo = info
    End Sub

    ''' <summary>
    ''' Pages or form sheets for the export/print commands: all pages that are
    ''' checked in the navigation tree (recursively). When none is checked, a form
    ''' sheet shown in the drawing area, else the pages below the selected node, else
    ''' the current sheet.
    ''' </summary>
    Private Function SelectedSheets() As List(Of Sheet)
        Dim result As New List(Of Sheet)
        If _project Is Nothing Then Return result
        For Each n As TreeNode In _tvPages.Nodes
            CollectChecked(n, result)
        Next
        'when nothing is checked, a form sheet shown in the drawing area is used
        If result.Count = 0 AndAlso _canvas.Sheet IsNot Nothing AndAlso _canvas.Sheet.Kind = SheetKind.Form Then
            result.Add(_canvas.Sheet)
            Return result
        End If
        If result.Count = 0 Then
            ' Selecting the project node collects every page shown in the tree, which respects the
            ' filter.
            If _tvPages.SelectedNode IsNot Nothing Then CollectSheets(_tvPages.SelectedNode, result)
        End If
        ' The result is empty only when no sheet is shown.
        If result.Count = 0 AndAlso _canvas.Sheet IsNot Nothing Then result.Add(_canvas.Sheet)
        Return result
    End Function

    Private Shared Sub CollectChecked(n As TreeNode, list As List(Of Sheet))
        Dim s = TryCast(n.Tag, Sheet)
        If s IsNot Nothing AndAlso n.Checked Then list.Add(s)
        For Each child As TreeNode In n.Nodes
            CollectChecked(child, list)
        Next
    End Sub

    Private Shared Sub CollectSheets(n As TreeNode, list As List(Of Sheet))
        Dim s = TryCast(n.Tag, Sheet)
        If s IsNot Nothing Then list.Add(s)
        For Each child As TreeNode In n.Nodes
            CollectSheets(child, list)
        Next
    End Sub

    Private Sub ShowProjectProperties()
        ' Without a project record, the list keeps its previous content.
        If _project.ProjectRecord Is Nothing Then Return
        ShowRecordProperties(_project.ProjectRecord, _lvProps)
    End Sub

    Private Sub ShowRecordProperties(r As GalriLia.Edb.EdbRecord, lv As ListView)
        lv.BeginUpdate()
        lv.Items.Clear()
        ' sort numerically by property id, then by array index
        For Each p In r.UserProps.OrderBy(Function(x) x.Pid).ThenBy(Function(x) x.Index)
            lv.Items.Add(New ListViewItem(New String() {
                p.Pid.ToString() & PropertyNames.Suffix(p.Pid),
                p.Index.ToString(),
                PropertyNames.FormatValue(p.Pid, _project.FormatDateTime(p.Pid, _project.Text(p.ValueText()))),
                "user"}))
        Next
        lv.EndUpdate()
    End Sub

    Private Sub FillArticles()
        _lvArticles.BeginUpdate()
        _lvArticles.Items.Clear()
        ' Columns are rebuilt on each fill because the column set depends on the data.
        _lvArticles.Columns.Clear()
        Dim arts = _project.Articles()
        If arts.Count = 0 Then
            _lvArticles.Columns.Add("Info", 600)
            _lvArticles.Items.Add("This project contains no article data (the Article table is empty).")
            _lvArticles.EndUpdate()
            Return
        End If
        ' a fixed column set first, then the ten most common other user properties
        Dim pids As New List(Of Integer) From {22001, 22004, 22007, 22003, 22002, 22008, 22017, 22011}
        ' The count is per property occurrence, so an article with several indexes of one id
        ' counts more than once. Ties go to the lower id.
        Dim more = arts.SelectMany(Function(r) r.UserProps).
            Where(Function(p) Not pids.Contains(p.Pid)).GroupBy(Function(p) p.Pid).
            OrderByDescending(Function(g) g.Count()).ThenBy(Function(g) g.Key).Select(Function(g) g.Key).Take(10).ToList()
        ' The ten picked by frequency are then shown in id order.
        more.Sort()
        pids.AddRange(more)
        For Each pid In pids
            _lvArticles.Columns.Add(PropertyNames.Caption(pid), If(pid = 22004, 320, 110))
        Next
        For Each r In arts
            Dim cells As New List(Of String)
            For Each pid In pids
                ' Only array index 0 is shown. A missing value becomes an empty cell.
                cells.Add(If(_project.FormatDateTime(pid, _project.Text(r.GetUser(pid, 0))), ""))
            Next
            _lvArticles.Items.Add(New ListViewItem(cells.ToArray()) With {.Tag = r})
        Next
        _lvArticles.EndUpdate()
    End Sub

    Private Sub FillDevices()
        _lvDevices.BeginUpdate()
        _lvDevices.Items.Clear()
        _lvDevices.Groups.Clear()
        ' one group per identifying letter
        Dim groups As New Dictionary(Of String, ListViewGroup)(StringComparer.OrdinalIgnoreCase)
        ' Devices are sorted by letter so that groups are added in that order. A Nothing letter
        ' sorts as empty and goes to the "?" group.
        For Each d In _project.Devices.OrderBy(Function(x) If(x.Letter, ""), StringComparer.OrdinalIgnoreCase)
            Dim letter As String = If(String.IsNullOrEmpty(d.Letter), "?", d.Letter)
            Dim group As ListViewGroup = Nothing
            If Not groups.TryGetValue(letter, group) Then
                group = New ListViewGroup(letter, "Identifying letter " & letter)
                groups(letter) = group
                _lvDevices.Groups.Add(group)
            End If
            ' the article name of the first part number found in the project's articles
            Dim artName As String = ""
            ' The first part number with a matching article wins. The name stays empty if none
            ' matches.
            For Each pn In d.PartNumbers
                Dim r = _project.ArticleByPartNumber(pn)
                If r IsNot Nothing Then
                    artName = If(_project.Text(r.GetUser(22004, 0)), "")
                    Exit For
                End If
            Next
            Dim item As New ListViewItem(New String() {d.Tag, d.LayoutPath, String.Join(", ", d.Sheets.Select(Function(s) s.Name)),
                String.Join(", ", d.PartNumbers), artName, If(d.TechnicalData, ""), If(d.FunctionText, "")}, group) With {.Tag = d, .ImageKey = "device"}
            _lvDevices.Items.Add(item)
        Next
        ' The placeholder item has no group.
        If _project.Devices.Count = 0 Then _lvDevices.Items.Add("No devices in this project.")
        _lvDevices.EndUpdate()
    End Sub

End Class
End Namespace
