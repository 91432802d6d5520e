' Decodes a little-endian property stream into calls to EdbRecord.Add. Each entry starts with a
' 16-bit pid: 0 ends the stream and 65535 is skipped. Pids under 60000 carry a type byte and a
' 32-bit length followed by raw bytes. Higher pids take their value type from db.PropertyType, and
' that type fixes the layout. Malformed data throws InvalidDataException, and PlausiblePid
' supports the length repair for type 20.
Namespace Edb
Public Module PropertyStream

    Public Sub Parse(db As EdbDatabase, s As Byte(), r As EdbRecord)
        Dim pool = db.Pool
        Dim p = 0
        ' A pid needs two bytes, so a single trailing byte is ignored.
        While p + 2 <= s.Length
            Dim pid = BitConverter.ToUInt16(s, p) : p += 2
            If pid = 0 Then Exit While
            If pid = 65535 Then Continue While

            If pid < 60000 Then
                Dim t = s(p)
                Dim c = BitConverter.ToInt32(s, p + 1)
                If c < 0 OrElse p + 5 + c > s.Length Then
                    Throw New IO.InvalidDataException($"Bad block length {c} for property {pid} at {p}")
                End If
                ' Adding 1000 to the type byte keeps raw-block codes apart from value types. For
                ' example, with type byte 3 and length 10, the value is bytes p+5 through p+14,
                ' TypeCode is 1003, and p advances by 15.
                r.Add(New EdbProp With {.Pid = pid, .TypeCode = 1000 + t, .Value = EdbUtil.Slice(s, p + 5, c)})
                p += 5 + c
                Continue While
            End If

            Dim vt = db.PropertyType(pid)
            Dim v As Object
            Select Case vt
                'STYPE_BOOL (2) also appears
                Case 1, 2
                    ' Each fixed-width case advances p by exactly the bytes it reads.
                    v = pool.IntValue(s(p)) : p += 1
                Case 3, 13
                    v = pool.IntValue(BitConverter.ToInt16(s, p)) : p += 2
                Case 4
                    v = pool.IntValue(BitConverter.ToInt32(s, p)) : p += 4
                Case 5
                    v = BitConverter.ToSingle(s, p) : p += 4
                Case 6
                    v = pool.DoubleValue(BitConverter.ToDouble(s, p)) : p += 8
                Case 7
                    v = pool.PointValue(BitConverter.ToDouble(s, p), BitConverter.ToDouble(s, p + 8)) : p += 16
                Case 8
                    v = BitConverter.ToInt64(s, p) : p += 8
                Case 14, 15
                    ' In the stream, types 14 and 15 share one layout (16-bit, then 32-bit),
                    ' unlike the fixed fields; type 18 adds a third 32-bit value.
                    v = pool.RefValue(BitConverter.ToUInt16(s, p), BitConverter.ToInt32(s, p + 2), 0) : p += 6
                Case 18
                    v = pool.RefValue(BitConverter.ToUInt16(s, p), BitConverter.ToInt32(s, p + 2), BitConverter.ToInt32(s, p + 6)) : p += 10
                Case 9, 10
                    ' Text runs to the next zero byte, and p skips that byte. Unterminated text
                    ' takes the rest of the stream and moves p past the end, which ends the loop.
                    Dim z = Array.IndexOf(s, CByte(0), p) : If z < 0 Then z = s.Length
                    v = pool.Text(s, p, z - p) : p = z + 1
                Case 19
                    v = {BitConverter.ToDouble(s, p), BitConverter.ToDouble(s, p + 8), BitConverter.ToDouble(s, p + 16)} : p += 24
                Case 24, 25
                    v = New Guid(EdbUtil.Slice(s, p, 16)) : p += 16
                Case 20
                    ' For example, with c = 12: if p+16 does not look like an entry start but p+12
                    ' does, c becomes 8.
                    Dim c = BitConverter.ToInt32(s, p)
                    ' Some records count four bytes too many in the length.
                    ' When the given length does not end on a property but
                    ' four bytes less does, the shorter length is used.
                    If c >= 4 AndAlso Not PlausiblePid(db, s, p + 4 + c) AndAlso
                        PlausiblePid(db, s, p + c) Then
                        c -= 4
                    End If
                    If c < 0 OrElse p + 4 + c > s.Length Then
                        Throw New IO.InvalidDataException($"Bad binary length {c} for property {pid} at {p}")
                    End If
                    v = EdbUtil.Slice(s, p + 4, c)
                    p += 4 + c
                Case 12
                    ' Type 12 is a list of entries, each with a 16-bit id, a 16-bit index and
                    ' zero-terminated text, ended by id 65535. Each entry becomes its own property
                    ' with TypeCode -1, and the pid itself adds none.
                    Do
                        Dim sid = BitConverter.ToUInt16(s, p) : p += 2
                        If sid = 65535 Then Exit Do
                        Dim ix = BitConverter.ToUInt16(s, p) : p += 2
                        Dim z = Array.IndexOf(s, CByte(0), p) : If z < 0 Then z = s.Length
                        r.Add(New EdbProp With {.Pid = sid, .TypeCode = -1, .Index = ix, .Value = pool.Text(s, p, z - p)})
                        p = z + 1
                    Loop
                    Continue While
                Case Else
                    Throw New IO.InvalidDataException($"Unknown value type {vt} for property {pid} at {p}")
            End Select
            r.Add(New EdbProp With {.Pid = pid, .TypeCode = vt, .Value = v})
        End While
    End Sub

    ' Whether a modestly sized id with a valid type at p begins something real.
    Private Function PlausiblePid(db As EdbDatabase, s As Byte(), p As Integer) As Boolean
        ' The exact stream end is plausible, and so are 0 and 65535, because Parse handles both.
        If p = s.Length Then Return True
        If p < 0 OrElse p + 2 > s.Length Then Return False
        Dim x = BitConverter.ToUInt16(s, p)
        If x = 0 OrElse x = 65535 Then Return True
        ' Mirrors Parse: the length sits after the type byte, and the block must fit; 64-bit
        ' arithmetic keeps a large length from overflowing.
        If x < 60000 Then
            If p + 7 > s.Length Then Return False
            Dim len = BitConverter.ToInt32(s, p + 3)
            Return len >= 0 AndAlso p + 7L + len <= s.Length
        Else
            ' A high pid counts only when its value type is positive and not 127.
            Dim vt = db.PropertyType(x)
            Return vt > 0 AndAlso vt <> 127
        End If
    End Function

End Module
End Namespace
