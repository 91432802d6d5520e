' Keeps an ordered, growable list of EdbProp entries and answers lookups by property id, with
' ordinary properties and user properties looked up apart; user properties are keyed by id plus a
' 16-bit index. Add appends entries, and Seal puts a supplied list of fixed properties in front of
' them, dropping those an own entry already covers unless told to keep them. Sets of up to twelve
' entries are scanned directly. Larger sets build a sorted PidIndex lazily, and AddItem and Seal
' discard it so the next lookup rebuilds it. The typed getters resolve through Find or FindUser,
' or scan the list directly.
Namespace Edb

    Public Class EdbPropertySet

        ''' <summary>
        ''' Sets with at most this many entries are searched linearly; larger ones use the sorted
        ''' index from GetIndex.
        ''' </summary>
        Private Const SCAN_LIMIT = 12
        Private Shared ReadOnly NoProps() As EdbProp = {}

        ''' <summary>
        ''' The backing array may be longer than _count; the slots past _count are spare growth
        ''' room.
        ''' </summary>
        Private _items() As EdbProp = NoProps
        Private _count As Integer

        ''' <summary>
        ''' Trims the backing array to exactly _count and returns the internal array itself, so the
        ''' next Add has to grow it again.
        ''' </summary>
        Public ReadOnly Property Props As EdbProp()
            Get
                If _items.Length <> _count Then Array.Resize(_items, _count)
                Return _items
            End Get
        End Property

        Public ReadOnly Property PropCount As Integer
            Get
                Return _count
            End Get
        End Property

        Public Overridable Sub Add(p As EdbProp)
            AddItem(p)
        End Sub

        Protected Sub AddItem(p As EdbProp)
            ' Capacity goes to 4 on the first add and then doubles: 4, 8, 16.
            If _count = _items.Length Then Array.Resize(_items, If(_count < 4, 4, _count * 2))
            _items(_count) = p
            _count += 1
            ' A cached index would hold stale positions, so it is dropped.
            _index = Nothing
        End Sub

        ''' <summary>
        ''' Own entries come after the fixed ones, so they win lookups: Find returns the last
        ''' ordinary match, and the index keeps the highest position for each id.
        ''' </summary>
        Friend Overridable Sub Seal(fixedProps As List(Of EdbProp), keepShadowed As Boolean)

            ' Unless keepShadowed is set, a fixed entry is dropped when its Pid equals that of an
            ' own entry that is not a user property. Example: own ids {3, 7} and fixed ids {1, 3,
            ' 5} leave fixed {1, 5}, and the result is [1, 5, 3, 7].
            If Not keepShadowed AndAlso fixedProps IsNot Nothing AndAlso fixedProps.Count > 0 AndAlso _count > 0 Then
                Dim userPids(_count - 1) As Integer
                Dim n = 0
                For i = 0 To _count - 1
                    If Not _items(i).IsUserProperty Then userPids(n) = _items(i).Pid : n += 1
                Next
                ' Only the first n slots hold collected ids, so the sort and the binary search are
                ' limited to that range.
                Array.Sort(userPids, 0, n)
                Dim kept = New List(Of EdbProp)(fixedProps.Count)
                For Each p In fixedProps
                    If Array.BinarySearch(userPids, 0, n, p.Pid) < 0 Then kept.Add(p)
                Next
                fixedProps = kept
            End If

            ' With no fixed props and no own entries the new array is empty, because its upper
            ' bound is -1.
            Dim k = If(fixedProps Is Nothing, 0, fixedProps.Count)
            Dim arr(k + _count - 1) As EdbProp
            For i = 0 To k - 1
                arr(i) = fixedProps(i)
            Next
            Array.Copy(_items, 0, arr, k, _count)
            _items = arr
            _count = arr.Length
            _index = Nothing
        End Sub

        ''' <summary>
        ''' Parallel arrays. Keys holds the distinct ordinary ids in ascending order, and Pos holds
        ''' the array position used for each. UserKeys holds the combined keys id&lt;&lt;16 | index,
        ''' with UserPos giving their positions.
        ''' </summary>
        Private Class PidIndex
            Public Keys() As Integer
            Public Pos() As Integer
            Public UserKeys() As Long
            Public UserPos() As Integer
        End Class

        Private _index As PidIndex

        ''' <summary>
        ''' Packs each key and its position into one Long, sorts, and keeps one position per key,
        ''' working on a snapshot of _items and _count.
        ''' </summary>
        Private Function GetIndex() As PidIndex
            Dim x = _index
            If x IsNot Nothing Then Return x
            Dim items = _items, cnt = _count
            Dim nf = 0, nu = 0
            For i = 0 To cnt - 1
                If items(i).IsUserProperty Then nu += 1 Else nf += 1
            Next
            Dim fix(nf - 1) As Long, usr(nu - 1) As Long
            Dim fi = 0, ui = 0
            For p = 0 To cnt - 1
                Dim it = items(p)
                If it.IsUserProperty Then
                    ' The id sits above bit 40, the 16-bit index in bits 24-39 and the position in
                    ' the low 24 bits, so the sort orders by id, then index, then position.
                    usr(ui) = (CLng(it.Pid) << 16 Or CLng(it.Index)) << 24 Or p
                    ui += 1
                Else
                    ' The id is in the high 32 bits and the position in the low 32 bits, so equal
                    ' ids sort by position.
                    fix(fi) = CLng(it.Pid) << 32 Or p
                    fi += 1
                End If
            Next
            Array.Sort(fix)
            Array.Sort(usr)
            Dim x2 = New PidIndex()
            Dim kl = New List(Of Integer)(nf), pl = New List(Of Integer)(nf)
            For i = 0 To nf - 1
                Dim pid = CInt(fix(i) >> 32)
                ' Keeps the last entry of each run of equal ids, which is its highest position,
                ' matching the backward scan in Find. Example: ids 7, 3, 7 at positions 0, 1, 2
                ' give Keys [3, 7] and Pos [1, 2].
                If i + 1 >= nf OrElse CInt(fix(i + 1) >> 32) <> pid Then
                    kl.Add(pid) : pl.Add(CInt(fix(i) And &HFFFFFFFFL))
                End If
            Next
            x2.Keys = kl.ToArray() : x2.Pos = pl.ToArray()
            Dim ul = New List(Of Long)(nu), upl = New List(Of Integer)(nu)
            For i = 0 To nu - 1
                Dim pid = usr(i) >> 24
                ' Keeps the first entry of each run, which is the lowest position, matching the
                ' forward scan in FindUser. The key for id 5, index 1 is 5*65536+1 = 327681.
                If i <= 0 OrElse usr(i - 1) >> 24 <> pid Then ul.Add(pid) : upl.Add(CInt(usr(i) And &HFFFFFFL))
            Next
            x2.UserKeys = ul.ToArray() : x2.UserPos = upl.ToArray()
            _index = x2
            Return x2
        End Function

        ''' <summary>
        ''' Ignores user properties; when an id occurs more than once, the later entry is returned.
        ''' </summary>
        Private Function Find(pid As Integer) As EdbProp
            Dim items = _items, cnt = _count
            If cnt <= SCAN_LIMIT Then
                For i = cnt - 1 To 0 Step -1
                    Dim p = items(i)
                    If p.Pid = pid AndAlso Not p.IsUserProperty Then Return p
                Next
                Return Nothing
            End If
            Dim x = GetIndex()
            Dim j = Array.BinarySearch(x.Keys, pid)
            Return If(j < 0, Nothing, items(x.Pos(j)))
        End Function

        Private Function FindUser(pid As Integer, index As Integer) As EdbProp
            Dim items = _items, cnt = _count
            If cnt <= SCAN_LIMIT Then
                For i = 0 To cnt - 1
                    Dim p = items(i)
                    ' Only the low 16 bits of index count, both here and in the indexed search, so
                    ' index 65537 finds the entry with index 1.
                    If p.IsUserProperty AndAlso p.Pid = pid AndAlso p.Index = (index And CInt(UShort.MaxValue)) Then Return p
                Next
                Return Nothing
            End If
            Dim x = GetIndex()
            Dim j = Array.BinarySearch(x.UserKeys, CLng(pid) << 16 Or CLng(index And UShort.MaxValue))
            Return If(j < 0, Nothing, items(x.UserPos(j)))
        End Function

        Public Function Has(pid As Integer) As Boolean
            Return Find(pid) IsNot Nothing
        End Function

        Public Function GetValue(pid As Integer) As Object
            Dim p = Find(pid)
            Return If(p Is Nothing, Nothing, p.Value)
        End Function

        Public Function GetString(pid As Integer) As String
            Dim v = GetValue(pid)
            Return If(v Is Nothing, Nothing, v.ToString())
        End Function

        ''' <summary>
        ''' Only boxed Double, Single or Integer values convert; any other type, such as a string,
        ''' yields def.
        ''' </summary>
        Public Function GetDouble(pid As Integer, def As Double) As Double
            Dim v = GetValue(pid)
            If v Is Nothing Then Return def
            If TypeOf v Is Double Then Return CDbl(v)
            If TypeOf v Is Single Then Return CSng(v)
            If TypeOf v Is Integer Then Return CInt(v)
            Return def
        End Function

        Public Function GetInt(pid As Integer, Optional def As Integer = 0) As Integer
            Dim v = GetValue(pid)
            If v Is Nothing Then Return def
            If TypeOf v Is Integer Then Return CInt(v)
            ' CInt rounds to the nearest integer with halves going to the even one (2.5 gives 2),
            ' and it throws when the value is out of Integer range.
            If TypeOf v Is Double Then Return CInt(CDbl(v))
            Return def
        End Function

        Public Function GetPoint(pid As Integer) As PointD?
            Dim v = GetValue(pid)
            ' A missing property or any value that is not a PointD gives an empty nullable.
            If TypeOf v Is PointD Then Return CType(v, PointD)
            Return Nothing
        End Function

        Public Function GetPointOrZero(pid As Integer) As PointD
            Dim v = GetPoint(pid)
            Return If(v Is Nothing, New PointD(0, 0), v.Value)
        End Function

        ''' <summary>
        ''' Collects every ordinary entry with this id whose value is a PointD, in list order.
        ''' Entries flagged IsFixed are returned only when there are no unflagged ones, so any own
        ''' value replaces all the fixed ones.
        ''' </summary>
        Public Function GetPoints(pid As Integer) As List(Of PointD)
            Dim out = New List(Of PointD)
            Dim deltas = New List(Of PointD)
            For i = 0 To _count - 1
                Dim p = _items(i)
                If p.Pid = pid AndAlso Not p.IsUserProperty AndAlso TypeOf p.Value Is PointD Then
                    If p.IsFixed Then deltas.Add(CType(p.Value, PointD)) Else out.Add(CType(p.Value, PointD))
                End If
            Next
            Return If(out.Count > 0, out, deltas)
        End Function

        ''' <summary>
        ''' Same selection rule as GetPoints, but it accepts any non-null value and converts it with
        ''' ToString.
        ''' </summary>
        Public Function GetStrings(pid As Integer) As List(Of String)
            Dim out = New List(Of String)
            Dim deltas = New List(Of String)
            For i = 0 To _count - 1
                Dim p = _items(i)
                If p.Pid = pid AndAlso Not p.IsUserProperty AndAlso p.Value IsNot Nothing Then
                    If p.IsFixed Then deltas.Add(p.Value.ToString()) Else out.Add(p.Value.ToString())
                End If
            Next
            Return If(out.Count > 0, out, deltas)
        End Function

        Public Function GetRef(pid As Integer) As EdbRef?
            Dim v = GetValue(pid)
            If TypeOf v Is EdbRef Then Return CType(v, EdbRef)
            Return Nothing
        End Function

        Public Function GetUser(pid As Integer, Optional index As Integer = 0) As String
            Dim p = FindUser(pid, index)
            Return If(p Is Nothing, Nothing, CStr(p.Value))
        End Function

        ''' <summary>
        ''' Falls back to index 1 when index 0 is missing or empty.
        ''' </summary>
        Public Function GetUserAny(pid As Integer) As String
            Dim v = GetUser(pid, 0)
            If String.IsNullOrEmpty(v) Then v = GetUser(pid, 1)
            Return v
        End Function

        ''' <summary>
        ''' Always goes through GetIndex, even for small sets. It yields one entry per id and index
        ''' pair, ordered by id and then index, copied into a new array so later Adds do not alter
        ''' it.
        ''' </summary>
        Public ReadOnly Property UserProps As IEnumerable(Of EdbProp)
            Get
                Dim items = _items
                Return GetIndex().UserPos.Select(Function(i) items(i)).ToArray()
            End Get
        End Property

    End Class

    Public Class EdbSubObject
        Inherits EdbPropertySet

        Public Property Index As Integer
        Public Property MarkerPid As Integer
        Public Property Kind As Integer

    End Class

End Namespace
