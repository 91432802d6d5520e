' Shows a project's sheets in a tree, narrowed by a case-insensitive substring match on name or
' description that reruns whenever the filter text changes. The _filling flag is raised around
' every tree change made by code, so the AfterSelect handler raises SheetChosen only for
' selections made by the user.
Imports GalriLia.Model

Namespace UI
''' <summary>Navigation panel: lists all Sheets of the open project.
''' Filterable by name/description. Raises SheetChosen when the user picks a Sheet.</summary>
Public Partial Class FormsPanel
    Inherits UserControl

    ''' <summary>
    ''' Unfiltered list; filtering builds a separate list and never alters this one.
    ''' </summary>
    Private _all As New List(Of Sheet)
    Private _filling As Boolean

    Public Event SheetChosen(sheet As Sheet)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <param name="icons">ImageList for the nodes (image key "form").</param>
    Public Sub SetIcons(icons As ImageList)
        _tree.ImageList = icons
        ' Row height only grows, e.g. 16-pixel icons with 13-pixel rows give 18.
        If icons IsNot Nothing Then _tree.ItemHeight = Math.Max(_tree.ItemHeight, icons.ImageSize.Height + 2)
    End Sub

    ''' <param name="project">Loaded project. Nothing => empty.</param>
    Public Sub Fill(project As EplanProject)
        _all = If(project Is Nothing, New List(Of Sheet), project.Forms.ToList())
        ApplyFilter()
    End Sub

    Public Sub Clear()
        Fill(Nothing)
    End Sub

    Private Sub ApplyFilter()
        Dim q = _filter.Text.Trim()
        ' An empty trimmed filter reuses _all; a sheet whose Description is Nothing is matched on
        ' name only.
        Dim shown = If(q.Length = 0, _all,
            _all.Where(Function(s) s.Name.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                   (s.Description IsNot Nothing AndAlso s.Description.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0)).
            ToList())
        _filling = True
        _tree.BeginUpdate()
        Try
            _tree.Nodes.Clear()
            For Each s In shown
                _tree.Nodes.Add(New TreeNode(s.ToString) With {.Tag = s, .ImageKey = "form", .SelectedImageKey = "form", .ToolTipText = s.Name})
            Next
        Finally
            _tree.EndUpdate()
            _filling = False
        End Try
        ' With a filter this reads, for example, "3 of 10 forms".
        _info.Text = If(q.Length = 0, $"{_all.Count} forms", $"{shown.Count} of {_all.Count} forms")
    End Sub

    ''' <summary>Highlights in the tree the Sheet corresponding to the active page
    ''' (without firing SheetChosen).</summary>
    Public Sub SelectSheet(s As Sheet)
        For Each n As TreeNode In _tree.Nodes
            ' Matches by reference, so a sheet hidden by the filter leaves the selection
            ' unchanged.
            If n.Tag Is s Then
                _filling = True
                Try
                    _tree.SelectedNode = n
                    n.EnsureVisible()
                Finally
                    _filling = False
                End Try
                Exit For
            End If
        Next
    End Sub

    Private Sub OnFilterChanged(sender As Object, e As EventArgs) Handles _filter.TextChanged
        ApplyFilter()
    End Sub

    Private Sub OnTreeSelect(sender As Object, e As TreeViewEventArgs) Handles _tree.AfterSelect
        ' Skips selections made during rebuild or SelectSheet.
        If _filling Then Return
        Dim s = TryCast(e.Node?.Tag, Sheet)
        If s IsNot Nothing Then RaiseEvent SheetChosen(s)
    End Sub

    Private Sub OnFilterKeyDown(sender As Object, e As KeyEventArgs) Handles _filter.KeyDown
        ' Escape acts only when there is text; clearing it raises TextChanged, which rebuilds the
        ' full list.
        If e.KeyCode = Keys.Escape AndAlso _filter.TextLength > 0 Then
            _filter.Clear()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub
End Class
End Namespace
