' Records snap points instead of drawing: a PageRenderer calls the IDrawSink methods on this
' object, and each call turns its shape into candidate points for the mouse. Lines and arcs give
' end points, circles and arcs give centres, and lines and outlined rectangles also give middles.
' Filled rectangles, polygons and unrotated images give only corners or vertices, and text gives
' nothing. Points only accumulate in the Points list across calls.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports GalriLia.Model

Namespace Render
''' <summary>IDrawSink that collects the snap points (end points, centres,
''' middles of line segments) for aligning the mouse.
''' </summary>
Public Class SnapCollector
  Implements IDrawSink

  ''' <summary>
  ''' Read on every Add, so each point keeps the MeasureFactor that was current when its shape was
  ''' drawn.
  ''' </summary>
  Private ReadOnly _renderer As PageRenderer
  Public ReadOnly Property Points As New List(Of SnapPoint)()

  Public Sub New(ByVal renderer As PageRenderer)
    _renderer = renderer
  End Sub

  Private Sub Add(ByVal x As Double, ByVal y As Double, ByVal kind As SnapKind)
    ' Non-finite coordinates are dropped so the list only holds usable positions.
    If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse Double.IsInfinity(x) OrElse Double.IsInfinity(y) Then Return
    Points.Add(New SnapPoint With {.X = x, .Y = y, .Kind = kind, .Factor = _renderer.MeasureFactor})
  End Sub

  Public Sub DrawLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawLine
    Add(x1, y1, SnapKind.EndPoint)
    Add(x2, y2, SnapKind.EndPoint)
    ' The middle is added only when |dx|+|dy| exceeds 0.5; for (0,0)-(0.3,0.1) the sum is 0.4, so
    ' only the two end points are kept.
    If Math.Abs(x2 - x1) + Math.Abs(y2 - y1) > 0.5 Then Add((x1 + x2) / 2, (y1 + y2) / 2, SnapKind.Middle)
  End Sub

  Public Sub DrawRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawRect
    Corners(x1, y1, x2, y2, True)
  End Sub

  ''' <summary>
  ''' Adds the four corners of the axis-aligned box, and the edge middles only when middles is True
  ''' (outlined rectangles, but not fills or images).
  ''' </summary>
  Private Sub Corners(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal middles As Boolean)
    Add(x1, y1, SnapKind.EndPoint)
    Add(x2, y1, SnapKind.EndPoint)
    Add(x2, y2, SnapKind.EndPoint)
    Add(x1, y2, SnapKind.EndPoint)
    If middles Then
      Add((x1 + x2) / 2, y1, SnapKind.Middle)
      Add((x1 + x2) / 2, y2, SnapKind.Middle)
      Add(x1, (y1 + y2) / 2, SnapKind.Middle)
      Add(x2, (y1 + y2) / 2, SnapKind.Middle)
    End If
  End Sub

  Public Sub DrawCircle(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawCircle
    Add(cx, cy, SnapKind.Centre)
  End Sub

  ''' <summary>
  ''' Text adds no snap points.
  ''' </summary>
  Public Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal heightMm As Double, ByVal angleDeg As Double, ByVal h As Render.HAlign, ByVal v As Render.VAlign, ByVal color As Color, ByVal layer As String, Optional ByVal style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
  End Sub

  Public Sub DrawImage(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal file As String, ByVal layer As String, Optional ByVal angleRad As Double = 0) Implements IDrawSink.DrawImage
    ' Only images with an angle below 1e-6 rad give corners, because Corners assumes an unrotated
    ' box.
    If Math.Abs(angleRad) < 0.000001R Then Corners(x1, y1, x2, y2, False)
  End Sub

  Public Sub FillRect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal color As Color, ByVal layer As String) Implements IDrawSink.FillRect
    Corners(x1, y1, x2, y2, False)
  End Sub

  Public Sub DrawArc(ByVal cx As Double, ByVal cy As Double, ByVal r As Double, ByVal startRad As Double, ByVal endRad As Double, ByVal widthMm As Double, ByVal dash As Integer, ByVal color As Color, ByVal layer As String) Implements IDrawSink.DrawArc
    Add(cx, cy, SnapKind.Centre)
    ' The end point lies on the circle at the given angle, e.g. centre (10,5), r=2, startRad=0
    ' gives (12,5).
    Add(cx + r * Math.Cos(startRad), cy + r * Math.Sin(startRad), SnapKind.EndPoint)
    Add(cx + r * Math.Cos(endRad), cy + r * Math.Sin(endRad), SnapKind.EndPoint)
  End Sub

  Public Sub FillPolygon(ByVal points() As Double, ByVal color As Color, ByVal layer As String) Implements IDrawSink.FillPolygon
    ' points holds flat x,y pairs; with Length 5, i takes 0 and 2, so the odd trailing value is
    ' ignored.
    For i = 0 To points.Length - 2 Step 2
      Add(points(i), points(i + 1), SnapKind.EndPoint)
    Next
  End Sub

End Class

End Namespace
