' Draws text objects and symbol-based function graphics onto an IDrawSink. DrawTextObject works
' out font size, wrapping, angle, justification, style, colour and scale from the property set and
' its layer. It then passes the lines to DrawTextLines and any frame to DrawTextFrame.
' DrawFunction sets the shared _representationColor for the length of DrawFunctionCore, which
' offsets, scales or stretches the sink before drawing library graphics, sub-objects, contact
' images and a referenced block. DrawSymbolGraphics overrides the shared _symbolColor and
' _symbolLineType from the per-node tables and restores them in a Finally, so DrawInstance sees
' the overrides only while one symbol is drawn.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer


    '  Connection point direction (bit mask)

    '  Layer of connections

    ''' <summary>Draws a text with its orientation, justification, style,
    '''   colour and scale
    '''   - The text angle is passed through as a continuous angle
    '''   - texts with a text box width are wrapped to that width
    ''' </summary>
    Private Sub DrawTextObject(p As EdbPropertySet, layerRec As EdbRecord,
                               pos As PointD, txt As String, col As Color,
                               layerName As String, sink As IDrawSink,
                               Optional extraRotationDeg As Double = 0.0,
                               Optional justify As Integer = 0)
        Dim textHAlign As HAlign, textVAlign As VAlign
        '  Text height and font style, also used to measure the lines
        Dim measurer As New TextMeasurer()

        '  Tabs are drawn as blanks
        If txt IsNot Nothing AndAlso txt.IndexOf(ControlChars.Tab) >= 0 Then
            ' Tabs are replaced before wrapping and measuring, so each tab counts as one blank
            ' when line widths are computed.
            txt = txt.Replace(ControlChars.Tab, " "c)
        End If

        ' The font size must be set here, before wrapping, because Wrap, Clip and the baseline
        ' justification offsets all read measurer.FontSize.
        measurer.FontSize = TextHeight(p, layerRec)

        '  Wrap the text according to the text box width
        Dim boxWidth As Double = p.GetDouble(60967, 0.0)
        ' A record is tested by TypeId and a sub-object by Kind. Any other property set counts as
        ' not a text.
        Dim pIsText As Boolean = If(TypeOf p Is EdbRecord,
            DirectCast(p, EdbRecord).TypeId = T_TEXT OrElse DirectCast(p, EdbRecord).TypeId = T_TEXTBOX,
            TypeOf p Is EdbSubObject AndAlso (DirectCast(p, EdbSubObject).Kind = T_TEXT OrElse DirectCast(p, EdbSubObject).Kind = T_TEXTBOX))
        '  With a frame flag the T_CONNPOINT bit decides, else only texts wrap
        Dim fitsOwn As Boolean = If(p.Has(60404), (p.GetInt(60404, 0) And T_CONNPOINT) <> 0, pIsText)
        ' Wrapping needs a positive box width and style bit 16. Within it, bits 1 and 2 build the
        ' bold/italic style used only for measuring the wrap, and bit 64 is passed on as Wrap's
        ' fourth argument.
        If boxWidth > 0.0 AndAlso (p.GetInt(60965, 0) And 16) <> 0 Then
            If fitsOwn Then
                Dim fs0 As FontStyle = If((p.GetInt(60965, 0) And 1) <> 0, FontStyle.Bold, FontStyle.Regular)
                If (p.GetInt(60965, 0) And 2) <> 0 Then fs0 = fs0 Or FontStyle.Italic
                txt = TextLayout.Wrap(txt, boxWidth, measurer.FontSize,
                    (p.GetInt(60965, 0) And 64) <> 0, fs0)
                '  The wrapped text is additionally clipped to the box height
                If (p.GetInt(60965, 0) And T_CIRCLE) <> 0 Then txt = TextLayout.Clip(txt, p.GetDouble(60968, 0.0), measurer.FontSize)
            End If
        End If

        '  Text angle in degrees + extra rotation (block path instance transform)
        Dim ang As Double = TextAngle(p) * 180.0 / Math.PI + extraRotationDeg

        '  Justification: 13..15 are baseline justifications; the text is
        '  shifted along the text direction by +2 heights (15) or -2 heights (13)
        '  and perpendicular to it by a part of the height
        Dim just As Integer = If(justify > 0, justify, JustificationOf(p, layerRec))
        ' For 13..15 the general mapping is overridden below. Example: just = 15, FontSize 3.5
        ' gives dh = 7 and dv = -0.75 * min(3.5, 2.5) = -1.875. At angle 0 the point moves by (+7,
        ' -1.875); at 90° it moves by (+1.875, +7).
        Justification(just, textHAlign, textVAlign)
        If just >= 13 AndAlso just <= 15 Then
            ' Maps 13, 14 and 15 onto the HAlign values 0, 1 and 2.
            textHAlign = CType(just - 13, HAlign)
            textVAlign = VAlign.Baseline
            Dim dh As Double = 0.0
            If just = 15 Then
                dh = 2.0 * measurer.FontSize
            ElseIf just = 13 Then
                dh = -2.0 * measurer.FontSize
            End If
            ' The perpendicular shift is capped at 0.75 * 2.5 = 1.875, however large the text.
            Dim dv As Double = -0.75 * Math.Min(measurer.FontSize, 2.5)
            Dim ra As Double = ang * Math.PI / 180.0
            ' Rotates the local offset (dh, dv) by the text angle before adding it to the anchor.
            pos = New PointD(pos.X + dh * Math.Cos(ra) - dv * Math.Sin(ra),
                             pos.Y + dh * Math.Sin(ra) + dv * Math.Cos(ra))
        End If

        '  Text style bits
        Dim styleBits As Integer = p.GetInt(60965, 0)
        ' The style is rebuilt from the same bits as fs0, but it also adds underline (bit 4). This
        ' style is what DrawTextLines and the frame width measurement use.
        measurer.Style = FontStyle.Regular
        If (styleBits And 1) <> 0 Then measurer.Style = measurer.Style Or FontStyle.Bold
        If (styleBits And 2) <> 0 Then measurer.Style = measurer.Style Or FontStyle.Italic
        If (styleBits And 4) <> 0 Then measurer.Style = measurer.Style Or FontStyle.Underline
        '  Own text colour of the text element
        Dim textColor As Integer = p.GetInt(60964, -1)
        ' Only a positive own colour replaces the passed colour, and only when layer colours are
        ' enabled. The default -1 keeps col.
        If textColor > 0 AndAlso Options.UseLayerColors Then
            col = EplanColor(textColor)
        End If
        '  Text scale in percent, else the scale of the layer
        Dim textScale As Double = p.GetDouble(64000,
            If(layerRec Is Nothing, 100.0, layerRec.GetDouble(64000, 100.0))) / 100.0
        ' Example: 150 becomes 1.5. A value of zero or less, or above 2000 percent, falls back to
        ' 1.0. Without a layer the default is 100.
        If textScale <= 0.0 OrElse textScale > 20.0 Then textScale = 1.0

        '  Text with a round frame: text and frame are shifted apart along
        '  the text direction
        Dim wrapB As Boolean = Not HasTextFrame(p, ang) AndAlso
            (styleBits And 2048) <> 0 AndAlso Not String.IsNullOrEmpty(txt) AndAlso RoundTextFrame(p)
        Dim pText As PointD = pos, pFrame As PointD = pos
        If wrapB AndAlso textHAlign <> HAlign.Center Then
            ' wrapW is half the frame height, i.e. the radius of a round end. Example: 2 lines,
            ' FontSize 2.5, scale 1 gives 2 * 1.5 * 2.5 / 2 = 3.75. Left-aligned text then gets d
            ' = +3.75, right-aligned text d = -3.75, and centred text is not shifted.
            Dim wrapW As Double = txt.Replace(ChrW(13) & ChrW(10), ChrW(10)).Split(ChrW(10)).Length *
                1.5 * measurer.FontSize * textScale / 2.0
            Dim d As Double = If(textHAlign = HAlign.Left, wrapW, -wrapW)
            Dim ra As Double = ang * Math.PI / 180.0
            ' The field _capsuleInRow chooses which point moves: the text moves forward by d, or
            ' the frame moves back by d. The other point stays at pos.
            If _capsuleInRow Then
                pText = New PointD(pos.X + d * Math.Cos(ra), pos.Y + d * Math.Sin(ra))
            Else
                pFrame = New PointD(pos.X - d * Math.Cos(ra), pos.Y - d * Math.Sin(ra))
            End If
        End If

        ' The text is drawn before any frame. textScale only spaces the lines; it does not change
        ' the glyph height h.
        DrawTextLines(sink, pText, txt, measurer.FontSize, ang, textHAlign, textVAlign, col, layerName, measurer.Style, textScale)

        ' A box-size frame takes precedence and ends the method, so the style-2048 frame below is
        ' never drawn as well.
        If HasTextFrame(p, ang) Then
            '  Text frame with the size of the text box
            DrawTextFrame(p, layerRec, pos, ang, textHAlign, textVAlign, col, layerName, sink)
            Return
        End If

        '  Text box frame: the width is the longest line + 0.5 text heights,
        '  the height 1.5 scaled text heights per line
        If (styleBits And 2048) <> 0 AndAlso Not String.IsNullOrEmpty(txt) Then
            ' CR/LF is normalised to LF, so the line count matches the split used in
            ' DrawTextLines.
            Dim lines As String() = txt.Replace(ChrW(13) & ChrW(10), ChrW(10)).Split(ChrW(10))
            Dim w As Double = lines.Max(New Func(Of String, Double)(AddressOf measurer.MeasureWidth)) + 0.5 * measurer.FontSize
            ' Example: 2 lines at FontSize 2.5 and scale 1 give h = 7.5. A round frame then gets
            ' the width 21.25 - 1.25 + 7.5 = 27.5, since the padding is swapped for two end radii
            ' of h / 2.
            Dim h As Double = lines.Length * 1.5 * measurer.FontSize * textScale
            If RoundTextFrame(p) Then
                '  Round frame: the round ends are added to the width
                DrawTextFrame(p, layerRec, pFrame, ang, textHAlign, textVAlign, col, layerName, sink, w - 0.5 * measurer.FontSize + h, h, True)
            Else
                '  Rectangular frame
                DrawTextFrame(p, layerRec, pos, ang, textHAlign, textVAlign, col, layerName, sink, w, h)
            End If
        End If
    End Sub

    '  Text box frame with round ends: frame flag T_TABLE or a title block text
    Private Shared Function RoundTextFrame(p As EdbPropertySet) As Boolean
        ' Either flag bit T_TABLE in property 60969, or a normalised value of 60771 equal to
        ' 24351, selects round ends.
        Return (p.GetInt(60969, 0) And T_TABLE) <> 0 OrElse
            GalriLia.Model.EplanProject.NormalizePid(p.GetInt(60771, 0)) = 24351
    End Function

    '  The text has a frame of the text box size (flags and both box sizes set)
    Private Shared Function HasTextFrame(p As EdbPropertySet,
                                         angDeg As Double) As Boolean
        ' All four conditions must hold: style bit 512, the T_CIRCLE bit in 60404, and a positive
        ' stored box width and height.
        Return (p.GetInt(60965, 0) And 512) <> 0 AndAlso (p.GetInt(60404, 0) And T_CIRCLE) <> 0 AndAlso p.GetDouble(60967, 0.0) > 0 AndAlso p.GetDouble(60968, 0.0) > 0
    End Function

    Private Shared Sub DrawTextFrame(p As EdbPropertySet, layerRec As EdbRecord,
                                 pos As PointD, angDeg As Double,
                                 ha As HAlign, va As VAlign, col As Color,
                                 layerName As String, sink As IDrawSink,
                                 Optional boxW As Double = 0, Optional boxH As Double = 0,
                                 Optional roundEnds As Boolean = False)
        ' An explicit positive size overrides the stored box size. The default 0 means the values
        ' of 60967 and 60968 are used.
        Dim wBox As Double = If(boxW > 0, boxW, p.GetDouble(60967, 0.0))
        Dim hBox As Double = If(boxH > 0, boxH, p.GetDouble(60968, 0.0))
        '  Box anchored at the text point according to the justification
        Dim x0 As Double, x1 As Double, y0 As Double, y1 As Double
        ' The anchor sits on the box edge named by the alignment: Left puts the box to the +x side
        ' of the point, Center centres it, and Right (or any other value) puts it to the -x side.
        Select Case ha
            Case HAlign.Left : x0 = 0 : x1 = wBox
            Case HAlign.Center : x0 = -wBox / 2 : x1 = wBox / 2
            Case Else : x0 = -wBox : x1 = 0
        End Select
        ' Top extends the box toward -y and Middle centres it. Bottom, Baseline and any other
        ' value extend it toward +y.
        Select Case va
            Case VAlign.Top : y0 = -hBox : y1 = 0
            Case VAlign.Middle : y0 = -hBox / 2 : y1 = hBox / 2
            Case Else : y0 = 0 : y1 = hBox
        End Select
        Dim ra As Double = angDeg * Math.PI / 180.0
        Dim ca As Double = Math.Cos(ra)
        Dim sa As Double = Math.Sin(ra)

        ' The four corners are in local, unrotated coordinates. Each one is rotated by (ca, sa)
        ' and translated by pos when it is drawn.
        Dim px As Double() = {x0, x1, x1, x0}
        Dim py As Double() = {y0, y0, y1, y1}

        ' The frame line width comes from layer property 61429, default 0.25.
        Dim lw As Double = If(layerRec Is Nothing, 0.25, layerRec.GetDouble(61429, 0.25))
        If roundEnds Then
            '  Frame with semicircular ends
            Dim r As Double = (y1 - y0) / 2.0, yc As Double = (y0 + y1) / 2.0
            Dim outline As New List(Of PointD)
            ' Each loop adds 17 points over 180°. The first goes from +90° to -90° around (x1 - r,
            ' yc) and forms the right end; the second goes from -90° to -270° around (x0 + r, yc)
            ' and forms the left end. The straight top and bottom edges come from joining the end
            ' of one arc to the start of the next.
            For t = 0 To 16
                Dim a As Double = Math.PI / 2 - Math.PI * t / 16
                outline.Add(New PointD(x1 - r + r * Math.Cos(a), yc + r * Math.Sin(a)))
            Next
            For t = 0 To 16
                Dim a As Double = -Math.PI / 2 - Math.PI * t / 16
                outline.Add(New PointD(x0 + r + r * Math.Cos(a), yc + r * Math.Sin(a)))
            Next
            For i = 0 To outline.Count - 1
                ' The modulo joins the last arc point back to the first, closing the outline with
                ' 34 segments.
                Dim q0 As PointD = outline(i), q1 As PointD = outline((i + 1) Mod outline.Count)
                sink.DrawLine(pos.X + q0.X * ca - q0.Y * sa, pos.Y + q0.X * sa + q0.Y * ca,
                              pos.X + q1.X * ca - q1.Y * sa, pos.Y + q1.X * sa + q1.Y * ca, lw, 0, col, layerName)
            Next
        Else
            For i = 0 To 3
                Dim j As Integer = (i + 1) Mod 4
                sink.DrawLine(pos.X + px(i) * ca - py(i) * sa, pos.Y + px(i) * sa + py(i) * ca,
                              pos.X + px(j) * ca - py(j) * sa, pos.Y + px(j) * sa + py(j) * ca, lw, 0, col, layerName)
            Next
        End If
    End Sub

    Private Shared Sub DrawTextLines(sink As IDrawSink, pos As PointD, txt As String,
                                     h As Double, angDeg As Double,
                                     ha As HAlign, va As VAlign, col As Color,
                                     layerName As String, style As FontStyle,
                                     lineFactor As Double)
        '  A single line or an unscaled text is drawn in one piece; otherwise
        '  each line is placed 1.5 scaled text heights apart, aligned by the
        '  vertical justification
        Dim lines As String() = (If(txt, "")).Replace(ChrW(13) & ChrW(10), ChrW(10)).Split(ChrW(10))
        ' A single line, or a factor within 0.001 of 1, is passed as one DrawText call, line
        ' breaks included. Only scaled multi-line text is placed line by line here.
        If lines.Length < 2 OrElse Math.Abs(lineFactor - 1.0) < 0.001 Then
            sink.DrawText(pos.X, pos.Y, txt, h, angDeg, ha, va, col, layerName, style)
            Return
        End If
        Dim lineDy As Double = 1.5 * h * lineFactor
        Dim n As Integer = lines.Length
        Dim ra As Double = angDeg * Math.PI / 180.0
        ' (ux, uy) is the text direction rotated by -90°, the direction in which lines advance. At
        ' angle 0 it is (0, -1), so later lines move toward -y.
        Dim ux As Double = Math.Sin(ra)
        Dim uy As Double = -Math.Cos(ra)
        For i = 0 To n - 1
            ' Empty lines are skipped but keep their index, so the lines after them stay in their
            ' slots.
            If lines(i).Length = 0 Then Continue For
            Dim d As Double
            Select Case va
                ' Example: n = 3 and lineDy = 7.5 give offsets -7.5, 0, 7.5 for Middle; -15, -7.5,
                ' 0 for Bottom; and 0, 7.5, 15 otherwise. The anchor line is the middle, last or
                ' first line respectively.
                Case VAlign.Middle : d = (i - (n - 1) / 2.0) * lineDy
                Case VAlign.Bottom : d = (-(n - 1 - i)) * lineDy
                Case Else : d = i * lineDy
            End Select
            sink.DrawText(pos.X + d * ux, pos.Y + d * uy, lines(i), h, angDeg, ha, va, col, layerName, style)
        Next
    End Sub

    '---------------------------------------------------------------------
    '  Text angle; a value below -100 is invalid and means the default direction 0
    Private Shared Function TextAngle(p As EdbPropertySet) As Double
        Dim a As Double = p.GetDouble(60962, 0.0)
        ' DrawTextObject treats the returned value as radians and converts it to degrees.
        Return If(Not (a < -100.0), a, 0.0)
    End Function

    '  Justification of the text, default from the layer
    Private Shared Function JustificationOf(p As EdbPropertySet,
                                            layerRec As EdbRecord) As Integer
        ' The object's value wins, then the layer's; 7 is the fallback when neither has one.
        Return p.GetInt(60966,
            If(layerRec Is Nothing, 7, layerRec.GetInt(60966, 7)))
    End Function

    '  The object has a symbol: a positive symbol ID, or symbol ID 0 with a
    '  variant in a library that is not special
    Private Function HasSymbol(r As EdbPropertySet) As Boolean
        ' The default -1 separates a missing symbol (no symbol) from symbol 0, which needs the
        ' variant lookup below.
        Dim sym As Integer = r.GetInt(PID_SYM_SYMBOL, -1)
        If sym > 0 Then Return True
        If sym < 0 Then Return False
        Dim [lib] As Integer = r.GetInt(PID_SYM_LIB, 0)
        If _project.IsSpecialLibrary([lib]) Then Return False
        ' Symbol 0 counts as a symbol only if a variant exists for it in a non-special library.
        Return _project.SymbolVariant([lib], 0, r.GetInt(PID_SYM_VARIANT, 0)) IsNot Nothing
    End Function

    Private Sub DrawSymbolGraphics(r As EdbPropertySet, sheet As Sheet, sink As IDrawSink)
        ' The default 0 is harmless here, since HasSymbol already returns False when the symbol
        ' property is missing.
        Dim sym As Integer = r.GetInt(PID_SYM_SYMBOL, 0)
        If HasSymbol(r) Then
            Dim ins As PointD = r.GetPointOrZero(PID_SYM_POS)
            ' Symbol graphics are in symbol-local coordinates; the OffsetSink moves them to the
            ' insertion point.
            Dim base As New OffsetSink(sink, ins.X, ins.Y)
            '  Node overrides of colour and line type apply to the symbol graphics
            Dim nodeRec As EdbRecord = TryCast(r, EdbRecord)
            Dim col As Integer
            Dim saveCol As Color? = _symbolColor
            Dim saveLt As Integer? = _symbolLineType
            Dim nodeLt As Integer
            ' The line-type override is applied before the colour check, so the early return below
            ' has to undo it.
            If nodeRec IsNot Nothing AndAlso _nodeLineType.TryGetValue(nodeRec.Id, nodeLt) Then
                _symbolLineType = nodeLt
            End If
            If nodeRec IsNot Nothing AndAlso
                    _nodeColor.TryGetValue(nodeRec.Id, col) AndAlso
                    Options.UseLayerColors Then
                ' Node colour 8 suppresses the whole symbol. This return comes before the Try, so
                ' the line type is restored by hand; the colour has not been changed yet.
                If col = 8 Then
                    _symbolLineType = saveLt
                    Return
                End If
                _symbolColor = EplanColor(col)
            End If
            Try
                ' The dot path needs 60794 = 1, or the project flag with 60793 present and equal
                ' to 2. It also needs symbol 64..69 or 72 from a special library. Anything else
                ' falls through to the normal library graphics.
                If r.GetInt(60794, 0) = 1 OrElse (_project.TNodeDotsByRepresentation AndAlso r.Has(60793) AndAlso r.GetInt(60793, 0) = 2) Then
                    If (sym >= 64 AndAlso sym <= 69) OrElse sym = 72 Then
                        If _project.IsSpecialLibrary(r.GetInt(PID_SYM_LIB, 0)) Then
                            '  Connection dot: short lines in the connection
                            '  directions and a filled circle, on the connection layer
                            Dim additionalLayer As EdbRecord = _project.Layer(LAYER_CONNECTIONS)
                            ' Colour precedence: the node override, then the connection layer's
                            ' colour, then red when that layer is missing.
                            Dim col1 As Color = If(_symbolColor.HasValue,
                                _symbolColor.Value,
                                If(additionalLayer Is Nothing, Color.Red, ColorOf(additionalLayer)))
                            ' The stub width follows the connection layer but is capped at 0.5.
                            Dim lw1 As Double = If(additionalLayer Is Nothing, 0.25, Math.Min(additionalLayer.GetDouble(61429, 0.25), 0.5))
                            Dim layer1 As String = If(additionalLayer Is Nothing, "EPLAN311", LayerNameOf(additionalLayer))
                            Dim variant311 As EdbRecord = _project.SymbolVariant(r.GetInt(PID_SYM_LIB, 0), sym, r.GetInt(PID_SYM_VARIANT, 0))
                            If variant311 IsNot Nothing Then
                                For Each so311 In variant311.SubObjects
                                    ' Only sub-objects with MarkerPid 60823 give stubs. Direction
                                    ' values 1, 2, 4 and 8 draw a 2-unit line toward +y, +x, -y
                                    ' and -x; 3 and every other value draw nothing.
                                    If so311.MarkerPid <> 60823 Then Continue For
                                    Dim px311 As Double = 0
                                    Dim py311 As Double = 0
                                    Select Case so311.GetInt(PID_CP_DIR, 0)
                                        Case 3
                                            Continue For
                                        Case 1
                                            py311 = 2
                                        Case 2
                                            px311 = 2
                                        Case 4
                                            py311 = -2
                                        Case 8
                                            px311 = -2
                                        Case Else
                                            Continue For
                                    End Select
                                    base.DrawLine(0, 0, px311, py311, lw1, 0, col1, layer1)
                                Next
                            End If
                            ' The array holds 25 points at 15° steps, so point 24 repeats point 0.
                            ' The result is a closed circle of radius 0.8 around the insertion
                            ' point.
                            Dim xy(49) As Double
                            For i = 0 To 24
                                Dim angle As Double = 2 * Math.PI * i / 24
                                xy(i * 2) = 0.8 * Math.Cos(angle)
                                xy(i * 2 + 1) = 0.8 * Math.Sin(angle)
                            Next
                            base.FillPolygon(xy, col1, layer1)
                            ' Returning inside the Try still runs the Finally, so the overrides
                            ' are restored. The library graphics are skipped for a dot.
                            Return
                        End If
                    End If
                End If
                ' Each library record goes through DrawInstance, which sees the temporary
                ' _symbolColor and _symbolLineType.
                For Each gra As EdbRecord In _project.SymbolGraphics(r.GetInt(PID_SYM_LIB, 0),
                                                                sym, r.GetInt(PID_SYM_VARIANT, 0))
                    DrawInstance(gra, sheet, base)
                Next
            Finally
                _symbolColor = saveCol
                _symbolLineType = saveLt
            End Try
        End If
    End Sub

    '  Representation colour of a function: 253 and 254 give fixed colours,
    '  all other values none
    Private Function RepresentationColor(f As EdbRecord) As Color?
        ' With layer colours off a function never gets a representation colour, so GraphicColorOf
        ' falls back to ColorOf.
        If Not Options.UseLayerColors Then Return Nothing
        ' A missing property reads as 1 and so gives no colour.
        Select Case f.GetInt(60147, 1)
            Case 253 : Return EplanColor(4)
            Case 254 : Return EplanColor(41)
            Case Else : Return Nothing
        End Select
    End Function

    '  Colour of a function graphic: the representation colour if set,
    '  else the colour of the object or layer
    Private Function GraphicColorOf(so As EdbPropertySet,
                                    layerRec As EdbRecord) As Color
        ' While DrawFunction has set a representation colour, it overrides every object and layer
        ' colour of the function's graphics.
        If _representationColor.HasValue Then Return _representationColor.Value
        Return ColorOf(so, layerRec)
    End Function

    Private Sub DrawFunction(f As EdbRecord, sheet As Sheet, sink As IDrawSink)
        ' The previous value is saved and restored in the Finally, so a call made while another
        ' function's colour is active gets that colour back, even if drawing throws.
        Dim saveRepCol As Color? = _representationColor
        _representationColor = RepresentationColor(f)
        Try
            DrawFunctionCore(f, sheet, sink)
        Finally
            _representationColor = saveRepCol
        End Try
    End Sub

    Private Sub DrawFunctionCore(f As EdbRecord, sheet As Sheet, sink As IDrawSink)
        Dim pos As PointD = f.GetPointOrZero(PID_SYM_POS)
        Dim base As New OffsetSink(sink, pos.X, pos.Y)
        Dim symbolId As Integer = f.GetInt(PID_SYM_SYMBOL, 0)
        Dim sinkA As IDrawSink = base
        '  Uniform symbol scale (both scale factors equal)
        Dim scale As Double = f.GetDouble(60751, 1.0)
        ' Scaling applies only when the scale is positive, differs from 1, and 60754 equals it.
        ' 60754 defaults to the same value, so a missing second factor counts as equal. Example: 2
        ' and missing scales by 2; 2 and 1.5 stays unscaled.
        If scale > 0.0 AndAlso Math.Abs(scale - 1.0) > 0.000001 AndAlso Math.Abs(f.GetDouble(60754, scale) - scale) < 0.000001 Then
            sinkA = New ScaledSink(base, scale, False, False)
        End If
        If HasSymbol(f) Then
            Dim symLib As Integer = f.GetInt(PID_SYM_LIB, 0)
            Dim symVariant As Integer = f.GetInt(PID_SYM_VARIANT, 0)
            Dim hasOwnGraphics As Boolean = f.SubObjects.Any(Function(so) so.Kind = T_LINE OrElse so.Kind = T_CIRCLE OrElse so.Kind = T_RECT OrElse so.Kind = T_POLYLINE)
            ' Library graphics are drawn only when 61631 or 61632 is missing and the function has
            ' no own line, circle, rectangle or polyline sub-objects.
            If Not f.Has(61631) OrElse Not f.Has(61632) Then
                If Not hasOwnGraphics Then
                    '  Library graphics, stretched to the size box of the function
                    Dim graphics As List(Of EdbRecord) = _project.SymbolGraphics(symLib, symbolId, symVariant)
                    Dim graphicsSink As IDrawSink = sinkA
                    Dim sizeBoxRec As EdbRecord = graphics.FirstOrDefault(Function(x) x.TypeId = T_SIZEBOX)
                    Dim boxX0 As Double, boxY0 As Double, boxX1 As Double, boxY1 As Double
                    ' The StretchSink maps the library size box (corners sorted to min/max) onto
                    ' the function's size box. It wraps base, not sinkA, so the uniform scale is
                    ' not applied on top of the stretch.
                    If sizeBoxRec IsNot Nothing AndAlso SizeBox(f, boxX0, boxY0, boxX1, boxY1) AndAlso boxX1 - boxX0 > 0.000001 AndAlso boxY1 - boxY0 > 0.000001 Then
                        Dim c0 As PointD = sizeBoxRec.GetPointOrZero(61651)
                        Dim c1 As PointD = sizeBoxRec.GetPointOrZero(61652)
                        graphicsSink = New StretchSink(base, Math.Min(c0.X, c1.X), Math.Min(c0.Y, c1.Y), Math.Max(c0.X, c1.X), Math.Max(c0.Y, c1.Y), boxX0, boxY0, boxX1, boxY1, False, False)
                    ElseIf sizeBoxRec IsNot Nothing AndAlso SizeBox(f, boxX0, boxY0, boxX1, boxY1) Then
                        '  Size box of zero width or height: stretch along one axis only
                        Dim c0 As PointD = sizeBoxRec.GetPointOrZero(61651)
                        Dim c1 As PointD = sizeBoxRec.GetPointOrZero(61652)
                        Dim minX As Double = Math.Min(c0.X, c1.X)
                        Dim maxX As Double = Math.Max(c0.X, c1.X)
                        Dim minY As Double = Math.Min(c0.Y, c1.Y)
                        Dim maxY As Double = Math.Max(c0.Y, c1.Y)
                        ' A box that is flat in both rectangles is still stretched along its one
                        ' non-zero axis, with the fifth flag set. If it is flat in only one of
                        ' them, graphicsSink stays sinkA.
                        Dim vertical As Boolean = maxX - minX < 0.000001 AndAlso boxX1 - boxX0 < 0.000001 AndAlso maxY - minY > 0.000001 AndAlso boxY1 - boxY0 > 0.000001
                        Dim horizontal As Boolean = maxY - minY < 0.000001 AndAlso boxY1 - boxY0 < 0.000001 AndAlso maxX - minX > 0.000001 AndAlso boxX1 - boxX0 > 0.000001
                        If vertical OrElse horizontal Then
                            graphicsSink = New StretchSink(base, minX, minY, maxX, maxY, boxX0, boxY0, boxX1, boxY1, True, False)
                        End If
                    End If
                    For Each gra As EdbRecord In graphics
                        DrawInstance(gra, sheet, graphicsSink)
                    Next
                End If
            End If
            ' The variant's sub-objects use sinkA even when the library graphics were stretched.
            Dim variantRec As EdbRecord = _project.SymbolVariant(symLib, symbolId, symVariant)
            If variantRec IsNot Nothing Then
                DrawSubObjects(variantRec, variantRec.SubObjects, f, sinkA, True)
                DrawContactImage(variantRec, f, sheet, base, Nothing)
                DrawPathContactImage(variantRec, f, sheet, base)
            End If
        Else
            '  Function without symbol: a frame without property texts gets
            '  the placeholder texts of its kind
            If f.SubObjects.Any(Function(so) so.Kind = T_RECT) Then
                If Not f.SubObjects.Any(Function(so) so.Kind = T_PROPTEXT) Then
                    ' The low 7 bits of 60792 select the placeholder set. For kind 11 with a size
                    ' box, the texts are moved to the box's horizontal centre.
                    Dim kind As Integer = f.GetInt(60792, 0) And 127
                    Dim blackBoxSink As IDrawSink = sinkA
                    Dim bx0 As Double, by0 As Double, bx1 As Double, by1 As Double
                    If kind = 11 AndAlso SizeBox(f, bx0, by0, bx1, by1) Then
                        blackBoxSink = New OffsetSink(sinkA, (bx0 + bx1) / 2.0, 0.0)
                    End If
                    DrawSubObjects(Nothing, BlackBoxTexts(kind), f, blackBoxSink, False)
                End If
            End If
        End If
        ' The function's own sub-objects are drawn after the library and placeholder parts, so
        ' they lie on top.
        DrawSubObjects(f, f.SubObjects, f, sinkA, False)
        Dim ownMark As EdbSubObject = OwnComponentContactMark(f)
        If ownMark IsNot Nothing Then
            DrawContactImage(Nothing, f, sheet, base, ownMark)
        End If
        ' With a symbol, the path contact image was already drawn from the variant above, so it is
        ' drawn here only for functions without one.
        If Not HasSymbol(f) Then
            DrawPathContactImage(Nothing, f, sheet, base)
        End If
        If f.Has(60009) Then
            ' The block gets the original sink and the position passed explicitly, rather than the
            ' offset or scaled sinks.
            DrawBlock(f.GetRef(60009), pos.X, pos.Y, sheet, sink, 0, Nothing)
        End If
    End Sub

End Class
End Namespace
