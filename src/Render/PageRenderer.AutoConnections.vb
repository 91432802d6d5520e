' Draws the connection wires held in _segments onto a drawing sink, choosing colour, width, line
' type and layer for each segment, and decides which segments belong to a cable bundle.
' DrawAutoConnections drives the work: it clears the stub-layer cache and the instance map, calls
' BundleSegments (which classifies endpoints through StubLayer), and then draws every segment. For
' patterned lines it puts the endpoints in a fixed order and adds circle decorations where needed.
' Colour and width lookups by potential name are built on first use and cached in _potentialColors
' and _potentialWidths. The remaining helpers answer geometry and connection-state questions from
' _segments and _connected, and work out the direction of interruption points across pages.
Imports System.Drawing
Imports System.Globalization
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer

    '  Smart connections 

    ' The project's 'Potential' components keyed by their NAME, holding the EPLAN
    ' palette colour index (#31005) they define (a Cable / PE / Neutral / internal link
    ' painted in one colour).
    ' The exporter line width (#31016) by potential name.

    ''' <summary>A wire's own/effective colour index, as EPLAN shows it (resolved through its
    ''' line layer's default colour — PotentialJunctionColor).</summary>
    Private Function ShownColorIndex(s As Segment) As Integer
        ' Passes the segment's own colour index and line layer to the overload below.
        Return ShownColorIndex(s.ColorIndex, s.LineLayer)
    End Function

    ''' <summary>
    ''' A non-negative own index wins. Otherwise the result comes from property 61428 of the line
    ''' layer, or -1 when the layer id is not positive, the layer is missing, or the property is
    ''' absent. Example: colorIndex -1 and lineLayer 5 whose 61428 is 3 gives 3.
    ''' </summary>
    Private Function ShownColorIndex(colorIndex As Integer, lineLayer As Integer) As Integer
        If colorIndex >= 0 Then Return colorIndex
        Dim ly = If(lineLayer > 0, _project.Layer(lineLayer), Nothing)
        Return If(ly IsNot Nothing AndAlso ly.Has(61428), ly.GetInt(61428, -1), -1)
    End Function

    ''' <summary>The line widths (#31016) the connections define, keyed by their potential NAME
    ''' — empty when the project has no 'Potential' table.</summary>
    Private Function PotentialWidthsByName() As Dictionary(Of String, Double)
        ' The map is memoised, so the first call fixes the result for all later calls.
        If _potentialWidths IsNot Nothing Then Return _potentialWidths
        Dim map As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Dim potentials As EdbTable = _project.Main.Table("Potential")
        For Each c In _project.AllConnections()
            Dim fromPin As EdbRef? = c.GetRef(60203), toPin As EdbRef? = c.GetRef(60206)
            ' Connections that lack either end reference are skipped. When the project has no
            ' Potential table, every connection is skipped, so the map stays empty.
            If Not fromPin.HasValue OrElse Not toPin.HasValue OrElse potentials Is Nothing Then Continue For
            Dim nm As String = c.GetUser(33000, 0), v As String = c.GetUser(31016, 0)
            ' Both the name and the width text must be present and differ from the "-16002" value.
            If String.IsNullOrEmpty(nm) OrElse String.IsNullOrEmpty(v) OrElse v = "-16002" Then Continue For
            Dim wd As Double
            ' The comma is replaced first, so "0,35" parses as 0.35 under the invariant culture. A
            ' width is kept only when ref 60214 is present and the value lies strictly between 0
            ' and 50. The first connection seen for a name wins, and names are compared
            ' case-insensitively.
            If c.GetRef(60214).HasValue AndAlso Double.TryParse(v.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, wd) AndAlso
               Not wd <= 0 AndAlso Not wd >= 50 AndAlso Not map.ContainsKey(nm) Then map(nm) = wd
        Next
        _potentialWidths = map
        Return map
    End Function

    ''' <summary>The project's potential connection colours — each 'Potential' component's
    ''' (named) EPLAN colour index (#31005), keyed by NAME.</summary>
    Private Function PotentialColorsByName() As Dictionary(Of String, Integer)
        ' Memoised the same way as the width map.
        If _potentialColors IsNot Nothing Then Return _potentialColors
        Dim map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each c In _project.Main.Records("Potential")
            Dim nm As String = c.GetUser(33000, 0), v As String = c.GetUser(31005, 0)
            If String.IsNullOrEmpty(nm) OrElse String.IsNullOrEmpty(v) OrElse v = "-16002" Then Continue For
            Dim ci As Integer
            ' Only non-negative integers are kept, and the first record per name wins. Because the
            ' comparer ignores case, "PE" and "pe" share one entry.
            If Integer.TryParse(v, ci) AndAlso ci >= 0 AndAlso Not map.ContainsKey(nm) Then map(nm) = ci
        Next
        _potentialColors = map
        Return map
    End Function

    ''' <summary>
    ''' Returns True whenever the direction cannot be decided: the IPoint is unknown, its variant is
    ''' neither 0 nor 4, there is no far pin, or either page is unresolved or both are the same
    ''' page. Otherwise the result is whether the variant's direction matches the side the far page
    ''' lies on.
    ''' </summary>
    Private Function LeadsTowards(ipId As Integer, wire As EdbRecord, devOwner As Integer) As Boolean
        Dim ip = _project.Main.Records("IPoint").FirstOrDefault(Function(r) r.GetInt(PID_SYM_VARIANT, -1) >= 0 AndAlso r.Id = ipId)
        If ip Is Nothing Then Return True
        Dim pointsToDevice = VariantDirection(ip.GetInt(PID_SYM_VARIANT, 0))
        If pointsToDevice = 0 Then Return True
        Dim wPin As EdbRef? = wire.GetRef(60203), tPin As EdbRef? = wire.GetRef(60206)
        Dim pn As EdbRef? = Nothing
        ' The far end is the wire end whose owner differs from devOwner. When both ends differ,
        ' the target end (60206) wins because it is checked last.
        If wPin IsNot Nothing AndAlso Not wPin.Value.IsNull AndAlso OwnerKeyOf(wPin.Value) <> devOwner Then
            pn = wPin
        End If
        If tPin IsNot Nothing AndAlso Not tPin.Value.IsNull AndAlso OwnerKeyOf(tPin.Value) <> devOwner Then
            pn = tPin
        End If
        If pn Is Nothing Then Return True
        Dim far = _project.FunctionRecord(pn.Value.Id)
        Dim connSheet = _project.PageOf(ip), farSheet = If(far Is Nothing, Nothing, _project.PageOf(far))
        If connSheet Is Nothing OrElse farSheet Is Nothing OrElse connSheet Is farSheet Then Return True
        ' Page order comes from the position in _project.Pages. Example: the IPoint is on page
        ' index 3 and the far pin on index 1, so farTowardsLeft is True and the method returns
        ' True only for variant 4 (direction -1).
        Dim farTowardsLeft = _project.Pages.IndexOf(farSheet) < _project.Pages.IndexOf(connSheet)
        Return If(farTowardsLeft, pointsToDevice = -1, pointsToDevice = 1)
    End Function

    ''' <summary>
    ''' Applies the same test as LeadsTowards, but every undecidable case returns False, so only a
    ''' definite direction match counts.
    ''' </summary>
    Private Function LeadsAway(ipId As Integer, wire As EdbRecord, devOwner As Integer) As Boolean
        Dim ip = _project.Main.Records("IPoint").FirstOrDefault(Function(r) r.GetInt(PID_SYM_VARIANT, -1) >= 0 AndAlso r.Id = ipId)
        If ip Is Nothing Then Return False
        Dim pointsToDevice = VariantDirection(ip.GetInt(PID_SYM_VARIANT, 0))
        If pointsToDevice = 0 Then Return False
        Dim wPin As EdbRef? = wire.GetRef(60203), tPin As EdbRef? = wire.GetRef(60206)
        Dim pn As EdbRef? = Nothing
        If wPin IsNot Nothing AndAlso Not wPin.Value.IsNull AndAlso OwnerKeyOf(wPin.Value) <> devOwner Then
            pn = wPin
        End If
        If tPin IsNot Nothing AndAlso Not tPin.Value.IsNull AndAlso OwnerKeyOf(tPin.Value) <> devOwner Then
            pn = tPin
        End If
        If pn Is Nothing Then Return False
        Dim far = _project.FunctionRecord(pn.Value.Id)
        Dim connSheet = _project.PageOf(ip), farSheet = If(far Is Nothing, Nothing, _project.PageOf(far))
        If connSheet Is Nothing OrElse farSheet Is Nothing OrElse connSheet Is farSheet Then Return False
        Dim farTowardsLeft = _project.Pages.IndexOf(farSheet) < _project.Pages.IndexOf(connSheet)
        Return If(farTowardsLeft, pointsToDevice = -1, pointsToDevice = 1)
    End Function

    ''' <summary>
    ''' Uses the same acceptance rule for property 31005 as PotentialColorsByName: present, not
    ''' "-16002", and a non-negative integer.
    ''' </summary>
    Private Shared Function HasOwnColor(c As EdbRecord) As Boolean
        Dim v As String = c.GetUser(31005, 0)
        Dim ci As Integer
        Return Not String.IsNullOrEmpty(v) AndAlso Not v = "-16002" AndAlso Integer.TryParse(v, ci) AndAlso ci >= 0
    End Function

    ''' <summary>
    ''' Variant 4 gives -1 and variant 0 gives 1. Any other variant gives 0, which callers treat as
    ''' having no direction.
    ''' </summary>
    Private Shared Function VariantDirection(v As Integer) As Integer
        Select Case v
            Case 4 : Return -1
            Case 0 : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Returns False for an id that is not an IPoint. Returns True when no other function parts
    ''' with a non-negative variant exist, or when ChainPartner finds none among them.
    ''' </summary>
    Private Function LeadsNowhere(id As Integer) As Boolean
        Dim ip = _project.Main.Records("IPoint").FirstOrDefault(Function(r) r.Id = id)
        If ip Is Nothing Then Return False
        Dim others = _project.OtherParts(ip).Where(Function(r) r.TypeId = T_FUNCTION AndAlso r.GetInt(PID_SYM_VARIANT, -1) >= 0).ToList()
        Return others.Count = 0 OrElse _project.ChainPartner(ip, others) Is Nothing
    End Function

    Private Function IPointName(id As Integer) As String
        Dim r = _project.Main.Records("IPoint").FirstOrDefault(Function(x) x.Id = id)
        ' Joins properties 20012, 20013 and 20014, then trims the result. An unknown id yields
        ' Nothing rather than an empty string.
        Return If(r Is Nothing, Nothing, (r.GetUser(20012, 0) & r.GetUser(20013, 0) & r.GetUser(20014, 0)).Trim())
    End Function

    ''' <summary>
    ''' Creates the list the first time a key is seen, so callers can append without checking.
    ''' </summary>
    Private Shared Sub AddAdj(d As Dictionary(Of Long, List(Of (EndP As Integer, Wire As Long))), key As Long, item As (EndP As Integer, Wire As Long))
        Dim l As List(Of (Integer, Long)) = Nothing
        If Not d.TryGetValue(key, l) Then l = New List(Of (Integer, Long)) : d(key) = l
        l.Add(item)
    End Sub

    Private Shared Sub AddIdx(d As Dictionary(Of Long, List(Of Integer)), key As Long, i As Integer)
        Dim l As List(Of Integer) = Nothing
        If Not d.TryGetValue(key, l) Then l = New List(Of Integer)() : d(key) = l
        l.Add(i)
    End Sub

    ''' <summary>
    ''' Draw the exporter-painted "smart connection" wires — the type-31 Lines EPLAN
    ''' materialises at a connection. By default they resolve onto the layer "EPLAN311"
    ''' with its layer properties; wires that belong to a cable bundle are drawn on the
    ''' bundle layer "EPLAN317".
    ''' </summary>
    Private Sub DrawAutoConnections(sink As IDrawSink)
        ' With no segments there is nothing to draw, and the caches below are left untouched.
        If _segments.Count = 0 Then Return
        Dim lay As EdbRecord = _project.Layer(LAYER_CONNECTIONS)
        ' A hidden connection layer suppresses every segment, bundle segments included.
        If Not LayerVisible(lay) Then Return
        ' Without a layer record the colour is red when layer colours are on and black otherwise.
        Dim col As Color = If(lay Is Nothing, If(Options.UseLayerColors, Color.Red, Color.Black), ColorOf(lay))
        ' The layer width defaults to 0.25 and is capped at 0.5.
        Dim w As Double = If(lay Is Nothing, 0.25, Math.Min(lay.GetDouble(61429, 0.25), 0.5))
        Dim lt As Integer = If(lay Is Nothing, 0, lay.GetInt(61427, 0))
        Dim layerName As String = If(lay Is Nothing, "EPLAN311", LayerNameOf(lay))
        Dim bundleLay As EdbRecord = _project.Layer(LAYER_BUNDLE)
        Dim bundleW As Double = If(bundleLay Is Nothing, 1.0, bundleLay.GetDouble(61429, 1.0))
        Dim bundleName As String = If(bundleLay Is Nothing, "EPLAN317", LayerNameOf(bundleLay))
        ' Both caches belong to the current sheet. They are reset here so that StubLayer, called
        ' from BundleSegments, rebuilds them for _sheet.
        _stubLayers.Clear() : _instanceById = Nothing
        Dim bundleSegs = BundleSegments()
        For Each s In _segments
            ' When layer colours are used, segments with colour index 8 are not drawn at all.
            If s.ColorIndex = 8 AndAlso Options.UseLayerColors Then Continue For
            ' Colour precedence is the segment's own index, then its line layer's colour, then the
            ' connection layer's colour. With UseLayerColors off, every segment uses col.
            Dim c As Color = If(s.ColorIndex >= 0 AndAlso Options.UseLayerColors, EplanColor(s.ColorIndex), col)
            If s.ColorIndex < 0 AndAlso s.LineLayer > 0 AndAlso Options.UseLayerColors Then
                Dim lineColorLayer As EdbRecord = _project.Layer(s.LineLayer)
                If lineColorLayer IsNot Nothing Then c = ColorOf(lineColorLayer)
            End If
            ' Line type precedence is the connection layer, then the line layer's type, then the
            ' segment's own positive type, each later one overriding the earlier.
            Dim ltEff As Integer = lt
            If s.LineLayer > 0 Then
                ' (exporter-painted: the wire's destination layer paints it explicitly)
                ltEff = LineType(New EdbSubObject With {.Kind = T_LINE}, _project.Layer(s.LineLayer))
            End If
            If s.OwnLineType > 0 Then
                ltEff = s.OwnLineType
            End If
            If Options.Trace Then
                TraceLine("SEG {0} -> {1} colour index {2}, line layer {3}, bundle {4}",
                          CpText(s.A), CpText(s.B), s.ColorIndex, s.LineLayer, bundleSegs.Contains(s))
            End If
            Dim unorderedA = s.A, unorderedB = s.B
            ' Only patterned lines are reordered, so the pattern always starts from the same end.
            ' Horizontal lines run left to right, vertical lines run from the larger Y down, and
            ' any other line starts at its function endpoint. Solid lines keep their stored order.
            If ltEff <> 0 Then
                If Math.Abs(unorderedA.Y - unorderedB.Y) < 0.000001 Then
                    If unorderedA.X > unorderedB.X Then unorderedA = s.B : unorderedB = s.A
                ElseIf Math.Abs(unorderedA.X - unorderedB.X) < 0.000001 Then
                    If unorderedA.Y < unorderedB.Y Then unorderedA = s.B : unorderedB = s.A
                ElseIf Not unorderedA.IsFunction AndAlso unorderedB.IsFunction Then
                    unorderedA = s.B : unorderedB = s.A
                End If
            End If
            ' Bundle segments take the bundle layer's width and name, ignore the segment's own
            ' width, and get no circle pattern. This applies only when the bundle layer exists.
            If bundleLay IsNot Nothing AndAlso bundleSegs.Contains(s) Then
                sink.DrawLine(unorderedA.X, unorderedA.Y, unorderedB.X, unorderedB.Y, bundleW, ltEff, c, bundleName)
            Else
                sink.DrawLine(unorderedA.X, unorderedA.Y, unorderedB.X, unorderedB.Y, If(s.Width > 0, s.Width, w), ltEff, c, layerName)
                ' The circles are drawn after the line so they sit on top of it.
                If LineStyles.TypeOfCode(ltEff) = 8 Then DrawCircleLinePattern(unorderedA, unorderedB, If(s.Width > 0, s.Width, w), LineStyles.LengthOf(ltEff), c, layerName, sink)
            End If
        Next
    End Sub

    ' One direction of the exporter's circle-chain pattern
    Private Shared Sub DrawCircleLinePattern(a As ConnPoint, b As ConnPoint, width As Double, l As Double, col As Color, layerName As String, sink As IDrawSink)
        ' Places n = floor(length / l) circles spaced l apart and centred along the segment.
        ' Example: length 10 and l 3 give n 3 and start (10 - 6) / 2 = 2, so the centres are at 2,
        ' 5 and 8. The epsilon keeps exact multiples from rounding down.
        Dim vx As Double = b.X - a.X, vy As Double = b.Y - a.Y
        Dim u As Double = Math.Sqrt(vx * vx + vy * vy)
        If u < 0.000001 OrElse l <= 0 Then Return
        Dim n As Integer = CInt(Math.Floor(u / l + 0.000001))
        If n < 1 Then Return
        Dim ux As Double = vx / u, uy As Double = vy / u
        Dim start As Double = (u - (n - 1) * l) / 2.0
        ' The radius is 0.94 times the width, with the width treated as at least 1.
        Dim r As Double = 0.94 * Math.Max(1.0, width)
        For i As Integer = 0 To n - 1
            Dim d As Double = start + i * l
            Dim cx As Double = a.X + ux * d, cy As Double = a.Y + uy * d
            ' Points k = 0..32 fill all 66 slots, and the last point repeats the first, which
            ' closes the polygon.
            Dim pts(65) As Double
            Dim k As Integer = 0
            Do
                Dim th As Double = 2 * Math.PI * k / 32
                pts(2 * k) = cx + r * Math.Cos(th) : pts(2 * k + 1) = cy + r * Math.Sin(th) : k += 1
            Loop While k <= 32
            ' The white fill masks the line under each circle before the outline is drawn.
            sink.FillPolygon(pts, Color.White, layerName)
            sink.DrawCircle(cx, cy, r, 0.13, 0, col, layerName)
        Next
    End Sub

    ''' <summary>
    ''' Segments whose two endpoints are both bundle stubs, or a bundle stub plus a partially wired
    ''' endpoint, join the bundle directly. A segment from a bundle stub to a symbol-reference
    ''' instance becomes a root. A breadth-first walk from each root collects its component, which
    ''' joins the bundle only if every endpoint reached is an instance, a bundle stub or partially
    ''' wired.
    ''' </summary>
    Private Function BundleSegments() As HashSet(Of Segment)
        Dim bundle As New HashSet(Of Segment)
        ' Maps each non-function endpoint owner to the segments that touch it.
        Dim adj As New Dictionary(Of Integer, List(Of Segment))
        For Each seg In _segments
            For Each e In {seg.A, seg.B}
                If e.IsFunction Then Continue For
                Dim l As List(Of Segment) = Nothing
                If Not adj.TryGetValue(e.Owner, l) Then l = New List(Of Segment)() : adj(e.Owner) = l
                l.Add(seg)
            Next
        Next
        ' isInstance depends on _instanceById, which StubLayer fills lazily. The classification
        ' loop below calls StubLayer before any isInstance test runs.
        Dim isInstance = Function(e As ConnPoint) As Boolean
                             If e.IsFunction Then Return False
                             Dim o As EdbRecord = Nothing
                             Return _instanceById IsNot Nothing AndAlso _instanceById.TryGetValue(e.Owner, o) AndAlso o.TypeId = T_SYMBOLREF
                         End Function
        ' Owner keys of the IPoint functions on the current sheet.
        Dim lv As New HashSet(Of Integer)
        If _sheet IsNot Nothing Then
            For Each f In _project.FunctionsOf(_sheet)
                If f.Table IsNot Nothing AndAlso String.Equals(f.Table.Name, "IPoint", StringComparison.OrdinalIgnoreCase) Then
                    lv.Add(OwnerKeyOf(f))
                End If
            Next
        End If
        ' A partially wired endpoint is a function endpoint that is absent from _connected and
        ' owned by an IPoint on this sheet.
        Dim isPartiallyWired = Function(e As ConnPoint) e.IsFunction AndAlso Not _connected.Contains(CpKey(e.Owner, e.Index)) AndAlso lv.Contains(e.Owner)
        Dim q As New Queue(Of Integer)
        Dim roots As New List(Of (Seg As Segment, Other As Integer))
        For Each seg In _segments
            Dim lA As Integer = StubLayer(seg.A), lB As Integer = StubLayer(seg.B)
            If lA = LAYER_BUNDLE AndAlso lB = LAYER_BUNDLE Then
                bundle.Add(seg)
            ElseIf (lA = LAYER_BUNDLE AndAlso isPartiallyWired(seg.B)) OrElse
                   (lB = LAYER_BUNDLE AndAlso isPartiallyWired(seg.A)) Then
                ' the partially-wired-branch clause, #65960: cable-pair crossing bridge
                bundle.Add(seg)
            ElseIf lA = LAYER_BUNDLE AndAlso isInstance(seg.B) Then
                roots.Add((seg, seg.B.Owner))
            ElseIf lB = LAYER_BUNDLE AndAlso isInstance(seg.A) Then
                roots.Add((seg, seg.A.Owner))
            End If
        Next
        For Each root In roots
            Dim comp As New List(Of Segment) From {root.Seg}
            ' Starts True and turns False as soon as any endpoint leads outside the bundle.
            Dim closed As Boolean = True
            Dim seenInst As New HashSet(Of Integer)
            q.Clear() : q.Enqueue(root.Other)
            While q.Count > 0
                Dim ip As Integer = q.Dequeue()
                ' seenInst stops the walk from revisiting instances that form cycles.
                If Not seenInst.Add(ip) Then Continue While
                Dim l As List(Of Segment) = Nothing
                If Not adj.TryGetValue(ip, l) Then Continue While
                For Each seg In l
                    If seg Is root.Seg Then Continue For
                    comp.Add(seg)
                    For Each e In {seg.A, seg.B}
                        ' Skips the endpoint sitting at the instance currently being expanded.
                        If e.Owner = ip AndAlso Not e.IsFunction Then Continue For
                        If isInstance(e) Then q.Enqueue(e.Owner) : Continue For
                        If isPartiallyWired(e) OrElse StubLayer(e) = LAYER_BUNDLE Then Continue For
                        closed = False
                    Next
                Next
            End While
            ' An open component is discarded as a whole, though its segments can still be added by
            ' another root. Duplicates in comp collapse in the HashSet.
            If closed Then
                For Each seg In comp : bundle.Add(seg) : Next
            End If
        Next
        Return bundle
    End Function

    ' the partially-wired-branch clause, #65960
    Private Function StubLayer(cp As ConnPoint) As Integer
        ' Returns the layer (60411) of a symbol line that runs outward from the connection point
        ' in its direction, otherwise -1. Results are cached per CpKey, including -1, so misses
        ' are not recomputed.
        If cp.IsFunction OrElse _sheet Is Nothing Then Return -1
        Dim key As Long = CpKey(cp.Owner, cp.Index)
        Dim cached As Integer
        If _stubLayers.TryGetValue(key, cached) Then Return cached
        cached = -1
        ' The instance map is built once per sheet, on the first call after it is reset.
        If _instanceById Is Nothing Then
            _instanceById = New Dictionary(Of Integer, EdbRecord)()
            For Each r In _project.InstancesOf(_sheet) : _instanceById(r.Id) = r : Next
        End If
        Dim inst As EdbRecord = Nothing
        If _instanceById.TryGetValue(cp.Owner, inst) AndAlso HasSymbol(inst) Then
            Dim [lib] As Integer = inst.GetInt(PID_SYM_LIB, 0), sym As Integer = inst.GetInt(PID_SYM_SYMBOL, 0), var As Integer = inst.GetInt(PID_SYM_VARIANT, 0)
            Dim v = _project.SymbolVariant([lib], sym, var)
            ' The slot for this point is the sub-object whose 61192 equals cp.Index.
            Dim slot As EdbSubObject = If(v Is Nothing, Nothing, v.SubObjects.FirstOrDefault(Function(o) o.GetInt(61192, 0) = cp.Index))
            If slot IsNot Nothing Then
                Dim pos As PointD = slot.GetPointOrZero(PID_CP_POS)
                Dim ax As Integer = 0, ay As Integer = 0
                ' Direction codes 1, 2, 4 and 8 become unit axes. Code 3 and any other value leave
                ' no axis, so no line is searched.
                Select Case slot.GetInt(PID_CP_DIR, 0)
                    Case 1 : ay = 1
                    Case 2 : ax = 1
                    Case 4 : ay = -1
                    Case 8 : ax = -1
                    Case 3
                End Select
                If ax <> 0 OrElse ay <> 0 Then
                    For Each gl In _project.SymbolGraphics([lib], sym, var)
                        If gl.TypeId <> T_LINE Then Continue For
                        Dim p1 As PointD = gl.GetPointOrZero(60531), p2 As PointD = gl.GetPointOrZero(60532)
                        Dim dx As Double = p2.X - p1.X, dy As Double = p2.Y - p1.Y
                        ' A cross-product test requires the point to lie on the line's infinite
                        ' extension within 0.001.
                        If Math.Abs(dx * (pos.Y - p1.Y) - dy * (pos.X - p1.X)) > 0.001 Then Continue For
                        Dim t As Double = ((pos.X - p1.X) * dx + (pos.Y - p1.Y) * dy) / Math.Max(dx * dx + dy * dy, 0.000000001)
                        ' The projection parameter must fall within the line's own extent, 0 to 1.
                        If t < -0.000001 OrElse t > 1.000001 Then Continue For
                        ' A line is taken when either of its ends lies more than 0.001 ahead of
                        ' pos along the axis. Example: pos (0,0), axis (1,0), line (0,0)-(5,0)
                        ' gives a dot product of 5, so it matches. The last matching line wins.
                        If (p1.X - pos.X) * ax + (p1.Y - pos.Y) * ay > 0.001 OrElse
                           (p2.X - pos.X) * ax + (p2.Y - pos.Y) * ay > 0.001 Then
                            cached = gl.GetInt(60411, -1)
                        End If
                    Next
                End If
            End If
        End If
        _stubLayers(key) = cached
        Return cached
    End Function

    Private Function IsConnected(f As EdbRecord, index As Integer) As Boolean
        Return _connected.Contains(CpKey(OwnerKeyOf(f), index))
    End Function

    Private Function IsAnyConnected(f As EdbRecord) As Boolean
        Dim o = OwnerKeyOf(f)
        ' Shifts out the low four bits and masks 32 bits to recover each key's owner, so any index
        ' of that owner matches. This scans the whole of _connected.
        Return _connected.Any(Function(k) ((k >> 4) And &HFFFFFFFFL) = o)
    End Function

    ''' <summary>
    ''' True when (x,y) lies on a vertical segment within 0.01, counting its ends.
    ''' </summary>
    Private Function OnVerticalLine(x As Double, y As Double) As Boolean
        For Each s In _segments
            If Math.Abs(s.A.X - s.B.X) < 0.01 AndAlso Math.Abs(s.A.X - x) < 0.01 AndAlso
             y >= Math.Min(s.A.Y, s.B.Y) - 0.01 AndAlso y <= Math.Max(s.A.Y, s.B.Y) + 0.01 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Swaps 1 with 4 and 2 with 8; any other code gives 0.
    ''' </summary>
    Private Shared Function OppositeDir(d As Integer) As Integer
        Select Case d
            Case 1 : Return 4
            Case 4 : Return 1
            Case 2 : Return 8
            Case 8 : Return 2
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Coordinates are rounded to two decimals and the ends ordered, so both directions of a line
    ''' share one key. Example: (1.004,2)-(0,0) gives "0,0|1,2".
    ''' </summary>
    Private Shared Function LineKey(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As String
        Dim a = Math.Round(x1, 2).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(y1, 2).ToString(CultureInfo.InvariantCulture)
        Dim b = Math.Round(x2, 2).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(y2, 2).ToString(CultureInfo.InvariantCulture)
        Return If(String.CompareOrdinal(a, b) >= 0, b & "|" & a, a & "|" & b)
    End Function

    ''' <summary>
    ''' Visible symbol instances come first with the flag False, followed by every function on the
    ''' sheet with the flag True.
    ''' </summary>
    Private Function ConnectionPointsOf(sheet As Sheet) As List(Of ConnPoint)
        Dim r As New List(Of ConnPoint)
        For Each s In _project.InstancesOf(sheet)
            If s.TypeId = T_SYMBOLREF OrElse s.Has(PID_SYM_SYMBOL) Then If IsVisible(s) Then AddConnectionPoints(s, r, False)
        Next
        For Each f In _project.FunctionsOf(sheet)
            AddConnectionPoints(f, r, True)
        Next
        Return r
    End Function
End Class
End Namespace
