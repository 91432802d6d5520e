Namespace Edb
''' <summary> Описание поля записи в классе (PC-EDB). </summary>
Public Class EdbField
    Public Property TypeCode As Integer
    Public Property Size As Integer
    Public Property Pid As Integer
End Class

''' <summary>
''' Структура класса: счётчик и список индексов, за ними — поля записи.
''' </summary>
Public Class EdbClassMeta

    Public ReadOnly Property Fields As New List(Of EdbField)
    Public Property IndexCount As Integer

    ''' <summary>
    ''' This is recomputed on every call. For example, fields of size 4 and 8 give 12.
    ''' </summary>
    Public ReadOnly Property FixedLength As Integer
        Get
            Dim r = 0
            For Each f In Fields : r += f.Size : Next
            Return r
        End Get
    End Property

    Public Shared Function Parse(s() As Byte) As EdbClassMeta
        Dim r As New EdbClassMeta
        If s.Length < 8 Then
            Throw New IO.InvalidDataException("Class layout blob too short (" & s.Length & " bytes)")
        End If
        ' Класс с нулём индексов — норма: layout = счётчик индексов, затем
        ' счётчик полей. Огромный счётчик = мусор в неверном смещении.
        Dim idxCount = BitConverter.ToInt32(s, 0)
        ' The counts are limited to 0..1000, so a misread offset fails here instead of allocating
        ' huge lists.
        If idxCount < 0 OrElse idxCount > 1000 Then
            Throw New IO.InvalidDataException("Class layout: unexpected index count " & idxCount)
        End If
        r.IndexCount = idxCount
        ' Each index entry takes 2 bytes, so with 3 indexes the field count is read at offset 10.
        Dim p = 4 + 2 * r.IndexCount
        Dim fieldCount = BitConverter.ToInt32(s, p)
        If fieldCount < 0 OrElse fieldCount > 1000 Then
            Throw New IO.InvalidDataException("Class layout: unexpected field count " & fieldCount)
        End If
        p += 4
        For i = 0 To fieldCount - 1
            Dim f As New EdbField
            f.TypeCode = s(p)               ' коды типов не отрицательны
            f.Size = BitConverter.ToInt32(s, p + 1)
            f.Pid = BitConverter.ToUInt16(s, p + 5)
            r.Fields.Add(f)
            ' Each field entry is 7 bytes: a type byte, an Int32 size and a UInt16 pid, read in
            ' the platform's byte order.
            p += 7
        Next
        Return r
    End Function
End Class
End Namespace
