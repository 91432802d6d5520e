Namespace Edb
''' <summary>
''' Канонизатор значений свойств: один объект значения делится между всеми
''' свойствами с равным содержанием (ради памяти).
''' Строки хранятся в интернированном виде: один экземпляр на уникальный текст.
''' Числа, точки и ссылки — в таблицах канонических объектов; это разделяемые
''' объекты, изменять их нельзя.
''' </summary>
Public NotInheritable Class EdbValuePool
    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' Ordinal comparison keeps strings that differ only by case or culture as separate entries.
    ''' </summary>
    Private ReadOnly _strings As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly _ints As New Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Doubles are keyed by their bit pattern, so 0.0 and -0.0 get separate canonical objects.
    ''' Keying by Double would treat them as equal.
    ''' </summary>
    Private ReadOnly _doubles As New Dictionary(Of Long, Object)
    Private ReadOnly _points As New Dictionary(Of (Long, Long), Object)
    Private ReadOnly _refs As New Dictionary(Of (Integer, Integer, Integer), Object)

    ''' <summary> Текст по фрагменту байтов UTF-8, интернированный. </summary>
    Public Function Text(b() As Byte, offset As Integer, count As Integer) As String
        ' A count of zero or less returns Empty and never touches the pool.
        If count <= 0 Then Return String.Empty
        ' Decoding happens outside the lock, and only the lookup is serialised. Two threads may
        ' decode the same text, but only the first one stored is returned afterwards.
        Dim s = System.Text.Encoding.UTF8.GetString(b, offset, count)
        SyncLock _lock
            Dim existing As String = Nothing
            If _strings.TryGetValue(s, existing) Then Return existing
            _strings(s) = s
        End SyncLock
        Return s
    End Function

    ''' <summary> Канонический объект для целого (номера записей, счётчики,
    ''' дефолты; сырые числа ссылок). </summary>
    Public Function IntValue(v As Integer) As Object
        SyncLock _lock
            Dim existing As Object = Nothing
            If Not _ints.TryGetValue(v, existing) Then
                ' The value is boxed once here. Every later request for the same integer gets that
                ' same box back.
                existing = v
                _ints(v) = existing
            End If
            Return existing
        End SyncLock
    End Function

    ''' <summary> Канонический объект для вещественного (координаты, дефолты). </summary>
    Public Function DoubleValue(v As Double) As Object
        Dim k = BitConverter.DoubleToInt64Bits(v)
        SyncLock _lock
            Dim existing As Object = Nothing
            If Not _doubles.TryGetValue(k, existing) Then
                existing = v
                _doubles(k) = existing
            End If
            Return existing
        End SyncLock
    End Function

    ''' <summary> Канонический объект для точки. </summary>
    Public Function PointValue(x As Double, y As Double) As Object
        Dim k = (BitConverter.DoubleToInt64Bits(x), BitConverter.DoubleToInt64Bits(y))
        SyncLock _lock
            Dim existing As Object = Nothing
            If Not _points.TryGetValue(k, existing) Then
                existing = New PointD(x, y)
                _points(k) = existing
            End If
            Return existing
        End SyncLock
    End Function

    ''' <summary> Ссылка на объект — канонизируется по (класс, запись, сабиндекс). </summary>
    Public Function RefValue(typeId As Integer, id As Integer, Optional subId As Integer = 0) As Object
        Dim k = (typeId, id, subId)
        SyncLock _lock
            Dim existing As Object = Nothing
            If Not _refs.TryGetValue(k, existing) Then
                ' When subId is left out it is 0, so it shares one object with an explicit subId
                ' of 0.
                existing = New EdbRef(typeId, id, subId)
                _refs(k) = existing
            End If
            Return existing
        End SyncLock
    End Function

    Public ReadOnly Property Count As Integer
        Get
            SyncLock _lock
                ' This sums entries across all tables. The same number stored as both an integer
                ' and a double counts twice.
                Return _strings.Count + _ints.Count + _doubles.Count + _points.Count + _refs.Count
            End SyncLock
        End Get
    End Property
    Public Sub Clear()
        SyncLock _lock
            ' Objects handed out earlier stay usable, but new requests no longer return them.
            _strings.Clear() : _ints.Clear() : _doubles.Clear() : _points.Clear() : _refs.Clear()
        End SyncLock
    End Sub
End Class
End Namespace
