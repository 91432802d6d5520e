' Turns one table slot into a record. FromSlot decodes the fixed fields big-endian into a separate
' list, then takes the variable property stream either as stored or inflated after blob and xblob
' data are appended, and passes it to PropertyStream.Parse, which sends each property back through
' Add. Add splits that stream into sub-objects: a marker property opens a new one, and every later
' property goes into it. Seal must follow parsing; it hands the fixed fields to the base set,
' seals each sub-object, and ends the current sub-object.
Namespace Edb
Public Class EdbRecord
    Inherits EdbPropertySet


    Public Sub New(table As EdbTable)
        _Table = table
    End Sub

    Public ReadOnly Property Table As EdbTable
    Public Property Ref As EdbRef
    Public Property ParseError As String
    Public Property Compressed As Boolean
    Public Property SlotOffset As Integer = -1

    ''' <summary>
    ''' Stays Nothing until the first marker property, so records without sub-objects allocate no
    ''' list.
    ''' </summary>
    Private _subs As List(Of EdbSubObject)
    ''' <summary>
    ''' The sub-object that receives properties; set from a marker until Seal clears it.
    ''' </summary>
    Private _current As EdbSubObject

    ''' <summary>
    ''' Returned by SubObjects when no list exists, so callers get an empty list rather than
    ''' Nothing.
    ''' </summary>
    Private Shared ReadOnly NoSubs As EdbSubObject() = {}

    Public ReadOnly Property SubObjects As IReadOnlyList(Of EdbSubObject)
        Get
            Return If(_subs Is Nothing, DirectCast(NoSubs, IReadOnlyList(Of EdbSubObject)), _subs)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on each call, with the top-level properties first and then each
    ''' sub-object's properties in creation order; changing it leaves the record untouched.
    ''' </summary>
    Public ReadOnly Property AllProps As List(Of EdbProp)
        Get
            Dim all As New List(Of EdbProp)(Props)
            If _subs IsNot Nothing Then
                For Each s As EdbSubObject In _subs
                    all.AddRange(s.Props)
                Next
            End If
            Return all
        End Get
    End Property

    ''' <summary>
    ''' Id and TypeId read Ref, which FromSlot sets only when the first fixed field decodes to an
    ''' EdbRef.
    ''' </summary>
    Public ReadOnly Property Id As Integer
        Get
            Return Ref.Id
        End Get
    End Property

    Public ReadOnly Property TypeId As Integer
        Get
            Return Ref.TypeId
        End Get
    End Property

    ''' <summary>
    ''' A non-fixed, non-user property with pid 60005 or 60823 opens a sub-object whose Kind is the
    ''' marker's value when that is an Integer, else 0. The marker itself becomes the sub-object's
    ''' first property. For a stream a, 60005 (=3), b, 60823, c: a is top-level, sub 0 (Kind 3)
    ''' holds 60005 and b, and sub 1 (Kind 0) holds 60823 and c.
    ''' </summary>
    Public Overrides Sub Add(p As EdbProp)
        If Not p.IsFixed AndAlso Not p.IsUserProperty Then
            If p.Pid = 60005 OrElse p.Pid = 60823 Then
                If _subs Is Nothing Then _subs = New List(Of EdbSubObject)
                _current = New EdbSubObject With {
                        .Index = _subs.Count,
                        .MarkerPid = p.Pid,
                        .Kind = If(TypeOf p.Value Is Integer, CInt(p.Value), 0)
                    }
                _subs.Add(_current)
            End If
        End If
        If _current IsNot Nothing Then
            ' SubIndex equals the owning sub-object's position in _subs.
            p.SubIndex = _current.Index
            _current.Add(p)
        Else
            MyBase.Add(p)
        End If
    End Sub

    ''' <summary>
    ''' Sub-objects are sealed with no fixed fields, since those belong to the record itself.
    ''' Clearing _current sends any later Add to the top level until another marker arrives.
    ''' </summary>
    Friend Overrides Sub Seal(fixedProps As List(Of EdbProp), keepShadowed As Boolean)
        MyBase.Seal(fixedProps, keepShadowed)
        If _subs IsNot Nothing Then
            For Each s As EdbSubObject In _subs
                s.Seal(Nothing, keepShadowed)
            Next
            _subs.TrimExcess()
        End If
        _current = Nothing
    End Sub

    ''' <summary>
    ''' Matches on the value of property 60004 inside each sub-object, not on Index, and returns the
    ''' first match. A sub-object without 60004 reads as -1, so an index of -1 matches the first
    ''' such sub-object.
    ''' </summary>
    Public Function SubObject(index As Integer) As EdbSubObject
        If _subs Is Nothing Then Return Nothing
        For Each s As EdbSubObject In _subs
            If s.GetInt(60004, -1) = index Then Return s
        Next
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return Table.Name & " " & Ref.ToString()
    End Function

    ' Builds a record from a slot: the fixed fields first, then the property
    ' stream, inflated and joined with its blobs when it is compressed.
    Friend Shared Function FromSlot(table As EdbTable, d As Byte(), off As Integer, L As Integer, keepShadowed As Boolean) As EdbRecord
        Dim meta As EdbClassMeta = table.Meta
        Dim fixedLen = meta.FixedLength
        ' The slot must hold the fixed fields plus three header bytes. For example, fixedLen 20
        ' with L 22 returns Nothing.
        If fixedLen + 3 > L Then Return Nothing
        Dim empty = True
        ' A slot whose first six bytes are all zero is treated as empty.
        For k = 0 To 5
            If d(off + k) <> 0 Then
                empty = False
                Exit For
            End If
        Next
        If empty Then Return Nothing
        Dim pool = table.Database.Pool
        Dim rec As New EdbRecord(table)
        Dim fixedProps As New List(Of EdbProp)(meta.Fields.Count)
        Dim pos = off
        Dim first = True
        ' Fields are decoded in metadata order, and pos advances by fld.Size whatever width the
        ' type reads. Values here are big-endian, unlike the stream.
        For Each fld As EdbField In meta.Fields
            Dim v As Object
            Select Case fld.TypeCode
                ' Types 14 and 15 store the same two parts in opposite order: 14 has the 32-bit
                ' value first, while 15 has the 16-bit one first.
                Case 14
                    v = pool.RefValue(EdbUtil.U16BE(d, pos + 4), EdbUtil.I32BE(d, pos), 0)
                Case 15
                    v = pool.RefValue(EdbUtil.U16BE(d, pos), EdbUtil.I32BE(d, pos + 2), 0)
                Case 9, 10, 17
                    ' Text ends at the first zero byte or at the field size, whichever comes
                    ' first.
                    Dim z = pos
                    While z < pos + fld.Size AndAlso d(z) <> 0
                        z += 1
                    End While
                    v = pool.Text(d, pos, z - pos)
                Case 1, 2
                    v = pool.IntValue(d(pos))
                Case 3, 13
                    v = pool.IntValue(EdbUtil.I16BE(d, pos))
                Case 4
                    v = pool.IntValue(EdbUtil.I32BE(d, pos))
                Case 6
                    v = pool.DoubleValue(EdbUtil.F64BE(d, pos))
                Case Else
                    v = EdbUtil.Slice(d, pos, fld.Size)
            End Select
            ' Only the first field can set Ref; later references stay plain properties.
            If first AndAlso TypeOf v Is EdbRef Then rec.Ref = CType(v, EdbRef)
            first = False
            fixedProps.Add(New EdbProp With {.Pid = fld.Pid, .TypeCode = fld.TypeCode, .Value = v, .IsFixed = True})
            pos += fld.Size
        Next
        Dim tail = off + fixedLen
        Dim body As Byte()
        ' 65535 in the two bytes after the header's first byte means the stream follows
        ' uncompressed; any other value means it is compressed.
        If EdbUtil.U16BE(d, tail + 1) = 65535 Then
            body = EdbUtil.Slice(d, tail + 3, L - fixedLen - 3)
        Else
            rec.Compressed = True
            Dim packed = EdbUtil.Slice(d, tail + 3, L - fixedLen - 3)
            ' Blob and xblob are looked up by class index and record id, so Ref must already be
            ' set. The bytes are joined as slot part, then blob, then xblob, and only then
            ' inflated.
            Dim blob = table.Database.Blobs.GetData(table.ClassIndex, rec.Id)
            If blob IsNot Nothing Then
                Dim joined(packed.Length + blob.Length - 1) As Byte
                Buffer.BlockCopy(packed, 0, joined, 0, packed.Length)
                Buffer.BlockCopy(blob, 0, joined, packed.Length, blob.Length)
                packed = joined
            End If
            If table.UsesXBlob Then
                Dim xblob = table.Database.XBlobs.GetData(table.ClassIndex, rec.Id)
                If xblob IsNot Nothing Then
                    Dim joined(packed.Length + xblob.Length - 1) As Byte
                    Buffer.BlockCopy(packed, 0, joined, 0, packed.Length)
                    Buffer.BlockCopy(xblob, 0, joined, packed.Length, xblob.Length)
                    packed = joined
                End If
            End If
            body = EdbUtil.Inflate(packed, 0)
        End If
        ' A parse failure is kept in ParseError, and the record is still sealed and returned with
        ' the properties read before the failure.
        Try
            PropertyStream.Parse(table.Database, body, rec)
        Catch ex As Exception
            rec.ParseError = ex.Message
        End Try
        rec.Seal(fixedProps, keepShadowed)
        Return rec
    End Function

End Class
End Namespace
