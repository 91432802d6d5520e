' Holds a small value type used by the page renderer and two IDrawSink decorators that wrap
' another sink and pass each drawing call on to it. TextScaleSink changes only the height of text,
' and OffsetSink moves every coordinate by a fixed amount. Both are given the wrapped sink when
' they are built and never change it later. Because each decorator is itself an IDrawSink, one can
' wrap the other, and the order of wrapping does not change the output since each one alters
' different arguments.
Imports GalriLia.Edb
Imports GalriLia.Model
Imports GalriLia.Render

Namespace Render
Partial Public Class PageRenderer

    ''' <summary>
    ''' This is a Structure, so assigning it or storing it copies all of its fields. Changing a copy
    ''' read out of a list does not change the element stored in that list.
    ''' </summary>
    Private Structure ConnPoint
        Public X As Double
        Public Y As Double
        Public Dir As Integer
        Public Owner As Integer
        Public Index As Integer
        Public IsFunction As Boolean
    End Structure

End Class

' Text-scale sink: scales DrawText heightMm by factor.
' The rest of the primitives (line, rectangle, circle etc.) are passed through as-is.
Public Class TextScaleSink
    Implements IDrawSink
    Private ReadOnly _inner As IDrawSink
    ''' <summary>
    ''' Multiplies every text height that passes through. For example, a factor of 0.5 turns a 3.5
    ''' mm label into 1.75 mm. Zero and negative factors are not rejected and are passed on as they
    ''' are.
    ''' </summary>
    Private ReadOnly _f As Double
    ''' <summary>
    ''' Neither argument is checked. If inner is Nothing, the first draw call fails with a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New(inner As IDrawSink, factor As Double)
        _inner = inner : _f = factor
    End Sub
    Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawLine
        _inner.DrawLine(x1, y1, x2, y2, widthMm, dash, color, layer)
    End Sub
    Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawRect
        _inner.DrawRect(x1, y1, x2, y2, widthMm, dash, color, layer)
    End Sub
    Public Sub DrawCircle(cx As Double, cy As Double, r As Double, widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawCircle
        _inner.DrawCircle(cx, cy, r, widthMm, dash, color, layer)
    End Sub
    Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double,
                        h As HAlign, v As VAlign, color As Color, layer As String,
                        Optional style As FontStyle = FontStyle.Regular) _
        Implements IDrawSink.DrawText
        ' Only the height is scaled. The anchor point, angle and alignment stay the same, so the
        ' alignment decides which point of the text stays fixed as it grows or shrinks.
        _inner.DrawText(x, y, text, heightMm * _f, angleDeg, h, v, color, layer, style)
    End Sub
    Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double, file As String, layer As String, Optional angleRad As Double = 0) _
        Implements IDrawSink.DrawImage
        ' Image bounds are not scaled, so images keep their size when text is scaled.
        _inner.DrawImage(x1, y1, x2, y2, file, layer, angleRad)
    End Sub
    Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, color As Color, layer As String) _
        Implements IDrawSink.FillRect
        _inner.FillRect(x1, y1, x2, y2, color, layer)
    End Sub
    Public Sub DrawArc(cx As Double, cy As Double, r As Double, startRad As Double, endRad As Double,
                       widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawArc
        _inner.DrawArc(cx, cy, r, startRad, endRad, widthMm, dash, color, layer)
    End Sub
    Public Sub FillPolygon(points() As Double, color As Color, layer As String) _
        Implements IDrawSink.FillPolygon
        _inner.FillPolygon(points, color, layer)
    End Sub
End Class

' Offset sink: shifts all geometry by (dx,dy).
Public Class OffsetSink
    Implements IDrawSink
    Private ReadOnly _inner As IDrawSink
    ''' <summary>
    ''' The offsets are in the same units as the incoming coordinates and are added to every point,
    ''' corner and centre.
    ''' </summary>
    Private ReadOnly _dx, _dy As Double
    Public Sub New(inner As IDrawSink, dx As Double, dy As Double)
        _inner = inner : _dx = dx : _dy = dy
    End Sub
    Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawLine
        _inner.DrawLine(x1 + _dx, y1 + _dy, x2 + _dx, y2 + _dy, widthMm, dash, color, layer)
    End Sub
    Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawRect
        _inner.DrawRect(x1 + _dx, y1 + _dy, x2 + _dx, y2 + _dy, widthMm, dash, color, layer)
    End Sub
    Public Sub DrawCircle(cx As Double, cy As Double, r As Double, widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawCircle
        ' Radius, line width and arc angles are left unchanged because a translation does not
        ' alter sizes or directions. For example, centre (10,20) with dx=5 and dy=-2 becomes
        ' (15,18).
        _inner.DrawCircle(cx + _dx, cy + _dy, r, widthMm, dash, color, layer)
    End Sub
    Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double,
                        h As HAlign, v As VAlign, color As Color, layer As String,
                        Optional style As FontStyle = FontStyle.Regular) _
        Implements IDrawSink.DrawText
        _inner.DrawText(x + _dx, y + _dy, text, heightMm, angleDeg, h, v, color, layer, style)
    End Sub
    Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double, file As String, layer As String, Optional angleRad As Double = 0) _
        Implements IDrawSink.DrawImage
        ' Both corners are shifted by the same amount, so the image keeps its size, and angleRad
        ' is passed through unchanged.
        _inner.DrawImage(x1 + _dx, y1 + _dy, x2 + _dx, y2 + _dy, file, layer, angleRad)
    End Sub
    Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, color As Color, layer As String) _
        Implements IDrawSink.FillRect
        _inner.FillRect(x1 + _dx, y1 + _dy, x2 + _dx, y2 + _dy, color, layer)
    End Sub
    Public Sub DrawArc(cx As Double, cy As Double, r As Double, startRad As Double, endRad As Double,
                       widthMm As Double, dash As Integer, color As Color, layer As String) _
        Implements IDrawSink.DrawArc
        _inner.DrawArc(cx + _dx, cy + _dy, r, startRad, endRad, widthMm, dash, color, layer)
    End Sub
    Public Sub FillPolygon(points() As Double, color As Color, layer As String) _
        Implements IDrawSink.FillPolygon
        ' Builds a new array so the caller's points are never modified. An empty input gives an
        ' empty array, and the loop then does not run.
        Dim p(points.Length - 1) As Double
        ' Points are stored as x,y pairs, with x at even indexes and y at odd ones. For example,
        ' [0,0, 10,0, 10,5] with dx=2 and dy=3 becomes [2,3, 12,3, 12,8].
        For k = 0 To points.Length - 1 Step 2
            p(k) = points(k) + _dx
            ' Guards against an odd-length array. A trailing lone value is treated as an x and
            ' shifted by dx only, instead of reading past the end of the array.
            If k + 1 < points.Length Then p(k + 1) = points(k + 1) + _dy
        Next
        _inner.FillPolygon(p, color, layer)
    End Sub
End Class

End Namespace
