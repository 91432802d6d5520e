Namespace Edb
''' <summary>
''' Блочное хранилище Blob.eod (PC-EDB): блоки по BLOCK байтов; шапка блока —
''' номер класса (UInt16 BE), oid (UInt32 BE), индекс блока в цепочке
''' (UInt16 BE), далее данные.
''' </summary>
Public Class EdbBlobStore
    Private ReadOnly BLOCK As Integer = 256
    ''' <summary>
    ''' The payload per block is blockSize - 12: 244 bytes for 256-byte blocks and 32756 for
    ''' 32768-byte blocks.
    ''' </summary>
    Private ReadOnly DATA As Integer = 256 - 12
    Private ReadOnly _path As String
    Private ReadOnly _chains As New Dictionary(Of Long, Long()) ' (cls,oid) -> блоки
    Private ReadOnly _lock As New Object()
    Private _fs As IO.FileStream

    Public Sub New(path As String, Optional blockSize As Integer = 256, Optional overlay As ProjectOverlay = Nothing)
        path = SharedFile.Resolve(path, overlay)
        ' Файл может быть открыт на запись другим процессом: открываем на
        ' чтение, разделяя запись, и игнорируем неполный последний блок.
        _path = path : BLOCK = blockSize : DATA = blockSize - 12
        ' A missing file, or one shorter than a block, leaves the store empty. Count is then 0 and
        ' GetData returns Nothing.
        If Not IO.File.Exists(path) OrElse New IO.FileInfo(path).Length < BLOCK Then
            Return
        End If
        Dim chains As New Dictionary(Of Long, SortedList(Of Integer, Long))
        Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read,
                                      IO.FileShare.Read Or IO.FileShare.Write Or IO.FileShare.Delete,
                                      65536, IO.FileOptions.SequentialScan)
            Dim b(BLOCK - 1) As Byte
            Dim pos As Long = 0
            Do While ReadFull(fs, b, BLOCK) = BLOCK
                Dim cls = EdbUtil.U16BE(b, 0), oid = EdbUtil.U32BE(b, 2),
                    idx = EdbUtil.U16BE(b, 6), key = MakeKey(cls, oid)
                Dim sl As SortedList(Of Integer, Long) = Nothing
                If Not chains.TryGetValue(key, sl) Then : sl = New SortedList(Of Integer, Long) : chains(key) = sl : End If
                ' If a chain index repeats, the first block in the file wins.
                If Not sl.ContainsKey(idx) Then sl.Add(idx, pos)
                pos += BLOCK
            Loop
        End Using
        ' Chains are stored in index order with gaps closed up. Indexes 0 and 2 produce two
        ' consecutive payloads.
        For Each e In chains : _chains(e.Key) = e.Value.Values.ToArray() : Next
    End Sub

    Friend Shared Function ReadFull(fs As IO.Stream, buf() As Byte, count As Integer,
                                    Optional offset As Integer = 0) As Integer
        Dim n = 0
        Do While n < count
            Dim r = fs.Read(buf, offset + n, count - n)
            If r <= 0 Then Exit Do
            n += r
        Loop
        Return n
    End Function

    Private Shared Function MakeKey(cls As Integer, oid As Long) As Long
        ' The class goes in the upper 32 bits and the oid in the lower 32. Class 100 with oid 0
        ' gives 100 << 32.
        Return (CLng(cls) << 32) Or (oid And &HFFFFFFFFL)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return _chains.Count
        End Get
    End Property
    Public Sub Clear()
        SyncLock _lock
            ' After Clear, GetData finds no chains and returns Nothing.
            _chains.Clear() : If _fs IsNot Nothing Then _fs.Dispose() : _fs = Nothing
        End SyncLock
    End Sub
    ''' <summary> Есть ли у объекта блоб. </summary>
    Public Function Contains(cls As Integer, oid As Long) As Boolean
        Return _chains.ContainsKey(MakeKey(cls, oid))
    End Function
    ''' <summary> Собранное тело объекта: все блоки цепочки по индексу,
    ''' недочитанная часть — нули. Nothing, если блоба нет. </summary>
    Public Function GetData(cls As Integer, oid As Long) As Byte()
        Dim chain() As Long = Nothing
        ' Чтение под блокировкой: один открытый поток на хранилище.
        SyncLock _lock
            If Not _chains.TryGetValue(MakeKey(cls, oid), chain) Then Return Nothing
            ' One random-access stream is opened lazily and reused. Its Position is shared state,
            ' which is why reads stay under the lock.
            If _fs Is Nothing Then _fs = New IO.FileStream(_path, IO.FileMode.Open, IO.FileAccess.Read,
                IO.FileShare.Read Or IO.FileShare.Write Or IO.FileShare.Delete, 4096, IO.FileOptions.RandomAccess)
            ' For example, 3 blocks of 244 bytes give 732 bytes. After a short read, the remaining
            ' bytes stay zero.
            Dim result(chain.Length * DATA - 1) As Byte
            For i = 0 To chain.Length - 1
                _fs.Position = chain(i) + 11
                If ReadFull(_fs, result, DATA, i * DATA) < DATA Then Exit For
            Next
            Return result
        End SyncLock
    End Function
End Class
End Namespace
