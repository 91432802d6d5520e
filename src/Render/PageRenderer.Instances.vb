Option Strict On
Option Explicit On
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

    Partial Public Class PageRenderer


        ''' <summary>Collected render faults: reference, type, exception and first stack frame.</summary>
        Private ReadOnly _Failures As New List(Of String)

        ''' <summary>Compact text for one resolved graph link/node.</summary>
        Private Function CpText(p As ConnPoint) As String
            Dim t = ""
            If p.IsFunction Then
                Dim f = _project.FunctionsOf(_sheet).FirstOrDefault(Function(rec) OwnerKeyOf(rec) = p.Owner)
                If f IsNot Nothing Then t = " " & EplanProject.DeviceTag(f, _sheet) & " " & f.Table?.Name & " def " & f.GetInt(61381, 0)
            Else
                t = " node"
            End If
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.###}, {1:0.###}) {2}#{3}{4}",
                                  p.X, p.Y, p.Owner, p.Index, t)
        End Function

        ''' <summary>Compact text of an EDB object for trace logging: type, tag, position, libref, variant.</summary>
        Private Function ObjectText(r As EdbRecord) As String
            Dim pos = r.GetPointOrZero(PID_SYM_POS)
            Dim tag As String = If(r.Table IsNot Nothing AndAlso (r.Table.Name = "Function" OrElse
                r.Table.Name = "IPoint" OrElse r.Table.Name = "Potential"), EplanProject.DeviceTag(r, _sheet), "")
            Return String.Format(CultureInfo.InvariantCulture,
                "{0} {1} type {2} {3} at ({4:0.###}, {5:0.###}) symbol {6}/{7}/{8} 60792 {9} 60147 {10} 61381 {11} visible {12}",
                r.Ref, r.Table?.Name, r.TypeId, tag, pos.X, pos.Y,
                r.GetInt(PID_SYM_LIB, -1), r.GetInt(PID_SYM_SYMBOL, -1),
                If(r.Has(PID_SYM_VARIANT), r.GetInt(PID_SYM_VARIANT, 0).ToString, "-"), r.GetInt(60792, 0),
                r.GetInt(60147, 0), r.GetInt(61381, 0), IsVisible(r))
        End Function

        ''' <summary>
        ''' A form page's scale is stored as text in user property 11048, and a comma is accepted as
        ''' the decimal separator, so "0,5" gives 0.5. Only Form sheets are scaled. Empty,
        ''' unparsable or near-zero values (≤ 0.0001) fall back to 1.0 so that no caller divides by
        ''' zero.
        ''' </summary>
        Private Function PageScale(sheet As Sheet) As Double
            ' Scale of a form page (user property 11048); 1.0 when missing or not positive.
            If sheet Is Nothing OrElse sheet.Kind <> SheetKind.Form Then Return 1.0
            Dim s = sheet.Record.GetUser(11048, 0)
            Dim v As Double
            If String.IsNullOrEmpty(s) OrElse
               Not Double.TryParse(s.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return 1.0
            Return If(v > 0.0001, v, 1.0)
        End Function

        ''' <summary>Run one object's draw action, container-safe: an exception skips just this object
        ''' (first few logged per page), it does not blank the rest of the page.</summary>
        Private Sub SafeDraw(action As Action, sheet As Sheet, r As EdbRecord)
            ' The trace is written inside its own Try, so a record whose description throws is
            ' still drawn. In that case only its reference is logged.
            If Options.Trace AndAlso r IsNot Nothing Then
                Try
                    TraceLine("OBJ {0}", ObjectText(r))
                Catch ex As Exception
                    TraceLine("OBJ {0} ({1})", r.Ref, ex.Message)
                End Try
            End If
            ' An exception is caught here, so only this object is skipped and the rest of the page
            ' still draws.
            Try
                action()
            Catch ex As Exception
                _errors += 1
                ' _errors is counted for the whole renderer, not per page. Only the first three
                ' faults reach the application log, and sheets already in _loggedSheets are left
                ' out.
                If _errors <= 3 AndAlso Not _loggedSheets.Contains(sheet) Then
                    AppLog.Trace("Render {0} object {1}: {2}: {3}", sheet.Name, If(r Is Nothing, "-", r.Ref.ToString),
                                 ex.GetType.Name, ex.Message)
                End If
                ' Failures holds at most 50 entries, and each entry keeps only the first stack
                ' frame. This keeps the list short even on a page with many faulty objects.
                If Failures.Count < 50 Then
                    Failures.Add(
                        String.Format(CultureInfo.InvariantCulture, "{0} type {1}: {2}: {3}{4}",
                            If(r Is Nothing, "-", r.Ref.ToString), If(r Is Nothing, 0, r.TypeId),
                            ex.GetType.Name, ex.Message,
                            If(ex.StackTrace Is Nothing, "", " @ " & ex.StackTrace.Split(ControlChars.Lf).FirstOrDefault()?.Trim)))
                End If
            End Try
        End Sub

        Public ReadOnly Property Failures As List(Of String)
            Get
                Return _Failures
            End Get
        End Property

        ''' <summary>EPLAN block placement: same semantics as a symbol instance — offset position,
        ''' uniform scale (60751) and the transformation values 60752/60753/60754.
        ''' A uniformly scaled placement without shear is drawn through a scaled sink; any other
        ''' non-identity transformation through a complete affine sink; otherwise the block is
        ''' placed at its position unscaled.</summary>
        Private Sub DrawBlockPlacement(r As EdbRecord, sheet As Sheet, sink As IDrawSink)
            Dim pos = r.GetPointOrZero(PID_SYM_POS)
            Dim b = r.GetDouble(60751, 1.0)          ' declared scale
            Dim cScale = r.GetDouble(60754, b)        ' second scale factor of the matrix
            Dim hx = r.GetDouble(60752, 0.0)          ' off-diagonal matrix values
            Dim hy = r.GetDouble(60753, 0.0)
            Dim db = r.Table?.Database
            ' This branch needs no shear, a positive scale other than 1, and 60754 equal to 60751.
            ' 60754 defaults to 60751, so a record without it counts as uniform. The offset is
            ' applied first and the scale second, so children are scaled about the placement
            ' position.
            If Math.Abs(hx) < 1.0E-9 AndAlso Math.Abs(hy) < 1.0E-9 AndAlso b > 0 AndAlso Math.Abs(b - 1.0) > 1.0E-06 AndAlso
                Math.Abs(cScale - b) < 1.0E-06 Then
                ' Uniform scale without shear: position, then scale.
                DrawBlock(r.GetRef(60009), 0, 0, sheet, New ScaledSink(New OffsetSink(sink, pos.X, pos.Y), b, False, False), 0, db)
            ElseIf Math.Abs(hx) >= 1.0E-9 OrElse Math.Abs(hy) >= 1.0E-9 OrElse
                Math.Abs(b - cScale) >= 1.0E-06 OrElse
                Math.Abs(b - 1.0) > 1.0E-06 Then
                ' Rotated, mirrored or differently scaled definitions: complete affine
                ' matrix, all children output 1:1.
                DrawBlock(r.GetRef(60009), 0, 0, sheet,
                        New AffineSink(sink, pos.X, pos.Y, b, hx, hy, cScale), 0, db)
            Else
                ' Identity transform: the block origin is moved by the position and nothing else.
                DrawBlock(r.GetRef(60009), pos.X, pos.Y, sheet, sink, 0, db)
            End If
        End Sub

        ''' <summary>
        ''' Factor that converts a stored drawing size to paper-mm:
        ''' inverse link scale divided by the scale of an inserted block.
        ''' Determines MEASURING distances in the canvas from the actual zoom.
        ''' </summary>
        Public ReadOnly Property MeasureFactor As Double
            Get
                ' Example: a link scale of 2 and a block scale of 1 give 0.5 / 1 = 0.5. A zero
                ' scale on either side counts as 1, and any non-finite or non-positive result
                ' returns 1.0.
                Dim mf = If(_linkScale > 0, 1 / _linkScale, 1.0) / If(_blockScale > 0, _blockScale, 1.0)
                If Double.IsNaN(mf) OrElse Double.IsInfinity(mf) OrElse mf <= 0 Then Return 1.0
                Return mf
            End Get
        End Property

        ''' <summary>Draws all visible primitives of a symbol instance.</summary>
        Private Sub DrawBlock(ref As EdbRef?, x As Double, y As Double, sheet As Sheet, sink As IDrawSink,
                              depth As Int32, Optional db As EdbDatabase = Nothing)
            ' Depth 0 to 8 is drawn, so nesting stops after nine levels. This also ends recursion
            ' when block references form a cycle.
            If depth > 8 OrElse Not ref.HasValue OrElse ref.Value.IsNull Then Return
            Dim block = _project.BlockRecord(ref.Value.Id, db)
            If block Is Nothing Then Return

            Dim s = New OffsetSink(sink, x, y)
            For Each o In block.SubObjects
                If o.Kind = T_BLOCKREF Then
                    If Not IsVisible(o) Then Continue For
                    Dim p = o.GetPointOrZero(PID_SYM_POS)
                    ' Nested placements get the outer sink with accumulated x/y, not s, so the
                    ' offset is not applied twice. The nested record's own scale values are not
                    ' used here.
                    DrawBlock(o.GetRef(60009), x + p.X, y + p.Y, sheet, sink, depth + 1, db)
                    Continue For
                End If
                If Not IsVisible(o) Then Continue For

                Dim layerRec = _project.Layer(o.GetInt(60411, -1))
                If Not LayerVisible(layerRec) Then Continue For

                ' sub-objects with attribute 8 are not drawn
                If o.GetInt(60413, -1) = 8 Then Continue For

                Dim ln = LayerNameOf(layerRec)
                Dim cl = ColorOf(o, layerRec)
                ' a block on a form keeps the standard color also for GRAPHIC elements
                ' that inherit their layer; text keeps its colour.
                If Options.UseLayerColors AndAlso Not o.Has(60411) AndAlso Not o.Has(60413) _
                    AndAlso sheet IsNot Nothing AndAlso sheet.Kind = SheetKind.Form AndAlso sheet.PageType <> 40 _
                    AndAlso (o.Kind = T_LINE OrElse o.Kind = T_RECT OrElse o.Kind = T_CIRCLE _
                             OrElse o.Kind = T_POLYLINE) Then cl = EplanColor(5)
                ' When the layer has no 61430 value, the pattern unit defaults to 4.
                Dim ls = LineType(o, layerRec)
                ' standard line styles without an exact pattern (60415) use the
                ' layer's pattern unit (61430):
                If o.GetInt(60412, 0) > 0 AndAlso Not o.Has(60415) AndAlso layerRec IsNot Nothing Then _
                    ls = LineStyles.Encode(o.GetInt(60412, 0), layerRec.GetDouble(61430, 4))

                Select Case o.Kind
                    Case T_RECT
                        DrawRectObject(o, LineWidth(o, layerRec), ls, cl, ln, s, Nothing)
                    Case T_LINE
                        ' A centre line is overshot so that it extends past both contours.
                        Dim lp0 = o.GetPointOrZero(60531)
                        Dim lp1 = o.GetPointOrZero(60532)
                        ' Bit 0x80 of 60404 marks a centre line.
                        If (o.GetInt(60404, 1) And &H80) <> 0 Then
                            Dim llen = Math.Sqrt((lp1.X - lp0.X) ^ 2 + (lp1.Y - lp0.Y) ^ 2)
                            ' A zero-length line has no direction and is drawn without overshoot.
                            If llen > 1.0E-06 Then
                                ' The overshoot is divided by the block scale so it stays the same
                                ' size on paper. Example: at a block scale of 2 each end grows by
                                ' 1.08, so a 10-long line becomes 12.16.
                                Dim ov = CentreLineOvershoot / _blockScale
                                Dim ldx = (lp1.X - lp0.X) / llen
                                Dim ldy = (lp1.Y - lp0.Y) / llen
                                lp0 = New PointD(lp0.X - ldx * ov, lp0.Y - ldy * ov)
                                lp1 = New PointD(lp1.X + ldx * ov, lp1.Y + ldy * ov)
                            End If
                            DrawLineFromLeft(lp0, lp1, LineWidth(o, layerRec), ls, cl, ln, s)
                        Else
                            s.DrawLine(lp0.X, lp0.Y, lp1.X, lp1.Y, LineWidth(o, layerRec), ls, cl, ln)
                        End If
                    Case T_CIRCLE
                        DrawCircleObject(o, LineWidth(o, layerRec), ls, cl, ln, s)
                    Case T_POLYLINE
                        DrawPolylineObject(o, LineWidth(o, layerRec), ls, cl, ln, s, False)
                    Case T_TEXT, T_TEXTBOX
                        Dim t0 = TrimTrailingBreaks(_project.PageTextOf(o))
                        If Not String.IsNullOrEmpty(t0) Then DrawTextObject(o, layerRec, o.GetPointOrZero(60501), t0, cl, ln, s, 0.0, 0)
                    Case T_IMAGE
                        Dim p0 = o.GetPointOrZero(61651)
                        Dim p1 = o.GetPointOrZero(61652)
                        Dim file = ResolveImage(o.GetString(61671))
                        Dim iref = o.GetRef(60009)
                        ' The image link is tried first. A missing file falls back to the model
                        ' view image of the 60009 reference. If neither resolves, nothing is drawn
                        ' inside a block.
                        If file Is Nothing AndAlso iref.HasValue AndAlso Not iref.Value.IsNull Then _
                            file = _project.ModelViewImage(iref.Value.Id)
                        If file IsNot Nothing Then
                            s.DrawImage(p0.X, p0.Y, p1.X, p1.Y, file, ln, o.GetDouble(61653, 0.0))
                        End If
                End Select
            Next
        End Sub

        ''' <summary>Draws one visible object of a page.</summary>
        Private Sub DrawInstance(r As EdbRecord, sheet As Sheet, sink As IDrawSink)
            ' The flag is read and cleared before any early return, so it applies to this one call
            ' only.
            Dim relocate = _sheetObject
            _sheetObject = False
            If Not IsVisible(r) Then Return
            Dim layerRec = _project.Layer(r.GetInt(60411, -1))
            If Not LayerVisible(layerRec) Then Return

            Dim ln = LayerNameOf(layerRec)
            Dim cl = ColorOf(r, layerRec)
            ' the standard color on a form (layer inheritance) for GRAPHIC elements;
            ' text keeps its colour.
            If relocate AndAlso Options.UseLayerColors AndAlso Not r.Has(60411) AndAlso Not r.Has(60413) _
                AndAlso sheet IsNot Nothing AndAlso sheet.Kind = SheetKind.Form _
                AndAlso (r.TypeId = T_LINE OrElse r.TypeId = T_RECT OrElse r.TypeId = T_CIRCLE _
                         OrElse r.TypeId = T_POLYLINE) Then cl = EplanColor(5)
            Dim lw = LineWidth(r, layerRec)
            ' on a form page each graphic element without own thickness uses
            ' the standard width (layer inheritance); a 60414 thickness counts.
            If Not relocate AndAlso Options.UseLayerColors AndAlso Not r.Has(60411) AndAlso Not r.Has(60413) _
                AndAlso sheet IsNot Nothing AndAlso sheet.Kind = SheetKind.Form _
                AndAlso (r.TypeId = T_LINE OrElse r.TypeId = T_RECT OrElse r.TypeId = T_CIRCLE _
                         OrElse r.TypeId = T_POLYLINE) Then
                cl = EplanColor(5)
                If Not r.Has(60414) Then lw = UnknownLayerWidth
            End If
            If _symbolColor.HasValue AndAlso r.GetInt(60411, -1) = LAYER_CONNECTIONS Then cl = _symbolColor.Value
            ' A set representation colour overrides the colour of all graphic elements.
            If _representationColor.HasValue _
                AndAlso (r.TypeId = T_LINE OrElse r.TypeId = T_RECT OrElse r.TypeId = T_CIRCLE OrElse r.TypeId = T_POLYLINE) _
                Then cl = _representationColor.Value
            Dim ls = LineType(r, layerRec)
            If _symbolLineType.HasValue AndAlso r.GetInt(60411, -1) = LAYER_CONNECTIONS _
                Then ls = _symbolLineType.Value
            ' standard line styles without an exact pattern (60415) use the
            ' layer's pattern unit (61430):
            If relocate AndAlso r.GetInt(60412, 0) > 0 AndAlso Not r.Has(60415) AndAlso layerRec IsNot Nothing _
                Then ls = LineStyles.Encode(r.GetInt(60412, 0), layerRec.GetDouble(61430, 4))

            Select Case r.TypeId
                ' These types are drawn as nothing on purpose, and they are also kept out of the
                ' Unhandled count.
                Case T_GROUP, T_CONNPOINT, T_DIMGROUP, T_SIZEBOX
                Case T_LINE
                    Dim p0 = r.GetPointOrZero(60531)
                    Dim p1 = r.GetPointOrZero(60532)
                    ' A purely horizontal/vertical styled line is drawn from left/top.
                    If ls <> 0 AndAlso Math.Abs(p0.Y - p1.Y) < 1.0E-06 AndAlso p0.X > p1.X Then
                        Dim t = p0
                        p0 = p1
                        p1 = t
                    ElseIf ls <> 0 AndAlso Math.Abs(p0.X - p1.X) < 1.0E-06 AndAlso p0.Y < p1.Y Then
                        Dim t = p0
                        p0 = p1
                        p1 = t
                    End If
                    ' 60404: arrow heads at the line ends
                    Dim ah = r.GetInt(60404, 1)
                    ' The arrows use the stored endpoints, not the swapped ones. Each arrow
                    ' shortens whichever of p0/p1 equals its tip, matched by value.
                    Dim q0 = r.GetPointOrZero(60531)
                    Dim q1 = r.GetPointOrZero(60532)
                    Dim ps As New List(Of (f As PointD, t As PointD))
                    ' bit 5 arrow point at x1, bit 6 at x2
                    If (ah And &H20) <> 0 Then ps.Add((q0, q1))
                    If (ah And &H40) <> 0 Then ps.Add((q1, q0))
                    For Each ab In ps
                        ' arrow: filled triangle at the arrow point; the line stops at
                        ' the base of the head.
                        Dim ddx = ab.f.X - ab.t.X, ddy = ab.f.Y - ab.t.Y
                        Dim dlen = Math.Sqrt(ddx * ddx + ddy * ddy)
                        If Not (dlen < 1.0E-06) Then
                            ddx /= dlen : ddy /= dlen
                            ' The head size is divided by the link scale so that it is constant on
                            ' paper. Example: a link scale of 0.5 gives a 3.8 long head with a
                            ' 0.76 half width.
                            Dim sInv = If(_linkScale > 0, 1.0 / _linkScale, 1.0)
                            ' The head is clamped to the line length, so on a very short line the
                            ' base lands on the other end instead of overshooting it.
                            Dim head = Math.Min(LineArrowLength * sInv, dlen)
                            Dim baseX = ab.f.X - ddx * head, baseY = ab.f.Y - ddy * head
                            If ab.f.X = p0.X AndAlso ab.f.Y = p0.Y Then
                                p0 = New PointD(baseX, baseY)
                            Else
                                p1 = New PointD(baseX, baseY)
                            End If
                            Dim nx = -ddy * LineArrowHalfWidth * sInv, ny = ddx * LineArrowHalfWidth * sInv
                            sink.FillPolygon({baseX + nx, baseY + ny, ab.f.X, ab.f.Y, baseX - nx, baseY - ny},
                                             cl, ln)
                        End If
                    Next
                    sink.DrawLine(p0.X, p0.Y, p1.X, p1.Y, lw, ls, cl, ln)
                Case T_RECT, T_TABLE
                    DrawRectObject(r, lw, ls, cl, ln, sink, Nothing)
                Case T_CIRCLE
                    DrawCircleObject(r, lw, ls, cl, ln, sink)
                Case T_POLYLINE
                    DrawPolylineObject(r, lw, ls, cl, ln, sink, False)
                Case T_SPLINE
                    DrawSplineObject(r, lw, ls, cl, ln, sink)
                Case T_ROUNDRECT
                    ' A rounded rectangle is drawn only for relocated sheet objects.
                    If relocate Then DrawRoundedRect(r, lw, ls, cl, ln, sink)
                Case T_TEXT, T_PROPTEXT, T_TEXTBOX
                    Dim tp = r.GetPointOrZero(60501)
                    Dim t As String
                    Dim pid As Int32 = 0
                    If r.TypeId <> T_PROPTEXT Then
                        t = _project.PageTextOf(r)
                    Else
                        ' Page properties: substitutions from the sheet record/page master.
                        pid = EplanProject.NormalizePid(r.GetInt(60771, 0))
                        ' X/Y cursor fields: the column or row number at the text position.
                        If pid = 19005 Then
                            t = ColumnNumber(tp.X, sheet)
                        ElseIf pid = 19006 Then
                            t = RowNumber(tp.Y, sheet)
                        Else
                            t = ResolveSheetProperty(pid, sheet, r.GetInt(60773, 0), r.GetInt(60772, 0))
                        End If
                        ' Unresolved page property on a form: placeholder if enabled.
                        If t Is Nothing AndAlso Options.ShowPlaceholders _
                            AndAlso sheet.Kind = SheetKind.Form Then t = "<" & pid & ">"
                    End If
                    If String.IsNullOrEmpty(t) Then Exit Select
                    ' Page property texts on a form page always use this fixed colour, whatever
                    ' their layer says.
                    Dim tcl As Color = If(r.TypeId = T_PROPTEXT AndAlso sheet.Kind = SheetKind.Form,
                        Color.FromArgb(0, 0, 170), cl)
                    ' Text objects end with one or more line breaks: trailing
                    ' line breaks are never rendered as separate lines.
                    If r.TypeId = T_TEXT OrElse r.TypeId = T_TEXTBOX Then t = TrimTrailingBreaks(t)
                    If String.IsNullOrEmpty(t) Then Exit Select
                    DrawTextObject(r, layerRec, tp, t, tcl, ln, sink, 0.0, 0)
                    If pid = 1003 AndAlso sheet.Kind = SheetKind.Form AndAlso
                        r.GetInt(60773, 0) <> 0 AndAlso TypeOf sink IsNot OffsetSink Then
                        AddStructureLink(tp.X, tp.Y, t, TextHeight(r, layerRec),
                            TextAngle(r) * 180.0 / Math.PI, JustificationOf(r, layerRec),
                            r.GetInt(60773, 0), sheet.Levels)
                    End If
                Case T_IMAGE
                    ' EPLAN bitmap (image link 61671, rectangle 61651/52, value 61653)
                    Dim p0 = r.GetPointOrZero(61651)
                    Dim p1 = r.GetPointOrZero(61652)
                    Dim file = ResolveImage(r.GetString(61671))
                    If file IsNot Nothing Then
                        sink.DrawImage(p0.X, p0.Y, p1.X, p1.Y, file, ln, r.GetDouble(61653, 0.0))
                    Else
                        ' Missing image: a black frame with the unresolved path printed inside its
                        ' top-left corner.
                        sink.DrawRect(p0.X, p0.Y, p1.X, p1.Y, 0.3, 0, Color.Black, ln)
                        Dim ip = MissingImagePath(r.GetString(61671))
                        If Not String.IsNullOrEmpty(ip) Then _
                            sink.DrawText(Math.Min(p0.X, p1.X), Math.Max(p0.Y, p1.Y) - 0.6, ip, 1.4, 0,
                                          HAlign.Left, VAlign.Top, Color.Black, ln, FontStyle.Regular)
                    End If
                Case T_QRCODE
                    ' QR code: matrix from the own encoder, else frame with QR.
                    Dim p0 = r.GetPointOrZero(61651)
                    Dim p1 = r.GetPointOrZero(61652)
                    Dim m = QrMatrix(QrContent(r, sheet))
                    ' When there is no content or encoding fails, a grey frame labelled "QR" keeps
                    ' the position visible.
                    If m Is Nothing Then
                        sink.DrawRect(p0.X, p0.Y, p1.X, p1.Y, 0.13, 0, Color.Gray, ln)
                        sink.DrawText((p0.X + p1.X) / 2, (p0.Y + p1.Y) / 2, "QR", 2.0, 0,
                                      HAlign.Center, VAlign.Middle, Color.Gray, ln, FontStyle.Regular)
                    Else
                        DrawQr(m, Math.Min(p0.X, p1.X), Math.Min(p0.Y, p1.Y),
                               Math.Abs(p1.X - p0.X), Math.Abs(p1.Y - p0.Y), ln, sink)
                    End If
                Case T_SYMBOLREF
                    DrawSymbolGraphics(r, sheet, sink)
                Case T_VIEWPORT
                    DrawViewport(r, sink)
                Case T_MODELPART
                    DrawModelPart(r, sheet, sink)
                Case T_DIMENSION
                    DrawDimension(r, sheet, cl, lw, ln, layerRec, sink)
                Case T_BLOCKREF     ' block placement incl. position/scale
                    DrawBlockPlacement(r, sheet, sink)
                Case Else
                    If r.Has(PID_SYM_SYMBOL) Then
                        DrawFunction(r, sheet, sink)
                    Else
                        Dim n As Int32 = 0
                        ' TryGetValue leaves n at 0 for a type not seen before, so the first hit
                        ' stores 1.
                        Unhandled.TryGetValue(r.TypeId, n)
                        Unhandled(r.TypeId) = n + 1
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Content text of a quick response code: "display text" (user property 19620)
        ''' up to "@@", with line breaks and property keys resolved.
        ''' </summary>
        Private Function QrContent(r As EdbRecord, sheet As Sheet) As String
            Dim d = r.GetUser(19620, 0)
            If String.IsNullOrEmpty(d) Then Return Nothing
            ' With no "@@" the whole string is used. Example: "A[LF]B@@X" gives "A" + LF + "B".
            Dim at = d.IndexOf("@@", StringComparison.Ordinal)
            ' "[LF]" is replaced before the regex runs, and each "[digits<key...]" token is
            ' replaced by the property with that key, which may be negative.
            Dim t = Regex.Replace((If(at >= 0, d.Substring(0, at), d)).Replace("[LF]", vbLf),
                "\[\d+<(-?\d+)[^\]]*\]",
                Function(m) As String
                    Return _project.Properties(m.Groups(1).Value, sheet?.Record?.Ref)
                End Function)
            ' If nothing visible remains before "@@", the content is the remainder after "@@".
            If t.Trim.Length = 0 AndAlso at >= 0 Then t = d.Substring(at + 2)
            Return t
        End Function

        ''' <summary>QR code as module matrix (White=False/Black=True); cached.
        ''' Nothing for missing content or errors.</summary>
        Private Function QrMatrix(text As String) As Boolean(,)
            ' Empty text returns Nothing without touching the cache.
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim m As Boolean(,) = Nothing
            If _qrCache.TryGetValue(text, m) Then Return m
            Try
                Using gen As New QRCoder.QRCodeGenerator()
                    ' Highest error correction level that keeps the symbol size of level M.
                    Dim qr = gen.CreateQrCode(text, QRCoder.QRCodeGenerator.ECCLevel.M, False, False,
                                              QRCoder.QRCodeGenerator.EciMode.Default, -1)
                    For Each ecc In {QRCoder.QRCodeGenerator.ECCLevel.H, QRCoder.QRCodeGenerator.ECCLevel.Q}
                        Try
                            Dim q2 = gen.CreateQrCode(text, ecc, False, False,
                                                      QRCoder.QRCodeGenerator.EciMode.Default, -1)
                            If q2.ModuleMatrix.Count = qr.ModuleMatrix.Count Then
                                ' The replaced or rejected code is disposed right away. Only the
                                ' kept one reaches the Using below.
                                qr.Dispose()
                                qr = q2
                                Exit For
                            End If
                            q2.Dispose()
                        Catch
                        End Try
                    Next

                    Using qr
                        Dim src = qr.ModuleMatrix
                        ' A matrix above version 1 whose top row has no dark module
                        ' carries a quiet zone of 4 modules, which is cut off.
                        Dim trim = 0
                        If src.Count > 21 Then
                            Dim anyDark = False
                            For c As Int32 = 0 To src(0).Length - 1
                                If src(0)(c) Then anyDark = True
                            Next
                            If Not anyDark Then trim = 4
                        End If
                        ' Example: a 29-module matrix with a quiet zone becomes 29 - 8 = 21
                        ' modules.
                        Dim n As Int32 = src.Count - 2 * trim
                        m = New Boolean(n - 1, n - 1) {}
                        For r As Int32 = 0 To n - 1
                            For c As Int32 = 0 To n - 1
                                m(r, c) = src(r + trim)(c + trim)
                            Next
                        Next
                        ' The mask is scored on copies, and only the winner is applied to m.
                        QrRemask(m, QrBestMask(m))
                    End Using
                End Using
            Catch ex As Exception
                AppLog.Write("QR code '{0}': {1}", text, ex.Message)
                m = Nothing
            End Try
            ' Failed content is cached as Nothing too, so a bad string is logged and encoded once
            ' per renderer.
            _qrCache(text) = m
            Return m
        End Function

        ''' <summary>Selects the mask with the lowest penalty (evaluated via QrPenalty).</summary>
        Private Shared Function QrBestMask(m As Boolean(,)) As Int32
            Dim best = 0, bestP = Int32.MaxValue
            For k = 0 To 7
                ' Each candidate mask works on a clone, so m itself stays unmasked while the
                ' scores are compared.
                Dim c = CType(m.Clone(), Boolean(,))
                QrRemask(c, k)
                Dim p = QrPenalty(c, 4)
                ' The comparison is strict, so on equal penalties the lowest mask number wins.
                If p < bestP Then bestP = p : best = k
            Next
            Return best
        End Function

        ''' <summary>QR penalty score (N1 same-colour runs, N2 2×2 blocks, N3 finder-like
        ''' patterns, N4 dark/light balance) — evaluated with a quiet zone.</summary>
        Private Shared Function QrPenalty(m As Boolean(,), quiet As Int32) As Int32
            ' Scoring uses a light border of "quiet" modules, so runs and finder-like patterns
            ' that touch the edge are counted against the light surround.
            Dim sz = m.GetLength(0), t = sz + 2 * quiet
            Dim g(t - 1, t - 1) As Boolean
            Dim dark = 0
            For r = 0 To sz - 1
                For c = 0 To sz - 1
                    g(r + quiet, c + quiet) = m(r, c)
                    If m(r, c) Then dark += 1
                Next
            Next
            Dim p = 0
            Dim fla = {True, False, True, True, True, False, True, False, False, False, False}
            ' N1 (both directions) and finder-like patterns
            For k = 0 To 1
                For i = 0 To t - 1
                    Dim run = 1
                    For j = 1 To t - 1
                        If (If(k = 0, g(i, j), g(j, i))) = (If(k = 0, g(i, j - 1), g(j - 1, i))) Then
                            run += 1
                        Else
                            ' A run of 5 scores 3 and each further module adds 1. Example: a run
                            ' of 7 adds 5.
                            If run >= 5 Then p += 3 + run - 5
                            run = 1
                        End If
                    Next
                    If run >= 5 Then p += 3 + run - 5
                    For j = 0 To t - 11
                        Dim fwd = True, rev = True
                        ' The dark-light 1:1:3:1:1 pattern followed by four light modules is
                        ' checked both forward and reversed, and each match adds 40.
                        For s = 0 To 10
                            Dim v = If(k = 0, g(i, j + s), g(j + s, i))
                            If v <> fla(s) Then fwd = False
                            If v <> fla(10 - s) Then rev = False
                            If Not fwd AndAlso Not rev Then Exit For
                        Next
                        If fwd Then p += 40
                        If rev Then p += 40
                    Next
                Next
            Next
            ' N2
            For r = 0 To t - 2
                For c = 0 To t - 2
                    Dim v = g(r, c)
                    If g(r + 1, c) = v AndAlso g(r, c + 1) = v AndAlso g(r + 1, c + 1) = v Then p += 3
                Next
            Next
            ' The denominator includes the quiet zone. Example: a 45 % dark share is 5 from 50 and
            ' adds 10.
            Dim ratio = dark * 100.0 / (t * t)
            p += CInt(Math.Floor(Math.Abs(ratio - 50) / 5)) * 10
            Return p
        End Function

        ''' <summary>Mask pattern bit of a module.</summary>
        Private Shared Function QrMaskBit(mask As Int32, r As Int32, c As Int32) As Boolean
            Select Case mask
                ' These are the eight standard QR mask conditions. Mod binds tighter than +, so r
                ' * c Mod 2 means (r * c) Mod 2.
                Case 0 : Return (r + c) Mod 2 = 0
                Case 1 : Return r Mod 2 = 0
                Case 2 : Return c Mod 3 = 0
                Case 3 : Return (r + c) Mod 3 = 0
                Case 4 : Return (r \ 2 + c \ 3) Mod 2 = 0
                Case 5 : Return (r * c Mod 2 + r * c Mod 3) = 0
                Case 6 : Return (r * c Mod 2 + r * c Mod 3) Mod 2 = 0
                Case Else : Return ((r + c) Mod 2 + r * c Mod 3) Mod 2 = 0
            End Select
        End Function

        ''' <summary>Format information positions of both copies.</summary>
        Private Shared Function QrFormatPositions(n As Int32) _
            As (a As Point(), b As Point())
            ' This is the copy around the top-left finder. Row and column 6 (the timing pattern)
            ' are skipped, which is why (6, 8) and (8, 6) are not in the list.
            Dim a = {New Point(0, 8), New Point(1, 8), New Point(2, 8), New Point(3, 8), New Point(4, 8),
                     New Point(5, 8), New Point(7, 8), New Point(8, 8), New Point(8, 7), New Point(8, 5),
                     New Point(8, 4), New Point(8, 3), New Point(8, 2), New Point(8, 1), New Point(8, 0)}
            Dim b(14) As Point
            For i = 0 To 6
                ' The second copy is split into 7 modules down the bottom-left edge and 8 along
                ' the top-right edge. Example: for n = 21 they are (8, 20)…(8, 14) and (13,
                ' 8)…(20, 8).
                b(i) = New Point(8, n - 1 - i)
            Next
            For i = 7 To 14
                b(i) = New Point(n - 15 + i, 8)
            Next
            Return (a, b)
        End Function

        ''' <summary>BCH format information bits for error level and mask.</summary>
        Private Shared Function QrFormatBits(eccBits As Int32, mask As Int32) As Int32
            ' Five data bits (2 for the level, 3 for the mask) are shifted left by 10 for the
            ' BCH(15,5) code.
            Dim data = (eccBits << 3) Or mask, bch = data << 10
            ' Long division by the generator 0x537 clears bits 14..10 and leaves the 10-bit
            ' remainder.
            For i = 14 To 10 Step -1
                If ((bch >> i) And 1) <> 0 Then bch = bch Xor (&H537 << (i - 10))
            Next
            ' The fixed XOR mask 0x5412 keeps the format word from being all zero. Example: level
            ' bits 0 with mask 0 give data 0 and remainder 0, so the result is 0x5412.
            Return ((data << 10) Or bch) Xor &H5412
        End Function

    End Class

End Namespace
