Imports System.IO

''' <summary>Layout3D.Load reads the layout spaces of a project with their part trees,
''' shapes from the Block table, doors and routed wires.</summary>
Public Class Layout3DTests
    Implements IDisposable

    Private ReadOnly _dir As String = SampleProject.TempFolder()
    Private ReadOnly _db As New EdbWriter(Path.Combine(_dir, "Layout.edb"))
    Private ReadOnly _space As EdbRef = _db.Add("Function", 183, 1, New Props From {{36452, "Cabinet"}})
    Private _project As EplanProject

    Public Sub Dispose() Implements IDisposable.Dispose
        _project?.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>A part record of the given kind below its holder, placed at origin with the given X and Y
    ''' axes, shaped by a Block box from lo to hi; extra props (definition numbers) follow.</summary>
    Private Function Part(kind As Integer, id As Integer, holder As EdbRef, origin As Double(), lo As Double(), hi As Double(),
                          Optional x As Double() = Nothing, Optional y As Double() = Nothing, Optional extra As Props = Nothing) As EdbRef
        ' a box shape: header, then its points every 52 bytes from offset 157, three doubles 4 bytes in
        Dim b(157 + 2 * 52 - 1) As Byte
        b(0) = 17 : b(1) = 5 : b(2) = 13 : b(3) = 1
        For i = 0 To 2
            BitConverter.GetBytes(lo(i)).CopyTo(b, 161 + 8 * i)
            BitConverter.GetBytes(hi(i)).CopyTo(b, 161 + 52 + 8 * i)
        Next
        Dim block = _db.Add("Block", 161, 1000 + id, New Props From {{62491, b}})
        Dim props As New Props From {{62481, holder}, {60009, block}, {62482, origin},
            {62483, If(x, {1.0, 0, 0})}, {62484, If(y, {0, 1.0, 0})}}
        If extra IsNot Nothing Then props.AddRange(extra)
        Return _db.Add("Function", kind, id, props)
    End Function

    Private Function Load() As LayoutSpace
        _db.Write()
        _project = EplanProject.Open(_dir)
        Return Assert.Single(Layout3D.Load(_project))
    End Function

    Private Shared Sub Near(expected As Double(), v As Vec3, Optional tolerance As Double = 0.000001)
        Assert.Equal(expected(0), v.X, tolerance)
        Assert.Equal(expected(1), v.Y, tolerance)
        Assert.Equal(expected(2), v.Z, tolerance)
    End Sub

    <Fact>
    Public Sub SpaceHoldsPlateWithBoxPartWherePlacementPutsIt()
        Dim plate = Part(180, 10, _space, {100.0, 0, 0}, {0.0, 0, 0}, {600.0, 5, 800}, extra:=New Props From {{61381, 15100}, {61382, 3}})
        ' turned 90° about Z: its X runs along world Y, its Y along world -X, and Z = X × Y stays up
        Part(180, 11, plate, {10.0, 20, 30}, {0.0, 0, 0}, {50.0, 20, 10}, x:={0, 1.0, 0}, y:={-1.0, 0, 0})
        Dim s = Load()
        Assert.Equal("Cabinet", s.Name)
        Dim p = Assert.Single(s.Roots)
        Dim box = Assert.Single(p.Children)
        Assert.Equal({p, box}, s.Parts)
        Assert.Equal(11, box.Record.Id)
        Assert.Equal(12, box.Mesh.TriangleCount)
        Near({50.0, 20, 10}, box.Mesh.BoundsMax)
        Dim mn, mx As Vec3
        Assert.True(box.WorldBounds(mn, mx, False))
        Near({90.0, 20, 30}, mn)
        Near({110.0, 70, 40}, mx)
    End Sub

    ''' <summary>Enclosure 20 (600 x 400 x 1000) with door 21 in front of it (Y -20..0) and a box hinge 22
    ''' at its left edge; returns the door.</summary>
    Private Function Cabinet() As EdbRef
        Dim enc = Part(179, 20, _space, {0.0, 0, 0}, {0.0, 0, 0}, {600.0, 400, 1000})
        Part(180, 22, enc, {0.0, -30, 450}, {0.0, 0, 0}, {10.0, 10, 100}, extra:=New Props From {{61381, 15103}, {61383, 3}})
        Return Part(180, 21, enc, {0.0, -20, 0}, {0.0, 0, 0}, {600.0, 20, 1000}, extra:=New Props From {{61381, 15100}, {61382, 6}})
    End Function

    <Fact>
    Public Sub DoorTurnsNinetyDegreesOutwardAboutItsHinge()
        Cabinet()
        Dim h = Assert.Single(Load().Doors())
        Assert.Equal(21, h.Door.Record.Id)
        ' a box hinge has no round faces: the door turns about the upright through the hinge's middle
        Near({5.0, -25, 500}, h.Pivot)
        h.ApplyAngle(90)
        Dim mn, mx As Vec3
        Assert.True(h.Door.WorldBounds(mn, mx, False))
        ' the free edge swings out to the front (-Y), away from the enclosure
        Near({10.0, -620, 0}, mn)
        Near({30.0, -20, 1000}, mx)
        h.ApplyAngle(0)
        Assert.True(h.Door.WorldBounds(mn, mx, False))
        Near({0.0, -20, 0}, mn)
        Near({600.0, 0, 1000}, mx)
    End Sub

    <Fact>
    Public Sub WireFromTheDoorIsLedOverTheHingeOnceShown()
        Dim door = Cabinet()
        Dim a = Part(180, 23, door, {300.0, 0, 500}, {0.0, 0, 0}, {10.0, 10, 10})
        Dim b = Part(180, 24, _space, {300.0, 200, 500}, {0.0, 0, 0}, {10.0, 10, 10})
        AddWire(a, b, {305.0, -15, 505, 305, 100, 505, 305, 205, 505})
        Dim s = Load()
        Dim h = s.Doors().Single()
        Dim wire = s.Parts.Single(Function(p) p.Wire IsNot Nothing)
        wire.Parent.Visible = False
        h.ApplyAngle(90)
        Assert.Empty(s.UpdateDoorWires(h))
        Assert.Null(wire.Wire.Shown)
        wire.Parent.Visible = True
        Assert.Equal({wire}, s.RefreshDoorWires())
        ' the end on the door turns with it; two points are put in: on the hinge axis, then 30 in from it
        Assert.Equal({0, 3, 4}, wire.Wire.ShownIndex)
        Near({15.0, -325, 505}, wire.Wire.Shown(0))
        Near({5.0, -25, 505}, wire.Wire.Shown(1))
        Near({35.0, 5, 505}, wire.Wire.Shown(2))
    End Sub

    ''' <summary>A routed wire (Connection 166) from part a to part b through the given points, each point
    ''' on the part in via (Nothing: none).</summary>
    Private Sub AddWire(a As EdbRef, b As EdbRef, pts As Double(), Optional via As EdbRef?() = Nothing)
        Dim n = pts.Length \ 3
        Dim props As New Props From {{60203, a}, {60206, b}, {64003, "-X1:1"}, {64004, "-X2:1"}, {31000, "2,5"}, {31002, "1.5"},
            {905, New Raw(20, BitConverter.GetBytes(n).Concat(pts.SelectMany(Function(d) BitConverter.GetBytes(d))).ToArray())}}
        If via IsNot Nothing Then props.Add(905, New Raw(20, BitConverter.GetBytes(n).Concat(via.SelectMany(
            Function(r) BitConverter.GetBytes(CUShort(If(r?.TypeId, 65535))).Concat(BitConverter.GetBytes(If(r?.Id, 0))))).ToArray()))
        _db.Add("Connection", 166, 40, props)
    End Sub

    <Fact>
    Public Sub WireRunsBetweenTwoParts()
        Dim a = Part(180, 30, _space, {0.0, 0, 0}, {0.0, 0, 0}, {10.0, 10, 10})
        Dim b = Part(180, 31, _space, {200.0, 100, 0}, {0.0, 0, 0}, {10.0, 10, 10})
        AddWire(a, b, {5.0, 5, 5, 5, 100, 5, 200, 100, 5})
        Dim s = Load()
        Dim node = s.Roots.Single(Function(p) p.Kind = Layout3D.WiresGroupKind)
        Dim wire = Assert.Single(node.Children)
        Dim w = wire.Wire
        Assert.Equal({"-X1:1", "-X2:1"}, {w.FromName, w.ToName})
        Assert.Equal(2.5, w.Length)
        Assert.Equal({30, 31}, {w.StartPart.Record.Id, w.EndPart.Record.Id})
        Assert.Equal(3, w.Points.Count)
        Near({200.0, 100, 5}, w.Points(2))
        ' the tube is built in the space's coordinates and stays there: flat caps at both ends
        Dim r = w.Radius, mn, mx As Vec3
        Assert.Equal(1.592, r, 3)
        Assert.True(wire.WorldBounds(mn, mx, False))
        Near({5 - r, 5, 5 - r}, mn, 0.001)
        Near({200, 100 + r, 5 + r}, mx, 0.001)
    End Sub

    <Fact>
    Public Sub DuctFillCountsTheWiresRoutedThroughIt()
        Dim a = Part(180, 30, _space, {0.0, 0, 0}, {0.0, 0, 0}, {10.0, 10, 10})
        Dim duct = Part(173, 32, _space, {0.0, 50, 0}, {0.0, 0, 0}, {300.0, 60, 40}, extra:=New Props From {{22013, "60"}, {22014, "40"}})
        AddWire(a, a, {5.0, 5, 5, 5, 80, 20, 5, 5, 5}, {Nothing, duct, Nothing})
        Dim fill = Load().Parts.Single(Function(p) p.Kind = 173).Fill
        Assert.Equal(2400, fill.DuctArea)
        Assert.Equal(Math.PI * 1.592 * 1.592, fill.WireArea, 2)
        Assert.Equal({1, 1}, {fill.WiresAtFullest, fill.Wires})
    End Sub
End Class
