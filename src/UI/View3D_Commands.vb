' Builds the view's right-click menu and moves its doors. ShowMenu first stores the door under the
' mouse in _menuDoor, which the single-door commands use, and refreshes texts, enabled and check
' states each time. TurnDoor sets a door's target and then either applies it at once or starts a
' timer. Each tick of that timer steps every moving door towards its target at a real-time speed.
' Parts carried by a door are built in the door's closed position and rotated while drawing, so
' only the other parts are queued for rebuilding.
Imports System.Math
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace UI
Partial Public Class View3D
#Region "View menu"

    ' context menu

    Private Sub BuildMenu()
        ' The keys are only shown next to the commands; OnKeyDown handles them.
        _miFront.ShortcutKeyDisplayString = "1" : _miRight.ShortcutKeyDisplayString = "3"
        _miTop.ShortcutKeyDisplayString = "7" : _miBack.ShortcutKeyDisplayString = "9"
        AddHandler _miFront.Click, Sub() SetView(0, 0)                ' Front
        AddHandler _miBack.Click, Sub() SetView(180, 0)               ' Back
        ' 89.9 rather than 90 stays inside the pitch clamp used by mouse and keys. At 90 the
        ' viewing direction would be parallel to Z, and the cross product in Axes would be zero.
        AddHandler _miTop.Click, Sub() SetView(0, 89.9)               ' Top
        AddHandler _miBottom.Click, Sub() SetView(0, -89.9)           ' Bottom
        AddHandler _miLeft.Click, Sub() SetView(90, 0)                ' Side left
        AddHandler _miRight.Click, Sub() SetView(-90, 0)              ' Side right
        _miView.DropDownItems.AddRange(New ToolStripItem() {_miFront, _miTop, _miLeft, _miRight, _miBottom, _miBack})

        ' ShowMenu fills _menuDoor just before the menu opens and disables these items when it is
        ' Nothing; TurnDoor also returns on Nothing.
        AddHandler _miOpen90.Click, Sub() TurnDoor(_menuDoor, 90)
        AddHandler _miOpen120.Click, Sub() TurnDoor(_menuDoor, 120)
        AddHandler _miClose.Click, Sub() TurnDoor(_menuDoor, 0)
        ' DoorSpeed (180) doubles as the widest angle asked for; TurnDoor lowers it through
        ' FreeAngle, since this is an opening.
        AddHandler _miOpenMax.Click, Sub() TurnDoor(_menuDoor, DoorSpeed)
        AddHandler _miOpenAll.Click, Sub() TurnAllDoors(120)
        AddHandler _miOpenAllMax.Click, Sub() TurnAllDoors(DoorSpeed)
        AddHandler _miCloseAll.Click, Sub() TurnAllDoors(0)
        ' With CheckOnClick, Checked flips before Click is raised, so the handler below reads the
        ' new state.
        _miAnimate.CheckOnClick = True
        AddHandler _miAnimate.Click, Sub()
                                         AnimateDoors = _miAnimate.Checked
                                         RaiseEvent OptionsChanged()
                                     End Sub
        _miDoors.DropDownItems.AddRange(New ToolStripItem() {_miOpen90, _miOpen120, _miOpenMax, _miClose,
            New ToolStripSeparator, _miOpenAll, _miOpenAllMax, _miCloseAll, New ToolStripSeparator, _miAnimate})

        _miTransparency.CheckOnClick = True
        AddHandler _miTransparency.Click, Sub()
                                              ShowTransparency = _miTransparency.Checked
                                              RaiseEvent OptionsChanged()
                                          End Sub
        _miEdges.CheckOnClick = True
        AddHandler _miEdges.Click, Sub()
                                       ShowEdges = _miEdges.Checked
                                       RaiseEvent OptionsChanged()
                                   End Sub
        _miFit.ShortcutKeyDisplayString = "F5"
        AddHandler _miFit.Click, Sub() ZoomFit()
        _miMeasure.ShortcutKeyDisplayString = "M"
        AddHandler _miMeasure.Click, Sub() Measuring = Not _measuring

        _menu.Items.AddRange(New ToolStripItem() {_miView, _miDoors, New ToolStripSeparator, _miTransparency, _miEdges,
            New ToolStripSeparator, _miMeasure, _miFit})
    End Sub

    Private Sub ShowMenu(at As Point)
        ' The door under the mouse; otherwise the door of the selected part (via the menu key);
        ' otherwise none.
        _menuDoor = Nothing
        If _space IsNot Nothing Then
            ' PickAll lists parts nearest first, so the first part that belongs to a door wins,
            ' even if nearer parts without a door cover it.
            For Each p In PickAll(at.X, at.Y)
                _menuDoor = _space.DoorOf(p)
                If _menuDoor IsNot Nothing Then Exit For
            Next
            If _menuDoor Is Nothing AndAlso _selected IsNot Nothing Then _menuDoor = _space.DoorOf(_selected)
        End If

        ' Texts are fetched on every opening, so a change of language shows the next time the menu
        ' appears.
        _miView.Text = Lang.GetText("View3D.Menu.View", "View")
        _miFront.Text = Lang.GetText("View3D.Menu.Front", "Front")
        _miBack.Text = Lang.GetText("View3D.Menu.Back", "Back")
        _miTop.Text = Lang.GetText("View3D.Menu.Top", "Top")
        _miBottom.Text = Lang.GetText("View3D.Menu.Bottom", "Bottom")
        _miLeft.Text = Lang.GetText("View3D.Menu.Left", "Side left")
        _miRight.Text = Lang.GetText("View3D.Menu.Right", "Side right")
        _miDoors.Text = Lang.GetText("View3D.Menu.Doors", "Doors")
        _miOpen90.Text = Lang.GetText("View3D.Menu.Open90", "Open to 90°")
        _miOpen120.Text = Lang.GetText("View3D.Menu.Open120", "Open to 120°")
        _miClose.Text = Lang.GetText("View3D.Menu.Close", "Close")
        _miOpenMax.Text = Lang.GetText("View3D.Menu.OpenMax", "Open as far as it goes")
        _miOpenAll.Text = Lang.GetText("View3D.Menu.OpenAll120", "Open all doors (120°)")
        _miOpenAllMax.Text = Lang.GetText("View3D.Menu.OpenAllMax", "Open all doors as far as they go")
        _miCloseAll.Text = Lang.GetText("View3D.Menu.CloseAll", "Close all doors")
        _miAnimate.Text = Lang.GetText("View3D.Menu.Animate", "Animation")
        _miTransparency.Text = Lang.GetText("View3D.Menu.Transparency", "Transparency")
        _miEdges.Text = Lang.GetText("View3D.Menu.Edges", "Edges")
        _miFit.Text = Lang.GetText("View3D.Menu.Fit", "Zoom to fit")
        _miMeasure.Text = Lang.GetText("View3D.Menu.Measure", "Measure")

        Dim onDoor = _menuDoor IsNot Nothing          ' single-door commands only with a door
        _miOpen90.Enabled = onDoor : _miOpen120.Enabled = onDoor : _miOpenMax.Enabled = onDoor
        ' AndAlso keeps _menuDoor.Target from being read without a door. Close is offered only
        ' while the target is more than 0.01° from shut, and the 90/120 checks use the same
        ' tolerance.
        _miClose.Enabled = onDoor AndAlso Abs(_menuDoor.Target) > 0.01
        _miOpen90.Checked = onDoor AndAlso Abs(_menuDoor.Target - 90) < 0.01
        _miOpen120.Checked = onDoor AndAlso Abs(_menuDoor.Target - 120) < 0.01
        Dim doors = If(_space Is Nothing, New List(Of DoorHinge), _space.Doors())
        ' Close all counts targets, not current angles, so it is enabled while a door is still
        ' swinging open.
        _miOpenAll.Enabled = doors.Count > 0 : _miOpenAllMax.Enabled = doors.Count > 0 : _miCloseAll.Enabled = doors.Any(Function(d) d.Target > 0.01)
        _miDoors.ToolTipText = If(onDoor, Nothing, Lang.GetText("View3D.Menu.NoHinge", "Right click a door with a hinge"))
        _miAnimate.Checked = _animateDoors
        _miTransparency.Checked = _showTransparency : _miEdges.Checked = _showEdges
        _miFit.Enabled = _space IsNot Nothing : _miView.Enabled = _space IsNot Nothing
        _miMeasure.Enabled = _space IsNot Nothing : _miMeasure.Checked = _measuring
        _menu.Show(Me, at)
    End Sub

#End Region

#Region "Doors"

    Public Property AnimateDoors As Boolean
        Get
            Return _animateDoors
        End Get
        Set(value As Boolean)
            ' Only later TurnDoor calls and the menu read this; a swing already under way keeps
            ' running on the timer until it ends.
            _animateDoors = value
        End Set
    End Property

    ''' <summary>Opens or closes a door, animated if animation is on.</summary>
    Public Sub TurnDoor(door As DoorHinge, deg As Double)
        If door Is Nothing Then Return
        ' Only opening is limited: when the new angle lies beyond the current one, FreeAngle's
        ' result is used instead. Closing goes straight to the requested angle.
        If _space IsNot Nothing AndAlso deg > door.Angle Then deg = _space.FreeAngle(door, deg)
        door.Target = deg
        If _animateDoors Then
            ' The clock restarts only when the timer starts, so the first tick measures from here.
            ' A door turned while others swing simply joins the running timer.
            If Not _doorTimer.Enabled Then _doorClock.Restart() : _doorTimer.Start()
        Else
            ' Without animation the door jumps at once; the parts returned by ApplyAngle and
            ' UpdateDoorWires are queued for rebuilding on the next paint.
            MarkStale(door.ApplyAngle(deg))
            If _space IsNot Nothing Then MarkStale(_space.UpdateDoorWires(door))
            Invalidate()
        End If
    End Sub

    ''' <summary>Opens or closes all doors of the space.</summary>
    Public Sub TurnAllDoors(deg As Double)
        If _space Is Nothing Then Return
        For Each h In _space.Doors() : TurnDoor(h, deg) : Next
    End Sub

    Private Sub OnDoorTick(sender As Object, e As EventArgs)
        ' Pace by real time, not by ticks.
        Dim dt = _doorClock.Elapsed.TotalSeconds
        _doorClock.Restart()
        Dim active As Boolean
        ' The door wires follow a moving door at most every WireStepMs, and once more when it
        ' comes to rest.
        active = False
        ' True on the first tick of a swing, while the wire clock is stopped, and afterwards once
        ' WireStepMs (50 ms) have passed since the last wire update.
        Dim setback = (Not _wireClock.IsRunning OrElse _wireClock.ElapsedMilliseconds >= WireStepMs)
        Dim updated = False
        If _space IsNot Nothing Then
            For Each h In _space.Doors()
                If Abs(h.Angle - h.Target) < 0.000001 Then Continue For
                ' Real elapsed time sets the step, with a floor of 0.5°. At 15 ms per tick, 180 ×
                ' 0.015 = 2.7°, so 0 to 90° takes about 34 ticks, roughly half a second.
                Dim stepDeg = Max(0.5, DoorSpeed * dt)
                ' Min and Max clamp the step so the door stops exactly on its target in either
                ' direction instead of overshooting.
                Dim a = If(h.Target > h.Angle, Min(h.Target, h.Angle + stepDeg), Max(h.Target, h.Angle - stepDeg))
                MarkStale(h.ApplyAngle(a))
                Dim atRest = Abs(a - h.Target) <= 0.000001
                If setback OrElse atRest Then MarkStale(_space.UpdateDoorWires(h)) : updated = True
                If Not atRest Then active = True
            Next
        End If
        If updated Then _wireClock.Restart()
        ' Once every door is at rest, the wire clock is reset so the next swing updates wires on
        ' its first tick, and the timer stops.
        If Not active Then _wireClock.Reset()
        If Not active Then _doorTimer.Stop()
        Invalidate()
    End Sub

    ''' <summary>Marks the lists of those parts as stale, except parts carried by a door.</summary>
    Private Sub MarkStale(parts As IEnumerable(Of Part3D))
        For Each p In parts
            ' Door-carried parts are skipped because their lists stay valid while the door turns;
            ' PushDoor applies the rotation when they are drawn.
            If Not _doorOfPart.ContainsKey(p) Then _stale.Add(p)
        Next
    End Sub

    ''' <summary>
    ''' If the part is carried by an open door, pushes the door's rotation onto the matrix stack
    ''' and returns True; the caller must pop it again afterwards.
    ''' </summary>
    Private Function PushDoor(p As Part3D) As Boolean
        Dim h As DoorHinge = Nothing
        ' A closed door (angle within 1e-6 of zero) needs no transform because the lists are
        ' already built in its closed position. False tells the caller not to pop.
        If Not _doorOfPart.TryGetValue(p, h) OrElse Abs(h.Angle) < 0.000001 Then Return False
        Dim r = DoorHinge.Rotation(h.Axis, h.Angle, h.Pivot)
        glPushMatrix()
        ' OpenGL reads these 16 values column by column: the rotated frame's three axes form the
        ' first three columns and its origin the translation.
        glMultMatrixd({r.AxisX.X, r.AxisX.Y, r.AxisX.Z, 0, r.AxisY.X, r.AxisY.Y, r.AxisY.Z, 0,
                       r.AxisZ.X, r.AxisZ.Y, r.AxisZ.Z, 0, r.Origin.X, r.Origin.Y, r.Origin.Z, 1})
        Return True
    End Function

    ''' <summary>The coordinate system a part's lists are built in: for a part carried by a door its
    ''' position with the door closed, for the rest its world frame.</summary>
    Private Function ListFrame(p As Part3D) As Frame3
        Dim h As DoorHinge = Nothing
        ' RestOf gives where the part sits with the door closed, the position that PushDoor's
        ' rotation is applied to at draw time.
        Return If(_doorOfPart.TryGetValue(p, h), h.RestOf(p), p.World)
    End Function

#End Region

End Class
End Namespace
