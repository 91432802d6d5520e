' Wraps another IDrawSink and moves each x and y coordinate separately from an old box to a new
' one, through MX and MY. These pick between the edge-keeping Map1 and the proportional MapLinear.
' In y, the non-linear path runs through MapY, which can carry the box's scale to points outside
' it. Radius, text height and line width pass unchanged, so content is moved rather than resized.
' Arcs are rebuilt from three mapped points, because the axis-wise mapping can change their centre
' and radius.
Namespace Render

    ''' Ein IDrawSink, der die Box ox1/oy1 .. ox2/oy2 auf die Box nx1/ny1 .. nx2/ny2
    ''' streckt. Ohne linear behalten Punkte ihren Abstand zur naeheren Kante
    ''' (der Inhalt wird verschoben, nicht verzerrt); mit linear wird gleichmaessig
    ''' skaliert. scaleOutside skaliert in Y auch Punkte ausserhalb der Box linear.
    Public Class StretchSink
        Implements IDrawSink

        Private ReadOnly _inner As IDrawSink
        ''' <summary>
        ''' Old box. When an upper edge is not at least 1e-6 above its lower edge, that axis is only
        ''' shifted by the move of the lower edge.
        ''' </summary>
        Private ReadOnly _ox1 As Double
        Private ReadOnly _oy1 As Double
        Private ReadOnly _ox2 As Double
        Private ReadOnly _oy2 As Double
        ''' <summary>
        ''' Target box, with corners in the same order as the old one.
        ''' </summary>
        Private ReadOnly _nx1 As Double
        Private ReadOnly _ny1 As Double
        Private ReadOnly _nx2 As Double
        Private ReadOnly _ny2 As Double
        Private ReadOnly _linear As Boolean
        Private ReadOnly _scaleOutside As Boolean

        Public Sub New(ByVal inner As IDrawSink,
                       ByVal ox1 As Double, ByVal oy1 As Double, ByVal ox2 As Double, ByVal oy2 As Double,
                       ByVal nx1 As Double, ByVal ny1 As Double, ByVal nx2 As Double, ByVal ny2 As Double,
                       Optional ByVal linear As Boolean = False,
                       Optional ByVal scaleOutside As Boolean = False)
            _inner = inner
            _ox1 = ox1 : _oy1 = oy1 : _ox2 = ox2 : _oy2 = oy2
            _nx1 = nx1 : _ny1 = ny1 : _nx2 = nx2 : _ny2 = ny2
            _linear = linear
            _scaleOutside = scaleOutside
        End Sub

        Private Function MapY(ByVal v As Double) As Double
            ' Applies only with scaleOutside and a non-empty old y range; points inside still use
            ' Map1. Example: old 0..10 and new 0..20 give factor 2, so v=-3 maps to -6 and v=12 to
            ' 24, where Map1 would give -3 and 22.
            If _scaleOutside AndAlso _oy2 - _oy1 > 0.000001 Then
                Dim f As Double = (_ny2 - _ny1) / (_oy2 - _oy1)
                If v < _oy1 Then Return _ny1 + (v - _oy1) * f
                If v > _oy2 Then Return _ny2 + (v - _oy2) * f
            End If
            Return Map1(v, _oy1, _oy2, _ny1, _ny2)
        End Function

        ' Punkte vor der Mitte folgen der unteren, Punkte dahinter der oberen Kante.
        Private Shared Function Map1(ByVal v As Double, ByVal lo As Double, ByVal hi As Double,
                                     ByVal nlo As Double, ByVal nhi As Double) As Double
            ' A degenerate or reversed range is a pure shift by the lower edge's move.
            If hi - lo < 0.000001 Then Return v + (nlo - lo)
            ' Example: with old 0..10 and new 0..20 the midpoint is 5, so v=2 maps to 2, v=8 to
            ' 18, v=5 to 10 and v=12 to 22; each point keeps its distance to the nearer edge.
            Dim mid As Double = (lo + hi) / 2
            ' The exact middle goes to the new middle, so content centred in the box stays
            ' centred.
            If Math.Abs(v - mid) < 0.000001 Then Return (nlo + nhi) / 2
            Return If(v < mid, nlo + (v - lo), nhi - (hi - v))
        End Function

        Private Shared Function MapLinear(ByVal v As Double, ByVal lo As Double, ByVal hi As Double,
                                          ByVal nlo As Double, ByVal nhi As Double) As Double
            If hi - lo < 0.000001 Then Return v + (nlo - lo)
            ' Example with the same boxes: v=2 maps to 4 and v=12 maps to 24.
            Return nlo + (v - lo) * (nhi - nlo) / (hi - lo)
        End Function

        Private Function MX(ByVal x As Double) As Double
            ' Linear mode scales the whole axis; otherwise content near each edge travels with
            ' that edge.
            If _linear Then Return MapLinear(x, _ox1, _ox2, _nx1, _nx2)
            Return Map1(x, _ox1, _ox2, _nx1, _nx2)
        End Function

        Private Function MY(ByVal y As Double) As Double
            ' The y axis also honours scaleOutside, but only outside linear mode.
            If _linear Then Return MapLinear(y, _oy1, _oy2, _ny1, _ny2)
            Return MapY(y)
        End Function

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawLine
            _inner.DrawLine(MX(x1), MY(y1), MX(x2), MY(y2), widthMm, dash, color, layer)
        End Sub

        Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawRect
            _inner.DrawRect(MX(x1), MY(y1), MX(x2), MY(y2), widthMm, dash, color, layer)
        End Sub

        Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawCircle
            ' Only the centre is mapped; the radius is kept, so circles stay circles.
            _inner.DrawCircle(MX(cx), MY(cy), r, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal heightMm As Double, ByVal angleDeg As Double, ByVal h As HAlign, ByVal v As VAlign, ByVal color As System.Drawing.Color, ByVal layer As String, Optional ByVal style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular) Implements IDrawSink.DrawText
            ' Only the anchor point moves; size and angle are kept.
            _inner.DrawText(MX(x), MY(y), text, heightMm, angleDeg, h, v, color, layer, style)
        End Sub

        Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
            ' Both corners are mapped independently, so under Map1 an image inside the box may be
            ' shifted rather than resized.
            _inner.DrawImage(MX(x1), MY(y1), MX(x2), MY(y2), file, layer, angleRad)
        End Sub

        Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillRect
            _inner.FillRect(MX(x1), MY(y1), MX(x2), MY(y2), color, layer)
        End Sub

        Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal startRad As Double, ByVal endRad As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawArc
            ' Start-, Mittel- und Endpunkt abbilden und den Kreis durch die drei
            ' Punkte neu bestimmen.
            Dim endA As Double = endRad
            ' Lifts the end above the start so the sweep runs counterclockwise; equal start and
            ' end become a full turn.
            Do While endA <= startRad
                endA += 2 * Math.PI
            Loop
            ' Middle of the sweep, a point that certainly lies on the arc between its ends.
            Dim midA As Double = (startRad + endA) / 2
            ' For a full turn the end point equals the start, so a quarter-turn point is used instead.
            Dim full As Boolean = Math.Abs(endA - startRad - 2 * Math.PI) < 0.000000001
            ' All three points are taken on the source circle and then mapped; the circle through
            ' their images is solved below.
            Dim x1 As Double = MX(cx + r * Math.Cos(startRad))
            Dim y1 As Double = MY(cy + r * Math.Sin(startRad))
            Dim x2 As Double = MX(cx + r * Math.Cos(midA))
            Dim y2 As Double = MY(cy + r * Math.Sin(midA))
            Dim x3 As Double = MX(cx + r * Math.Cos(If(full, startRad + Math.PI / 2, endA)))
            Dim y3 As Double = MY(cy + r * Math.Sin(If(full, startRad + Math.PI / 2, endA)))
            ' Twice the signed area of the triangle of mapped points; near zero means the points
            ' are collinear.
            Dim den As Double = 2 * (x1 * (y2 - y3) + x2 * (y3 - y1) + x3 * (y1 - y2))
            If Math.Abs(den) < 0.000000001 Then
                ' Die drei Punkte liegen auf einer Geraden.
                _inner.DrawLine(x1, y1, x3, y3, widthMm, dash, color, layer)
                Return
            End If
            ' Circumcentre of the three mapped points; the radius is its distance to the first
            ' point.
            Dim ux As Double = ((x1 * x1 + y1 * y1) * (y2 - y3) + (x2 * x2 + y2 * y2) * (y3 - y1) + (x3 * x3 + y3 * y3) * (y1 - y2)) / den
            Dim uy As Double = ((x1 * x1 + y1 * y1) * (x3 - x2) + (x2 * x2 + y2 * y2) * (x1 - x3) + (x3 * x3 + y3 * y3) * (x2 - x1)) / den
            Dim rr As Double = Math.Sqrt(Math.Pow(x1 - ux, 2) + Math.Pow(y1 - uy, 2))
            If full Then
                ' A full turn becomes the circle through the start point, the middle point and the
                ' quarter-turn point.
                _inner.DrawCircle(ux, uy, rr, widthMm, dash, color, layer)
                Return
            End If
            ' Angles of the three mapped points around the new centre.
            Dim a1 As Double = Math.Atan2(y1 - uy, x1 - ux)
            Dim a2 As Double = Math.Atan2(y2 - uy, x2 - ux)
            Dim a3 As Double = Math.Atan2(y3 - uy, x3 - ux)
            ' If the mapped middle lies on the counterclockwise path from start to end, that path
            ' is drawn. Example: a1=0, a2=Pi/4, a3=Pi/2 gives Pi/4 <= Pi/2 and an arc from 0 to
            ' Pi/2.
            If Ccw(a1, a2) <= Ccw(a1, a3) Then
                _inner.DrawArc(ux, uy, rr, a1, a1 + Ccw(a1, a3), widthMm, dash, color, layer)
                Return
            End If
            ' Otherwise the arc runs counterclockwise from the end back to the start. Example:
            ' a1=0, a3=Pi/2, a2=Pi draws from Pi/2 over 3*Pi/2 to 2*Pi, passing Pi.
            _inner.DrawArc(ux, uy, rr, a3, a3 + Ccw(a3, a1), widthMm, dash, color, layer)
        End Sub

        ' Winkelabstand von a nach b gegen den Uhrzeigersinn, 0 .. 2*Pi.
        Private Shared Function Ccw(ByVal a As Double, ByVal b As Double) As Double
            ' VB Mod on doubles keeps the sign of b - a, so a negative result is lifted by 2*Pi;
            ' a=1, b=0.5 gives 2*Pi - 0.5.
            Dim d As Double = (b - a) Mod (2 * Math.PI)
            If d < 0 Then d += 2 * Math.PI
            Return d
        End Function

        Public Sub FillPolygon(ByVal points() As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillPolygon
            Dim pts(points.Length - 1) As Double
            ' X and y entries are mapped separately by position in each pair, since MX and MY each
            ' depend on one axis only.
            For i = 0 To points.Length - 2 Step 2
                pts(i) = MX(points(i))
                pts(i + 1) = MY(points(i + 1))
            Next
            _inner.FillPolygon(pts, color, layer)
        End Sub

    End Class

End Namespace
