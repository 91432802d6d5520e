Imports System.Text.RegularExpressions
Imports GalriLia.Edb

Namespace Model
Partial Public Class EplanProject
    Implements IDisposable

    ''' <summary>
    ''' Patterns are tried in order, and the first match decides. No match or an empty value gives
    ''' Nothing.
    ''' </summary>
    Private Function FormatBracketText(f As EdbRecord, spec As String, Optional deviceLevel As Boolean = False) As String
        ' 20211,<pin>,..<20201<20031,...,<text type> -> path text at the <pin>-th plug point of the
        ' device, in the given text type.
        Dim mp = Regex.Match(spec, "^20211,(\d+),\d+<20201<20031,(?:[^,>]*,){8}([a-z%]{2}_[A-Z%]{2})")
        If mp.Success Then
            ' The pin in the spec is 1-based, while PlcPointAt takes a 0-based index.
            ' Integer.Parse throws on a digit run beyond Int32.
            Dim plug = PlcPointAt(f, Integer.Parse(mp.Groups(1).Value) - 1)
            Dim plugTxt = If(plug Is Nothing, Nothing, PathFunctionText(plug))
            If String.IsNullOrEmpty(plugTxt) Then Return Nothing
            Dim pmt = mp.Groups(2).Value
            Return If(pmt.Contains("%"c), Text(plugTxt), MultiLang.Pick(plugTxt, pmt, True))
        End If
        ' 20203,..,..<20201<20201,<property>, -> property of the matching other part of the same device.
        Dim fd = Regex.Match(spec, "^20203,\d+,\d+<20201<20201,(\d+),")
        If fd.Success Then
            ' Only a 254 part looks for its 253 counterpart: same 60185 text, different 61381
            ' value.
            If f.GetInt(60147, 0) <> 254 Then Return Nothing
            Dim [shared] = f.GetString(60185)
            Dim frontIdx = f.GetInt(61381, 0)
            Dim back = OtherParts(f).FirstOrDefault(
                Function(o) o.GetInt(60147, 0) = 253 AndAlso o.GetInt(61381, 0) <> frontIdx AndAlso
                            o.GetString(60185) = [shared])
            If back Is Nothing Then Return Nothing
            Dim prop = ResolveFunctionProperty(20201, Integer.Parse(fd.Groups(1).Value), back, 0)
            Return If(String.IsNullOrEmpty(prop), Nothing, prop)
        End If
        ' 117[,<index>]<<column>,<8 columns>,<text type> -> article value of the device articles.
        ' Plain "117<" joins the values of all articles, "117,<index><" takes one article.
        Dim ca = Regex.Match(spec, "^(?:20064<)?117(?:,(\d+))?<(\d+),(?:[^,>]*,){8}([a-z%]{2}_[A-Z%]{2})")
        If ca.Success Then
            ' deviceLevel selects the sub-device article list instead of the BOM list.
            Dim arts = If(deviceLevel, DeviceTextArticles(f), DeviceArticleList(f))
            Dim cnt = Integer.Parse(ca.Groups(2).Value)
            Dim pmt = ca.Groups(3).Value
            Dim enc = Function(s As String) If(pmt.Contains("%"c), Text(s), MultiLang.Pick(s, pmt, True))
            If Not ca.Groups(1).Success Then
                ' "117" – join the values of all device articles.
                Dim vals = arts.Where(Function(a) Not IsPlaceholderArticle(a.PartNumber)).Select(Function(a) enc(ArticleValue(a.PartNumber, cnt))).Where(Function(x) Not String.IsNullOrEmpty(x)).ToList()
                Return If(vals.Count = 0, Nothing, String.Join(";", vals))
            End If
            ' Index 0 is treated like 1. An index past the list or a placeholder article yields
            ' Nothing.
            Dim idx = Math.Max(1, Integer.Parse(ca.Groups(1).Value))
            If idx > arts.Count OrElse IsPlaceholderArticle(arts(idx - 1).PartNumber) Then Return Nothing
            Return enc(ArticleValue(arts(idx - 1).PartNumber, cnt))
        End If
        ' 20201<<id-or-user-prop>,<8 columns>,<text type>,... -> user property / formula of the device
        Dim mt = Regex.Match(spec, "^20201<([^,<>]+),(?:[^,>]*,){8}([a-z%]{2}_[A-Z%]{2}|00_00)?(?:,|>|$)")
        If Not mt.Success Then Return Nothing
        Dim pid As Integer
        ' A numeric id is used as is; otherwise the trimmed name is looked up among the user
        ' properties, and unknown names give Nothing.
        If Not Integer.TryParse(mt.Groups(1).Value, pid) AndAlso
           Not _userPropIds.TryGetValue(mt.Groups(1).Value.Trim(), pid) Then Return Nothing
        pid = NormalizePid(pid)
        Dim v As String = f.GetUser(pid, 0)
        ' Formula fallback when the property is empty. See UserFormulaText.
        If String.IsNullOrEmpty(v) AndAlso _userFormulas.ContainsKey(pid) Then
            Return UserFormulaText(f, pid)
        End If
        ' 20010/20071 empty on the device: resolved via ResolveFunctionProperty.
        If String.IsNullOrEmpty(v) AndAlso (pid = 20010 OrElse pid = 20071) Then
            Return ResolveFunctionProperty(pid, 0, f, 0)
        End If
        ' 20011 empty on the device: first value of the other parts with 60195 = 2.
        If String.IsNullOrEmpty(v) AndAlso pid = 20011 Then
            v = OtherParts(f).Where(Function(x) x.GetInt(60195, 0) = 2).Select(Function(x) x.GetUser(20011, 0)).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s))
        End If
        If String.IsNullOrEmpty(v) Then Return Nothing
        Dim mp2 = mt.Groups(2).Value
        ' No text type or 00_00 means the whole value goes through PageText without picking a
        ' language.
        If mp2.Length = 0 OrElse mp2 = "00_00" Then Return PageText(v)
        Return If(mp2.Contains("%"c), Text(v), MultiLang.Pick(v, mp2, True))
    End Function

    ''' <summary>Turns line breaks of field content into blanks and drops empty lines.</summary>
    Public Shared Function OneLine(s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        ' CR and CRLF become LF before the split, and blank or whitespace-only lines are dropped.
        Return String.Join(" ", s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New Char() {ControlChars.Lf}, StringSplitOptions.None).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0))
    End Function

    ''' <summary>Same sub-device: the user properties 20015–20019 of both records are equal
    ''' (line breaks ignored, case-insensitive).</summary>
    Public Shared Function SameSubDevice(a As EdbRecord, b As EdbRecord) As Boolean
        For pid = 20015 To 20019
            If Not String.Equals(NoBreaks(If(a.GetUser(pid, 0), "")), NoBreaks(If(b.GetUser(pid, 0), "")), StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Device article list for the device text: the articles of the first parent part of the
    ''' same sub-device that carries articles, plus those of the other such parts; otherwise
    ''' <see cref="DeviceArticleList"/>.</summary>
    Private Function DeviceTextArticles(f As EdbRecord) As List(Of ArticleUse)
        Dim sameDevice = Function(x As EdbRecord) SameSubDevice(x, f)
        Dim isParent = Function(x As EdbRecord) x.GetInt(60147, 0) <> 8 AndAlso Not (x.GetInt(60147, 0) = 248)
        Dim parts = OtherParts(f)
        ' f goes first, so f itself becomes the principal part when it qualifies.
        parts.Insert(0, f)
        ' Principal means same sub-device, a parent part, and bit 0 of 60189 set.
        Dim isPrincipal = Function(x As EdbRecord) sameDevice(x) AndAlso isParent(x) AndAlso (x.GetInt(60189, 0) And 1) <> 0
        Dim pp = parts.FirstOrDefault(isPrincipal)
        If pp Is Nothing Then Return DeviceArticleList(f)
        Dim r As New List(Of ArticleUse)(ArticlesOf(pp))
        For Each p In parts
            If p IsNot pp AndAlso sameDevice(p) AndAlso isParent(p) AndAlso (p.GetInt(60189, 0) And 1) <> 0 Then r.AddRange(ArticlesOf(p))
        Next
        ' Falls back when all principal parts together carry no articles.
        Return If(r.Count = 0, DeviceArticleList(f), r)
    End Function

    ''' <summary>Device article list for the BOM: the own article list; if it is empty, the articles of
    ''' a matching other part (60147 &lt;&gt; 254) or of the main function.</summary>
    Private Function DeviceArticleList(f As EdbRecord) As List(Of ArticleUse)
        Dim own = ArticlesOf(f)
        If own.Count > 0 Then Return own
        Dim samePart = Function(x As EdbRecord) x.GetString(60185) = f.GetString(60185)
        Dim others = OtherParts(f).FirstOrDefault(Function(x) x.GetInt(60147, 0) <> 254 AndAlso samePart(x))
        If others Is Nothing Then
            others = MainFunctionOf(f)
            If others IsNot Nothing AndAlso Not samePart(others) Then others = Nothing
        End If
        ' MainFunctionOf may return f itself, and then the empty own list is returned.
        Return If(others Is Nothing OrElse others Is f, own, ArticlesOf(others))
    End Function

    Private Function IsPlaceholderArticle(pn As String) As Boolean
        ' An article counts as a placeholder when it has no 22002 value.
        Return String.IsNullOrEmpty(ArticleValue(pn, 22002))
    End Function

    Private Function LengthText(v As String) As String
        If String.IsNullOrEmpty(v) Then Return Nothing
        Dim d As Double
        ' A comma is accepted as the decimal mark. Unparsable text keeps its original form with "
        ' m" appended.
        If Not Double.TryParse(v.Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return v & " m"
        ' Only values strictly between 0 and 1 switch to cm: 0.25 gives "25 cm", 1.5 stays in
        ' metres. Zero and negatives stay in metres.
        If d > 0 AndAlso d < 1 Then Return (d * 100).ToString("0.###", ProjectCulture()) & " cm"
        Return d.ToString("0.###", ProjectCulture()) & " m"
    End Function

    Private Function InBlackBox(pg As Sheet, p As PointD) As Boolean
        ' Inside a 1303 black box: rectangle sub-objects (89) relative to the symbol position.
        For Each f In FunctionsOf(pg)
            If f.GetInt(61381, 0) <> 1303 Then Continue For
            Dim bp = f.GetPointOrZero(PID_SYMBOL_POSITION)
            For Each r In f.SubObjects
                If r.Kind <> 89 Then Continue For
                Dim c1 = r.GetPointOrZero(61651), c2 = r.GetPointOrZero(61652)
                ' Min/Max let the two corners come in any order.
                Dim x1 = bp.X + Math.Min(c1.X, c2.X), x2 = bp.X + Math.Max(c1.X, c2.X), y1 = bp.Y + Math.Min(c1.Y, c2.Y), y2 = bp.Y + Math.Max(c1.Y, c2.Y)
                ' The 0.001 margin makes points on the rectangle edge count as outside.
                If p.X > x1 + 0.001 AndAlso p.X < x2 - 0.001 AndAlso p.Y > y1 + 0.001 AndAlso p.Y < y2 - 0.001 Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>Path text of a function: the path text (type 83) of the page nearest to the symbol in
    ''' its frame column, outside black boxes. For functions 300–399 no text is returned if another such
    ''' function in the column is closer to that text.</summary>
    Public Function PathFunctionText(f As EdbRecord) As String
        ' Without a symbol position there is no x to place the function in a column.
        If f Is Nothing OrElse Not f.Has(PID_SYMBOL_POSITION) Then Return Nothing
        Dim pg = PageOf(f)
        If pg Is Nothing Then Return Nothing
        Dim fr = FrameFor(pg)
        If fr Is Nothing Then Return Nothing
        Dim widths = FrameColumnWidths(fr.Record)
        Dim fx = f.GetPointOrZero(PID_SYMBOL_POSITION).X
        ' Area mode: a path text whose width covers the function's x position wins, the nearest first.
        If PathTextUsesArea Then
            Dim bestA As String = Nothing : Dim bestDx = Double.MaxValue
            For Each t In InstancesOf(pg)
                If t.TypeId <> 83 Then Continue For
                Dim g = t.GetString(60511)
                If String.IsNullOrEmpty(g) OrElse String.IsNullOrEmpty(PageText(g)) Then Continue For
                Dim tw = t.GetDouble(60967, 0)
                If tw <= 0 Then Continue For   ' area overlap needs the text width
                Dim txr = t.GetPointOrZero(60501).X
                If fx < txr - 0.01 OrElse fx > txr + tw + 0.01 Then Continue For
                Dim dx = Math.Abs(txr - fx)
                If dx < bestDx Then bestDx = dx : bestA = g
            Next
            ' If no text covers the x position, the column search below still runs.
            If bestA IsNot Nothing Then Return bestA
        End If
        Dim col = ColumnIndex(widths, fx)
        ' A symbol right of the last frame column gets no path text.
        If col < 0 Then Return Nothing
        Dim best As String = Nothing
        Dim bestDist As Double = Double.MaxValue
        Dim bestX As Double = 0
        For Each t In InstancesOf(pg)
            If t.TypeId <> 83 Then Continue For
            Dim g = t.GetString(60511)
            If String.IsNullOrEmpty(g) OrElse String.IsNullOrEmpty(PageText(g)) Then Continue For
            Dim tx = t.GetPointOrZero(60501).X
            ' Black boxes are excluded only here; the area search above does not check them.
            If ColumnIndex(widths, tx) <> col OrElse InBlackBox(pg, t.GetPointOrZero(60501)) Then Continue For
            Dim d = Math.Abs(tx - fx)
            If d < bestDist Then bestDist = d : best = g : bestX = tx
        Next
        ' Functions outside 300–399 always keep the nearest text.
        If best Is Nothing OrElse f.GetInt(61381, 0) < 300 OrElse f.GetInt(61381, 0) >= 400 Then Return best
        ' Another 300–399 function of the same column closer to the text takes it.
        Dim pathDist = Math.Abs(bestX - fx)
        For Each o In FunctionsOf(pg)
            If o Is f OrElse o.GetInt(61381, 0) < 300 OrElse o.GetInt(61381, 0) >= 400 OrElse Not o.Has(PID_SYMBOL_POSITION) Then Continue For
            Dim ox = o.GetPointOrZero(PID_SYMBOL_POSITION).X
            ' A rival must be closer by more than 0.001, so a tie leaves the text with f.
            If ColumnIndex(widths, ox) = col AndAlso Math.Abs(bestX - ox) < pathDist - 0.001 Then Return Nothing
        Next
        Return best
    End Function

    ''' <summary>Y position for the path text at page coordinate x: from the frame point 60263 if set,
    ''' otherwise the Y of the nearest path text, preferring the same frame column.</summary>
    Public Function PathTextY(sheet As Sheet, x As Double) As Double?
        If sheet Is Nothing Then Return Nothing
        Dim fr = FrameFor(sheet)
        Dim widths = If(fr Is Nothing, New List(Of Double)(), FrameColumnWidths(fr.Record))
        If fr IsNot Nothing Then
            ' A set frame point overrides every path text on the sheet.
            Dim at = fr.Record.GetPoint(60263) : If at.HasValue Then Return at.Value.Y + 12
        End If
        Dim col = ColumnIndex(widths, x)
        Dim bestY As Double? = Nothing : Dim bestScore As Double = Double.MaxValue
        For Each t In InstancesOf(sheet)
            If t.TypeId <> 83 Then Continue For
            Dim at = t.GetPoint(60501) : If Not at.HasValue Then Continue For
            ' Score adds 1000000 for texts outside the column, so a same-column text always wins
            ' unless it is over 1000000 away; e.g. same column at dx 50 scores 50, another column
            ' at dx 5 scores 1000005. With no column (col = -1), plain nearest X decides.
            Dim score = Math.Abs(at.Value.X - x) + If(col >= 0 AndAlso ColumnIndex(widths, at.Value.X) = col, 0, 1000000)
            If score < bestScore Then bestScore = score : bestY = at.Value.Y
        Next
        Return bestY
    End Function


    ''' <summary>
    ''' Columns run from x = 0 by cumulative width; widths {20, 30}: x up to 20 is column 0, up to
    ''' 50 column 1, beyond is -1. A boundary x goes to the left column, and negative x to column 0.
    ''' </summary>
    Private Shared Function ColumnIndex(widths As List(Of Double), x As Double) As Integer
        Dim acc = 0.0
        For i = 0 To widths.Count - 1
            acc += widths(i)
            If x <= acc + 0.000001 Then Return i
        Next
        Return -1
    End Function

    Public Function FrameColumnWidths(frameRec As EdbRecord) As List(Of Double)
        Dim cached As List(Of Double) = Nothing
        ' The cache is keyed by record, and an empty result is cached too.
        If _frameColumns.TryGetValue(frameRec, cached) Then Return cached
        Dim w As New List(Of Double)
        For Each p In frameRec.Props
            ' Property 897: byte[] = int32 count + count× double width.
            If p.Pid = 897 AndAlso p.TypeCode = 1005 AndAlso TypeOf p.Value Is Byte() Then
                Dim raw = CType(p.Value, Byte())
                If raw.Length < 4 Then Exit For
                ' The count comes from the first four bytes. A negative count adds nothing, and
                ' the loop stops at truncated data.
                For i = 0 To BitConverter.ToInt32(raw, 0) - 1
                    If 4 + 8 * i + 8 > raw.Length Then Exit For
                    w.Add(BitConverter.ToDouble(raw, 4 + 8 * i))
                Next
                ' Only the first matching 897 property is read.
                Exit For
            End If
        Next
        _frameColumns(frameRec) = w
        Return w
    End Function

    ''' <summary>Function that leaves the index-th plug point (0-based) of a device in the plug
    ''' direction; plug points of the symbol variant are searched first.</summary>
    Public Function PlcPointAt(f As EdbRecord, index As Integer) As EdbRecord
        Dim fp = f.GetPointOrZero(PID_SYMBOL_POSITION)
        Dim px As Double, py As Double, dir = 0, found = False
        Dim sources As New List(Of EdbRecord)
        ' The plug points may be defined on the symbol variant.
        Dim rk As Integer = f.GetInt(61261, 0), rv As Integer = f.GetInt(61262, 0)
        ' The variant is consulted when 61262 is present and the library is not special or the
        ' variant number is nonzero.
        If f.Has(61262) AndAlso (Not IsSpecialLibrary(rk) OrElse rv <> 0) Then
            Dim [variant] = SymbolVariant(rk, rv, f.GetInt(61263, 0))
            If [variant] IsNot Nothing Then sources.Add([variant])
        End If
        ' f comes after the variant, so the variant's plug points win.
        sources.Add(f)
        For Each src In sources
            For Each s In src.SubObjects
                ' The first sub-object with marker 60823 and the wanted index wins.
                If s.MarkerPid <> 60823 OrElse s.GetInt(60861, 0) <> index Then Continue For
                Dim pt = s.GetPointOrZero(60862)
                px = fp.X + pt.X : py = fp.Y + pt.Y : dir = s.GetInt(60863, 0) : found = True
                Exit For
            Next
            If found Then Exit For
        Next
        If Not found Then Return Nothing
        Dim pg = PageOf(f)
        If pg Is Nothing Then Return Nothing
        ' The nearest path that leaves the plug point in the plug direction.
        Dim best As EdbRecord = Nothing
        Dim bestDist As Double = Double.MaxValue
        For Each o In FunctionsOf(pg)
            Dim fn = o.GetInt(61381, 0)
            If fn < 300 OrElse fn >= 400 OrElse Not o.Has(PID_SYMBOL_POSITION) Then Continue For
            Dim op = o.GetPointOrZero(PID_SYMBOL_POSITION)
            Dim d As Double
            Select Case dir
                ' Direction 3 and unknown directions never yield a function.
                Case 3 : Continue For
                Case 1, 4
                    ' Same X within 0.01. Direction 1 looks toward greater Y, 4 toward smaller Y.
                    If Math.Abs(op.X - px) >= 0.01 OrElse (dir = 1 AndAlso op.Y <= py) OrElse (dir = 4 AndAlso op.Y >= py) Then Continue For
                    d = Math.Abs(op.Y - py)
                Case 2, 8
                    ' Same Y within 0.01. Direction 2 looks toward greater X, 8 toward smaller X.
                    If Math.Abs(op.Y - py) >= 0.01 OrElse (dir = 2 AndAlso op.X <= px) OrElse (dir = 8 AndAlso op.X >= px) Then Continue For
                    d = Math.Abs(op.X - px)
                Case Else : Continue For
            End Select
            If d < bestDist Then bestDist = d : best = o
        Next
        Return best
    End Function

    Public Function CarrierConnection(f As EdbRecord) As EdbRecord
        If _carriers Is Nothing Then
            _carriers = New Dictionary(Of Integer, EdbRecord)
            ' Built once on first use; for several connections with the same reference, the first
            ' one is kept.
            For Each c In Main.Records("Connection")
                Dim r = c.GetRef(60211)
                If r.HasValue AndAlso Not _carriers.ContainsKey(r.Value.Id) Then _carriers(r.Value.Id) = c
            Next
        End If
        Dim result As EdbRecord = Nothing
        _carriers.TryGetValue(f.Id, result)
        Return result
    End Function

    ''' <summary>Project record (type 263) whose text 63181 (user value, else string value) equals the
    ''' given code, case-insensitive.</summary>
    Public Function Medium(code As String) As EdbRecord
        If String.IsNullOrEmpty(code) Then Return Nothing
        If _media Is Nothing Then
            Dim map = New Dictionary(Of String, EdbRecord)(StringComparer.OrdinalIgnoreCase)
            For Each g In Main.Records("Project")
                If g.TypeId <> 263 Then Continue For
                ' The user value takes precedence over the string value.
                Dim t = g.GetUser(63181, 0) : If String.IsNullOrEmpty(t) Then t = g.GetString(63181)
                ' The comparer is case-insensitive, and for duplicate texts the first record is
                ' kept.
                If Not String.IsNullOrEmpty(t) AndAlso Not map.ContainsKey(t) Then map(t) = g
            Next
            _media = map
        End If
        Dim result As EdbRecord = Nothing
        _media.TryGetValue(code, result)
        Return result
    End Function

    ''' <summary>Converts a stored value with unit to the display unit; unit code = unit (low 16 bits)
    ''' + 65536·decimal places. Unknown units or suffixes leave the text unchanged.</summary>
    Public Shared Function UnitFormat(txt As String, code As Integer) As String
        If String.IsNullOrEmpty(txt) OrElse code = 0 Then Return txt
        ' Example: code 131331 = 2·65536 + 259 means length, 2 decimal places.
        Dim unit = code And 65535, dec = (code >> 16) And 65535
        Dim u As String, f As Dictionary(Of String, Double)
        Select Case unit
            Case 3845    ' Volume
                u = "m³"
                ' Factors convert to m³; the " " key covers a number without a suffix.
                f = New Dictionary(Of String, Double) From {
                    {" l", .001}, {" ", 1.0}, {" " & u, 1.0}
                }
            Case 259     ' Length
                u = "mm"
                f = New Dictionary(Of String, Double) From {
                    {" m", 1000}, {" ", 1000}, {" " & u, 1.0}
                }
                ' Only length turns dec 0 into whole-number rounding; other units with dec 0 keep
                ' up to six places.
                If dec = 0 Then dec = -1   ' no decimal places → rounded
            Case 4609    ' Flow
                u = "l/min"
                f = New Dictionary(Of String, Double) From {
                    {" ", 60}, {" l/s", 60}, {" " & u, 1.0}
                }
            Case Else : Return txt
        End Select
        ' A number with "." or "," decimals, then an optional suffix. No suffix gives the key " ",
        ' so a bare number also gets a factor. Example: "1,5 m" with code 259 gives "1500 mm"; "2
        ' l/s" with code 4609 gives "120 l/min".
        Dim m = Regex.Match(txt, "^\s*([-+]?[0-9]+(?:[.,][0-9]+)?)\s*(\S*)\s*$")
        If Not m.Success Then Return txt
        Dim df As Double
        If Not f.TryGetValue(" " & m.Groups(2).Value, df) Then Return txt
        Dim v = Double.Parse(m.Groups(1).Value.Replace(","c, "."c), Globalization.CultureInfo.InvariantCulture) * df
        ' Output always uses a comma decimal separator and the target unit, whatever the culture.
        ' Positive dec gives fixed places, -1 gives whole numbers, 0 gives up to six places.
        Return (If(dec > 0, v.ToString("F" & dec.ToString(), Globalization.CultureInfo.InvariantCulture),
                   If(dec < 0, Math.Round(v).ToString("0", Globalization.CultureInfo.InvariantCulture),
                      v.ToString("0.######", Globalization.CultureInfo.InvariantCulture)))).Replace("."c, ","c) & " " & u
    End Function

    Private Sub LoadComponents()
        ' Loaded once; later calls reuse the same dictionary.
        If _components IsNot Nothing Then Return
        Dim d As New Dictionary(Of Integer, EdbRecord)
        For Each c In Main.Records("Component")
            ' On duplicate ids the last record is kept.
            d(c.Id) = c
        Next
        _components = d
    End Sub

End Class
End Namespace
