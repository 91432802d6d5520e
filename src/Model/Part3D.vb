Imports GalriLia.Edb

Namespace Model

    ''' <summary>
    ''' One node of a layout space's part tree: a placed part, or a folder the tree adds (groups,
    ''' strips, wires, cables). Parts are told apart by reference.
    ''' </summary>
    Public Class Part3D
        Public Property Record As EdbRecord
        Public Property Kind As Integer
        Public Property Name As String
        Public Property Parent As Part3D
        Public ReadOnly Property Children As New List(Of Part3D)

        ''' <summary>
        ''' The placement relative to the parent, and in the space. Both start as the identity:
        ''' routed wires and sheaths keep it, as their meshes are built in the space's
        ''' coordinates.
        ''' </summary>
        Public Property Local As Frame3 = Frame3.Identity
        Public Property World As Frame3 = Frame3.Identity

        ''' <summary>
        ''' The shape in the part's own coordinates; one mesh is shared by every part of the same
        ''' shape.
        ''' </summary>
        Public Property Mesh As Mesh3D
        ''' <summary>
        ''' The node's own switch; a part shows only while it and all its parents are on.
        ''' </summary>
        Public Property Visible As Boolean = True
        ''' <summary>
        ''' ARGB, used by the faces that carry no colour of their own.
        ''' </summary>
        Public Property DefaultColour As Integer
        ''' <summary>
        ''' 0 (opaque) to 255.
        ''' </summary>
        Public Property Transparency As Integer

        Public Property Wire As WireInfo
        Public Property Sheath As SheathInfo
        Public Property Fill As DuctFillInfo

        Public ReadOnly Property HasGeometry As Boolean
            Get
                Return Mesh IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Whether the part shows: it and every node above it are visible.
        ''' </summary>
        Public ReadOnly Property IsShown As Boolean
            Get
                Dim p = Me
                Do While p IsNot Nothing
                    If Not p.Visible Then Return False
                    p = p.Parent
                Loop
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The part, then its descendants depth first, children in list order. A node's
        ''' children are read only after the node itself has been handed out.
        ''' </summary>
        Public Iterator Function SelfAndDescendants() As IEnumerable(Of Part3D)
            Yield Me
            For Each c In Children
                For Each d In c.SelfAndDescendants()
                    Yield d
                Next
            Next
        End Function

        ''' <summary>
        ''' The axis-aligned box in the space around the part's shape placed by World, and with
        ''' <paramref name="withDescendants"/> around those of all parts below it as well. False
        ''' when none of them has a shape.
        ''' </summary>
        Public Function WorldBounds(ByRef mn As Vec3, ByRef mx As Vec3, withDescendants As Boolean) As Boolean
            mn = New Vec3(Double.MaxValue, Double.MaxValue, Double.MaxValue)
            mx = New Vec3(Double.MinValue, Double.MinValue, Double.MinValue)
            Dim found = False
            For Each p In If(withDescendants, SelfAndDescendants(), {Me})
                If Not p.HasGeometry Then Continue For
                Box3.OfPart(p, p.World, 0).Extend(mn, mx)
                found = True
            Next
            Return found
        End Function

        ''' <summary>
        ''' The distance along the unit direction <paramref name="dir"/> from
        ''' <paramref name="origin"/> to the nearest triangle of the placed shape; negative on a
        ''' miss.
        ''' </summary>
        Public Function RayHit(origin As Vec3, dir As Vec3) As Double
            If Mesh Is Nothing Then Return -1
            ' The ray is taken into the part's own coordinates; World only turns and moves, so
            ' distances stay the same.
            Dim o = World.Inverse(origin), d = World.InverseDir(dir)
            Dim pos = Mesh.Positions
            Dim best As Double = -1
            For t = 0 To Mesh.TriangleCount - 1
                Dim i = 9 * t
                Dim a As New Vec3(pos(i), pos(i + 1), pos(i + 2))
                Dim e1 = New Vec3(pos(i + 3), pos(i + 4), pos(i + 5)) - a
                Dim e2 = New Vec3(pos(i + 6), pos(i + 7), pos(i + 8)) - a
                ' Moller-Trumbore, both sides of the triangle count.
                Dim pv = d.Cross(e2)
                Dim det = e1.Dot(pv)
                If Math.Abs(det) < 0.000000000001 Then Continue For
                Dim tv = o - a
                Dim u = tv.Dot(pv) / det
                If u < 0 OrElse u > 1 Then Continue For
                Dim qv = tv.Cross(e1)
                Dim v = d.Dot(qv) / det
                If v < 0 OrElse u + v > 1 Then Continue For
                Dim dist = e2.Dot(qv) / det
                If dist >= 0 AndAlso (best < 0 OrElse dist < best) Then best = dist
            Next
            Return best
        End Function

        ''' <summary>
        ''' The triangles placed by <paramref name="frame"/>, three vertices each, with an R, G,
        ''' B, A colour per vertex: the face's own colour, else the part's.
        ''' </summary>
        Public Function BuildWorldTriangles(frame As Frame3) As TriangleSoup
            If Mesh Is Nothing Then Return Nothing
            Dim n = Mesh.TriangleCount * 3
            Dim soup As New TriangleSoup With {.Count = n,
                .Positions = New Single(n * 3 - 1) {}, .Normals = New Single(n * 3 - 1) {},
                .Colours = New Byte(n * 4 - 1) {}}
            ' Translucent parts are drawn with at least alpha 160, as the highlight is.
            Dim alpha = CByte(Math.Max(160, 255 - Math.Max(0, Math.Min(255, Transparency))))
            Dim pos = Mesh.Positions, nrm = Mesh.Normals
            For k = 0 To n - 1
                Dim i = 3 * k
                Dim p = frame.Apply(New Vec3(pos(i), pos(i + 1), pos(i + 2)))
                Dim q = frame.ApplyDir(New Vec3(nrm(i), nrm(i + 1), nrm(i + 2)))
                soup.Positions(i) = CSng(p.X) : soup.Positions(i + 1) = CSng(p.Y) : soup.Positions(i + 2) = CSng(p.Z)
                soup.Normals(i) = CSng(q.X) : soup.Normals(i + 1) = CSng(q.Y) : soup.Normals(i + 2) = CSng(q.Z)
                Dim c = Mesh.Colours(k \ 3)
                If c = 0 Then c = DefaultColour
                soup.Colours(4 * k) = CByte((c >> 16) And &HFF)
                soup.Colours(4 * k + 1) = CByte((c >> 8) And &HFF)
                soup.Colours(4 * k + 2) = CByte(c And &HFF)
                soup.Colours(4 * k + 3) = alpha
            Next
            Return soup
        End Function

        ''' <summary>
        ''' The edge lines placed by <paramref name="frame"/>, six values per line; empty when
        ''' there are none.
        ''' </summary>
        Public Function BuildWorldEdges(frame As Frame3) As Single()
            If Mesh Is Nothing OrElse Mesh.Edges Is Nothing Then Return New Single() {}
            Dim e = Mesh.Edges
            Dim res(e.Length - 1) As Single
            For i = 0 To e.Length - 3 Step 3
                Dim p = frame.Apply(New Vec3(e(i), e(i + 1), e(i + 2)))
                res(i) = CSng(p.X) : res(i + 1) = CSng(p.Y) : res(i + 2) = CSng(p.Z)
            Next
            Return res
        End Function
    End Class

    ''' <summary>
    ''' A part's triangles as the 3D view draws them: Count vertices, three values each for
    ''' position and normal, four bytes (R, G, B, A) each for the colour.
    ''' </summary>
    Public Class TriangleSoup
        Public Property Positions As Single()
        Public Property Normals As Single()
        Public Property Colours As Byte()
        Public Property Count As Integer
    End Class

    ''' <summary>
    ''' A shape: unshared triangles in the part's own coordinates, with one ARGB colour per
    ''' triangle (0 = the part's colour), edge lines and the centres of round edges.
    ''' </summary>
    Public Class Mesh3D
        Public Property Positions As Single()
        Public Property Normals As Single()
        Public Property Colours As Integer()
        Public Property TriangleCount As Integer
        Public Property Edges As Single()
        Public Property EdgeCount As Integer
        Public Property Centers As Single()
        Public Property BoundsMin As Vec3
        Public Property BoundsMax As Vec3
        Public Property Picture As BoxPicture
    End Class

    ''' <summary>
    ''' A picture laid on a box's top face: Width × Height pixels as B, G, R, A, rows from the
    ''' top, and the four corners it covers in the shape's coordinates.
    ''' </summary>
    Public Class BoxPicture
        Public Property Pixels As Byte()
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Corners As Vec3()
        Public Property Normal As Vec3
    End Class

End Namespace
