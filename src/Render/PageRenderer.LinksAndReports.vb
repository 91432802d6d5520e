Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

Partial Public Class PageRenderer


    ' Fixed nominal gap between a symbol and a chained piece of text

    Private ReadOnly _Links As New List(Of PageLink)
    Private ReadOnly _Symbols As New List(Of SymbolArea)
    Private ReadOnly _ReportTags As New List(Of ReportTag)

    ' True while the records assigned to a report table area are drawn

#Region "chain positioning"

    ' Size Box extents
    Private Shared Function SizeBox(f As EdbPropertySet, ByRef x1 As Double, ByRef y1 As Double,
            ByRef x2 As Double, ByRef y2 As Double) As Boolean
        Dim corner1 = f.GetPoint(&HEB1E)
        Dim corner2 = f.GetPoint(&HEB1F)
        If corner1 Is Nothing OrElse corner2 Is Nothing Then Return False

        ' Rejects non-finite or out-of-range coordinates so callers fall back or draw nothing
        ' rather than use a corrupt box.
        For Each value In {corner1.Value.X, corner1.Value.Y, corner2.Value.X, corner2.Value.Y}
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse Math.Abs(value) > 1.0E+9 Then Return False
        Next

        ' The stored points may be any two opposite corners; sorting makes x1 ≤ x2 and y1 ≤ y2.
        x1 = Math.Min(corner1.Value.X, corner2.Value.X)
        x2 = Math.Max(corner1.Value.X, corner2.Value.X)
        y1 = Math.Min(corner1.Value.Y, corner2.Value.Y)
        y2 = Math.Max(corner1.Value.Y, corner2.Value.Y)

        Return True
    End Function

    ' Size box centre
    Private Shared Function SizeBoxCentre(f As EdbPropertySet) As PointD?
        Dim x1, y1, x2, y2 As Double
        If Not SizeBox(f, x1, y1, x2, y2) Then Return Nothing
        Return New PointD((x1 + x2) / 2, (y1 + y2) / 2)
    End Function

    ' Resolve a chained text object's text
    Private Function ChainedPropertyText(ch As EdbSubObject, f As EdbRecord) As String
        Dim pid = EplanProject.NormalizePid(ch.GetInt(60771, 0))

        ' Selector 20190 builds an article reference text. For 20190, 20191 and 20193 the index
        ' comes from 60774 (default 1); otherwise it comes from 60772 (default 0).
        Select Case ch.GetInt(60773, 0)
            Case 20190
                Return _project.ArticleRefText(f, pid, ch.GetInt(60774, 1))
            Case 20193, 20191
                Return _project.ResolveFunctionProperty(pid, ch.GetInt(60774, 1), f, ch.GetInt(60773, 0))
            Case Else
                Return _project.ResolveFunctionProperty(pid, ch.GetInt(60772, 0), f, ch.GetInt(60773, 0))
        End Select
    End Function

    ' Does the record carry a PLC address text to draw?
    Private Shared Function PlcAddressText(f As EdbRecord) As Boolean
        If f.GetInt(61381, 0) <> 300 Then Return False
        If f.GetInt(60147, 0) = 2 Then Return False
        Return Not String.IsNullOrEmpty(f.GetUser(&H4FB0, 0))
    End Function

    ' Reference point (60768) on a text object's bounding box
    Private Shared Function BoxReferencePoint(f As EdbRecord, ref As Integer) As PointD?
        If ref = 13 Then
            ' Middle of the longest segment of the polyline(s)
            Dim pts = EplanProject.FunctionPolyline(f)
            If pts.Count < 2 Then Return Nothing
            Dim best = -1.0
            Dim pos As New PointD(0, 0)
            ' Strict > keeps the first of equal-length segments. Because best starts below zero,
            ' the first segment always sets pos.
            For i = 1 To pts.Count - 1
                Dim len = Math.Sqrt((pts(i).X - pts(i - 1).X) ^ 2 + (pts(i).Y - pts(i - 1).Y) ^ 2)
                If len > best Then
                    best = len
                    pos = New PointD((pts(i).X + pts(i - 1).X) / 2, (pts(i).Y + pts(i - 1).Y) / 2)
                End If
            Next
            Return pos
        End If

        ' Only 1–8 are box positions; 6 and any unlisted case fall through to the bottom middle.
        If ref < 1 OrElse ref > 8 Then Return Nothing

        ' The box comes from a rectangle sub-object first, then the record's own corner pair, then
        ' the size box.
        Dim box = f.SubObjects.FirstOrDefault(Function(x) x.Kind = T_RECT AndAlso x.Has(&HF0D3) AndAlso x.Has(&HF0D4))
        Dim pt1, pt2 As PointD
        If box IsNot Nothing Then
            pt1 = box.GetPointOrZero(&HF0D3)
            pt2 = box.GetPointOrZero(&HF0D4)
        ElseIf f.Has(&HF0BF) AndAlso f.Has(&HF0C0) Then
            pt1 = f.GetPointOrZero(&HF0BF)
            pt2 = f.GetPointOrZero(&HF0C0)
        Else
            Dim ax1, ay1, ax2, ay2 As Double
            If Not SizeBox(f, ax1, ay1, ax2, ay2) Then Return Nothing
            pt1 = New PointD(ax1, ay1)
            pt2 = New PointD(ax2, ay2)
        End If

        Dim l = Math.Min(pt1.X, pt2.X)
        Dim r = Math.Max(pt1.X, pt2.X)
        Dim b = Math.Min(pt1.Y, pt2.Y)
        Dim t = Math.Max(pt1.Y, pt2.Y)
        Select Case ref
            Case 1 : Return New PointD(l, t)            ' upper left
            Case 2 : Return New PointD(r, t)            ' upper right
            Case 3 : Return New PointD(l, b)            ' lower left
            Case 4 : Return New PointD(r, b)            ' lower right
            Case 5 : Return New PointD((l + r) / 2, t)  ' top
            Case 7 : Return New PointD(l, (b + t) / 2)  ' left
            Case 8 : Return New PointD(r, (b + t) / 2)  ' right
            Case Else : Return New PointD((l + r) / 2, b)   ' bottom
        End Select
    End Function

    ' Is there a sub-object that belongs to the given text object's index?
    Private Shared Function HasRefSeparator(subObjects As IEnumerable(Of EdbSubObject),
            so As EdbSubObject) As Boolean
        Dim id = so.GetInt(&HEE18, -1)
        Return subObjects.Any(Function(x) x.Kind = T_SYMBOL AndAlso x.Has(&HE01E) AndAlso
            x.GetInt(60513, -1) = 10947 AndAlso x.GetInt(&HEC14, -1) = id)
    End Function

    ' Bottom and top of a text line block for alignment j, relative to the reference y
    Private Shared Sub LineBox(y As Double, h As Double, j As Integer, lines As Integer, lineFactor As Double, ByRef bottom As Double, ByRef top As Double)
        ' The block is 1.5 × h per line, scaled by lineFactor, with at least one line. For
        ' example, h = 2, two lines and factor 1 give height 6, so j = 5 yields bottom y − 3 and
        ' top y + 3.
        Dim height = 1.5 * h * Math.Max(1, lines) * lineFactor
        ' Alignments 1–12 form rows of three. 1–3 hang the block below y, 4–6 centre it on y, and
        ' 7–12 or any other value put its bottom on y.
        Select Case If(j >= 1 AndAlso j <= 12, (j - 1) \ 3, 2)
            Case 0 : bottom = y - height : top = y
            Case 1 : bottom = y - height / 2 : top = y + height / 2
            Case Else : bottom = y : top = y + height
        End Select
    End Sub

    ' Position of a text chained to a placed text, in page coordinates:
    ' flag 8 places it below, flag 16 above, T_CIRCLE to the right and
    ' otherwise to the left of the placed text; the alignment j fixes
    ' the reference point of the chained text
    Private Shared Function ChainPosition(a As PlacedText, flags As Integer, txt As String,
            h As Double, j As Integer, Optional lineFactor As Double = 1, Optional extraGap As Double = 0) As PointD
        ' Local coordinates (x: along the text run, y: across it)
        Dim cosA = Math.Cos(a.Angle), sinA = Math.Sin(a.Angle)
        ' Rotates the anchor by −Angle (radians) so the text run lies along local x. The last line
        ' rotates the result back into page coordinates.
        Dim lx = a.Pos.X * cosA + a.Pos.Y * sinA
        Dim ly = -a.Pos.X * sinA + a.Pos.Y * cosA

        Dim along, across As Double
        Dim lines = TextLayout.LineCount(txt)
        Dim sizeY = 1.5 * h * lines * lineFactor
        Dim y = If(j >= 1 AndAlso j <= 12, (j - 1) \ 3, 2)
        If (flags And 24) <> 0 Then
            ' Gap to the previous or following line in the text run
            Dim bottom, top As Double
            LineBox(ly, a.Height, a.J, a.Lines, If(a.LineFactor > 0, a.LineFactor, 1), bottom, top)
            If (flags And 8) <> 0 Then
                ' Below the text, the placed text's trailing spacing (After) widens the gap; above
                ' it, nothing is added.
                bottom -= a.After
                across = If(y = 1, bottom - sizeY / 2, If(y = 0, bottom, bottom - sizeY))
            Else
                across = If(y = 1, top + sizeY / 2, If(y = 0, top + sizeY, top))
            End If
            along = lx
        Else
            ' Gap to the left or right of the text
            Dim x = If(a.J >= 1 AndAlso a.J <= 12, (a.J - 1) Mod 3, 0)
            ' An alignment outside 1–12 is treated as left-aligned, so the run starts at the
            ' anchor.
            Dim l = If(x = 1, lx - a.Width / 2, If(x = 0, lx, lx - a.Width))
            Dim r = l + a.Width
            ' Empty text has zero width, so the chained position is just the gap away from the
            ' placed text.
            Dim sizeX = If(String.IsNullOrEmpty(txt), 0, TextLayout.Measure(txt, h, FontStyle.Regular))
            Dim xx = If(j >= 1 AndAlso j <= 12, (j - 1) Mod 3, 0)
            ' The gap shrinks for small text and is full at h ≥ 1.8. For example, h = 0.9 gives
            ' 0.75 × 0.5 = 0.375, and a negative extraGap adds nothing.
            Dim gap = ChainGap * Math.Min(1, h / 1.8) + Math.Max(0, extraGap)
            ' Bit 32 (the value of T_CIRCLE) selects the right side; otherwise the text ends gap
            ' units left of the placed text.
            Dim start = If((flags And T_CIRCLE) <> 0, r + gap, l - gap - sizeX)
            along = If(xx = 1, start + sizeX / 2, If(xx = 0, start, start + sizeX))
            across = ly
        End If

        Return New PointD(along * cosA - across * sinA, along * sinA + across * cosA)
    End Function

#End Region

#Region "Links"

    Public ReadOnly Property Links As List(Of PageLink)
        Get
            Return _Links
        End Get
    End Property

    ' Symbol areas on the page
    Public ReadOnly Property Symbols As List(Of SymbolArea)
        Get
            Return _Symbols
        End Get
    End Property

    Public ReadOnly Property ReportTags As List(Of ReportTag)
        Get
            Return _ReportTags
        End Get
    End Property

    ' Approximate extent of a text block, in page coordinates
    Private Shared Sub TextArea(x As Double, y As Double, txt As String, h As Double, angleDeg As Double,
            j As Integer, ByRef minX As Double, ByRef minY As Double, ByRef maxX As Double, ByRef maxY As Double)
        Dim horizontal As HAlign, vertical As VAlign
        Justification(j, horizontal, vertical)
        Dim lines = TextLayout.LineCount(txt)
        Dim width = TextLayout.Measure(txt, h, FontStyle.Regular)
        Dim left As Double
        Select Case horizontal
            Case HAlign.Center : left = -width / 2
            Case HAlign.Left : left = 0
            Case Else : left = -width
        End Select
        ' The first baseline sits below the reference point by an amount that depends on vertical
        ' alignment and line count; each further line is 1.5 × h lower.
        Dim baseline = -GdiSink.FirstBaselineOffset(vertical, lines, False) * h
        Dim top = baseline + 1.243 * h              ' ascent including leading
        Dim bottom = baseline - (lines - 1) * 1.5 * h - 0.254 * h   ' last descent

        Dim angle = angleDeg * Math.PI / 180
        Dim cos = Math.Cos(angle), sin = Math.Sin(angle)
        ' Starts at the extremes so the first rotated corner sets all four bounds.
        minX = Double.MaxValue : minY = Double.MaxValue : maxX = Double.MinValue : maxY = Double.MinValue
        For Each p In {(left, bottom), (left + width, bottom), (left + width, top), (left, top)}
            ' Rotate each corner about the reference point
            Dim oX = x + p.Item1 * cos - p.Item2 * sin
            Dim oY = y + p.Item1 * sin + p.Item2 * cos
            minX = Math.Min(minX, oX) : maxX = Math.Max(maxX, oX)
            minY = Math.Min(minY, oY) : maxY = Math.Max(maxY, oY)
        Next
        ' Widens the box by 0.4 on each side in link-scaled units, which gives a larger click area
        ' than the glyphs.
        minX -= 0.4 : minY -= 0.4 : maxX += 0.4 : maxY += 0.4
    End Sub

    ' Record a link at text coordinates x, y
    Private Sub AddLink(x As Double, y As Double, txt As String, h As Double, angleDeg As Double, j As Integer,
            target As Sheet, targetPos As PointD?, description As String)
        If target Is Nothing OrElse String.IsNullOrEmpty(txt) Then Return
        Dim minX, minY, maxX, maxY As Double
        ' Link boxes are kept in link scale, unlike drawing coordinates.
        TextArea(x * _linkScale, y * _linkScale, txt, h * _linkScale, angleDeg, j, minX, minY, maxX, maxY)
        If targetPos IsNot Nothing Then
            ' The target position is converted with the target page's own scale, not this page's.
            Dim scale = PageScale(target)
            targetPos = New PointD(targetPos.Value.X / scale, targetPos.Value.Y / scale)
        End If
        Links.Add(New PageLink With {.MinX = minX, .MinY = minY, .MaxX = maxX, .MaxY = maxY, .Target = target, .TargetPos = targetPos, .Text = txt, .Description = description})
    End Sub

    ' Record a link to the first page of an aggregated structure level indicated by selector
    Private Sub AddStructureLink(x As Double, y As Double, txt As String, h As Double, angleDeg As Double, j As Integer,
            selector As Integer, levels As List(Of StructurePart))
        Dim kind = EplanProject.SelectorKind(selector)
        ' Kind 0 means the selector names no structure level, so no link is made.
        If kind = 0 OrElse levels Is Nothing Then Return

        Dim part = levels.FirstOrDefault(Function(l) l.Kind = kind)
        If part Is Nothing Then Return

        Dim target = _project.FirstPageOfLevel(levels, kind)
        If target Is Nothing OrElse target Is _sheet Then Return    ' only links to other pages

        AddLink(x, y, txt, h, angleDeg, j, target, Nothing, "first page of " & part.FullName & ": " & target.ToString)
    End Sub

#End Region

#Region "report template"

    ' Draw the records of the report forms placed on a report page: records
    ' outside the forms' table areas once, the records of a table area once
    ' for each row record of that area
    Private Sub DrawReportRows(sheet As Sheet, rows As List(Of EdbRecord), sink As IDrawSink)
        ' Report properties that a report text of the page already shows
        Dim suppressed As New HashSet(Of Integer)(_project.ReportTextsOf(sheet).Select(Function(t) EplanProject.NormalizePid(t.GetInt(60941, 0))))
        ' Concatenating "" turns a missing form name into an empty key, which the next line skips.
        For Each grp As IGrouping(Of String, EdbRecord) In rows.GroupBy(Function(r) r.GetString(60022) & "")
            If grp.Key.Length = 0 Then Continue For
            Dim form = _project.FormByName(grp.Key)
            If form Is Nothing Then AppLog.Write("Report page {0}: form '{1}' not in the project", sheet.Name, grp.Key) : Continue For
            ' OrderBy is stable, so records with equal 60405 keep their stored order; a missing
            ' value sorts as 64.
            Dim instances = _project.InstancesOf(form).OrderBy(Function(x) x.GetInt(60405, 64)).ToList()

            ' Areas of the form's table records
            Dim areas As New List(Of ReportArea)
            For Each area In instances
                If area.TypeId = T_TABLE Then
                    Dim pt1 = area.GetPointOrZero(&HF0D3), pt2 = area.GetPointOrZero(&HF0D4)
                    areas.Add(New ReportArea With {
                        .Kind = area.GetInt(&HF290, 0),
                        .Left = Math.Min(pt1.X, pt2.X), .Right = Math.Max(pt1.X, pt2.X),
                        .Bottom = Math.Min(pt1.Y, pt2.Y), .Top = Math.Max(pt1.Y, pt2.Y)})
                End If
            Next

            ' Pass 1: a table record assigns the record that carries its
            ' reference key to its own area; other records follow the area
            ' that contains their bounds, lines and rectangles also an area
            ' close to them
            Dim owner As New Dictionary(Of EdbRecord, ReportArea)
            For Each area In instances
                If area.TypeId <> T_TABLE Then Continue For
                Dim pt = area.GetRef(&HF292)
                If Not pt.HasValue Then Continue For
                ' The record sharing the table's reference key is tied to the area of that kind
                ' that contains the table's first corner. A later table with the same key
                ' overwrites the earlier assignment.
                Dim formEnt = instances.FirstOrDefault(Function(f) f IsNot area AndAlso
                    f.GetRef(&HF292) = pt.Value)
                Dim pos = area.GetPointOrZero(&HF0D3)
                Dim formArea = areas.FirstOrDefault(Function(a) a.Kind = area.GetInt(&HF290, 0) AndAlso
                    a.Left <= pos.X AndAlso pos.X <= a.Right AndAlso a.Bottom <= pos.Y AndAlso pos.Y <= a.Top)
                If formEnt IsNot Nothing AndAlso formArea IsNot Nothing Then
                    owner(formEnt) = formArea
                End If
            Next
            For Each area In instances
                ' Records already assigned by key keep that area. Otherwise the first area, in
                ' instance order, that contains the bounds wins.
                If area.TypeId = T_TABLE OrElse owner.ContainsKey(area) Then Continue For
                Dim bounds = ObjectBounds(area)
                If bounds Is Nothing Then Continue For
                For Each ar In areas
                    If ar.Contains(bounds.Value) Then owner(area) = ar : Exit For
                Next
                If owner.ContainsKey(area) Then Continue For
                ' Lines, rectangles and polylines get a second, looser containment test. Anything
                ' still unassigned draws once as a free record.
                If area.TypeId = T_LINE OrElse area.TypeId = T_RECT OrElse area.TypeId = T_POLYLINE Then
                    For Each ar In areas
                        If ar.Contains(bounds.Value, 2, 0.5) Then owner(area) = ar : Exit For
                    Next
                End If
            Next

            ' Pass 2: the form's free records draw once, offset by the
            ' position of the form's placement record; the records of a
            ' table area then draw once for each row record of that area
            Dim row = grp.FirstOrDefault(Function(r) r.GetInt(&HEA78, -1) = &H5)
            Dim oX = 0.0, oY = 0.0
            If row IsNot Nothing Then
                Dim sp = row.GetPointOrZero(PID_SYM_POS)
                oX = sp.X / _pageScale : oY = sp.Y / _pageScale
            End If
            ' Wraps the sink only when there is a non-zero shift.
            Dim rowSink As IDrawSink = If(oX = 0 AndAlso oY = 0, sink, New OffsetSink(sink, oX, oY))

            ' The form name is set only while free records draw; Finally clears it even if a draw
            ' throws.
            _reportFormName = grp.Key
            Try
                For Each f In instances
                    If f.TypeId = T_TABLE OrElse owner.ContainsKey(f) Then Continue For
                    SafeDraw(Sub() DrawInstance(f, sheet, rowSink), sheet, f)
                Next
            Finally
                _reportFormName = Nothing
            End Try

            ' A record's &HEA78 value picks the table area of the same kind. Records with no
            ' matching area, including those without the value, are not rows.
            For Each f In grp
                Dim row2 = f.GetInt(&HEA78, -1)
                Dim area = areas.FirstOrDefault(Function(a) a.Kind = row2)
                If area Is Nothing Then Continue For
                Dim sp = f.GetPoint(PID_SYM_POS)
                Dim fX = 0.0, fY = 0.0
                ' This shift moves area content from the area's top-left corner to the row's
                ' position. A row without a position draws the content where the template has it.
                If sp IsNot Nothing Then fX = sp.Value.X / _pageScale - area.Left : fY = sp.Value.Y / _pageScale - area.Top
                Dim tblSink As IDrawSink = New OffsetSink(sink, fX, fY)
                For Each kv In owner
                    If kv.Value IsNot area Then Continue For
                    ' Property texts draw only for report properties that
                    ' no report text of the page already shows
                    If kv.Key.TypeId = T_PROPTEXT Then
                        Dim pid = EplanProject.NormalizePid(kv.Key.GetInt(&HED63, 0))
                        ' Only report properties 11000–11099 that no page report text already
                        ' shows are drawn.
                        If pid < 11000 OrElse pid > 11099 OrElse suppressed.Contains(pid) Then Continue For
                    End If
                    ' The flag is true only around each single draw; Finally resets it if the draw
                    ' fails.
                    _inReportArea = True
                    Try
                        SafeDraw(Sub() DrawInstance(kv.Key, sheet, tblSink), sheet, kv.Key)
                    Finally
                        _inReportArea = False
                    End Try
                Next
            Next
        Next
    End Sub

#End Region

End Class

End Namespace
