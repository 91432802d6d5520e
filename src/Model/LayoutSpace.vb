Imports GalriLia.Edb

Namespace Model

    ''' <summary>
    ''' The parts that make up a layout space, with the doors that swing in it
    ''' and the wires that run across them.
    ''' </summary>
    Public Class LayoutSpace

        Public Property Record As EdbRecord
        Public Property Name As String

        Public ReadOnly Property Roots As New List(Of Part3D)()
        Public ReadOnly Property Parts As New List(Of Part3D)()

        ''' <summary>
        ''' Every door of the space that has a hinge.
        ''' </summary>
        Public Function Doors() As List(Of DoorHinge)
            ' Doors whose hinge cannot be found are left out.
            Return (From p In Parts Where IsDoor(p) Select x = DoorOf(p) Where x IsNot Nothing).ToList()
        End Function

        ''' <summary>
        ''' The hinge of the door that a part belongs to, or Nothing.
        ''' </summary>
        Public Function DoorOf(p As Part3D) As DoorHinge
            ' The door itself, if the part is a door.
            Dim door As Part3D = p
            Do While door IsNot Nothing AndAlso Not IsDoor(door)
                door = door.Parent
            Loop
            If door Is Nothing Then Return Nothing

            Dim h As DoorHinge = Nothing
            ' A door whose hinge was not found is stored as Nothing too, so the search is not
            ' repeated.
            If _doors.TryGetValue(door, h) Then Return h
            h = FindHinge(door)
            _doors(door) = h
            Return h
        End Function

        Private ReadOnly _doors As New Dictionary(Of Part3D, DoorHinge)()
        ' The wires that have points on a door. It is built only once.
        Private _doorWires As List(Of DoorWire)

        Private NotInheritable Class DoorWire
            Public Part As Part3D
            Public ReadOnly Doors As New List(Of KeyValuePair(Of DoorHinge, Boolean()))()
            ' for each door: whether each point is on it (1), off it (-1) or not known (0),
            ' and whether each point lies in the closed door's box
            Public ReadOnly Known As New Dictionary(Of DoorHinge, Integer())()
            Public ReadOnly InBox As New Dictionary(Of DoorHinge, Boolean())()
        End Class

        ''' <summary>
        ''' The wires that pass a door, and for each door which of their points
        ''' turn with it.
        ''' </summary>
        Private Function DoorWires() As List(Of DoorWire)
            ' The list is built on the first call and never again, so doors, parts and wire points
            ' must be in place by then.
            If _doorWires IsNot Nothing Then Return _doorWires

            _doorWires = New List(Of DoorWire)()
            Dim hinges = Me.Doors()
            If hinges.Count = 0 Then Return _doorWires

            ' the box each door takes up when it is closed
            Dim closed As New Dictionary(Of DoorHinge, (Min As Vec3, Max As Vec3))
            For Each h In hinges
                ' The margin of 15 lets points just outside the door's parts count as in its box.
                closed(h) = ClosedDoorBox(h, 15)
            Next

            For Each p In Parts
                Dim w = p.Wire
                If w Is Nothing OrElse w.Points.Count < 2 Then Continue For
                Dim n = w.Points.Count

                Dim dw As DoorWire = Nothing
                For Each h In hinges
                    ' whether the part each point is on is on the door
                    Dim owner(n - 1) As Integer
                    For i = 0 To n - 1
                        Dim op = If(i < w.PointParts.Count, w.PointParts(i), Nothing)
                        If op IsNot Nothing Then owner(i) = If(IsOn(op, h.Door), 1, -1)
                    Next
                    ' the parts at the ends of the wire decide for its ends
                    If w.StartPart IsNot Nothing Then owner(0) = If(IsOn(w.StartPart, h.Door), 1, -1)
                    If w.EndPart IsNot Nothing Then owner(n - 1) = If(IsOn(w.EndPart, h.Door), 1, -1)
                    ' If none of the wire's points is on this door, the wire is left alone for it.
                    If Not owner.Contains(1) Then Continue For

                    Dim known(n - 1), inBox(n - 1) As Boolean
                    Dim box = closed(h)
                    For i = 0 To n - 1
                        inBox(i) = w.Points(i).X >= box.Min.X AndAlso w.Points(i).Y >= box.Min.Y AndAlso w.Points(i).Z >= box.Min.Z AndAlso
                            w.Points(i).X <= box.Max.X AndAlso w.Points(i).Y <= box.Max.Y AndAlso w.Points(i).Z <= box.Max.Z
                    Next
                    For i = 0 To n - 1
                        If owner(i) = 1 Then
                            known(i) = True
                        ElseIf owner(i) = 0 Then
                            ' a point between two points on the door is on it too
                            Dim before As Integer = -1, after As Integer = -1
                            For j = i - 1 To 0 Step -1
                                If owner(j) <> 0 Then
                                    before = owner(j)
                                    Exit For
                                End If
                            Next
                            For j = i + 1 To n - 1
                                If owner(j) <> 0 Then
                                    after = owner(j)
                                    Exit For
                                End If
                            Next
                            ' A point with no part turns only if the nearest points with a part on
                            ' both sides are on the door. At either end a missing neighbour counts
                            ' as off. For owners {1, 0, 0, −1} neither middle point turns, while
                            ' {1, 0, 1} turns all three.
                            known(i) = before = 1 AndAlso after = 1
                        End If
                        ' Even a point on the door stays put if it lies outside the closed door's
                        ' box.
                        If known(i) Then known(i) = inBox(i)
                    Next
                    ' The kind 185/238 rule reads this copy. It therefore reaches only points next
                    ' to one settled by the rules above, and does not pass along a chain of such
                    ' points.
                    Dim settled = CType(known.Clone(), Boolean())
                    ' a point on a part of kind 185 or 238 inside the box goes
                    ' along with a neighbouring point that is on the door
                    For i = 0 To n - 1
                        If settled(i) OrElse Not inBox(i) OrElse owner(i) <> -1 Then Continue For
                        Dim op = If(i < w.PointParts.Count, w.PointParts(i), Nothing)
                        If op IsNot Nothing AndAlso (op.Kind = 185 OrElse op.Kind = 238) AndAlso
                           ((i > 0 AndAlso settled(i - 1)) OrElse (i < n - 1 AndAlso settled(i + 1))) Then known(i) = True
                    Next

                    If Not known.Contains(True) Then Continue For
                    If dw Is Nothing Then dw = New DoorWire() With {.Part = p}
                    dw.Doors.Add(New KeyValuePair(Of DoorHinge, Boolean())(h, known))
                    ' Known keeps the owner codes 1, −1 and 0, and only LogDoorWires reads it. The
                    ' points that turn are held in Doors.
                    dw.Known(h) = owner
                    dw.InBox(h) = inBox
                Next
                If dw IsNot Nothing Then _doorWires.Add(dw)
            Next

            For Each h In hinges
                Dim box = closed(h)
                AppLog.Write("3D door: {0} pivot {1} axis {2} closed box {3} .. {4}, {5} wires with points on it",
                    DoorName(h), Vt(h.Pivot), Vt(h.Axis), Vt(box.Min), Vt(box.Max),
                    _doorWires.Where(Function(x) x.Doors.Any(Function(kv) kv.Key Is h)).Count())
            Next
            Return _doorWires
        End Function

        Private Shared Function DoorName(h As DoorHinge) As String
            Dim r = h.Door.Record
            Return If(h.Door.Name, "?") & " #" & If(r Is Nothing, "-", r.Id.ToString())
        End Function

        Private Shared Function Vt(p As Vec3) As String
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture,
                "({0:0.#}, {1:0.#}, {2:0.#})", p.X, p.Y, p.Z)
        End Function

        Private Sub LogDoorWires(h As DoorHinge)
            AppLog.Write("3D door wires: {0} at {1:0.#}°", DoorName(h), h.Angle)
            For Each dw In DoorWires()
                Dim k = dw.Doors.Where(Function(kv) kv.Key Is h).ToList()
                If k.Count = 0 Then Continue For
                Dim known = k(0).Value, owner = dw.Known(h), inBox = dw.InBox(h)
                AppLog.Write("  wire {0} ({1} points, {2} door entries)", dw.Part.Name, dw.Part.Wire.Points.Count, dw.Doors.Count)
                For i = 0 To dw.Part.Wire.Points.Count - 1
                    ' the point as it is stored, and as it is now
                    Dim cp = If(i < dw.Part.Wire.PointParts.Count, dw.Part.Wire.PointParts(i), Nothing)
                    Dim p = If(dw.Part.Wire.Shown IsNot Nothing AndAlso dw.Part.Wire.ShownIndex IsNot Nothing AndAlso i < dw.Part.Wire.ShownIndex.Length,
                        dw.Part.Wire.Shown(dw.Part.Wire.ShownIndex(i)), dw.Part.Wire.Points(i))
                    AppLog.Write("    {0}: closed {1} now {2} seg {3} known {4} inBox {5} turns {6}",
                        i, Vt(dw.Part.Wire.Points(i)), Vt(p), If(cp IsNot Nothing, cp.Name & " #" & If(cp.Record Is Nothing, "-", cp.Record.Id.ToString()), "-"), owner(i), inBox(i), known(i))
                Next
            Next
        End Sub

        ''' <summary>
        ''' The box the parts of a door take up when it is closed, plus a margin.
        ''' </summary>
        Private Shared Function ClosedDoorBox(h As DoorHinge, spare As Double) As (Min As Vec3, Max As Vec3)
            ' If no part counts, the box stays inverted (lo above hi), and no wire point lies in
            ' it.
            Dim lo As New Vec3(Double.MaxValue, Double.MaxValue, Double.MaxValue)
            Dim hi As New Vec3(Double.MinValue, Double.MinValue, Double.MinValue)
            For Each p In h.Door.SelfAndDescendants()
                If Not p.HasGeometry Then Continue For
                Select Case p.Kind
                    ' Parts of these kinds do not widen the closed box.
                    Case -17, 166, 175, 176, 185, 187, 238
                        Continue For
                End Select
                Dim f = h.RestOf(p)
                Dim b0 = p.Mesh.BoundsMin, b1 = p.Mesh.BoundsMax
                For i = 0 To 7
                    ' Bits 0, 1 and 2 of i pick the high X, Y and Z bounds, giving all 8 corners.
                    ' For example, i = 5 is (max X, min Y, max Z). Placing the corners gives an
                    ' axis-aligned box around the placed local box.
                    Dim c = f.Apply(New Vec3(If((i And 1) <> 0, b1.X, b0.X), If((i And 2) <> 0, b1.Y, b0.Y), If((i And 4) <> 0, b1.Z, b0.Z)))
                    lo = Vec3.Min(lo, c)
                    hi = Vec3.Max(hi, c)
                Next
            Next
            Dim m As New Vec3(spare, spare, spare)
            Return (lo - m, hi + m)
        End Function

        ''' <summary>
        ''' Whether a part is the door or one of its descendants.
        ''' </summary>
        Private Shared Function IsOn(p As Part3D, door As Part3D) As Boolean
            Dim q As Part3D = p
            Do While q IsNot Nothing
                If q Is door Then Return True
                q = q.Parent
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Re-shapes the wires across a door after it has moved, and returns
        ''' the parts whose meshes changed.
        ''' </summary>
        Public Function UpdateDoorWires(h As DoorHinge) As List(Of Part3D)
            Dim changed = UpdateDoorWiresCore(h)
            ' Logging happens only once the door is within 0.01° of its target, not at every step.
            ' A failure while logging does not stop the update.
            If AppLog.Detailed AndAlso Math.Abs(h.Angle - h.Target) < 0.01 Then
                Try
                    LogDoorWires(h)
                Catch ex As Exception
                    AppLog.Write("3D door wires log: {0}", ex.Message)
                End Try
            End If
            Return changed
        End Function

        Private Function UpdateDoorWiresCore(h As DoorHinge) As List(Of Part3D)
            Dim changed As New List(Of Part3D)()
            For Each dw In DoorWires()
                If Not dw.Doors.Any(Function(kv) kv.Key Is h) Then Continue For

                ' Until then the wire keeps its old shape and mesh.
                If Not dw.Part.IsShown Then
                    ' a hidden wire is only re-shaped when it is shown again
                    ' (see RefreshDoorWires)
                    _outdatedWires.Add(dw.Part)
                ElseIf RebuildDoorWire(dw) Then
                    changed.Add(dw.Part)
                End If
            Next

            AddSheaths(changed)
            Return changed
        End Function

        ''' <summary>
        ''' Re-shapes the door wires that were hidden while a door moved and
        ''' are shown now.
        ''' </summary>
        Public Function RefreshDoorWires() As List(Of Part3D)
            Dim changed As New List(Of Part3D)()
            If _outdatedWires.Count = 0 Then Return changed

            For Each dw In DoorWires()
                If Not _outdatedWires.Contains(dw.Part) OrElse Not dw.Part.IsShown Then Continue For
                If RebuildDoorWire(dw) Then changed.Add(dw.Part)
                ' The wire is removed even when its rebuild fails, so it is not retried. Wires
                ' that are still hidden stay listed.
                _outdatedWires.Remove(dw.Part)
            Next
            AddSheaths(changed)
            Return changed
        End Function

        Private ReadOnly _outdatedWires As New HashSet(Of Part3D)()

        ''' <summary>
        ''' Bends a door wire around the doors it crosses at their current angles.
        ''' </summary>
        Private Function RebuildDoorWire(dw As DoorWire) As Boolean
            Dim w = dw.Part.Wire
            ' the points of the wire, with those on a door turned with it
            Dim rotated As New List(Of Vec3)(w.Points)
            For Each kv In dw.Doors
                ' A door at 0° turns nothing and, below, adds no hinge points, so the wire is
                ' drawn as stored.
                If Math.Abs(kv.Key.Angle) < 0.000001 Then Continue For
                Dim f = DoorHinge.Rotation(kv.Key.Axis, kv.Key.Angle, kv.Key.Pivot)
                For i = 0 To rotated.Count - 1
                    If kv.Value(i) Then rotated(i) = f.Apply(rotated(i))
                Next
            Next
            ' where a segment goes on or off a door, it is led over the hinge
            Dim pts As New List(Of Vec3)()
            ' shownAt gives each stored point's index in pts, which also holds the hinge points
            ' inserted after it. Sheaths and the log map through it.
            Dim shownAt(rotated.Count - 1) As Integer
            For i = 0 To rotated.Count - 1
                shownAt(i) = pts.Count
                pts.Add(rotated(i))
                If i = rotated.Count - 1 Then Exit For
                For Each kv In dw.Doors
                    If Math.Abs(kv.Key.Angle) < 0.000001 Then Continue For
                    ' The hinge points are worked out from the stored positions. The turned
                    ' positions are only used for blending at small angles.
                    If kv.Value(i) <> kv.Value(i + 1) Then pts.AddRange(OverHinge(kv.Key, w.Points(i), w.Points(i + 1), kv.Value(i + 1), rotated(i), rotated(i + 1)))
                Next
            Next

            Dim mesh = Layout3D.TubeMesh(pts, w.Radius, If(w.Colours, New Integer() {dw.Part.DefaultColour}))
            ' On failure the previous Shown, ShownIndex and mesh stay, and the wire is not
            ' reported as changed.
            If mesh Is Nothing Then
                Return False
            End If
            w.Shown = pts
            w.ShownIndex = shownAt
            dw.Part.Mesh = mesh
            Return True
        End Function

        ''' <summary>
        ''' Re-shapes the sheaths around the wires that have changed, and adds
        ''' them to the changed parts.
        ''' </summary>
        Private Sub AddSheaths(changed As List(Of Part3D))
            If changed.Count = 0 Then Return
            Dim bends As New HashSet(Of Part3D)(changed)
            For Each p In Parts
                Dim si = p.Sheath
                If si Is Nothing OrElse si.Core Is Nothing OrElse Not bends.Contains(si.Core) Then Continue For
                Dim w = si.Core.Wire
                ' Once a wire has been bent, FromAt and ToAt are mapped into Shown, so the sheath
                ' follows the inserted hinge points.
                Dim s = If(w.Shown Is Nothing, Layout3D.SubPolylineAt(w.Points, si.FromAt, si.ToAt),
                    Layout3D.SubPolylineAt(w.Shown, w.ShownAt(si.FromAt), w.ShownAt(si.ToAt)))
                If s.Count < 2 Then Continue For
                Dim m = Layout3D.TubeMesh(s, si.Radius, New Integer() {si.Colour})
                If m Is Nothing Then Continue For
                p.Mesh = m
                ' Sheath parts are appended to the caller's list, which is what UpdateDoorWires
                ' and RefreshDoorWires return.
                changed.Add(p)
            Next
        End Sub

        ''' <summary>
        ''' The two points a wire segment is led through where it crosses
        ''' onto or off a door: on the hinge axis, the door's end set in from
        ''' the hinge.
        ''' </summary>
        Private Shared Function OverHinge(h As DoorHinge, a As Vec3, b As Vec3, toDoor As Boolean, aNow As Vec3, bNow As Vec3) As Vec3()
            ' the end of the segment that is on the door
            Dim door = If(toDoor, a, b), other = If(toDoor, b, a)

            Dim axis = h.Axis.Normalized()
            ' The door end is projected onto the axis, then moved 30 against Side and 30 against
            ' Outward. Since Side points from the door's middle to its hinge edge, this moves the
            ' point in towards the middle of the door.
            Dim dp = h.Pivot + axis * (door - h.Pivot).Dot(axis) - h.Side * HingeInset - h.Outward * HingeInset
            Dim op = h.Pivot + axis * (other - h.Pivot).Dot(axis)
            Dim dOver = If(toDoor, dp, op), oOver = If(toDoor, op, dp)

            ' while the door is opened less than 45°, the points are blended
            ' from the thirds of the straight segment towards the hinge
            Dim f = Math.Min(1, Math.Abs(h.Angle) / 45)
            ' At 15° f = 1/3, so each point lies a third of the way from its third of the segment
            ' to its hinge point. From 45° on, the points sit on the hinge points.
            If f < 1 Then
                Dim am = aNow + (bNow - aNow) * (1 / 3), bm = aNow + (bNow - aNow) * (2 / 3)
                dOver = am + (dOver - am) * f
                oOver = bm + (oOver - bm) * f
            End If

            Return New Vec3() {dOver, oOver}
        End Function

        ''' <summary>
        ''' How far the door may be swung towards the angle it is wanted at:
        ''' beside a neighbouring enclosure it opens to MaxBesideNeighbour at
        ''' most, and it stops just before one of its parts meets an obstacle.
        ''' </summary>
        Public Function FreeAngle(h As DoorHinge, wanted As Double) As Double
            ' A negative angle counts as closed. Closing, or staying put, is never checked against
            ' obstacles.
            Dim cur As Double = Math.Max(0, h.Angle)
            If wanted <= cur Then Return wanted

            ' The neighbour test uses every obstacle, closed doors and other housings included.
            ' The collision test below uses open doors only.
            If wanted > MaxBesideNeighbour AndAlso HasNeighbour(h, ObstaclesFor(h, False)) Then
                AppLog.Write("3D: door {0} beside another enclosure: opens to {1}° at most", h.Door.Name, MaxBesideNeighbour)
                wanted = MaxBesideNeighbour
                If wanted <= cur Then Return wanted
            End If

            Dim prop = ObstaclesFor(h, True)
            If prop.Count = 0 Then Return wanted

            Dim d = h.Door.SelfAndDescendants().Where(Function(p) p.HasGeometry AndAlso p.IsShown).ToList()
            If d.Count = 0 Then Return wanted

            ' the boxes of the door's parts when it is swung to an angle
            Dim where = Function(deg As Double)
                            Dim f = DoorHinge.Rotation(h.Axis, deg, h.Pivot)
                            Return d.Select(Function(p) Box3.OfPart(p, h.RestOf(p).PlacedIn(f), 0.5)).ToArray()
                        End Function

            ' the space the door sweeps on its way to where it is wanted
            Dim lo As New Vec3(Double.MaxValue, Double.MaxValue, Double.MaxValue)
            Dim hi As New Vec3(Double.MinValue, Double.MinValue, Double.MinValue)
            ' The sweep is sampled about every 5°: from 0° to 90° this gives s = 18, or 19 poses
            ' including both ends. The 20 added below covers what moves between samples.
            Dim s = Math.Max(1, CInt(Math.Ceiling((wanted - cur) / 5)))
            For i = 0 To s
                For Each b In where(cur + (wanted - cur) * i / s)
                    b.Extend(lo, hi)
                Next
            Next
            Dim a = New Vec3(20, 20, 20)
            lo -= a
            hi += a

            ' the pairs of door part and obstacle that do not meet while the
            ' door is closed and may meet on its way
            Dim atRest = where(0)
            Dim pi As New List(Of Integer)(), qi As New List(Of Integer)()
            For i = 0 To prop.Count - 1
                Dim pLo As New Vec3(Double.MaxValue, Double.MaxValue, Double.MaxValue)
                Dim pHi As New Vec3(Double.MinValue, Double.MinValue, Double.MinValue)
                prop(i).Box.Extend(pLo, pHi)
                ' An obstacle outside the swept space cannot be met and gives no pairs.
                If Not Box3.AabbOverlap(lo, hi, pLo, pHi) Then Continue For
                For j = 0 To d.Count - 1
                    ' Pairs that already overlap with the door closed are left out, so a part that
                    ' touches something at rest cannot hold the door shut.
                    If Not atRest(j).Overlaps(prop(i).Box) Then
                        pi.Add(j)
                        qi.Add(i)
                    End If
                Next
            Next
            If pi.Count = 0 Then Return wanted

            Dim blocking As Integer = -1
            ' Boxes are cached per door part for one angle only. blocking is the index into pi and
            ' qi of the first pair that meets, and the log below reads it.
            Dim blocked = Function(deg As Double) As Boolean
                              Dim f = DoorHinge.Rotation(h.Axis, deg, h.Pivot)
                              Dim boxes As New Dictionary(Of Integer, Box3)()
                              For i = 0 To pi.Count - 1
                                  Dim b As Box3
                                  If Not boxes.TryGetValue(pi(i), b) Then
                                      b = Box3.OfPart(d(pi(i)), h.RestOf(d(pi(i))).PlacedIn(f), 0.5)
                                      boxes(pi(i)) = b
                                  End If
                                  If b.Overlaps(prop(qi(i)).Box) Then
                                      blocking = i
                                      Return True
                                  End If
                              Next
                              Return False
                          End Function

            ' move the door a degree at a time, until something stops it...
            Dim m = cur
            Do While m < wanted
                Dim nextAngle = Math.Min(wanted, m + 1)
                If blocked(nextAngle) Then
                    Dim n = blocking
                    ' ...then narrow down where it meets it
                    Dim freeAt = m, stopAt = nextAngle
                    ' Seven halvings of the one-degree step narrow the contact to within 1/128 ≈
                    ' 0.008°. freeAt is always an angle at which nothing overlapped.
                    For k = 1 To 7
                        Dim mid = (freeAt + stopAt) / 2
                        If blocked(mid) Then
                            stopAt = mid
                        Else
                            freeAt = mid
                        End If
                    Next
                    AppLog.Write("3D: door {0} stops at {1:0.#}° ({2} meets {3})", h.Door.Name, freeAt, d(pi(n)).Name, prop(qi(n)).Part.Name)
                    Return freeAt
                End If
                m = nextAngle
            Loop
            Return wanted
        End Function

        ''' <summary>
        ''' What the door can run into: the parts of other doors, placed where
        ''' those doors are going, and, unless only open doors are asked for,
        ''' the housings of other enclosures.
        ''' </summary>
        Private Function ObstaclesFor(h As DoorHinge, openDoorsOnly As Boolean) As List(Of Obstacle)
            Dim own As New HashSet(Of Part3D)(h.Door.SelfAndDescendants())
            Dim list As New List(Of Obstacle)()
            For Each p In Parts
                If own.Contains(p) OrElse Not p.HasGeometry OrElse Not p.IsShown Then Continue For

                Dim f = p.World
                Dim door As Part3D = p
                Do While door IsNot Nothing AndAlso Not IsDoor(door)
                    door = door.Parent
                Loop

                If door IsNot Nothing Then
                    Dim dh = DoorOf(door)
                    ' a door on the same turning line is not in the way
                    If dh IsNot Nothing AndAlso SameTurningLine(h, dh) Then Continue For
                    ' A door counts as open if it stands at, or is going to, more than 0.01°.
                    Dim open = dh IsNot Nothing AndAlso Math.Max(dh.Target, dh.Angle) > 0.01
                    If openDoorsOnly AndAlso Not open Then Continue For
                    ' the part is where its door is going
                    If dh IsNot Nothing Then f = dh.PlacementAt(p, dh.Target)
                ElseIf openDoorsOnly OrElse Not IsHousing(p) OrElse EnclosureAbove(p) Is h.Enclosure Then
                    Continue For
                End If

                list.Add(New Obstacle With {.Box = Box3.OfPart(p, f, 0.5), .Part = p})
            Next
            Return list
        End Function

        ''' <summary>
        ''' Whether two doors turn about the same line: their axes are parallel
        ''' and their pivots at most 15 apart across the axis.
        ''' </summary>
        Private Shared Function SameTurningLine(a As DoorHinge, b As DoorHinge) As Boolean
            If a Is b Then Return True
            Dim axis = a.Axis.Normalized(), bis = b.Axis.Normalized()
            ' The axes may point either way. A dot of 0.999 allows about 2.6° between them, and
            ' 225 is 15 squared, the distance allowed across the axis.
            If Math.Abs(axis.Dot(bis)) < 0.999 Then Return False
            Dim d = b.Pivot - a.Pivot, ac = d - axis * d.Dot(axis)
            Return ac.Dot(ac) <= 225
        End Function

        ''' <summary>
        ''' Whether an obstacle stands in the space beside the hinge side of
        ''' the door, on the outer side of it.
        ''' </summary>
        Private Shared Function HasNeighbour(h As DoorHinge, obstacles As List(Of Obstacle)) As Boolean
            Dim a = h.Axis.Normalized()
            Dim doorBox = Box3.OfPart(h.Door, h.RestOf(h.Door), 0)
            Dim half = doorBox.HalfAlong(a)
            ' The box reaches from the pivot 100 along Side and 150 against Outward. Along the
            ' axis it is centred on the middle of the door.
            Dim gap As New Box3() With {.Centre = h.Pivot + h.Side * 50 - h.Outward * 75 + a * (doorBox.Centre - h.Pivot).Dot(a), .A0 = h.Side, .A1 = h.Outward, .A2 = a, .H0 = 50, .H1 = 75, .H2 = half / 2}
            Return obstacles.Any(Function(o) o.Box.Overlaps(gap))
        End Function

        Private NotInheritable Class Obstacle
            Public Box As Box3
            Public Part As Part3D
        End Class

        ''' <summary>
        ''' How far a door may swing beside a neighbouring enclosure.
        ''' </summary>
        Public Const MaxBesideNeighbour As Double = 90
        Public Const MaxDoorAngle As Double = 180

        ' How far a wire crossing a door is set in from the hinge
        Private Const HingeInset As Double = 30

        Private Const Clearance As Double = 0.5

        Public Shared Function IsDoor(p As Part3D) As Boolean
            Return p IsNot Nothing AndAlso p.Record IsNot Nothing AndAlso p.Record.GetInt(61381, 0) = 15100 AndAlso p.Record.GetInt(61382, 0) = 6
        End Function

        Public Shared Function IsHinge(p As Part3D) As Boolean
            Return p IsNot Nothing AndAlso p.Record IsNot Nothing AndAlso p.Record.GetInt(61381, 0) = 15103 AndAlso p.Record.GetInt(61383, 0) = 3
        End Function

        Private Shared Function IsHousing(p As Part3D) As Boolean
            If p.Kind = 179 Then Return True
            If p.Record Is Nothing Then Return False
            Dim kind = p.Record.GetInt(61381, 0)
            Return kind >= 15000 AndAlso kind <= 15104
        End Function

        Private Shared Function EnclosureAbove(p As Part3D) As Part3D
            Dim q As Part3D = p
            Do While q IsNot Nothing AndAlso q.Kind <> 179
                q = q.Parent
            Loop
            Return q
        End Function

        Private Function FindHinge(door As Part3D) As DoorHinge
            If Not door.HasGeometry Then Return Nothing
            Dim hp As Part3D = door.Parent
            Do While hp IsNot Nothing AndAlso hp.Kind <> 179
                hp = hp.Parent
            Loop
            If hp Is Nothing Then Return Nothing

            Dim wd = door.World, bn = door.Mesh.BoundsMin, bx = door.Mesh.BoundsMax
            Dim lo = New Double() {bn.X, bn.Y, bn.Z}
            Dim hi = New Double() {bx.X, bx.Y, bx.Z}
            Dim ax = New Vec3() {wd.AxisX, wd.AxisY, wd.AxisZ}
            ' the axis of the door that stands most upright
            Dim v As Integer = 0
            For i = 1 To 2
                ' The local axis most nearly upright in world space is taken as the hinge axis.
                If Math.Abs(ax(i).Z) > Math.Abs(ax(v).Z) Then v = i
            Next
            ' of the other two, the thinner one is the thickness of the door
            ' and the other its width
            Dim others = Enumerable.Range(0, 3).Where(Function(i) i <> v).ToArray()
            ' On a tie, the first of the two is the thickness.
            Dim k = If(hi(others(0)) - lo(others(0)) <= hi(others(1)) - lo(others(1)), others(0), others(1))
            Dim o = If(k = others(0), others(1), others(0))
            Dim wd2 = hi(o) - lo(o)
            If wd2 <= 0 Then Return Nothing
            ' Example: a door 800 wide gives 120, and one 300 wide gives the floor of 60.
            Dim inset = Math.Max(60, 0.15 * wd2)

            ' Indexes 0, 1 and 2 stand for X, Y and Z. Any other index gives Z.
            Dim coordOf = Function(q As Vec3, i As Integer)
                              Select Case i
                                  Case 1
                                      Return q.Y
                                  Case 0
                                      Return q.X
                              End Select
                              Return q.Z
                          End Function

            ' the hinge part in the same enclosure nearest to a side edge of the door
            Dim hinge As Part3D = Nothing, bestWid = Double.MaxValue
            Dim here As Vec3
            For Each p In Parts
                If Not IsHinge(p) Then Continue For
                Dim hh As Part3D = p.Parent
                Do While hh IsNot Nothing AndAlso hh.Kind <> 179
                    hh = hh.Parent
                Loop
                If hh IsNot hp Then Continue For
                Dim c = p.World.Origin
                Dim z0 As Vec3, z1 As Vec3
                If p.HasGeometry AndAlso p.WorldBounds(z0, z1, False) Then c = (z0 + z1) * 0.5
                Dim kc = wd.Inverse(c), ck = coordOf(kc, o), cw = coordOf(kc, k)
                ' wid is how far the hinge lies from the nearer side edge. dep is how far it
                ' stands off the door's faces, and is 0 inside the thickness.
                Dim wid = Math.Min(Math.Abs(ck - lo(o)), Math.Abs(ck - hi(o)))
                Dim dep = Math.Max(0, Math.Max(lo(k) - cw, cw - hi(k)))
                If wid > inset OrElse dep > 150 Then Continue For
                If wid < bestWid Then
                    hinge = p
                    bestWid = wid
                    here = c
                End If
            Next

            ' With style 15 or 16 no side search is made, and a door without a hinge part still
            ' gets a pivot.
            Dim style = door.Record.GetInt(62486, 0)
            Dim oside As Integer = 0
            If hinge Is Nothing AndAlso style <> 15 AndAlso style <> 16 Then
                ' without a hinge, the nearest part of the same kind on one
                ' side of the door tells the side it hangs on
                Dim nearDepth = Double.MaxValue
                For Each p In Parts
                    If p.Record Is Nothing OrElse p.Record.GetInt(61381, 0) <> 15103 OrElse IsHinge(p) Then Continue For
                    Dim onDoor = False, hh As Part3D = p.Parent
                    Do While hh IsNot Nothing AndAlso hh.Kind <> 179
                        ' Parts under the door are taken whatever their enclosure, and without the
                        ' 150 depth limit.
                        If hh Is door Then onDoor = True
                        hh = hh.Parent
                    Loop
                    If Not onDoor AndAlso hh IsNot hp Then Continue For
                    Dim c = p.World.Origin
                    Dim z0 As Vec3, z1 As Vec3
                    If p.HasGeometry AndAlso p.WorldBounds(z0, z1, False) Then c = (z0 + z1) * 0.5
                    Dim kc = wd.Inverse(c), side = coordOf(kc, o), piv = coordOf(kc, k)
                    ' Example for the test below: on a door 800 wide, parts within 80 of its
                    ' middle, or more than 120 beyond a side edge, are ignored.
                    Dim centre = (lo(o) + hi(o)) / 2
                    Dim depth = Math.Max(0, Math.Max(lo(k) - piv, piv - hi(k)))
                    ' a part in the middle of the door or beyond its sides does not count
                    If Math.Abs(side - centre) < 0.1 * wd2 OrElse side < lo(o) - inset OrElse side > hi(o) + inset Then Continue For
                    If Not onDoor AndAlso depth > 150 Then Continue For
                    If depth < nearDepth Then
                        nearDepth = depth
                        oside = If(side > centre, 1, -1)
                    End If
                Next
            End If
            If hinge Is Nothing AndAlso style <> 15 AndAlso style <> 16 AndAlso oside = 0 Then Return Nothing

            Dim axis = ax(v)
            ' The axis is made to point up first, so the flip below alone decides its sign.
            If axis.Z < 0 Then axis = -axis
            Dim pivot As Vec3
            If hinge IsNot Nothing Then
                ' If no axis is found in the hinge mesh, the middle of the hinge part's bounds is
                ' used.
                pivot = If(HingeAxisPoint(hinge, axis.Normalized()), here)
            Else
                Dim c1 As Vec3, c2 As Vec3
                ' Without enclosure bounds, a point far along local −Y stands in for the
                ' enclosure's middle.
                Dim open = If(hp.WorldBounds(c1, c2, True), wd.Inverse((c1 + c2) * 0.5), New Vec3(0, -1000000000.0, 0))
                Dim mid = New Double() {(lo(0) + hi(0)) / 2, (lo(1) + hi(1)) / 2, (lo(2) + hi(2)) / 2}
                Dim openAt = New Double() {open.X, open.Y, open.Z}
                Dim pvs = CType(mid.Clone(), Double())
                ' across the door: the side found above, or else the side away
                ' from the middle of the enclosure
                If oside <> 0 Then
                    ' A part on the high side puts the pivot on the low edge, and the other way
                    ' round.
                    pvs(o) = If(oside > 0, lo(o), hi(o))
                Else
                    ' Otherwise the pivot goes on the edge further from the middle of the
                    ' enclosure.
                    pvs(o) = If(mid(o) >= openAt(o), hi(o), lo(o))
                End If
                ' The pivot goes on the door face further from the middle of the enclosure.
                pvs(k) = If(mid(k) >= openAt(k), hi(k), lo(k))
                pivot = wd.Apply(New Vec3(pvs(0), pvs(1), pvs(2)))
            End If

            Dim h As New DoorHinge() With {.Door = door, .Pivot = pivot, .Axis = axis.Normalized()}

            ' the door opens outward, away from the middle of its enclosure
            Dim dc As Vec3, dSize As Vec3
            door.WorldBounds(dc, dSize, False)
            Dim doorC = (dc + dSize) * 0.5
            Dim encLo As Vec3, encHi As Vec3
            Dim outward As Vec3
            If hp.WorldBounds(encLo, encHi, True) Then
                Dim axisW = ax(k)
                ' Outward lies along the door's thickness axis and points away from the middle of
                ' the enclosure. Without enclosure bounds it is −Y.
                outward = If((doorC - (encLo + encHi) * 0.5).Dot(axisW) >= 0, axisW, -axisW)
            Else
                outward = New Vec3(0, -1, 0)
            End If
            Dim sideW = h.Axis.Cross(doorC - h.Pivot)
            ' After this, Axis × (door middle − pivot) never points against Outward.
            If sideW.Dot(outward) < 0 Then h.Axis = -h.Axis
            h.Enclosure = hp
            h.Outward = outward.Normalized()
            Dim sideAxis = ax(o).Normalized()
            ' Side points from the door's middle towards its hinge edge.
            h.Side = If((h.Pivot - doorC).Dot(sideAxis) >= 0, sideAxis, -sideAxis)

            Return h
        End Function

        ''' <summary>
        ''' The point in world space where the axis of a hinge part runs,
        ''' found from the curved faces of its mesh around the given up
        ''' direction, or Nothing if it cannot be found.
        ''' </summary>
        Private Shared Function HingeAxisPoint(hp As Part3D, upWorld As Vec3) As Vec3?
            If Not hp.HasGeometry Then Return Nothing
            Dim mesh = hp.Mesh
            Dim up = hp.World.InverseDir(upWorld).Normalized()
            ' A helper that is not close to up keeps the cross product from vanishing. u and w
            ' then span the plane across the axis.
            Dim helper = If(Math.Abs(up.X) < 0.9, New Vec3(1, 0, 0), New Vec3(0, 1, 0))
            Dim u = up.Cross(helper).Normalized()
            Dim w = up.Cross(u).Normalized()
            ' the centres of curvature of the triangles, in the plane across the axis
            Dim xs As New List(Of Double)(), ys As New List(Of Double)()
            Dim pos = mesh.Positions, nrm = mesh.Normals
            For t = 0 To mesh.TriangleCount - 1
                ' Positions and normals are read as three unshared vertices per triangle, 9
                ' doubles each, so both arrays must hold 9 × TriangleCount values.
                Dim baseIdx = 9 * t
                Dim px(2) As Double, py(2) As Double, nx(2) As Double, ny(2) As Double
                Dim ok = True
                For vi = 0 To 2
                    Dim pt As New Vec3(pos(baseIdx + 3 * vi), pos(baseIdx + 3 * vi + 1), pos(baseIdx + 3 * vi + 2))
                    Dim nv As New Vec3(nrm(baseIdx + 3 * vi), nrm(baseIdx + 3 * vi + 1), nrm(baseIdx + 3 * vi + 2))
                    Dim nl = nv.Length
                    ' A triangle takes no part if a vertex has no normal, or if a normal has more
                    ' than 0.3 of its length along the axis (tilted more than about 17° out of the
                    ' plane across it). This check also keeps nn at 0.95·nl or more, so the
                    ' division below never meets zero.
                    If nl < 0.000000001 OrElse Math.Abs(nv.Dot(up)) / nl > 0.3 Then
                        ok = False
                        Exit For
                    End If
                    px(vi) = pt.Dot(u)
                    py(vi) = pt.Dot(w)
                    Dim nu = nv.Dot(u), nw = nv.Dot(w)
                    Dim nn = Math.Sqrt(nu * nu + nw * nw)
                    nx(vi) = nu / nn
                    ny(vi) = nw / nn
                Next
                If Not ok Then Continue For

                ' the two vertices whose normals differ most
                Dim ia = -1, ib = -1
                ' The two normals must differ by more than about 2° (cos 2° ≈ 0.9994). A flat
                ' triangle has no curvature and gives no centre.
                Dim minDot = 0.9994
                For i = 0 To 1
                    For j = i + 1 To 2
                        Dim dd = nx(i) * nx(j) + ny(i) * ny(j)
                        If dd < minDot Then
                            minDot = dd
                            ia = i
                            ib = j
                        End If
                    Next
                Next
                If ia < 0 Then Continue For
                ' A curvature centre lies on the inward lines along both vertex normals, so p_a −
                ' r·n_a = p_b − s·n_b is solved for r by Cramer's rule. Example: on a circle of
                ' radius 5 about the origin, vertex (5, 0) with normal (1, 0) and vertex (0, 5)
                ' with normal (0, 1) give det = −1 and r = 5, so the centre is (0, 0).
                Dim det = -nx(ia) * ny(ib) + ny(ia) * nx(ib)
                If Math.Abs(det) < 0.000000001 Then Continue For
                Dim dx = px(ib) - px(ia), dy = py(ib) - py(ia)
                Dim r = (dx * ny(ib) - dy * nx(ib)) / det
                ' Only radii from 0.3 to 40 are kept, and a negative r is dropped as well.
                If r < 0.3 OrElse r > 40 Then Continue For
                xs.Add(px(ia) - r * nx(ia))
                ys.Add(py(ia) - r * ny(ia))
            Next
            If xs.Count = 0 Then Return Nothing

            ' the centre that most others lie within 1 of
            Dim stride = Math.Max(1, xs.Count \ 3000)
            Dim best = 0, bestCount = -1
            For i = 0 To xs.Count - 1 Step stride
                Dim cnt = 0
                For j = 0 To xs.Count - 1 Step stride
                    Dim ddx = xs(i) - xs(j), ddy = ys(i) - ys(j)
                    If ddx * ddx + ddy * ddy <= 1 Then cnt += 1
                Next
                If cnt > bestCount Then
                    bestCount = cnt
                    best = i
                End If
            Next
            ' and the mean of those around it
            Dim sx = 0.0, sy = 0.0
            Dim n = 0
            For i = 0 To xs.Count - 1
                Dim ddx = xs(best) - xs(i), ddy = ys(best) - ys(i)
                If ddx * ddx + ddy * ddy <= 1 Then
                    sx += xs(i)
                    sy += ys(i)
                    n += 1
                End If
            Next
            ' n is at least 1, since the chosen centre counts itself.
            sx /= n
            sy /= n
            Dim centre = (mesh.BoundsMin + mesh.BoundsMax) * 0.5
            ' Only the position across the axis comes from curvature. Along the axis the middle of
            ' the mesh bounds is used, which still lies on the same turning line.
            Dim local = u * sx + w * sy + up * centre.Dot(up)
            Return hp.World.Apply(local)
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
