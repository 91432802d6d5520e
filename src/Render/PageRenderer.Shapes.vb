' Draws geometry records onto an IDrawSink: QR matrices, rotated or rounded rectangles, polylines
' with bulge arcs, Bezier splines, circles, ellipses and arcs, and viewports with their property
' texts. The object drawers read their coordinates from numeric property IDs and reduce each shape
' to sink primitives. Where a shape is filled, the fill is issued before the outline. QR rendering
' is split into three steps: QrFunctionModules marks the reserved modules, QrRemask uses that map
' to flip only data modules when the mask changes, and DrawQr paints the final matrix. Patterned
' outlines that are flattened to polygons go through DrawPatternAlong so that dashes stay
' continuous across vertices.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer

    ''' <summary>
    ''' Builds an n×n map that is True for each reserved module: finder bands, timing lines,
    ''' alignment blocks and version blocks. QrRemask relies on it to leave those modules untouched.
    ''' n is not checked here.
    ''' </summary>
    Private Shared Function QrFunctionModules(n As Integer) As Boolean(,)
        Dim m(n - 1, n - 1) As Boolean
        ' Sets a w×h block starting at (x, y), with x as the first index; a block running past n-1
        ' throws IndexOutOfRangeException.
        Dim markRange As Action(Of Integer, Integer, Integer, Integer) =
            Sub(x, y, w, h)
                For dy = 0 To h - 1
                    For dx = 0 To w - 1
                        m(x + dx, y + dy) = True
                    Next
                Next
            End Sub
        ' Finders + separators: a 9-(or 8-)wide reserved band in three
        ' corners.
        markRange(0, 0, 9, 9)
        markRange(0, n - 8, 9, 8)
        markRange(n - 8, 0, 8, 9)
        ' Timing lines.
        markRange(6, 0, 1, n)
        markRange(0, 6, n, 1)
        ' Alignment patterns (5x5) - only for versions >= 2.
        Dim numAlign As Integer = (n - 17) \ 4
        If numAlign >= 2 Then
            Dim numCenters As Integer = numAlign \ 7 + 2
            Dim last As Integer = n - 7
            ' Worked example for n = 25: numCenters = 2, last = 18, step = (8 + 4 + 1) \ 2 * 2 =
            ' 12, so cs becomes {6, 18} and only the block centred at (18, 18) is marked.
            Dim [step] As Integer = If(numAlign = 32, 26, (numAlign * 4 + numCenters * 2 + 1) \ (2 * numCenters - 2) * 2)
            Dim cs As New List(Of Integer) From {6}
            ' Appends numCenters - 1 centres in ascending order, ending at last and spaced step
            ' apart, after the fixed 6.
            For ii = numCenters - 2 To 0 Step -1
                cs.Add(last - ii * [step])
            Next
            For Each cy In cs
                For Each cx In cs
                    ' Skip centres that would overlap a finder - the finder's
                    ' reserved band already covers them.
                    If cy = 6 AndAlso cx = 6 Then Continue For
                    If cy = 6 AndAlso cx = last Then Continue For
                    If cy = last AndAlso cx = 6 Then Continue For
                    markRange(cy - 2, cx - 2, 5, 5)
                Next
            Next
        End If
        ' Version info (version 7+, two 6x3 blocks).
        If numAlign >= 7 Then
            ' Reached only when numAlign is at least 7, that is, when n is at least 45.
            markRange(0, n - 11, 6, 3)
            markRange(n - 11, 0, 3, 6)
        End If
        Return m
    End Function

    ' Re-applies a QR symbol with a different mask: reads the current mask
    ' from the format info, flips every data module whose mask bit differs
    ' and writes the new format info into both copies.
    Private Shared Sub QrRemask(m(,) As Boolean, newMask As Integer)
        Dim n = m.GetLength(0)
        ' Only sizes of the form 21 + 4k are accepted; any other matrix is returned unchanged.
        If n < 21 OrElse (n - 17) Mod 4 <> 0 Then Return

        Dim positions = QrFormatPositions(n)
        Dim readBits As Integer = 0
        ' Reads the 15 bits of the first format copy, most significant bit first.
        For Each pt In positions.Item1
            readBits = (readBits << 1) Or If(m(pt.Y, pt.X), 1, 0)
        Next
        ' After the XOR with the fixed constant, bits 10–12 hold the mask and bits 13–14 hold the
        ' EC field.
        Dim raw = readBits Xor 21522
        Dim oldMask = (raw >> 10) And 7
        Dim ecLevel = (raw >> 13) And 3
        ' If re-encoding the extracted fields does not reproduce the bits that were read, the
        ' matrix is left alone; it is also left alone when the mask is already the requested one.
        If QrFormatBits(ecLevel, oldMask) <> readBits OrElse oldMask = newMask Then Return

        Dim functionModules = QrFunctionModules(n)
        For r = 0 To n - 1
            For c = 0 To n - 1
                ' Flipping where the old and new mask bits differ removes the old mask and applies
                ' the new one in a single XOR pass.
                If Not functionModules(r, c) AndAlso (QrMaskBit(oldMask, r, c) Xor QrMaskBit(newMask, r, c)) Then
                    m(r, c) = Not m(r, c)
                End If
            Next
        Next

        Dim format = QrFormatBits(ecLevel, newMask)
        For i = 0 To 14
            ' The new word is written most significant bit first, in the same order it was read,
            ' to both copies.
            Dim bit = ((format >> (14 - i)) And 1) <> 0
            m(positions.Item1(i).Y, positions.Item1(i).X) = bit
            m(positions.Item2(i).Y, positions.Item2(i).X) = bit
        Next
        ' Dark module.
        m(n - 8, 8) = True
    End Sub

    Private Shared Sub DrawQr(m(,) As Boolean,
                              x As Double, y As Double,
                              w As Double, h As Double,
                              layerName As String, sink As IDrawSink)
        Dim n = m.GetLength(0)
        Dim side = Math.Min(w, h)
        ' An empty matrix or a non-positive area draws nothing.
        If n = 0 OrElse side <= 0 Then Return

        ' Place the QR with one cell of whitespace on every side inside
        ' the available square.
        Dim cell = side / (n + 2)
        Dim originX = x + (w - side) / 2.0 + cell
        ' Y grows upward, so originY is the top edge inside the margin and row r extends downward
        ' from it.
        Dim originY = y + (h + side) / 2.0 - cell

        For r = 0 To n - 1
            For c = 0 To n - 1
                If m(r, c) Then
                    ' Only dark modules are filled, one square per module; light modules are left
                    ' unpainted.
                    sink.FillRect(originX + c * cell, originY - (r + 1) * cell,
                                  originX + (c + 1) * cell, originY - r * cell,
                                  Color.Black, layerName)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Approximates a sine wave along the segment using straight pieces of fixed width, offset
    ''' along the left normal.
    ''' </summary>
    Private Shared Sub DrawWavyLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                                    w As Double, l As Double, col As Color, layerName As String, sink As IDrawSink)

        ' The wave is a sine along the line; the phase starts at the start
        ' endpoint (sin(0) = 0).  t is not clamped to the endpoint.

        Dim length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        If length < 0.000001 Then Return
        ' A zero-length line or a non-positive wavelength draws nothing, which also prevents
        ' division by zero below.
        If l <= 0 Then Return
        Dim ux = (x2 - x1) / length
        Dim uy = (y2 - y1) / length
        ' (px, py) is the unit direction rotated a quarter turn counterclockwise.
        Dim px = -uy
        Dim py = ux
        ' l = full wavelength in document units; the amplitude is a quarter of it.
        Const SEGS_PER_WAVE As Integer = 16
        Dim halfAmp = l / 4.0
        ' Example: length 10 with l = 4 gives ceil(40) = 40 pieces and a peak offset of 1.
        Dim count = Math.Max(2, CInt(Math.Ceiling(length / l * SEGS_PER_WAVE)))
        Dim prevX = x1, prevY = y1
        For i = 1 To count
            Dim t = length * i / count
            Dim offset = halfAmp * Math.Sin(2 * Math.PI * t / l)
            Dim qx = x1 + ux * t + px * offset
            Dim qy = y1 + uy * t + py * offset
            ' Dash code 0 is passed, so the wave itself is drawn solid.
            sink.DrawLine(prevX, prevY, qx, qy, w, 0, col, layerName)
            prevX = qx : prevY = qy
        Next
    End Sub

    ''' <summary>
    ''' Rotates the rectangle spanned by two corner points about the first corner, optionally fills
    ''' it, then draws the border as wavy edges, rounded edges, a plain DrawRect or four rotated
    ''' segments.
    ''' </summary>
    Private Shared Sub DrawRectObject(p As EdbPropertySet, w As Double, dash As Integer,
                                      col As Color, layerName As String, sink As IDrawSink,
                                      Optional outline As Color? = Nothing)

        Dim p1 = p.GetPointOrZero(61651)
        Dim p2 = p.GetPointOrZero(61652)
        Dim a = p.GetDouble(61653, 0)
        ' The angle is used directly by Cos and Sin, so it is in radians.
        Dim cosA = Math.Cos(a), sinA = Math.Sin(a)
        ' Corners go p1, (p2.X, p1.Y), p2, (p1.X, p2.Y), forming a closed loop in order before
        ' rotation.
        Dim xs = {p1.X, p2.X, p2.X, p1.X}
        Dim ys = {p1.Y, p1.Y, p2.Y, p2.Y}
        Dim qx(3) As Double, qy(3) As Double
        For i = 0 To 3
            qx(i) = p1.X + (xs(i) - p1.X) * cosA - (ys(i) - p1.Y) * sinA
            qy(i) = p1.Y + (xs(i) - p1.X) * sinA + (ys(i) - p1.Y) * cosA
        Next

        ' Fill the projected rect corners directly rather than the axis-
        ' aligned bounding box, so rotated boxes don't overhang their border.
        If p.GetInt(61656, 0) = 1 Then
            ' The fill happens only when property 61656 is 1, and it always uses col as passed in.
            sink.FillPolygon({qx(0), qy(0), qx(1), qy(1), qx(2), qy(2), qx(3), qy(3)}, col, layerName)
        End If

        ' The outline colour replaces col only after the fill, so the fill and the border can
        ' differ.
        If outline.HasValue Then col = outline.Value

        ' Wavy style: the rectangle edges themselves are drawn as
        ' sinusoidal line segments instead of plain lines.
        If LineStyles.TypeOfCode(dash) = 41 Then
            ' Each wavy edge uses the dash code's LengthOf as its wavelength; no fill or rounding
            ' applies on this path.
            For i = 0 To 3
                Dim j = (i + 1) Mod 4
                DrawWavyLine(qx(i), qy(i), qx(j), qy(j), w, LineStyles.LengthOf(dash), col, layerName, sink)
            Next
            Return
        End If

        ' Un-rotated rects go through DrawRect, or straight edges plus
        ' corner arcs when the corners are rounded.  Rotated rects are
        ' drawn as four separate segments.
        Dim isAxisAligned = Math.Abs(sinA) < 0.000001 AndAlso cosA > 0
        ' Because cosA > 0 is also required, a 180° rotation with sinA near 0 is drawn as four
        ' segments.
        If isAxisAligned Then
            Dim r As Integer = p.GetInt(61654, 0)
            Dim round = p.GetDouble(61655, 0)
            If r = 1 AndAlso round > 0 Then
                Dim xLeft = Math.Min(p1.X, p2.X), xRight = Math.Max(p1.X, p2.X)
                Dim yBot = Math.Min(p1.Y, p2.Y), yTop = Math.Max(p1.Y, p2.Y)
                ' The radius is clamped to half the shorter side. Example: a 10×4 box with round 3
                ' uses 2, so the side edges shrink to zero length.
                round = Math.Min(round, Math.Min((xRight - xLeft) / 2, (yTop - yBot) / 2))
                sink.DrawLine(xLeft + round, yBot, xRight - round, yBot, w, dash, col, layerName)
                sink.DrawLine(xRight, yTop - round, xRight, yBot + round, w, dash, col, layerName)
                sink.DrawLine(xLeft + round, yTop, xRight - round, yTop, w, dash, col, layerName)
                sink.DrawLine(xLeft, yTop - round, xLeft, yBot + round, w, dash, col, layerName)
                ' Each corner is a counterclockwise quarter arc, starting bottom-right at -π/2 and
                ' going around to bottom-left ending at 3π/2.
                sink.DrawArc(xRight - round, yBot + round, round, -Math.PI / 2, 0, w, dash, col, layerName)
                sink.DrawArc(xRight - round, yTop - round, round, 0, Math.PI / 2, w, dash, col, layerName)
                sink.DrawArc(xLeft + round, yTop - round, round, Math.PI / 2, Math.PI, w, dash, col, layerName)
                sink.DrawArc(xLeft + round, yBot + round, round, Math.PI, Math.PI * 1.5, w, dash, col, layerName)
            Else
                ' DrawRect receives p1 and p2 unnormalised, in either order.
                sink.DrawRect(p1.X, p1.Y, p2.X, p2.Y, w, dash, col, layerName)
            End If
        Else
            ' Edges run q0→q1→q2→q3 and then back to q0.
            For i = 0 To 3
                Dim j = (i + 1) Mod 4
                sink.DrawLine(qx(i), qy(i), qx(j), qy(j), w, dash, col, layerName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Expands bulged segments into arc points, optionally fills the result, then draws each edge
    ''' left-to-right and adds a closing edge when the shape is closed.
    ''' </summary>
    Private Shared Sub DrawPolylineObject(p As EdbPropertySet, w As Double, dash As Integer, col As Color, layerName As String, sink As IDrawSink, Optional forceClosed As Boolean = False)

        Dim pts = EplanProject.PolylineVertices(p)
        If pts.Count = 0 Then Return

        ' Inject circular arcs for bulged segments before drawing.
        pts = WithBulges(p, pts)

        ' A polyline is closed if the caller forces it, if property 60623 is 1, or if bit 64 of
        ' property 60404 is set.
        Dim closed = forceClosed OrElse p.GetInt(60623, 0) = 1 OrElse (p.GetInt(60404, 0) And 64) <> 0
        ' Property 60623 both closes and fills. The fill uses the bulge-expanded points, so arcs
        ' are filled as well.
        If (p.GetInt(60623, 0) = 1 OrElse p.GetInt(60624, 0) = 1 _
            OrElse p.GetInt(60406, 0) = 1) AndAlso pts.Count >= 3 Then
            Dim flat(pts.Count * 2 - 1) As Double
            For i As Integer = 0 To pts.Count - 1
                flat(2 * i) = pts(i).X
                flat(2 * i + 1) = pts(i).Y
            Next
            sink.FillPolygon(flat, col, layerName)
        End If

        ' Drawing each edge through DrawLineFromLeft keeps dash starts independent of vertex
        ' order.
        For i As Integer = 0 To pts.Count - 2
            DrawLineFromLeft(pts(i), pts(i + 1), w, dash, col, layerName, sink)
        Next

        If closed AndAlso pts.Count > 2 Then
            Dim last = pts(pts.Count - 1), first = pts(0)
            ' A closing edge is skipped when the last vertex already equals the first, which
            ' avoids a zero-length segment.
            If last.X <> first.X OrElse last.Y <> first.Y Then
                DrawLineFromLeft(last, first, w, dash, col, layerName, sink)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the vertex list with intermediate points inserted on segments that have a non-zero
    ''' bulge. pts must be non-empty, and the input list itself is returned when no bulge applies.
    ''' </summary>
    Private Shared Function WithBulges(p As EdbPropertySet, pts As List(Of PointD)) As List(Of PointD)
        ' Collect every bulge value (property 60622) in storage order; the
        ' n-th bulge belongs to the segment starting at the n-th vertex.

        Dim bulges As New List(Of Double)
        For Each prop In p.Props
            ' User properties are skipped, and only Double or Single values are counted; any other
            ' value type is dropped and shifts later bulges onto earlier segments.
            If prop.Pid <> 60622 OrElse prop.IsUserProperty Then Continue For
            If TypeOf prop.Value Is Double Then
                bulges.Add(CDbl(prop.Value))
            ElseIf TypeOf prop.Value Is Single Then
                bulges.Add(CSng(prop.Value))
            End If
        Next
        If bulges.Count = 0 OrElse bulges.All(Function(b As Double) Math.Abs(b) < 0.000000001) Then Return pts

        ' The output starts at the first vertex; each segment then appends its interior arc points
        ' and its end vertex.
        Dim r As New List(Of PointD) From {pts(0)}

        For i As Integer = 0 To pts.Count - 2
            Dim a = pts(i)
            Dim b = pts(i + 1)
            ' Segments without a stored bulge are treated as straight, and extra bulges are
            ' ignored.
            Dim bulge = If(i < bulges.Count, bulges(i), 0.0)
            Dim dx = b.X - a.X
            Dim dy = b.Y - a.Y
            Dim L = Math.Sqrt(dx * dx + dy * dy)
            If Math.Abs(bulge) < 0.000000001 OrElse L < 0.000000001 Then
                r.Add(b)
                Continue For
            End If
            ' The included angle is four times the arctangent of the bulge, so a bulge of 1 gives
            ' π, a half circle.
            Dim theta = 4.0 * Math.Atan(bulge)
            ' sag is the signed distance from the chord midpoint to the centre along the left
            ' normal. Example: bulge 1 gives 0, so the centre is the midpoint.
            Dim sag = L / 2.0 * (1.0 - bulge * bulge) / (2.0 * bulge)
            Dim mx = (a.X + b.X) / 2.0
            Dim my = (a.Y + b.Y) / 2.0
            ' Normal to the chord, pointing to its left.
            Dim nx = -dy / L
            Dim ny = dx / L
            Dim cx = mx + nx * sag               ' arc centre
            Dim cy = my + ny * sag
            Dim radius = Math.Sqrt((a.X - cx) ^ 2 + (a.Y - cy) ^ 2)
            Dim start = Math.Atan2(a.Y - cy, a.X - cx)
            ' Roughly one piece per 5°. Example: theta = π gives 36 pieces.
            Dim segs = Math.Max(2, CInt(Math.Ceiling(Math.Abs(theta) / (Math.PI / 36.0))))
            For s As Integer = 1 To segs - 1
                Dim ang = start + theta * s / segs
                ' Points advance from start by theta, counterclockwise for a positive bulge. For a
                ' = (0,0), b = (2,0) and bulge 1, the arc passes through (1, -1).
                r.Add(New PointD(cx + radius * Math.Cos(ang), cy + radius * Math.Sin(ang)))
            Next
            r.Add(b)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Draws 3k + 1 control points as k cubic Beziers and falls back to the polyline drawer for any
    ''' other count.
    ''' </summary>
    Private Shared Sub DrawSplineObject(p As EdbPropertySet, w As Double, dash As Integer, col As Color, layerName As String, sink As IDrawSink)

        ' SPLINE = chain of cubic Bezier segments (3n + 1 control points).
        ' Each segment is drawn with 16 subdivisions; any other point count
        ' falls back to a polyline.

        Dim pts = EplanProject.PolylineVertices(p)
        If pts.Count < 2 Then Return
        ' Example: 7 points give two curves and 32 lines; 5 points fall back.
        If pts.Count >= 4 AndAlso (pts.Count - 1) Mod 3 = 0 Then
            For s As Integer = 0 To pts.Count - 4 Step 3
                Dim p0 = pts(s), p1 = pts(s + 1), p2 = pts(s + 2), p3 = pts(s + 3)
                Dim prev = p0
                For u As Integer = 1 To 16
                    Dim t = u / 16.0, m = 1 - t
                    ' This is the Bernstein form of the cubic; u = 16 lands exactly on p3.
                    Dim x = m * m * m * p0.X + 3 * m * m * t * p1.X + 3 * m * t * t * p2.X + t * t * t * p3.X
                    Dim y = m * m * m * p0.Y + 3 * m * m * t * p1.Y + 3 * m * t * t * p2.Y + t * t * t * p3.Y
                    sink.DrawLine(prev.X, prev.Y, x, y, w, dash, col, layerName)
                    prev = New PointD(x, y)
                Next
            Next
            Return
        End If
        ' The fallback re-reads the vertices, applies bulges and is not force-closed.
        DrawPolylineObject(p, w, dash, col, layerName, sink, False)
    End Sub

    Private Shared Sub DrawLineFromLeft(p As PointD, q As PointD, w As Double, dash As Integer, col As Color, layerName As String, sink As IDrawSink)
        ' Always draws from the leftmost point (the upper one for vertical
        ' lines) so dash patterns start from the same end.
        If (q.X < p.X - 0.000001) OrElse
           ((Math.Abs(q.X - p.X) <= 0.000001) AndAlso (q.Y > p.Y)) Then
            ' Swaps when q lies more than 1e-6 to the left, or at the same X but with a larger Y.
            Dim t = p : p = q : q = t
        End If
        sink.DrawLine(p.X, p.Y, q.X, q.Y, w, dash, col, layerName)
    End Sub

    ''' <summary>
    ''' Draws a circle, arc, ellipse or filled shape. Ellipses and filled shapes become polygons;
    ''' plain circles and arcs go to DrawCircle or DrawArc.
    ''' </summary>
    Private Shared Sub DrawCircleObject(p As EdbPropertySet, w As Double, dash As Integer, col As Color, layerName As String, sink As IDrawSink)

        Dim center = p.GetPointOrZero(60555)
        Dim rPoint = p.GetPointOrZero(60556)
        ' Property 60556 is read as a vector from the centre; its length gives the radius and its
        ' angle gives the rotation.
        Dim radius = Math.Sqrt(rPoint.X * rPoint.X + rPoint.Y * rPoint.Y)
        If radius = 0 Then Return
        Dim rotation = Math.Atan2(rPoint.Y, rPoint.X)
        Dim ratioXY = p.GetDouble(60557, 1)
        ' A missing or non-positive axis ratio falls back to 1, a true circle.
        If ratioXY <= 0 Then ratioXY = 1
        Dim hasStartEnd = p.Has(60553) OrElse p.Has(60554)
        Dim startA = p.GetDouble(60553, 0)
        Dim endA = p.GetDouble(60554, 0)
        If hasStartEnd Then
            Dim extent As Double = Math.Abs(endA - startA)
            ' A sweep that is nearly full or nearly zero is treated as a full circle.
            If extent >= 2 * Math.PI - 0.00001 OrElse extent < 0.000001 Then
                hasStartEnd = False : startA = 0 : endA = 0
            End If
        End If
        Dim filled = p.GetInt(60558, 0) = 1

        If Math.Abs(ratioXY - 1) > 0.000001 OrElse filled Then
            ' Elliptical or filled: render as a polygon.  Point count scales
            ' with the sweep so partial / elliptical arcs stay smooth.
            If Not hasStartEnd Then
                startA = 0
                endA = 2 * Math.PI
            End If
            ' Wraps the end angle so the sweep is positive; for example, start 3 and end 1 becomes
            ' end 1 + 2π.
            While endA <= startA
                endA += 2 * Math.PI
            End While
            ' Roughly one point per π/32, with at least 16. A full ellipse gives 64 segments; CInt
            ' rounds rather than truncates.
            Dim count As Integer = Math.Max(16, CInt((endA - startA) / (Math.PI / 32)))
            Dim cosR = Math.Cos(rotation), sinR = Math.Sin(rotation)
            ' The array holds count + 1 points, so a full sweep repeats its first point at the end
            ' and closes itself.
            Dim flat((count + 1) * 2 - 1) As Double
            For i = 0 To count
                Dim ang = startA + (endA - startA) * i / count
                Dim x = radius * Math.Cos(ang), y = radius * ratioXY * Math.Sin(ang)
                flat(2 * i) = center.X + x * cosR - y * sinR
                flat(2 * i + 1) = center.Y + x * sinR + y * cosR
            Next
            If filled Then sink.FillPolygon(flat, col, layerName)
            ' Patterned outlines go through DrawPatternAlong so the dash
            ' phase carries over from one polygon segment to the next.
            Dim pattern = LineStyles.Pattern(dash)
            ' The dash-aware path is used only for a non-empty, non-wavy pattern with positive
            ' total length; otherwise each polygon edge is sent with the raw dash code.
            If pattern IsNot Nothing AndAlso LineStyles.TypeOfCode(dash) <> 41 AndAlso pattern.Sum > 0.000001 Then
                DrawPatternAlong(flat, pattern, w, col, layerName, sink)
            Else
                For i = 0 To count - 1
                    sink.DrawLine(flat(2 * i), flat(2 * i + 1), flat(2 * i + 2), flat(2 * i + 3), w, dash, col, layerName)
                Next
            End If
        Else
            If hasStartEnd Then
                ' Arc angles are shifted by the rotation here, whereas the polygon path rotates
                ' the points instead.
                sink.DrawArc(center.X, center.Y, radius, startA + rotation, endA + rotation, w, dash, col, layerName)
            Else
                sink.DrawCircle(center.X, center.Y, radius, w, dash, col, layerName)
            End If
        End If
    End Sub

    ' Tracks the pattern phase across segments, so on adjacent segments
    ' the next dash picks up exactly where the last one ended (mid-dash,
    ' not at pattern restart).
    Private Shared Sub DrawPatternAlong(pts As Double(), pattern As Double(), w As Double,
                                        col As Color, layerName As String, sink As IDrawSink)
        ' Even pattern indices are drawn and odd ones are gaps; pattern must be non-empty.
        Dim patIdx = 0
        Dim patRemaining = pattern(0)
        ' pts holds flat x,y pairs; each consecutive pair of points forms one segment.
        For s = 0 To pts.Length \ 2 - 2
            Dim x0 = pts(2 * s), y0 = pts(2 * s + 1)
            Dim x1 = pts(2 * s + 2), y1 = pts(2 * s + 3)
            Dim segLen = Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0))
            If segLen < 0.0000001 Then Continue For
            Dim pos = 0.0
            Dim guard = 0
            ' guard caps each segment at 100000 steps, so an all-zero pattern still terminates.
            While pos < segLen AndAlso guard < 100000
                guard += 1
                ' A step consumes whichever is shorter: the rest of the current slot or the rest
                ' of the segment. The leftover slot length carries into the next segment.
                Dim portion = Math.Min(patRemaining, segLen - pos)
                If patIdx Mod 2 = 0 Then
                    Dim f0 = pos / segLen
                    ' Every dash is at least 0.05 long, so zero-length
                    ' slots still draw a visible pip.
                    Dim spanF = Math.Max(portion, 0.05)
                    Dim f1 = (pos + spanF) / segLen
                    ' When the slot is already exhausted on entry, a 0.05-long pip is drawn
                    ' instead, clipped to the segment end.
                    If patRemaining <= 0.000001 Then
                        f1 = Math.Min(1.0, f0 + 0.05 / segLen)
                    End If
                    ' Pieces are drawn solid, since the pattern is applied here, and their end is
                    ' clipped to the segment end.
                    sink.DrawLine(x0 + (x1 - x0) * f0, y0 + (y1 - y0) * f0, x0 + (x1 - x0) * Math.Min(f1, 1.0), y0 + (y1 - y0) * Math.Min(f1, 1.0), w, 0, col, layerName)
                End If
                pos += portion
                patRemaining -= portion
                If patRemaining <= 0.000001 Then
                    ' Example: pattern {2, 1} over two 1.5-long segments draws 0–1.5, then 0–0.5
                    ' on the second segment, followed by a 1-long gap.
                    patIdx = (patIdx + 1) Mod pattern.Length
                    patRemaining = pattern(patIdx)
                    ' After a pip, the index moves on immediately so the zero-length slot is not
                    ' drawn a second time.
                    If patRemaining <= 0.000001 AndAlso patIdx Mod 2 = 0 Then
                        ' Zero-length ON slot - add a small visible pip so
                        ' the dash type's identity survives.
                        Dim f0Pip = Math.Min(pos / segLen, 1.0)
                        Dim f1Pip = Math.Min((pos + 0.05) / segLen, 1.0)
                        sink.DrawLine(x0 + (x1 - x0) * f0Pip, y0 + (y1 - y0) * f0Pip, x0 + (x1 - x0) * f1Pip, y0 + (y1 - y0) * f1Pip, w, 0, col, layerName)
                        patIdx = (patIdx + 1) Mod pattern.Length
                        patRemaining = pattern(patIdx)
                    End If
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' Draws a view record: its first inner rectangle, its property texts shifted by the
    ''' rectangle's lower-left corner, and a placeholder when the view is outdated and has no image.
    ''' </summary>
    Private Sub DrawViewport(r As EdbRecord, sink As IDrawSink)

        ' Without an inner rectangle the offset stays (0, 0), and neither the frame nor the
        ' placeholder is drawn.
        Dim innerRect = r.SubObjects.FirstOrDefault(Function(so) so.Kind = T_RECT)
        Dim ox As Double = 0, oy As Double = 0
        If innerRect IsNot Nothing Then
            Dim ip1 = innerRect.GetPointOrZero(61651)
            Dim ip2 = innerRect.GetPointOrZero(61652)
            ox = Math.Min(ip1.X, ip2.X)
            oy = Math.Min(ip1.Y, ip2.Y)

            Dim layer = _project.Layer(innerRect.GetInt(60411, -1))
            ' The frame also requires the layer's property 61423 to be non-zero; a missing layer
            ' passes this test.
            If IsVisible(innerRect) AndAlso LayerVisible(layer) AndAlso
               (layer Is Nothing OrElse
                layer.GetInt(61423, 1) <> 0) Then
                DrawRectObject(
                   innerRect,
                   LineWidth(innerRect, layer),
                   LineType(innerRect, layer),
                   GraphicColorOf(innerRect, layer),
                   LayerNameOf(layer),
                   sink
               )
            End If
        End If

        ' All property-text sub-objects are collected and drawn together in a single call.
        Dim pt = r.SubObjects.Where(Function(so) so.Kind = T_PROPTEXT).ToList()
        If pt.Count > 0 Then
            ' Property texts are drawn through a sink offset by the
            ' viewport's origin.
            DrawSubObjects(r, pt, r, New OffsetSink(sink, ox, oy), False)
        End If

        ' An outdated view without a picture gets a placeholder text so the
        ' viewport isn't left blank.
        If innerRect IsNot Nothing AndAlso _sheet IsNot Nothing AndAlso
           ViewOutdated(r) AndAlso Not ViewHasPicture(r) Then
            ' The placeholder covers the rectangle's normalised bounds. The _sheet check comes
            ' first, so ViewHasPicture is never called without a sheet.
            Dim p1 = innerRect.GetPointOrZero(61651)
            Dim p2 = innerRect.GetPointOrZero(61652)
            DrawOutdatedText(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                             Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y), sink)
        End If
    End Sub

    ''' <summary>
    ''' Returns True at the first model part on the current sheet that references this view through
    ''' 60401 and whose 60009 block holds an image sub-object that itself has 60009.
    ''' </summary>
    Private Function ViewHasPicture(view As EdbRecord) As Boolean

        For Each m In _project.InstancesOf(_sheet)
            If m.TypeId <> T_MODELPART Then Continue For

            Dim pid = m.GetRef(60401)
            If pid.HasValue AndAlso Not pid.Value.IsNull AndAlso pid.Value.Id = view.Id Then
                Dim blk = m.GetRef(60009)
                If blk.HasValue AndAlso Not blk.Value.IsNull Then
                    ' A block reference that resolves to no record is skipped rather than treated
                    ' as a match.
                    Dim subject = _project.BlockRecord(blk.Value.Id)
                    If subject IsNot Nothing Then
                        If subject.SubObjects.Any(Function(so) so.Kind = T_IMAGE AndAlso so.Has(60009)) Then
                            Return True
                        End If
                    End If
                End If
            End If
        Next
        Return False
    End Function

End Class
End Namespace
