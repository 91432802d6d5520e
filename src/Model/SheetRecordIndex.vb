' Groups a table's records by the owner reference stored under ownerPid, and works in one of two
' modes chosen by Build. In lazy mode, _offsets maps each owner key to slot offsets, and RecordsOf
' reads and caches the records for an owner the first time that owner is asked for. In eager mode,
' Build reads every record at once, _offsets stays empty, and _parsed holds everything.
' Fingerprint hashes slots without adding them to the cache. AllRecords materializes every owner
' through RecordsOf. All shared state is guarded by _lock.
Imports System.Security.Cryptography
Imports GalriLia.Edb

Namespace Model

    ''' <summary>
    ''' Records grouped by their sheet or structure-node reference.
    ''' Thread-safe; records are parsed on first request and cached.
    ''' </summary>
    Friend NotInheritable Class SheetRecordIndex
        Private ReadOnly _table As EdbTable
        ''' <summary>
        ''' Owner key to slot offsets. This is filled only in lazy mode, and only Clear changes it
        ''' afterwards.
        ''' </summary>
        Private ReadOnly _offsets As Dictionary(Of Long, List(Of Integer))
        ''' <summary>
        ''' Owner key to records already read. In lazy mode its keys are always a subset of
        ''' _offsets. Lists are cached even when they are empty.
        ''' </summary>
        Private ReadOnly _parsed As New Dictionary(Of Long, List(Of EdbRecord))
        Private ReadOnly _lock As New Object
        Private _parsedCount As Integer


        Private Sub New(table As EdbTable, offsets As Dictionary(Of Long, List(Of Integer)))
            _table = table
            _offsets = offsets
        End Sub


        ''' <summary>
        ''' Creates a new instance on each access, with no table and no owners. RecordsOf therefore
        ''' returns Nothing and Fingerprint returns 0, and calling Clear on one instance does not
        ''' affect any other.
        ''' </summary>
        Public Shared ReadOnly Property Empty As SheetRecordIndex
            Get
                Return New SheetRecordIndex(Nothing, New Dictionary(Of Long, List(Of Integer))())
            End Get
        End Property


        ''' <summary>
        ''' Build the index. When there's no fixed reference field, read the whole table and group by the reference.
        ''' </summary>
        Public Shared Function Build(table As EdbTable, ownerPid As Integer) As SheetRecordIndex
            If table Is Nothing Then Return Empty

            Dim f As Integer = 0

            ' Lazy mode is used only when the field lookup succeeds and reports f = 15. Any other
            ' result falls back to the full scan below.
            If table.FieldOffset(ownerPid, f) >= 0 AndAlso f = 15 Then
                Return New SheetRecordIndex(table, table.BuildRefIndex(ownerPid))
            End If

            AppLog.Write("Table {0}: no fixed field {1}, read whole", table.Name, ownerPid)

            Dim result As New SheetRecordIndex(table, New Dictionary(Of Long, List(Of Integer))())

            ' Records whose reference is missing or null are left out, so they belong to no owner.
            For Each rec As EdbRecord In table.Records
                Dim r As EdbRef? = rec.GetRef(ownerPid)

                If r IsNot Nothing AndAlso Not r.Value.IsNull Then
                    Dim list As List(Of EdbRecord) = Nothing

                    If Not result._parsed.TryGetValue(r.Value.Key, list) Then
                        list = New List(Of EdbRecord)()
                        result._parsed(r.Value.Key) = list
                    End If

                    list.Add(rec)
                    result._parsedCount += 1
                End If
            Next

            Return result
        End Function


        ''' <summary>
        ''' Number of owners (sheets) in the index.
        ''' </summary>
        Public ReadOnly Property SheetCount As Integer
            Get
                SyncLock _lock
                    ' Both dictionaries are counted because eager mode leaves _offsets empty,
                    ' while in lazy mode _parsed never has more keys than _offsets. The larger
                    ' count is therefore the number of owners.
                    Return Math.Max(_offsets.Count, _parsed.Count)
                End SyncLock
            End Get
        End Property


        Public ReadOnly Property ParsedCount As Integer
            Get
                SyncLock _lock
                    Return _parsedCount
                End SyncLock
            End Get
        End Property


        ''' <summary>
        ''' The records belonging to an owner, parsed on first request and cached.
        ''' The returned list is shared; don't modify it.
        ''' Corrupt records are skipped.
        ''' </summary>
        Public Function RecordsOf(ownerKey As Long) As List(Of EdbRecord)
            SyncLock _lock
                Dim cached As List(Of EdbRecord) = Nothing

                ' A cached list is returned even if it is empty, so slots that failed to read are
                ' not read again.
                If _parsed.TryGetValue(ownerKey, cached) Then Return cached

                Dim offsets As List(Of Integer) = Nothing

                If _table Is Nothing OrElse Not _offsets.TryGetValue(ownerKey, offsets) Then Return Nothing

                Dim result As New List(Of EdbRecord)(offsets.Count)
                Dim errors As Integer = 0

                For Each o As Integer In offsets
                    Try
                        Dim rec As EdbRecord = _table.ReadAt(o)
                        If rec IsNot Nothing Then result.Add(rec)
                    Catch ex As OutOfMemoryException
                        Throw

                    Catch ex As Exception
                        errors += 1
                        ' At most three failures are logged per call, and each failed slot is
                        ' simply skipped. OutOfMemoryException is rethrown above instead of being
                        ' counted.
                        If errors <= 3 Then AppLog.Write("Table {0}: slot @{1}: {2}", _table.Name, o, ex.Message)
                    End Try
                Next

                ' In lazy mode, _parsedCount grows as owners are read. In eager mode, it was
                ' already complete after Build.
                _parsed(ownerKey) = result
                _parsedCount += result.Count
                Return result
            End SyncLock
        End Function


        ''' <summary>
        ''' XOR-fingerprint for the records of an owner. Doesn't materialize records and doesn't put parsed results into cache.
        ''' </summary>
        Public Function Fingerprint(ownerKey As Long, h As IncrementalHash) As ULong
            ' XOR of the per-slot hashes, so the result does not depend on offset order. An offset
            ' that appears twice cancels itself out. Offsets are copied under the lock and hashed
            ' outside it, so other callers are not blocked while slots are hashed. Slots whose
            ' hashing fails contribute nothing, and records with a negative SlotOffset are
            ' ignored.
            Dim offsets As List(Of Integer) = Nothing

            SyncLock _lock
                Dim parsed As List(Of EdbRecord) = Nothing

                If _parsed.TryGetValue(ownerKey, parsed) Then
                    offsets = parsed.Where(Function(r) r.SlotOffset >= 0).Select(Function(r) r.SlotOffset).ToList()
                Else
                    If _table Is Nothing OrElse Not _offsets.TryGetValue(ownerKey, offsets) Then Return 0

                    offsets = New List(Of Integer)(offsets)
                End If
            End SyncLock

            Dim fp As ULong = 0

            For Each o As Integer In offsets
                Try
                    fp = fp Xor _table.SlotHash(o, h)
                Catch ex As OutOfMemoryException
                    Throw
                Catch ex As Exception
                End Try
            Next

            Return fp
        End Function


        ''' <summary>
        ''' All records of all owners, in file-offset order.
        ''' </summary>
        Public Function AllRecords() As List(Of EdbRecord)
            Dim keys As List(Of Long)

            SyncLock _lock
                ' Takes keys from both dictionaries to cover both modes. Each RecordsOf call locks
                ' separately and caches what it reads.
                keys = _offsets.Keys.Concat(_parsed.Keys).Distinct().ToList()
            End SyncLock

            Dim result As New List(Of EdbRecord)()

            For Each k As Long In keys
                Dim list As List(Of EdbRecord) = RecordsOf(k)

                If list IsNot Nothing Then result.AddRange(list)
            Next

            result.Sort(Function(a As EdbRecord, b As EdbRecord) a.SlotOffset.CompareTo(b.SlotOffset))

            Return result
        End Function


        ''' <summary>
        ''' Drop all offsets and cached records.
        ''' </summary>
        Public Sub Clear()
            ' After this, SheetCount is 0 and RecordsOf returns Nothing for every key. Lists that
            ' were returned earlier stay with their callers.
            SyncLock _lock
                _parsed.Clear()
                _offsets.Clear()
                _parsedCount = 0
            End SyncLock
        End Sub
    End Class
End Namespace
