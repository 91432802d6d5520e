' Works out a page's plot-frame rectangle from the line, rectangle and polyline instances of the
' sheet's frame, and checks that extent against a fixed table of page sizes. Also holds a drawing
' sink that writes a trace line for each draw call and then passes the call on unchanged to
' another sink. The remaining nested classes are plain field holders for the other parts of
' PageRenderer: report areas with a tolerant containment test, wire segments, connection ends and
' placed text.
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

    Partial Public Class PageRenderer

        ' Reset the per-sheet model-bounds cache.
        Public Sub ClearCache()
            _bounds.Clear()
        End Sub

        ' Model-space plot-frame area for a page: the drawn extent of the frame's lines. When that
        ' extent matches a standard DIN page, the page rectangle is returned if standardToo is set,
        ' Nothing otherwise. Nothing when the sheet draws no frame.
        Private Function FrameArea(pageSheet As Sheet, standardToo As Boolean, Optional asImage As Boolean = False) As RectangleF?
            If pageSheet.Kind <> SheetKind.Page OrElse Not Options.DrawPlotFrame Then Return Nothing
            Dim frame = _project.FrameFor(pageSheet)
            If frame Is Nothing Then Return Nothing
            ' These four grow to the stroke-padded extent; starting at the opposite extremes means
            ' the first shape sets them directly, and if no shape gives bounds they stay inverted.
            Dim left As Double = Double.MaxValue, bottom As Double = Double.MaxValue, right As Double = Double.MinValue, top As Double = Double.MinValue
            ' Same extent without the stroke padding, and only the image check further down reads
            ' it.
            Dim sd As Double = Double.MaxValue, sb As Double = Double.MaxValue, sr As Double = Double.MinValue, st As Double = Double.MinValue
            For Each rec In _project.InstancesOf(frame)
                If rec.TypeId = T_LINE OrElse rec.TypeId = T_RECT OrElse rec.TypeId = T_POLYLINE Then
                    Dim bb = ObjectBounds(rec)
                    If Not bb.HasValue Then Continue For
                    sd = Math.Min(sd, bb.Value.Left)
                    sb = Math.Min(sb, bb.Value.Top)
                    sr = Math.Max(sr, bb.Value.Right)
                    st = Math.Max(st, bb.Value.Bottom)
                    ' Half the stroke width from LineWidth pads each box outward, so a 0.5 mm line
                    ' whose box reaches x 297 gives right = 297.25.
                    Dim gw As Double = LineWidth(rec, _project.Layer(rec.GetInt(60411, -1))) / 2
                    left = Math.Min(left, bb.Value.Left - gw)
                    bottom = Math.Min(bottom, bb.Value.Top - gw)
                    right = Math.Max(right, bb.Value.Right + gw)
                    top = Math.Max(top, bb.Value.Bottom + gw)
                End If
            Next
            ' Also returns Nothing when no shape matched or ObjectBounds gave no box, because
            ' right stays at Double.MinValue below left at Double.MaxValue.
            If right <= left OrElse top <= bottom Then Return Nothing
            ' a frame size stored in the user fields replaces the drawn extent when the two disagree
            Dim hw, hh As Double
            If Double.TryParse(frame.Record.GetUser(12033, 0), System.Globalization.NumberStyles.Float,
                               System.Globalization.CultureInfo.InvariantCulture, hw) AndAlso
               Double.TryParse(frame.Record.GetUser(12034, 0), System.Globalization.NumberStyles.Float,
                               System.Globalization.CultureInfo.InvariantCulture, hh) AndAlso
               hw > 0 AndAlso hh > 0 Then
                ' A stored size of 420 x 297 against a drawn right of 297.25 differs by more than
                ' 1.5, so the rectangle becomes 0,0 to 420,297. The unpadded sd..st values are
                ' left as drawn.
                If Math.Abs(hw - right) > 1.5 OrElse Math.Abs(hh - top) > 1.5 Then
                    left = 0 : bottom = 0 : right = hw : top = hh
                End If
            End If
            ' Width and height pairs checked in order, and the first one within 1.5 on both axes
            ' wins.
            Dim pages As SizeF() = {New SizeF(297, 210), New SizeF(210, 297), New SizeF(420, 297), New SizeF(297, 420), New SizeF(594, 420), New SizeF(841, 594)}
            For Each wh In pages
                ' For images, a size is only a candidate when the unpadded drawn extent does not
                ' pass it by more than 0.01. Otherwise every size is tried.
                If Not asImage OrElse (Not (sr > wh.Width + 0.01) AndAlso Not (st > wh.Height + 0.01)) Then
                    ' Compares only the right and top edges, on the assumption that the frame
                    ' starts at the origin. For example, 297.25 x 210.25 is within 1.5 of 297 x
                    ' 210.
                    If Math.Abs(right - wh.Width) < 1.5 AndAlso Math.Abs(top - wh.Height) < 1.5 Then
                        If standardToo Then Return New RectangleF(0, 0, wh.Width, wh.Height)
                        Return Nothing
                    End If
                End If
            Next
            ' report where the model actually reaches
            Return RectangleF.FromLTRB(CSng(left), CSng(bottom), CSng(right), CSng(top))
        End Function


        ''' <summary>
        ''' Wraps another IDrawSink: each call writes one formatted TraceLine first and then
        ''' forwards every argument to the inner sink unchanged, so tracing never alters what gets
        ''' drawn.
        ''' </summary>
        Private NotInheritable Class TraceSink
            Implements IDrawSink

            Private ReadOnly _inner As IDrawSink

            Public Sub New(inner As IDrawSink)
                _inner = inner
            End Sub

            ''' <summary>
            ''' Writes only red, green and blue as two hex digits each and leaves alpha out, so
            ''' opaque red becomes #FF0000.
            ''' </summary>
            Private Shared Function HexColor(col As Color) As String
                Return $"#{col.R:X2}{col.G:X2}{col.B:X2}"
            End Function

            Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, clr As Color, layer As String) Implements IDrawSink.DrawLine
                TraceLine("  line ({0:0.###}, {1:0.###}) - ({2:0.###}, {3:0.###}) w {4} dash {5} {6} {7}", New Object() {x1, y1, x2, y2, widthMm, dash, HexColor(clr), layer})
                _inner.DrawLine(x1, y1, x2, y2, widthMm, dash, clr, layer)
            End Sub

            Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double, dash As Integer, clr As Color, layer As String) Implements IDrawSink.DrawRect
                TraceLine("  rect ({0:0.###}, {1:0.###}) - ({2:0.###}, {3:0.###}) w {4} dash {5} {6} {7}", New Object() {x1, y1, x2, y2, widthMm, dash, HexColor(clr), layer})
                _inner.DrawRect(x1, y1, x2, y2, widthMm, dash, clr, layer)
            End Sub

            Public Sub DrawCircle(cx As Double, cy As Double, r As Double, widthMm As Double, dash As Integer, clr As Color, layer As String) Implements IDrawSink.DrawCircle
                ' The trace text for circles leaves out the dash value, but the inner sink still
                ' receives it.
                TraceLine("  circle ({0:0.###}, {1:0.###}) r {2:0.###} w {3} {4} {5}", New Object() {cx, cy, r, widthMm, HexColor(clr), layer})
                _inner.DrawCircle(cx, cy, r, widthMm, dash, clr, layer)
            End Sub

            Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double, h As HAlign, v As VAlign, clr As Color, layer As String, Optional style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
                TraceLine("  text ({0:0.###}, {1:0.###}) ""{2}"" h {3:0.###} angle {4:0.#} {5}/{6} {7} {8}", New Object() {x, y, text, heightMm, angleDeg, h, v, HexColor(clr), layer})
                _inner.DrawText(x, y, text, heightMm, angleDeg, h, v, clr, layer, style)
            End Sub

            Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double, file As String, layer As String, Optional angleRad As Double = 0) Implements IDrawSink.DrawImage
                ' Only the coordinates and the file name are traced, while layer and angle are
                ' still passed on.
                TraceLine("  image ({0:0.###}, {1:0.###}) - ({2:0.###}, {3:0.###}) {4}", New Object() {x1, y1, x2, y2, file})
                _inner.DrawImage(x1, y1, x2, y2, file, layer, angleRad)
            End Sub

            Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, clr As Color, layer As String) Implements IDrawSink.FillRect
                TraceLine("  fill ({0:0.###}, {1:0.###}) - ({2:0.###}, {3:0.###}) {4} {5}", New Object() {x1, y1, x2, y2, HexColor(clr), layer})
                _inner.FillRect(x1, y1, x2, y2, clr, layer)
            End Sub

            Public Sub DrawArc(cx As Double, cy As Double, r As Double, startRad As Double, endRad As Double, widthMm As Double, dash As Integer, clr As Color, layer As String) Implements IDrawSink.DrawArc
                ' Converts radians to degrees only for the log, so pi/2 shows as 90. The inner
                ' sink still gets radians.
                TraceLine("  arc ({0:0.###}, {1:0.###}) r {2:0.###} {3:0.#} .. {4:0.#} deg w {5} {6} {7}", New Object() {cx, cy, r, startRad * 180 / Math.PI, endRad * 180 / Math.PI, widthMm, HexColor(clr), layer})
                _inner.DrawArc(cx, cy, r, startRad, endRad, widthMm, dash, clr, layer)
            End Sub

            Public Sub FillPolygon(points As Double(), clr As Color, layer As String) Implements IDrawSink.FillPolygon
                ' Points is a flat x,y array, so its length halved is the vertex count: 8 values
                ' give 4 points.
                TraceLine("  polygon {0} points {1}", New Object() {points.Length \ 2, HexColor(clr)})
                _inner.FillPolygon(points, clr, layer)
            End Sub
        End Class

        ''' <summary>
        ''' Rectangle held in Left/Right/Bottom/Top fields with Y increasing upward, so Bottom is
        ''' the smaller Y.
        ''' </summary>
        Private Class ReportArea
            Public Kind As Integer
            Public Left, Right, Bottom, Top As Double

            Public Function Contains(bb As RectangleF) As Boolean
                ' Default tolerance of 0.01 on both axes, so a box starting at Left - 0.005 still
                ' counts as inside.
                Return Contains(bb, 0.01, 0.01)
            End Function

            Public Function Contains(bb As RectangleF, tolX As Double, tolY As Double) As Boolean
                ' RectangleF.Top is the smaller Y and Bottom the larger, so they are checked
                ' against this area's Bottom and Top. The box has to fit on all four sides, each
                ' widened by its tolerance.
                Return bb.Left >= Left - tolX AndAlso bb.Right <= Right + tolX AndAlso bb.Top >= Bottom - tolY AndAlso bb.Bottom <= Top + tolY
            End Function
        End Class

        Private Class Segment
            Public A, B As ConnPoint
            ''' <summary>
            ''' Colour, layer and width start at -1 here and on ConnEnd, while OwnLineType and
            ''' LineType start at 0.
            ''' </summary>
            Public ColorIndex As Integer = -1, LineLayer As Integer = -1
            Public Width As Double = -1
            Public OwnLineType As Integer
        End Class

        Private Class ConnEnd
            Public HasProps As Boolean
            Public Color As Integer
            Public Other As Long
            Public Id As Integer, LineLayer As Integer = -1
            Public Width As Double = -1
            Public LineType As Integer
            Public Routed, Piece, Pageless, Core, LayerColor, External As Boolean
        End Class

        Private Class PlacedText
            Public Pos As PointD
            Public Visible As Boolean
            Public Height, Width As Double
            Public J As Integer
            Public Angle As Double
            ''' <summary>
            ''' Text starts as one line with a line factor of 1 unless set otherwise.
            ''' </summary>
            Public Lines As Integer = 1
            Public LineFactor As Double = 1
            Public RootFlags As Integer
            Public After As Double
        End Class

    End Class

End Namespace
