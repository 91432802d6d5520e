Imports GalriLia.Model

Namespace UI
''' <summary>
''' The Layout tab: the tree of the project's layout spaces and their parts. A check box per node
''' shows or hides the part (and so everything below it); selecting a node selects the part in the
''' 3D view, a double click brings it front and centre.
''' </summary>
Public Class LayoutPanel
    Inherits UserControl

    ''' <summary>The space to show in the 3D view.</summary>
    Public Event SpaceSelected(space As LayoutSpace)
    ''' <summary>A part was selected in the tree.</summary>
    Public Event PartSelected(part As Part3D)
    ''' <summary>A part was double-clicked.</summary>
    Public Event PartActivated(part As Part3D)
    ''' <summary>A check box changed the visibility of parts.</summary>
    Public Event VisibilityChanged()
    ''' <summary><see cref="Message"/> changed.</summary>
    Public Event MessageChanged()

    Private ReadOnly _tree As New CheckTreeView With {.Dock = DockStyle.Fill, .CheckBoxes = True, .HideSelection = False,
        .ShowNodeToolTips = True, .BorderStyle = BorderStyle.None}
    Private ReadOnly _nodes As New Dictionary(Of Part3D, TreeNode)
    Private _spaces As List(Of LayoutSpace)
    Private _space As LayoutSpace
    Private _message As String = ""
    ' Set while the tree is changed from code: no events are raised then.
    Private _filling As Boolean

    Public Sub New()
        _tree.ImageList = NavIcons.Create(Me)
        _tree.ItemHeight = Math.Max(_tree.ItemHeight, _tree.ImageList.ImageSize.Height + 2)
        Controls.Add(_tree)
        AddHandler _tree.AfterCheck, AddressOf OnAfterCheck
        AddHandler _tree.AfterSelect, AddressOf OnAfterSelect
        AddHandler _tree.NodeMouseDoubleClick, AddressOf OnNodeDoubleClick
    End Sub

    ''' <summary>The spaces last shown; Nothing after <see cref="Clear"/>.</summary>
    Public ReadOnly Property Spaces As List(Of LayoutSpace)
        Get
            Return _spaces
        End Get
    End Property

    ''' <summary>The current status line of the layout (reading, failed, summary).</summary>
    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Public Sub ShowMessage(text As String)
        _message = If(text, "")
        RaiseEvent MessageChanged()
    End Sub

    ''' <summary>Fills the tree with <paramref name="spaces"/> and hands the first space (or, with
    ''' <paramref name="keepState"/>, the one selected before) to the 3D view. <paramref name="keepState"/>
    ''' keeps expansion, selection and scroll position for the same spaces shown again.</summary>
    Public Sub ShowSpaces(spaces As List(Of LayoutSpace), keepState As Boolean)
        Dim saved = If(keepState, TreeState.Take(_tree, Function(n) n.Tag), Nothing)
        _filling = True
        Try
            _tree.BeginUpdate()
            _tree.Nodes.Clear()
            _nodes.Clear()
            _spaces = spaces
            For Each s In spaces
                Dim node As New TreeNode(s.Name) With {.Tag = s, .ImageKey = "l3_space", .SelectedImageKey = "l3_space",
                    .Checked = s.Roots.All(Function(r) r.Visible)}
                For Each r In s.Roots
                    AddPart(node.Nodes, r)
                Next
                _tree.Nodes.Add(node)
                node.Expand()
            Next
            _tree.EndUpdate()
            saved?.Restore(_tree, True)
        Finally
            _filling = False
        End Try
        ShowMessage(If(spaces.Count = 0, Lang.GetText("Layout.None", "This project has no 3D layout"),
            Lang.GetText("Layout.Summary", "3D layout: {0} space(s), {1} parts", spaces.Count, spaces.Sum(Function(s) s.Parts.Count))))
        If spaces.Count = 0 Then Return
        _space = If(SpaceOf(_tree.SelectedNode), spaces(0))
        RaiseEvent SpaceSelected(_space)
    End Sub

    Private Sub AddPart(nodes As TreeNodeCollection, p As Part3D)
        Dim key = NavIcons.PartKey(p)
        Dim node As New TreeNode(p.Name) With {.Tag = p, .ImageKey = key, .SelectedImageKey = key, .Checked = p.Visible}
        _nodes(p) = node
        For Each c In p.Children
            AddPart(node.Nodes, c)
        Next
        nodes.Add(node)
    End Sub

    ''' <summary>Empties the tree; <see cref="Spaces"/> becomes Nothing and the message empty.</summary>
    Public Sub Clear()
        _filling = True
        Try
            _tree.Nodes.Clear()
        Finally
            _filling = False
        End Try
        _nodes.Clear()
        _spaces = Nothing
        _space = Nothing
        ShowMessage("")
    End Sub

    ''' <summary>Selects <paramref name="part"/> in the tree (its branch opened and scrolled into
    ''' view) without raising <see cref="PartSelected"/>; Nothing clears the selection.</summary>
    Public Sub SelectPart(part As Part3D)
        Dim node As TreeNode = Nothing
        If part IsNot Nothing Then _nodes.TryGetValue(part, node)
        _filling = True
        Try
            _tree.SelectedNode = node
        Finally
            _filling = False
        End Try
        If node Is Nothing Then Return
        node.EnsureVisible()
        _space = SpaceOf(node)
    End Sub

    ' The space a node belongs to: the Tag of its top node.
    Private Shared Function SpaceOf(node As TreeNode) As LayoutSpace
        While node IsNot Nothing AndAlso node.Parent IsNot Nothing
            node = node.Parent
        End While
        Return TryCast(node?.Tag, LayoutSpace)
    End Function

    Private Sub OnAfterCheck(sender As Object, e As TreeViewEventArgs)
        If _filling Then Return
        Dim space = TryCast(e.Node.Tag, LayoutSpace)
        If space IsNot Nothing Then
            ' A space's box switches all its top parts.
            _filling = True
            Try
                For Each r In space.Roots
                    r.Visible = e.Node.Checked
                    Dim rn As TreeNode = Nothing
                    If _nodes.TryGetValue(r, rn) Then rn.Checked = e.Node.Checked
                Next
            Finally
                _filling = False
            End Try
        Else
            DirectCast(e.Node.Tag, Part3D).Visible = e.Node.Checked
        End If
        RaiseEvent VisibilityChanged()
    End Sub

    Private Sub OnAfterSelect(sender As Object, e As TreeViewEventArgs)
        If _filling OrElse e.Node Is Nothing Then Return
        ' Another space is shown first, then its part selected.
        Dim space = SpaceOf(e.Node)
        If space IsNot Nothing AndAlso space IsNot _space Then
            _space = space
            RaiseEvent SpaceSelected(space)
        End If
        Dim part = TryCast(e.Node.Tag, Part3D)
        If part IsNot Nothing Then RaiseEvent PartSelected(part)
    End Sub

    Private Sub OnNodeDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' A double click on the check box only toggles it.
        If _tree.HitTest(e.Location).Location = TreeViewHitTestLocations.StateImage Then Return
        Dim part = TryCast(e.Node.Tag, Part3D)
        If part IsNot Nothing Then RaiseEvent PartActivated(part)
    End Sub

End Class
End Namespace
