' Helpers that the EDB readers share: they decode big-endian integers and doubles from byte
' arrays, copy bounded slices, search for byte patterns, decompress zlib-wrapped Deflate data and
' read the first bytes of a file. The block store uses the integer decoders on block headers, and
' the database uses Inflate and FindPattern on the schema blob. Inflate caps its output at
' MaxInflate and returns whatever it has already produced when the stream is cut off or corrupt.
Namespace Edb
Public Module EdbUtil
    ' Защита от zip-бомбы: разумная верхняя граница одного развёрнутого блока
    Public Const MaxInflate As Integer = 256 * 1024 * 1024

    Public Function U16BE(b() As Byte, o As Integer) As Integer
        ' High byte comes first, so bytes 01 02 give 258; the caller must keep o+1 in range.
        Return (CInt(b(o)) << 8) Or b(o + 1)
    End Function
    Public Function I16BE(b() As Byte, o As Integer) As Integer
        Dim u = U16BE(b, o)
        ' The upper half maps to negatives, so 0xFFFF (65535) becomes -1.
        Return If(u > 32767, u - 65536, u)
    End Function
    Public Function U32BE(b() As Byte, o As Integer) As Long
        ' Each byte is widened to Long first so the shift by 24 cannot overflow Int32; the result
        ' is in 0..4294967295.
        Return (CLng(b(o)) << 24) Or (CLng(b(o + 1)) << 16) Or (CLng(b(o + 2)) << 8) Or b(o + 3)
    End Function
    Public Function I32BE(b() As Byte, o As Integer) As Integer
        Dim u = U32BE(b, o)
        ' Subtracting 2^32 above Int32.MaxValue turns FF FF FF FF into -1.
        Return CInt(If(u > 2147483647, u - 4294967296L, u))
    End Function
    Public Function F64BE(b() As Byte, o As Integer) As Double
        Dim t(7) As Byte
        ' The bytes are reversed because BitConverter reads in host order, which is little-endian
        ' on usual hosts.
        For i = 0 To 7
            t(i) = b(o + 7 - i)
        Next
        Return BitConverter.ToDouble(t, 0)
    End Function

    Public Function Slice(b() As Byte, o As Integer, n As Integer) As Byte()
        ' A negative offset, a non-positive count or an offset past the end gives an empty array;
        ' otherwise n is clamped, so length 10, o=8, n=5 yields 2 bytes.
        If o < 0 OrElse n <= 0 OrElse o >= b.Length Then Return New Byte() {}
        n = Math.Min(n, b.Length - o)
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(b, o, r, 0, n)
        Return r
    End Function

    Public Function FindPattern(s() As Byte, pat() As Byte, start As Integer) As Integer
        ' If the pattern is longer than s, the loop never runs and the result is -1.
        For i = Math.Max(0, start) To s.Length - pat.Length
            Dim ok = True
            For j = 0 To pat.Length - 1
                If s(i + j) <> pat(j) Then ok = False : Exit For
            Next
            If ok Then Return i
        Next
        Return -1
    End Function

    ''' <summary> Раскрутка Deflate: 8 служебных байтов, затем 2 байта заголовка zlib. </summary>
    Public Function Inflate(data() As Byte, offset As Integer) As Byte()
        ' The 8 service bytes and the 2-byte zlib header are skipped because DeflateStream expects
        ' raw Deflate; the trailing checksum is never checked.
        Dim start = offset + 10
        If data Is Nothing OrElse start >= data.Length Then Return New Byte() {}
        ' 0x78 is the zlib method byte for Deflate; any other value gives an empty array, which
        ' ReadSchema rejects as too short.
        If data(offset + 8) <> &H78 Then Return New Byte() {}
        Using ms As New IO.MemoryStream(data, start, data.Length - start)
            Using ds As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Decompress)
                Using ous As New IO.MemoryStream()
                    Dim buf(16383) As Byte
                    ' Защита от битого потока: вывод ограничен MaxInflate.
                    Try
                        Do
                            Dim count = ds.Read(buf, 0, buf.Length)
                            If count <= 0 Then Exit Do
                            ous.Write(buf, 0, count)
                            ' The cap is checked only after a write, so the output can exceed it
                            ' by up to one 16 KB buffer before the loop stops.
                            If ous.Length > MaxInflate Then
                                AppLog.Write("Inflate: output larger than {0} MB, stopped (corrupt stream?)", MaxInflate \ 1024 \ 1024)
                                Exit Do
                            End If
                        Loop
                    Catch ex As IO.InvalidDataException
                        ' битый поток: возвращаем то, что успело распаковаться
                    End Try
                    Return ous.ToArray()
                End Using
            End Using
        End Using
    End Function

    ''' <summary> Открывает файл для чтения и читает его первые size байт —
    ''' достаточно, чтобы прочесть его шапку. </summary>
    Public Function ReadHeader(path As String, size As Integer) As Byte()
        Dim buf(size - 1) As Byte
        Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ' Bytes that a single Read does not fill stay zero, for example when the file is
            ' shorter than size.
            fs.Read(buf, 0, size)
        End Using
        Return buf
    End Function
End Module
End Namespace
