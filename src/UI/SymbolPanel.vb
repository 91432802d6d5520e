' Shows the articles behind a picked schematic function or 3D part, and a detail tree for the
' selected article. ShowFunction and ShowPart (which hands wires to ShowWire) store what is shown,
' clear the list and details, set the header, then call FillArticles. FillArticles selects the
' first row, which fires OnArticleSelected and then ShowArticle to build the owner-drawn detail
' tree. While ShowArticle builds that tree, _filling stops Remember from storing expand/collapse
' events, so only user actions reach _config.ExpandedGroups. RefreshContent replays the last Show
' call, and double-click or Ctrl+C copies text to the clipboard.
Imports System.Runtime.InteropServices
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace UI
Public Class SymbolPanel
    Private _project As EplanProject
    Private _config As AppConfig
    ''' <summary>
    ''' Together with _part, this remembers what is shown so RefreshContent can rebuild it. ShowPart
    ''' sets both, while ShowFunction clears _part.
    ''' </summary>
    Private _function As EdbRecord
    Private _part As Part3D
    ''' <summary>
    ''' True only while ShowArticle rebuilds the tree, so the AfterExpand/AfterCollapse events
    ''' raised by ApplyExpansion are not saved as user choices.
    ''' </summary>
    Private _filling As Boolean
    'Fixed column where values start, so the two halves of the column
    'match up down the whole tree (and it adapts when the panel is resized).
    Private _valueX As Integer = 160
    'Minimum height of the header label (one text line + padding); its own
    'height grows when a long+full text needs more lines.
    Private _headerHeight As Integer
    ''' <summary>
    ''' One tooltip instance is reused for every "Copied" confirmation from either control.
    ''' </summary>
    Private ReadOnly _copyTip As New ToolTip()

    Public Sub New()
        InitializeComponent()
    End Sub

    'Sets the header text and grows the header with it — the Create-order
    'line on the main symbol can be several lines long.
    Private Sub SetHeader(text As String)
        ' The first call captures the designer height as the minimum, and later calls never change
        ' it.
        If _headerHeight = 0 Then _headerHeight = _lblHeader.Height
        _lblHeader.Text = text
        Dim pad = _lblHeader.Padding
        ' The wrap width is at least 50 px, so a very narrow label still gets a usable measuring
        ' width.
        Dim w = Math.Max(50, _lblHeader.ClientSize.Width - pad.Horizontal)
        Dim h = TextRenderer.MeasureText(If(text, ""), _lblHeader.Font,
            New Size(w, Integer.MaxValue),
            TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl).Height + pad.Vertical + 2
        ' The height is clamped between the base height and four times it. For example, with a
        ' base of 24 and a measured 130, Min(130, 96) gives 96 and Max(24, 96) gives 96.
        _lblHeader.Height = Math.Max(_headerHeight, Math.Min(h, _headerHeight * 4))
    End Sub

    Public Property Config As AppConfig
        Get
            Return _config
        End Get
        Set(value As AppConfig)
            _config = value
        End Set
    End Property

    'The article list — MainForm puts the add-article context menu on it.
    Public ReadOnly Property ArticleList As ListView
        Get
            Return _lvArticles
        End Get
    End Property

    'The split container — MainForm tracks the info/articles split fraction.
    Public ReadOnly Property Splitter As SplitContainer
        Get
            Return _split
        End Get
    End Property

    Public Property Project As EplanProject
        Get
            Return _project
        End Get
        Set(value As EplanProject)
            _project = value
            ' A new project resets the panel to its hint state, so no function from the old
            ' project stays on screen.
            ShowFunction(Nothing)
        End Set
    End Property

    'Shows the articles carrying device f (its main symbol).
    Public Sub ShowFunction(f As EdbRecord)
        _function = f
        _part = Nothing

        ' The list and details are cleared before the guard below, so the early return never
        ' leaves stale articles visible.
        _lvArticles.BeginUpdate()
        _lvArticles.Items.Clear()
        _lvArticles.EndUpdate()
        ClearDetails()

        If _project Is Nothing OrElse f Is Nothing Then
            SetHeader(If(_project Is Nothing, "", Lang.GetText("Symbol.ClickHint", "Click a symbol on the page")))
            Return
        End If

        ' If(a, b) falls back only on Nothing, so the header tries main's tag, then f's tag, then
        ' a placeholder. An empty-string tag is kept as it is.
        Dim main = _project.MainFunctionOf(f)
        Dim header = If(EplanProject.TagWithStructure(main),
            If(EplanProject.TagWithStructure(f), Lang.GetText("Symbol.NoTag", "(no device tag)")))
        Dim details = New List(Of String)
        ' User value 20011 of the main function is flattened to one line. SetHeader may still wrap
        ' it.
        Dim create = _project.Text(main.GetUser(20011, 0))
        If create <> "" Then
            details.Add(create.Replace(vbCrLf, " ").Replace(vbLf, " "))
        End If
        Dim mainSheet = _project.PageOf(main)
        ' The main symbol's page is added only when f is a different record than main, which is a
        ' reference comparison.
        If main IsNot f AndAlso mainSheet IsNot Nothing Then
            details.Add(Lang.GetText("Symbol.MainOn", "main symbol on {0}", mainSheet.ToString()))
        End If
        SetHeader(header & If(details.Count > 0,
            Environment.NewLine & String.Join("  -  ", details), ""))
        ' The list uses DeviceArticles of the clicked function f, while the header describes main.
        FillArticles(_project.DeviceArticles(f))
    End Sub

    'Shows the articles carrying the part p's function.
    Public Sub ShowPart(p As Part3D)
        If _project Is Nothing OrElse p Is Nothing OrElse p.Record Is Nothing Then
            ShowFunction(Nothing)
            ' ShowFunction(Nothing) set the schematic hint, and this replaces it with the 3D hint
            ' whenever a project is loaded.
            If _project IsNot Nothing Then _
                SetHeader(Lang.GetText("Symbol.ClickPartHint", "Click a part in the 3D view or in the tree"))
            Return
        End If
        _function = p.Record
        _part = p
        _lvArticles.BeginUpdate()
        _lvArticles.Items.Clear()
        _lvArticles.EndUpdate()
        ClearDetails()
        ' Wires take their own path. _function and _part are already set, so RefreshContent
        ' replays the wire view too.
        If p.Wire IsNot Nothing Then
            ShowWire(p)
            Return
        End If
        '1st Step: Get the articles of the device
        Dim main = p.Record
        Dim uses = _project.ArticlesOf(main)
        '2nd Step: If nothing is specified, take the ones of the parents
        Dim articleHolder As Part3D = Nothing
        ' The search walks up the parent chain, and the first ancestor whose record has at least
        ' one article wins. articleHolder records that ancestor for the header.
        If uses.Count = 0 Then
            Dim q = p.Parent
            Do While q IsNot Nothing
                Dim qrec = q.Record
                If qrec IsNot Nothing Then
                    Dim qUses = _project.ArticlesOf(qrec)
                    If qUses.Count > 0 Then
                        uses = qUses
                        articleHolder = q
                        Exit Do
                    End If
                End If
                q = q.Parent
            Loop
        End If
        ' This is the main function of the article holder if one was found, otherwise of the
        ' part's own record. The fallback below uses DeviceArticles only when nothing was found
        ' and this main function differs from the part's record.
        Dim mainFunction = _project.MainFunctionOf(If(articleHolder?.Record, main))
        '3rd Step: If not found (e.g. Background function) get the .ef main function
        If uses.Count = 0 AndAlso mainFunction IsNot Nothing AndAlso mainFunction IsNot main Then _
            uses = _project.DeviceArticles(main)
        'Header text
        Dim texts As New List(Of String)
        Dim tag = EplanProject.TagWithStructure(main)
        ' TrimStart removes any run of leading '=', '+' and '-'. For tag "=A1+B2-K1" and part name
        ' "A1+B2-K1 relay", "A1+B2-K1" is contained, so the tag is not repeated.
        If Not String.IsNullOrEmpty(tag) AndAlso
           Not p.Name.Contains(tag.TrimStart("="c, "+"c, "-"c)) Then texts.Add(tag)
        If articleHolder IsNot Nothing Then texts.Add(Lang.GetText("Symbol.ArticleOf", "article of {0}", articleHolder.Name))
        Dim mainSheet = If(mainFunction Is Nothing, Nothing, _project.PageOf(mainFunction))
        If mainSheet IsNot Nothing Then texts.Add(Lang.GetText("Symbol.MainOn", "main symbol on {0}", mainSheet.ToString()))
        If p.Fill IsNot Nothing Then texts.Add(p.Fill.ToString())
        SetHeader(p.Name & If(texts.Count > 0, Environment.NewLine & String.Join("  -  ", texts), ""))
        FillArticles(uses)
    End Sub

    'Shows a picked wire of the route model: its connection, colour/cross
    'section/lead and its article. The Info-panel details only fit devices,
    'so wires get a small text summary in the header instead.
    Private Sub ShowWire(p As Part3D)
        ' A missing end name shows as "?", so the connection line always has both sides.
        Dim info = p.Wire
        Dim lines As New List(Of String) From {
            (If(info.FromName, "?") & " → " & If(info.ToName, "?"))}
        Dim props As New List(Of String)
        If Not String.IsNullOrEmpty(info.ColourCode) Then props.Add(info.ColourCode)
        If Not String.IsNullOrEmpty(info.CrossSection) Then props.Add(Layout3D.CrossSectionText(info.CrossSection))
        If Not String.IsNullOrEmpty(info.OuterDiameter) Then props.Add("Ø " & info.OuterDiameter)
        If info.Length > 0 Then props.Add(Lang.GetText("Symbol.WireLength", "length {0}", Layout3D.LengthText(info.Length)))
        If props.Count > 0 Then lines.Add(String.Join("  -  ", props))
        If info.Ducts.Count > 0 Then
            ' Each duct name is cut before its first two-spaces-and-parenthesis, so "Duct 3
            ' (40x60)" gives "Duct 3". Because i > 0 is required, a name that starts with that
            ' sequence stays whole.
            Dim routeNames = info.Ducts.Select(
                Function(d)
                    Dim n = If(d.Name, "")
                    Dim i = n.IndexOf("  (", StringComparison.Ordinal)
                    Return If(i > 0, n.Substring(0, i), n)
                End Function)
            lines.Add(Lang.GetText("Symbol.WireRoute", "Routing path: {0}", String.Join("; ", routeNames)))
        End If
        SetHeader(String.Join(Environment.NewLine, lines))
        ' A wire carries at most one article, its part number with quantity 1. An empty part
        ' number falls through to the "(no articles)" row.
        Dim uses As New List(Of EplanProject.ArticleUse)()
        If Not String.IsNullOrEmpty(info.PartNumber) Then _
            uses.Add(New EplanProject.ArticleUse() With {.PartNumber = info.PartNumber, .Quantity = 1, .Position = 1})
        FillArticles(uses)
    End Sub

    'Fills the article table — an article number missing from the edb gets
    'no link (plain text), like in the Create project dialog.
    Private Sub FillArticles(uses As List(Of EplanProject.ArticleUse))
        _lvArticles.BeginUpdate()
        For Each u In uses
            ' The looked-up record, or Nothing, goes into the row's Tag. OnArticleSelected uses it
            ' to choose between full details and a plain number.
            Dim art = _project.ArticleWithTemplates(u.PartNumber, Nothing)
            Dim desc As String
            If art IsNot Nothing Then
                desc = If(_project.Text(art.GetUser(22004, 0)), "")
            Else
                desc = Lang.GetText("Symbol.NotInArticles", "(not in the project's article data)")
            End If
            _lvArticles.Items.Add(New ListViewItem({u.PartNumber, u.Quantity.ToString(), desc}) With {.Tag = art})
        Next
        ' The placeholder row is added only for an empty list. It is never selected, and its Tag
        ' is Nothing.
        If uses.Count = 0 Then _lvArticles.Items.Add(
            New ListViewItem({Lang.GetText("Symbol.NoArticles", "(no articles)"), "", ""}) With {.ForeColor = Drawing.Color.DimGray})
        _lvArticles.EndUpdate()
        'Select the first article, so the details below show something right away
        If uses.Count > 0 Then _lvArticles.Items(0).Selected = True
    End Sub

    Public Sub RefreshContent()
        ' The selected row index is kept across the rebuild, defaulting to 0 when nothing is
        ' selected.
        Dim selRow = If(_lvArticles.SelectedIndices.Count > 0, _lvArticles.SelectedIndices(0), 0)
        If _part IsNot Nothing Then ShowPart(_part) Else ShowFunction(_function)
        ' Row 0 is already selected by FillArticles, so only later rows that still exist after the
        ' refresh are reselected.
        If selRow > 0 AndAlso selRow < _lvArticles.Items.Count Then _lvArticles.Items(selRow).Selected = True
    End Sub

    Private Sub OnArticleSelected(sender As Object, e As EventArgs) Handles _lvArticles.SelectedIndexChanged
        ' SelectedIndexChanged also fires when the old selection is removed, with an empty
        ' selection.
        If _lvArticles.SelectedItems.Count = 0 Then Return
        Dim item = _lvArticles.SelectedItems(0)
        Dim a = TryCast(item.Tag, EdbRecord)
        'A number without a matching article gets no link — only its number.
        If a Is Nothing Then
            ClearDetails()
            _lblArticle.Text = item.Text
            Return
        End If
        ShowArticle(a)
    End Sub

    Private Sub ClearDetails()
        _tvDetails.Nodes.Clear()
        _lblArticle.Text = ""
    End Sub

    Private Sub ShowArticle(a As EdbRecord)
        ' The article label shows user value 22001 of the record.
        _lblArticle.Text = a.GetUser(22001, 0)
        Dim groups = ArticleDetails.Build(_project, a)
        ' The Finally block resets _filling and ends the update even if building the details
        ' throws, so Remember is not left muted.
        _filling = True
        _tvDetails.BeginUpdate()
        Try
            _tvDetails.Nodes.Clear()
            For Each g In groups
                _tvDetails.Nodes.Add(MakeNode(g))
            Next
            ApplyExpansion(_tvDetails.Nodes)
            ' The value column is measured after expansion, across all levels, so that OnDrawNode
            ' aligns every leaf.
            _valueX = ValueColumn(_tvDetails.Nodes)
            If _tvDetails.Nodes.Count > 0 Then _tvDetails.Nodes(0).EnsureVisible()
        Finally
            _tvDetails.EndUpdate()
            _filling = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds nodes recursively. Groups get child nodes, and leaves get a "caption: value" tooltip.
    ''' The DetailNode stays in Tag for drawing, copying and remembering expansion.
    ''' </summary>
    Private Shared Function MakeNode(d As DetailNode) As TreeNode
        Dim node As New TreeNode(d.Caption) With {.Tag = d}
        If d.IsGroup Then
            node.NodeFont = Nothing
            For Each c In d.Children
                node.Nodes.Add(MakeNode(c))
            Next
        Else
            node.ToolTipText = d.Caption & ": " & d.Value
        End If
        Return node
    End Function

    ''' <summary>
    ''' A stored choice in ExpandedGroups overrides the group's default, but only when the group has
    ''' a Key. Children are set first, and Collapse(True) leaves their states alone, so a collapsed
    ''' parent keeps its sub-groups' remembered states.
    ''' </summary>
    Private Sub ApplyExpansion(nodes As TreeNodeCollection)
        For Each node As TreeNode In nodes
            Dim d = TryCast(node.Tag, DetailNode)
            If d IsNot Nothing AndAlso d.IsGroup Then
                Dim exp = d.ExpandedByDefault
                Dim stored As Boolean
                If _config IsNot Nothing AndAlso d.Key IsNot Nothing AndAlso
                   _config.ExpandedGroups.TryGetValue(d.Key, stored) Then
                    exp = stored
                End If
                ApplyExpansion(node.Nodes)
                If exp Then node.Expand() Else node.Collapse(True)
            End If
        Next
    End Sub

    Private Sub OnAfterExpand(sender As Object, e As TreeViewEventArgs) Handles _tvDetails.AfterExpand
        Remember(e.Node, True)
    End Sub

    Private Sub OnAfterCollapse(sender As Object, e As TreeViewEventArgs) Handles _tvDetails.AfterCollapse
        Remember(e.Node, False)
    End Sub

    Private Sub Remember(n As TreeNode, expanded As Boolean)
        ' Events during ShowArticle, events without a config, and groups without a Key are not
        ' persisted.
        If _filling OrElse _config Is Nothing Then Return
        Dim d = TryCast(n?.Tag, DetailNode)
        If d IsNot Nothing AndAlso d.Key IsNot Nothing Then _
            _config.ExpandedGroups(d.Key) = expanded
    End Sub

    'Width of the detail names column (the widest name, including the indentation
    'of its level) — so the names of sub-groups line up too.
    Private Function ValueColumn(nodes As TreeNodeCollection, Optional level As Integer = 0) As Integer
        Dim nameW = 0
        Dim f = _tvDetails.Font
        For Each node As TreeNode In nodes
            Dim d = TryCast(node.Tag, DetailNode)
            If d IsNot Nothing AndAlso Not d.IsGroup Then
                nameW = Math.Max(nameW, (level + 1) * _tvDetails.Indent +
                    TextRenderer.MeasureText(node.Text, f).Width)
            End If
            'Children of groups count too.
            nameW = Math.Max(nameW, ValueColumn(node.Nodes, level + 1))
        Next
        If level > 0 Then Return nameW
        Return Math.Max(120, Math.Min(nameW + 16, CInt(_tvDetails.ClientSize.Width * 0.6)))
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Resizing changes the 60% limit, so the column is recomputed and the nodes are repainted.
        If _tvDetails IsNot Nothing AndAlso _tvDetails.Nodes.Count > 0 Then
            _valueX = ValueColumn(_tvDetails.Nodes)
            _tvDetails.Invalidate()
        End If
    End Sub

    Private Sub OnDrawNode(sender As Object, e As DrawTreeNodeEventArgs) Handles _tvDetails.DrawNode
        ' Skipping empty bounds keeps rectangle and text drawing from getting zero or negative
        ' sizes.
        If e.Bounds.Width <= 0 OrElse e.Bounds.Height <= 0 Then Return
        Dim d = TryCast(e.Node.Tag, DetailNode)
        Dim selected = (e.State And TreeNodeStates.Selected) <> 0
        ' The row is widened to the right edge, so the selection highlight spans the full width
        ' and not only the node text.
        Dim row As New Rectangle(e.Bounds.Left, e.Bounds.Top,
            Math.Max(e.Bounds.Width, _tvDetails.ClientSize.Width - e.Bounds.Left), e.Bounds.Height)
        Using br As New SolidBrush(If(selected, Color.FromArgb(150, 170, 200), _tvDetails.BackColor))
            e.Graphics.FillRectangle(br, row)
        End Using
        Dim flags = TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or
            TextFormatFlags.EndEllipsis
        ' Groups, and any node without a DetailNode, draw their caption in bold across the whole
        ' row.
        If d Is Nothing OrElse d.IsGroup Then
            Using bold As New Font(_tvDetails.Font, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics, e.Node.Text, bold, row, Color.FromArgb(40, 40, 40), flags)
            End Using
        Else
            ' The name stops 6 px before the value column and keeps at least 10 px width, ending
            ' with an ellipsis when too long.
            Dim nameRect As New Rectangle(e.Bounds.Left, e.Bounds.Top,
                Math.Max(10, _valueX - e.Bounds.Left - 6), e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, _tvDetails.Font, nameRect, Color.Black, flags)
            ' The value starts at the shared column but at least 40 px right of the node, so
            ' deeply indented names never sit under their value.
            Dim valueX = Math.Max(_valueX, e.Bounds.Left + 40)
            Dim valueRect As New Rectangle(valueX, e.Bounds.Top,
                Math.Max(10, _tvDetails.ClientSize.Width - valueX - 2), e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, d.Value.Replace(vbCrLf, " ").Replace(vbLf, " "),
                _tvDetails.Font, valueRect, Color.FromArgb(0, 0, 120), flags)
        End If
    End Sub

    Private Sub CopyText(text As String, ctl As Control, at As Point)
        ' Empty text copies nothing. If the clipboard throws an ExternalException, the method
        ' returns without a tooltip.
        If String.IsNullOrEmpty(text) Then Return
        Try
            Clipboard.SetText(text)
        Catch ew As ExternalException
            Return
        End Try
        ' The placeholder is filled with Replace, not String.Format. Text over 60 characters is
        ' cut to 57 plus "...", giving 60, and the tip hides after 1500 ms.
        _copyTip.Show(Lang.GetText("Symbol.Copied", "Copied: {0}").Replace("{0}",
            If(text.Length > 60, text.Substring(0, 57) & "...", text.Replace(vbCrLf, " ").Replace(vbLf, " "))),
            ctl, at.X + 12, at.Y + 12, 1500)
    End Sub

    Private Sub OnTreeNodeDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles _tvDetails.NodeMouseDoubleClick
        If e.Button <> MouseButtons.Left OrElse e.Node Is Nothing Then Return
        Dim d = TryCast(e.Node.Tag, DetailNode)
        ' Only leaf values are copied by double-click, and the node is selected first so the
        ' highlight shows what was copied.
        If d Is Nothing OrElse d.IsGroup Then Return
        _tvDetails.SelectedNode = e.Node
        CopyText(d.Value, _tvDetails, e.Location)
    End Sub

    Private Sub OnArticleDoubleClick(sender As Object, e As MouseEventArgs) Handles _lvArticles.MouseDoubleClick
        If e.Button <> MouseButtons.Left Then Return
        Dim hit = _lvArticles.HitTest(e.Location)
        If hit.Item Is Nothing Then Return
        ' HitTest gives the column under the cursor, so the number, the quantity or the
        ' description is copied. Without a subitem, the row text is used.
        Dim text = If(hit.SubItem IsNot Nothing, hit.SubItem.Text, hit.Item.Text)
        CopyText(text, _lvArticles, e.Location)
    End Sub

    Private Sub OnTreeKeyDown(sender As Object, e As KeyEventArgs) Handles _tvDetails.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.C AndAlso _tvDetails.SelectedNode IsNot Nothing Then
            Dim d = TryCast(_tvDetails.SelectedNode.Tag, DetailNode)
            ' Ctrl+C copies a group's caption or a leaf's value. It sets Handled even when nothing
            ' is copied, and no tooltip is shown here.
            Dim text = If(d Is Nothing OrElse d.IsGroup, _tvDetails.SelectedNode.Text, d.Value)
            If Not String.IsNullOrEmpty(text) Then
                Try
                    Clipboard.SetText(text)
                Catch ex As ExternalException
                End Try
            End If
            e.Handled = True
        End If
    End Sub
End Class
End Namespace
