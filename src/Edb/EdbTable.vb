' Reads one table of an EdbDatabase whose records are stored as fixed-size slots in a .eod file,
' with the record length taken from the header of the matching .eox file. EnsureLayout reads that
' header once. EnsureData loads the whole .eod into a buffer shared under _lock, and ReadSlot
' serves single slots from that buffer or, once it is released, from a lazily opened FileStream.
' SlotOffsets walks the used slots, and Load, BuildRefIndex and BuildIdIndex iterate them and then
' call ReleaseData so the buffer is not kept. Records caches the result of Load until Release
' clears it together with the buffer and the stream.
Imports System.IO
Imports System.Security.Cryptography
Imports GalriLia.Edb

Namespace Edb

    Public Class EdbTable
        Public ReadOnly Property Database As EdbDatabase
        Public ReadOnly Property ClassIndex As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property Meta As EdbClassMeta

        Public Sub New(db As EdbDatabase, classIndex As Integer, name As String, meta As EdbClassMeta)
            Me.Database = db
            Me.ClassIndex = classIndex
            Me.Name = name
            Me.Meta = meta
        End Sub

        Private ReadOnly Property Tag As String
            Get
                Return Database.Name & "/" & Name
            End Get
        End Property

        ''' <summary>
        ''' Only a table named Block, in any letter case, also hashes XBlobs data in SlotHash.
        ''' </summary>
        Public ReadOnly Property UsesXBlob As Boolean
            Get
                Return String.Equals(Name, "Block", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Private ReadOnly Property EodPath As String
            Get
                Return SharedFile.Resolve(Path.Combine(Database.Folder, Name & ".eod"), Database.Overlay)
            End Get
        End Property

        ''' <summary>
        ''' Drops the cached records, the buffer and the stream, so the next access reads from disk
        ''' again; the layout fields stay set.
        ''' </summary>
        Public Sub Release()
            _records = Nothing
            SyncLock _lock
                _data = Nothing
                _fs?.Dispose()
                _fs = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Drops only the buffer. The stream stays open, so ReadSlot keeps working from the file,
        ''' and any later EnsureData reads the whole file again.
        ''' </summary>
        Public Sub ReleaseData()
            SyncLock _lock
                _data = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' _L is the record length, _slot the record plus its trailing bytes and _size the .eod
        ''' length. _layout marks that these have been read, and _valid that the table can be read
        ''' at all.
        ''' </summary>
        Private _L As Integer
        Private _slot As Integer
        Private _size As Long
        Private _layout As Boolean
        Private _valid As Boolean

        Private Sub EnsureLayout()
            ' Runs once per table: _layout is set even when the header is unusable, so an invalid
            ' table is never examined again.
            If _layout Then Return
            Dim h = EdbUtil.ReadHeader(SharedFile.Resolve(Path.Combine(Database.Folder, Name & ".eox"), Database.Overlay), 96)
            ' The record length is a 24-bit big-endian number in header bytes 12-14; for example,
            ' 00 01 20 gives 288.
            _L = (CInt(h(12)) << 16) Or (CInt(h(13)) << 8) Or h(14)
            ' Each slot is the record plus a flag byte at offset _L, plus four more bytes when
            ' header byte 75 is nonzero: 289 or 293 bytes for a 288-byte record.
            _slot = _L + If(h(75) <> 0, 5, 1)
            _size = New FileInfo(EodPath).Length
            AppLog.Write("Table {0}: record length {1}, slot {2}, fixed area {3}, eod {4} bytes",
                           Tag, _L, _slot, Meta.FixedLength, _size)
            ' The .eod must hold at least one whole slot; a shorter file is treated as invalid
            ' without the log line below.
            _valid = _L > 0 AndAlso _L <= &H1000000 AndAlso _size >= _slot
            If Not _valid AndAlso _size >= _slot Then
                AppLog.Write("Table {0}: unexpected record length {1}, table skipped", Tag, _L)
            End If
            _layout = True
        End Sub

        Private _data() As Byte

        Private Function EnsureData() As Byte()
            EnsureLayout()
            SyncLock _lock
                ' An invalid table gets an empty buffer, so SlotOffsets yields nothing and the
                ' index builders return empty maps.
                If _data Is Nothing Then _data = If(_valid, SharedFile.ReadAllBytes(EodPath), New Byte() {})
                Return _data
            End SyncLock
        End Function

        Private _fs As FileStream
        Private ReadOnly _lock As New Object

        ''' <summary>
        ''' Returns a new _slot-byte buffer for the slot at off, or Nothing for an invalid table or
        ''' a short read from the file.
        ''' </summary>
        Private Function ReadSlot(off As Integer) As Byte()
            EnsureLayout()
            If Not _valid Then Return Nothing
            SyncLock _lock
                If _data IsNot Nothing Then
                    Dim buf(_slot - 1) As Byte
                    ' Near the end of the buffer fewer bytes may remain, and the rest of buf then
                    ' stays zero.
                    Buffer.BlockCopy(_data, off, buf, 0, Math.Min(_slot, _data.Length - off))
                    Return buf
                End If
                If _fs Is Nothing Then
                    ' Opened once and shared, so setting Position and reading must stay inside the
                    ' lock. The ReadWrite and Delete sharing lets other handles keep writing to
                    ' the file or delete it while it is open here.
                    _fs = New FileStream(EodPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 4096, FileOptions.RandomAccess)
                End If
                Dim b(_slot - 1) As Byte
                _fs.Position = off
                ' Fewer than _L bytes means the record itself is cut off. A short tail past _L is
                ' left as zeros, which reads as an unused flag.
                If EdbBlobStore.ReadFull(_fs, b, _slot, 0) < _L Then Return Nothing
                Return b
            End SyncLock
        End Function

        Private _records As List(Of EdbRecord)

        Public ReadOnly Property Records As List(Of EdbRecord)
            Get
                If _records Is Nothing Then _records = Load()
                Return _records
            End Get
        End Property

        Public Function ReadAt(off As Integer) As EdbRecord
            Dim s = ReadSlot(off)
            If s Is Nothing Then Return Nothing
            Dim r = EdbRecord.FromSlot(Me, s, 0, _L, False)
            ' The offset is stored so ReadAllProps can read this slot again later.
            If r IsNot Nothing Then r.SlotOffset = off
            Return r
        End Function

        ''' <summary>
        ''' Returns 0 without touching h for slots that are unreadable or unused. Otherwise it
        ''' hashes the record bytes, then the record's blob data, and returns the first eight digest
        ''' bytes as a ULong.
        ''' </summary>
        Public Function SlotHash(off As Integer, h As IncrementalHash) As ULong
            Dim s = ReadSlot(off)
            If s Is Nothing Then Return 0
            Dim n = Math.Min(_L, s.Length)
            Dim empty = True
            ' This is the same unused test as SlotOffsets: the first six bytes are all zero, or the
            ' flag byte at _L is zero.
            For i = 0 To Math.Min(5, n - 1)
                If s(i) <> 0 Then empty = False : Exit For
            Next
            If empty OrElse s(_L) = 0 Then Return 0
            h.AppendData(s, 0, n)
            With Meta
                Dim f = .FixedLength
                ' Blob data is added only when the record extends past the fixed area and the
                ' 16-bit value at FixedLength + 1 is not FFFF.
                If f + 3 <= n AndAlso EdbUtil.U16BE(s, f + 1) <> &HFFFF Then
                    ' Type code 15 is the field type BuildRefIndex requires, whose 32-bit part
                    ' sits at offset 2 (as in ReadFixedRef). With such a first field the blob id
                    ' is read from offset 2, otherwise from offset 0.
                    Dim bi = If(.Fields.Count > 0 AndAlso .Fields(0).TypeCode = 15, EdbUtil.I32BE(s, 2), EdbUtil.I32BE(s, 0))
                    Dim bb = Database.Blobs.GetData(ClassIndex, bi)
                    If bb IsNot Nothing Then h.AppendData(bb)
                    If UsesXBlob Then
                        Dim xb = Database.XBlobs.GetData(ClassIndex, bi)
                        If xb IsNot Nothing Then h.AppendData(xb)
                    End If
                End If
            End With
            ' GetHashAndReset leaves h empty, so one IncrementalHash can be reused across calls.
            Return BitConverter.ToUInt64(h.GetHashAndReset(), 0)
        End Function

        ''' <summary>
        ''' Prefers a fresh parse of the slot with the last argument True. The record's own AllProps
        ''' are returned instead when it has no slot offset, the read fails or the parse throws; the
        ''' exception is logged, not rethrown.
        ''' </summary>
        Public Function ReadAllProps(r As EdbRecord) As List(Of EdbProp)
            If r Is Nothing Then Return New List(Of EdbProp)()
            If r.SlotOffset >= 0 Then
                Try
                    Dim s = ReadSlot(r.SlotOffset)
                    If s IsNot Nothing Then
                        Dim fresh = EdbRecord.FromSlot(Me, s, 0, _L, True)
                        If fresh IsNot Nothing Then Return fresh.AllProps
                    End If
                Catch e As Exception
                    AppLog.Write("Table {0}: re-reading record {1}: {2}", Tag, r.Ref, e.Message)
                End Try
            End If
            Return r.AllProps
        End Function

        ''' <summary>
        ''' Sums the Size of the fields before the match; for example, sizes 4, 6 and 2 with the id
        ''' on the third field give 10. Returns -1 and leaves typeCode unchanged when no field has
        ''' this id.
        ''' </summary>
        Public Function FieldOffset(pid As Integer, ByRef typeCode As Integer) As Integer
            Dim off = 0
            For Each f In Meta.Fields
                If f.Pid = pid Then
                    typeCode = f.TypeCode
                    Return off
                End If
                off += f.Size
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Maps each non-null reference key to the offsets of all slots holding it, in file order.
        ''' Fields not of type 15, and ids with no field, give an empty map.
        ''' </summary>
        Public Function BuildRefIndex(pid As Integer) As Dictionary(Of Long, List(Of Integer))
            Dim sw = AppLog.TickCount64
            Dim idx As New Dictionary(Of Long, List(Of Integer))
            Dim tc = 0
            Dim fo = FieldOffset(pid, tc)
            If fo < 0 OrElse tc <> 15 Then
                AppLog.Write("Table {0}: property {1} is not a fixed reference field, no index", Tag, pid)
                Return idx
            End If
            Dim data = EnsureData()
            For Each off In SlotOffsets()
                ' A reference is a 16-bit value followed by a 32-bit value at the field's offset
                ' within the slot.
                Dim r As New EdbRef(EdbUtil.U16BE(data, off + fo), EdbUtil.I32BE(data, off + fo + 2))
                If r.IsNull Then Continue For
                Dim lst As List(Of Integer) = Nothing
                If Not idx.TryGetValue(r.Key, lst) Then
                    lst = New List(Of Integer)(2)
                    idx(r.Key) = lst
                End If
                lst.Add(off)
            Next
            For Each l In idx.Values
                l.TrimExcess()
            Next
            ' The buffer is released once the index is built, so a later ReadFixed call loads the
            ' file again.
            ReleaseData()
            AppLog.Write("Table {0}: index on {1}: {2} keys in {3} ms {4}", Tag, pid, idx.Count, AppLog.TickCount64 - sw, AppLog.Mem())
            Return idx
        End Function

        ''' <summary>
        ''' These readers take absolute .eod offsets (slot start plus field offset). They load the
        ''' whole file when needed but never release it, so it stays until ReleaseData or Release.
        ''' </summary>
        Public Function ReadFixedRef(slotOffset As Integer, fieldOffset As Integer) As EdbRef
            Dim d = EnsureData()
            Return New EdbRef(EdbUtil.U16BE(d, slotOffset + fieldOffset),
                              EdbUtil.I32BE(d, slotOffset + fieldOffset + 2))
        End Function

        Public Function ReadOwnId(slotOffset As Integer) As Integer
            ' Reads the slot's first four bytes as a big-endian id, the same value BuildIdIndex
            ' keys on.
            Return EdbUtil.I32BE(EnsureData(), slotOffset)
        End Function

        Public Function ReadFixedInt16(slotOffset As Integer, fieldOffset As Integer) As Integer
            Return EdbUtil.I16BE(EnsureData(), slotOffset + fieldOffset)
        End Function

        Public Function ReadFixedByte(slotOffset As Integer, fieldOffset As Integer) As Integer
            Return EnsureData()(slotOffset + fieldOffset)
        End Function

        Public Function BuildIdIndex() As Dictionary(Of Integer, Integer)
            Dim idx As New Dictionary(Of Integer, Integer)
            Dim data = EnsureData()
            For Each off In SlotOffsets()
                Dim id = EdbUtil.I32BE(data, off)
                ' When an id occurs more than once, the first slot holding it wins.
                If Not idx.ContainsKey(id) Then idx(id) = off
            Next
            ReleaseData()
            Return idx
        End Function

        ''' <summary>
        ''' Parses every used slot from the single shared buffer. A slot that throws is counted and
        ''' skipped rather than ending the load.
        ''' </summary>
        Private Function Load() As List(Of EdbRecord)
            Dim res As New List(Of EdbRecord)
            Dim t0 = AppLog.TickCount64
            Try
                Dim data = EnsureData()

                Dim slotErr = 0
                Dim propErr = 0
                For Each slotOff In SlotOffsets()
                    Dim r As EdbRecord = Nothing
                    Try
                        r = EdbRecord.FromSlot(Me, data, slotOff, _L, False)
                    Catch exSlot As Exception
                        slotErr += 1
                        ' Only the first five failures of each kind are logged, so a damaged table
                        ' cannot flood the log.
                        If slotErr <= 5 Then
                            AppLog.Write("Table {0}: slot @{1}: {2}: {3}", Tag, slotOff, exSlot.GetType().Name, exSlot.Message)
                        End If
                        ' An out-of-memory failure ends the whole load instead of being counted as
                        ' one bad slot.
                        If TypeOf exSlot Is OutOfMemoryException Then Throw
                    End Try
                    If r IsNot Nothing Then
                        r.SlotOffset = slotOff
                        res.Add(r)
                        If r.ParseError IsNot Nothing Then
                            propErr += 1
                            If propErr <= 5 Then AppLog.Write("Table {0}: record {1}: {2}", Tag, r.Ref, r.ParseError)
                        End If
                    End If
                Next
                res.TrimExcess()
                AppLog.Write("Table {0}: {1} records, {2} slot errors, {3} property errors, {4} ms {5}",
                             Tag, res.Count, slotErr, propErr, AppLog.TickCount64 - t0, AppLog.Mem())
            Catch ex As Exception
                AppLog.WriteError("loading table " & Tag, ex)
                Throw
            Finally
                ' Runs on both success and failure, so the full buffer never outlives the load.
                ReleaseData()
            End Try
            Return res
        End Function

        Public Overrides Function ToString() As String
            Return Database.Name & " : " & Name
        End Function

        ''' <summary>
        ''' Steps through the buffer in _slot strides from 0 while a whole slot fits, so a partial
        ''' slot at the end is ignored; _slot 289 gives offsets 0, 289 and 578. Because this is an
        ''' iterator, EnsureData runs only when enumeration starts.
        ''' </summary>
        Public Iterator Function SlotOffsets() As IEnumerable(Of Integer)
            Dim data() As Byte = EnsureData()
            Dim off = 0
            Do While off + _slot <= data.Length
                Dim used = False
                For i = 0 To 5
                    If data(off + i) <> 0 Then used = True : Exit For
                Next
                ' A slot is used when any of its first six bytes is nonzero and its flag byte at
                ' _L is nonzero.
                If used AndAlso data(off + _L) <> 0 Then Yield off
                off += _slot
            Loop
        End Function

    End Class

End Namespace
