' Resolves template symbols, project property values and the article uses of function records,
' then turns those articles into contact templates for a function. DefaultTemplateSymbol builds a
' cache on first call: the most frequent symbol string per definition and kind, taken from the
' kind-99 sub-objects of all articles. ArticlesOf and HasStaleArticles share an index of article
' references keyed by function id, which is also built on first use. ContactTemplates expands a
' function's article uses, plus those of its siblings in the same sub-device, into
' FunctionTemplate entries. UntemplatedContacts then adds entries for sibling parts that no
' template absorbed. Once filled, neither cache is rebuilt in this code.
Imports GalriLia.Edb

Namespace Model

    Partial Public Class EplanProject
        Implements IDisposable

#Region "Symboltemplates"

        ''' <summary>
        ''' Resolution order: fixed strings for definitions 201 to 203 with kind 0 or 2, then the
        ''' cached exact (def, kind) symbol, then a fixed string for 201 with kind 3, then the
        ''' cached wildcard for the definition, then a fixed string per definition. Anything else
        ''' returns Nothing.
        ''' </summary>
        Private Function DefaultTemplateSymbol(def As Integer, kind As Integer) As String
            If _templateSymbols Is Nothing Then
                Dim counts As New Dictionary(Of Long, Dictionary(Of String, Integer))
                Dim add =
                    Sub(key As Long, sym As String)
                        If Not counts.ContainsKey(key) Then counts(key) = New Dictionary(Of String, Integer)
                        ' Counts how often each symbol string appears under one key. The count
                        ' starts at 1 the first time a symbol is seen.
                        counts(key)(sym) = If(counts(key).ContainsKey(sym), counts(key)(sym) + 1, 1)
                    End Sub
                For Each f In Articles()
                    For Each so In f.SubObjects
                        If so.Kind <> 99 Then Continue For
                        Dim sym = so.GetUser(21001, 0)
                        If String.IsNullOrEmpty(sym) Then Continue For
                        Dim d = so.GetInt(61381, -1)
                        add(TemplateKey(d, so.GetInt(61383, -1)), sym)
                        add(TemplateKey(d, -2), sym)
                    Next
                Next
                _templateSymbols = New Dictionary(Of Long, String)
                For Each kv In counts
                    Dim best As String = Nothing, sc = 0
                    For Each v In kv.Value
                        ' The comparison is strictly greater, so on a tie the symbol enumerated
                        ' first stays the winner.
                        If v.Value > sc Then best = v.Key : sc = v.Value
                    Next
                    If best IsNot Nothing Then
                        Dim pts = best.Split(";"c)
                        ' Only a winner with at least four fields is changed: its fourth (variant)
                        ' field is reset, so "a;b;5;3" is stored as "a;b;5;0".
                        If pts.Length >= 4 Then pts(3) = "0" : best = String.Join(";", pts)
                    End If
                    _templateSymbols(kv.Key) = best
                Next
            End If

            Dim s As String = Nothing
            ' These early returns come before any cache lookup, so article data can never override
            ' the symbols for 201 to 203 with kind 0 or 2.
            If ((def = 201 OrElse def = 202) AndAlso (kind = 0 OrElse kind = 2)) Then Return If(def = 201, "IEC_symbol;1;1;0", "IEC_symbol;1;2;0")
            If def = 203 AndAlso (kind = 0 OrElse kind = 2) Then Return "IEC_symbol;1;1011;0"
            If _templateSymbols.TryGetValue(TemplateKey(def, kind), s) Then Return s
            If def = 201 AndAlso kind = 3 Then Return "IEC_symbol;1;0;0"
            If _templateSymbols.TryGetValue(TemplateKey(def, -2), s) Then Return s
            Select Case def
                Case 201 : Return "IEC_symbol;1;1;0"
                Case 202 : Return "IEC_symbol;1;2;0"
                Case 203 : Return "IEC_symbol;1;1011;0"
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Packs definition and kind into one key, for example def 201 and kind 3 give
        ''' 201*100000+13 = 20100013. Kind -1 gives 20100009 and the wildcard kind -2 gives
        ''' 20100008, so they stay distinct.
        ''' </summary>
        Private Shared Function TemplateKey(def As Integer, kind As Integer) As Long
            Return def * 100000L + (kind + 10)
        End Function
#End Region

#Region "ProjectInfo"

        ''' <summary>
        ''' Lookup order is sheet record, then project record, then _projectInfoValues, and the
        ''' first non-Nothing value wins. Property 10000 at index 0 always yields ProjectName.
        ''' </summary>
        Public Function ResolveProperty(pid As Integer, index As Integer, sheet As Sheet,
                Optional onPage As Boolean = False) As String
            If pid = 10000 AndAlso index = 0 Then Return ProjectName

            Dim v As String = Nothing
            If sheet IsNot Nothing Then v = sheet.Record.GetUser(pid, index)
            ' On a page, a sheet-level value that is not a real-number property is returned
            ' through PageText and skips Text.
            If v IsNot Nothing AndAlso onPage AndAlso Not _realProps.Contains(pid) Then Return PageText(v)
            If v Is Nothing AndAlso ProjectRecord IsNot Nothing Then v = ProjectRecord.GetUser(pid, index)
            If v Is Nothing AndAlso _projectInfoValues.ContainsKey((pid, index)) Then v = _projectInfoValues((pid, index))
            If v Is Nothing Then Return Nothing

            If _realProps.Contains(pid) Then
                Dim d As Double
                ' Commas become dots before an invariant parse, so "3,5" parses as 3.5 and is
                ' formatted with two decimals in the project culture. If the parse fails, the raw
                ' value falls through to Text.
                If Double.TryParse(v.Replace(","c, "."c), Globalization.NumberStyles.Float,
                    Globalization.CultureInfo.InvariantCulture, d) Then Return d.ToString("0.00", ProjectCulture())
            End If

            Return Text(v)
        End Function

#End Region

#Region "Hauptprojekt"

        ' Symbolposition des Elements.

#End Region

#Region "Artikel"
        ''' <summary>Artikel einer Funktion: aus den Artikelverwendungen,
        ''' sonst aus den Artikeleinträgen des Datensatzes.</summary>
        Public Function ArticlesOf(f As EdbRecord) As List(Of ArticleUse)
            EnsureArticleRefIndex()
            Dim list As New List(Of ArticleUse)
            ' Stale functions get an empty list rather than their outdated record entries.
            If HasStaleArticles(f) Then Return list
            Dim refs As List(Of EdbRecord) = Nothing
            If _articleRefsByFunction.TryGetValue(f.Id, refs) Then
                ' Sorts by position (61272). References without a position sort last through
                ' Integer.MaxValue, and the original index keeps equal positions in input order.
                For Each u In refs.Select(Function(r, i) (r, i)) _
                        .OrderBy(Function(x) x.Item1.GetInt(61272, Integer.MaxValue)) _
                        .ThenBy(Function(x) x.Item2) _
                        .Select(Function(x) x.Item1)
                    ' Quantity is forced to at least 1. A missing position sorts last above but is
                    ' stored as 0.
                    list.Add(New ArticleUse With {
                        .PartNumber = u.GetString(61273), .Quantity = Math.Max(1, u.GetInt(61275, 1)),
                        .Position = u.GetInt(61272, 0), .ArticleVariant = u.GetString(61274)})
                Next
            Else
                ' Fallback without references: record entries 1 to 50 of 20100, with empty slots
                ' skipped, each with quantity 1 and its variant from 20102.
                For i = 1 To 50
                    Dim partNumber = f.GetUser(20100, i)
                    If Not String.IsNullOrEmpty(partNumber) Then
                        list.Add(New ArticleUse With {
                            .PartNumber = partNumber, .Quantity = 1, .Position = i, .ArticleVariant = f.GetUser(20102, i)})
                    End If
                Next
            End If
            Return list
        End Function

        ''' <summary>Nicht markierte Funktionen (Bit 0), deren Artikel nur als
        ''' Einträge am Datensatz stehen, während ein anderes Teil
        ''' Artikelverwendungen trägt, gelten als veraltet.</summary>
        Public Function HasStaleArticles(f As EdbRecord) As Boolean
            ' Functions with bit 0 of 60189 set are never stale.
            If f Is Nothing OrElse (f.GetInt(60189, 0) And 1) <> 0 Then Return False
            EnsureArticleRefIndex()
            ' Not stale when no article references exist at all, when the function has its own
            ' references, or when all record entries 1 to 50 are empty (Range(2, 49) covers 2 to
            ' 50).
            If _articleRefsByFunction.Count = 0 OrElse _articleRefsByFunction.ContainsKey(f.Id) _
                    OrElse (String.IsNullOrEmpty(f.GetUser(20100, 1)) _
                        AndAlso Not Enumerable.Range(2, 49).Any(Function(i) Not String.IsNullOrEmpty(f.GetUser(20100, i)))) _
                Then Return False
            ' Stale only if another part of the same device carries article references.
            Return OtherParts(f).Any(Function(x) _articleRefsByFunction.ContainsKey(x.Id))
        End Function

        ''' <summary>
        ''' Built once. References lacking a non-null function reference (61271) or a part number
        ''' are left out, so ArticlesOf never sees an empty part number from this index.
        ''' </summary>
        Private Sub EnsureArticleRefIndex()
            If _articleRefsByFunction IsNot Nothing Then Return
            _articleRefsByFunction = New Dictionary(Of Integer, List(Of EdbRecord))
            For Each u In ArticleRefs()
                Dim fr = u.GetRef(61271)
                If Not fr.HasValue OrElse fr.Value.IsNull Then Continue For
                If String.IsNullOrEmpty(u.GetString(61273)) Then Continue For
                Dim l As List(Of EdbRecord) = Nothing
                If Not _articleRefsByFunction.TryGetValue(fr.Value.Id, l) Then
                    l = New List(Of EdbRecord)
                    _articleRefsByFunction(fr.Value.Id) = l
                End If
                l.Add(u)
            Next
        End Sub

#End Region

#Region "Function Template"
        ''' <summary>ZW1-parser Classes.ReadTabContacts(): die Template-Kontakte einer
        ''' Betriebsmittel-Funktion im Kopfgerät, einschließlich der
        ''' Geschwister-Teile eines Subgeräts.</summary>
        Public Function ContactTemplates(f As EdbRecord, Optional includeSymbolZero As Boolean = False) As List(Of FunctionTemplate)

            Dim templates As New List(Of FunctionTemplate)
            ' baseDef and baseSym identify the function's own contact, which is skipped once
            ' further down.
            Dim baseDef = f.GetInt(61381, -1), baseSym = f.GetInt(61262, 0)
            Dim baseWritten = False

            ' Die von den Geschwister-Teilen belegten Artikel gehören zur
            ' Funktion: Ihre MAT-Kontakte werden wie eigene MATs behandelt.
            Dim articles = ArticlesOf(f)
            ' Part numbers compare case-insensitively. A sibling's article already listed is not
            ' added again, and the first occurrence wins.
            Dim covered As HashSet(Of String) = New HashSet(Of String)(articles.Select(Function(u) u.PartNumber), StringComparer.OrdinalIgnoreCase)
            For Each x In OtherParts(f)
                ' Only siblings in the same sub-device count, and parts whose 60147 value is 248
                ' are excluded.
                If Not SameSubDevice(x, f) OrElse x.GetInt(60147, 0) = 248 Then Continue For
                For Each u In ArticlesOf(x)
                    If covered.Add(u.PartNumber) Then articles.Add(u)
                Next
            Next

            For Each use In articles
                Dim art = ArticleWithTemplates(use.PartNumber, use.ArticleVariant)
                If art Is Nothing Then Continue For
                ' Each unit repeats all template sub-objects, capped at 20. A quantity of 3 emits
                ' the templates three times, apart from the single skip of the base contact.
                For n = 1 To Math.Min(use.Quantity, 20)
                    For Each s In art.SubObjects
                        If s.Kind <> 99 Then Continue For

                        Dim def = s.GetInt(61381, -1)
                        ' Teiletemplates (100-199) liegen im Seitenpool.
                        ' Definition 1300 (VariantForm, Kind 99): Tafelmodul-Form,
                        ' wird nicht übernommen.
                        If def >= 100 AndAlso def < 200 OrElse def >= 1300 AndAlso def < 1400 Then Continue For
                        Dim tplSymbol As String = s.GetUser(21001, 0)
                        ' With no symbol of its own, the cached default for this definition and
                        ' kind is used.
                        If String.IsNullOrEmpty(tplSymbol) Then tplSymbol = DefaultTemplateSymbol(def, s.GetInt(61383, -1))
                        If String.IsNullOrEmpty(tplSymbol) Then Continue For

                        Dim pts = tplSymbol.Split(";"c)
                        ' Field 1 names the symbol library and field 2 holds the symbol number.
                        If pts.Length < 3 Then Continue For
                        ' Symbol-/Variantnummern aus den Stammdaten suchen,
                        ' die HotTip des Template-Symbols auflösen.
                        Dim [lib] = SymbolLibraries.FindIndex(Function(b) b.Name = pts(1))
                        Dim n_Sym As Integer
                        ' SymbolMissing is set only when the sub-object had its own symbol, the
                        ' number parsed, the library was found, and that symbol has no variants.
                        ' It uses the original fields even if they are replaced below.
                        Dim stamm = Not String.IsNullOrEmpty(s.GetUser(21001, 0)) _
                            AndAlso Integer.TryParse(pts(2), n_Sym) _
                            AndAlso [lib] >= 0 AndAlso SymbolVariantNumbers([lib], n_Sym).Count = 0
                        Dim n_Var As Integer
                        If Not String.IsNullOrEmpty(s.GetUser(21001, 0)) _
                                AndAlso Integer.TryParse(pts(2), n_Sym) Then
                            ' An own symbol whose library is unknown or has no variants is
                            ' replaced by the default symbol, but only when that default has at
                            ' least three fields.
                            If [lib] < 0 OrElse SymbolVariantNumbers([lib], n_Sym).Count = 0 Then
                                Dim fallback = DefaultTemplateSymbol(def, s.GetInt(61383, -1))
                                If Not String.IsNullOrEmpty(fallback) Then
                                    Dim fp = fallback.Split(";"c)
                                    If fp.Length >= 3 Then pts = fp : [lib] = SymbolLibraries.FindIndex(Function(b) b.Name = fp(1))
                                End If
                            End If
                        End If
                        Dim n_N As Integer
                        ' Skips entries with an unknown library or a symbol that is non-numeric or
                        ' negative. Symbol 0 is skipped unless includeSymbolZero is set.
                        If [lib] < 0 OrElse Not Integer.TryParse(pts(2), n_N) OrElse n_N < 0 OrElse (n_N = 0 AndAlso Not includeSymbolZero) Then Continue For
                        ' A missing or non-numeric variant field means variant 0.
                        If pts.Length < 4 OrElse Not Integer.TryParse(pts(3), n_Var) Then n_Var = 0

                        ' Geschwister teilen sich eine Funktionsnummer.
                        Dim sibling = baseDef >= 500 AndAlso baseDef < UndrawnStep AndAlso def \ 100 = baseDef \ 100
                        ' The first template matching the function itself is dropped, only once
                        ' across all articles and quantities. Without a definition, the match is
                        ' by symbol number.
                        If Not baseWritten Then
                            If (baseDef >= 0 AndAlso (def = baseDef OrElse sibling)) _
                                    OrElse (baseDef < 0 AndAlso n_N = baseSym) Then
                                baseWritten = True
                                Continue For
                            End If
                        End If
                        ' Unnummerierte Sub-Geschwister ohne Eigen-Symbol
                        ' zeichnen ihr Kontaktbild nur an der Funktion des
                        ' Kopfgeräts (Eigen-Symbol: Geber, eigene Funktion).
                        If sibling AndAlso baseDef >= 500 AndAlso baseDef < 600 Then Continue For

                        ' Betriebsmittelname: Bezeichnungen und Beschreibungen
                        ' des Template-Kontakts.
                        Dim ft As New FunctionTemplate With {
                                .Definition = def, .LibIndex = [lib], .Symbol = n_N, .VariantNo = n_Var, .SymbolMissing = stamm}
                        ' Reads up to 32 designations and stops at the first missing one.
                        ' Descriptions stay parallel, with "" when absent.
                        For i = 1 To 32
                            Dim desig = s.GetUser(21000, i)
                            If desig Is Nothing Then Exit For
                            ft.Designations.Add(desig)
                            ft.Descriptions.Add(If(s.GetUser(21007, i), ""))
                        Next
                        templates.Add(ft)
                    Next

                Next
            Next
            Return templates
        End Function

        ''' <summary>
        ''' Sort key: empty first, then numeric designations by value, then all others by text. So
        ''' "9" comes before "10", and "A1" comes after every number.
        ''' </summary>
        Private Shared Function DesignationOrder(d As String) As (Integer, Double, String)
            If String.IsNullOrEmpty(d) Then Return (0, 0.0, "")
            Dim v As Double
            If Double.TryParse(d, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
                Return (1, v, d)
            End If
            Return (2, 0.0, d)
        End Function

        ''' <summary>ZW1-parser Classes.ReadTabContacts(): nicht als BM-Teil
        ''' verwendete Geber einer Kontakt-Funktion (HotTip 's').</summary>
        Public Function UntemplatedContacts(f As EdbRecord, templates As List(Of FunctionTemplate)) As List(Of FunctionTemplate)
            Dim list As New List(Of FunctionTemplate)
            ' Holds templates already matched to a part, so each template absorbs at most one
            ' part.
            Dim found As New HashSet(Of FunctionTemplate)

            ' Ordered by designation, then page index, then symbol X ascending, then Y descending.
            Dim others = OtherParts(f).Where(Function(x) SameSubDevice(x, f)).OrderBy(Function(x) DesignationOrder(x.GetStrings(60185).FirstOrDefault())) _
            .ThenBy(Function(x) Pages.IndexOf(PageOf(x))).ThenBy(Function(x) x.GetPointOrZero(PID_SYMBOL_POSITION).X) _
            .ThenByDescending(Function(x) x.GetPointOrZero(PID_SYMBOL_POSITION).Y).ToList()
            Dim placed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each x In others
                ' Parts with 60147 = 254 record a key "definition|first designation", for example
                ' "512|K1". Any other part with the same key is skipped below.
                If x.GetInt(60147, 0) = 254 Then placed.Add(CStr(x.GetInt(61381, 0)) & "|" & x.GetStrings(60185).FirstOrDefault())
            Next
            For Each x In others
                With x
                    Dim names = .GetStrings(60185)
                    Dim name = If(names.Count > 0, names(0), Nothing)
                    Dim d = .GetInt(61381, 0)
                    If .GetInt(60147, 0) = 254 _
                        OrElse placed.Contains(CStr(d) & "|" & name) Then Continue For

                    ' Ein eigener Template-Satz verdrängt ein gleich
                    ' bezeichnetes Parent-Template; dieses darf keine zweite
                    ' Acht hinzufügen.
                    Dim tpl = templates.FirstOrDefault(Function(ft) ft.Definition = d AndAlso Not found.Contains(ft) AndAlso ft.Designations.Contains(x.GetStrings(60185).FirstOrDefault()))
                    If tpl IsNot Nothing Then found.Add(tpl) : Continue For
                    ' Parts without a symbol number (61262) produce no entry.
                    If Not .Has(61262) Then Continue For

                    ' Library comes from 61261 and symbol from 61262, and variant is always 0.
                    ' Descriptions are not filled here.
                    Dim acht As New FunctionTemplate With {
                            .Definition = d, .LibIndex = x.GetInt(61261, 0),
                            .Symbol = x.GetInt(61262, 0), .VariantNo = 0}
                    For Each desig In names
                        acht.Designations.Add(desig)
                        ' Designations are capped at 32, and parts with none are dropped.
                        If acht.Designations.Count >= 32 Then Exit For
                    Next
                    If acht.Designations.Count <> 0 Then list.Add(acht)
                End With
            Next
            Return list
        End Function

#End Region

    End Class

End Namespace
