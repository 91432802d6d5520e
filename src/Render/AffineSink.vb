' Wraps another IDrawSink and forwards every primitive after passing its points through TX and TY.
' Where the matrix keeps a shape's kind, the same primitive goes on with its size and angles
' mapped. Otherwise the shape is rebuilt from simpler calls: rectangles become four DrawLine calls
' or one FillPolygon, and circles go through DrawArc, which under a non-similar matrix emits
' chords of about 5 degrees via DrawLine. These fallbacks call this class's own methods with
' source coordinates, so each point is transformed exactly once. Text stretch is handed on through
' the shared GdiSink.TextStretch value, which DrawText changes only around the inner call.
Namespace Render

    ''' Ein IDrawSink, der seine Eingabekoordinaten durch eine allgemeine affine
    ''' Transformation (Verschiebung, Skalierung, Scherung, Drehung, Spiegelung)
    ''' leitet, bevor sie an einen inneren Sink weitergereicht werden: das Bild
    ''' des Punktes (x, y) ist (ox + a*x + c*y, oy + b*x + d*y).
    Public Class AffineSink
        Implements IDrawSink

        ''' <summary>
        ''' Receives all output; every drawing method here ends in one or more calls on it.
        ''' </summary>
        Private ReadOnly _inner As IDrawSink
        ''' <summary>
        ''' (_a, _b) is where the unit x step lands and (_c, _d) is where the unit y step lands; for
        ''' a pure rotation by t they are (cos t, sin t) and (-sin t, cos t).
        ''' </summary>
        Private ReadOnly _a As Double
        Private ReadOnly _b As Double
        Private ReadOnly _c As Double
        Private ReadOnly _d As Double
        ''' <summary>
        ''' Translation added after the linear part, so the source origin maps to (_ox, _oy).
        ''' </summary>
        Private ReadOnly _ox As Double
        Private ReadOnly _oy As Double

        Public Sub New(ByVal inner As IDrawSink,
                       ByVal ox As Double, ByVal oy As Double,
                       ByVal a As Double, ByVal b As Double,
                       ByVal c As Double, ByVal d As Double)
            _inner = inner : _ox = ox : _oy = oy
            _a = a : _b = b : _c = c : _d = d
        End Sub

        Private Function TX(ByVal x As Double, ByVal y As Double) As Double
            Return _ox + _a * x + _c * y
        End Function

        Private Function TY(ByVal x As Double, ByVal y As Double) As Double
            Return _oy + _b * x + _d * y
        End Function

        ''' <summary>
        ''' Example: a scale with a=2, d=3 and b=c=0 uses the main diagonal, and a quarter turn with
        ''' a=0, b=1, c=-1, d=0 uses the other one; a 45 degree turn fills all four entries and
        ''' fails. The 1e-9 tolerance absorbs rounding from sin and cos.
        ''' </summary>
        Private ReadOnly Property KeepsBoxes() As Boolean
            Get
                ' Achsparallele Rechtecke bleiben achsparallel, wenn die Matrix
                ' nur auf der Haupt- oder nur auf der Nebendiagonale besetzt ist.
                Return Math.Abs(_b) < 1.0E-09 AndAlso Math.Abs(_c) < 1.0E-09 OrElse
                       Math.Abs(_a) < 1.0E-09 AndAlso Math.Abs(_d) < 1.0E-09
            End Get
        End Property

        ''' <summary>
        ''' Example: a=0, b=2, c=-2, d=0 gives lenA = lenC = 2 and a dot product of 0, so it is
        ''' similar with scale 2; a=2, d=1 gives lengths 2 and 1 and is not. Both tests are relative
        ''' to the lengths, so they hold at any scale.
        ''' </summary>
        Private ReadOnly Property Similar() As Boolean
            Get
                ' Aehnlichkeitsabbildung: beide Achsen gleich lang und senkrecht
                ' zueinander; nur dann bleiben Kreise Kreise.
                Dim lenA As Double = Math.Sqrt(_a * _a + _b * _b)
                Dim lenC As Double = Math.Sqrt(_c * _c + _d * _d)
                Return Math.Abs(lenA - lenC) <= 0.000001 * Math.Max(lenA, lenC) AndAlso
                       Math.Abs(_a * _c + _b * _d) <= 0.000001 * lenA * lenC
            End Get
        End Property

        ''' <summary>
        ''' Sign of the determinant: a=-1, d=1 gives -1 and counts as mirrored, while any pure
        ''' rotation gives a positive value.
        ''' </summary>
        Private ReadOnly Property Mirrored() As Boolean
            Get
                Return _a * _d - _b * _c < 0
            End Get
        End Property

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawLine
            ' Both endpoints are mapped, but width and dash pass unchanged, so strokes keep their
            ' thickness however the matrix scales.
            _inner.DrawLine(TX(x1, y1), TY(x1, y1), TX(x2, y2), TY(x2, y2), widthMm, dash, color, layer)
        End Sub

        Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawRect
            ' The inner DrawRect takes two corners of an axis-parallel box, which survives only
            ' when KeepsBoxes holds; the corners go on as mapped and may come out swapped.
            If KeepsBoxes Then
                _inner.DrawRect(TX(x1, y1), TY(x1, y1), TX(x2, y2), TY(x2, y2), widthMm, dash, color, layer)
            Else
                ' Each side is drawn in source coordinates and mapped by DrawLine, so a sheared or
                ' rotated rectangle still closes.
                DrawLine(x1, y1, x2, y1, widthMm, dash, color, layer)
                DrawLine(x2, y1, x2, y2, widthMm, dash, color, layer)
                DrawLine(x2, y2, x1, y2, widthMm, dash, color, layer)
                DrawLine(x1, y2, x1, y1, widthMm, dash, color, layer)
            End If
        End Sub

        Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawCircle
            ' The radius scales by the length of the mapped x axis, which equals the mapped y axis
            ' length when Similar holds.
            If Similar Then
                _inner.DrawCircle(TX(cx, cy), TY(cx, cy), r * Math.Sqrt(_a * _a + _b * _b), widthMm, dash, color, layer)
            Else
                ' A full turn from 0 to 2*Pi; DrawArc breaks it into 72 chords because the image
                ' is an ellipse.
                DrawArc(cx, cy, r, 0, 2 * Math.PI, widthMm, dash, color, layer)
            End If
        End Sub

        Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal heightMm As Double, ByVal angleDeg As Double, ByVal h As HAlign, ByVal v As VAlign, ByVal color As System.Drawing.Color, ByVal layer As String, Optional ByVal style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular) Implements IDrawSink.DrawText
            ' Schreibrichtung u und Hochrichtung v des Textes abbilden; ihr
            ' Laengenverhaeltnis ergibt die Textstreckung.
            Dim rad As Double = angleDeg * Math.PI / 180
            Dim cosA As Double = Math.Cos(rad)
            Dim sinA As Double = Math.Sin(rad)
            Dim uX As Double = _a * cosA + _c * sinA
            Dim uY As Double = _b * cosA + _d * sinA
            Dim vX As Double = -_a * sinA + _c * cosA
            Dim vY As Double = -_b * sinA + _d * cosA
            Dim lenU As Double = Math.Sqrt(uX * uX + uY * uY)
            Dim lenV As Double = Math.Sqrt(vX * vX + vY * vY)
            ' A direction that collapses to zero length leaves no usable text size, so nothing is
            ' drawn.
            If lenV <= 0 OrElse lenU <= 0 Then Exit Sub ' (Denorm.)
            ' Example: a=2, d=1, b=c=0 at angle 0 gives u=(2,0) and v=(0,1), so ratio 2: glyphs
            ' become twice as wide, while the height and the angle of 0 stay.
            Dim ratio As Double = lenU / lenV
            Dim prev As Double = GdiSink.TextStretch
            If Math.Abs(ratio - 1.0) > 0.000001 Then
                ' Multiplies any stretch an outer sink has already set; a non-positive prior value
                ' counts as 1.
                GdiSink.TextStretch = (If(prev > 0, prev, 1.0)) * ratio
            End If
            Try
                ' The height follows the mapped up direction and the angle follows the mapped
                ' writing direction, converted back to degrees.
                _inner.DrawText(TX(x, y), TY(x, y), text, heightMm * lenV,
                                Math.Atan2(uY, uX) * 180 / Math.PI, h, v, color, layer, style)
            Finally
                ' Restored in Finally, so an exception in the inner sink cannot leave the shared
                ' stretch changed for later text.
                GdiSink.TextStretch = prev
            End Try
        End Sub

        Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
            ' Only the first corner is mapped as a point; the far corner is derived from it by the
            ' column lengths below.
            Dim p1 As Double = TX(x1, y1)
            Dim p2 As Double = TY(x1, y1)
            Dim lenU As Double = Math.Sqrt(_a * _a + _b * _b)
            Dim lenV As Double = Math.Sqrt(_c * _c + _d * _d)
            If Mirrored Then lenV = -lenV
            ' Size scales by the column lengths, with the y extent reversed under a mirror, and
            ' the angle by the direction of the mapped x axis.
            _inner.DrawImage(p1, p2, p1 + lenU * (x2 - x1), p2 + lenV * (y2 - y1), file, layer, angleRad + Math.Atan2(_b, _a))
        End Sub

        Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillRect
            ' Same test as DrawRect; otherwise the four mapped corners go out as one polygon in
            ' x,y pair order.
            If KeepsBoxes Then
                _inner.FillRect(TX(x1, y1), TY(x1, y1), TX(x2, y2), TY(x2, y2), color, layer)
            Else
                _inner.FillPolygon(New Double() {TX(x1, y1), TY(x1, y1),
                                                 TX(x2, y1), TY(x2, y1),
                                                 TX(x2, y2), TY(x2, y2),
                                                 TX(x1, y2), TY(x1, y2)}, color, layer)
            End If
        End Sub

        Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal startRad As Double, ByVal endRad As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawArc
            If Similar Then
                ' Aehnlichkeiten bilden Bogen auf Bogen ab: Winkel um die Drehung
                ' verschieben, bei einer Spiegelung Richtung umkehren.
                Dim angle As Double = Math.Atan2(_b, _a)
                Dim scale As Double = Math.Sqrt(_a * _a + _b * _b)
                If Mirrored Then
                    ' A mirror reverses the direction: with a=-1, d=1 the angle is Pi and a point
                    ' at t lands at Pi - t, so the arc becomes Pi - endRad .. Pi - startRad.
                    _inner.DrawArc(TX(cx, cy), TY(cx, cy), r * scale, angle - endRad, angle - startRad, widthMm, dash, color, layer)
                Else
                    _inner.DrawArc(TX(cx, cy), TY(cx, cy), r * scale, startRad + angle, endRad + angle, widthMm, dash, color, layer)
                End If
            Else
                ' The sweep; zero or negative means the arc wraps past 2*Pi, so equal start and
                ' end draw a full circle.
                Dim cc As Double = endRad - startRad
                If cc <= 0 Then cc += 2 * Math.PI
                ' Example: a full circle gives 72 segments and a quarter arc 18; short arcs still
                ' get at least 8.
                Dim seg As Integer = Math.Max(8, CInt(Math.Ceiling(cc / (Math.PI / 36))))  ' ~5° steps
                Dim prevX As Double = cx + r * Math.Cos(startRad)
                Dim prevY As Double = cy + r * Math.Sin(startRad)
                For i = 1 To seg
                    Dim rad As Double = startRad + cc * i / seg
                    Dim curX As Double = cx + r * Math.Cos(rad)
                    Dim curY As Double = cy + r * Math.Sin(rad)
                    ' Chord endpoints are in source coordinates; DrawLine transforms them.
                    DrawLine(prevX, prevY, curX, curY, widthMm, dash, color, layer)
                    prevX = curX : prevY = curY
                Next
            End If
        End Sub

        Public Sub FillPolygon(ByVal points() As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillPolygon
            ' Points are flat x,y pairs, and each pair is mapped together because TX and TY both
            ' read x and y; an empty array is passed on empty.
            Dim pts(points.Length - 1) As Double
            For i = 0 To points.Length - 2 Step 2
                pts(i) = TX(points(i), points(i + 1))
                pts(i + 1) = TY(points(i), points(i + 1))
            Next
            _inner.FillPolygon(pts, color, layer)
        End Sub

    End Class

End Namespace
