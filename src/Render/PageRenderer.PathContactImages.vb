' Draws a function's contact image below its path mark on a page sheet: a downward stack of
' contact symbols at 0.7 scale, each with designation labels and a cross-reference to a matching
' part elsewhere in the project. DrawPathContactImage gathers the contact templates and sets a
' starting height from the frame's form value or the mark's own position. It then walks the
' templates, moving a running bottom coordinate down and drawing graphics through wrapping sinks
' (offset, stretch, scale, quarter-turn, variant), with the text placed against that same
' coordinate. When the mark's flag word has bit &H800 set, DrawTableContactImage draws a
' two-column table of references instead.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer


#Region "Path contacts"

    Private Sub DrawPathContactImage(ByVal variantRec As EdbRecord, ByVal f As EdbRecord, ByVal sheet As Sheet,
                                     ByVal sink As IDrawSink)

        ' The kind check and the later frame lookup use the _sheet field; the sheet parameter is
        ' only handed on to DrawInstance.
        If _sheet Is Nothing OrElse _sheet.Kind <> SheetKind.Page Then _
            Exit Sub

        If f.GetInt(60147, 0) = 7 Then _
            Exit Sub

        ' The mark returned here need not be one of f's own sub-objects. The later Contains checks
        ' gate table mode and the mark-position override on that.
        Dim mark As EdbSubObject = PathContactMark(variantRec, f)
        If mark Is Nothing Then _
            Exit Sub

        ' When the mark has no 60411 value, the layer id falls back to 460.
        If Not LayerVisible(_project.Layer(mark.GetInt(60411, 460))) Then
            Exit Sub
        End If

        Dim templates As List(Of EplanProject.FunctionTemplate) = _project.ContactTemplates(f, True)
        ' The template order is the stacking order. The list from ContactTemplates comes first,
        ' then whatever UntemplatedContacts adds given that list. With nothing in either, nothing
        ' is drawn.
        templates = templates.Concat(_project.UntemplatedContacts(f, templates)).ToList()
        If templates.Count = 0 Then
            Exit Sub
        End If

        ' Table mode needs the mark to belong to f and bit &H800 of its 61801 flags to be set;
        ' this path draws nothing further.
        If f.SubObjects.Contains(mark) Then
            Dim fmark As Integer = mark.GetInt(61801, 0)
            If (fmark And &H800) <> 0 Then
                DrawTableContactImage(mark, f, templates, sink)
                Exit Sub
            End If
        End If

        ' Drawing below is relative to f's symbol position. pos is only needed to turn link
        ' positions into sheet coordinates.
        Dim pos As PointD = f.GetPointOrZero(PID_SYM_POS)
        ' The default of 43.0 is kept unless the frame's user value 12060 parses as an
        ' invariant-culture float; for example "38.5" gives 38.5, while an unparseable or missing
        ' frame leaves 43.
        Dim formM As Double = 43.0#
        Dim fr As Sheet = _project.FrameFor(_sheet)
        Dim parsedFormM As Double
        If fr IsNot Nothing AndAlso Double.TryParse(fr.Record.GetUser(12060, 0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsedFormM) Then _
            formM = parsedFormM

        ' Default spacings are replaced when the text height for layer 420 lies strictly between
        ' UnknownLayerWidth and 10. For example, a height of 2.5 gives nodeOffset 3.75, and
        ' contactH becomes 2.0 plus ChainGap times 2.5.
        Dim contactH As Double = 3.35
        Dim contactTextGap As Double = 1.35
        Dim nodeOffset As Double = 2.7
        Dim t5Height As Double = TextHeight(New EdbSubObject With {.Kind = T_PROPTEXT}, _project.Layer(420))
        If t5Height > UnknownLayerWidth AndAlso t5Height < 10 Then
            contactH = 2.0 + ChainGap * t5Height
            contactTextGap = ChainGap * t5Height
            nodeOffset = 1.5 * t5Height
        End If

        ' bottom is a running Y relative to pos, so the first contact starts at a fixed sheet
        ' height whatever the symbol's Y. Example: formM 43, gap 1.35, pos.Y 20 gives bottom
        ' 21.65.
        Dim bottom = formM - contactTextGap - pos.Y

        ' When the mark's 61803 value is present and 0, the mark's own point 61802 sets the start
        ' instead. A nonzero X shifts both the sink and pos by the same amount, so links stay over
        ' the drawn text.
        If f.SubObjects.Contains(mark) AndAlso
                mark.Has(61803) AndAlso
                mark.GetInt(61803, 1) = 0 Then

            Dim markPos As PointD = mark.GetPointOrZero(61802)
            bottom = markPos.Y - contactTextGap
            If Math.Abs(markPos.X) > 0.000001 Then
                sink = New OffsetSink(sink, markPos.X, 0)
                pos = New PointD(pos.X + markPos.X, pos.Y)
            End If
        End If

        Dim t1 = _project.Layer(420)
        Dim t2 = _project.Layer(440)

        Dim contactTextSize As New EdbSubObject With {.Kind = T_PROPTEXT}

        ' Bit &H100000 adds the first article's part number and its 22002 value at 0.7 of the
        ' layer's text height. With both present, the value goes at bottom+2.2 and the part number
        ' at bottom+4.1; a lone part number takes 2.2.
        If (mark.GetInt(61801, 0) And &H100000) <> 0 Then
            Dim lay = _project.Layer(mark.GetInt(60411, 460))
            Dim arts = _project.ArticlesOf(f)
            If arts.Count > 0 AndAlso LayerVisible(lay) Then
                Dim artikel As String = arts(0).PartNumber
                Dim artikeltext1 As String = _project.ArticleValue(artikel, 22002)

                Dim color = ColorOf(contactTextSize, lay)
                Dim hh As New EdbSubObject With {.Kind = T_PROPTEXT}
                ' hh carries the reduced size as property 60961, so both article texts share it.
                hh.Add(New EdbProp With {.Pid = 60961, .TypeCode = 6, .Value = 0.7 * TextHeight(contactTextSize, lay)})
                If Not String.IsNullOrEmpty(artikeltext1) Then _
                    DrawTextObject(hh, lay, New PointD(0, bottom + 2.2), _project.Text(artikeltext1),
                                   color, LayerNameOf(lay), sink, 0, 5)
                If Not String.IsNullOrEmpty(artikel) Then _
                    DrawTextObject(hh, lay, New PointD(0, bottom + If(String.IsNullOrEmpty(artikeltext1), 2.2, 4.1)), artikel,
                                   color, LayerNameOf(lay), sink, 0, 5)
            End If
        End If

        ' terminalNameNumGap is the X where references start, defaulting to 9.41. If any second
        ' designation is present, it becomes 3.8 + widest measured width + 1; a widest of 4.2
        ' gives 9.0. If every designation is empty it is 5.6. It is only changed when layer t1 is
        ' visible.
        Dim terminalNameNumGap As Double = 9.41
        If LayerVisible(t1) Then
            Dim tH As Double = TextHeight(contactTextSize, t1)
            Dim nameMax As Double = 0
            For Each t In templates
                If t.Designations.Count > 1 AndAlso Not String.IsNullOrEmpty(t.Designations(1)) Then _
                    nameMax = Math.Max(nameMax, TextLayout.Measure(t.Designations(1), tH, FontStyle.Regular))
            Next
            If nameMax > 0 Then
                terminalNameNumGap = 3.8 + nameMax + 1
            ElseIf templates.All(Function(t) t.Designations.All(AddressOf String.IsNullOrEmpty)) Then
                terminalNameNumGap = 5.6
            End If
        End If

        ' These values carry from one template to the next and are consumed when bottom moves
        ' down. firstagBottom records whether the previous definition was 202. firstGap holds its
        ' compressed label span, and firstNodeOffset its extra clearance. excludedIds collects
        ' parts already used as a single cross-reference.
        Dim firstagBottom As Boolean = False
        Dim firstGap# = 0#
        Dim firstNodeOffset# = 0#
        Dim excludedIds As New HashSet(Of Integer)
        For c As Integer = 0 To templates.Count - 1

            Dim ct = templates(c)
            If ct.Designations.Count > 0 Then
                Dim disgn = ct.Designations(0)
                Dim lastFunc = ct.Definition
                ' If another part of f has the same name as the first designation and the same
                ' function definition but a different library or symbol, and that symbol has a
                ' variant 0, the template is replaced. The replacement copy uses that part's
                ' symbol at variant 0. The shared templates list itself is not changed.
                Dim repl = _project.OtherParts(f).FirstOrDefault(Function(x) disgn = x.GetString(PID_NAME) AndAlso
                                                                             lastFunc = _project.FunctionDefinitionNumber(x))
                If repl IsNot Nothing Then
                    If repl.GetInt(PID_SYM_LIB, 0) <> ct.LibIndex OrElse repl.GetInt(PID_SYM_SYMBOL, 0) <> ct.Symbol Then
                        If _project.SymbolVariant(repl.GetInt(PID_SYM_LIB, 0), repl.GetInt(PID_SYM_SYMBOL, 0), 0) IsNot Nothing Then
                            Dim t As New EplanProject.FunctionTemplate() With {.Definition = ct.Definition, .LibIndex = repl.GetInt(PID_SYM_LIB, 0), .Symbol = repl.GetInt(PID_SYM_SYMBOL, 0), .VariantNo = 0}
                            t.Designations.AddRange(ct.Designations)
                            t.Descriptions.AddRange(ct.Descriptions)
                            ct = t
                        End If
                    End If
                End If
            End If

            ' For definitions 200 to 299, a nonzero variant falls back to variant 0 when that
            ' variant exists.
            If ct.VariantNo <> 0 AndAlso ct.Definition >= 200 AndAlso ct.Definition < 300 AndAlso _project.SymbolVariant(ct.LibIndex, ct.Symbol, 0) IsNot Nothing Then
                Dim t As New EplanProject.FunctionTemplate() With {.Definition = ct.Definition, .LibIndex = ct.LibIndex, .Symbol = ct.Symbol, .VariantNo = 0}
                t.Designations.AddRange(ct.Designations)
                t.Descriptions.AddRange(ct.Descriptions)
                ct = t
            End If

            Dim hasWechselrInstance = (ct.Definition = 202)

            ' The first template stays at the start. Otherwise, a previous label span lowers
            ' bottom by that span plus nodeOffset. Without one, it drops by contactH, less 0.65
            ' after a 202, plus the previous clearance. A current 202 adds 0.3 either way; with
            ' defaults and no carry-over, the step is 3.35.
            If c > 0 Then
                If firstGap > 0 Then
                    bottom = bottom - (firstGap + nodeOffset + If(hasWechselrInstance, 0.3, 0))
                Else
                    bottom = bottom - (contactH + If(hasWechselrInstance, 0.3, 0) - If(firstagBottom, 0.65, 0) + firstNodeOffset)
                End If
            End If

            firstagBottom = hasWechselrInstance
            firstGap = 0
            firstNodeOffset = 0

            ' Variants 0 to 3 map to the next one in a cycle of four, and 4 and up map within the
            ' second group: 0→1, 3→0, 4→5, 7→4.
            Dim textVar = If(ct.VariantNo < 4, (ct.VariantNo + 1) Mod 4, 4 + (ct.VariantNo - 3) Mod 4)
            Dim graphics = _project.SymbolGraphics(ct.LibIndex, ct.Symbol, textVar)
            ' quarterTurn holds only when textVar has graphics and IsQuarterTurn accepts them
            ' against the graphics of the template's own variant.
            Dim quarterTurn = graphics IsNot Nothing AndAlso graphics.Count > 0 AndAlso IsQuarterTurn(_project.SymbolGraphics(ct.LibIndex, ct.Symbol, ct.VariantNo), graphics)

            Dim variantNos = _project.SymbolVariantNumbers(ct.LibIndex, ct.Symbol)
            Dim kontakteinfuegungSelector = -1
            ' If the symbol lists variants but none of textVar, its own variant or 0, the first
            ' listed variant is used. quarterTurn is then forced and that variant's graphics are
            ' taken. A selector of -1 means this case did not occur.
            If variantNos.Count > 0 Then
                If Not variantNos.Contains(textVar) AndAlso Not variantNos.Contains(ct.VariantNo) AndAlso Not variantNos.Contains(0) Then
                    kontakteinfuegungSelector = variantNos(0)
                    quarterTurn = True
                    graphics = _project.SymbolGraphics(ct.LibIndex, ct.Symbol, kontakteinfuegungSelector)
                End If
            End If

            ' With no inner sink, this VariantSink serves only to Map connection points and
            ' outline points.
            Dim kontakteinfuegungVar As VariantSink = If(kontakteinfuegungSelector >= 0, New VariantSink(Nothing, kontakteinfuegungSelector, textVar), Nothing)

            ' Maps connection point index (60861) to its scaled position; the first point seen for
            ' an index wins.
            Dim contactPositions As New Dictionary(Of Integer, PointD)

            Dim sym = _project.SymbolVariant(ct.LibIndex, ct.Symbol, If(kontakteinfuegungSelector >= 0, kontakteinfuegungSelector, If(quarterTurn, textVar, ct.VariantNo)))
            If sym IsNot Nothing Then
                For Each obm In sym.SubObjects
                    If obm.MarkerPid = 60823 AndAlso Not contactPositions.ContainsKey(obm.GetInt(60861, 0)) Then

                        Dim pt As PointD = obm.GetPointOrZero(PID_CP_POS)

                        If kontakteinfuegungVar IsNot Nothing Then
                            pt = kontakteinfuegungVar.Map(pt.X, pt.Y)
                        End If

                        ' Quarter-turn points are only scaled by 0.7. The others are also rotated,
                        ' (x, y) → (-0.7y, 0.7x), so (0, 10) becomes (-7, 0).
                        contactPositions(obm.GetInt(60861, 0)) = If(quarterTurn, New PointD(0.7 * pt.X, 0.7 * pt.Y), New PointD(-0.7 * pt.Y, 0.7 * pt.X))
                    End If
                Next
            End If

            Dim label24Margin As Double = 0
            Dim labelScale As Double = 1
            ' This needs at least three designations and three connection points. label24Margin is
            ' the highest Y among points whose index is a designation index. The span down to the
            ' lowest is capped at 3.35: a span of 6.7 gives labelScale 0.5 and firstGap 3.35. A
            ' nonzero firstGap skips the clearance search below.
            If ct.Designations.Count >= 3 AndAlso contactPositions.Count >= 3 Then
                Dim ys = Enumerable.Range(0, ct.Designations.Count).Where(Function(i) contactPositions.ContainsKey(i)).Select(Function(i) contactPositions(i).Y).ToList()
                If ys.Count > 0 Then
                    label24Margin = ys.Max()
                    Dim rawLabelSpan = label24Margin - ys.Min()
                    If rawLabelSpan > 3.35 Then _
                        labelScale = 3.35 / rawLabelSpan
                    firstGap = rawLabelSpan * labelScale
                End If
            End If

            Dim cpSink As IDrawSink = sink
            If labelScale < 1 Then
                Dim cpUncompressedBottomY As Double = firstGap / labelScale
                ' When compressing, the stretch is given the uncompressed band from bottom -
                ' firstGap/labelScale up to bottom, and the target band from bottom - firstGap up
                ' to bottom, so graphics squeeze to match the label positions.
                cpSink = New StretchSink(sink, -1000, bottom - cpUncompressedBottomY, 1000, bottom, -1000, bottom - firstGap, 1000, bottom, False, True)
            End If

            ' This offset puts the highest connection point at bottom.
            Dim cpYOffset As Double = bottom - label24Margin
            ' Quarter-turn uses the graphics chosen above, offset and scaled by 0.7, and re-mapped
            ' when a variant was forced. Otherwise the template's own variant is drawn through
            ' QuarterTurnSink with the same offset and scale.
            If quarterTurn Then
                Dim scaledSink As IDrawSink = New ScaledSink(New OffsetSink(cpSink, 0, cpYOffset), 0.7, False, False)

                If kontakteinfuegungSelector >= 0 Then
                    scaledSink = New VariantSink(scaledSink, kontakteinfuegungSelector, textVar)
                End If

                For Each instance In graphics
                    DrawInstance(instance, sheet, scaledSink)
                Next
            Else
                Dim rotSink As New QuarterTurnSink(cpSink, 0, cpYOffset, 0.7)
                For Each instance In _project.SymbolGraphics(ct.LibIndex, ct.Symbol, ct.VariantNo)
                    DrawInstance(instance, sheet, rotSink)
                Next
            End If

            ' Only without a label span: this finds the lowest drawn extent of line ends and
            ' circles, with circles taken as centre minus radius, scaled 0.7. Starting at 0 means
            ' only negative extents count. Example: label24Margin 0, lowest -3.5 gives
            ' firstNodeOffset 1.55.
            If firstGap = 0 Then
                Dim minCpTfe As Double = 0
                Dim cpSrcGfxs = If(quarterTurn, graphics, _project.SymbolGraphics(ct.LibIndex, ct.Symbol, ct.VariantNo))
                For Each instance In cpSrcGfxs
                    Dim cpInstance As New List(Of (PointD, Double))
                    If instance.TypeId = T_LINE Then
                        cpInstance.Add((instance.GetPointOrZero(60531), 0.0))
                        cpInstance.Add((instance.GetPointOrZero(60532), 0.0))
                    ElseIf instance.TypeId = T_CIRCLE Then
                        Dim radiusVector As PointD = instance.GetPointOrZero(60556)
                        cpInstance.Add((instance.GetPointOrZero(60555), Math.Sqrt(radiusVector.X * radiusVector.X + radiusVector.Y * radiusVector.Y)))
                    End If
                    For Each cpEnd In cpInstance
                        Dim pt As PointD = If(kontakteinfuegungVar IsNot Nothing, kontakteinfuegungVar.Map(cpEnd.Item1.X, cpEnd.Item1.Y), cpEnd.Item1)

                        ' Rotated graphics draw their source X as Y (0.7x), so the
                        ' non-quarter-turn case reads pt.X.
                        Dim cpSeen As Double = 0.7 * ((If(quarterTurn, pt.Y, pt.X)) - cpEnd.Item2)
                        minCpTfe = Math.Min(minCpTfe, cpSeen)
                    Next
                Next

                firstNodeOffset = Math.Max(0, label24Margin - minCpTfe - 1.95)
            End If

            ' ybottomKp is where the cross-reference goes. It defaults to bottom, or takes the
            ' first right-side (X > 0) connection point in designation order, mapped the same way
            ' as the labels.
            Dim ystartKp As Double = bottom
            Dim ybottomKp As Double = ystartKp

            If ct.Designations.Count >= 3 AndAlso contactPositions.Count >= 3 Then
                For n As Integer = 0 To ct.Designations.Count - 1
                    Dim cp As PointD
                    If contactPositions.TryGetValue(n, cp) AndAlso cp.X > 0 Then
                        ybottomKp = ystartKp + (cp.Y - label24Margin) * labelScale
                        Exit For
                    End If
                Next
            End If

            ' With enough connection points, each nonempty designation sits at its point's mapped
            ' Y, 3.8 to the right (align 4) or left (align 6) by side. Otherwise the first
            ' designation goes left and the second goes right, both at bottom.
            If LayerVisible(t1) AndAlso ct.Designations.Count >= 3 AndAlso contactPositions.Count >= 3 Then
                For n As Integer = 0 To ct.Designations.Count - 1
                    Dim cp As PointD
                    If Not String.IsNullOrEmpty(ct.Designations(n)) AndAlso contactPositions.TryGetValue(n, cp) Then
                        Dim rightSide As Boolean = cp.X > 0
                        DrawTextObject(contactTextSize, t1, New PointD(If(rightSide, 3.8, -3.8), ystartKp + (cp.Y - label24Margin) * labelScale), ct.Designations(n),
                                       ColorOf(contactTextSize, t1), LayerNameOf(t1), sink, 0, If(rightSide, 4, 6))
                    End If
                Next
            ElseIf LayerVisible(t1) Then
                If ct.Designations.Count > 0 AndAlso Not String.IsNullOrEmpty(ct.Designations(0)) Then
                    DrawTextObject(contactTextSize, t1, New PointD(-3.8, ystartKp), ct.Designations(0),
                                   ColorOf(contactTextSize, t1), LayerNameOf(t1), sink, 0, 6)
                End If
                If ct.Designations.Count > 1 AndAlso Not String.IsNullOrEmpty(ct.Designations(1)) Then
                    DrawTextObject(contactTextSize, t1, New PointD(3.8, ystartKp), ct.Designations(1),
                                   ColorOf(contactTextSize, t1), LayerNameOf(t1), sink, 0, 4)
                End If
            End If

            ' Candidates are f's other parts with the first designation as name and the same
            ' definition. If any description is nonempty, they must also match the template's
            ' library and symbol.
            If LayerVisible(t2) AndAlso ct.Designations.Count > 0 Then
                Dim pageName = ct.Designations(0)
                Dim template = ct
                Dim refParts As List(Of EdbRecord) = _project.OtherParts(f).Where(Function(x) pageName = x.GetString(PID_NAME) AndAlso
                                                                                               template.Definition = _project.FunctionDefinitionNumber(x)).ToList()
                If template.Descriptions.Any(Function(d) Not String.IsNullOrEmpty(d)) Then
                    refParts = refParts.Where(Function(x) x.GetInt(PID_SYM_LIB, 0) = template.LibIndex AndAlso
                                                          x.GetInt(PID_SYM_SYMBOL, 0) = template.Symbol).ToList()
                End If

                Dim refSheet As Sheet
                Dim refRecord As EdbRecord
                Dim refText As String
                ' With XrefJustOne, the earliest part by page order and then X is chosen, skipping
                ' used parts and those without a page. Its Id is recorded so later templates with
                ' the same name get the next one. If none qualifies, the list is left unfiltered.
                If _project.XrefJustOne Then
                    Dim first As EdbRecord = refParts.Where(Function(x) Not excludedIds.Contains(x.Id) AndAlso _project.PageOf(x) IsNot Nothing) _
                                                     .OrderBy(Function(x) _project.Pages.IndexOf(_project.PageOf(x))) _
                                                     .ThenBy(Function(x) x.GetPointOrZero(PID_SYM_POS).X) _
                                                     .FirstOrDefault()
                    If first IsNot Nothing Then
                        excludedIds.Add(first.Id)
                        refParts = New List(Of EdbRecord) From {first}
                    End If
                End If

                refSheet = Nothing
                refRecord = Nothing
                refText = ReferenceTo(refParts, f, refSheet, refRecord, False, Not _project.XrefJustOne, False, False)
                If Not String.IsNullOrEmpty(refText) Then
                    DrawTextObject(contactTextSize, t2, New PointD(terminalNameNumGap, ybottomKp), refText,
                                   ColorOf(contactTextSize, t2), LayerNameOf(t2), sink, 0, 4)
                    ' The link adds pos because the text position is relative to f. Its label
                    ' joins property 20010 of the target with the sheet's name.
                    If refSheet IsNot Nothing Then
                        AddLink(pos.X + terminalNameNumGap, pos.Y + ybottomKp, refText, TextHeight(contactTextSize, t2), 0, 4, refSheet,
                                refRecord.GetPointOrZero(PID_SYM_POS), _project.ResolveFunctionProperty(20010, 0, refRecord, 0) & " on " & refSheet.ToString())
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws, from mark point 61802, a vertical divider of ContactTableHeight and a rule 3.2 below
    ''' spanning ContactTableWidth. The headings sit left of the divider (align 9) and right of it
    ''' (align 7). References then fill rows beneath, each column counting its own rows.
    ''' </summary>
    Private Sub DrawTableContactImage(ByVal mark As EdbSubObject, ByVal f As EdbRecord, ByVal templates As List(Of EplanProject.FunctionTemplate),
                                      ByVal sink As IDrawSink)

        Dim origin As PointD = mark.GetPointOrZero(61802)
        Dim tableWidth As Double = _project.ContactTableWidth
        Dim tableHeight As Double = _project.ContactTableHeight
        Dim markLayer As EdbRecord = _project.Layer(mark.GetInt(60411, 460))
        Dim refLayer As EdbRecord = _project.Layer(440)
        Dim lineObj As New EdbSubObject With {.Kind = T_LINE}
        Dim lineW As Double = LineWidth(lineObj, markLayer)
        Dim lineColor As Color = GraphicColorOf(lineObj, markLayer)
        Dim markLayerName As String = LayerNameOf(markLayer)
        sink.DrawLine(origin.X, origin.Y, origin.X, origin.Y - tableHeight, lineW, 0, lineColor, markLayerName)
        sink.DrawLine(origin.X - tableWidth / 2, origin.Y - 3.2, origin.X + tableWidth / 2, origin.Y - 3.2, lineW, 0, lineColor, markLayerName)

        Dim textObj As New EdbSubObject With {.Kind = T_PROPTEXT}
        Dim markTextHeight As Double = TextHeight(textObj, markLayer)
        If Not String.IsNullOrEmpty(_project.ContactTableHeadingNO) Then
            ' Heading Y drops by 0.254 of the text height; a height of 2.5 lowers it by 0.635.
            DrawTextObject(textObj, markLayer, New PointD(origin.X - 1.3, origin.Y - 1.88 - 0.254 * markTextHeight), _project.ContactTableHeadingNO,
                           ColorOf(textObj, markLayer), markLayerName, sink, 0, 9)
        End If
        If Not String.IsNullOrEmpty(_project.ContactTableHeadingNC) Then
            DrawTextObject(textObj, markLayer, New PointD(origin.X + 0.8, origin.Y - 1.88 - 0.254 * markTextHeight), _project.ContactTableHeadingNC,
                           ColorOf(textObj, markLayer), markLayerName, sink, 0, 7)
        End If

        If LayerVisible(refLayer) Then
            Dim refTextHeight As Double = TextHeight(textObj, refLayer)
            Dim pos As PointD = f.GetPointOrZero(PID_SYM_POS)
            ' The two counters advance separately, so each column fills downward without gaps.
            Dim noRow As Integer = 0
            Dim ncRow As Integer = 0
            For Each template In templates
                If template.Designations.Count <> 0 Then
                    Dim name = template.Designations(0)
                    Dim refParts As IEnumerable(Of EdbRecord) = _project.OtherParts(f).Where(Function(x) name = x.GetString(PID_NAME) AndAlso
                                                                                                          template.Definition = _project.FunctionDefinitionNumber(x))
                    Dim refSheet As Sheet = Nothing
                    Dim refRecord As EdbRecord = Nothing
                    ' Unlike the path image, all matching parts go to ReferenceTo, with no
                    ' exclusion set and no library or symbol filter.
                    Dim refText As String = ReferenceTo(refParts, f, refSheet, refRecord, False, Not _project.XrefJustOne, False, False)
                    If Not String.IsNullOrEmpty(refText) Then
                        ' Definition 202 fills only the right column, 203 fills both with the same
                        ' text, and every other definition fills only the left.
                        Dim columns As New List(Of Boolean)
                        If template.Definition <> 202 Then
                            columns.Add(True)
                        End If
                        If template.Definition = 202 OrElse template.Definition = 203 Then
                            columns.Add(False)
                        End If
                        For Each isNo As Boolean In columns
                            Dim row As Integer = If(isNo, noRow, ncRow)
                            ' Row Y is origin.Y - 5.57 - row×2.88 - 0.254×text height; row 1 at
                            ' height 2.5 lands 9.085 below origin.
                            Dim at As New PointD(If(isNo, origin.X - 1.3, origin.X + 0.8), origin.Y - 5.57 - row * 2.88 - 0.254 * refTextHeight)
                            Dim align As Integer = If(isNo, 9, 7)
                            DrawTextObject(textObj, refLayer, at, refText, ColorOf(textObj, refLayer), LayerNameOf(refLayer), sink, 0, align)
                            If refSheet IsNot Nothing Then
                                ' at is relative to f's position, so pos is added to place the
                                ' link on the sheet.
                                AddLink(pos.X + at.X, pos.Y + at.Y, refText, refTextHeight, 0, align, refSheet,
                                        refRecord.GetPointOrZero(PID_SYM_POS), _project.ResolveFunctionProperty(20010, 0, refRecord, 0) & " on " & refSheet.ToString())
                            End If
                            If isNo Then
                                noRow += 1
                            Else
                                ncRow += 1
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub

#End Region
End Class

End Namespace
