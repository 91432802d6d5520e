' Builds lookup views over the project's Function, IPoint and Connection records and answers
' device questions: which connections end at an endpoint, where a wire leads, which records belong
' to the same device, which record is the main function, and which is a normal, overview or second
' representation. Each view is a dictionary field filled on first use and reused on later calls.
' Most representation lookups start from OtherParts, which groups records by DeviceKey, and then
' filter the siblings by name 60185, kind 61381, user key 20400, point group and text 60186
' through the small predicates at the end. Wire tracing walks _wires recursively with one shared
' seen set, so each (record key, end index) pair is visited at most once.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text
Imports GalriLia.Edb

Namespace Model

Partial Public Class EplanProject

#Region "Verbindungen je Ende"

    ''' <summary>
    ''' Baut die Verbindungen-je-Ende-Sicht auf: für jede Verbindung
    ''' (Connection) mit zwei bekannten Enden wird sie an den Enden
    ''' eingetragen, deren Index 0 ist oder die ein Punkt (IPoint) sind.
    ''' </summary>
    Private Sub EnsureConnsAt()
        ' Once the view exists the method returns at once. The field is assigned only after the
        ' loop finishes, so a failed build leaves it Nothing and never half filled.
        If _connsAt IsNot Nothing Then Return
        ' Endpunkt-Ref-Key → (Datensatz, liegt an einem Punkt)
        Dim endPoints As New Dictionary(Of Long, (R As EdbRecord, IsIPoint As Boolean))
        ' Functions and IPoints share one key space. If a key occurs in both tables, the IPoint
        ' entry is written later and wins.
        For Each kind In {"Function", "IPoint"}
            For Each r In Main.Records(kind)
                endPoints(r.Ref.Key) = (r, kind = "IPoint")
            Next
        Next
        ' Keyed by the key of one end. Each entry holds the connection, the record at the opposite
        ' end, whether that opposite record is an IPoint, and the opposite end's index.
        Dim connsAt As New Dictionary(Of Long, List(Of (Conn As EdbRecord, FromEnd As EdbRecord, FromEndConj As Boolean, ToEndConj As Integer)))
        For Each cnn In Main.Records("Connection")
            ' 60203 and 60204 are read as reference and index of the first end, and 60206 and
            ' 60207 as those of the second end.
            Dim e1 = cnn.GetRef(60203)
            Dim e2 = cnn.GetRef(60206)
            ' A connection is dropped if either reference is missing, or if either key is not a
            ' Function or IPoint.
            If e1 Is Nothing OrElse e2 Is Nothing Then Continue For
            Dim ep1 As (R As EdbRecord, IsIPoint As Boolean) = Nothing
            Dim ep2 As (R As EdbRecord, IsIPoint As Boolean) = Nothing
            If endPoints.TryGetValue(e1.Value.Key, ep1) AndAlso endPoints.TryGetValue(e2.Value.Key, ep2) Then
                ' Each row is (this end's key, this end's index, opposite endpoint, opposite
                ' index, this end is an IPoint). Example: a connection from function A index 0 to
                ' function B index 2 is registered under A as (cnn, B, False, 2). It is not
                ' registered under B, because B's index is 2 and B is not an IPoint.
                Dim ends = New (Long, Integer, (R As EdbRecord, IsIPoint As Boolean), Integer, Boolean)() {
                    (e1.Value.Key, cnn.GetInt(60204, 0), ep2, cnn.GetInt(60207, 0), ep1.IsIPoint),
                    (e2.Value.Key, cnn.GetInt(60207, 0), ep1, cnn.GetInt(60204, 0), ep2.IsIPoint)
                }
                For Each en In ends
                    ' An end is registered only when its index is 0 or it lies on an IPoint.
                    If en.Item2 = 0 OrElse en.Item5 Then
                        Dim lst As List(Of (Conn As EdbRecord, FromEnd As EdbRecord, FromEndConj As Boolean, ToEndConj As Integer)) = Nothing
                        If Not connsAt.TryGetValue(en.Item1, lst) Then
                            lst = New List(Of (Conn As EdbRecord, FromEnd As EdbRecord, FromEndConj As Boolean, ToEndConj As Integer))()
                            connsAt(en.Item1) = lst
                        End If
                        lst.Add((cnn, en.Item3.R, en.Item3.IsIPoint, en.Item4))
                    End If
                Next
            End If
        Next
        _connsAt = connsAt
    End Sub

#End Region

#Region "Existenzprüfung (Kabelsuchbaum)"

    ''' <summary>True, wenn an eines der Enden 0 bis 7 eine Verbindung
    ''' angeschlossen ist.</summary>
    Public Function HasWires(f As EdbRecord) As Boolean
        ' Only end indexes 0 to 7 are checked, so a wire attached at a higher index does not
        ' count.
        EnsureWires()
        For i As Integer = 0 To 7
            If _wires.ContainsKey((f.Ref.Key, i)) Then Return True
        Next
        Return False
    End Function

#End Region

#Region "Kabelsuchbaum"

    ''' <summary>Kabelziel je Ende: folgt dem Kabel und über Kabelanschlüsse,
    ''' Schienen und Bananenleisten auf deren Gegenseite bis zum Ziel.
    ''' ByRef targetIndex ist das Ziel-Ende.</summary>
    Public Function WiredTargetFirst(f As EdbRecord, index As Integer,
            ByRef targetIndex As Integer, Optional deadEndTerminal As Boolean = True) _
            As EdbRecord
        ' Reset first, so the caller gets 0 whenever no target is found.
        targetIndex = 0
        EnsureWires()
        ' The start end is marked as seen beforehand, so a path that loops back cannot return f
        ' itself.
        Dim seen As New HashSet(Of (Long, Integer)) From {(f.Ref.Key, index)}
        Dim foundIndex As Integer = 0
        Dim t As EdbRecord = WiredFirstFrom((f.Ref.Key, index), seen, foundIndex, deadEndTerminal)
        If t IsNot Nothing Then targetIndex = foundIndex
        Return t
    End Function

    ''' <summary>Ab einem Ende: liefert das nächste Gerät oder, falls
    ''' gewünscht, einen Anschluss ohne Gegenseite als Ziel.</summary>
    Private Function WiredFirstFrom(k As (Long, Integer), seen As HashSet(Of (Long, Integer)),
            ByRef targetIndex As Integer, deadEndTerminal As Boolean) As EdbRecord
        Dim lst As List(Of (E As EdbRecord, F As Integer)) = Nothing
        ' An end without wires yields Nothing, and the caller treats that as a dead branch.
        If Not _wires.TryGetValue(k, lst) Then Return Nothing
        ' Depth first: entries are tried in list order, and the first one that yields a target
        ' wins.
        For Each m As (E As EdbRecord, F As Integer) In lst
            Dim key As (Long, Integer) = (m.E.Ref.Key, m.F)
            ' A pair already visited is skipped, which stops cycles through terminals and rails.
            If Not seen.Add(key) Then Continue For
            ' Punkte geben kein Ziel ab.
            If m.E.Table IsNot Nothing _
                    AndAlso String.Equals(m.E.Table.Name, "IPoint", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim partClass As Integer = m.E.GetInt(61381, 0)
            ' A record whose 60147 is 248 is neither a target nor passed through, unless its 61381
            ' class is one of the three pass-through classes.
            If m.E.GetInt(60147, 0) = 248 AndAlso
                    partClass <> 100 AndAlso partClass <> 101 AndAlso partClass <> 4 Then Continue For
            If partClass = 100 OrElse partClass = 101 OrElse partClass = 4 Then
                ' Kabelanschluss, Schiene oder Bananenleiste: auf die
                ' Gegenseite wechseln.
                Dim other As (Long, Integer) = (m.E.Ref.Key, m.F Xor 1)
                ' The opposite side is the end index with its lowest bit flipped: 0↔1, 2↔3, so an
                ' entry at end 3 continues from end 2. If that side was already seen, the entry is
                ' abandoned without the dead-end fallback.
                If Not seen.Add(other) Then Continue For
                Dim oi As Integer = 0
                ' The seen set is shared with the recursion, so ends visited in a branch that
                ' failed stay blocked for later entries.
                Dim ot As EdbRecord = WiredFirstFrom(other, seen, oi, deadEndTerminal)
                If ot IsNot Nothing Then
                    targetIndex = oi
                    Return ot
                End If
                ' Ohne Verbindung auf der Gegenseite gilt der Anschluss
                ' selbst als Ende – außer bei Bananenleisten.
                If deadEndTerminal AndAlso partClass <> 4 AndAlso Not _wires.ContainsKey(other) Then
                    targetIndex = m.F
                    Return m.E
                End If
            Else
                ' Any other record is the target, reported at the end index where the wire
                ' arrives.
                targetIndex = m.F
                Return m.E
            End If
        Next
        Return Nothing
    End Function

#End Region

#Region "Geräte und Darstellungen"

    ''' <summary>Die übrigen Funktionen und Punkte desselben Geräts.</summary>
    Public Function OtherParts(f As EdbRecord) As List(Of EdbRecord)
        ' The grouping is built once over all Function and IPoint records that have a device tag
        ' and are not unnamed functions. It is keyed by DeviceKey, so a record's own group also
        ' contains the record itself.
        If _sameDevice Is Nothing Then
            _sameDevice = New Dictionary(Of String, List(Of EdbRecord))()
            For Each kind In {"Function", "IPoint"}
                For Each r In Main.Records(kind)
                    If DeviceTag(r) IsNot Nothing AndAlso Not Unnamed(r) Then
                        Dim key As String = DeviceKey(r)
                        Dim lst As List(Of EdbRecord) = Nothing
                        If Not _sameDevice.TryGetValue(key, lst) Then
                            lst = New List(Of EdbRecord)()
                            _sameDevice(key) = lst
                        End If
                        lst.Add(r)
                    End If
                Next
            Next
        End If
        Dim parts As List(Of EdbRecord) = Nothing
        ' Records without a tag, unnamed records and unknown keys get an empty list.
        If DeviceTag(f) Is Nothing OrElse Unnamed(f) OrElse Not _sameDevice.TryGetValue(DeviceKey(f), parts) Then
            Return New List(Of EdbRecord)()
        End If
        ' ToList returns a new list without f, compared by reference, so callers may change it
        ' (MainFunctionOf inserts into it) without touching the cached group.
        Return parts.Where(Function(x) IsNotRecord(x, f)).ToList()
    End Function

    ''' <summary>True für eine Funktion ohne Kennzeichenbestandteile.</summary>
    Private Shared Function Unnamed(r As EdbRecord) As Boolean
        ' Only Function records can be unnamed. IPoints and records without a table always return
        ' False.
        If r.Table Is Nothing OrElse Not String.Equals(r.Table.Name, "Function", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        ' A function counts as unnamed only when user values 20012 to 20014 (index 0) and strings
        ' 60971 to 60973 are all null or empty.
        For Each id As Integer In {20012, 20013, 20014}
            If Not String.IsNullOrEmpty(r.GetUser(id, 0)) Then Return False
        Next
        For Each id As Integer In {60971, 60972, 60973}
            If Not String.IsNullOrEmpty(r.GetString(id)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Die Hauptfunktion des Geräts von <paramref name="f"/>.</summary>
    Public Function MainFunctionOf(f As EdbRecord) As EdbRecord
        If f Is Nothing Then Return Nothing
        ' A record whose 60189 is 1 is returned directly, without building the device group.
        If f.GetInt(60189, 0) = 1 Then Return f
        ' The search order is f first, then its siblings. The first record with 60189 = 1 wins.
        ' Otherwise the first with 60195 = 2 that has articles wins, then the first with 60195 =
        ' 2, and finally f itself. Example: f has 60195 = 2 but no articles, and a sibling has
        ' 60195 = 2 with articles, so the sibling is returned.
        Dim parts As List(Of EdbRecord) = OtherParts(f)
        parts.Insert(0, f)
        Dim mainFunction As EdbRecord = parts.FirstOrDefault(Function(x) x.GetInt(60189, 0) = 1)
        If mainFunction IsNot Nothing Then Return mainFunction
        Dim withArticles As EdbRecord = parts.FirstOrDefault(Function(x) x.GetInt(60195, 0) = 2 AndAlso ArticlesOf(x).Count > 0)
        If withArticles IsNot Nothing Then Return withArticles
        Return If(parts.FirstOrDefault(Function(x) x.GetInt(60195, 0) = 2), f)
    End Function

    ''' <summary>Die Artikel des Geräts, ab der Hauptfunktion gesammelt.</summary>
    Public Function DeviceArticles(f As EdbRecord) As List(Of ArticleUse)
        Dim uses As New List(Of ArticleUse)()
        Dim mainFunction As EdbRecord = MainFunctionOf(f)
        If mainFunction Is Nothing Then Return uses
        ' Part numbers are compared case-insensitively. The main function is merged first, so its
        ' articles come first in the result and its quantities are the ones summed.
        Dim indexByPartNumber As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        MergeUses(ArticlesOf(mainFunction), True, indexByPartNumber, uses)
        For Each part As EdbRecord In OtherParts(mainFunction)
            MergeUses(ArticlesOf(part), False, indexByPartNumber, uses)
        Next
        Return uses
    End Function

    ''' <summary>Betriebsmittelkennzeichen mit Funktions- (=) und
    ''' Ortskennzeichen (+).</summary>
    Public Shared Function TagWithStructure(f As EdbRecord) As String
        ' A null or empty device tag yields Nothing. Example: function path "A1", location path
        ' "R2" and tag "-K1" give "=A1+R2-K1". An empty path drops its prefix.
        Dim tag As String = DeviceTag(f)
        If String.IsNullOrEmpty(tag) Then Return Nothing
        Dim func As String = LevelPath(f, 1100)
        Dim loc As String = LevelPath(f, 1200)
        Return If(func.Length > 0, "=" & func, "") & If(loc.Length > 0, "+" & loc, "") & tag
    End Function

    ''' <summary>
    ''' Finds the representative through NormalRepresentation, then returns f's other parts that
    ''' equal f in name and kind and equal the representative in point group and text 60186. The
    ''' representative itself is excluded. The 20400 user key filter applies only when f has one and
    ''' the representative shares it.
    ''' </summary>
    Public Function NormalRepresentations(f As EdbRecord) As List(Of EdbRecord)
        Dim representative As EdbRecord = NormalRepresentation(f)
        If representative Is Nothing Then Return New List(Of EdbRecord)()
        Dim pointGroupName As String = If(PointGroup(representative), "")
        Dim name As String = f.GetString(60185)
        Dim kind As Integer = f.GetInt(61381, 0)
        Dim label As String = If(representative.GetString(60186), "")
        Dim userKey As String = If(f.GetUser(20400, 0), "")
        Dim sameUserKey As Boolean = userKey.Length > 0 AndAlso
            String.Equals(If(representative.GetUser(20400, 0), ""), userKey, StringComparison.OrdinalIgnoreCase)
        Return OtherParts(f).Where(Function(x) MatchesDuplicate(x, representative, name, kind, pointGroupName, label, userKey, sameUserKey)).ToList()
    End Function

    ''' <summary>
    ''' Candidates are siblings with the same name and kind whose 60147 is not in
    ''' NonNormalRepresentations.
    ''' </summary>
    Public Function NormalRepresentation(f As EdbRecord) As EdbRecord
        Dim name As String = f.GetString(60185)
        Dim kind As Integer = f.GetInt(61381, 0)
        Dim pointGroupName As String = If(PointGroup(f), "")
        Dim label As String = f.GetString(60186)
        Dim candidates As List(Of EdbRecord) = OtherParts(f).Where(Function(x) MatchesBasicCriteria(x, name, kind, pointGroupName, label)).ToList()
        Dim userKey As String = f.GetUser(20400, 0)
        ' A non-empty user key narrows the candidates only if at least one shares it. Otherwise
        ' all candidates are kept.
        If Not String.IsNullOrEmpty(userKey) Then
            Dim withUser As List(Of EdbRecord) = candidates.Where(Function(x) HasUser(x, userKey)).ToList()
            If withUser.Count > 0 Then candidates = withUser
        End If
        ' If f has no point group, the first candidate without a point group is chosen. Otherwise
        ' a candidate in the same point group is preferred, and the next choice is one without a
        ' point group whose text equals f's label.
        If pointGroupName.Length = 0 Then
            Return candidates.FirstOrDefault(Function(x) String.IsNullOrEmpty(PointGroup(x)))
        End If
        Dim withPointGroup As EdbRecord = candidates.FirstOrDefault(Function(x) HasPointGroup(x, pointGroupName))
        If withPointGroup IsNot Nothing Then Return withPointGroup
        Return candidates.FirstOrDefault(Function(x) HasNoPointGroupMatchingText(x, pointGroupName, label))
    End Function

    Public Function OverviewRepresentation(f As EdbRecord) As EdbRecord
        Dim taken As Boolean
        ' Same as the two-argument overload, with the taken flag discarded.
        Return OverviewRepresentation(f, taken)
    End Function

    ''' <summary>
    ''' Step 1: a same-name, same-kind sibling sharing f's non-empty 20400 key is returned at once.
    ''' Step 2: filter by 20406 and text 60186, where an empty value on f matches anything. Step 3:
    ''' drop candidates whose user key is shared by another sibling.
    ''' </summary>
    Public Function OverviewRepresentation(f As EdbRecord, ByRef taken As Boolean) As EdbRecord
        taken = False
        Dim name As String = f.GetString(60185)
        Dim kind As Integer = f.GetInt(61381, 0)
        Dim userKey As String = f.GetUser(20400, 0)
        Dim candidates As List(Of EdbRecord) = OtherParts(f).Where(Function(x) IsMatchingPartType(x, name, kind)).ToList()
        Dim sameUser As EdbRecord = candidates.FirstOrDefault(Function(x) HasSameUserAs(x, userKey))
        If sameUser IsNot Nothing Then Return sameUser
        Dim secondaryUserKey As String = If(f.GetUser(20406, 0), "")
        Dim label As String = If(f.GetString(60186), "")
        Dim matches As List(Of EdbRecord) = candidates.Where(Function(x) HasMatchingTag(x, secondaryUserKey, label)).ToList()
        Dim siblings As List(Of EdbRecord) = OtherParts(f)
        Dim count As Integer = matches.Count
        matches = matches.Where(Function(x) IsUnclaimed(x, siblings, f)).ToList()
        ' taken is True when exactly one sibling matched but another sibling claims it. Example:
        ' one match M, and sibling S has M's user key, so the result is Nothing and taken is True.
        taken = (count = 1 AndAlso matches.Count = 0)
        ' A result is returned only if exactly one candidate is left. Two or more unclaimed
        ' candidates give Nothing.
        Return If(matches.Count = 1, matches(0), Nothing)
    End Function

    ''' <summary>
    ''' Records with equal keys are treated as the same item by SecondRepresentationNormal.
    ''' String.Join turns null parts into empty text, and a missing reference adds an empty segment,
    ''' so the number of "|" separators stays fixed.
    ''' </summary>
    Private Shared Function RepresentationKey(f As EdbRecord) As String
        Dim funcRef As EdbRef? = f.GetRef(60982)
        Dim locRef As EdbRef? = f.GetRef(60984)
        Return String.Join("|", New String() {
            f.GetString(60972),
            f.GetString(60973),
            f.GetUser(20017, 0),
            f.GetUser(20018, 0),
            f.GetUser(20019, 0),
            f.GetInt(61381, 0).ToString(CultureInfo.InvariantCulture),
            If(funcRef.HasValue, funcRef.Value.Key.ToString(CultureInfo.InvariantCulture), ""),
            If(locRef.HasValue, locRef.Value.Key.ToString(CultureInfo.InvariantCulture), "")})
    End Function

    Public Function SecondRepresentationNormal(f As EdbRecord) As EdbRecord
        ' Only records with 60147 = 254 and a non-empty 60972 have a second-representation
        ' counterpart.
        If f Is Nothing OrElse f.GetInt(60147, 0) <> 254 Then Return Nothing
        If String.IsNullOrEmpty(f.GetString(60972)) Then Return Nothing
        If _normalByKey Is Nothing Then
            _normalByKey = New Dictionary(Of String, EdbRecord)()
            ' Maps each page's OwnerKey to its position in Pages. ToDictionary throws if two pages
            ' share an OwnerKey.
            Dim sheetIndex As Dictionary(Of Long, Integer) = Pages _
                .Select(Function(pg As Sheet, i As Integer) (pg.OwnerKey, i)) _
                .ToDictionary(Function(t) t.Item1, Function(t) t.Item2)
            Dim bestIndex As New Dictionary(Of String, Integer)()
            For Each g As EdbRecord In Main.Records("Function")
                ' Records with 60147 of 254, 253 or 7 are never chosen. Neither are records with
                ' an empty 60972 or records not on a page.
                If Not {254, 253, 7}.Contains(g.GetInt(60147, 0)) AndAlso Not String.IsNullOrEmpty(g.GetString(60972)) Then
                    Dim page As Sheet = PageOf(g)
                    If page IsNot Nothing Then
                        Dim key As String = RepresentationKey(g)
                        Dim index As Integer = sheetIndex(page.OwnerKey)
                        Dim known As Integer
                        ' For each key the record on the earliest page wins. The comparison is
                        ' strict, so on the same page the first record in Main.Records order
                        ' stays.
                        If Not bestIndex.TryGetValue(key, known) OrElse index < known Then
                            bestIndex(key) = index
                            _normalByKey(key) = g
                        End If
                    End If
                End If
            Next
        End If
        Dim normal As EdbRecord = Nothing
        _normalByKey.TryGetValue(RepresentationKey(f), normal)
        Return normal
    End Function

    ''' <summary>Funktions- und Ortskennzeichen, soweit sie von
    ''' <paramref name="relativeTo"/> abweichen.</summary>
    Public Shared Function StructurePrefix(f As EdbRecord, relativeTo As EdbRecord) As String
        ' A "=" or "+" part is added only when it is non-empty and differs from relativeTo's.
        ' Example: f at =A1+R2 relative to =A1+R3 gives "+R2". Identical structure gives an empty
        ' string.
        Dim func As String = LevelPath(f, 1100)
        Dim loc As String = LevelPath(f, 1200)
        Dim sb As New StringBuilder()
        If func <> LevelPath(relativeTo, 1100) AndAlso func.Length > 0 Then
            sb.Append("="c).Append(func)
        End If
        If loc <> LevelPath(relativeTo, 1200) AndAlso loc.Length > 0 Then
            sb.Append("+"c).Append(loc)
        End If
        Return sb.ToString()
    End Function

    ''' <summary>Die Seite, auf der der Datensatz liegt.</summary>
    Public Function PageOf(r As EdbRecord) As Sheet
        If _pageByKey Is Nothing Then
            ' Built once from Pages. ToDictionary throws if two pages share an OwnerKey.
            _pageByKey = Pages.ToDictionary(Function(p) p.OwnerKey)
        End If
        Dim ownerRef As EdbRef? = r.GetRef(PID_OWNER_SHEET)
        ' A record without an owner reference, or with a null one, has no page. An owner key not
        ' among Pages also yields Nothing.
        If Not ownerRef.HasValue OrElse ownerRef.Value.IsNull Then Return Nothing
        Dim page As Sheet = Nothing
        _pageByKey.TryGetValue(ownerRef.Value.Key, page)
        Return page
    End Function

    ''' <summary>Strukturkennzeichen-Art → Name der Ebene.</summary>
    Public Function IdentifierParts(r As EdbPropertySet) As Dictionary(Of Integer, String)
        Dim parts As New Dictionary(Of Integer, String)()
        ' The references are read in this order, and the first reference of each kind keeps its
        ' name. Locations are looked up by the reference's Id, not its Key.
        For Each id As Integer In {60980, 60982, 60988, 60984, 60986}
            Dim ref As EdbRef? = r.GetRef(id)
            If ref.HasValue Then
                If Not ref.Value.IsNull Then
                    Dim location As EdbRecord = Nothing
                    If _locations.TryGetValue(ref.Value.Id, location) Then
                        Dim kind As Integer = location.GetInt(60081, 0)
                        ' The kind is rounded down to whole hundreds, e.g. 1105 becomes 1100,
                        ' which matches the values PrefixOf expects.
                        kind = kind - kind Mod 100
                        If Not parts.ContainsKey(kind) Then
                            parts(kind) = LevelName(location, 0)
                        End If
                    End If
                End If
            End If
        Next
        Return parts
    End Function

    Private Shared Function PrefixOf(kind As Integer) As String
        ' Kinds not listed here get an empty prefix.
        Select Case kind
            Case 1000
                Return "=="
            Case 1100
                Return "="
            Case 1300
                Return "++"
            Case 1200
                Return "+"
            Case 1500
                Return "&"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>True for every part of the device except f itself.</summary>
    Private Shared Function IsNotRecord(x As EdbRecord, f As EdbRecord) As Boolean
        ' The check compares references, so a different object with the same data still counts as
        ' another part.
        Return x IsNot f
    End Function

    ''' <summary>
    ''' Adds the article uses of one part to uses, one entry per part number. The main function's
    ''' quantities add up; another part only adds part numbers not seen yet.
    ''' </summary>
    Private Shared Sub MergeUses(source As List(Of ArticleUse), isMain As Boolean, indexByPartNumber As Dictionary(Of String, Integer), uses As List(Of ArticleUse))
        For Each use As ArticleUse In source
            If String.IsNullOrEmpty(use.PartNumber) Then Continue For
            Dim index As Integer
            If indexByPartNumber.TryGetValue(use.PartNumber, index) Then
                If isMain Then
                    ' The entry is read, changed and written back, so the sum reaches the list
                    ' even if ArticleUse is a value type. A non-main part never changes a
                    ' quantity, and entries with an empty part number are skipped entirely.
                    Dim known As ArticleUse = uses(index)
                    known.Quantity += use.Quantity
                    uses(index) = known
                End If
            Else
                indexByPartNumber(use.PartNumber) = uses.Count
                uses.Add(use)
            End If
        Next
    End Sub

    ''' <summary>Same name (60185) and kind (61381) as f, and a normal representation.</summary>
    Private Shared Function MatchesBasicCriteria(x As EdbRecord, name As String, kind As Integer, pointGroupName As String, label As String) As Boolean
        Return IsMatchingPartType(x, name, kind) AndAlso Not NonNormalRepresentations.Contains(x.GetInt(60147, 0))
    End Function

    ''' <summary>Another part standing for the same function as the normal representation.</summary>
    Private Function MatchesDuplicate(x As EdbRecord, representative As EdbRecord, name As String, kind As Integer, pointGroupName As String, label As String, userKey As String, sameUserKey As Boolean) As Boolean
        ' Point group and text are compared case-insensitively, with null treated as empty. The
        ' user key is checked only when sameUserKey is set.
        If x Is representative OrElse Not IsMatchingPartType(x, name, kind) Then Return False
        If Not String.Equals(If(PointGroup(x), ""), pointGroupName, StringComparison.OrdinalIgnoreCase) Then Return False
        If Not String.Equals(If(x.GetString(60186), ""), label, StringComparison.OrdinalIgnoreCase) Then Return False
        Return Not sameUserKey OrElse HasUser(x, userKey)
    End Function

    Private Shared Function HasUser(x As EdbRecord, userKey As String) As Boolean
        ' The comparison is case-insensitive, and null on both sides counts as equal.
        ' HasSameUserAs excludes an empty key before this is called.
        Return String.Equals(x.GetUser(20400, 0), userKey, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function HasPointGroup(x As EdbRecord, pointGroupName As String) As Boolean
        Return String.Equals(PointGroup(x), pointGroupName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>A part without a point group whose text (60186) is the label.</summary>
    Private Function HasNoPointGroupMatchingText(x As EdbRecord, pointGroupName As String, label As String) As Boolean
        Return String.IsNullOrEmpty(PointGroup(x)) AndAlso String.Equals(x.GetString(60186), label, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsMatchingPartType(x As EdbRecord, name As String, kind As Integer) As Boolean
        ' Name is compared case-insensitively, and kind must match exactly.
        Return String.Equals(x.GetString(60185), name, StringComparison.OrdinalIgnoreCase) AndAlso x.GetInt(61381, 0) = kind
    End Function

    Private Shared Function HasSameUserAs(x As EdbRecord, userKey As String) As Boolean
        Return Not String.IsNullOrEmpty(userKey) AndAlso HasUser(x, userKey)
    End Function

    ''' <summary>The point group (20406) and the text (60186) agree where they are given.</summary>
    Private Shared Function HasMatchingTag(x As EdbRecord, secondaryUserKey As String, label As String) As Boolean
        ' If f has neither value, every candidate passes.
        Return (secondaryUserKey.Length = 0 OrElse String.Equals(x.GetUser(20406, 0), secondaryUserKey, StringComparison.OrdinalIgnoreCase)) AndAlso
            (label.Length = 0 OrElse String.Equals(x.GetString(60186), label, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>x is not already claimed by another sibling through the same user key (20400).</summary>
    Private Shared Function IsUnclaimed(x As EdbRecord, siblings As List(Of EdbRecord), f As EdbRecord) As Boolean
        ' HasSameUserAs requires the sibling's own key to be non-empty, so siblings without a
        ' 20400 value never claim anything.
        Return Not siblings.Any(Function(s) s IsNot f AndAlso s IsNot x AndAlso HasSameUserAs(x, s.GetUser(20400, 0)))
    End Function

    ''' <summary>Another part of the device that is placed on a page.</summary>
    Private Function IsPagedMember(part As EdbRecord, f As EdbRecord) As Boolean
        Return part IsNot f AndAlso PageOf(part) IsNot Nothing
    End Function

#End Region

End Class

End Namespace
