Imports GalriLia.Edb
Imports GalriLia.Model
Imports GalriLia.Render.LineStyles

Namespace Render
Partial Public Class PageRenderer

    ' Scale of the page being drawn and of the block currently being
    ' expanded.


    ' The point of a block extent {minX, minY, maxX, maxY} that a label
    ' offset refers to: 1..4 the corners, 5..8 the middles of the edges,
    ' any other code the center.
    Private Shared Function ExtentReferencePoint(e As Double(), code As Integer) As PointD
        Dim mx As Double = (e(0) + e(2)) / 2.0
        Dim my As Double = (e(1) + e(3)) / 2.0
        Select Case code
            ' Y grows upward here, so the top edge is maxY.
            Case 1 : Return New PointD(e(0), e(3))   ' TL (top-left)
            Case 2 : Return New PointD(e(2), e(3))   ' TR
            Case 3 : Return New PointD(e(0), e(1))   ' BL
            Case 4 : Return New PointD(e(2), e(1))   ' BR
            Case 5 : Return New PointD(mx, e(3))     ' T
            Case 6 : Return New PointD(mx, e(1))     ' B
            Case 7 : Return New PointD(e(0), my)     ' L
            Case 8 : Return New PointD(e(2), my)     ' R
            Case Else : Return New PointD(mx, my)    ' C (center)
        End Select
    End Function


    '=====================================================================
    ' Model parts: the block of the part is drawn at its position and
    ' scale, followed by the model labels of the part.
    Private Sub DrawModelPart(r As EdbRecord, sheet As Sheet, sink As IDrawSink)
        Dim part = r.GetPointOrZero(PID_SYM_POS), scale = r.GetDouble(60751, 1)
        ' A non-positive scale is taken as 1, which is also the default when 60751 is absent.
        If scale <= 0 Then scale = 1
        Dim ps As IDrawSink = New OffsetSink(sink, part.X, part.Y)
        ' A scale within 1e-6 of 1 skips the extra ScaledSink.
        If Math.Abs(scale - 1.0) > 0.000001 Then ps = New ScaledSink(ps, scale, False, False)
        If r.Has(60009) Then
            ' The block scale is multiplied for the nested expansion and restored in Finally, so
            ' an exception in DrawBlock cannot carry this part's scale into later parts. Example:
            ' block scale 2 and part scale 0.5 give 1 inside the block.
            Dim blockMark = _blockScale
            _blockScale *= scale
            Try
                DrawBlock(r.GetRef(60009), 0.0, 0.0, sheet, ps, 0, Nothing)
            Finally
                _blockScale = blockMark
            End Try
            DrawOutdatedMark(r, sheet, ps)
        End If

        Dim f As EdbRecord = Nothing, l = r.GetRef(62708)
        If l.HasValue Then
            If Not l.Value.IsNull Then
                f = _project.FunctionRecord(l.Value.Id)
            End If
        End If
        ' model labels are placed relative to the extent of the block
        Dim extent As Double() = Nothing

        Dim placed = New Dictionary(Of Integer, PlacedText)
        For Each s In r.SubObjects
            If s.Kind <> T_MODELLABEL Then Continue For
            Dim lab As EdbRecord = _project.Layer(s.GetInt(60411, -1))
            Dim invis As Boolean = Not IsVisible(s) OrElse Not LayerVisible(lab)
            ' the label text is taken from a property of the function
            Dim mlr As Integer = EplanProject.NormalizePid(s.GetInt(60771, 0)), mts As String = Nothing
            ' the object part reference (20010) is hidden by flag 1 of
            ' property 60195 of the function
            Dim suppressObjPart As Boolean =
                mlr = 20010 AndAlso f IsNot Nothing AndAlso (f.GetInt(60195, 0) And 1) <> 0
            ' Without a function, or for a hidden or suppressed label, mts stays Nothing. The
            ' label is then only recorded for chaining, not drawn.
            If f IsNot Nothing AndAlso Not invis AndAlso Not suppressObjPart Then
                If mlr = 20008 Then
                    mts = f.GetString(60972) & f.GetString(60973) ' location DT
                ElseIf mlr = 20215 Then
                    ' device tag: a tag beginning with one of =+&# is cut
                    ' to its part from the first "-" on, and a tag without
                    ' a leading -=+ gets a leading "-"
                    Dim tg = EplanProject.DeviceTag(f)
                    If Not String.IsNullOrEmpty(tg) AndAlso "=+&#".IndexOf(tg(0)) >= 0 Then
                        Dim sep = tg.IndexOf("-"c)
                        If sep > 0 Then tg = tg.Substring(sep)
                    End If
                    ' Examples: "=A1+B2-K1" becomes "-K1", "K1" becomes "-K1", "+B2" without a "-"
                    ' stays "+B2", and "&X" becomes "-&X".
                    If Not String.IsNullOrEmpty(tg) Then mts = If("-=+".IndexOf(tg(0)) >= 0, tg, "-" + tg)
                ElseIf s.GetInt(60773, 0) = 20190 Then
                    ' article reference of the function; property 60774
                    ' selects the reference line
                    mts = _project.ArticleRefText(f, mlr, s.GetInt(60774, 1))
                Else
                    mts = _project.ResolveFunctionProperty(mlr, s.GetInt(60772, 0), f,
                                                           s.GetInt(60773, 0))
                    ' Property 64013 sets the unit format of the label.
                    Dim uf As Integer = s.GetInt(64013, 0)
                    If uf <> 0 AndAlso Not String.IsNullOrEmpty(mts) Then
                        mts = EplanProject.UnitFormat(mts, uf)
                    End If
                End If
                ' The label 20064 is dropped when none of the other parts
                ' has a value of property 60147 other than 248.
                If s.GetInt(60773, 0) = 20064 AndAlso Not String.IsNullOrEmpty(mts) _
                    AndAlso Not _project.OtherParts(f).Any(Function(x) x.GetInt(60147, 0) <> 248) Then
                    ' Any on an empty sequence is False, so a function without other parts also
                    ' loses this label. With other parts at 248 and 250 the label is kept.
                    mts = Nothing
                End If
            End If
            Dim ofs = s.GetPointOrZero(60501)
            ' Property 60954 specifies the reference point which the label
            ' offset refers to: the bounding box of the block at the 9
            ' points of the edges and center.
            Dim refPoint As Integer = s.GetInt(60954, 0)
            ' Code 9 reaches the center through Case Else. Codes outside 1..9 leave the offset
            ' relative to the part origin.
            If refPoint >= 1 AndAlso refPoint <= 9 Then
                If extent Is Nothing Then
                    ' The extent is computed once per part when found. When BlockExtent returns
                    ' Nothing, it is tried again for each label, and the offset stays unchanged.
                    extent = BlockExtent(r.GetRef(60009))
                End If
                If extent IsNot Nothing Then
                    Dim rp = ExtentReferencePoint(extent, refPoint)
                    ofs = New PointD(ofs.X + rp.X, ofs.Y + rp.Y)
                End If
            End If
            Dim ht = TextHeight(s, lab), j = JustificationOf(s, lab)
            ' Justification 0 is taken as 5.
            If j = 0 Then j = 5
            Dim txt = mts, vis = Not String.IsNullOrEmpty(txt), flags = s.GetInt(60503, 0)
            ' A label may be chained to another: the offset is then relative
            ' to the text of that label.
            Dim lr = s.GetRef(60502), chainTo As PlacedText = Nothing
            ' Only labels earlier in SubObjects are found, because each label is recorded after it
            ' is handled. A reference to a later label leaves the offset unchained.
            If lr.HasValue AndAlso Not lr.Value.IsNull AndAlso placed.TryGetValue(lr.Value.SubId, chainTo) Then
                j = chainTo.J
                If Not chainTo.Visible Then
                    ' an invisible target leaves its position to the label
                    ofs = chainTo.Pos
                Else
                    ' without any of the bits 8..64 the flag 8 is taken
                    Dim fg = If((flags And &H78) <> 0, flags, flags Or 8)
                    ' the anchor bits 8 and 16 come from the root of the
                    ' chained texts
                    If ((fg And 24) <> 0) AndAlso ((chainTo.RootFlags And 24) <> 0) Then
                        ' Example: fg 8 chained to a root with flags 16 becomes 16. A label with
                        ' only bit 32 or 64 keeps its own anchor, and bits outside 24 are always
                        ' kept.
                        fg = (fg And Not 24) Or (chainTo.RootFlags And 24)
                    End If
                    ofs = ChainPosition(chainTo, fg, txt, ht, j, 1.0, 0.0)
                End If
            Else
                chainTo = Nothing
            End If
            Dim a = TextAngle(s)
            ' The rotation difference is passed on as the rotation of the
            ' text (degrees).
            Dim dAngle As Double = 0
            ' TextAngle is in radians and dAngle in degrees. Example: a target at π/2 and a label
            ' at 0 give dAngle 90 and a = π/2. That angle is stored for labels chained to this
            ' one.
            If chainTo IsNot Nothing AndAlso Not s.Has(60962) Then
                ' no rotation at the label: follow the chain target
                dAngle = (chainTo.Angle - a) * 180.0 / Math.PI
                a = chainTo.Angle
            ElseIf Not s.Has(60962) AndAlso lab IsNot Nothing AndAlso Math.Abs(lab.GetDouble(60962, 0.0)) > 0.000001 Then
                ' otherwise the rotation of the layer, unless it is below -100
                Dim lay = lab.GetDouble(60962, 0.0)
                ' A layer rotation of -100 or below is ignored and leaves the label angle as it
                ' is.
                If lay > -100.0 Then
                    dAngle = (lay - a) * 180.0 / Math.PI
                    a = lay
                End If
            End If
            ' remember where this label sits so that labels may be chained to it
            placed(s.GetInt(60004, -1)) = If(vis OrElse chainTo Is Nothing,
                New PlacedText With {.Pos = ofs, .Visible = vis, .Height = ht,
                    .Width = If(vis, TextLayout.Measure(txt, ht, FontStyle.Regular), 0),
                    .J = j, .Angle = a, .Lines = If(vis, TextLayout.LineCount(txt), 1),
                    .RootFlags = If(chainTo IsNot Nothing, chainTo.RootFlags, flags)}, chainTo)
            ' The label is recorded before this check, so a hidden label can still be a chain
            ' target. A hidden label that is itself chained is recorded as its target, so later
            ' labels chain through to that target.
            If Not vis Then Continue For
            Dim colorSO = ColorOf(s, lab)
            Dim str = LayerNameOf(lab)
            DrawTextObject(s, lab, ofs, txt, colorSO, str, ps, dAngle, j)
        Next
    End Sub

    ' The bounding box of the block (minimum and maximum X and Y ranges of
    ' the sub-objects) for the positioning of model labels.  Returns
    ' {minX, minY, maxX, maxY}, or Nothing if no block or no extent was
    ' found.
    Private Function BlockExtent(ref As EdbRef?) As Double()
        Dim e = {Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue}
        GrowBlockExtent(ref, 0, 0, 0, e)
        ' When no points are found, min stays above max, so Nothing is returned and labels keep
        ' their plain offsets.
        If e(0) > e(2) OrElse e(1) > e(3) Then Return Nothing
        ' The insertion point of the part (origin) is always part of the
        ' extent.
        e(0) = Math.Min(e(0), 0.0) : e(2) = Math.Max(e(2), 0.0)
        e(1) = Math.Min(e(1), 0.0) : e(3) = Math.Max(e(3), 0.0)
        Return e
    End Function

    Private Sub GrowBlockExtent(ref As EdbRef?, ox As Double, oy As Double, depth As Integer, e As Double())
        ' Depths 0 to 8 are expanded. The limit also ends a chain of blocks that contains itself.
        If depth > 8 OrElse Not ref.HasValue OrElse ref.Value.IsNull Then Return
        Dim b = _project.BlockRecord(ref.Value.Id)
        If b Is Nothing Then Return
        For Each s In b.SubObjects
            Dim pts As New List(Of PointD)
            Select Case s.Kind
                Case T_BLOCKREF ' nested part: its block extends the extent of the parent
                    Dim p = s.GetPointOrZero(PID_SYM_POS)
                    GrowBlockExtent(s.GetRef(60009), ox + p.X, oy + p.Y, depth + 1, e)
                Case T_LINE
                    pts.Add(s.GetPointOrZero(60531))
                    pts.Add(s.GetPointOrZero(60532))
                Case T_RECT, T_IMAGE
                    pts.Add(s.GetPointOrZero(61651))
                    pts.Add(s.GetPointOrZero(61652))
                Case T_POLYLINE
                    pts.AddRange(EplanProject.PolylineVertices(s))
                Case T_CIRCLE
                    Dim c = s.GetPointOrZero(60555), q = s.GetPointOrZero(60556)
                    ' q is a vector from the center to the rim. Example: q = (3, 4) gives radius
                    ' 5.
                    Dim rd As Double = Math.Sqrt(q.X * q.X + q.Y * q.Y)
                    pts.Add(New PointD(c.X - rd, c.Y - rd))
                    pts.Add(New PointD(c.X + rd, c.Y + rd))
            End Select
            For Each p In pts
                e(0) = Math.Min(e(0), ox + p.X) : e(1) = Math.Min(e(1), oy + p.Y)
                e(2) = Math.Max(e(2), ox + p.X) : e(3) = Math.Max(e(3), oy + p.Y)
            Next
        Next
    End Sub

    ' A model view which is no longer up to date against the project is
    ' marked by a notice over its image.
    Private Sub DrawOutdatedMark(part As EdbRecord, sheet As Sheet, ps As IDrawSink)
        Dim p = part.GetRef(60009)
        If Not p.HasValue Then Return
        If p.Value.IsNull Then Return
        Dim b = _project.BlockRecord(p.Value.Id)
        ' Only the first image that carries a block ref gets the mark.
        Dim im = If(b Is Nothing, Nothing, b.SubObjects.FirstOrDefault(Function(so) so.Kind = T_IMAGE AndAlso so.Has(60009)))
        If im Is Nothing Then Return
        ' The view ref of the instance, evaluated against the rest of the
        ' page, locates the model view of the instance.
        Dim vc = part.GetRef(60401)
        If Not vc.HasValue OrElse vc.Value.IsNull Then Return
        Dim view = _project.InstancesOf(sheet).FirstOrDefault(
            Function(x) x.Has(60009) AndAlso x.GetRef(60009).Value.Id = vc.Value.Id)
        ' A view that is not on the page, or cannot be dated, gets no mark.
        If view Is Nothing OrElse Not ViewOutdated(view) Then Return
        Dim w = im.GetPointOrZero(61651), h = im.GetPointOrZero(61652)
        ' The turn angle of the image turns the box of the mark.
        Dim bx = TurnedBox(w, h, im.GetDouble(61653, 0))
        DrawOutdatedText(bx(0), bx(1), bx(2), bx(3), ps)
    End Sub

    ' The axis-aligned bounding box (xmin, ymin, xmax, ymax) of a box in the
    ' plane, turned around its first corner by an angle in radians.
    Private Shared Function TurnedBox(a As PointD, b As PointD, angleRad As Double) As Double()
        If Math.Abs(angleRad) < 0.000001 Then
            Return {Math.Min(a.X, b.X), Math.Min(a.Y, b.Y),
                    Math.Max(a.X, b.X), Math.Max(a.Y, b.Y)}
        End If
        ' Corners are taken relative to a and turned about it. Example: a = (0,0), b = (2,1) and
        ' angle π/2 give {-1, 0, 0, 2}.
        Dim cos = Math.Cos(angleRad), sin = Math.Sin(angleRad)
        Dim e = {Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue}
        For Each c In {New PointD(0, 0), New PointD(b.X - a.X, 0),
                       New PointD(b.X - a.X, b.Y - a.Y), New PointD(0, b.Y - a.Y)}
            Dim x As Double = a.X + c.X * cos - c.Y * sin, y As Double = a.Y + c.X * sin + c.Y * cos
            e(0) = Math.Min(e(0), x) : e(1) = Math.Min(e(1), y)
            e(2) = Math.Max(e(2), x) : e(3) = Math.Max(e(3), y)
        Next
        Return e
    End Function

    Private Shared Sub DrawOutdatedText(x1 As Double, y1 As Double, x2 As Double, y2 As Double, sink As IDrawSink)
        Dim w As Double = x2 - x1
        Dim txt As String = Lang.GetText("Page.ModelViewOutdated", "The model view is not up to date")
        Dim tw As Double = TextLayout.Measure(txt, 1.0, FontStyle.Regular)
        ' tw is the width at height 1, so a height of 0.49·w/tw makes the text about 0.49·w wide.
        ' Example: w = 100 and tw = 20 give height 2.45. An empty or reversed box draws nothing.
        If w <= 0 OrElse tw <= 0 Then Return
        ' light grey text, centered, spanning about half the width of the box
        sink.DrawText((x1 + x2) / 2, (y1 + y2) / 2, txt, 0.49 * w / tw, 0, HAlign.Center, VAlign.Middle,
                      Color.FromArgb(224, 224, 224), LayerNameOf(Nothing), FontStyle.Regular)
    End Sub

    Private Function ViewOutdated(view As EdbRecord) As Boolean
        Dim n As Long
        ' model views without the timestamp cannot be dated
        If Not Long.TryParse(view.GetUser(2002, 0), n) Then Return False
        ' The time stamp 60062 of the block of the function referenced by
        ' 62717 is compared first.
        Dim f = view.GetRef(62717)
        Dim op = If(f.HasValue AndAlso Not f.Value.IsNull, _project.FunctionRecord(f.Value.Id), Nothing)
        If op IsNot Nothing AndAlso op.Has(60009) Then
            Dim bs = op.GetRef(60009)
            Dim b = If(bs.HasValue AndAlso Not bs.Value.IsNull, _project.BlockRecord(bs.Value.Id), Nothing)
            If b IsNot Nothing AndAlso b.Has(60062) Then
                ' When the block has 60062, its stamp alone decides, even if it is not newer.
                ' Example: view stamp 100 and block stamp 120 give True.
                Return b.GetInt(60062, 0) > n
            End If
        End If
        ' Otherwise the time stamp of the function referenced by 62705.
        Dim a = view.GetRef(62705)
        If Not a.HasValue OrElse a.Value.IsNull Then Return False
        Dim ap = _project.FunctionRecord(a.Value.Id)
        Dim m As Long
        ' The function stamp must also parse as Long, and equal stamps count as current.
        Return ap IsNot Nothing AndAlso Long.TryParse(ap.GetUser(2002, 0), m) AndAlso m > n
    End Function

    Private Shared Function DimensionOvershoot(r As EdbRecord) As Double
        ' Property 61723 sets the overshoot of the extension lines; a value
        ' out of range (<=0 or >=100) gives 2 mm.
        Dim ov As Double = r.GetDouble(61723, 0)
        Return If(ov > 0 AndAlso ov < 100, ov, 2.0)
    End Function

    Private Sub DrawDimension(r As EdbRecord, sheet As Sheet, col As Color, w As Double, _
                              layerName As String, layerRec As EdbRecord, sink As IDrawSink)
        ' A numeric stream value of 60962 is preferred over the record property, and the result is
        ' in radians.
        Dim ang = FirstStreamDouble(r, 60962, r.GetDouble(60962, 0))
        Dim p1 = r.GetPointOrZero(61761)
        Dim p2 = r.GetPointOrZero(61767)
        Dim p3 = r.GetPointOrZero(61764)
        Dim p4 = r.GetPointOrZero(61768)
        Dim dx As Double = p4.X - p2.X, dy As Double = p4.Y - p2.Y
        Dim le As Double = Math.Sqrt(dx * dx + dy * dy)
        ' A measuring line shorter than 1e-6 takes its direction from the angle 60962 instead.
        If le < 0.000001 Then dx = Math.Cos(ang) : dy = Math.Sin(ang) Else dx /= le : dy /= le

        ' The direction of the extension lines, from the measured points
        ' to the measuring line.
        Dim lx As Double = p4.X - p3.X, ly As Double = p4.Y - p3.Y
        Dim ll As Double = Math.Sqrt(lx * lx + ly * ly)
        ' When p3 and p4 coincide, the direction runs from p1 to p2. When those coincide too, it
        ' is (dy, -dx), for example (0, -1) for a line along +X.
        If ll < 0.000001 Then lx = p2.X - p1.X : ly = p2.Y - p1.Y : ll = Math.Sqrt(lx * lx + ly * ly)
        ' Without extension lines the direction is perpendicular to the
        ' measuring line.
        If ll > 0.000001 Then lx /= ll : ly /= ll Else lx = dy : ly = -dx
        ' Flag 4 of property 61725: draw the origin extension with its circle
        Dim inside As Boolean = (r.GetInt(61725, 0) And 4) <> 0
        ' With property 61721 = 0 and no stored value text, a page scale
        ' other than 1 or a unit or suffix (61730/61732), the dimension is
        ' drawn from its points with the overshoot and the arrows scaled by
        ' the page scale.
        If r.GetInt(61721, -1) = 0 AndAlso (String.IsNullOrEmpty(r.GetString(61770)) _
                OrElse _pageScale <> 1.0 OrElse r.Has(61730) OrElse r.Has(61732)) Then
            Dim s As Double = _pageScale
            Dim ext As Double = r.GetDouble(61772, 0)
            Dim ovr As Double = r.GetDouble(61723, 0)
            ' The overshoot is scaled by the page scale here, but the default 2.0 is not. Example:
            ' 61723 = 2 at page scale 0.5 gives 1.
            Dim ov1 As Double = If(ovr > 0 AndAlso ovr < 100, ovr * s, 2.0)
            sink.DrawLine(p3.X + lx * ext, p3.Y + ly * ext, p4.X + lx * ov1, p4.Y + ly * ov1, w, 0, col, layerName)
            sink.DrawLine(p1.X + lx * ext, p1.Y + ly * ext, p2.X + lx * ov1, p2.Y + ly * ov1, w, 0, col, layerName)
            sink.DrawLine(p2.X, p2.Y, p4.X, p4.Y, w, 0, col, layerName)
            For Each n In {New With {.x = p4.X, .y = p4.Y, .d = 1.0},
                           New With {.x = p2.X, .y = p2.Y, .d = -1.0}}
                ' Arrows sit at both ends with their tips at p4 and p2. Each is 1.2375·s long and
                ' 0.575·s wide at its base.
                Dim hx As Double = n.x - n.d * dx * DimArrowLength * s, hy As Double = n.y - n.d * dy * DimArrowLength * s
                Dim hw As Double = -dy * DimArrowHalfWidth * s, hl As Double = dx * DimArrowHalfWidth * s
                sink.FillPolygon({hx + hw, hy + hl, n.x, n.y, hx - hw, hy - hl}, col, layerName)
            Next
            ' the value is the measured length, with a unit prefix and a
            ' suffix if given
            Dim vs As Double = r.GetDouble(61752, 1)
            If vs <= 0 Then vs = 1
            ' The unit prefix 61728 is read only when 61723 is non-zero. High byte 4 with low byte
            ' 1 divides by 10, with low byte 2 by 1000. Example: length 250, vs 1 and &H401 give
            ' 25.
            Dim nt As Integer = If(r.GetDouble(61723, 0) <> 0, r.GetInt(61728, 0), 0), vscale As Double = 1
            If (nt >> 8) = 4 Then
                Select Case nt And 255
                    Case 1 : vscale = 10
                    Case 2 : vscale = 1000
                End Select
            End If
            ' Rounded to two places, and the format "0.##" shows 12.50 as 12.5.
            Dim v As Double = Math.Round(le * vs / vscale, 2)
            Dim unitIs As String = r.GetString(61730)
            Dim unitText As String = r.GetString(61770)
            ' A stored text 61770 replaces both the number and the suffix 61732. The prefix 61730
            ' is still put before it with one space.
            Dim txtIs As String = (If(String.IsNullOrEmpty(unitIs), "", unitIs.TrimEnd() + " ")) & If(String.IsNullOrEmpty(unitText), v.ToString("0.##", _project.ProjectCulture()) + r.GetString(61732), unitText)
            Dim dRot As Double = Math.Atan2(dy, dx) * 180 / Math.PI
            ' The angle is brought into (-90, 90] so text never reads upside down. Example: 180
            ' becomes 0 and -90 becomes 90.
            While dRot > 90.001 : dRot -= 180 : End While
            While dRot <= -89.999 : dRot += 180 : End While
            If Math.Abs(dRot) < 0.001 Then dRot = 0
            Dim ha3 As HAlign = Nothing, va3 As VAlign = Nothing
            ' A stream value of 60966 takes precedence over the record and layer justification.
            Justification(CInt(FirstStreamDouble(r, 60966, JustificationOf(r, layerRec))), ha3, va3)
            Dim pt As PointD = r.GetPointOrZero(61769)
            ' without an own text height (60961) the height follows the
            ' page scale
            Dim th3 As Double = If(r.Has(60961), TextHeight(r, layerRec), TextHeight(r, layerRec) * s)
            sink.DrawText(pt.X, pt.Y, txtIs, th3, dRot, ha3, va3, col, layerName, FontStyle.Regular)
            Return
        End If
        ' draw the standard geometry; the overshoot is not scaled by the
        ' page scale here.
        Dim ext0 As Double = r.GetDouble(61772, 0)
        Dim ov As Double = DimensionOvershoot(r)
        sink.DrawLine(p3.X + lx * ext0, p3.Y + ly * ext0, p4.X + lx * ov, p4.Y + ly * ov, w, 0, col, layerName)
        If inside Then
            sink.DrawLine(p1.X, p1.Y, p2.X + lx * ov, p2.Y + ly * ov, w, 0, col, layerName)
            ' The origin circle has a fixed radius of 0.625 and is not scaled by the page scale.
            sink.DrawCircle(p2.X, p2.Y, DimOriginRadius, w, 0, col, layerName)
        End If

        ' Another dimension on the page with the same origin points ends
        ' on this measuring line; the line is then drawn from the end of
        ' the nearest such dimension on.
        Dim ix As Double = p2.X, iy As Double = p2.Y, hx0 As Double = (p4.X - p2.X) * dx + (p4.Y - p2.Y) * dy
        ' Only heights between 0 and this dimension's own height count, and the largest wins. The
        ' line then starts at the end of the nearest lower dimension, or at p2 when there is none.
        Dim h1 As Double = 0
        For Each dim2 In _project.InstancesOf(sheet)
            If dim2.TypeId <> T_DIMENSION OrElse dim2 Is r Then Continue For
            Dim st = dim2.GetPointOrZero(61767), en = dim2.GetPointOrZero(61761)
            If Math.Abs(st.X - p2.X) > 0.000001 OrElse Math.Abs(st.Y - p2.Y) > 0.000001 _
                    OrElse Math.Abs(en.X - p1.X) > 0.000001 OrElse Math.Abs(en.Y - p1.Y) > 0.000001 Then Continue For
            Dim p5 = dim2.GetPointOrZero(61768)
            Dim heightFrom = (p5.X - p2.X) * dx + (p5.Y - p2.Y) * dy
            If heightFrom > h1 AndAlso heightFrom < hx0 - 0.000001 Then h1 = heightFrom : ix = p5.X : iy = p5.Y
        Next
        ' The measuring line stops 1 unit before the tip, inside the arrow of length 1.2375. It is
        ' skipped when that end does not lie beyond its start.
        Dim tx As Double = p4.X - dx * 1.0, ty As Double = p4.Y - dy * 1.0
        If (tx - ix) * dx + (ty - iy) * dy > 0 Then sink.DrawLine(ix, iy, tx, ty, w, 0, col, layerName)

        ' the arrow at the end of the measuring line
        Dim a1x As Double = p4.X - dx * DimArrowLength, a1y As Double = p4.Y - dy * DimArrowLength
        Dim aw As Double = -dy * DimArrowHalfWidth, al As Double = dx * DimArrowHalfWidth
        sink.FillPolygon({a1x + aw, a1y + al, p4.X, p4.Y, a1x - aw, a1y - al}, col, layerName)

        ' the stored value text, turned with the dimension
        Dim ta = r.GetString(61770)
        If Not String.IsNullOrEmpty(ta) Then
            ' The value text stands at the dimension angle plus 90 degrees, normalized as in the
            ' other branch. Example: angle 0 gives 90.
            Dim tr As Double = ang * 180 / Math.PI + 90
            While tr > 90.001 : tr -= 180 : End While
            While tr <= -89.999 : tr += 180 : End While
            If Math.Abs(tr) < 0.001 Then tr = 0
            Dim ha2 As HAlign = Nothing, va2 As VAlign = Nothing
            Justification(JustificationOf(r, layerRec), ha2, va2)
            Dim pt2 As PointD = r.GetPointOrZero(61769)
            sink.DrawText(pt2.X, pt2.Y, ta, TextHeight(r, layerRec), tr, ha2, va2, col, layerName, FontStyle.Regular)
        End If
    End Sub

    Private Shared Function FirstStreamDouble(r As EdbRecord, pid As Integer, def As Double) As Double
        For Each p In r.Props
            ' Fixed, user and indexed entries are skipped. The first plain entry holding one of
            ' these numeric types wins, and other value types are passed over.
            If p.Pid <> pid OrElse p.IsFixed OrElse p.IsUserProperty OrElse p.SubIndex >= 0 Then Continue For
            If TypeOf p.Value Is Double Then Return CDbl(p.Value)
            If TypeOf p.Value Is Single Then Return CSng(p.Value)
            If TypeOf p.Value Is Integer Then Return CInt(p.Value)
            If TypeOf p.Value Is Short Then Return CShort(p.Value)
            If TypeOf p.Value Is Byte Then Return CByte(p.Value)
        Next
        Return def
    End Function

    ' Property 60404 makes a sub object or a form text invisible.
    Private Shared Function IsVisible(p As EdbPropertySet) As Boolean
        If Not p.Has(60404) Then Return True
        ' Only bit 1 counts: 3 is visible, 2 is hidden.
        Return (p.GetInt(60404, 1) And 1) <> 0
    End Function

    ' A layer hidden in the project is not drawn.  ( Property 61422 is the
    ' visibility of the screen, 61423 that of the printer. )
    Private Shared Function LayerVisible(layerRec As EdbRecord) As Boolean
        If layerRec Is Nothing Then Return True
        ' Either flag at 0 hides the layer, and a missing layer counts as visible.
        If layerRec.Has(61422) AndAlso layerRec.GetInt(61422, 1) = 0 Then Return False
        If layerRec.Has(61423) AndAlso layerRec.GetInt(61423, 1) = 0 Then Return False
        Return True
    End Function

    ' Property 60412 sets the line type, 60415 its version.  An explicit
    ' line type 0 is the solid line; without a line type the layer
    ' supplies the line type and, if 60415 is zero, the version.
    Private Shared Function LineType(p As EdbPropertySet, layerRec As EdbRecord) As Integer
        Dim style As Integer = p.GetInt(60412, 0), version As Double
        If style = 0 AndAlso p.Has(60412) Then
            Return Encode(0, 0) ' solid line
        ElseIf style <> 0 Then
            version = p.GetDouble(60415, 0)
            ' An own line type without a version defaults to 6, while a layer line type defaults
            ' to the layer's 61430, or 4.
            If version = 0 Then version = 6
        ElseIf layerRec IsNot Nothing Then
            style = layerRec.GetInt(61427, 0)
            version = p.GetDouble(60415, 0)
            If version = 0 Then version = layerRec.GetDouble(61430, 4.0)
        End If
        ' With neither a line type nor a layer, style and version stay 0, which also encodes the
        ' solid line.
        Return Encode(style, version)
    End Function

    ' A sub object that is not taken from a variant and has a line type
    ' without version uses the default line version of the layer.
    Private Shared Function SubObjectLineType(so As EdbPropertySet, layerRec As EdbRecord, fromVariant As Boolean) As Integer
        ' Unlike LineType, the version here comes from the layer instead of defaulting to 6. An
        ' explicit 60415, even 0, goes through LineType.
        If Not fromVariant AndAlso so.GetInt(60412, 0) > 0 AndAlso Not so.Has(60415) AndAlso layerRec IsNot Nothing Then
            Return Encode(so.GetInt(60412, 0), layerRec.GetDouble(61430, 4.0))
        End If
        Return LineType(so, layerRec)
    End Function

    ' Trailing line breaks (with only white space after them) are removed
    ' from a text.
    Friend Shared Function TrimTrailingBreaks(txt As String) As String
        If String.IsNullOrEmpty(txt) Then Return txt
        Dim s As String = txt
        Do
            Dim i = s.LastIndexOfAny({ChrW(13), ChrW(10)})
            ' Example: "a", CR LF, two spaces, CR LF becomes "a", while "a" LF "b" is unchanged.
            ' Spaces after the last break are removed with it.
            If i < 0 OrElse s.Substring(i + 1).Trim().Length > 0 Then Exit Do
            s = s.Substring(0, i)
        Loop
        Return s
    End Function

End Class
End Namespace
