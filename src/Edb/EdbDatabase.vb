Namespace Edb
''' <summary>
''' Открытый каталог Pc.EDB: схема (классы, типы свойств), блоб-хранилище
''' и таблицы классов.
''' </summary>
Public Class EdbDatabase
    Public ReadOnly Property Folder As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property Overlay As ProjectOverlay
    ''' <summary> Канонизатор значений, общий для всей базы. </summary>
    Public ReadOnly Property Pool As New EdbValuePool()
    ''' <summary>
    ''' This holds one entry per pid from 60000 to 65534, at index pid - 60000.
    ''' </summary>
    Private ReadOnly _types(5534) As Byte   ' codec code of "user" props, by type ID - 60000

    Private _blobs As EdbBlobStore
    Public ReadOnly Property Blobs As EdbBlobStore
        Get
            EnsureOpen()
            Return _blobs
        End Get
    End Property
    ''' <summary> Имена классов из схемы: индекс = ClassId. </summary>
    Private ReadOnly _classNames As New List(Of String)
    Public ReadOnly Property ClassNames As List(Of String)
        Get
            EnsureOpen()
            Return _classNames
        End Get
    End Property
    Private ReadOnly _tables As New Dictionary(Of String, EdbTable)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Tables As Dictionary(Of String, EdbTable)
        Get
            EnsureOpen()
            Return _tables
        End Get
    End Property

    ' Отложенное открытие: схема читается при первом использовании базы.
    Private _opened As Boolean
    Private ReadOnly _openLock As New Object()
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _opened
        End Get
    End Property
    Private Sub EnsureOpen()
        ' The check before the lock keeps calls made after opening from taking the lock.
        If _opened Then Return
        SyncLock _openLock
            If _opened Then Return
            Try
                ReadSchema()
            Catch ex As Exception
                AppLog.WriteError("DB " & Name & " (opened on first use)", ex)
                ' После частично прочитанной схемы таблиц не оставляем.
                _tables.Clear()
            Finally
                ' Because the flag is set even on failure, later calls see empty tables instead of
                ' retrying.
                _opened = True ' одна попытка, иначе каждый вызов перечитывал бы сбой
            End Try
        End SyncLock
    End Sub

    Public Sub New(folder As String, displayName As String,
                   Optional openNow As Boolean = True, Optional overlay As ProjectOverlay = Nothing)
        _Folder = folder
        _Name = displayName
        _Overlay = overlay
        ' Unlike EnsureOpen, opening here lets ReadSchema exceptions reach the caller of the
        ' constructor.
        If openNow Then ReadSchema() : _opened = True
    End Sub

    Private Sub ReadSchema()
        Dim path = Folder, nm = Name
        Dim sw = AppLog.TickCount64
        Dim blobPath = IO.Path.Combine(path, "Blob.eod")
        AppLog.Write("DB {0}: opening {1}, Blob.eod {2} bytes", nm, path,
                     If(IO.File.Exists(blobPath), New IO.FileInfo(blobPath).Length, -1L))
        ' EdbBlobStore сам обрабатывает отсутствующий файл.
        _blobs = New EdbBlobStore(blobPath, 256, Overlay)
        AppLog.Write("DB {0}: {1} blob chains", nm, _blobs.Count)
        ' системный блоб 100,0 — схема (классы, таблица типов свойств)
        Dim sd = _blobs.GetData(100, 0)
        If sd Is Nothing Then
            Throw New IO.InvalidDataException("No schema (blob 100,0) found in " & path)
        End If
        Dim s = EdbUtil.Inflate(sd, 0)
        AppLog.Write("DB {0}: schema blob {1} bytes -> {2} bytes", nm, sd.Length, s.Length)
        ' The class count sits at offset 8 and names start at offset 12, so fewer than 16 bytes
        ' cannot hold a usable schema.
        If s.Length < 16 Then
            Throw New IO.InvalidDataException("Schema blob could not be decompressed in " & path)
        End If
        Dim cnt = BitConverter.ToInt32(s, 8)
        If cnt < 0 OrElse cnt > 10000 Then
            Throw New IO.InvalidDataException("Schema: unexpected class count " & cnt)
        End If
        Dim p = 12
        For i = 0 To cnt - 1
            Dim z = Array.IndexOf(s, CByte(0), p)
            ' Names are NUL-terminated ASCII. A name without a terminator ends the loop, leaving
            ' fewer names than cnt.
            If z < 0 Then Exit For
            _classNames.Add(Text.Encoding.ASCII.GetString(s, p, z - p))
            p = z + 1
        Next
        ' Таблица типов пропов "user": pattern 9F 15 00 00, затем 5535
        ' записей по 8 байтов.
        Dim types = EdbUtil.FindPattern(s, {&H9F, &H15, 0, 0}, p)
        If types < 0 Then AppLog.Write("DB {0}: property type table NOT found", nm)
        If types >= 0 Then
            types += 4
            For i = 0 To 5534
                ' Entries that fall past the end of the schema keep type 0.
                If types + 8 * i < s.Length Then _types(i) = s(types + 8 * i)
            Next
        End If

        ' Классы без файлов таблицы (.eod/.eox) пропускаются.
        For i = 0 To _classNames.Count - 1
            Dim n = _classNames(i)
            If n.Length = 0 OrElse n = "Blob" OrElse n = "XBlob" Then Continue For
            If Not IO.File.Exists(IO.Path.Combine(path, n & ".eod")) _
               OrElse Not IO.File.Exists(IO.Path.Combine(path, n & ".eox")) Then Continue For
            ' Ошибка разметки одного класса не роняет всю базу.
            Dim d = _blobs.GetData(i, 0)
            If d Is Nothing Then Continue For
            Try
                ' Table names are compared case-insensitively, so a later class whose name differs
                ' only by case replaces an earlier one.
                _tables(n) = New EdbTable(Me, i, n, EdbClassMeta.Parse(EdbUtil.Inflate(d, 0)))
            Catch ex As Exception
                AppLog.WriteError("DB " & nm & " class layout " & n, ex)
            End Try
        Next
        AppLog.Write("DB {0}: {1} classes, {2} tables ({3}) in {4} ms {5}", nm, _classNames.Count, _tables.Count, String.Join(", ", _tables.Keys), AppLog.TickCount64 - sw, AppLog.Mem())
    End Sub

    ''' <summary> Освобождает каталог: таблицы, блоб-индексы и пул значений.
    ''' Схема повторно не читается. </summary>
    Public Sub Release()
        SyncLock _openLock
            ' Setting the flag stops a later property access from reading the schema again. Those
            ' accesses return the emptied collections.
            _opened = True
        End SyncLock
        For Each t In _tables.Values : t.Release() : Next
        _tables.Clear()
        _blobs?.Clear()
        SyncLock _xblobLock
            ' _xblobs is reset to Nothing, so the next XBlobs access opens a new store over
            ' XBlob.eod.
            _xblobs?.Clear() : _xblobs = Nothing
        End SyncLock
        Pool.Clear()
    End Sub

#Region "XBlob"
    ' XBlob.eod — отдельное блочное хранилище с блоками по 32768 байтов,
    ' открывается при первом обращении.
    Private _xblobs As EdbBlobStore
    Private ReadOnly _xblobLock As New Object()
    Public ReadOnly Property XBlobs As EdbBlobStore
        Get
            SyncLock _xblobLock
                If _xblobs Is Nothing Then _xblobs = New EdbBlobStore(IO.Path.Combine(Folder, "XBlob.eod"), 32768, Overlay)
                Return _xblobs
            End SyncLock
        End Get
    End Property
#End Region

    ''' <summary> Тип пропа по коду; -1, если код вне диапазона пользовательских свойств. </summary>
    Public Function PropertyType(pid As Integer) As Integer
        EnsureOpen()
        ' For example, pid 60005 reads _types(5). Pids below 60000 or above 65534 give -1, and
        ' valid ones give 0..255.
        Return If(pid >= 60000 AndAlso pid - 60000 < 5535, _types(pid - 60000), -1)
    End Function

    Public Function Table(name As String) As EdbTable
        ' An unknown name gives Nothing here, while Records returns a new empty list.
        Dim t As EdbTable = Nothing : Tables.TryGetValue(name, t) : Return t
    End Function
    Public Function Records(tableName As String) As List(Of EdbRecord)
        Dim t = Table(tableName)
        Return If(t Is Nothing, New List(Of EdbRecord), t.Records)
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
