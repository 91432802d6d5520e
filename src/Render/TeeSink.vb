' Fans each drawing command out to two IDrawSink targets by forwarding it to both with its
' arguments unchanged and in the same order. TeeSink keeps no state beyond the two references
' fixed in the constructor, so each sink sees exactly the sequence of calls the caller made.
' Because TeeSink itself implements IDrawSink, one can be passed as a or b of another to reach
' three or more sinks, with calls still running left to right.
Namespace Render

    ''' Zwei Sinks hintereinander — alle Zeichenbefehle gehen mit identischen
    ''' Koordinaten an beide weiter.
    Public Class TeeSink
        Implements IDrawSink

        ''' <summary>
        ''' The first target, called ahead of _b in every method, so _a's output for a command is
        ''' complete before _b begins the same command.
        ''' </summary>
        Private ReadOnly _a As IDrawSink
        Private ReadOnly _b As IDrawSink

        ''' <summary>
        ''' Passing the same sink as a and b draws every command twice.
        ''' </summary>
        Public Sub New(ByVal a As IDrawSink, ByVal b As IDrawSink)
            ' Neither argument is checked here, so a Nothing sink only surfaces as a
            ' NullReferenceException at the first draw call.
            _a = a
            _b = b
        End Sub

        Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double,
                            ByVal x2 As Double, ByVal y2 As Double,
                            ByVal widthMm As Double, ByVal dash As Integer,
                            ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawLine
            ' _a is always called before _b; if _a throws, _b receives nothing.
            _a.DrawLine(x1, y1, x2, y2, widthMm, dash, color, layer)
            ' If _b throws, _a has already drawn the shape, so the two outputs can differ by this
            ' command.
            _b.DrawLine(x1, y1, x2, y2, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double,
                            ByVal x2 As Double, ByVal y2 As Double,
                            ByVal widthMm As Double, ByVal dash As Integer,
                            ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawRect
            _a.DrawRect(x1, y1, x2, y2, widthMm, dash, color, layer)
            _b.DrawRect(x1, y1, x2, y2, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double,
                              ByVal widthMm As Double, ByVal dash As Integer,
                              ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawCircle
            _a.DrawCircle(cx, cy, r, widthMm, dash, color, layer)
            _b.DrawCircle(cx, cy, r, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String,
                            ByVal heightMm As Double, ByVal angleDeg As Double,
                            ByVal h As HAlign, ByVal v As VAlign,
                            ByVal color As Color, ByVal layer As String,
                            Optional ByVal style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
            ' The style is passed explicitly, so each sink gets the caller's style, or Regular
            ' when the caller omitted it, and never falls back to a default of its own.
            _a.DrawText(x, y, text, heightMm, angleDeg, h, v, color, layer, style)
            _b.DrawText(x, y, text, heightMm, angleDeg, h, v, color, layer, style)
        End Sub

        Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
            ' The angle is forwarded explicitly too, so an omitted angle reaches both sinks as 0
            ' radians.
            _a.DrawImage(x1, y1, x2, y2, file, layer, angleRad)
            _b.DrawImage(x1, y1, x2, y2, file, layer, angleRad)
        End Sub

        Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                            ByVal color As Color, ByVal layer As String) Implements IDrawSink.FillRect
            _a.FillRect(x1, y1, x2, y2, color, layer)
            _b.FillRect(x1, y1, x2, y2, color, layer)
        End Sub

        Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double,
                           ByVal startRad As Double, ByVal endRad As Double,
                           ByVal widthMm As Double, ByVal dash As Integer,
                           ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawArc
            ' Start and end angles are passed through in radians with no normalization, so both
            ' sinks interpret the same range.
            _a.DrawArc(cx, cy, r, startRad, endRad, widthMm, dash, color, layer)
            _b.DrawArc(cx, cy, r, startRad, endRad, widthMm, dash, color, layer)
        End Sub

        Public Sub FillPolygon(ByVal points() As Double, ByVal color As Color, ByVal layer As String) Implements IDrawSink.FillPolygon
            ' Both receive the same array instance, not a copy, so a change made by _a is seen by
            ' _b.
            _a.FillPolygon(points, color, layer)
            _b.FillPolygon(points, color, layer)
        End Sub
    End Class

End Namespace
