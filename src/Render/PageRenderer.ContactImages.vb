' Draws a device's contact image: a row of contact symbols laid out left to right from a marked
' origin, each labelled with its pin designations and followed by a cross-reference text to the
' matching part. DrawContactImage finds the mark, gathers and narrows the device's function
' templates, then draws each template through an OffsetSink and advances a running X so the images
' do not overlap. DrawContactReference picks the part a template refers to and places the
' reference text and link under the image. The remaining functions decide whether a device has a
' component or path contact image. They look for kind-100 sub-objects on the device or its symbol
' variant and tell them apart by property 61801.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

Partial Public Class PageRenderer

    ''' <summary>
    ''' When no ownMark is passed, the mark is taken from the variant record. It must be a kind-100
    ''' sub-object whose property 61801 equals exactly 16. Nothing is drawn without a mark on a
    ''' visible layer.
    ''' </summary>
    Private Sub DrawContactImage(variantRec As EdbRecord, f As EdbRecord, sheet As Sheet, sink As IDrawSink, Optional ownMark As EdbSubObject = Nothing)
        Dim context As New ContactImageContext()
        context.Renderer = Me
        context.Device = f
        Dim mark As EdbSubObject = ownMark
        If mark Is Nothing AndAlso variantRec IsNot Nothing Then
            mark = variantRec.SubObjects.FirstOrDefault(Function(so) so.Kind = 100 AndAlso so.GetInt(61801, 0) = 16)
        End If
        Dim horizontal As HAlign
        Dim vertical As VAlign
        ' The mark's layer comes from property 60411, defaulting to layer 460 when the property is
        ' absent.
        If mark IsNot Nothing AndAlso LayerVisible(_project.Layer(mark.GetInt(60411, 460))) Then
            Dim templates As List(Of EplanProject.FunctionTemplate) = _project.ContactTemplates(context.Device, False)
            ' Contacts without a template are appended after the templated ones, so they are drawn
            ' to the right of them.
            templates = templates.Concat(_project.UntemplatedContacts(context.Device, templates)).ToList()
            ' Area filtering runs only when a current sheet is set. Templates are narrowed only if
            ' at least one other part matches the sub-device test; otherwise every template is
            ' kept.
            If _sheet IsNot Nothing Then
                Dim area As New AreaFilter()
                area.Context = context
                area.IsActive = SizeBox(area.Context.Device, area.LeftOffset, area.BottomOffset, area.RightOffset, area.TopOffset)
                area.Center = area.Context.Device.GetPointOrZero(PID_SYM_POS)
                area.RecordPredicate = AddressOf area.InsideArea
                area.Records = _project.OtherParts(area.Context.Device).Where(AddressOf area.MatchesSubDevice).ToList()
                If area.Records.Count > 0 Then
                    templates = templates.Where(AddressOf area.MatchesTemplate).ToList()
                End If
            End If
            If templates.Count <> 0 Then
                ' Without property 61802 on the mark, the origin falls back to 8 units right of
                ' the rightmost connection point in the variant. For example, pins at X 0 and 5
                ' give origin (13, 0). With no pins it stays at the zero point.
                Dim origin As PointD = mark.GetPointOrZero(61802)
                If Not mark.Has(61802) AndAlso variantRec IsNot Nothing Then
                    Dim pinXs As List(Of Double) = variantRec.SubObjects.Where(Function(so) so.MarkerPid = 60823).Select(Function(so) so.GetPointOrZero(PID_CP_POS).X).ToList()
                    If pinXs.Count > 0 Then
                        origin = New PointD(pinXs.Max() + 8.0, 0.0)
                    End If
                End If
                Dim nextX As Double = origin.X
                Dim others As List(Of EdbRecord) = _project.OtherParts(context.Device)
                ' The binary If takes the renderer option when it is not Nothing and otherwise
                ' falls back to the project setting.
                Dim connected As Boolean = If(Options.ConnectedTextPlacement, _project.ConnectedTextPlacement)
                ' Only designation texts whose property 60953 equals this side value are drawn: 1
                ' in connected mode, 2 otherwise.
                Dim textSide As Integer = If(connected, 1, 2)
                ' True if any template's symbol graphic has a negative X in one of the four point
                ' properties.
                Dim reachesLeft As Boolean = templates.Any(Function(tt)
                                                               Dim symbolGraphics As List(Of EdbRecord) = _project.SymbolGraphics(tt.LibIndex, tt.Symbol, tt.VariantNo)
                                                               Return symbolGraphics.Any(Function(g)
                                                                                             Dim filter As New GraphicPidFilter()
                                                                                             filter.Record = g
                                                                                             Return New Integer() {60531, 60532, 61651, 61652}.Any(AddressOf filter.HasNegativeX)
                                                                                         End Function)
                                                           End Function)
                ' The one-unit pad is used only in unconnected mode with unturned references and
                ' some template reaching left of zero. It is added both before each image and
                ' after it.
                Dim leftPad As Double = If(Not connected AndAlso Not _project.ContactImageReferencesTurned AndAlso reachesLeft, 1.0, 0.0)
                For Each template As EplanProject.FunctionTemplate In templates
                    ' Only templates with a symbol, at least one designation and a Definition in
                    ' 200..299 are matched against an actual part.
                    If Not template.SymbolMissing AndAlso template.Designations.Count > 0 AndAlso template.Definition >= 200 AndAlso template.Definition < 300 Then
                        Dim partState As New ContactPartState()
                        partState.Context = context
                        partState.Designation = template.Designations(0)
                        partState.Definition = template.Definition
                        Dim part As EdbRecord = others.FirstOrDefault(AddressOf partState.MatchesSymbol)
                        If part IsNot Nothing Then
                            ' The template is swapped for the part's own symbol when the library
                            ' or symbol differs, or when the template's variant is not 0. The swap
                            ' happens only if variant 0 of that symbol exists. Designations and
                            ' descriptions carry over unchanged.
                            If part.GetInt(PID_SYM_LIB, 0) <> template.LibIndex OrElse part.GetInt(PID_SYM_SYMBOL, 0) <> template.Symbol OrElse template.VariantNo <> 0 Then
                                If _project.SymbolVariant(part.GetInt(PID_SYM_LIB, 0), part.GetInt(PID_SYM_SYMBOL, 0), 0) IsNot Nothing Then
                                    Dim replacement As New EplanProject.FunctionTemplate() With {.Definition = template.Definition, .LibIndex = part.GetInt(PID_SYM_LIB, 0), .Symbol = part.GetInt(PID_SYM_SYMBOL, 0), .VariantNo = 0}
                                    replacement.Designations.AddRange(template.Designations)
                                    replacement.Descriptions.AddRange(template.Descriptions)
                                    template = replacement
                                End If
                            End If
                        End If
                    End If
                    Dim symbolRec As EdbRecord = _project.SymbolVariant(template.LibIndex, template.Symbol, template.VariantNo)
                    Dim graphics As List(Of EdbRecord) = _project.SymbolGraphics(template.LibIndex, template.Symbol, template.VariantNo)
                    ' A template is skipped, without advancing nextX, when it has neither a
                    ' variant record nor graphics.
                    If symbolRec IsNot Nothing OrElse graphics.Count <> 0 Then
                        ' minX and maxX start at 0, so the computed span always includes X = 0
                        ' even if every pin lies on one side.
                        Dim maxX As Double = 0.0
                        Dim minX As Double = 0.0
                        For Each graphic As EdbRecord In graphics
                            For Each pid As Integer In New Integer() {60531, 60532, 61651, 61652}
                                Dim pinPoint As PointD? = graphic.GetPoint(pid)
                                If pinPoint.HasValue Then
                                    maxX = Math.Max(maxX, pinPoint.Value.X)
                                    minX = Math.Min(minX, pinPoint.Value.X)
                                End If
                            Next
                        Next
                        ' In unconnected mode the image is shifted so its leftmost pin lands at
                        ' nextX + leftPad. For example, nextX 10, leftPad 1 and minX -2 give
                        ' offsetX 13, putting that pin at 11.
                        Dim offsetX As Double = nextX + If(connected, ContactImageLeft, leftPad - minX)
                        Dim offset As New OffsetSink(sink, offsetX, origin.Y)
                        ' A template with a missing symbol is drawn as a 1.8-unit cross centred
                        ' between minX and maxX on the layer-460 colour 1.
                        If template.SymbolMissing Then
                            Dim midX As Double = (minX + maxX) / 2.0
                            Dim crossColor As Color = EplanColor(1)
                            offset.DrawLine(midX - 0.9, -0.9, midX + 0.9, 0.9, 0.25, 0, crossColor, LayerNameOf(_project.Layer(460)))
                            offset.DrawLine(midX - 0.9, 0.9, midX + 0.9, -0.9, 0.25, 0, crossColor, LayerNameOf(_project.Layer(460)))
                            nextX = offsetX + maxX + leftPad + ContactImageGap
                        Else
                            For Each item As EdbRecord In graphics
                                DrawInstance(item, sheet, offset)
                            Next
                            If symbolRec IsNot Nothing Then
                                ' Pins are keyed by property 60861. When two pins share a key, the
                                ' first one found keeps its position.
                                Dim pinPositions As New Dictionary(Of Integer, PointD)()
                                For Each pin As EdbSubObject In symbolRec.SubObjects
                                    If pin.MarkerPid = 60823 AndAlso Not pinPositions.ContainsKey(pin.GetInt(60861, 0)) Then
                                        pinPositions(pin.GetInt(60861, 0)) = pin.GetPointOrZero(PID_CP_POS)
                                    End If
                                Next
                                For Each textObj As EdbSubObject In symbolRec.SubObjects
                                    If textObj.Kind = T_PROPTEXT AndAlso textObj.GetInt(60953, 0) = textSide AndAlso EplanProject.NormalizePid(textObj.GetInt(60771, 0)) = 20028 Then
                                        Dim index As Integer = textObj.GetInt(60772, 0)
                                        Dim pinPos As PointD
                                        ' Text index n is 1-based: it uses designation n-1 and the
                                        ' pin keyed n-1. For example, index 2 uses Designations(1)
                                        ' and pin key 1. Empty designations and indexes without a
                                        ' pin are skipped.
                                        If index >= 1 AndAlso index <= template.Designations.Count AndAlso Not String.IsNullOrEmpty(template.Designations(index - 1)) AndAlso pinPositions.TryGetValue(index - 1, pinPos) Then
                                            Dim textLayer As EdbRecord = _project.Layer(textObj.GetInt(60411, -1))
                                            If IsVisible(textObj) AndAlso LayerVisible(textLayer) Then
                                                Dim textPos As PointD = textObj.GetPointOrZero(60501)
                                                ' Texts not relative to a connection point are
                                                ' positioned from the symbol origin instead of the
                                                ' pin.
                                                If Not CpRelativeText(textObj) Then
                                                    pinPos = New PointD(0.0, 0.0)
                                                End If
                                                DrawTextObject(textObj, textLayer, New PointD(pinPos.X + textPos.X, pinPos.Y + textPos.Y), template.Designations(index - 1), ColorOf(textObj, textLayer), LayerNameOf(textLayer), offset, 0.0, JustificationOf(textObj, textLayer))
                                                ' In unconnected mode a left-justified designation
                                                ' widens maxX by its measured width. The next image
                                                ' then starts after the text rather than after the
                                                ' last pin.
                                                If Not connected Then
                                                    Justification(JustificationOf(textObj, textLayer), horizontal, vertical)
                                                    If horizontal = HAlign.Left Then
                                                        maxX = Math.Max(maxX, pinPos.X + textPos.X + TextLayout.Measure(template.Designations(index - 1), TextHeight(textObj, textLayer), FontStyle.Regular))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' The reference text is centred using a left reach of -2.4 in
                            ' connected mode and 0 otherwise. It is drawn on the outer sink
                            ' because offsetX is passed explicitly.
                            DrawContactReference(template, context.Device, offsetX, origin.Y, minX, maxX, sink, If(connected, -2.4, 0.0))
                            ' The next image starts after this image's right edge plus the pad and
                            ' ContactImageGap.
                            nextX = offsetX + maxX + leftPad + ContactImageGap
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reference texts are drawn only when layer 440 is visible. Candidates are other parts of the
    ''' device that satisfy the template's definition test.
    ''' </summary>
    Private Sub DrawContactReference(t As EplanProject.FunctionTemplate, f As EdbRecord, ox As Double, oy As Double, left As Double, right As Double, sink As IDrawSink, Optional leftReach As Double = -2.4)
        Dim state As New ContactReferenceState()
        state.Template = t
        Dim refLayer As EdbRecord = _project.Layer(440)
        If LayerVisible(refLayer) Then
            Dim candidates As IEnumerable(Of EdbRecord) = _project.OtherParts(f).Where(AddressOf state.MatchesDefinition)
            state.Designation = If(state.Template.Designations.Count > 0, state.Template.Designations(0), Nothing)
            ' The list is restricted to parts whose name matches the first designation when any
            ' match exists or any candidate carries a name. It can therefore become empty. When no
            ' candidate is named, all candidates are kept.
            If Not String.IsNullOrEmpty(state.Designation) Then
                Dim named As List(Of EdbRecord) = candidates.Where(AddressOf state.MatchesDesignationText).ToList()
                If named.Count > 0 OrElse candidates.Any(Function(rec) Not String.IsNullOrEmpty(rec.GetStrings(PID_NAME).FirstOrDefault())) Then
                    candidates = named
                End If
            End If
            ' Description filtering applies only if at least one description is non-empty.
            If state.Template.Descriptions.Any(Function(d) Not String.IsNullOrEmpty(d)) Then
                candidates = candidates.Where(AddressOf state.MatchesStandsFor).ToList()
            End If
            Dim targetSheet As Sheet = Nothing
            Dim target As EdbRecord = Nothing
            ' targetSheet and target start as Nothing and are read after this call. A link is
            ' added only when a sheet comes back in targetSheet.
            Dim text As String = ReferenceTo(candidates, f, targetSheet, target, False, False, False, False)
            If Not String.IsNullOrEmpty(text) Then
                ' The text is centred over the span from min(left, leftReach) to right, then moved
                ' 0.11 left. For example, left 0, right 5 and leftReach -2.4 give ox + 1.19.
                Dim textX As Double = ox + (Math.Min(left, leftReach) + right) / 2.0 - 0.11
                Dim baseY As Double = oy - 6.041
                Dim textObj As New EdbSubObject() With {.Kind = T_PROPTEXT}
                Dim turned As Boolean = _project.ContactImageReferencesTurned
                ' The extra property is added before TextHeight and drawing, so both use the
                ' turned text object.
                If turned Then
                    textObj.Add(New EdbProp() With {.Pid = 60962, .TypeCode = 6, .Value = 1.5707963267948966})
                End If
                Dim height As Double = TextHeight(textObj, refLayer)
                ' Unturned text is lowered by LineArrowLength and uses justification 5; turned
                ' text stays at baseY with 6.
                Dim textY As Double = If(turned, baseY, baseY - LineArrowLength)
                Dim justify As Integer = If(turned, 6, 5)
                DrawTextObject(textObj, refLayer, New PointD(textX, textY), text, ColorOf(textObj, refLayer), LayerNameOf(refLayer), sink, 0.0, justify)
                If targetSheet IsNot Nothing Then
                    Dim devicePos As PointD = f.GetPointOrZero(PID_SYM_POS)
                    ' The link position adds the device's symbol position to textX and textY,
                    ' since these were computed relative to the device. The link label is property
                    ' 20010 of the target followed by " on " and the sheet.
                    AddLink(devicePos.X + textX, devicePos.Y + textY, text, height, If(turned, T_ROUNDRECT, 0), justify, targetSheet, target.GetPointOrZero(PID_SYM_POS), _project.ResolveFunctionProperty(20010, 0, target, 0) & " on " & targetSheet.ToString())
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches any kind-100 sub-object with bit 16 of property 61801 set on the device itself. The
    ''' symbol check in HasComponentContactImage instead requires the value to equal 16 exactly.
    ''' </summary>
    Private Shared Function OwnComponentContactMark(f As EdbRecord) As EdbSubObject
        Return f.SubObjects.FirstOrDefault(Function(so) so.Kind = 100 AndAlso (so.GetInt(61801, 0) And 16) <> 0)
    End Function

    ''' <summary>
    ''' The device's own mark wins. Otherwise the answer comes from its symbol variant, and is False
    ''' when the device has no symbol or the variant is not found.
    ''' </summary>
    Private Function HasComponentContactImage(f As EdbRecord) As Boolean
        If OwnComponentContactMark(f) IsNot Nothing Then
            Return True
        ElseIf Not HasSymbol(f) Then
            Return False
        Else
            Dim symbolRec As EdbRecord = _project.SymbolVariant(f.GetInt(PID_SYM_LIB, 0), f.GetInt(PID_SYM_SYMBOL, 0), f.GetInt(PID_SYM_VARIANT, 0))
            Return If(symbolRec IsNot Nothing, symbolRec.SubObjects.Any(Function(so) so.Kind = 100 AndAlso so.GetInt(61801, 0) = 16), False)
        End If
    End Function

    ''' <summary>
    ''' A path contact image needs a path mark and at least one contact, templated or not. The
    ''' untemplated lookup runs only when ContactTemplates returns none.
    ''' </summary>
    Private Function HasPathContactImage(f As EdbRecord) As Boolean
        Dim symbolRec As EdbRecord = If(HasSymbol(f), _project.SymbolVariant(f.GetInt(PID_SYM_LIB, 0), f.GetInt(PID_SYM_SYMBOL, 0), f.GetInt(PID_SYM_VARIANT, 0)), Nothing)
        If PathContactMark(symbolRec, f) Is Nothing Then
            Return False
        End If
        Dim templates As List(Of EplanProject.FunctionTemplate) = _project.ContactTemplates(f, True)
        Return templates.Count > 0 OrElse _project.UntemplatedContacts(f, templates).Count > 0
    End Function

    ''' <summary>
    ''' The device's own kind-100 mark with bit 16 clear takes priority. Otherwise a variant mark
    ''' whose property 61801 is exactly 0 is used. Nothing comes back when neither exists.
    ''' </summary>
    Private Function PathContactMark(variantRec As EdbRecord, f As EdbRecord) As EdbSubObject
        Dim own As EdbSubObject = f.SubObjects.FirstOrDefault(Function(so) so.Kind = 100 AndAlso (so.GetInt(61801, 0) And 16) = 0)
        If own IsNot Nothing Then
            Return own
        End If
        If variantRec IsNot Nothing Then
            Dim inherited As EdbSubObject = variantRec.SubObjects.FirstOrDefault(Function(so) so.Kind = 100 AndAlso so.GetInt(61801, 0) = 0)
            If inherited IsNot Nothing Then
                Return inherited
            End If
        End If
        Return Nothing
    End Function
End Class
End Namespace
