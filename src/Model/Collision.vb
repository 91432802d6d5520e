Option Strict On
Option Explicit On

Namespace Model

''' <summary>A door's hinge: the angle it is opened to about its pivot, plus where each part of the door
''' sits at rest, so the door can be laid at any angle as a pure function of its rest placement.</summary>
Public Class DoorHinge
    Public Property Door As Part3D              ' the part that turns
    Public Property Pivot As Vec3               ' world point it turns about
    Public Property Axis As Vec3                ' world axis it turns about
    Public Property Angle As Double             ' the current angle (degrees)
    Public Property Target As Double
    Public Property Enclosure As Part3D
    Public Property Side As Vec3
    Public Property Outward As Vec3

    Private ReadOnly _rest As New Dictionary(Of Part3D, Frame3)

    ''' <summary>Applies <paramref name="deg"/> on the pivot and places every part of the door at that angle,
    ''' remembering each part's rest placement the first time it is seen.</summary>
    Public Function ApplyAngle(deg As Double) As List(Of Part3D)
        Dim panel = Door.SelfAndDescendants().ToList()
        For Each p In panel
            ' The rest frame is recorded only once, so later calls keep the placement first seen.
            If Not _rest.ContainsKey(p) Then _rest(p) = p.World
        Next
        Angle = deg
        Dim r = Rotation(Axis, deg, Pivot)
        ' Each part is placed from its stored rest frame, not its current World, so repeated calls
        ' never compound rotations. A near-zero angle restores the rest frame exactly.
        For Each p In panel : p.World = If(Math.Abs(deg) < 0.000001, _rest(p), _rest(p).PlacedIn(r)) : Next
        Return panel
    End Function

    ''' <summary>Where <paramref name="p"/> sits at rest.</summary>
    Public Function RestOf(p As Part3D) As Frame3
        Dim r As Frame3
        If _rest.TryGetValue(p, r) Then Return r
        ' A part that never went through ApplyAngle is assumed to sit at the current Angle, so it
        ' is turned back by -Angle.
        Return If(Math.Abs(Angle) < 0.000001, p.World, p.World.PlacedIn(Rotation(Axis, -Angle, Pivot)))
    End Function

    ''' <summary>Where <paramref name="p"/> sits at <paramref name="deg"/>, without writing to World.</summary>
    Public Function PlacementAt(p As Part3D, deg As Double) As Frame3
        Return If(Math.Abs(deg) < 0.000001, RestOf(p), RestOf(p).PlacedIn(Rotation(Axis, deg, Pivot)))
    End Function

    ''' <summary>The rotation by <paramref name="deg"/> (degrees) about <paramref name="axis"/> through <paramref name="pivot"/> as a placement.</summary>
    Public Shared Function Rotation(axis As Vec3, deg As Double, pivot As Vec3) As Frame3
        Dim k = axis.Normalized()
        Dim c = Math.Cos(deg * Math.PI / 180.0), s = Math.Sin(deg * Math.PI / 180.0)
        ' Rotates v about the unit axis k by Rodrigues' formula; for example, 90° about Z turns
        ' (1,0,0) into (0,1,0).
        Dim apply = Function(v As Vec3) v * c + k.Cross(v) * s + k * (k.Dot(v) * (1 - c))
        Dim m As New Frame3()
        m.AxisX = apply(New Vec3(1, 0, 0)) : m.AxisY = apply(New Vec3(0, 1, 0)) : m.AxisZ = apply(New Vec3(0, 0, 1))
        m.Origin = pivot - m.ApplyDir(pivot)        ' rotation about `pivot` = the linear part about the origin, plus the offset that brings it back onto `pivot`
        Return m
    End Function

End Class

''' <summary>An oriented box; <see cref="Overlaps"/> is a separating-axis test over both boxes' own axes
''' and their cross products.</summary>
Public Structure Box3
    Public Centre As Vec3
    Public A0, A1, A2 As Vec3
    Public H0, H1, H2 As Double

    Public Shared Function OfPart(p As Part3D, placement As Frame3, shrink As Double) As Box3
        Dim mn = p.Mesh.BoundsMin, mx = p.Mesh.BoundsMax
        ' Shrink trims each half-extent and clamps it at zero, so a width of 10 with shrink 0.5
        ' gives H0 = 4.5. Faces that merely touch then don't count as overlapping.
        Return New Box3() With {
            .Centre = placement.Apply((mn + mx) * 0.5),
            .A0 = placement.AxisX, .A1 = placement.AxisY, .A2 = placement.AxisZ,
            .H0 = Math.Max(0, (mx.X - mn.X) / 2 - shrink),
            .H1 = Math.Max(0, (mx.Y - mn.Y) / 2 - shrink),
            .H2 = Math.Max(0, (mx.Z - mn.Z) / 2 - shrink)}
    End Function

    Public Function HalfAlong(d As Vec3) As Double
        Return H0 * Math.Abs(A0.Dot(d)) + H1 * Math.Abs(A1.Dot(d)) + H2 * Math.Abs(A2.Dot(d))
    End Function

    Public Sub Extend(ByRef mn As Vec3, ByRef mx As Vec3)
        Dim ext = New Vec3(HalfAlong(New Vec3(1, 0, 0)), HalfAlong(New Vec3(0, 1, 0)), HalfAlong(New Vec3(0, 0, 1)))
        mn = Vec3.Min(mn, Centre - ext) : mx = Vec3.Max(mx, Centre + ext)
    End Sub

    Public Function Overlaps(o As Box3) As Boolean
        Dim ma = {A0, A1, A2}, mb = {o.A0, o.A1, o.A2},
            ha = {H0, H1, H2}, hb = {o.H0, o.H1, o.H2}
        Dim dot(2, 2), ab(2, 2) As Double
        For i = 0 To 2
            ' The 1e-6 added to each |dot| stops the cross-product axes from falsely separating
            ' the boxes when two edges are nearly parallel.
            For j = 0 To 2 : dot(i, j) = ma(i).Dot(mb(j)) : ab(i, j) = Math.Abs(dot(i, j)) + 0.000001 : Next
        Next
        Dim d = o.Centre - Centre
        ' These are d's coordinates along this box's axes, which holds only while A0..A2 are unit
        ' length and mutually perpendicular.
        Dim dm = {d.Dot(ma(0)), d.Dot(ma(1)), d.Dot(ma(2))}
        For i = 0 To 2
            If Math.Abs(dm(i)) > ha(i) + hb(0) * ab(i, 0) + hb(1) * ab(i, 1) + hb(2) * ab(i, 2) Then Return False
        Next
        For j = 0 To 2
            Dim r = ha(0) * ab(0, j) + ha(1) * ab(1, j) + ha(2) * ab(2, j)
            ' d·b_j is rebuilt from dm and dot rather than taken as a new dot product.
            If Math.Abs(dm(0) * dot(0, j) + dm(1) * dot(1, j) + dm(2) * dot(2, j)) > r + hb(j) Then Return False
        Next
        For i = 0 To 2
            Dim i1 = (i + 1) Mod 3, i2 = (i + 2) Mod 3
            For j = 0 To 2
                Dim j1 = (j + 1) Mod 3, j2 = (j + 2) Mod 3
                Dim ra = ha(i1) * ab(i2, j) + ha(i2) * ab(i1, j),
                    rb = hb(j1) * ab(i, j2) + hb(j2) * ab(i, j1)
                ' Tests the axis a_i × b_j, projecting each box through its other two axes.
                If Math.Abs(dm(i2) * dot(i1, j) - dm(i1) * dot(i2, j)) > ra + rb Then Return False
            Next
        Next
        Return True
    End Function

    Public Shared Function AabbOverlap(aMin As Vec3, aMax As Vec3, bMin As Vec3, bMax As Vec3) As Boolean
        ' Bounds that only touch still count as overlapping.
        Return aMin.X <= bMax.X AndAlso bMin.X <= aMax.X AndAlso
               aMin.Y <= bMax.Y AndAlso bMin.Y <= aMax.Y AndAlso
               aMin.Z <= bMax.Z AndAlso bMin.Z <= aMax.Z
    End Function
End Structure
End Namespace
