Namespace Edb
''' <summary>
''' Свойство записи EDB: код, тип, индекс и значение.
''' </summary>
Public Class EdbProp
    Private _pid As UInt16
    Public Property Pid As Integer
        Get
            Return _pid
        End Get
        Set(value As Integer)
            ' Only the low 16 bits are kept, so 65537 is stored as 1 and the getter always returns
            ' a value from 0 to 65535.
            _pid = CUShort(value And &HFFFFI)
        End Set
    End Property

    Private _type As Short
    Public Property TypeCode As Integer
        Get
            Return _type
        End Get
        Set(value As Integer)
            ' The type code is stored as a Short, so the raw 0xFFFF user code has to arrive here
            ' as -1 for IsUserProperty and TypeText to recognise it.
            _type = CShort(value)
        End Set
    End Property

    Private _index As UInt16
    Public Property Index As Integer
        Get
            Return _index
        End Get
        Set(value As Integer)
            _index = CUShort(value And &HFFFFI)
        End Set
    End Property

    ''' <summary> Значение свойства в базовом типе EDB. </summary>
    Private _Value As Object
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
        End Set
    End Property

    Private _IsFixed As Boolean
    ''' <summary> Фиксированное свойство: значение идёт прямо в хвосте записи. </summary>
    Public Property IsFixed As Boolean
        Get
            Return _IsFixed
        End Get
        Set(value As Boolean)
            _IsFixed = value
        End Set
    End Property

    Private _SubIndex As Integer = -1
    ''' <summary> Сабиндекс, под которым прочитано значение: -1 для одиночного
    ''' свойства, 0..N-1 для массива.</summary>
    Public Property SubIndex As Integer
        Get
            Return _SubIndex
        End Get
        Set(value As Integer)
            _SubIndex = value
        End Set
    End Property
    Public ReadOnly Property IsUserProperty As Boolean
        Get
            Return _type = -1
        End Get
    End Property
    ''' <summary> Текст значения для показа в таблице. </summary>
    Public Function ValueText() As String
        If Value Is Nothing Then Return ""
        If TypeOf Value Is Byte() Then
            Dim b = DirectCast(Value, Byte())
            ' The hex dump is capped at 32 bytes. A 40-byte value prints 32 pairs, then "...",
            ' then "(40 bytes)".
            Dim count = Math.Min(b.Length, 32)
            Dim sb As New Text.StringBuilder()
            For i = 0 To count - 1 : sb.Append(b(i).ToString("X2")).Append(" "c) : Next
            If b.Length > count Then sb.Append("...")
            sb.Append("(").Append(b.Length).Append(" bytes)")
            Return sb.ToString()
        ElseIf TypeOf Value Is Double() Then
            ' The invariant culture keeps '.' as the decimal separator on every locale. Arrays
            ' show up to 4 decimals and single doubles up to 6.
            Return "(" & String.Join(", ", DirectCast(Value, Double()).Select(Function(d) d.ToString("0.####", Globalization.CultureInfo.InvariantCulture))) & ")"
        ElseIf TypeOf Value Is Double Then
            Return DirectCast(Value, Double).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
        ElseIf TypeOf Value Is Single Then
            Return DirectCast(Value, Single).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        End If
        Return Value.ToString()
    End Function

    Public Function TypeText() As String
        ' Основной тип хранится в short: 0xFFFF читается как -1 и даёт «user»;
        ' коды от 1000 — расширенные («ext1» и т.д.), остальное — просто код типа.
        If TypeCode = -1 Then Return "user"
        ' For example, 1002 is shown as "ext2".
        If TypeCode >= 1000 Then Return "ext" & (TypeCode - 1000).ToString()
        Return TypeCode.ToString()
    End Function
End Class
End Namespace
