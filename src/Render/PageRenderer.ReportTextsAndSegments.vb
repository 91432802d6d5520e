' Lays out a sheet's report texts and finds the line segments between its connection points.
' DrawReportTexts first computes an anchor for every table cell by stacking it below its header's
' table point, then draws each visible text at its stacked or own point, and turns labels it
' measures into ReportTags. FindSegments buckets connection points by row and column, marks
' touching pairs (filling _touchAlias and _connected), then pairs each remaining point with the
' nearest opposite-facing point ahead and passes the list to ColorSegments. The two OwnerKeyOf
' overloads, with LearnPointTypes, give a record and a ref to it the same table-tagged key.
Imports System.Drawing
Imports System.Globalization
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

  Partial Public Class PageRenderer

#Region "Options and construction"

#End Region

#Region "Report texts"
    ''' <summary>
    ''' Report texts: table cells refer to their header (PID 60502) and are stacked
    ''' below the header's table point; cells without a text are left out. Loose
    ''' report texts are placed on their own anchor point.
    ''' </summary>
    Private Sub DrawReportTexts(sheet As Sheet, sink As IDrawSink)
      Dim texts = _project.ReportTextsOf(sheet)

      ' absolute anchor point of every table cell
      Dim anchorOf As New Dictionary(Of Integer, PointD)
      ' byId indexes the sheet's report texts by Id, with a later duplicate Id replacing an
      ' earlier one; it checks that a header ref points at a text of this sheet and finds the
      ' header again when drawing.
      Dim byId As New Dictionary(Of Integer, EdbRecord)
      For Each r In texts
        byId(r.Id) = r
      Next

      '-- group the cells below their header
      Dim members As New Dictionary(Of Integer, List(Of EdbRecord))
      For Each r In texts
        Dim refp = r.GetRef(60502)
        ' A record joins a header's group only if its 60502 ref is set, non-null and names a text
        ' of this sheet, and bit 8 of its 60503 flags is set; every other record keeps its own
        ' anchor point.
        If refp.HasValue AndAlso Not refp.Value.IsNull AndAlso byId.ContainsKey(refp.Value.Id) Then
          If (r.GetInt(60503, 0) And 8) <> 0 Then
            Dim mlist As List(Of EdbRecord) = Nothing
            If Not members.TryGetValue(refp.Value.Id, mlist) Then
              mlist = New List(Of EdbRecord)
              members(refp.Value.Id) = mlist
            End If
            mlist.Add(r)
          End If
        End If
      Next

      '-- stack header and cells below the table point
      For Each g In members
        Dim header = byId(g.Key)
        Dim cellsList As New List(Of EdbRecord) From {header}
        ' The header is always first, even with empty text; members follow in Id order, and those
        ' with empty page text are dropped so they take no line in the stack.
        cellsList.AddRange(From x In g.Value Order By x.Id Where Not String.IsNullOrEmpty(_project.PageText(x.GetString(60511))))

        ' line height per member
        Dim lineH = (From m In cellsList Select 1.5 * TextHeight(m, _project.Layer(m.GetInt(60411, -1))) * Math.Max(1, TextLayout.LineCount(If(_project.PageText(m.GetString(60511)), "")))).ToList()

        ' Each lineH entry is 1.5 × the text height × the line count (at least 1), so a three-line
        ' cell of height 2.5 takes 11.25.
        Dim tpos = header.GetPointOrZero(60501)
        Dim hlayer = _project.Layer(header.GetInt(60411, -1))
        Dim hh As HAlign, vv As VAlign
        Justification(JustificationOf(header, hlayer), hh, vv)
        ' The start of cy puts the header line's chosen vertical edge on the table point: Top
        ' starts at tpos.Y, Bottom one full line above it, and middle half a line above it.
        Dim cy As Double
        Select Case vv
          Case VAlign.Top : cy = tpos.Y
          Case VAlign.Bottom : cy = tpos.Y + lineH(0)
          Case Else : cy = tpos.Y + lineH(0) / 2
        End Select

        ' With the T_TABLE flag the whole stack is centred on the table point instead, starting
        ' half the summed line heights above tpos.Y.
        If (header.GetInt(60503, 0) And T_TABLE) <> 0 Then cy = tpos.Y + lineH.Sum() / 2

        ' Example: lineH = {6, 6, 9}, middle alignment, no table flag, tpos.Y = 0. cy starts at 3,
        ' and the cells get Y 0, −6 and −13.5 as cy drops by each line height, so later cells sit
        ' lower.
        For i = 0 To cellsList.Count - 1
          Dim cy1 As Double
          Select Case vv
            Case VAlign.Top : cy1 = cy
            Case VAlign.Bottom : cy1 = cy - lineH(i)
            Case Else : cy1 = cy - lineH(i) / 2
          End Select
          ' Every cell shares the header's X; only Y is stacked.
          anchorOf(cellsList(i).Id) = New PointD(tpos.X, cy1)
          cy -= lineH(i)
        Next
      Next

      '-- draw everything that has a text, in record order
      For Each r In texts
        ' The visibility and layer checks come before the empty-text test, so a hidden record gets
        ' no frame either.
        If Not IsVisible(r) Then Continue For
        Dim layer = _project.Layer(r.GetInt(60411, -1))
        If Not LayerVisible(layer) Then Continue For
        Dim s = _project.PageText(r.GetString(60511))
        If String.IsNullOrEmpty(s) Then
          ' empty, but it may carry a text frame; draw the frame
          Dim fa0 = TextAngle(r) * 180 / Math.PI
          If HasTextFrame(r, fa0) Then
            Dim hh0 As HAlign, vv0 As VAlign
            Justification(JustificationOf(r, layer), hh0, vv0)
            DrawTextFrame(r, layer, r.GetPointOrZero(60501), fa0, hh0, vv0, ColorOf(r, layer), LayerNameOf(layer), sink)
          End If
          Continue For
        End If
        Dim pt As PointD
        Dim just As Integer = 0
        ' The header and its members both have anchors and take their justification from the
        ' header record. A loose text uses its own 60501 point and passes just = 0, as does a cell
        ' whose header lookup fails.
        If anchorOf.TryGetValue(r.Id, pt) Then
          ' table cell: stacked position; inherit the header's alignment
          Dim href = r.GetRef(60502)
          Dim hdr As EdbRecord = Nothing
          If href.HasValue AndAlso Not href.Value.IsNull AndAlso byId.TryGetValue(href.Value.Id, hdr) Then
            just = JustificationOf(hdr, _project.Layer(hdr.GetInt(60411, -1)))
          End If
        Else
          pt = r.GetPointOrZero(60501)
        End If
        DrawTextObject(r, layer, pt, s, ColorOf(r, layer), LayerNameOf(layer), sink, , just)

        ' report tag for 20005/20006 labels: the label area as measured by SymbolExtents
        Select Case EplanProject.NormalizePid(r.GetInt(60941, 0))
          Case 20005, 20006
            Dim ex As New SymbolExtents With {.InLabel = True}
            DrawTextObject(r, layer, pt, s, Color.Black, LayerNameOf(layer), ex, , just)
            Dim a = ex.LabelArea()
            ' If no label area was measured, no tag is added.
            If a.HasValue Then ReportTags.Add(New ReportTag With {.Text = s, .MinX = a.Value.Left, .MinY = a.Value.Top, .MaxX = a.Value.Right, .MaxY = a.Value.Bottom})
        End Select
      Next
    End Sub
#End Region

#Region "Connections"
    ''' <summary>
    ''' Picks two corner points by record type. Text types give a zero-size box at their anchor, a
    ''' circle gives its centre ± |X| of 60556, and a polyline gives its vertex minima and maxima;
    ''' an empty polyline or any other type gives Nothing.
    ''' </summary>
    Private Shared Function ObjectBounds(r As EdbRecord) As RectangleF?
      Dim a As PointD, b As PointD
      Select Case r.TypeId
        Case T_LINE
          a = r.GetPointOrZero(60531) : b = r.GetPointOrZero(60532)
        Case T_RECT, T_IMAGE, T_QRCODE
          a = r.GetPointOrZero(61651) : b = r.GetPointOrZero(61652)
        Case T_CIRCLE
          Dim c = r.GetPointOrZero(60555)
          Dim rr = Math.Abs(r.GetPointOrZero(60556).X)
          a = New PointD(c.X - rr, c.Y - rr) : b = New PointD(c.X + rr, c.Y + rr)
        Case T_TEXT, T_PROPTEXT, T_TEXTBOX
          a = r.GetPointOrZero(60501) : b = a
        Case T_POLYLINE
          Dim v = EplanProject.PolylineVertices(r)
          If v.Count = 0 Then Return Nothing
          a = New PointD(v.Min(Function(p) p.X), v.Min(Function(p) p.Y))
          b = New PointD(v.Max(Function(p) p.X), v.Max(Function(p) p.Y))
        Case Else
          Return Nothing
      End Select
      ' Min and Max order the corners, so a = (5,2) and b = (1,8) give left 1, top 2, right 5,
      ' bottom 8 whichever point comes first; values are narrowed to Single.
      Return RectangleF.FromLTRB(CSng(Math.Min(a.X, b.X)), CSng(Math.Min(a.Y, b.Y)), CSng(Math.Max(a.X, b.X)), CSng(Math.Max(a.Y, b.Y)))
    End Function
#End Region

#Region "Segments"
    ''' <summary>ConnPoint key: the owning symbol ref id plus connection point index.</summary>
    Private Shared Function CpKey(owner As Integer, index As Integer) As Long
      ' The owner fills bit 16 upward and the low 16 bits of the index fill the rest, so owner 5
      ' with index 2 gives 5 × 65536 + 2 = 327682.
      Return (CLng(owner) << 16) Or (index And &HFFFF)
    End Function

    ''' <summary>
    ''' Learns which TypeIds belong to IPoint and to Potential records, so that an
    ''' owner ref can be told apart by table. TypeIds found in both tables count
    ''' as IPoint.
    ''' </summary>
    Private Sub LearnPointTypes()
      ' The sets are built once, on the first call, from the whole IPoint and Potential tables
      ' rather than per sheet.
      If _ipointTypes Is Nothing Then
        _ipointTypes = New HashSet(Of Integer)(From x In _project.Main.Records("IPoint") Select x.TypeId)
        _potentialTypes = New HashSet(Of Integer)(From x In _project.Main.Records("Potential") Select x.TypeId)
        ' ToList materializes the intersection first, because Intersect reads _potentialTypes
        ' lazily and changing that set while it is being enumerated would throw.
        _potentialTypes.ExceptWith(_ipointTypes.Intersect(_potentialTypes).ToList())
      End If
    End Sub

    ''' <summary>The owner key of an owner record: the Id disambiguated by table.</summary>
    Private Function OwnerKeyOf(r As EdbRecord) As Integer
      ' A record without a table gets "" and keeps its plain Id. Table names are compared ignoring
      ' case. IPoint sets bit 28 and Potential sets bit 29, so Id 7 becomes &H10000007 or
      ' &H20000007 and cannot clash with a plain 7.
      Dim tableName = If(r.Table?.Name, "")
      If String.Equals(tableName, "IPoint", StringComparison.OrdinalIgnoreCase) Then
        Return r.Id Or &H10000000
      ElseIf String.Equals(tableName, "Potential", StringComparison.OrdinalIgnoreCase) Then
        Return r.Id Or &H20000000
      End If
      Return r.Id
    End Function

    ''' <summary>The owner key of an owner ref: the Id disambiguated by table.</summary>
    Private Function OwnerKeyOf([ref] As EdbRef) As Integer
      ' A ref carries only a TypeId, so its table is inferred from the learned type sets; the same
      ' bits as the record overload make both keys match for one object.
      LearnPointTypes()
      If _ipointTypes.Contains([ref].TypeId) Then Return [ref].Id Or &H10000000
      If _potentialTypes.Contains([ref].TypeId) Then Return [ref].Id Or &H20000000
      Return [ref].Id
    End Function

    ''' <summary>
    ''' Finds the line segments of a sheet: every connection point looks along its
    ''' direction for the nearest point facing back. Touching pairs and points on
    ''' special symbols draw no line.
    ''' </summary>
    Private Function FindSegments(sheet As Sheet) As List(Of Segment)
      Dim segments As New List(Of Segment)
      Dim cps = ConnectionPointsOf(sheet)
      ' Fewer than two points cannot form a segment, and the touch state is left untouched.
      If cps.Count < 2 Then Return segments
      Dim byRow As New Dictionary(Of Long, List(Of ConnPoint))
      Dim byColumn As New Dictionary(Of Long, List(Of ConnPoint))
      For Each p In cps
        ' Keys are the coordinate × 100 through CLng, which rounds to nearest with ties to even,
        ' so Y = 12.34 lands in row 1234 and points agreeing to about 0.01 share a bucket.
        AddTo(byRow, CLng(p.Y * 100), p)
        AddTo(byColumn, CLng(p.X * 100), p)
      Next
      Dim functionIds As New HashSet(Of Integer)
      Dim points As New List(Of PointD)
      For Each symref In _project.InstancesOf(sheet)
        ' Only symbol refs with PID_SYM_SYMBOL 255 from a special library are collected. Their Ids
        ' mark attached owners, and their positions are points a line must not pass.
        If symref.TypeId <> T_SYMBOLREF OrElse symref.GetInt(PID_SYM_SYMBOL, 0) <> 255 Then Continue For
        If Not _project.IsSpecialLibrary(symref.GetInt(PID_SYM_LIB, 0)) Then Continue For
        functionIds.Add(symref.Id)
        points.Add(symref.GetPointOrZero(PID_SYM_POS))
      Next

      ' Touching connection points (same spot, opposite directions) draw no line; a
      ' function touching a non-function owner records that owner as its alias.
      Dim hasIntermediatePoint = Function(a As ConnPoint, b As ConnPoint) As Boolean
                                   ' The result is true when any collected position counts as
                                   ' lying between a and b for TouchingPointTarget within
                                   ' FormTouchRadius.
                                   Return points.Any(Function(t) TouchingPointTarget(a, b, t, Options.FormTouchRadius))
                                 End Function
      Dim isAttachedWire = Function(x As ConnPoint) As Boolean
                             Return functionIds.Contains(x.Owner)
                           End Function
      Dim visitedTouch As New HashSet(Of Long)
      ' _touchAlias is reset on each call, but _connected is not cleared here and keeps earlier
      ' entries.
      _touchAlias.Clear()
      Dim touchGroups As New Dictionary(Of String, List(Of ConnPoint))
      For Each pt In cps
        ' The group key rounds to one decimal with invariant formatting, so 3.14, 7.06 becomes
        ' "3.1,7.1" whatever the current culture's decimal separator.
        Dim tkey As String = Math.Round(pt.X, 1).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(pt.Y, 1).ToString(CultureInfo.InvariantCulture)
        Dim gl As List(Of ConnPoint) = Nothing
        If Not touchGroups.TryGetValue(tkey, gl) Then
          gl = New List(Of ConnPoint)() : touchGroups(tkey) = gl
        End If
        gl.Add(pt)
      Next
      For Each gp In touchGroups.Values
        If gp.Count < 2 Then Continue For
        For Each pt In gp
          Dim odir As Integer = OppositeDir(pt.Dir)
          If isAttachedWire(pt) Then Continue For
          For Each q In gp
            ' A partner must face the opposite way, belong to another owner, not be attached, and
            ' lie within 0.02 on both axes.
            If q.Dir <> odir OrElse q.Owner = pt.Owner OrElse isAttachedWire(q) _
              OrElse Math.Abs(q.X - pt.X) > 0.02 OrElse Math.Abs(q.Y - pt.Y) > 0.02 Then Continue For
            Dim ka = CpKey(pt.Owner, pt.Index)
            ' Only pt is marked here; q is marked when its own turn in the group comes.
            visitedTouch.Add(ka)
            ' The alias is stored as −(owner + 1), so owner 0 still gives a nonzero value, −1.
            If pt.IsFunction AndAlso Not q.IsFunction Then _touchAlias(ka) = -(q.Owner + 1L)
            ' Only the first matching partner counts. Non-function points stop without entering
            ' _connected.
            If Not pt.IsFunction Then Exit For
            _connected.Add(ka)
            Exit For
          Next
        Next
      Next
      If Options.Trace Then
        TraceLine("{0} connection points on {1}", cps.Count, sheet.Name)
        For Each p In cps.OrderBy(Function(x) x.Y).ThenBy(Function(x) x.X)
          TraceLine("PT  {0} dir {1}{2}", CpText(p), p.Dir, If(visitedTouch.Contains(CpKey(p.Owner, p.Index)), " touching", ""))
        Next
      End If
      Dim segmentKeys As New HashSet(Of String)
      For Each cp In cps
        If visitedTouch.Contains(CpKey(cp.Owner, cp.Index)) Then Continue For
        If isAttachedWire(cp) Then Continue For
        Dim stepX = 0, stepY = 0
        ' Direction codes: 1 steps +Y, 2 steps +X, 4 steps −Y and 8 steps −X; 3 and any other code
        ' start no search.
        Select Case cp.Dir
          Case 3 : Continue For
          Case 1 : stepY = +1
          Case 2 : stepX = +1
          Case 4 : stepY = -1
          Case 8 : stepX = -1
          Case Else : Continue For
        End Select
        Dim direction = OppositeDir(cp.Dir)
        Dim candidates As List(Of ConnPoint) = Nothing
        If stepX <> 0 Then
          byRow.TryGetValue(CLng(cp.Y * 100), candidates)
        Else
          byColumn.TryGetValue(CLng(cp.X * 100), candidates)
        End If
        If candidates Is Nothing Then Continue For
        Dim best = Double.MaxValue
        Dim bestTouch As Boolean = False
        Dim other As ConnPoint
        ' The nearest candidate more than 0.01 ahead that faces the same or the opposite way
        ' decides. A same-facing one blocks, and ties within 0.01 favour the opposite-facing one.
        ' Example: cp at X = 10 with dir 2 and a dir-8 point at X = 30 gives a line, but a dir-2
        ' point at X = 25 is nearer and leaves none.
        For Each q In candidates
          Dim ahead = If(stepX <> 0, (q.X - cp.X) * stepX, (q.Y - cp.Y) * stepY)
          If ahead <= 0.01 Then Continue For
          If q.Dir <> cp.Dir AndAlso q.Dir <> direction Then Continue For
          If ahead < best - 0.01 Then
            best = ahead : bestTouch = (q.Dir = direction)
            If bestTouch Then other = q
          ElseIf Math.Abs(ahead - best) <= 0.01 AndAlso q.Dir = direction Then
            bestTouch = True : other = q
          End If
        Next
        If Options.Trace Then
          If bestTouch Then
            TraceLine("CP  {0} dir {1}: -> {2}{3}", CpText(cp), cp.Dir, CpText(other),
              If(visitedTouch.Contains(CpKey(other.Owner, other.Index)), " (touching pair: no line)", ""))
          Else
            ' This query repeats the selection only for the message. An empty result comes back
            ' with Owner 0 and is reported as nothing ahead.
            Dim blk = (From q In candidates Where If(stepX <> 0, (q.X - cp.X) * stepX, (q.Y - cp.Y) * stepY) > 0.01 AndAlso (q.Dir = cp.Dir OrElse q.Dir = direction) Order By If(stepX <> 0, (q.X - cp.X) * stepX, (q.Y - cp.Y) * stepY)).FirstOrDefault()
            TraceLine("CP  {0} dir {1}: no line{2}", CpText(cp), cp.Dir,
              If(blk.Owner = 0, " (nothing ahead)", ", blocked by " & CpText(blk) & " dir " & blk.Dir))
          End If
        End If
        If Not bestTouch Then Continue For
        If isAttachedWire(other) Then Continue For
        If points.Count > 0 AndAlso hasIntermediatePoint(cp, other) Then Continue For
        ' A partner belonging to a touching pair gets no segment; a function cp is still recorded
        ' in _connected.
        If visitedTouch.Contains(CpKey(other.Owner, other.Index)) Then
          If cp.IsFunction Then _connected.Add(CpKey(cp.Owner, cp.Index))
          Continue For
        End If
        ' A segment whose LineKey was already added is skipped.
        If Not segmentKeys.Add(LineKey(cp.X, cp.Y, other.X, other.Y)) Then Continue For
        segments.Add(New Segment With {.A = cp, .B = other})
      Next
      ' ColorSegments runs on the finished list before it is returned.
      ColorSegments(sheet, segments)
      Return segments
    End Function

    ''' <summary>
    ''' Appends p to the list under key, creating that list on first use.
    ''' </summary>
    Private Shared Sub AddTo(d As Dictionary(Of Long, List(Of ConnPoint)), key As Long, p As ConnPoint)
      Dim l As List(Of ConnPoint) = Nothing
      If Not d.TryGetValue(key, l) Then
        l = New List(Of ConnPoint)
        d(key) = l
      End If
      l.Add(p)
    End Sub
#End Region

  End Class

End Namespace
