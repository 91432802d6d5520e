' Wraps another IDrawSink with a fixed quarter turn plus a uniform scale about (ox, oy). Every
' point goes through TX and TY. Radii and text heights are multiplied by the scale, and text, arc
' and image angles gain a quarter turn. A quarter turn keeps boxes axis-parallel and circles
' round, so each primitive is forwarded as the same primitive with no fallback to simpler calls.
Namespace Render

    ''' Dreht das Gezeichnete um 90 Grad um den Ursprung (ox, oy) und skaliert
    ''' es mit s:
    '''   x' = ox - s*y, y' = oy + s*x.
    Public Class QuarterTurnSink
        Implements IDrawSink

        Private ReadOnly _inner As IDrawSink
        Private ReadOnly _ox As Double
        Private ReadOnly _oy As Double
        Private ReadOnly _s As Double

        Public Sub New(ByVal inner As IDrawSink, ByVal ox As Double, ByVal oy As Double, ByVal scale As Double)
            _inner = inner : _ox = ox : _oy = oy : _s = scale
        End Sub

        ''' <summary>
        ''' Example with ox=oy=0 and s=1: (1,0) maps to (0,1) and (0,1) maps to (-1,0), a +90 degree
        ''' turn of the coordinate frame.
        ''' </summary>
        Private Function TX(ByVal x As Double, ByVal y As Double) As Double
            Return _ox - _s * y
        End Function

        Private Function TY(ByVal x As Double, ByVal y As Double) As Double
            Return _oy + _s * x
        End Function

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawLine
            _inner.DrawLine(TX(x1, y1), TY(x1, y1), TX(x2, y2), TY(x2, y2), widthMm, dash, color, layer)
        End Sub

        ''' <summary>
        ''' Both corners are mapped; the box stays axis-parallel under the turn, but its corners are
        ''' not reordered.
        ''' </summary>
        Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawRect
            _inner.DrawRect(TX(x1, y1), TY(x1, y1), TX(x2, y2), TY(x2, y2), widthMm, dash, color, layer)
        End Sub

        Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawCircle
            ' Only the centre moves and the radius scales; width and dash stay unscaled.
            _inner.DrawCircle(TX(cx, cy), TY(cx, cy), r * _s, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal heightMm As Double, ByVal angleDeg As Double, ByVal h As HAlign, ByVal v As VAlign, ByVal color As System.Drawing.Color, ByVal layer As String, Optional ByVal style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular) Implements IDrawSink.DrawText
            ' Adding 90 degrees matches the +90 degree turn that TX and TY apply to every
            ' direction.
            _inner.DrawText(TX(x, y), TY(x, y), text, heightMm * _s, angleDeg + 90, h, v, color, layer, style)
        End Sub

        Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
            ' Eckpunkt abbilden, Groesse skalieren und die Vierteldrehung an den
            ' Bildwinkel weitergeben.
            Dim p1 As Double = TX(x1, y1)
            Dim p2 As Double = TY(x1, y1)
            ' The extents are scaled but not swapped; the quarter turn reaches the inner sink only
            ' through the angle.
            _inner.DrawImage(p1, p2, p1 + _s * (x2 - x1), p2 + _s * (y2 - y1), file, layer, angleRad + Math.PI / 2)
        End Sub

        Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillRect
            _inner.FillRect(TX(x1, y1), TY(x1, y1), TX(x2, y2), TY(x2, y2), color, layer)
        End Sub

        ''' <summary>
        ''' No start/end swap is needed, because a rotation keeps the sweep direction.
        ''' </summary>
        Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal startRad As Double, ByVal endRad As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.DrawArc
            ' Mittelpunkt abbilden, Radius skalieren, Winkel um 90 Grad verschieben.
            _inner.DrawArc(TX(cx, cy), TY(cx, cy), r * _s, startRad + Math.PI / 2, endRad + Math.PI / 2, widthMm, dash, color, layer)
        End Sub

        Public Sub FillPolygon(ByVal points() As Double, ByVal color As System.Drawing.Color, ByVal layer As String) Implements IDrawSink.FillPolygon
            ' Points are flat x,y pairs; each output pair needs both inputs, since x' depends on y
            ' and y' depends on x.
            Dim pts(points.Length - 1) As Double
            For i = 0 To points.Length - 2 Step 2
                pts(i) = TX(points(i), points(i + 1))
                pts(i + 1) = TY(points(i), points(i + 1))
            Next
            _inner.FillPolygon(pts, color, layer)
        End Sub

    End Class

End Namespace
