' Maps a symbol number plus variant number to a variant id, and a variant id to its record and
' graphic primitives, using the "Symbol", "Variant" and "Instance" tables of one database.
' ExactVariantId chains two indexes: symbol number to symbol id, then symbol id with variant
' number to variant id. Graphics and VariantRecord take that id. Every index and per-id result is
' built on first use and kept for the life of the instance, including empty or Nothing results.
Imports GalriLia.Edb

Namespace Model
    ''' <summary>
    ''' Per-symbollibrary accessors on top of an <see cref="EdbDatabase"/> for
    ''' the symbol library DBs — the records themselves are read lazily per record (<see cref="EdbTable.ReadAt"/>).
    ''' Each index (instances by variant reference, symbols by number, variants by symbol and number)
    ''' is built once on the first lookup.
    ''' </summary>
    Public Class SymbolLibraryCache
        Private ReadOnly _db As EdbDatabase
        ''' <summary>
        ''' Slot lists of Instance records, keyed by the EdbRef key of the variant they reference.
        ''' </summary>
        Private _instIndex As Dictionary(Of Long, List(Of Integer))
        Private _varIndex As Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Key packs the symbol id shifted left 8 bits with the variant number in the low byte.
        ''' </summary>
        Private _symIndex As Dictionary(Of Long, Integer)
        Private _numIndex As Dictionary(Of Integer, Integer)
        Private ReadOnly _graphics As New Dictionary(Of Integer, List(Of EdbRecord))()
        Private ReadOnly _variants As New Dictionary(Of Integer, EdbRecord)()

        ''' <summary>
        ''' Type part of the EdbRef used to look up instances that belong to a variant.
        ''' </summary>
        Public Const VARIANT_TYPE As Integer = 45

        Public Sub New(db As EdbDatabase)
            _db = db
        End Sub

        Public Const PID_DRAW_ORDER As Integer = 60405

        ''' <summary>
        ''' Sort value for primitives lacking PID_DRAW_ORDER.
        ''' </summary>
        Public Const DEFAULT_DRAW_ORDER As Integer = 64

        ''' <summary>
        ''' Graphic primitives of the variant with the given id, in draw order.
        ''' </summary>
        Public Function Graphics(variantId As Integer) As List(Of EdbRecord)
            ' Non-positive ids get a fresh empty list and are not cached.
            If variantId <= 0 Then Return New List(Of EdbRecord)()
            Dim cached As List(Of EdbRecord) = Nothing
            ' The cached list itself is returned, so changes by a caller show up on later calls.
            If _graphics.TryGetValue(variantId, cached) Then Return cached
            Dim result As New List(Of EdbRecord)()
            Dim instTable = _db.Table("Instance")
            If instTable IsNot Nothing Then
                If _instIndex Is Nothing Then _instIndex = instTable.BuildRefIndex(60401)
                Dim lst As List(Of Integer) = Nothing
                If _instIndex.TryGetValue(New EdbRef(VARIANT_TYPE, variantId).Key, lst) Then
                    For Each slotHead In lst
                        ' A record that fails to read is logged and skipped; the remaining
                        ' primitives are still returned.
                        Try
                            Dim g = instTable.ReadAt(slotHead)
                            If g IsNot Nothing Then result.Add(g)
                        Catch ex As Exception
                            AppLog.Write("Symbol {0} variant {1}: {2}", _db.Name, variantId, ex.Message)
                        End Try
                    Next
                End If
            End If
            ' Sorted ascending by draw order, ties by record id: a primitive with order 10
            ' precedes one without the property (64).
            result = result.OrderBy(Function(g) g.GetInt(PID_DRAW_ORDER, DEFAULT_DRAW_ORDER)).ThenBy(Function(g) g.Id).ToList()

            ' Cached even when empty, so a missing Instance table or reference is not searched
            ' again.
            _graphics(variantId) = result
            Return result
        End Function

        ''' <summary>Resolves a variant id for the exact variant/symbol number.</summary>
        Public Function VariantId(symbolNumber As Integer, variantNo As Integer) As Integer
            Dim id = ExactVariantId(symbolNumber, variantNo)
            ' Falls back to variant 0, e.g. VariantId(12, 3) without a variant 3 yields variant
            ' 0's id, or 0 if neither exists.
            If id = 0 AndAlso variantNo <> 0 Then id = ExactVariantId(symbolNumber, 0)
            Return id
        End Function

        ''' <summary>Variant numbers 0..7 that have a variant record for the given symbol number.</summary>
        Public Function VariantNumbers(symbolNumber As Integer) As List(Of Integer)
            Dim result As New List(Of Integer)()
            ' Each probe goes through ExactVariantId, so the first call also builds both lookup
            ' indexes.
            For variantNo = 0 To 7
                If ExactVariantId(symbolNumber, variantNo) > 0 Then result.Add(variantNo)
            Next
            Return result
        End Function

        Public Function ExactVariantId(symbolNumber As Integer, variantNo As Integer) As Integer
            If _numIndex Is Nothing Then
                _numIndex = New Dictionary(Of Integer, Integer)()
                Dim t = _db.Table("Symbol")
                If t IsNot Nothing Then
                    Dim o1 = 0
                    Dim oNr = t.FieldOffset(60242, o1)
                    If oNr >= 0 Then
                        For Each headOff In t.SlotOffsets()
                            ' Symbol numbers are read as 16-bit values; for duplicate numbers the
                            ' first slot's id is kept.
                            Dim nr = t.ReadFixedInt16(headOff, oNr)
                            If Not _numIndex.ContainsKey(nr) Then
                                _numIndex(nr) = t.ReadOwnId(headOff)
                            End If
                        Next
                        t.ReleaseData()
                    End If
                End If
            End If
            Dim symbolId As Integer = 0
            ' Unknown symbol numbers return 0 before the variant index is ever built.
            If Not _numIndex.TryGetValue(symbolNumber, symbolId) Then Return 0
            If _symIndex Is Nothing Then
                _symIndex = New Dictionary(Of Long, Integer)()
                Dim t = _db.Table("Variant")
                If t IsNot Nothing Then
                    Dim o1 = 0, o2 = 0
                    Dim oRef = t.FieldOffset(60821, o1)
                    Dim oNr = t.FieldOffset(60822, o2)
                    If oRef >= 0 Then
                        For Each headOff In t.SlotOffsets()
                            Dim r = t.ReadFixedRef(headOff, oRef)
                            ' Without a variant-number field every variant is stored as number 0.
                            Dim nr = If(oNr >= 0, t.ReadFixedByte(headOff, oNr), 0)
                            ' Example: symbol id 300, variant 2 gives key 300 << 8 Or 2 = 76802.
                            Dim key = CLng(r.Id) << 8 Or CLng(nr And &HFF)
                            If Not _symIndex.ContainsKey(key) Then
                                _symIndex(key) = t.ReadOwnId(headOff)
                            End If
                        Next
                        t.ReleaseData()
                    End If
                    AppLog.Write("Symbol library {0}: {1} symbols, {2} variants indexed",
                                 _db.Name, _numIndex.Count, _symIndex.Count)
                End If
            End If
            Dim variantId As Integer = 0
            ' Only the low byte of variantNo is used, so 256 looks up variant 0; a miss leaves
            ' variantId at 0.
            _symIndex.TryGetValue(CLng(symbolId) << 8 Or CLng(variantNo And &HFF), variantId)
            Return variantId
        End Function

        ''' <summary>The variant record itself (its single entry holds the mapping table).</summary>
        Public Function VariantRecord(variantId As Integer) As EdbRecord
            If variantId <= 0 Then Return Nothing
            Dim cached As EdbRecord = Nothing
            If _variants.TryGetValue(variantId, cached) Then Return cached
            Dim rec As EdbRecord = Nothing
            Dim vt = _db.Table("Variant")
            If vt IsNot Nothing Then
                If _varIndex Is Nothing Then _varIndex = vt.BuildIdIndex()
                Dim slot As Integer
                If _varIndex.TryGetValue(variantId, slot) Then
                    Try
                        rec = vt.ReadAt(slot)
                    Catch ex As Exception
                        AppLog.Write("Variant {0}/{1}: {2}", _db.Name, variantId, ex.Message)
                    End Try
                End If
            End If
            ' Nothing is cached too, so a missing or unreadable variant is not looked up again.
            _variants(variantId) = rec
            Return rec
        End Function

    End Class
End Namespace
