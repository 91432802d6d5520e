' Derives planning, structure, routing and page values from the project's database records, mostly
' through lookup tables built on first use and kept in fields. LoadPlanning fills three maps:
' components grouped by the id in reference 62903, type-219 class names by id, and I/O entries
' grouped by component. PlanningComputed calls it before reading those maps to build computed text
' values. Pipe classes, hose lengths, used structure kinds and group parents are cached the same
' way, so they reflect the records as they were when first read. The structure helpers turn
' selector codes into level kinds and read names, descriptions or user properties from
' StructurePart lists.
Imports GalriLia.Edb

Namespace Model
Partial Public Class EplanProject
    Implements IDisposable

#Disable Warning IDE1006 ' Naming Styles - Private Field names must be _name
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles - Private Field names must be _name
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles - Private Field names must be _name
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Created once and handed out by reference through DateTimeSettings, so every caller reads and
    ''' edits this same dictionary.
    ''' </summary>
    Private ReadOnly _DateTimeSettings As New Dictionary(Of String, String)

    ''' <summary>
    ''' Runs at most once per instance. _compChildren is the guard at the top and is assigned last,
    ''' after the two maps PlanningComputed also reads, so a run that throws partway leaves the
    ''' guard unset and the next call rebuilds everything.
    ''' </summary>
    Private Sub LoadPlanning()
        If _compChildren IsNot Nothing Then Return
        LoadComponents()

        ' Keyed by the id in reference 62903, which PlanningComputed also walks upward as the
        ' parent chain. Components whose reference is missing or null are left out.
        Dim children As New Dictionary(Of Integer, List(Of EdbRecord))
        For Each comp In _components.Values
            Dim parent = comp.GetRef(62903)
            If parent Is Nothing OrElse parent.Value.IsNull Then Continue For
            Dim list As List(Of EdbRecord) = Nothing
            If Not children.TryGetValue(parent.Value.Id, list) Then
                list = New List(Of EdbRecord)()
                children(parent.Value.Id) = list
            End If
            list.Add(comp)
        Next

        Dim pclassNames As New Dictionary(Of Integer, String)()
        For Each pc In Main.Records("Project")
            ' Only type-219 records are kept. A missing name is stored as "" so PlanningClass
            ' still finds an entry for that id.
            If pc.TypeId = 219 Then pclassNames(pc.Id) = If(pc.GetString(62842), "")
        Next

        Dim plcIo As New Dictionary(Of Integer, List(Of EdbRecord))()
        ' I/O entries are grouped by the component id in reference 62028; entries without that
        ' reference are dropped.
        For Each io As EdbRecord In Main.Records("PlcIoEntries")
            Dim comp = io.GetRef(62028)
            If comp Is Nothing OrElse comp.Value.IsNull Then Continue For
            Dim list As List(Of EdbRecord) = Nothing
            If Not plcIo.TryGetValue(comp.Value.Id, list) Then
                list = New List(Of EdbRecord)()
                plcIo(comp.Value.Id) = list
            End If
            list.Add(io)
        Next

        _planClasses = pclassNames
        _plcIoByComp = plcIo
        _compChildren = children
    End Sub

    ''' <summary>
    ''' Reads _planClasses directly, so LoadPlanning must have run. Returns "" when reference 62902
    ''' is missing or null, or when it points at a record that was not type 219.
    ''' </summary>
    Private Function PlanningClass(c As EdbRecord) As String
        Dim pc = c.GetRef(62902)
        Dim n As String = Nothing
        If pc IsNot Nothing AndAlso Not pc.Value.IsNull AndAlso _planClasses.TryGetValue(pc.Value.Id, n) Then Return n
        Return ""
    End Function

    ''' <summary>
    ''' Matches the exact name or any dotted descendant, ordinally and case-sensitively: "A.B"
    ''' matches "A.B" and "A.B.C" but not "A.BC".
    ''' </summary>
    Private Shared Function IsClass(cls As String, name As String) As Boolean
        Return cls = name OrElse cls.StartsWith(name & ".", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The first Select rejects unhandled pids before any planning data is loaded, so callers can
    ''' try this for any property at little cost.
    ''' </summary>
    Private Function PlanningComputed(comp As EdbRecord, pid As Integer) As String
        Select Case pid
            Case 44009, 44032, 59438 To 59440, 59448
                ' resolved below
            Case Else
                Return Nothing
        End Select

        LoadPlanning()
        Dim cult = ProjectCulture()
        Select Case pid
            Case 44032
                Dim b As New System.Text.StringBuilder()
                ' Each code's hundreds give the level for LevelPrefix; for example, 1328 \ 100 =
                ' 13 gives "++". The array order fixes the output order, which is not numeric:
                ' 1328 comes before 1228.
                For Each code In New Integer() {1028, 1128, 1328, 1228, 1428, 1528}
                    Dim txt = comp.GetUser(code, 0)
                    If Not String.IsNullOrEmpty(txt) Then
                        Dim prefix = LevelPrefix(code \ 100)
                        b.Append(prefix).Append(Text(txt))
                    End If
                Next
                ' When no level has a value, the result is Nothing rather than an empty string.
                Return If(b.Length = 0, Nothing, b.ToString())
            Case 59439
                Dim total = 0.0
                For Each d In PlanningSubtree(comp)
                    Dim txt = Text(d.GetUser(59659, 0))
                    If String.IsNullOrEmpty(txt) Then Continue For
                    ' Only the first number in each text counts. A comma decimal is changed to a
                    ' point before invariant parsing, so "2,5 kW" and "2.5" both add 2.5. Text
                    ' without digits is skipped.
                    Dim m = System.Text.RegularExpressions.Regex.Match(txt, "[-+]?\d+(?:[.,]\d+)?")
                    Dim v As Double
                    If m.Success AndAlso Double.TryParse(m.Value.Replace(","c, "."c),
                           Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then total += v
                Next
                ' Up to three decimals in the project culture; for example, 2.5 + 1.25 gives "3.75
                ' kW" under invariant culture. An empty subtree gives "0 kW".
                Return total.ToString("0.###", cult) & " kW"
            Case 59438, 59440, 59448
                Dim nFs = 0, nSensor = 0, nActuator = 0, nConsumer = 0, nCable = 0
                Dim nCmdNo = 0, nCmdNc = 0, nRetNo = 0, nRetNc = 0
                For Each d In PlanningSubtree(comp)
                    ' The starting component is left out of the class tallies, but the second loop
                    ' does count its own I/O entries.
                    If Not ReferenceEquals(d, comp) Then
                        Dim c = PlanningClass(d)
                        ' Prefix matching means dotted subclasses of each class name are counted
                        ' as well.
                        If IsClass(c, "Eplan.PCT.Loop.Measuring") Then nFs += 1
                        If IsClass(c, "Eplan.PCT.Loop.Consumer") Then nConsumer += 1
                        If IsClass(c, "Eplan.PCT.Component.Sensor") Then nSensor += 1
                        If IsClass(c, "Eplan.PCT.Component.Actuator") Then nActuator += 1
                        If IsClass(c, "Eplan.Base.Cable") Then nCable += 1
                    End If
                Next
                For Each d In PlanningSubtree(comp)
                    Dim ios As List(Of EdbRecord) = Nothing
                    If Not _plcIoByComp.TryGetValue(d.Id, ios) Then Continue For
                    For Each io As EdbRecord In ios
                        ' User property 23403 picks the counter pair, "1" for the Cmd counters and
                        ' "2" for the Ret counters. The case-insensitive BOOL test on 62023 then
                        ' splits each pair. Any other value is ignored.
                        Dim [bool] = String.Equals(io.GetString(62023), "BOOL", StringComparison.OrdinalIgnoreCase)
                        Select Case io.GetUser(23403, 0)
                            Case "1" : If [bool] Then nCmdNo += 1 Else nCmdNc += 1
                            Case "2" : If [bool] Then nRetNo += 1 Else nRetNc += 1
                        End Select
                    Next
                Next
                ' Both four-value results are joined with line feeds in their own fixed orders.
                ' For example, 2 measuring, 3 sensor, 1 consumer and 0 actuator records give "2",
                ' "3", "1", "0" for 59448. 59440 returns only the cable count.
                If pid = 59448 Then
                    Return String.Join(vbLf, New String() {CStr(nFs), CStr(nSensor), CStr(nConsumer), CStr(nActuator)})
                ElseIf pid = 59438 Then
                    Return String.Join(vbLf, New String() {CStr(nRetNc), CStr(nCmdNc), CStr(nRetNo), CStr(nCmdNo)})
                Else
                    Return nCable.ToString(cult)
                End If
            Case 44009
                ' The walk inserts at the front, so path runs from the topmost ancestor down to
                ' comp. It ends at a null reference or at an id missing from _components, and the
                ' 50-step cap stops a cyclic chain.
                Dim path As New List(Of EdbRecord)()
                Dim cur = comp
                For depth = 0 To 49
                    If cur Is Nothing Then Exit For
                    path.Insert(0, cur)
                    Dim pref = cur.GetRef(62903)
                    cur = Nothing
                    If pref IsNot Nothing AndAlso Not pref.Value.IsNull Then _components.TryGetValue(pref.Value.Id, cur)
                Next
                Dim c As New System.Text.StringBuilder
                Dim cont As Boolean = False
                For Each rec In path
                    ' A record counts as named when its designation (44036 plus 44037) or 44038 is
                    ' non-blank. Otherwise its 44004 text is used, and an empty result skips the
                    ' record without changing cont.
                    Dim desig = (rec.GetUser(44036, 0) & rec.GetUser(44037, 0)).Trim()
                    Dim sc = If(rec.GetUser(44038, 0), "").Trim()
                    Dim named As Boolean = desig.Length > 0 OrElse sc.Length > 0
                    Dim liner As String
                    If named Then
                        liner = If(desig.Length > 0 AndAlso sc.Length > 0, desig & " " & sc, desig & sc)
                    Else
                        liner = Text(rec.GetUser(44004, 0))
                    End If
                    If String.IsNullOrEmpty(liner) Then Continue For
                    ' A space goes between pieces except right after a named piece. So named "A1"
                    ' followed by unnamed "Pump" gives "A1Pump", while unnamed "Plant" followed by
                    ' named "A1" gives "Plant A1".
                    If c.Length > 0 AndAlso Not cont Then c.Append(" "c)
                    c.Append(liner)
                    cont = named
                Next
                Return If(c.Length = 0, Nothing, c.ToString())
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Any level outside 10–15 gets "", so its text is appended without a prefix.
    ''' </summary>
    Private Shared Function LevelPrefix(level As Integer) As String

        Select Case level
            Case 10 : Return "=="
            Case 11 : Return "="
            Case 12 : Return "+"
            Case 13 : Return "++"
            Case 14 : Return "#"
            Case 15 : Return "&"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Reference 64042 is preferred, and 62784 is tried only when 64042 is absent. Returns Nothing
    ''' when neither exists or when the id is not a loaded component.
    ''' </summary>
    Public Function ComponentOf(f As EdbPropertySet) As EdbRecord
        LoadComponents()
        Dim cpid = f.GetRef(64042)
        If cpid Is Nothing Then cpid = f.GetRef(62784)
        If cpid Is Nothing Then Return Nothing
        Dim comp As EdbRecord = Nothing
        _components.TryGetValue(cpid.Value.Id, comp)
        Return comp
    End Function

    Public Function PipeClass(name As String) As EdbRecord
        ' Built once from type-261 Project records, keyed case-insensitively by 63171. On
        ' duplicate names the first record wins, and unnamed records are skipped.
        If _pipeClasses Is Nothing Then
            Dim d As New Dictionary(Of String, EdbRecord)(StringComparer.OrdinalIgnoreCase)
            For Each r In Main.Records("Project")
                Dim n = r.GetString(63171)
                If r.TypeId = 261 AndAlso Not String.IsNullOrEmpty(n) AndAlso Not d.ContainsKey(n) Then d(n) = r
            Next
            _pipeClasses = d
        End If
        ' Assigns the function's return variable directly, and TryGetValue leaves it Nothing for
        ' an unknown name.
        PipeClass = Nothing : _pipeClasses.TryGetValue(name, PipeClass)
    End Function

    Private Function HoseLength(f As EdbRecord) As String
        ' Pass one takes length 31000 from non-type-18 connections, keyed by their unordered end
        ' pair. Pass two gives the function (60211) of each type-18 connection the length stored
        ' for the same end pair. The first match wins in both passes.
        If _hoseLengths Is Nothing Then
            Dim tagByPair As New Dictionary(Of String, String)()
            For Each cc In Main.Records("Connection")
                Dim len = cc.GetUser(31000, 0)
                If cc.TypeId = 18 OrElse String.IsNullOrEmpty(len) Then Continue For
                Dim pk = PortPairKey(cc.GetString(64003), cc.GetString(64004))
                If pk IsNot Nothing AndAlso Not tagByPair.ContainsKey(pk) Then tagByPair(pk) = len
            Next

            Dim lens As New Dictionary(Of Integer, String)()
            For Each ph In Main.Records("Connection")
                If ph.TypeId <> 18 Then Continue For
                Dim func = ph.GetRef(60211)
                If func Is Nothing Then Continue For
                Dim pk = PortPairKey(ph.GetString(64003), ph.GetString(64004))
                Dim len As String = Nothing
                If pk IsNot Nothing AndAlso tagByPair.TryGetValue(pk, len) AndAlso Not lens.ContainsKey(func.Value.Id) Then lens(func.Value.Id) = len
            Next
            _hoseLengths = lens
        End If

        Dim raw As String = Nothing
        If Not _hoseLengths.TryGetValue(f.Id, raw) Then Return Nothing

        Dim m As Double
        ' Non-numeric text is returned as stored. Numbers are parsed invariantly and reformatted;
        ' for example, "2.50" becomes "2.5 m" under invariant culture.
        If Not Double.TryParse(raw, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, m) Then Return raw
        Return m.ToString("0.###", ProjectCulture()) & " m"
    End Function

    ''' <summary>
    ''' Sorting the ends ordinally lets both directions share one key: ("X2","X1") and ("X1","X2")
    ''' both give "X1|X2". An empty end gives Nothing, which both callers skip.
    ''' </summary>
    Private Shared Function PortPairKey(a As String, b As String) As String
        If String.IsNullOrEmpty(a) OrElse String.IsNullOrEmpty(b) Then Return Nothing
        Return If(String.CompareOrdinal(a, b) > 0, b & "|" & a, a & "|" & b)
    End Function

    ''' <summary>
    ''' Always emits the "=" and "+" segments, even when they are empty. For example, 1100 levels
    ''' "A" and "B", no 1200 levels and location "K1" give "=A.B+-K1".
    ''' </summary>
    Public Shared Function FullDeviceTagAllLevels(f As EdbRecord) As String
        Dim loc = (f.GetUser(20012, 0) & f.GetUser(20013, 0) & f.GetUser(20014, 0)).Trim()
        Return "=" & LevelPath(f, 1100) & "+" & LevelPath(f, 1200) & If(loc.Length > 0, "-" & loc, "")
    End Function

    ''' <summary>
    ''' Unlike FullDeviceTagAllLevels, this returns Nothing when there is no location and drops an
    ''' empty "=" segment, but it always emits "+". Suffixes follow only when present: "." with
    ''' 20015, "-" with trimmed 20016–20018, then "." with 20019. For example, 1200 "P1", location
    ''' "K1" and 20015 "2" give "+P1-K1.2".
    ''' </summary>
    Private Shared Function FullDeviceTag(f As EdbRecord) As String
        Dim loc = (f.GetUser(20012, 0) & f.GetUser(20013, 0) & f.GetUser(20014, 0)).Trim()
        If loc.Length = 0 Then Return Nothing
        Dim f1 = LevelPath(f, 1100)
        Dim doc = f.GetUser(20015, 0), tp = (f.GetUser(20016, 0) & f.GetUser(20017, 0) & f.GetUser(20018, 0)).Trim(), until = f.GetUser(20019, 0)
        Return (If(f1.Length > 0, "=" & f1, "")) & "+" & LevelPath(f, 1200) & "-" & loc &
               If(String.IsNullOrEmpty(doc), "", "." & doc) &
               If(tp.Length > 0, "-" & tp, "") &
               If(String.IsNullOrEmpty(until), "", "." & until)
    End Function

    ''' <summary>
    ''' Reads ids basePid through basePid+9 and joins the non-empty ones with dots, skipping gaps,
    ''' so values at +0 and +3 give "a.d".
    ''' </summary>
    Private Shared Function LevelPath(f As EdbRecord, basePid As Integer) As String
        Dim parts As New List(Of String)
        For i = 0 To 9
            Dim v = f.GetUser(basePid + i, 0)
            If Not String.IsNullOrEmpty(v) Then parts.Add(v)
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Sums the straight segments between consecutive vertices; for example, (0,0), (3,4), (3,10)
    ''' gives 5 + 6 = 11. Fewer than two vertices gives Nothing rather than 0.
    ''' </summary>
    Public Shared Function RouteLength(f As EdbRecord) As Double?
        Dim vs = FunctionPolyline(f)
        If vs.Count < 2 Then Return Nothing
        Dim d = 0.0
        For i = 1 To vs.Count - 1
            d += Math.Sqrt((vs(i).X - vs(i - 1).X) ^ 2 + (vs(i).Y - vs(i - 1).Y) ^ 2)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Uses only the first sub-object of kind 34. When there is none the result is an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Shared Function FunctionPolyline(f As EdbRecord) As List(Of PointD)
        For Each so In f.SubObjects
            If so.Kind = 34 Then Return PolylineVertices(so)
        Next
        Return New List(Of PointD)
    End Function

    ''' <summary>
    ''' Prefers the point list in 60621. Otherwise it decodes the first prop with pid 898, type code
    ''' 1109 and a byte array: a 32-bit count n, then n pairs of doubles (X, Y), which needs 4 + 16n
    ''' bytes. Long arithmetic keeps a huge count from overflowing that size check, and a bad count
    ''' yields an empty list.
    ''' </summary>
    Public Shared Function PolylineVertices(p As EdbPropertySet) As List(Of PointD)
        Dim pts = p.GetPoints(60621)
        If pts.Count > 0 Then Return pts
        Dim r As New List(Of PointD)
        For Each prop In p.Props
            If prop.Pid <> 898 OrElse prop.TypeCode <> 1109 OrElse Not TypeOf prop.Value Is Byte() Then Continue For
            Dim b As Byte() = DirectCast(prop.Value, Byte())
            If b.Length < 4 Then Exit For
            Dim n = BitConverter.ToInt32(b, 0)
            If n < 0 OrElse 4L + 16L * n > b.Length Then Exit For
            For i = 0 To n - 1
                r.Add(New PointD(BitConverter.ToDouble(b, 4 + 16 * i), BitConverter.ToDouble(b, 12 + 16 * i)))
            Next
            Exit For
        Next
        Return r
    End Function

    ''' <summary>
    ''' Caches, per raw code and including negative answers, whether the hyphenated form names a
    ''' specific culture the runtime knows. The method is Shared, so the lock guards the shared
    ''' cache.
    ''' </summary>
    Private Shared Function IsRealCulture(code As String) As Boolean
        SyncLock _realCultures
            Dim known As Boolean
            If _realCultures.TryGetValue(code, known) Then Return known
            Dim cultureName = code.Replace("_"c, "-"c)
            known = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures) _
                .Any(Function(c) c.Name = cultureName)
            _realCultures(code) = known
            Return known
        End SyncLock
    End Function

    ''' <summary>
    ''' A code made only of letters and underscores that is not a known specific culture gives the
    ''' current culture; for example, neutral "de" does, while "de_DE" becomes "de-DE". Other codes
    ''' are tried directly, and an unknown one reaches the invariant culture through the catch, as
    ''' does an empty code.
    ''' </summary>
    Public Function ProjectCulture() As Globalization.CultureInfo
        Try
            Dim code = If(String.IsNullOrEmpty(SourceLanguage), Language, SourceLanguage)
            If Not String.IsNullOrEmpty(code) AndAlso code.Replace("_", "").All(Function(ch) Char.IsLetter(ch)) AndAlso Not IsRealCulture(code) Then Return Globalization.CultureInfo.CurrentCulture
            If Not String.IsNullOrEmpty(code) Then Return Globalization.CultureInfo.GetCultureInfo(code.Replace("_"c, "-"c))
        Catch ex As Globalization.CultureNotFoundException
            ' shit in => no culture
        End Try
        Return Globalization.CultureInfo.InvariantCulture
    End Function

    ''' <summary>
    ''' Selector 20133 maps to 1300 and 20134 to 1200, the same table as SelectorKind. pid 1012 on
    ''' kind 1100 uses a 1-based index into PartDescriptions only when there are at least two; an
    ''' index past the end gives Nothing. Index 0 and every other pid, including 1002, fall through
    ''' to Description.
    ''' </summary>
    Public Shared Function StructureText(pid As Integer, selector As Integer, levels As List(Of StructurePart), Optional index As Integer = 0) As String
        Dim kind As Integer
        Select Case selector
            Case 20131 : kind = UndrawnStep
            Case 20132 : kind = 1100
            Case 20133 : kind = 1300
            Case 20134 : kind = 1200
            Case 20135 : kind = 1400
            Case 20136 : kind = 1500
            Case Else : Return Nothing
        End Select

        Dim level = levels.FirstOrDefault(Function(x) x.Kind = kind)
        If level Is Nothing Then Return Nothing

        If pid = 1003 Then Return level.FullName
        If pid = 1001 OrElse pid = UndrawnStep Then Return level.Name
        If pid = 1012 AndAlso kind = 1100 AndAlso index >= 1 AndAlso level.PartDescriptions IsNot Nothing AndAlso level.PartDescriptions.Count > 1 Then Return If(index <= level.PartDescriptions.Count, level.PartDescriptions(index - 1), Nothing)
        Return level.Description
    End Function
#Disable Warning IDE0060 ' Remove unused parameter
    ''' <summary>
    ''' A missing full name (1003) falls back to PrefixOf, but only for a kind that some page uses.
    ''' Other pids are read from the level record's user properties, trying index 1 when index 0 is
    ''' empty, and are passed through Text.
    ''' </summary>
    Public Function StructureField(pid As Integer, selector As Integer, levels As List(Of StructurePart), Optional index As Integer = 0) As String
#Enable Warning IDE0060 ' Remove unused parameter
        If pid = UndrawnStep OrElse pid = 1001 OrElse pid = 1002 OrElse pid = 1003 OrElse pid = 1012 Then
            Dim t = StructureText(pid, selector, levels, index)
            If t Is Nothing AndAlso pid = 1003 Then
                Dim kind = SelectorKind(selector)
                If kind = 0 OrElse Not UsedStructureKinds().Contains(kind) Then Return Nothing
                Return PrefixOf(kind)
            End If
            Return t
        End If
        Dim kind2 = SelectorKind(selector)
        Dim part = levels.FirstOrDefault(Function(x) x.Kind = kind2)
        If kind2 = 0 OrElse part Is Nothing OrElse part.Record Is Nothing Then Return Nothing
        Dim v = part.Record.GetUser(pid, index)
        If String.IsNullOrEmpty(v) AndAlso index = 0 Then v = part.Record.GetUser(pid, 1)
        Return If(String.IsNullOrEmpty(v), Nothing, Text(v))
    End Function

    ''' <summary>
    ''' Returns the first page in Pages whose levels match, up to and including the requested kind,
    ''' by kind and by case-insensitive full name; deeper levels may differ. For example, levels
    ''' [1100 "A", 1200 "B"] with kind 1200 match a page with [1100 "a", 1200 "B", 1300 …].
    ''' </summary>
    Public Function FirstPageOfLevel(levels As List(Of StructurePart), kind As Integer) As Sheet
        If levels Is Nothing Then Return Nothing
        Dim idx = levels.FindIndex(Function(l) l.Kind = kind)
        If idx < 0 Then Return Nothing
        For Each pg In Pages
            If pg.Levels.Count <= idx Then Continue For
            Dim ok = True
            For i = 0 To idx
                If pg.Levels(i).Kind <> levels(i).Kind OrElse
                        Not String.Equals(pg.Levels(i).FullName, levels(i).FullName, StringComparison.OrdinalIgnoreCase) Then ok = False : Exit For
            Next
            If ok Then Return pg
        Next
        Return Nothing
    End Function

    Private Shared Function FirstString(f As EdbPropertySet, pid As Integer) As String
        Dim vs = f.GetStrings(pid)
        Return If(vs.Count > 0, vs(0), Nothing)
    End Function

    ''' <summary>
    ''' Follows owner-parent links while they point at type-26 records and returns the outermost id,
    ''' or 0 when the record's own parent is not type 26. The first call for a sheet records the
    ''' parent of every type-26 record on it, and _groupSheets.Add makes sure each sheet is scanned
    ''' only once. The single lock covers both fields. A group with no recorded parent ends the
    ''' walk, and the 50-step guard stops cycles.
    ''' </summary>
    Public Function RootGroup(r As EdbRecord) As Integer
        Dim p = r.GetRef(PID_OWNER_PARENT)
        If p Is Nothing OrElse p.Value.TypeId <> 26 Then Return 0
        SyncLock _groupParent
            Dim sh = r.GetRef(PID_OWNER_SHEET)
            If sh IsNot Nothing AndAlso Not sh.Value.IsNull AndAlso _groupSheets.Add(sh.Value.Key) Then
                Dim recs = _instances.RecordsOf(sh.Value.Key)
                If recs IsNot Nothing Then
                    For Each rr In recs
                        If rr.TypeId <> 26 Then Continue For
                        Dim pp = rr.GetRef(PID_OWNER_PARENT)
                        If pp IsNot Nothing Then _groupParent(rr.Id) = pp.Value
                    Next
                End If
            End If
            Dim last = 0, guard = 0
            Do While p IsNot Nothing AndAlso p.Value.TypeId = 26 AndAlso guard < 50
                last = p.Value.Id
                Dim parent As EdbRef
                p = If(_groupParent.TryGetValue(last, parent), CType(parent, EdbRef?), Nothing)
                guard += 1
            Loop
            Return last
        End SyncLock
    End Function

    ''' <summary>
    ''' Built from all pages on the first call and then returned as the same instance, so later page
    ''' changes are not seen and every caller shares one set.
    ''' </summary>
    Public Function UsedStructureKinds() As HashSet(Of Integer)
        If _usedKinds IsNot Nothing Then Return _usedKinds
        Dim s As New HashSet(Of Integer)
        For Each sh In Pages
            For Each l In sh.Levels
                s.Add(l.Kind)
            Next
        Next
        _usedKinds = s
        Return s
    End Function

    ''' <summary>
    ''' Unknown selectors give 0, which StructureField checks before any lookup.
    ''' </summary>
    Public Shared Function SelectorKind(selector As Integer) As Integer
        Select Case selector
            Case 20131 : Return UndrawnStep
            Case 20132 : Return 1100
            Case 20133 : Return 1300
            Case 20134 : Return 1200
            Case 20135 : Return 1400
            Case 20136 : Return 1500
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Only Page sheets have a form name. It tries user property 11015, then 61413 on the record,
    ''' then the first sub-object that carries 61413.
    ''' </summary>
    Public Function PageFormName(sheet As Sheet) As String
        If sheet Is Nothing OrElse sheet.Kind <> SheetKind.Page Then Return Nothing
        Dim s = sheet.Record.GetUser(11015, 0)
        If Not String.IsNullOrEmpty(s) Then Return s
        s = sheet.Record.GetString(61413)
        If Not String.IsNullOrEmpty(s) Then Return s
        For Each so In sheet.Record.SubObjects
            s = so.GetString(61413)
            If Not String.IsNullOrEmpty(s) Then Return s
        Next
        Return Nothing
    End Function

    Public ReadOnly Property DateTimeSettings As Dictionary(Of String, String)
        Get
            Return _DateTimeSettings
        End Get
    End Property

    ''' <summary>
    ''' Sorts the listed pids into groups 1 to 3; every other pid gives 0.
    ''' </summary>
    Public Shared Function DateKind(pid As Integer) As Integer
        Select Case pid
            Case 10021, 10023, 11021, 11024 : Return 1
            Case 10046, 11001, 11002 : Return 2
            Case 10028, 22981, 22983, 22985, 22986 : Return 3
            Case Else : Return 0
        End Select
    End Function

End Class
End Namespace
