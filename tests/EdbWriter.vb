Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Writes one project database folder (a main .edb folder or a sub database such as TEST.sdb)
''' in the on-disk format the program reads (../shared/edb/edb-format.md): Blob.eod with the
''' schema and class layouts, and a Class.eod/Class.eox pair per table.
''' Records are added as (table, TypeId, Id, properties); the pid codecs of the schema follow
''' the first value given for each pid (see CodecOf), or Codecs set beforehand.
''' </summary>
Public Class EdbWriter
    ''' <summary>Default fixed fields after the own reference (type 14, pid 60001): a table
    ''' gets those whose pid one of its records sets (60402 page, 60401 symbol variant, 60242
    ''' symbol number, 60821/60822 variant's symbol and number).</summary>
    Public Shared ReadOnly FixedDefaults As (Type As Integer, Size As Integer, Pid As Integer)() =
        {(15, 6, 60402), (15, 6, 60401), (3, 2, 60242), (15, 6, 60821), (1, 1, 60822)}
    Private Const Block As Integer = 256, SchemaClass As Integer = 100

    Public ReadOnly Property Folder As String
    ''' <summary>Codec per pid (>= 60000). Filled from the first value of a pid unless set.</summary>
    Public ReadOnly Property Codecs As New Dictionary(Of Integer, Integer) From {{60011, 12}}
    ''' <summary>Record length L of tables made from here on.</summary>
    Public Property RecordLength As Integer = 1024
    Private ReadOnly _tables As New List(Of TableData)
    Private ReadOnly _subs As New List(Of EdbWriter)
    Private ReadOnly _isMain As Boolean

    Private Class TableData
        Public Name As String
        Public L As Integer
        Public Fields As List(Of (Type As Integer, Size As Integer, Pid As Integer))
        Public ReadOnly Records As New List(Of (Ref As EdbRef, Props As Props, Compressed As Boolean))
    End Class

    Public Sub New(folder As String)
        Me.New(folder, True)
    End Sub
    Private Sub New(folder As String, isMain As Boolean)
        Me.Folder = folder : _isMain = isMain
    End Sub

    ''' <summary>A sub database folder (symbol library "X.sdb", "Settings.xdb", ...) written with this one.</summary>
    Public Function SubDb(name As String) As EdbWriter
        Dim w As New EdbWriter(Path.Combine(Folder, name), False)
        _subs.Add(w)
        Return w
    End Function

    ''' <summary>Declares a table (class index = order of first use) with its fixed fields after the own reference;
    ''' without fields it takes the FixedDefaults its records use.</summary>
    Public Sub Table(name As String, ParamArray fixedFields() As (Type As Integer, Size As Integer, Pid As Integer))
        Dim t = FindTable(name)
        t.Fields = If(fixedFields.Length = 0, Nothing, New List(Of (Type As Integer, Size As Integer, Pid As Integer))(fixedFields))
    End Sub

    ''' <summary>Adds a record and returns its reference (typeId, id), to be used as a property value.
    ''' A record whose stream does not fit the slot is stored compressed; compressed forces it.</summary>
    Public Function Add(table As String, typeId As Integer, id As Integer, Optional props As Props = Nothing,
                        Optional compressed As Boolean = False) As EdbRef
        Dim r As New EdbRef(typeId, id)
        FindTable(table).Records.Add((r, If(props, New Props()), compressed))
        Return r
    End Function

    Private Function FindTable(name As String) As TableData
        Dim t = _tables.FirstOrDefault(Function(x) x.Name = name)
        If t Is Nothing Then
            t = New TableData With {.Name = name, .L = RecordLength}
            _tables.Add(t)
        End If
        Return t
    End Function

    ''' <summary>Writes the folder (and its sub databases). The main database always gets a Project.eox.</summary>
    Public Sub Write()
        If _isMain Then FindTable("Project")
        Directory.CreateDirectory(Folder)
        For Each t In _tables
            For Each r In t.Records
                For Each p In r.Props
                    If Not p.IsUser AndAlso p.Pid >= 60000 AndAlso Not Codecs.ContainsKey(p.Pid) Then Codecs(p.Pid) = CodecOf(p.Value)
                Next
            Next
        Next
        Dim blob As New MemoryStream()
        Dim schema As New MemoryStream()
        Dim sw As New BinaryWriter(schema)
        sw.Write(New Byte(7) {}) : sw.Write(_tables.Count)
        For Each t In _tables
            sw.Write(Encoding.ASCII.GetBytes(t.Name & ChrW(0)))
        Next
        sw.Write(5535)
        Dim codecTable(8 * 5535 - 1) As Byte
        For Each kv In Codecs
            codecTable(8 * (kv.Key - 60000)) = CByte(kv.Value)
        Next
        sw.Write(codecTable)
        WriteBlob(blob, SchemaClass, 0, Pack(schema.ToArray()))
        For ci = 0 To _tables.Count - 1
            Dim t = _tables(ci)
            Dim fields As New List(Of (Type As Integer, Size As Integer, Pid As Integer)) From {(14, 6, 60001)}
            fields.AddRange(If(t.Fields, FixedDefaults.Where(Function(f) t.Records.Any(Function(r) r.Props.Any(Function(p) p.Pid = f.Pid AndAlso Not p.IsUser)))))
            Dim layout As New MemoryStream(), lw As New BinaryWriter(layout)
            lw.Write(0) : lw.Write(fields.Count)
            For Each f In fields
                lw.Write(CByte(f.Type)) : lw.Write(f.Size) : lw.Write(CUShort(f.Pid))
            Next
            WriteBlob(blob, ci, 0, Pack(layout.ToArray()))
            Dim fixLen = fields.Sum(Function(f) f.Size), area = t.L - fixLen - 3
            Using eod = File.Create(Path.Combine(Folder, t.Name & ".eod"))
                For Each r In t.Records
                    Dim slot As New MemoryStream()
                    For Each f In fields
                        Dim v = If(f.Pid = 60001, r.Ref, r.Props.LastOrDefault(Function(x) x.Pid = f.Pid AndAlso Not x.IsUser)?.Value)
                        Dim b = FixedBytes(f.Type, f.Size, v)
                        slot.Write(b, 0, b.Length)
                    Next
                    Dim stream = StreamBytes(r.Props, fields)
                    Dim packed = If(r.Compressed OrElse stream.Length > area, Pack(stream), Nothing)
                    slot.WriteByte(0)
                    If packed Is Nothing Then
                        slot.Write({&HFF, &HFF}, 0, 2) : slot.Write(stream, 0, stream.Length)
                    Else
                        slot.Write({0, 0}, 0, 2) : slot.Write(packed, 0, Math.Min(area, packed.Length))
                        If packed.Length > area Then WriteBlob(blob, ci, r.Ref.Id, packed.Skip(area).ToArray())
                    End If
                    slot.SetLength(t.L) : slot.Position = t.L : slot.WriteByte(1)
                    eod.Write(slot.ToArray(), 0, t.L + 1)
                Next
            End Using
            Dim eox(95) As Byte
            Array.Copy(BE(t.L, 4), 1, eox, 12, 3)
            File.WriteAllBytes(Path.Combine(Folder, t.Name & ".eox"), eox)
        Next
        File.WriteAllBytes(Path.Combine(Folder, "Blob.eod"), blob.ToArray())
        For Each s In _subs
            s.Write()
        Next
    End Sub

    ''' <summary>Codec a pid gets from its first value.</summary>
    Public Shared Function CodecOf(v As Object) As Integer
        Select Case True
            Case TypeOf v Is Byte, TypeOf v Is Boolean : Return 1
            Case TypeOf v Is Short : Return 3
            Case TypeOf v Is Integer : Return 4
            Case TypeOf v Is Single : Return 5
            Case TypeOf v Is Double : Return 6
            Case TypeOf v Is PointD : Return 7
            Case TypeOf v Is Long : Return 8
            Case TypeOf v Is String : Return 10
            Case TypeOf v Is EdbRef : Return If(DirectCast(v, EdbRef).SubId <> 0, 18, 15)
            Case TypeOf v Is Double() : Return 19
            Case TypeOf v Is Byte() : Return 20
            Case TypeOf v Is Guid : Return 24
        End Select
        Throw New ArgumentException("No codec for " & If(v?.GetType().Name, "Nothing"))
    End Function

    ''' <summary>The property stream (LE) of the props that are not fixed fields; runs of user props
    ''' become one 60011 list; ends with pid 0.</summary>
    Private Function StreamBytes(props As Props, fields As List(Of (Type As Integer, Size As Integer, Pid As Integer))) As Byte()
        Dim ms As New MemoryStream(), w As New BinaryWriter(ms)
        Dim inList = False
        For Each p In props
            If p.IsUser Then
                If Not inList Then w.Write(CUShort(60011)) : inList = True
                w.Write(CUShort(p.Pid)) : w.Write(CUShort(p.Index)) : w.Write(Encoding.UTF8.GetBytes(CStr(p.Value) & ChrW(0)))
                Continue For
            End If
            If inList Then w.Write(&HFFFFUS) : inList = False
            If fields.Any(Function(f) f.Pid = p.Pid) Then Continue For
            w.Write(CUShort(p.Pid))
            If p.Pid < 60000 Then
                Dim raw = DirectCast(p.Value, Raw)
                w.Write(CByte(raw.Type)) : w.Write(raw.Data.Length) : w.Write(raw.Data)
                Continue For
            End If
            Dim v = p.Value
            Select Case Codecs(p.Pid)
                Case 1, 2 : w.Write(CByte(v))
                Case 3, 13 : w.Write(CShort(v))
                Case 4 : w.Write(CInt(v))
                Case 5 : w.Write(CSng(v))
                Case 6 : w.Write(CDbl(v))
                Case 7 : w.Write(DirectCast(v, PointD).X) : w.Write(DirectCast(v, PointD).Y)
                Case 8 : w.Write(CLng(v))
                Case 9, 10 : w.Write(Encoding.UTF8.GetBytes(CStr(v) & ChrW(0)))
                Case 14, 15, 18
                    Dim r = DirectCast(v, EdbRef)
                    w.Write(CUShort(r.TypeId)) : w.Write(r.Id)
                    If Codecs(p.Pid) = 18 Then w.Write(r.SubId)
                Case 19 : For Each d In DirectCast(v, Double()) : w.Write(d) : Next
                Case 20 : w.Write(DirectCast(v, Byte()).Length) : w.Write(DirectCast(v, Byte()))
                Case 24, 25 : w.Write(DirectCast(v, Guid).ToByteArray())
                Case Else : Throw New ArgumentException("Codec " & Codecs(p.Pid) & " of pid " & p.Pid)
            End Select
        Next
        If inList Then w.Write(&HFFFFUS)
        w.Write(CUShort(0))
        Return ms.ToArray()
    End Function

    ''' <summary>A fixed field value, big-endian (type 14: id then type; 15: type then id).</summary>
    Private Shared Function FixedBytes(type As Integer, size As Integer, v As Object) As Byte()
        Dim b(size - 1) As Byte, src As Byte() = {}
        If v IsNot Nothing Then
            Select Case type
                Case 14 : src = BE(DirectCast(v, EdbRef).Id, 4).Concat(BE(DirectCast(v, EdbRef).TypeId, 2)).ToArray()
                Case 15 : src = BE(DirectCast(v, EdbRef).TypeId, 2).Concat(BE(DirectCast(v, EdbRef).Id, 4)).ToArray()
                Case 9, 10, 17 : src = Encoding.UTF8.GetBytes(CStr(v))
                Case 1, 2 : src = {CByte(v)}
                Case 3, 13 : src = BE(CInt(v), 2)
                Case 4 : src = BE(CInt(v), 4)
                Case 6 : src = BitConverter.GetBytes(CDbl(v)).Reverse().ToArray()
                Case Else : src = DirectCast(v, Byte())
            End Select
        End If
        Array.Copy(src, b, Math.Min(size, src.Length))
        Return b
    End Function

    Private Shared Function BE(v As Long, n As Integer) As Byte()
        Return Enumerable.Range(0, n).Select(Function(i) CByte((v >> (8 * (n - 1 - i))) And &HFF)).ToArray()
    End Function

    ''' <summary>Int32 LE length, Int32 LE packed length, then a zlib stream (78 DA + raw deflate; no Adler-32,
    ''' which the reader does not check).</summary>
    Private Shared Function Pack(payload As Byte()) As Byte()
        Dim z As New MemoryStream()
        z.WriteByte(&H78) : z.WriteByte(&HDA)
        Using d As New DeflateStream(z, CompressionLevel.Optimal, True)
            d.Write(payload, 0, payload.Length)
        End Using
        Return BitConverter.GetBytes(payload.Length).Concat(BitConverter.GetBytes(CInt(z.Length))).Concat(z.ToArray()).ToArray()
    End Function

    ''' <summary>A blob chain (class, oid): blocks of 256 bytes, header U16 BE class, U32 BE oid,
    ''' U16 BE chain index, 3 unread bytes, 244 payload bytes, 1 unread byte.</summary>
    Private Shared Sub WriteBlob(blob As Stream, cls As Integer, oid As Integer, data As Byte())
        Dim n = Block - 12
        For i = 0 To Math.Max(0, (data.Length - 1) \ n)
            Dim b(Block - 1) As Byte
            Array.Copy(BE(cls, 2).Concat(BE(oid, 4)).Concat(BE(i, 2)).ToArray(), b, 8)
            Array.Copy(data, i * n, b, 11, Math.Min(n, data.Length - i * n))
            blob.Write(b, 0, Block)
        Next
    End Sub
End Class

''' <summary>A raw property with pid &lt; 60000: type byte and bytes.</summary>
Public Class Raw
    Public ReadOnly Type As Integer, Data As Byte()
    Public Sub New(type As Integer, data As Byte())
        Me.Type = type : Me.Data = data
    End Sub
End Class

''' <summary>One property of a record: pid >= 60000 with a value, a user property (pid &lt; 60000,
''' index, text; stored in the 60011 list) or a Raw one.</summary>
Public Class Prop
    Public Pid As Integer, Index As Integer, Value As Object
    Public ReadOnly Property IsUser As Boolean
        Get
            Return Pid < 60000 AndAlso Not TypeOf Value Is Raw
        End Get
    End Property
End Class

''' <summary>Record properties in stream order, e.g. New Props From {{61101, "1"}, {60982, loc}, {11011, "First page"}, {20100, 1, "PN-001"}}.
''' Pids below 60000 with a text are user properties (index 0 unless given); 60005 starts a sub-object
''' that takes every later property.</summary>
Public Class Props
    Inherits List(Of Prop)
    Public Overloads Sub Add(pid As Integer, value As Object)
        Add(New Prop With {.Pid = pid, .Value = value})
    End Sub
    Public Overloads Sub Add(pid As Integer, index As Integer, text As String)
        Add(New Prop With {.Pid = pid, .Index = index, .Value = text})
    End Sub
End Class
