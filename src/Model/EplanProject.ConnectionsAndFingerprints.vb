' Builds cross-reference page labels, pairs the connection points of a connection into chains,
' links drawn connections to the undrawn connection whose route they carry, and fingerprints
' sheets to detect and describe changes. BuildRouteSources uses ChainPartner to merge each point
' with its partner into one graph node, weights edges from AllConnections, and runs a
' shortest-path search per numbered undrawn connection. RouteSource builds that map on its first
' call, caches it in _routeSource and reuses it afterwards. SheetFingerprints folds per-record
' slot hashes of each sheet into one value, and DescribeSheetChanges compares two projects per
' record through SheetRecordHashes and PropDiff.
Imports GalriLia.Edb
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text

Namespace Model
Partial Public Class EplanProject : Implements IDisposable

    ' PID_OWNER_SHEET is the reference of a wire to its diagram

    ' wire records by owner sheet

    ' forms by name

    ' Current symbol position.

    ' path cost of a connection that is not drawn on a sheet

    ' drawn connections, keyed by their id and mapped to the undrawn
    ' connection whose route they carry

    Public Function PageReference(target As Sheet, current As Sheet, pageField As Boolean) As String
        ' With pageField False and same-page suppression on, a reference to the sheet itself gets
        ' no label at all.
        If Not pageField AndAlso XrefSuppressSamePage AndAlso target Is current Then
            Return ""
        End If

        Dim ct = IdentifierParts(target.Record)
        Dim cc = IdentifierParts(current.Record)

        ' The two identifier-level maps are aligned when they have the same keys with equal
        ' values; equal counts plus every target level found with the same value proves this.
        Dim aligned As Boolean = ct.Count = cc.Count AndAlso ct.All(Function(kv As KeyValuePair(Of Integer, String))
                                                                       Dim value As String = Nothing
                                                                       Return cc.TryGetValue(kv.Key, value) AndAlso value = kv.Value
                                                                   End Function)
        ' No identifier levels on either side, so the bare name is returned without a separator
        ' even when pageField is False.
        If aligned AndAlso ct.Count = 0 Then
            Return target.Name
        End If
        ' Same location as the current sheet: a page field shows just the name, any other
        ' reference gets the separator in front.
        If aligned Then
            Return If(pageField, target.Name, XrefPageSeparator & target.Name)
        End If

        ' aligned levels are left out of the prefix
        Dim sb As New StringBuilder()
        ' IdentOrder fixes the prefix order, and only levels present on the target are visited.
        ' Example: target levels {1:"A1", 2:"L.1.2"} and current {1:"A1", 2:"L.1.3"} skip level 1
        ' and append PrefixOf(2) & ".2", followed by the separator and the name.
        For Each level As Integer In IdentOrder
            Dim v As String = Nothing
            If ct.TryGetValue(level, v) Then
                Dim cur As String = Nothing
                If Not cc.TryGetValue(level, cur) OrElse cur <> v Then
                    sb.Append(PrefixOf(level)).Append(AbbreviateLevel(v, cur))
                End If
            End If
        Next
        Return sb.ToString() & XrefPageSeparator & target.Name
    End Function

    ''' <summary>
    ''' Shortens a dotted level value by dropping the dot-separated segments it shares with the
    ''' current value. Example: "L.1.2" against "L.1.3" has two common segments and yields ".2".
    ''' </summary>
    Private Shared Function AbbreviateLevel(target As String, current As String) As String
        If String.IsNullOrEmpty(target) OrElse String.IsNullOrEmpty(current) Then
            Return target
        End If
        Dim tp As String() = target.Split("."c)
        Dim cp As String() = current.Split("."c)
        Dim common As Integer = 0
        While common < tp.Length AndAlso common < cp.Length AndAlso tp(common) = cp(common)
            common += 1
        End While
        ' Nothing in common, or the target is wholly a prefix of the current value ("L.1" against
        ' "L.1.3"), would leave an empty or misleading suffix, so the full target is kept.
        If common = 0 OrElse common >= tp.Length Then
            Return target
        End If
        Return "." & String.Join(".", tp.Skip(common))
    End Function

    Public Function AllConnections() As List(Of EdbRecord)
        Return Main.Records("Connection")
    End Function

    ''' <summary>
    ''' Chain partner of f among the other parts of its connection, Nothing when
    ''' no partner can be established.
    ''' </summary>
    Public Function ChainPartner(f As EdbRecord, others As List(Of EdbRecord)) As EdbRecord
        ' all parts, the own one included - order them along the pages
        Dim parts = New List(Of EdbRecord)(others)
        ' f is added so it takes part in the ordering and pairing like the other parts.
        parts.Add(f)
        ' Parts with no page get Integer.MaxValue and sort after those with one.
        Dim pagePos = Function(r As EdbRecord) As Integer
                          Dim s = PageOf(r)
                          Return If(s Is Nothing, Integer.MaxValue, Pages.IndexOf(s))
                      End Function
        ' Sequence order: property 61301 (100 when absent), then page position, then X ascending,
        ' then Y descending.
        Dim sequenced = parts.OrderBy(Function(r) r.GetInt(61301, 100)).ThenBy(pagePos).ThenBy(Function(r) r.GetPointOrZero(PID_SYMBOL_POSITION).X).ThenByDescending(Function(r) r.GetPointOrZero(PID_SYMBOL_POSITION).Y).ToList()
        ' The first part whose property 60792 has 16 in its low seven bits is held out of the
        ' chain walk. It is paired with the first terminal that finds no open start.
        Dim next_ = sequenced.FirstOrDefault(Function(r) (r.GetInt(60792, 0) And 127) = 16)
        If next_ IsNot Nothing Then
            Dim chained As New Dictionary(Of EdbRecord, EdbRecord)
            Dim chains As New List(Of EdbRecord)
            Dim wire As Boolean = True

            ' Starts are kept as a stack, and each terminal closes the most recent open start.
            ' Example: S1, S2, T1, T2 pairs T1 with S2 and T2 with S1. Starts left open and parts
            ' with direction 0 stay unpaired.
            For Each r In sequenced
                If r Is next_ Then Continue For
                Select Case ChainDirection(r)
                    Case 1
                        ' start of the chain
                        chains.Add(r)
                    Case -1
                        ' terminal, partner is the last open start
                        If chains.Count > 0 Then
                            Dim partner = chains(chains.Count - 1)
                            chains.RemoveAt(chains.Count - 1)
                            chained(r) = partner
                            chained(partner) = r
                        ElseIf wire Then
                            chained(r) = next_
                            chained(next_) = r
                            ' Only one orphan terminal can take the held-out part; later orphan
                            ' terminals stay unpaired.
                            wire = False
                        End If
                End Select
            Next

            Dim result As EdbRecord = Nothing
            ' f may be the held-out part itself, and it then has a partner only if some orphan
            ' terminal took it.
            Return If(chained.TryGetValue(f, result), result, Nothing)
        End If

        ' Without a held-out part, two parts always pair with each other whatever their direction.
        If sequenced.Count = 2 Then
            ' two members - the partner is the other one
            Return If(sequenced(0) Is f, sequenced(1), sequenced(0))
        End If

        ' otherwise the parts pair up in sequence
        For i As Integer = 0 To sequenced.Count - 2 Step 2
            ' Parts pair as (0,1), (2,3) and so on. With an odd count the last part has no
            ' partner, so with five parts index 4 gets Nothing, and a lone f (empty others) does
            ' too.
            If sequenced(i) Is f Then Return sequenced(i + 1)
            If sequenced(i + 1) Is f Then Return sequenced(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Direction of a connector, 1 = start of chain, -1 = terminal
    ''' of chain, 0 = not part of a chain.
    ''' </summary>
    Private Shared Function ChainDirection(r As EdbRecord) As Integer
        ' Property 61263 defaults to 0, so a record without it counts as a chain start.
        Select Case r.GetInt(61263, 0)
            Case 0
                ' start of chain
                Return 1
            Case 4
                ' terminal of chain
                Return -1
        End Select
        Return 0
    End Function

    Public Function RouteSource(connection As EdbRecord) As EdbRecord
        ' The map covers every connection and is built once; later calls reuse it. A connection
        ' that lies on no route yields Nothing.
        If _routeSource Is Nothing Then
            _routeSource = BuildRouteSources()
        End If
        Dim result As EdbRecord = Nothing
        _routeSource.TryGetValue(connection.Id, result)
        Return result
    End Function

    Private Shared Function HasConnectionProperties(c As EdbRecord) As Boolean
        ' Connection properties are user properties with ids from 31000 up to 31999.
        Return c.UserProps.Any(Function(p As EdbProp) p.Pid >= 31000 AndAlso p.Pid < 32000)
    End Function

    ''' <summary>
    ''' Maps drawn connections to the undrawn connection whose shortest route
    ''' between its two ends runs over them.
    ''' </summary>
    Private Function BuildRouteSources() As Dictionary(Of Integer, EdbRecord)
        Dim result As New Dictionary(Of Integer, EdbRecord)()
        Dim keyMapper = Function(typeId As Integer, id As Integer) As Long
                            ' Packs the type id into the high 32 bits and the id into the low 32;
                            ' the mask stops a negative id from sign-extending over the type bits.
                            ' Example: type 3, id 7 gives &H0000000300000007.
                            Return (CLng(typeId) << 32) Or (id And &HFFFFFFFFL)
                        End Function
        Dim nodeIds As New Dictionary(Of Long, Long)()
        ' Group ids count down from -1 and so stay apart from packed keys of non-negative type
        ' ids.
        Dim groupId As Long = -1L

        ' a connection point and its chain partner form one node
        For Each ipt In Main.Records("IPoint")
            Dim pointKey As Long = keyMapper(ipt.TypeId, ipt.Id)
            ' A point already claimed as an earlier point's partner is skipped, so both share one
            ' group id and the search treats them as one node.
            If Not nodeIds.ContainsKey(pointKey) Then
                nodeIds(pointKey) = groupId
                Dim partner = ChainPartner(ipt, OtherParts(ipt))
                If partner IsNot Nothing Then
                    Dim partnerKey As Long = keyMapper(partner.TypeId, partner.Id)
                    If Not nodeIds.ContainsKey(partnerKey) Then
                        nodeIds(partnerKey) = groupId
                    End If
                End If
                groupId -= 1L
            End If
        Next

        ' The end's node uses the reference's type id with the separate point id. A point outside
        ' any group falls back to its packed key.
        Dim resolveNode = Function(ref As EdbRef, id As Integer) As Long
                              Dim key As Long = keyMapper(ref.TypeId, id)
                              Dim node As Long
                              If nodeIds.TryGetValue(key, node) Then Return node
                              Return key
                          End Function
        Dim adjacency As New Dictionary(Of Long, List(Of (Long, EdbRecord, Integer)))()
        Dim addEdge = Sub(fromNode As Long, toNode As Long, rec As EdbRecord, weight As Integer)
                          Dim list As List(Of (Long, EdbRecord, Integer)) = Nothing
                          If Not adjacency.TryGetValue(fromNode, list) Then
                              list = New List(Of (Long, EdbRecord, Integer))()
                              adjacency(fromNode) = list
                          End If
                          list.Add((toNode, rec, weight))
                      End Sub
        Dim pending As New List(Of (EdbRecord, Long, Long))()

        For Each conn In AllConnections()
            Dim startRef = conn.GetRef(60203)
            Dim endRef = conn.GetRef(60206)
            ' Connections missing either end are not part of the graph.
            If startRef.HasValue AndAlso Not startRef.Value.IsNull AndAlso endRef.HasValue AndAlso Not endRef.Value.IsNull Then
                Dim fromNode As Long = resolveNode(startRef.Value, conn.GetInt(60204, 0))
                Dim toNode As Long = resolveNode(endRef.Value, conn.GetInt(60207, 0))
                ' Both ends in the same node would give a zero-length loop, so no edge is added.
                If fromNode <> toNode Then
                    ' Drawn connections cost 1 in both directions. Undrawn ones with connection
                    ' properties become route requests and add no edge. Other undrawn ones are
                    ' edges of cost UndrawnStep.
                    Dim owner = conn.GetRef(PID_OWNER_SHEET)
                    If owner.HasValue AndAlso Not owner.Value.IsNull Then
                        addEdge(fromNode, toNode, conn, 1)
                        addEdge(toNode, fromNode, conn, 1)
                    ElseIf HasConnectionProperties(conn) Then
                        Dim number As Integer
                        ' Only a property 31015 that parses to 1 through 99 creates a request. Any
                        ' other value drops the connection from the graph entirely.
                        If Integer.TryParse(conn.GetUser(31015, 0), number) AndAlso number > 0 AndAlso number < 100 Then
                            pending.Add((conn, fromNode, toNode))
                        End If
                    Else
                        addEdge(fromNode, toNode, conn, UndrawnStep)
                        addEdge(toNode, fromNode, conn, UndrawnStep)
                    End If
                End If
            End If
        Next

        ' Dijkstra from the request's start node to its end node. Stale queue entries are skipped
        ' by the visited set, and the search stops once the end node is dequeued, because its cost
        ' is then final.
        For Each item In pending
            Dim dist As New Dictionary(Of Long, Integer) From {{item.Item2, 0}}
            Dim prev As New Dictionary(Of Long, (Long, EdbRecord))()
            Dim visited As New HashSet(Of Long)()
            Dim queue As New PriorityQueue(Of Long, Integer)()
            queue.Enqueue(item.Item2, 0)
            Dim current As Long
            Dim cost As Integer
            While queue.TryDequeue(current, cost)
                If visited.Add(current) Then
                    If current = item.Item3 Then
                        Exit While
                    End If
                    Dim edges As List(Of (Long, EdbRecord, Integer)) = Nothing
                    If adjacency.TryGetValue(current, edges) Then
                        For Each edge In edges
                            Dim newCost As Integer = cost + edge.Item3
                            Dim known As Integer
                            ' A node is relaxed only on a strictly lower cost, so among equal-cost
                            ' routes the first predecessor found is kept.
                            If Not dist.TryGetValue(edge.Item1, known) OrElse known > newCost Then
                                dist(edge.Item1) = newCost
                                prev(edge.Item1) = (current, edge.Item2)
                                queue.Enqueue(edge.Item1, newCost)
                            End If
                        Next
                    End If
                End If
            End While
            ' An end node that cannot be reached leaves the map unchanged for this request.
            If visited.Contains(item.Item3) Then
                Dim at As Long = item.Item3
                Dim stepBack As (Long, EdbRecord) = Nothing
                ' Walks predecessors from the end back to the start, which has no entry. Only
                ' drawn connections without connection properties are mapped. The first request to
                ' claim a connection keeps it, so the order of AllConnections settles overlaps.
                While prev.TryGetValue(at, stepBack)
                    Dim owner = stepBack.Item2.GetRef(PID_OWNER_SHEET)
                    If owner.HasValue AndAlso Not owner.Value.IsNull AndAlso Not HasConnectionProperties(stepBack.Item2) AndAlso Not result.ContainsKey(stepBack.Item2.Id) Then
                        result(stepBack.Item2.Id) = item.Item1
                    End If
                    at = stepBack.Item1
                End While
            End If
        Next
        Return result
    End Function

    Public Function ConnectionsOf(sheet As Sheet) As List(Of EdbRecord)
        Dim list As List(Of EdbRecord) = Nothing
        ' The indexed list itself is returned; a sheet with no entry gets a new empty list.
        If _connectionsBySheet.TryGetValue(sheet.OwnerKey, list) Then
            Return list
        End If
        Return New List(Of EdbRecord)()
    End Function

    Public Function SheetFingerprints() As Dictionary(Of String, ULong)
        Dim started As Long = AppLog.TickCount64
        Dim result As New Dictionary(Of String, ULong)(StringComparer.OrdinalIgnoreCase)
        ' One MD5 hasher is reused for every slot hash of every sheet.
        Using hasher As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.MD5)
            For Each sh As Sheet In Pages.Concat(Forms)
                ' XOR makes the value independent of the order in which records are visited.
                Dim hash As ULong = 0UL
                Try
                    ' A sheet without a record, or with a negative slot offset, contributes
                    ' nothing from its own record.
                    If sh.Record IsNot Nothing AndAlso sh.Record.SlotOffset >= 0 Then
                        hash = sh.Record.Table.SlotHash(sh.Record.SlotOffset, hasher)
                    End If
                    hash = hash Xor _instances.Fingerprint(sh.OwnerKey, hasher)
                    hash = hash Xor _texts.Fingerprint(sh.OwnerKey, hasher)
                    For Each rec As EdbRecord In FunctionsOf(sh).Concat(ConnectionsOf(sh))
                        If rec.SlotOffset >= 0 Then
                            hash = hash Xor rec.Table.SlotHash(rec.SlotOffset, hasher)
                        End If
                    Next
                Catch ex As Exception When Not TypeOf ex Is OutOfMemoryException
                    AppLog.Write("Fingerprint of {0}: {1}", sh.Name, ex.Message)
                End Try
                ' Keys compare case-insensitively, so a later sheet with the same stable key
                ' replaces the earlier one.
                result(sh.StableKey) = hash
            Next
        End Using
        AppLog.Write("Fingerprints of {0} pages and forms in {1} ms {2}", result.Count, AppLog.TickCount64 - started, AppLog.Mem())
        Return result
    End Function

    Private Function SheetRecordHashes(sh As Sheet) As Dictionary(Of String, (ULong, EdbRecord))
        ' Keys are "Table:Id" with the id formatted invariantly, so the same record matches across
        ' both projects. A repeated key keeps the last record.
        Dim result As New Dictionary(Of String, (ULong, EdbRecord))(StringComparer.Ordinal)
        Using hasher As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.MD5)
            Dim records As New List(Of EdbRecord)()
            If sh.Record IsNot Nothing Then
                records.Add(sh.Record)
            End If
            records.AddRange(InstancesOf(sh))
            records.AddRange(ReportTextsOf(sh))
            records.AddRange(FunctionsOf(sh))
            records.AddRange(ConnectionsOf(sh))
            For Each rec As EdbRecord In records
                If rec.SlotOffset >= 0 Then
                    result(rec.Table.Name & ":" & rec.Id.ToString(CultureInfo.InvariantCulture)) = (rec.Table.SlotHash(rec.SlotOffset, hasher), rec)
                End If
            Next
        End Using
        Return result
    End Function

    Public Shared Function DescribeSheetChanges(before As EplanProject, after As EplanProject, key As String) As String
        Dim oldSheet As Sheet = before.Pages.Concat(before.Forms).FirstOrDefault(Function(s As Sheet) s.StableKey = key)
        Dim newSheet As Sheet = after.Pages.Concat(after.Forms).FirstOrDefault(Function(s As Sheet) s.StableKey = key)
        ' A key found only after gives "new", and one found only before gives "removed"; a key
        ' found in neither also gives "new".
        If oldSheet Is Nothing OrElse newSheet Is Nothing Then
            Return If(oldSheet Is Nothing, "new", "removed")
        End If

        Dim oldHashes = before.SheetRecordHashes(oldSheet)
        Dim newHashes = after.SheetRecordHashes(newSheet)
        Dim parts As New List(Of String)()
        ' Table names are the key text before the first colon, listed once each and sorted.
        Dim tables = oldHashes.Keys.Concat(newHashes.Keys).Select(Function(k As String) k.Substring(0, k.IndexOf(":"c))).Distinct().OrderBy(Function(t As String) t)
        For Each table As String In tables
            Dim changed As New List(Of String)()
            Dim added As Integer = 0
            Dim removed As Integer = 0
            For Each kv In newHashes
                If kv.Key.StartsWith(table & ":", StringComparison.Ordinal) Then
                    Dim old As (ULong, EdbRecord) = Nothing
                    ' Records present only in the new project count as added; records in both with
                    ' differing hashes are listed with their property differences.
                    If Not oldHashes.TryGetValue(kv.Key, old) Then
                        added += 1
                    ElseIf old.Item1 <> kv.Value.Item1 Then
                        changed.Add(kv.Key.Substring(table.Length + 1) & PropDiff(old.Item2, kv.Value.Item2))
                    End If
                End If
            Next
            For Each oldKey As String In oldHashes.Keys
                If oldKey.StartsWith(table & ":", StringComparison.Ordinal) AndAlso Not newHashes.ContainsKey(oldKey) Then
                    removed += 1
                End If
            Next
            If changed.Count <> 0 OrElse added <> 0 OrElse removed <> 0 Then
                Dim sb As New StringBuilder(table)
                If changed.Count > 0 Then
                    ' At most four changed ids are listed. Example: "Connection 2 changed [12
                    ' (60203: 5 -> 6); 14 (stored bytes only)] 1 new".
                    sb.Append(" ").Append(changed.Count).Append(" changed [").Append(String.Join("; ", changed.Take(4))).Append(If(changed.Count > 4, "; ...", "")).Append("]")
                End If
                If added > 0 Then
                    sb.Append(" ").Append(added).Append(" new")
                End If
                If removed > 0 Then
                    sb.Append(" ").Append(removed).Append(" removed")
                End If
                parts.Add(sb.ToString())
            End If
        Next
        Return If(parts.Count = 0, "(no record differs)", String.Join(", ", parts))
    End Function

    Private Shared Function PropDiff(oldRecord As EdbRecord, newRecord As EdbRecord) As String
        Dim oldValues = PropValues(oldRecord)
        Dim newValues = PropValues(newRecord)
        Dim diffs As New List(Of String)()
        ' Runs over the union of property names; a property missing on one side has the value
        ' Nothing, which differs from any text.
        For Each propKey As String In oldValues.Keys.Concat(newValues.Keys).Distinct()
            Dim oldValue As String = Nothing
            Dim newValue As String = Nothing
            oldValues.TryGetValue(propKey, oldValue)
            newValues.TryGetValue(propKey, newValue)
            If Not String.Equals(oldValue, newValue, StringComparison.Ordinal) Then
                ' Old and new values are shown only when both exist and are at most 24 characters;
                ' otherwise just the name is listed.
                diffs.Add(If(newValue IsNot Nothing AndAlso newValue.Length <= 24 AndAlso oldValue IsNot Nothing AndAlso oldValue.Length <= 24, propKey & ": " & oldValue & " -> " & newValue, propKey))
            End If
        Next
        If diffs.Count = 0 Then
            ' The slot hashes differ while every property text is equal.
            Return " (stored bytes only)"
        End If
        Return " (" & String.Join(", ", diffs.Take(6)) & If(diffs.Count > 6, ", ...", "") & ")"
    End Function

    Private Shared Function PropValues(r As EdbRecord) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each p As EdbProp In r.AllProps
            ' Names look like "60203[2]#0": the index is shown only when nonzero and the subindex
            ' only when it is zero or more. A repeated name keeps the last value.
            Dim name As String = p.Pid.ToString(CultureInfo.InvariantCulture) & If(p.Index <> 0, "[" & CStr(p.Index) & "]", "") & If(p.SubIndex >= 0, "#" & CStr(p.SubIndex), "")
            values(name) = p.ValueText()
        Next
        Return values
    End Function

    Public Function ReportTextsOf(sheet As Sheet) As List(Of EdbRecord)
        ' A sheet with no report texts gets a new empty list.
        Return If(_texts.RecordsOf(sheet.OwnerKey), New List(Of EdbRecord)())
    End Function

    Public Function FormByName(name As String) As Sheet
        ' A null or empty name returns Nothing without a dictionary lookup, which would fail on a
        ' null key.
        If String.IsNullOrEmpty(name) Then
            Return Nothing
        End If
        Dim form As Sheet = Nothing
        _formsByName.TryGetValue(name, form)
        Return form
    End Function

    Public Function FunctionsOf(sheet As Sheet) As List(Of EdbRecord)
        Dim list As List(Of EdbRecord) = Nothing
        ' Like ConnectionsOf, this returns the indexed list itself or a new empty one.
        If _functionsBySheet.TryGetValue(sheet.OwnerKey, list) Then
            Return list
        End If
        Return New List(Of EdbRecord)()
    End Function

End Class
End Namespace
