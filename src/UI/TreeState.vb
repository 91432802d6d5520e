Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace UI
Friend NotInheritable Class TreeState
    Private ReadOnly _key As Func(Of TreeNode, Object)
    Private ReadOnly _expanded As New HashSet(Of Object)()
    Private ReadOnly _collapsed As New HashSet(Of Object)()
    Private _selected As Object
    Private _top As Object

    ''' <summary>
    ''' The key function maps a node to an identity compared with Equals, so it must give equal
    ''' values for matching nodes after the tree is rebuilt.
    ''' </summary>
    Private Sub New(key As Func(Of TreeNode, Object))
        _key = key
    End Sub

    Public Shared Function Take(tv As TreeView, key As Func(Of TreeNode, Object)) As TreeState
        Dim state As New TreeState(key)
        For Each n As TreeNode In AllNodes(tv.Nodes)
            ' Leaf nodes have no expand state worth recording, and nodes whose key is Nothing
            ' cannot be matched later.
            If n.Nodes.Count = 0 Then Continue For
            Dim k As Object = key(n)
            If k Is Nothing Then Continue For
            ' Keeping collapsed keys as well as expanded ones lets Restore leave nodes that appear
            ' in neither set, such as newly added ones, in their current state.
            If n.IsExpanded Then state._expanded.Add(k) Else state._collapsed.Add(k)
        Next
        If tv.SelectedNode IsNot Nothing Then state._selected = key(tv.SelectedNode)
        If tv.TopNode IsNot Nothing Then state._top = key(tv.TopNode)
        Return state
    End Function

    Public Sub Restore(tv As TreeView, restoreSelection As Boolean)
        Dim sel As TreeNode = Nothing
        Dim top As TreeNode = Nothing
        tv.BeginUpdate()
        Try
            For Each n As TreeNode In AllNodes(tv.Nodes)
                Dim k As Object = _key(n)
                If k Is Nothing Then Continue For
                If n.Nodes.Count > 0 Then
                    If _expanded.Contains(k) Then
                        n.Expand()
                    ElseIf _collapsed.Contains(k) Then
                        ' True leaves the children's own state alone; each child is handled on its
                        ' own turn of the walk.
                        n.Collapse(True)
                    End If
                End If
                ' With duplicate keys, the first node in walk order wins.
                If sel Is Nothing AndAlso _selected IsNot Nothing AndAlso k.Equals(_selected) Then sel = n
                If top Is Nothing AndAlso _top IsNot Nothing AndAlso k.Equals(_top) Then top = n
            Next
            If restoreSelection AndAlso sel IsNot Nothing Then tv.SelectedNode = sel
        Finally
            tv.EndUpdate()
        End Try
        ' The scroll position is set after EndUpdate, and any exception from the assignment is
        ' discarded so Restore still completes.
        If top IsNot Nothing Then
            Try
                tv.TopNode = top
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Walks depth-first, yielding each parent before its children.
    ''' </summary>
    Private Shared Iterator Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each n As TreeNode In nodes
            Yield n
            For Each c As TreeNode In AllNodes(n.Nodes)
                Yield c
            Next
        Next
    End Function
End Class

Friend Class CheckTreeView
    Inherits TreeView

    Private Const WM_LBUTTONDBLCLK As Integer = &H203

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Double-clicks are only intercepted when checkboxes are shown.
        If m.Msg = WM_LBUTTONDBLCLK AndAlso MyBase.CheckBoxes Then
            Dim p As Long = m.LParam.ToInt64()
            Dim x As Integer = CInt(p And &HFFFF&)
            Dim y As Integer = CInt((p >> 16) And &HFFFF&)
            ' lParam holds signed 16-bit client coordinates, so a raw 65535 becomes -1.
            If x > 32767 Then x -= 65536
            If y > 32767 Then y -= 65536
            Dim hit As TreeViewHitTestInfo = MyBase.HitTest(x, y)
            If hit.Node IsNot Nothing AndAlso hit.Location = TreeViewHitTestLocations.StateImage Then
                hit.Node.Checked = Not hit.Node.Checked
                ' Returning without calling the base handler consumes the double-click after
                ' toggling the checkbox once.
                m.Result = IntPtr.Zero
                Return
            End If
        End If
        MyBase.WndProc(m)
    End Sub
End Class
End Namespace
