' Keeps elements in a binary min-heap laid out in one list, so the smallest priority sits at index
' 0. Enqueue appends and sifts the item up past larger parents; TryDequeue takes the root, moves
' the last item there and sifts it down, comparing priorities with the default comparer.
Namespace Model

''' <summary>
''' A min-heap of elements by priority, for the route search of BuildRouteSources (net48 has no
''' System.Collections.Generic.PriorityQueue). Equal priorities come out in no set order.
''' </summary>
Friend NotInheritable Class PriorityQueue(Of TElement, TPriority)
    Private ReadOnly _items As New List(Of (Element As TElement, Priority As TPriority))()
    Private ReadOnly _cmp As IComparer(Of TPriority) = Comparer(Of TPriority).Default

    Public Sub Enqueue(element As TElement, priority As TPriority)
        _items.Add((element, priority))
        Dim i = _items.Count - 1
        While i > 0
            ' Parent of index i; for example, i = 5 and i = 6 both have parent 2.
            Dim parent = (i - 1) \ 2
            If _cmp.Compare(_items(parent).Priority, _items(i).Priority) <= 0 Then Exit While
            Swap(i, parent)
            i = parent
        End While
    End Sub

    Public Function TryDequeue(ByRef element As TElement, ByRef priority As TPriority) As Boolean
        If _items.Count = 0 Then Return False
        element = _items(0).Element
        priority = _items(0).Priority
        ' With one item left, it overwrites itself and is then removed, leaving the list empty so
        ' the loop below ends at once.
        _items(0) = _items(_items.Count - 1)
        _items.RemoveAt(_items.Count - 1)
        Dim i = 0
        Do
            Dim smallest = i
            For Each c In {2 * i + 1, 2 * i + 2}
                If c < _items.Count AndAlso _cmp.Compare(_items(c).Priority, _items(smallest).Priority) < 0 Then smallest = c
            Next
            If smallest = i Then Exit Do
            Swap(i, smallest)
            i = smallest
        Loop
        Return True
    End Function

    Private Sub Swap(a As Integer, b As Integer)
        Dim t = _items(a)
        _items(a) = _items(b)
        _items(b) = t
    End Sub
End Class

End Namespace
