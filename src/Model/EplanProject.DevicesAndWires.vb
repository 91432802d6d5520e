' Builds display tags for device functions from a per-record format string or from fixed
' identifier properties, and groups function records into DeviceInfo entries. It also lazily
' builds connection indexes from the "Connection" records, so callers can find mating functions,
' trace wires to the next device, and inspect the first connection at a record. The format helpers
' pass one read position by reference through nested calls, so "<" and ">" groups are parsed in a
' single left-to-right pass. The _mates and _wires caches are built on first use and then reused.
Imports System.Text
Imports System.Text.RegularExpressions
Imports GalriLia.Edb

Namespace Model

Partial Public Class EplanProject
    Implements IDisposable

    ''' <summary>
    ''' Uses format property 60145 when it is set. Otherwise it falls back to user properties
    ''' 20012–20019, where for example idf "K1", empty 20015, ident "A" and 20019 "2" give
    ''' "-K1-A.2". It returns Nothing when neither source yields a value.
    ''' </summary>
    Public Shared Function DeviceTag(f As EdbPropertySet, page As Sheet) As String
        Dim t = f.GetString(60145)
        If Not String.IsNullOrEmpty(t) Then
            Dim pos = 0, anyValue = False
            Dim pageRec = If(page IsNot Nothing AndAlso page.Kind = SheetKind.Page, page.Record, Nothing)
            Dim keepIds As HashSet(Of Integer) = Nothing
            ' Only for type-88 records placed on a Page sheet. The regex takes bare numbers
            ' 1000–1599 that are not inside brackets or part of a longer number, so "[1100]1101"
            ' yields only 1101.
            If pageRec IsNot Nothing AndAlso TypeOf f Is EdbRecord AndAlso DirectCast(f, EdbRecord).TypeId = 88 Then
                ' 每個百位段只保留格式中編號最大的那個參考
                Dim pids = (From m As System.Text.RegularExpressions.Match In Regex.Matches(t, "(?<![\[\d])(1[0-5]\d\d)(?![\]\d])")
                            Select CInt(m.Value)).ToList()
                ' Keeps the largest pid of each hundred, so 1101, 1102 and 1201 keep 1102 and
                ' 1201. These survive the same-as-page suppression in FormatIdentifier.
                keepIds = New HashSet(Of Integer)(pids.Where(Function(p) Not pids.Any(Function(q) q \ 100 = p \ 100 AndAlso q > p)))
            End If
            Dim s = FormatIdentifier(t, pos, f, anyValue, pageRec, keepIds)
            ' A type-88 record on a page still gets its literal text back when every referenced
            ' value was empty or suppressed, as long as something non-blank remains.
            If Not anyValue AndAlso TypeOf f Is EdbRecord AndAlso DirectCast(f, EdbRecord).TypeId = 88 AndAlso pageRec IsNot Nothing AndAlso s.Trim().Length > 0 Then
                Return s.Trim()
            End If
            Return If(anyValue, s.Trim(), Nothing)
        End If
        ' Fallback used when 60145 is empty. Without a non-blank 20012–20014 part, there is no
        ' tag.
        Dim idf = (f.GetUser(20012, 0) & f.GetUser(20013, 0) & f.GetUser(20014, 0)).Trim()
        If idf.Length = 0 Then Return Nothing
        Dim kksF = f.GetUser(20015, 0), ident = (f.GetUser(20016, 0) & f.GetUser(20017, 0) & f.GetUser(20018, 0)).Trim()
        Dim cp = f.GetUser(20019, 0)
        Return "-" & idf & If(String.IsNullOrEmpty(kksF), "", "." & kksF) _
             & If(ident.Length > 0, "-" & ident, "") _
             & If(String.IsNullOrEmpty(cp), "", "." & cp)
    End Function

    ' 格式化單一層級:處理數字參考、[ID] 前綴、< > 分組(只顯示有值的成員),回傳已排版的字串。
    Private Shared Function FormatIdentifier(fmt As String, ByRef pos As Integer, f As EdbPropertySet, ByRef anyValue As Boolean, Optional pageRec As EdbRecord = Nothing, Optional keep As HashSet(Of Integer) = Nothing) As String
        Dim s = New StringBuilder()
        While pos < fmt.Length
            Dim c = fmt(pos)
            If c = ">"c Then
                pos += 1
                Exit While
            End If
            If c = "<"c Then
                pos += 1
                ' The group gets its own flag, so for example "<[1200]1201>" with 1201 empty drops
                ' the "+" prefix as well.
                Dim g = False, inner = FormatIdentifier(fmt, pos, f, g, pageRec, keep)
                If g Then s.Append(inner) : anyValue = True
            ElseIf c = "["c Then
                ' If "]" is missing, the rest of the string is treated as the ID. pos then moves
                ' past the end and the loop stops.
                Dim e = fmt.IndexOf("]"c, pos)
                If e < 0 Then e = fmt.Length
                Dim cid As Integer
                ' Non-numeric bracket contents are skipped without output.
                If Integer.TryParse(fmt.Substring(pos + 1, e - pos - 1), cid) Then
                    ' 20015/20019 的前綴 "." 跟著設定值走:值為空就不輸出前綴。
                    If (cid <> 20015 AndAlso cid <> 20019) OrElse Not String.IsNullOrEmpty(f.GetUser(cid, 0)) _
                        Then s.Append(IdentifierPrefix(cid))
                End If
                pos = e + 1
            ElseIf Char.IsDigit(c) Then
                ' Reads the whole run of digits as one property id, so "12011" means pid 12011,
                ' not 1201 followed by "1".
                Dim e = pos : While e < fmt.Length AndAlso Char.IsDigit(fmt(e)) : e += 1 : End While
                Dim pid = Integer.Parse(fmt.Substring(pos, e - pos))
                Dim v = f.GetUser(pid, 0)
                ' 與所在頁相同的值不重複顯示(保留清單中的除外)。
                If pageRec IsNot Nothing AndAlso pid >= 1000 AndAlso pid < 1600 AndAlso v = pageRec.GetUser(pid, 0) _
                   AndAlso (keep Is Nothing OrElse Not keep.Contains(pid)) _
                    Then v = Nothing
                If Not String.IsNullOrEmpty(v) Then s.Append(v) : anyValue = True
                pos = e
            Else
                s.Append(c) : pos += 1
            End If
        End While
        Return s.ToString()
    End Function

    ''' <summary>數字參考 [ID] 的前綴字元。</summary>
    Private Shared Function IdentifierPrefix(pid As Integer) As String
        ' Unlisted ids, including the bare hundreds outside these cases, get no prefix.
        Select Case pid
            Case 1000 : Return "=="
            Case 1100 : Return "="
            Case 1200 : Return "+"
            Case 1500 : Return "&"
            Case 1600 : Return "#"
            Case 1700 : Return "/"
            Case 1101 To 1199, 1201 To 1299, 1501 To 1599 : Return "."
            Case 20012, 20013, 20014 : Return "-"
            Case 20016, 20017, 20018 : Return "-"
            Case 20015 : Return "."
            Case 20019 : Return "."
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Groups functions by layout path plus DeviceKey, ignoring case. The first function in a group
    ''' fixes Tag and Letter. Type-88 records and records without a tag are left out.
    ''' </summary>
    Private Sub BuildDevices()
        Dim byLoc As New Dictionary(Of String, DeviceInfo)(StringComparer.OrdinalIgnoreCase)
        Dim byFunc As New Dictionary(Of Integer, DeviceInfo)

        ' ToDictionary throws if two pages share an OwnerKey.
        Dim bySheetKey = Pages.ToDictionary(Function(s) s.OwnerKey)
        For Each f In Main.Records("Function")
            If f.TypeId = 88 Then Continue For
            Dim tag = DeviceTag(f)
            If tag Is Nothing Then Continue For
            Dim lp = LayoutPathOf(f)
            Dim k = lp & "|" & DeviceKey(f), d As DeviceInfo = Nothing
            If Not byLoc.TryGetValue(k, d) Then
                d = New DeviceInfo With {.Tag = tag, .LayoutPath = lp, .Letter = If(f.GetUser(20013, 0), "").Trim()}
                byLoc(k) = d : Devices.Add(d)
            End If
            d.Functions.Add(f) : byFunc(f.Id) = d
            Dim o = f.GetRef(60402)
            Dim pg As Sheet = Nothing
            ' Reference 60402 adds the function's sheet to the device once, and only when that
            ' sheet is among Pages.
            If o.HasValue AndAlso bySheetKey.TryGetValue(o.Value.Key, pg) AndAlso Not d.Sheets.Contains(pg) Then d.Sheets.Add(pg)
            ' Reads indexed part numbers 1–50 and stops at the first empty one. Duplicates are
            ' ignored.
            For j = 1 To 50
                Dim pn = f.GetUser(20100, j)
                If String.IsNullOrEmpty(pn) Then Exit For
                If Not d.PartNumbers.Contains(pn) Then d.PartNumbers.Add(pn)
            Next
            ' These stay Nothing until a function returns a non-Nothing value. After that the
            ' first value wins.
            If d.TechnicalData Is Nothing Then d.TechnicalData = f.GetUser(20027, 0)
            If d.FunctionText Is Nothing Then d.FunctionText = Text(f.GetUser(20011, 0))
        Next
        ' Article references add part numbers to the device that owns the referenced function id.
        ' References to functions not grouped above are ignored.
        For Each a In ArticleRefs()
            Dim r = a.GetRef(61271), pn = a.GetString(61273)
            If Not r.HasValue OrElse String.IsNullOrEmpty(pn) Then Continue For
            Dim d As DeviceInfo = Nothing
            If byFunc.TryGetValue(r.Value.Id, d) AndAlso Not d.PartNumbers.Contains(pn) Then d.PartNumbers.Add(pn)
        Next
        Devices.Sort(Function(a, b) String.Compare(a.Tag, b.Tag, StringComparison.OrdinalIgnoreCase))
    End Sub

    Public Function InstancesOf(sheet As Sheet) As List(Of EdbRecord)
        ' Falls back to a new empty list that is not stored, so adding to it has no lasting
        ' effect.
        Return If(_instances.RecordsOf(sheet.OwnerKey), New List(Of EdbRecord))
    End Function

    ''' <summary>
    ''' Builds the grouping key from the table name and the non-empty index-0 user properties
    ''' 1000–1799 in pid order, joined as "|pid=value".
    ''' </summary>
    Private Shared Function DeviceKey(f As EdbRecord) As String
        Dim k = New StringBuilder(f.Table.Name)
        For Each x In f.UserProps.Where(Function(p) p.Pid >= 1000 AndAlso p.Pid < 1800 AndAlso p.Index = 0).OrderBy(Function(p) p.Pid)
            Dim t = f.GetUser(x.Pid, 0) : If Not String.IsNullOrEmpty(t) Then k.Append("|"c).Append(x.Pid).Append("="c).Append(t)
        Next
        ' When 60972 or 60973 is set, the three parts come from strings 60971–60973, where 20012
        ' maps to 60971 and so on. Otherwise they come from user properties 20012–20014.
        Dim fromKey = Not String.IsNullOrEmpty(f.GetString(60972)) OrElse Not String.IsNullOrEmpty(f.GetString(60973))
        For Each j In {20012, 20013, 20014}
            k.Append("|"c).Append(If(fromKey, If(f.GetString(60971 + (j - 20012)), ""), If(f.GetUser(j, 0), "")))
        Next
        Dim akKey = New StringBuilder()
        For i As Integer = 20015 To 20019 : akKey.Append("|"c).Append((If(f.GetUser(i, 0), "")).ToUpperInvariant()) : Next
        ' Parts 20015–20019 are compared in uppercase. They are appended after "#" only when at
        ' least one is non-empty.
        If akKey.ToString().Trim("|"c).Length > 0 Then k.Append("#"c).Append(akKey)
        Return NoBreaks(k.ToString())
    End Function

    ''' <summary>去除字串中的回車與換行字元。</summary>
    Friend Shared Function NoBreaks(s As String) As String
        Return If(s Is Nothing, Nothing, s.Replace(ChrW(13), "").Replace(ChrW(10), ""))
    End Function

    ''' <summary>
    ''' On the first call, indexes every "Connection" with value 10 in 61383 whose two ends both
    ''' resolve to Function or IPoint records. Each end lists the other, and repeated connections
    ''' repeat entries. The cached list itself is returned.
    ''' </summary>
    Public Function MatingFunctions(f As EdbRecord) As List(Of EdbRecord)
        If _mates Is Nothing Then
            Dim mates As New Dictionary(Of Long, List(Of EdbRecord))
            Dim byKey As New Dictionary(Of Long, EdbRecord)
            For Each tn In {"Function", "IPoint"}
                For Each r In Main.Records(tn)
                    ' A later record with the same key replaces an earlier one.
                    byKey(r.Ref.Key) = r
                Next
            Next
            For Each c In Main.Records("Connection")
                If c.GetInt(61383, 0) = 10 Then
                    Dim ra = c.GetRef(60203), rb = c.GetRef(60206)
                    If ra.HasValue AndAlso rb.HasValue Then
                        Dim fa As EdbRecord = Nothing, fb As EdbRecord = Nothing
                        If byKey.TryGetValue(ra.Value.Key, fa) AndAlso byKey.TryGetValue(rb.Value.Key, fb) Then
                            For Each pair In {(fa, fb), (fb, fa)}
                                Dim lst As List(Of EdbRecord) = Nothing
                                If Not mates.TryGetValue(pair.Item1.Ref.Key, lst) Then
                                    lst = New List(Of EdbRecord)
                                    mates(pair.Item1.Ref.Key) = lst
                                End If
                                lst.Add(pair.Item2)
                            Next
                        End If
                    End If
                End If
            Next
            _mates = mates
        End If
        Dim res As List(Of EdbRecord) = Nothing
        If _mates.TryGetValue(f.Ref.Key, res) Then Return res
        Return New List(Of EdbRecord)
    End Function

    ''' <summary>
    ''' Unlike MatingFunctions, every connection is indexed here. Keys are (record key, connection
    ''' point) taken from 60204/60207, and both directions are stored so the wires can be walked
    ''' from either end.
    ''' </summary>
    Private Sub EnsureWires()
        If _wires Is Nothing Then
            Dim wires As New Dictionary(Of (Long, Integer), List(Of (EdbRecord, Integer)))
            Dim byKey As New Dictionary(Of Long, EdbRecord)
            For Each tn In {"Function", "IPoint"}
                For Each r In Main.Records(tn)
                    byKey(r.Ref.Key) = r
                Next
            Next
            For Each c In Main.Records("Connection")
                Dim ra = c.GetRef(60203), rb = c.GetRef(60206)
                If ra.HasValue AndAlso rb.HasValue Then
                    Dim fa As EdbRecord = Nothing, fb As EdbRecord = Nothing
                    If byKey.TryGetValue(ra.Value.Key, fa) AndAlso byKey.TryGetValue(rb.Value.Key, fb) Then
                        Dim ia = c.GetInt(60204, 0)
                        Dim ib = c.GetInt(60207, 0)
                        Dim ends As ((Long, Integer), (EdbRecord, Integer))() = {((fa.Ref.Key, ia), (fb, ib)), ((fb.Ref.Key, ib), (fa, ia))}
                        For Each e In ends
                            Dim lst As List(Of (EdbRecord, Integer)) = Nothing
                            If Not wires.TryGetValue(e.Item1, lst) Then
                                lst = New List(Of (EdbRecord, Integer))
                                wires(e.Item1) = lst
                            End If
                            lst.Add(e.Item2)
                        Next
                    End If
                End If
            Next
            _wires = wires
        End If
    End Sub

    ''' <summary>
    ''' Breadth-first search from one connection point. The seen set stops cycles. It returns the
    ''' first reached record that is not passed through, and targetIndex is set to that record's
    ''' point, or 0 when nothing is found.
    ''' </summary>
    Public Function WiredTarget(f As EdbRecord, index As Integer, ByRef targetIndex As Integer, Optional lastTerminal As Boolean = False) As EdbRecord
        targetIndex = 0
        EnsureWires()
        Dim seen As New HashSet(Of (Long, Integer)) From {(f.Ref.Key, index)}
        Dim queue As New Queue(Of (Long, Integer))
        Dim lastRec As EdbRecord = Nothing
        Dim lastIdx = 0
        queue.Enqueue((f.Ref.Key, index))
        While queue.Count > 0
            Dim cur = queue.Dequeue()
            Dim nexts As List(Of (EdbRecord, Integer)) = Nothing
            If _wires.TryGetValue(cur, nexts) Then
                For Each w In nexts
                    Dim key As (Long, Integer) = (w.Item1.Ref.Key, w.Item2)
                    If seen.Contains(key) Then Continue For
                    seen.Add(key)
                    ' IPoint records are neither returned nor crossed.
                    If w.Item1.Table IsNot Nothing AndAlso String.Equals(w.Item1.Table.Name, "IPoint", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim kind = w.Item1.GetInt(61381, 0)
                    ' Records with 248 in 60147 are skipped unless their 61381 kind is 100, 101 or
                    ' 4.
                    If w.Item1.GetInt(60147, 0) = 248 AndAlso kind <> 100 AndAlso kind <> 101 AndAlso kind <> 4 Then Continue For
                    If kind = 100 OrElse kind = 101 OrElse kind = 4 Then
                        If kind <> 4 Then
                            lastRec = w.Item1
                            lastIdx = w.Item2
                        End If
                        ' The walk crosses to the paired point by flipping the lowest bit, so
                        ' point 2 continues at 3 and 3 continues at 2.
                        Dim other As (Long, Integer) = (w.Item1.Ref.Key, w.Item2 Xor 1)
                        If seen.Add(other) Then queue.Enqueue(other)
                    Else
                        targetIndex = w.Item2
                        Return w.Item1
                    End If
                Next
            End If
        End While
        ' Only kinds 100 and 101 are remembered. With lastTerminal set, the one the search reached
        ' last is returned when no other record was found.
        If lastTerminal AndAlso lastRec IsNot Nothing Then
            targetIndex = lastIdx
            Return lastRec
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks only at the first entry in _connsAt for this record whose third item is False. It is
    ''' True when that entry's first record has "1" in 31142 and its second record has kind 100 in
    ''' 61381.
    ''' </summary>
    Public Function FirstWireIsCoreToTerminal(f As EdbRecord) As Boolean
        EnsureConnsAt()
        Dim conns As List(Of (EdbRecord, EdbRecord, Boolean, Integer)) = Nothing
        If Not _connsAt.TryGetValue(f.Ref.Key, conns) Then Return False
        For Each c In conns
            If Not c.Item3 Then
                Return c.Item1.GetUser(31142, 0) = "1" AndAlso c.Item2.GetInt(61381, 0) = 100
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Uses the same first entry whose third item is False. It returns the second record and passes
    ''' back the fourth item as index, or Nothing with index 0 when there is no such entry.
    ''' </summary>
    Public Function FirstDeviceAt(f As EdbRecord, ByRef index As Integer) As EdbRecord
        index = 0
        EnsureConnsAt()
        Dim conns As List(Of (EdbRecord, EdbRecord, Boolean, Integer)) = Nothing
        If Not _connsAt.TryGetValue(f.Ref.Key, conns) Then Return Nothing
        For Each c In conns
            If Not c.Item3 Then
                index = c.Item4
                Return c.Item2
            End If
        Next
        Return Nothing
    End Function

End Class

End Namespace
