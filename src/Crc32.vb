''' <summary>CRC-32 (wie Python zlib.crc32).</summary>
Public NotInheritable Class Crc32

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Built once when the class is first used: each entry is the CRC remainder of one byte value,
    ''' so OfPath can process a whole byte per table lookup.
    ''' </summary>
    Private Shared ReadOnly Table As UInteger() = BuildTable()

    Private Shared Function BuildTable() As UInteger()
        Dim t(255) As UInteger
        For i As Integer = 0 To 255
            Dim c As UInteger = CUInt(i)
            For j As Integer = 0 To 7
                If (c And 1UI) <> 0UI Then
                    ' When the low bit is set, shift right and fold in the reflected CRC-32
                    ' polynomial; eight rounds give the byte's remainder.
                    c = &HEDB88320UI Xor (c >> 1)
                Else
                    c = c >> 1
                End If
            Next
            t(i) = c
        Next
        Return t
    End Function

    Public Shared Function OfPath(path As String) As UInteger
        Try
            ' A missing file returns 0, the same value as a read failure below.
            If Not IO.File.Exists(path) Then Return 0UI
            Dim crc As UInteger = &HFFFFFFFFUI
            Dim buf(1024 * 1024 - 1) As Byte
            Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read,
                                          IO.FileShare.ReadWrite Or IO.FileShare.Delete,
                                          64 * 1024, IO.FileOptions.SequentialScan)
                Dim r As Integer = fs.Read(buf, 0, buf.Length)
                While r > 0
                    For i As Integer = 0 To r - 1
                        ' Index with the low byte of crc XOR the input byte, then shift that byte
                        ' out.
                        crc = Table(CInt((crc Xor buf(i)) And &HFFUI)) Xor (crc >> 8)
                    Next
                    r = fs.Read(buf, 0, buf.Length)
                End While
            End Using
            Return crc Xor &HFFFFFFFFUI
        Catch ex As Exception
            ' Any exception is logged and swallowed, and 0 is returned.
            AppLog.Write("CRC32 of {0} failed: {1}", path, ex.Message)
            Return 0UI
        End Try
    End Function

End Class
