' Resolves a numeric property id, an index and an optional selector to display text for one
' record, returning Nothing when no text results. ResolveFunctionProperty is a long chain of cases
' tested in order: fixed ids first, then selector-driven lookups into articles, structure levels,
' carrier connections, media, pipe classes and components, then fallbacks that apply only when the
' record's own stored value is empty, and finally the stored value passed through PageText.
' Because every branch returns early, the order of the checks decides which rule wins when several
' match. FormatDefinedText renders a format string with bracket elements and is reached from the
' 20201 case.
Imports System.Text
Imports System.Text.RegularExpressions
Imports GalriLia.Edb

Namespace Model

    Partial Public Class EplanProject

        ' User-defined formulas, keyed by property id.

        ''' <summary>Resolves an EPLAN numeric property to display text for the given item.</summary>
        Public Function ResolveFunctionProperty(pid As Integer, index As Integer, f As EdbRecord, Optional selector As Integer = 0) As String
            ' The first few ids return before any stored user value is read, so a value the user
            ' stored under these ids has no effect here.
            If pid = 20010 Then ' Tag
                Return DeviceTag(f)
            End If
            If pid = 19022 Then ' Page name
                Return PageOf(f)?.Name
            End If
            If pid = 20003 Then ' Same as the tag, but without the leading '-'
                Dim tag = DeviceTag(f)
                ' Example: "-K1" gives "K1", "K1" stays "K1", and a Nothing tag stays Nothing.
                Return If(tag IsNot Nothing AndAlso tag.StartsWith("-", StringComparison.Ordinal), tag.Substring(1), tag)
            End If
            ' The three strings are joined, and a non-empty fourth is appended after a dot, so
            ' "A","B","" with "X" gives "AB.X". An all-empty result becomes Nothing.
            If pid = 20008 Then
                Dim name = f.GetString(60971) & f.GetString(60972) & f.GetString(60973)
                Dim site = f.GetString(60974)
                If Not String.IsNullOrEmpty(site) Then
                    name = name & "." & site
                End If
                Return If(name.Length = 0, Nothing, name)
            End If
            If pid = 20038 Then
                Return FirstString(f, 60185)
            End If

            ' This runs only when no user value is stored at the index; otherwise control falls
            ' through to later cases. An index of 0 or below counts as 1, articles come from the
            ' record or else from its main function, and 20200 reads article property 22002 while
            ' 20919 reads 22003.
            If pid = 20200 OrElse pid = 20919 Then
                If String.IsNullOrEmpty(f.GetUser(pid, Math.Max(index, 1))) Then
                    Dim articles = ArticlesOf(f)
                    If articles.Count = 0 Then
                        articles = ArticlesOf(MainFunctionOf(f))
                    End If
                    Dim n = Math.Max(index, 1)
                    If n > articles.Count Then
                        Return Nothing
                    End If
                    Dim value = ArticleValue(articles(n - 1).PartNumber, If(pid = 20200, 22002, 22003))
                    Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
                End If
            End If

            ' Article selectors read the pid straight from the n-th article, with no stored-value
            ' check. When that is empty, 22222 and 22908 fall back to the manufacturer name, and
            ' 22223 falls back to a company looked up by the article's 22008 value.
            If selector = 20191 OrElse selector = 20192 OrElse selector = 20193 Then
                Dim articles = ArticlesOf(f)
                If articles.Count = 0 Then
                    articles = ArticlesOf(MainFunctionOf(f))
                End If
                Dim n = Math.Max(index, 1)
                If n > articles.Count Then
                    Return Nothing
                End If
                Dim value = ArticleValue(articles(n - 1).PartNumber, pid)
                If String.IsNullOrEmpty(value) Then
                    If pid = 22222 OrElse pid = 22908 Then
                        value = ManufacturerName(articles(n - 1).PartNumber)
                    End If
                End If
                If String.IsNullOrEmpty(value) AndAlso pid = 22223 Then
                    value = CompanyName(ArticleValue(articles(n - 1).PartNumber, 22008))
                End If
                ' For 22007 the fallback is the part number up to its first dot: "ABC.123" gives
                ' "ABC". A leading dot or no dot leaves the value empty, and the If(partNumber,
                ' "") keeps IndexOf off a null part number.
                If String.IsNullOrEmpty(value) AndAlso pid = 22007 AndAlso HasArticle(articles(n - 1).PartNumber) Then
                    Dim partNumber = articles(n - 1).PartNumber
                    Dim dot = If(partNumber, "").IndexOf("."c)
                    If dot > 0 Then
                        value = partNumber.Substring(0, dot)
                    End If
                End If
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            ' Selector 20064 uses DeviceArticleList, with no main-function fallback. A placeholder
            ' article at the index yields Nothing, not the next article.
            If selector = 20064 AndAlso pid = 31117 AndAlso String.IsNullOrEmpty(f.GetUser(pid, Math.Max(index, 1))) Then
                Dim articles = DeviceArticleList(f)
                Dim n = Math.Max(index, 1)
                If n > articles.Count OrElse IsPlaceholderArticle(articles(n - 1).PartNumber) Then
                    Return Nothing
                End If
                Dim value = ArticleValue(articles(n - 1).PartNumber, 22056)
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            If selector = 20064 AndAlso pid >= 20193 AndAlso pid <= 20195 AndAlso String.IsNullOrEmpty(f.GetUser(pid, Math.Max(index, 1))) Then
                Dim articles = DeviceArticleList(f)
                Dim n = Math.Max(index, 1)
                If n > articles.Count OrElse IsPlaceholderArticle(articles(n - 1).PartNumber) Then
                    Return Nothing
                End If
                ' Ids 20193 to 20195 map in step onto 22004 to 22006: 20194 gives 22004 + 1 =
                ' 22005. The result goes through PageText, not Text.
                Dim value = ArticleValue(articles(n - 1).PartNumber, 22004 + (pid - 20193))
                Dim shown = If(String.IsNullOrEmpty(value), Nothing, PageText(value))
                Return If(String.IsNullOrEmpty(shown), Nothing, shown)
            End If

            ' Without a selector, 20193 reads 22004 from the record's or main function's articles.
            ' The 20064 case above has already taken that selector.
            If pid = 20193 AndAlso selector = 0 AndAlso String.IsNullOrEmpty(f.GetUser(20193, Math.Max(index, 1))) Then
                Dim articles = ArticlesOf(f)
                If articles.Count = 0 Then
                    articles = ArticlesOf(MainFunctionOf(f))
                End If
                Dim n = Math.Max(index, 1)
                If n > articles.Count Then
                    Return Nothing
                End If
                Dim value = ArticleValue(articles(n - 1).PartNumber, 22004)
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            ' When the record's 60147 value is 3, the text is resolved again on the normal
            ' representation, by recursion. That happens only if a 20400 value exists or
            ' PathTextUsesArea is set.
            If pid = 20031 AndAlso f.GetInt(60147, 0) = 3 Then
                Dim normal = If(String.IsNullOrEmpty(f.GetUser(20400, 0)) AndAlso Not PathTextUsesArea, Nothing, NormalRepresentation(f))
                If normal IsNot Nothing Then
                    Return ResolveFunctionProperty(pid, index, normal, selector)
                End If
                ' Otherwise the record's own 20031 value at the index is used, then its 20011
                ' value. When 20400 is empty too, the representation's same pair is read directly
                ' instead of through recursion.
                Dim refText = f.GetUser(20031, index)
                If String.IsNullOrEmpty(refText) Then
                    refText = f.GetUser(20011, 0)
                End If
                If String.IsNullOrEmpty(refText) AndAlso String.IsNullOrEmpty(f.GetUser(20400, 0)) Then
                    Dim representation = NormalRepresentation(f)
                    If representation IsNot Nothing Then
                        refText = representation.GetUser(20031, index)
                        If String.IsNullOrEmpty(refText) Then
                            refText = representation.GetUser(20011, 0)
                        End If
                    End If
                End If
                Return If(String.IsNullOrEmpty(refText), Nothing, OneLine(Text(refText)))
            End If

            ' Structure ids resolve through StructureText only with a nonzero selector; with
            ' selector 0 they fall through to the generic lookup.
            If pid = UndrawnStep OrElse pid = 1001 OrElse pid = 1002 OrElse pid = 1003 OrElse pid = 1012 Then
                If selector <> 0 Then
                    Return StructureText(pid, selector, StructureOf(f), 0)
                End If
            End If

            ' The section is the id rounded down to hundreds: 1040 gives 1000 and 1540 gives 1500.
            ' The first structure entry in that section names the level, or else the record's user
            ' value at the section id, and the name gets IdentifierPrefix. The 1020 variant below
            ' has neither the fallback nor the prefix.
            If pid >= 1040 AndAlso pid <= 1540 AndAlso pid Mod 100 = 40 Then
                Dim sec = (pid \ 100) * 100
                Dim name = StructureOf(f).Where(
                    Function(p) p.Section = sec).Select(Function(l) l.Name).FirstOrDefault()
                If String.IsNullOrEmpty(name) Then
                    name = f.GetUser(sec, 0)
                End If
                Return If(String.IsNullOrEmpty(name), Nothing, IdentifierPrefix(sec) & name)
            End If
            ' Matches 1020 … 1520: the level's name without its prefix.
            If pid >= 1020 AndAlso pid <= 1520 AndAlso pid Mod 100 = 20 Then
                Dim sec = (pid \ 100) * 100
                Dim name = StructureOf(f) _
                    .Where(Function(p) p.Section = sec).Select(Function(l) l.Name).FirstOrDefault()
                Return If(String.IsNullOrEmpty(name), Nothing, name)
            End If

            ' Selector 20016 reads from the carrier connection, with the index clamped at 0 rather
            ' than 1. Pid 20201 at index 10 is left to the hose-length case further down. For
            ' 31003, an empty value falls back to the carrier's 31010 at index 1, shown through
            ' LengthText.
            If selector = 20016 Then
                If pid <> 20201 OrElse index <> 10 Then
                    Dim carrier = CarrierConnection(f)
                    Dim value = carrier?.GetUser(pid, Math.Max(index, 0))
                    If String.IsNullOrEmpty(value) AndAlso pid = 31003 AndAlso carrier IsNot Nothing Then
                        value = LengthText(carrier.GetUser(31010, 1))
                    End If
                    Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
                End If
            End If

            If selector = 20317 Then
                ' The medium is looked up by the name in this record's 31068 value, and the pid is
                ' read from it at index 0.
                Dim mediumRecord = Medium(f.GetUser(31068, 0))
                Dim value = mediumRecord?.GetUser(pid, 0)
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            ' Without a 20863 class name both pipe-class selectors yield Nothing. Pid 44072
            ' returns the name itself without Text formatting.
            If selector = 20165 OrElse selector = 20316 Then
                Dim pipeClassName = f.GetUser(20863, 0)
                If String.IsNullOrEmpty(pipeClassName) Then
                    Return Nothing
                End If
                If pid = 44072 Then
                    Return pipeClassName
                End If
                Dim classRecord = PipeClass(pipeClassName)
                Dim value = classRecord?.GetUser(pid, 0)
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            If selector = 20196 Then
                Dim component = ComponentOf(f)
                If component Is Nothing Then
                    Return Nothing
                End If
                ' Pid 20496 is served from the component's 31010 value through LengthText; other
                ' pids are read with GetUserAny.
                If pid = 20496 Then
                    Return LengthText(component.GetUserAny(31010))
                End If
                Dim value = component.GetUserAny(pid)
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            If selector = 20151 OrElse selector = 20171 Then
                Dim component = ComponentOf(f)
                If component Is Nothing Then
                    Return Nothing
                End If
                ' An index of 0 also tries index 1. A still-empty value asks PlanningComputed,
                ' whose non-Nothing result is returned unchanged and so skips the symbol mapping
                ' below.
                Dim value = component.GetUser(pid, Math.Max(index, 0))
                If String.IsNullOrEmpty(value) AndAlso index = 0 Then
                    value = component.GetUser(pid, 1)
                End If
                If String.IsNullOrEmpty(value) Then
                    Dim computed = PlanningComputed(component, pid)
                    If computed IsNot Nothing Then
                        Return computed
                    End If
                End If
                ' These three flags show a symbol only when the value trims to "true", compared
                ' without case. Any other text, including "false", yields Nothing.
                If pid = 44060 OrElse pid = 44061 OrElse pid = 44062 Then
                    If value Is Nothing OrElse Not value.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) Then
                        Return Nothing
                    End If
                    Dim mark As Char
                    Select Case pid
                        Case 44060
                            mark = "▲"c
                        Case 44061
                            mark = "●"c
                        Case Else
                            mark = "■"c
                    End Select
                    Return CStr(mark)
                End If
                Return If(String.IsNullOrEmpty(value), Nothing, Text(value))
            End If

            If pid = 20028 OrElse pid = 20029 Then
                Dim typeCode = If(pid = 20028, 1185, 1186)
                ' The first property with pid 896, the matching type code and a byte array settles
                ' the answer. Its entries are read 1-based, and an index of 0, one past the end or
                ' an empty entry gives Nothing without reaching the string-list fallback.
                For Each prop In f.Props
                    If prop.Pid = 896 AndAlso prop.TypeCode = typeCode AndAlso TypeOf prop.Value Is Byte() Then
                        Dim entries = StringList(DirectCast(prop.Value, Byte()))
                        If index >= 1 AndAlso index <= entries.Count AndAlso entries(index - 1).Length > 0 Then
                            Return entries(index - 1)
                        End If
                        Return Nothing
                    End If
                Next
                ' Without such a property, the location string lists are read with index 0 treated
                ' as 1.
                Dim locations = f.GetStrings(If(pid = 20028, 60185, 60186))
                Dim n = Math.Max(index, 1)
                If n <= locations.Count AndAlso Not String.IsNullOrEmpty(locations(n - 1)) Then
                    Return locations(n - 1)
                End If
                Return Nothing
            End If

            If pid = 20215 AndAlso String.IsNullOrEmpty(f.GetUser(20215, 0)) Then
                Dim tag = DeviceTag(f)
                If String.IsNullOrEmpty(tag) Then
                    Return Nothing
                End If
                ' Tags starting with =, +, & or # keep only the part from their first dash, so
                ' "=A1+B2-K1" gives "-K1". Anything not already starting with -, = or + gets a
                ' dash, so "K1" and "#X" become "-K1" and "-#X", while "=A1" stays "=A1".
                If "=+&#".IndexOf(tag(0)) >= 0 Then
                    Dim dash = tag.IndexOf("-"c)
                    If dash > 0 Then
                        tag = tag.Substring(dash)
                    End If
                End If
                Return If("-=+".IndexOf(tag(0)) >= 0, tag, "-" & tag)
            End If

            If pid = 20099 Then
                Return "="
            End If

            ' Example: tag "K1" with place "3" gives "-K1:3"; without a place it gives "-K1".
            If pid = 20002 AndAlso String.IsNullOrEmpty(f.GetUser(20002, 0)) Then
                Dim tag = DeviceTag(f)
                If String.IsNullOrEmpty(tag) Then
                    Return Nothing
                End If
                If "-=+".IndexOf(tag(0)) < 0 Then
                    tag = "-" & tag
                End If
                Dim place = f.GetUser(20030, 0)
                Return If(String.IsNullOrEmpty(place), tag, tag & ":" & place)
            End If

            ' A scale of 2.5 gives "1:2.5" and 10 gives "1:10", with up to three decimals in the
            ' project culture. A zero or negative scale gives Nothing.
            If pid = 36510 AndAlso String.IsNullOrEmpty(f.GetUser(36510, 0)) AndAlso f.Has(62714) Then
                Dim scale = f.GetDouble(62714, 0R)
                If scale <= 0R Then
                    Return Nothing
                End If
                Return "1:" & scale.ToString("0.###", ProjectCulture())
            End If

            If pid = 20005 AndAlso String.IsNullOrEmpty(f.GetUser(20005, 0)) Then
                Return FullDeviceTag(f)
            End If

            ' Without a stored 31008 value, the 31010 value at the same 1-based index is shown
            ' through LengthText. When both are empty, control continues to the generic lookup.
            If pid = 31008 AndAlso String.IsNullOrEmpty(f.GetUser(31008, Math.Max(index, 1))) Then
                Dim cutLength = f.GetUser(31010, Math.Max(index, 1))
                If Not String.IsNullOrEmpty(cutLength) Then
                    Return LengthText(cutLength)
                End If
            End If

            If pid = 20006 AndAlso String.IsNullOrEmpty(f.GetUser(20006, 0)) Then
                Return FullDeviceTag(f)
            End If

            If pid = 20250 AndAlso String.IsNullOrEmpty(f.GetUser(20250, 0)) Then
                Dim length = RouteLength(f)
                If Not length.HasValue Then
                    Return Nothing
                End If
                ' The length is divided by 1000 and shown with two decimals plus " m", so 1500
                ' gives "1.50" and " m" in the project culture's format.
                Return (length.Value / 1000.0).ToString("0.00", ProjectCulture()) & " m"
            End If

            If pid = 20431 Then
                ' Under selector 20064 the area comes from the main function, and a missing main
                ' function gives Nothing. The 20406 user value wins over the 60194 string.
                If selector = 20064 Then
                    Dim main = MainFunctionOf(f)
                    If main Is Nothing Then
                        Return Nothing
                    End If
                    f = main
                End If
                Dim area = f.GetUser(20406, 0)
                If String.IsNullOrEmpty(area) Then
                    area = f.GetString(60194)
                End If
                Return If(String.IsNullOrEmpty(area), Nothing, Text(area))
            End If

            If pid = 20201 Then
                ' Hose length applies only at index 10 when 61381 is 4. Otherwise the 20202 format
                ' string at the index is rendered at device level when the selector is 20064. An
                ' empty rendering falls through to the generic lookup.
                If f.GetInt(61381, 0) = 4 AndAlso index = 10 Then
                    Return HoseLength(f)
                End If
                Dim defined = f.GetUser(20202, index)
                If Not String.IsNullOrEmpty(defined) Then
                    Dim formatted = FormatDefinedText(f, defined, selector = 20064)
                    If Not String.IsNullOrEmpty(formatted) Then
                        Return formatted
                    End If
                End If
            End If

            ' This is the generic path: the stored value at the index, with index 0 retrying 1.
            ' When that is still empty and a user formula exists for the pid at index 0 or 1, the
            ' formula text is returned at once and none of the fallbacks below run.
            Dim raw = f.GetUser(pid, index)
            If String.IsNullOrEmpty(raw) AndAlso index = 0 Then
                raw = f.GetUser(pid, 1)
            End If
            If String.IsNullOrEmpty(raw) AndAlso index <= 1 AndAlso _userFormulas.ContainsKey(pid) Then
                Return UserFormulaText(f, pid)
            End If

            ' Each fallback below fills raw only while it is still empty, so the first one that
            ' applies wins. For 31007, a 31002 value without letters gets "mm²", with a space
            ' unless the Numbers.UnitWithSpace setting differs from "1": "1.5" gives "1.5 mm²".
            If String.IsNullOrEmpty(raw) AndAlso pid = 31007 Then
                raw = f.GetUser(31002, 0)
                If Not String.IsNullOrEmpty(raw) Then
                    If Not raw.Any(Function(ch) Char.IsLetter(ch)) Then
                        raw = raw & If(Setting("Numbers.UnitWithSpace", "1") = "1", " ", "") & "mm²"
                    End If
                End If
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 31061 Then
                raw = f.GetUser(31004, 0)
            End If
            ' The 31000 length stands in for 31003 only on pages whose 60047 value is 38.
            If String.IsNullOrEmpty(raw) AndAlso pid = 31003 AndAlso Not String.IsNullOrEmpty(f.GetUser(31000, 0)) Then
                Dim page = PageOf(f)
                If page IsNot Nothing AndAlso page.Record.GetInt(60047, 0) = 38 Then
                    raw = LengthText(f.GetUser(31000, 0))
                End If
            End If
            ' For type id 59 the cut length is tried in order: own 31010 at index 1, then the
            ' carrier's 31010, then own 31000.
            If String.IsNullOrEmpty(raw) AndAlso pid = 31003 AndAlso f.TypeId = 59 Then
                Dim cutLength = f.GetUser(31010, 1)
                If String.IsNullOrEmpty(cutLength) Then
                    Dim carrier = CarrierConnection(f)
                    If carrier IsNot Nothing Then
                        cutLength = carrier.GetUser(31010, 1)
                    End If
                End If
                If String.IsNullOrEmpty(cutLength) Then
                    cutLength = f.GetUser(31000, 0)
                End If
                If Not String.IsNullOrEmpty(cutLength) Then
                    raw = LengthText(cutLength)
                End If
            End If
            ' Example: location "L1" with area "A" gives "A:L1"; without an area, "L1"; without a
            ' location, raw stays empty.
            If String.IsNullOrEmpty(raw) AndAlso pid = 20435 Then
                raw = FirstString(f, 60185)
                Dim area = f.GetUser(20406, 0)
                If String.IsNullOrEmpty(area) Then
                    area = f.GetString(60194)
                End If
                If Not String.IsNullOrEmpty(raw) AndAlso Not String.IsNullOrEmpty(area) Then
                    raw = area & ":" & raw
                End If
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20031 Then
                raw = f.GetUser(20011, 0)
            End If
            ' Path function text is used when PathTextUsesArea is set, when 61381 lies outside 300
            ' to 399, or when a 20400 value exists.
            If String.IsNullOrEmpty(raw) AndAlso pid = 20031 Then
                If PathTextUsesArea OrElse f.GetInt(61381, 0) < 300 OrElse f.GetInt(61381, 0) >= 400 OrElse Not String.IsNullOrEmpty(f.GetUser(20400, 0)) Then
                    raw = PathFunctionText(f)
                End If
            End If
            ' Any 20031 text, including a stored one, is collapsed to a single line.
            If pid = 20031 AndAlso Not String.IsNullOrEmpty(raw) Then
                raw = OneLine(raw)
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20120 Then
                Dim representation = SecondRepresentationNormal(f)
                ' Bit 0 of 60189 decides what happens without a second normal representation. When
                ' it is clear, the first paged member among the other parts is used, and none
                ' gives Nothing; when it is set, the record itself is used.
                If representation Is Nothing AndAlso (f.GetInt(60189, 0) And 1) = 0 Then
                    representation = OtherParts(f).FirstOrDefault(Function(part) IsPagedMember(part, f))
                    If representation Is Nothing Then
                        Return Nothing
                    End If
                End If
                If representation Is Nothing Then
                    representation = f
                End If
                ' A 20011 reference on the chosen record is returned through PageText directly,
                ' which skips the final formatting step.
                Dim reference = representation.GetUser(20011, 0)
                If Not String.IsNullOrEmpty(reference) Then
                    Dim pageReference = PageText(reference)
                    Return If(String.IsNullOrEmpty(pageReference), Nothing, pageReference)
                End If
                raw = PathFunctionText(representation)
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 19072 Then
                raw = f.GetUser(19070, 0)
            End If
            ' The first article, own or main function's, with a non-empty 22069 value gives the
            ' text. If articles exist but none has one, the result is Nothing and the
            ' core/cross-section fallbacks below never run.
            If String.IsNullOrEmpty(raw) AndAlso pid = 20201 Then
                If f.GetInt(61381, 0) = 400 OrElse Not String.IsNullOrEmpty(f.GetUser(20042, 0)) Then
                    Dim articles = ArticlesOf(f)
                    If articles.Count = 0 Then
                        articles = ArticlesOf(MainFunctionOf(f))
                    End If
                    If articles.Count > 0 Then
                        For Each article In articles
                            Dim description = ArticleValue(article.PartNumber, 22069)
                            If Not String.IsNullOrEmpty(description) Then
                                Return Text(description)
                            End If
                        Next
                        Return Nothing
                    End If
                End If
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20041 Then
                raw = LengthText(f.GetUser(20046, 0))
            End If
            If String.IsNullOrEmpty(raw) Then
                If pid = 20053 OrElse pid = 20201 Then
                    If Not String.IsNullOrEmpty(f.GetUser(20042, 0)) Then
                        Dim cores = f.GetUser(20042, 0)
                        Dim crossSection = If(f.GetUser(20043, 0), "")
                        ' When the cores end in a digit, an "x" joins them to the cross-section,
                        ' and 20201 needs a cross-section and adds "mm²". Cores "4" with "1.5"
                        ' give "4x1.5" for 20053 and "4x1.5mm²" for 20201, while "4G" with "1.5"
                        ' gives "4G1.5".
                        If Char.IsDigit(cores(cores.Length - 1)) Then
                            If pid = 20201 AndAlso crossSection.Length = 0 Then
                                Return Nothing
                            End If
                            raw = cores & "x" & crossSection & If(pid = 20201 AndAlso crossSection.Length > 0, "mm²", "")
                        Else
                            raw = cores & crossSection
                        End If
                    End If
                End If
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20071 AndAlso Not String.IsNullOrEmpty(f.GetUser(20042, 0)) Then
                Dim cores = f.GetUser(20042, 0)
                Dim crossSection = If(f.GetUser(20043, 0), "")
                ' Unlike above, the "x" appears only when a cross-section exists. A 20068 unit
                ' that is empty, "0" or "1" adds "mm²", so "3" and "2.5" give "3x2.5 mm²" with the
                ' default spacing.
                raw = cores & If(crossSection.Length > 0 AndAlso Char.IsDigit(cores(cores.Length - 1)), "x", "") & crossSection
                Dim unit = If(f.GetUser(20068, 0), "")
                If crossSection.Length > 0 Then
                    If unit = "" OrElse unit = "0" OrElse unit = "1" Then
                        raw = raw & If(Setting("Numbers.UnitWithSpace", "1") = "1", " ", "") & "mm²"
                    End If
                End If
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20036 Then
                raw = FirstString(f, 60185)
                ' The location is prefixed with "tag:" unless 60195 is 3. Without a location,
                ' 60195 = 2 shows the tag alone.
                If Not String.IsNullOrEmpty(raw) AndAlso f.GetInt(60195, 0) <> 3 Then
                    Dim tag = DeviceTag(f)
                    If Not String.IsNullOrEmpty(tag) Then
                        raw = tag & ":" & raw
                    End If
                ElseIf String.IsNullOrEmpty(raw) AndAlso f.GetInt(60195, 0) = 2 Then
                    raw = DeviceTag(f)
                End If
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20039 Then
                raw = FirstString(f, 60186)
            End If
            If String.IsNullOrEmpty(raw) AndAlso pid = 20183 Then
                Dim location = FirstString(f, 60185)
                Dim area = f.GetUser(20406, 0)
                If String.IsNullOrEmpty(area) Then
                    area = f.GetString(60194)
                End If
                If Not String.IsNullOrEmpty(location) Then
                    raw = If(String.IsNullOrEmpty(area), location, area & ":" & location)
                End If
            End If
            ' A last resort for 20201 joins cores and cross-section with no separator or unit.
            If String.IsNullOrEmpty(raw) AndAlso pid = 20201 Then
                raw = f.GetUser(20042, 0) & f.GetUser(20043, 0)
            End If

            If String.IsNullOrEmpty(raw) Then
                Return Nothing
            End If
            ' Every value that reaches this point is formatted by PageText, and an empty result
            ' becomes Nothing.
            Dim display = PageText(raw)
            Return If(String.IsNullOrEmpty(display), Nothing, display)
        End Function

        ''' <summary>
        ''' Builds the result in sb from bracket values, keeping literal text only between shown
        ''' values and after the last one.
        ''' </summary>
        Private Function FormatDefinedText(f As EdbRecord, fmt As String, Optional deviceLevel As Boolean = False) As String
            ' Renders an EPLAN user-defined text: literal text with [bracket elements]
            ' replaced by their values; [LF] is a line break and [SP] a space.
            Dim sb As New StringBuilder()
            ' The flag decides whether pending separator text is emitted, and whether the
            ' literal-only result is returned at the end.
            Dim valueShown = False
            Dim pos = 0
            ' Everything from the @@ marker on is dropped.
            Dim markers = fmt.IndexOf("@@", StringComparison.Ordinal)
            If markers >= 0 Then
                fmt = fmt.Substring(0, markers)
            End If

            Dim current As New StringBuilder() ' text since the last shown value
            Dim literal As New StringBuilder() ' literal text only

            ' The pattern matches brackets that contain no other bracket. The literal gap before
            ' each match has every backslash-plus-character pair replaced by the character alone,
            ' so "a\,b" becomes "a,b".
            For Each m As Match In Regex.Matches(fmt, "\[([^\[\]]*)\]")
                Dim gap = Regex.Replace(fmt.Substring(pos, m.Index - pos), "\\(.)", "$1")
                current.Append(gap)
                literal.Append(gap)
                ' Moves past the match, so the next gap and the tail start right after this
                ' element.
                pos = m.Index + m.Length
                Dim bracket = m.Groups(1).Value
                If bracket = "LF" Then
                    current.Append(vbLf)
                ElseIf bracket = "SP" Then
                    current.Append(" "c)
                Else
                    ' Once a value has been shown, an element whose sixth field is "1", such as
                    ' "de_DE,1,2,3,4,1", is skipped. The separator text collected before it is
                    ' discarded as well.
                    Dim pm = Regex.Match(bracket, "(?:[a-z%?]{2}_[A-Z%?]{2}|,(?=,)),\d+,\d+,\d+,\d+,(\d+)")
                    If pm.Success AndAlso pm.Groups(1).Value = "1" AndAlso valueShown Then
                        current.Clear()
                        Continue For
                    End If

                    ' An element whose value is empty adds nothing, so its surrounding literal
                    ' text keeps collecting in current.
                    Dim value = FormatBracketText(f, bracket, deviceLevel)
                    If Not String.IsNullOrEmpty(value) Then
                        ' Example: "Len: [A] / [B] mm" with A = "5" and B = "7". "Len: " is
                        ' dropped, " / " is kept between the values, and the tail gives "5 / 7
                        ' mm". If B is empty, the pending text " /  mm" is appended instead.
                        If valueShown Then
                            sb.Append(current)
                        End If
                        current.Clear() ' text before the first value is dropped
                        sb.Append(value)
                        valueShown = True
                    End If
                End If
            Next

            Dim tail = Regex.Replace(fmt.Substring(pos), "\\(.)", "$1")
            current.Append(tail)
            literal.Append(tail)

            ' Trailing text counts only when it has non-whitespace content, and then only its end
            ' is trimmed.
            If valueShown AndAlso current.ToString().Trim().Length > 0 Then
                sb.Append(current.ToString().TrimEnd())
            End If
            ' With no value at all, the gap text is trimmed and returned, without the line breaks
            ' and spaces that [LF] and [SP] add. "Note [X]" with X empty gives "Note", and blank
            ' literal text gives Nothing.
            If Not valueShown AndAlso literal.ToString().Trim().Length > 0 Then
                Return literal.ToString().Trim() ' no value at all -> literal text only
            End If

            Return If(valueShown, sb.ToString(), Nothing)
        End Function

    End Class

End Namespace
