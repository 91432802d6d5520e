' Multiplies every coordinate and length by one factor before passing calls to another IDrawSink.
' Angles pass unchanged because uniform scaling keeps them. Line widths and dash lengths stay as
' given unless the constructor flags ask for scaling. Every stroked call routes its width through
' W and its dash through D to apply those flags.
Namespace Render

    ''' Umskalieren von z.B. mm nach px, indem alle Laengen (Koordinaten, Radius,
    ''' Buchstabengroesse) mit einem gleichen Faktor multipliziert werden.
    Public Class ScaledSink
        Implements IDrawSink

        Private ReadOnly _inner As IDrawSink
        ''' <summary>
        ''' The single factor applied to coordinates, radii, text heights and, when enabled, widths
        ''' and dash lengths.
        ''' </summary>
        Private ReadOnly _f As Double
        Private ReadOnly _scaleDashes As Boolean
        Private ReadOnly _scaleWidths As Boolean

        ''' scaleDashes skaliert die Laenge im Strichmuster-Code mit, scaleWidths
        ''' die Linienbreiten.
        Public Sub New(ByVal inner As IDrawSink, ByVal factor As Double,
                       Optional ByVal scaleDashes As Boolean = False,
                       Optional ByVal scaleWidths As Boolean = False)
            _inner = inner : _f = factor : _scaleDashes = scaleDashes : _scaleWidths = scaleWidths
        End Sub

        Private Function W(ByVal widthMm As Double) As Double
            ' Only positive widths are scaled; zero or negative widths pass through as given.
            ' Example: factor 4 turns 0.5 into 2.
            Return If(_scaleWidths AndAlso widthMm > 0, widthMm * _f, widthMm)
        End Function

        Private Function D(ByVal dash As Integer) As Integer
            ' Dash codes below 100, solid styles, and any code when the flag is off come back
            ' untouched.
            If Not _scaleDashes OrElse dash < 100 OrElse LineStyles.IsSolid(dash) Then Return dash
            Dim len As Double = LineStyles.LengthOf(dash)
            ' A pattern without a positive length has nothing to scale.
            If len <= 0 Then Return dash
            ' Keeps the line type and re-encodes it with the scaled length; with factor 2, a
            ' pattern length of 3 becomes 6.
            Return LineStyles.Encode(LineStyles.TypeOfCode(dash), len * _f)
        End Function

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawLine
            _inner.DrawLine(x1 * _f, y1 * _f, x2 * _f, y2 * _f, W(widthMm), D(dash), color, layer)
        End Sub

        Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawRect
            _inner.DrawRect(x1 * _f, y1 * _f, x2 * _f, y2 * _f, W(widthMm), D(dash), color, layer)
        End Sub

        Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawCircle
            _inner.DrawCircle(cx * _f, cy * _f, r * _f, W(widthMm), D(dash), color, layer)
        End Sub

        Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal heightMm As Double, ByVal angleDeg As Double, ByVal h As HAlign, ByVal v As VAlign, ByVal color As Color, ByVal layer As String, Optional ByVal style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
            ' The text height scales with the factor, but the angle does not.
            _inner.DrawText(x * _f, y * _f, text, heightMm * _f, angleDeg, h, v, color, layer, style)
        End Sub

        Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
            ' Image and fill calls carry no width or dash, so only their corners scale.
            _inner.DrawImage(x1 * _f, y1 * _f, x2 * _f, y2 * _f, file, layer, angleRad)
        End Sub

        Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal color As Color, ByVal layer As String) Implements IDrawSink.FillRect
            _inner.FillRect(x1 * _f, y1 * _f, x2 * _f, y2 * _f, color, layer)
        End Sub

        Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal startRad As Double, ByVal endRad As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawArc
            _inner.DrawArc(cx * _f, cy * _f, r * _f, startRad, endRad, W(widthMm), D(dash), color, layer)
        End Sub

        Public Sub FillPolygon(ByVal points() As Double, ByVal color As Color, ByVal layer As String) Implements IDrawSink.FillPolygon
            Dim pts(points.Length - 1) As Double
            ' Every element is scaled alike, x and y, so pair order does not matter here and
            ' arrays of any length are handled.
            For i = 0 To points.Length - 1
                pts(i) = points(i) * _f
            Next
            _inner.FillPolygon(pts, color, layer)
        End Sub
    End Class

End Namespace
