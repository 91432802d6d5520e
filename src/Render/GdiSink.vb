' Maps millimetre world coordinates to device units through DX and DY, which apply the scale,
' origin and offset and flip Y, and draws each primitive on a Graphics that the constructor
' switches to anti-aliasing. Every primitive first drops input whose device coordinates fail Ok,
' then builds a pen through MakePen, which adds any dash pattern from LineStyles.Pattern via
' ApplyDash. While SnapLines is on, axis-aligned lines, solid rectangles and thin circles are
' snapped to whole pixels with smoothing turned off and then restored; SnapTextBaseline snaps text
' baselines as well. Images are loaded once per path into a cache that also keeps failed loads,
' and Dispose releases that cache but not the Graphics.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace Render
''' <summary>
''' Renders draw primitives to a <see cref="Graphics"/> - either the preview
''' control or a PDF/PNG record. Coordinates arrive in millimetres and are
''' mapped to device units by <see cref="Scale"/> (device pixels per mm).
'''
''' The mapping is Y-flipped because CAD Y points up while GDI Y points down.
''' </summary>
Public Class GdiSink
    Implements IDrawSink, IDisposable

    ''' <summary>
    ''' The caller supplies this target. Dispose never disposes it, but the constructor and the
    ''' snapped drawing paths change its SmoothingMode.
    ''' </summary>
    Private ReadOnly _g As Graphics

    ''' <summary>Device pixels per mm.</summary>
    Public Property Scale As Double
    ''' <summary>World X mapped to <see cref="OffsetX"/>.</summary>
    Public Property OriginX As Double
    ''' <summary>World Y mapped to <see cref="OffsetY"/>.</summary>
    Public Property OriginY As Double
    ''' <summary>Device X where <see cref="OriginX"/> lies.</summary>
    Public Property OffsetX As Double
    ''' <summary>Device Y where <see cref="OriginY"/> lies.</summary>
    Public Property OffsetY As Double

    ''' <summary>EPLAN text in drawings is rendered with Tahoma regardless of the declared Arial.</summary>
    Public Const EplanFontName As String = "Tahoma"

    ''' <summary>
    ''' Length of the solid piece drawn at each end of a snapped dashed line, converted to device
    ''' pixels with Scale.
    ''' </summary>
    Public Const EndPieceMm As Double = 0.7
    ''' <summary>
    ''' Device-pixel threshold: narrower pens are reduced to MinPen or 1 px, and text whose cap
    ''' height falls below it is skipped.
    ''' </summary>
    Public Const ThinPx As Single = 1.5F
    ''' <summary>
    ''' Bias added before Floor when snapping thin lines and circle centres, so a coordinate moves
    ''' up only when its fraction is above 0.53: 10.6 becomes floor(11.07) = 11, while 10.5 becomes
    ''' floor(10.97) = 10.
    ''' </summary>
    Public Const ThinRound As Double = 0.47

    ''' <summary>
    ''' Each thread has its own value, which starts at 0. DrawText treats 0, negative values and 1
    ''' as no stretch; any other value scales text horizontally.
    ''' </summary>
    <ThreadStatic>
    Public Shared TextStretch As Double

    Public Property FontName As String = EplanFontName
    ''' <summary>
    ''' Lower bound in device pixels for every pen width MakePen produces and for the span of
    ''' snapped lines.
    ''' </summary>
    Public Property MinPen As Single = 1.0F
    ''' <summary>Fit preview only: snap text baseline to whole device pixels so text
    ''' does not land in "between" rows. Off for print/PDF/PNG.</summary>
    Public Property SnapTextBaseline As Boolean = False

    ''' <summary>
    ''' The anti-aliasing set here stays on the caller's Graphics after this sink is done with it.
    ''' </summary>
    Public Sub New(g As Graphics, scale As Double, originX As Double, originY As Double,
                   offsetX As Double, offsetY As Double)
        _g = g
        Me.Scale = scale
        Me.OriginX = originX
        Me.OriginY = originY
        Me.OffsetX = offsetX
        Me.OffsetY = offsetY
        _g.SmoothingMode = SmoothingMode.AntiAlias
        _g.TextRenderingHint = TextRenderingHint.AntiAlias
    End Sub

    ''' <summary>
    ''' Example: with OffsetX 100, OriginX 50 and Scale 4, x = 60 maps to 100 + 10 * 4 = 140.
    ''' </summary>
    Public Function DX(x As Double) As Single
        Return CSng(OffsetX + (x - OriginX) * Scale)
    End Function

    ''' <summary>
    ''' The subtraction flips Y: with OffsetY 100, OriginY 50 and Scale 4, y = 60 maps to 60, so a
    ''' larger world Y lands higher on the device.
    ''' </summary>
    Public Function DY(y As Double) As Single
        Return CSng(OffsetY - (y - OriginY) * Scale)
    End Function

    ''' <summary>
    ''' Each primitive returns without drawing if a device coordinate or size is NaN, infinite, or
    ''' has a magnitude of 1e6 or more.
    ''' </summary>
    Private Shared Function Ok(v As Double) As Boolean
        Return Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v) AndAlso Math.Abs(v) < 1000000.0R
    End Function

    ''' <summary>
    ''' Width is capped at 500 device px so a degenerate pen cannot burn through memory.
    ''' Widths below <see cref="ThinPx"/> become one pixel (or <see cref="MinPen"/>).
    ''' Callers that rasterise pass <paramref name="wholeUnits"/> = True to snap the
    ''' width to whole device pixels; <paramref name="pixelWidth"/> overrides everything.</summary>
    Private Function MakePen(widthMm As Double, color As Color, dash As Integer,
                             Optional wholeUnits As Boolean = False,
                             Optional pixelWidth As Integer = 0) As Pen
        Dim w As Double = widthMm * Scale
        ' Negative or non-finite widths fall to 0, and the next line then raises them to MinPen.
        If Not Ok(w) OrElse w < 0 Then w = 0.0
        Dim pw As Single = Math.Max(MinPen, CSng(Math.Min(w, 500.0)))
        ' Example: 0.3 mm at Scale 4 is 1.2 px, which is below ThinPx, so it becomes 1 px with
        ' MinPen 1. With MinPen 2 the previous line already gives 2, which stays.
        If pw < ThinPx Then pw = Math.Max(MinPen, 1.0F)
        ' The small epsilon keeps a width such as 2.9999999 at 3; otherwise the width is floored,
        ' so 2.7 becomes 2.
        If wholeUnits Then pw = Math.Max(1.0F, CSng(Math.Floor(pw + 0.000001)))
        ' Callers that pass pixelWidth get exactly that width, whatever the millimetre width.
        If pixelWidth > 0 Then pw = CSng(pixelWidth)
        Dim result As New Pen(color, pw) With {
            .StartCap = LineCap.Round,
            .EndCap = LineCap.Round,
            .LineJoin = LineJoin.Round
        }
        ' For dashed codes ApplyDash replaces these round caps with flat ones.
        ApplyDash(result, dash)
        Return result
    End Function

    Private Sub ApplyDash(p As Pen, dash As Integer)
        ' Segment lengths are scaled to device units and divided by the pen width,
        ' as GDI+ expects; a zero-length dot becomes one pen width taken from a
        ' neighbouring segment.
        Dim pat As Double() = LineStyles.Pattern(dash)
        ' A Nothing pattern means a solid line, so the pen keeps its round caps and no dash array.
        If pat Is Nothing Then Return
        Dim w As Single = p.Width
        ' Clamping the divisor keeps the ratios below finite when the pen is extremely thin.
        If w < 0.1F Then w = 0.1F
        Dim n As Double() = New Double(pat.Length - 1) {}
        For i As Integer = 0 To pat.Length - 1
            ' Example: code type 3 with length 6 gives {4.8, 0.6, 0, 0.6} mm; at Scale 4 with a 2
            ' px pen this becomes {9.6, 1.2, 0, 1.2} pen widths.
            n(i) = pat(i) * Scale / w
        Next
        ' Only even indices are drawn segments; odd indices are gaps. The Not (> 0) test also
        ' catches NaN.
        For i As Integer = 0 To pat.Length - 1 Step 2
            If Not (pat(i) > 0) Then
                n(i) = 1.0
                Dim prev As Integer = -1
                ' Searches backwards for the nearest earlier drawn segment that has length, so
                ' that segment gives up the width the dot takes.
                For k As Integer = i - 2 To 0 Step -2
                    If pat(k) > 0 Then
                        prev = k
                        Exit For
                    End If
                Next
                ' If no earlier segment has length, the following gap pays instead. Type 2 at
                ' Scale 4 with a 1 px pen: {0, 8, 0, 8} becomes {1, 7, 1, 7}, and the period stays
                ' at 16.
                If prev < 0 Then prev = (i + 1) Mod pat.Length
                n(prev) -= 1.0
            End If
        Next
        Dim arr(pat.Length - 1) As Single
        For i As Integer = 0 To pat.Length - 1
            ' Keeps every entry positive, because GDI+ rejects zero or negative dash lengths.
            arr(i) = CSng(Math.Max(0.1, n(i)))
        Next
        ' Flat caps stop each dash from being lengthened by cap geometry.
        p.DashCap = DashCap.Flat
        p.StartCap = LineCap.Flat
        p.EndCap = LineCap.Flat
        p.DashPattern = arr
    End Sub

    Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                        widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawLine
        ' The whole line is skipped if either end maps outside the range Ok accepts.
        If Not (Ok(DX(x1)) AndAlso Ok(DY(y1)) AndAlso Ok(DX(x2)) AndAlso Ok(DY(y2))) Then Return
        Dim sx As Single = DX(x1), sy As Single = DY(y1)
        Dim ex As Single = DX(x2), ey As Single = DY(y2)
        ' Only lines within 0.01 px of horizontal or vertical are snapped. All other lines take
        ' the anti-aliased path just below.
        Dim v As Boolean = SnapLines AndAlso (Math.Abs(sx - ex) < 0.01F OrElse Math.Abs(sy - ey) < 0.01F)
        If Not v Then
            Using linePen = MakePen(widthMm, color, dash)
                _g.DrawLine(linePen, sx, sy, ex, ey)
            End Using
            Return
        End If
        ' A zero-length line matches both tests and is treated as horizontal.
        Dim horiz As Boolean = Math.Abs(sy - ey) < 0.01F
        ' perp is the device coordinate across the line: Y for horizontal lines and X for vertical
        ' ones.
        Dim perp As Double = If(horiz, CDbl(sy), sx)
        ' This is the unrounded device width, clamped to the range MinPen to 500, not the 1 px
        ' reduction MakePen applies.
        Dim wPx As Double = Math.Max(MinPen, Math.Min(widthMm * Scale, 500.0))
        If Not Ok(CSng(wPx)) Then wPx = MinPen
        ' lo and hi are the first and last pixel rows the stroke covers. For example, perp 10.0
        ' with width 3 gives ceil(8.5) = 9 to ceil(11.5) - 1 = 11.
        Dim lo As Double = Math.Ceiling(perp - wPx / 2)
        Dim hi As Double = Math.Ceiling(perp + wPx / 2) - 1
        ' A thin line covers one row, chosen with the ThinRound bias.
        If wPx < 1.5 Then
            lo = Math.Floor(perp + ThinRound) : hi = lo
        ElseIf Not HasDash(dash) Then
            Dim wholePx As Double = Math.Max(1.0, Math.Floor(wPx + 0.000001))
            lo = Math.Floor(perp - (wholePx - 1) / 2 + ThinRound)
            hi = lo + wholePx - 1
        End If
        Dim lenPx As Integer = CInt(Math.Max(1.0, hi - lo + 1))
        ' Centre of the covered rows: 9 to 11 gives 10, and 9 to 10 gives 9.5, so an unsmoothed
        ' pen of width lenPx fills exactly those rows.
        Dim lenPerp As Single = CSng(lo + (lenPx - 1) / 2)
        Using linePen = MakePen(widthMm, color, dash, True, lenPx)
            ' Smoothing is turned off so the stroke covers whole pixels; it is restored after the
            ' end pieces are drawn.
            Dim sm = _g.SmoothingMode
            _g.SmoothingMode = SmoothingMode.None
            If horiz Then
                ' Endpoints along the line are rounded with Snap; only the perpendicular position
                ' uses lo and the span.
                _g.DrawLine(linePen, Snap(sx), lenPerp, Snap(ex), lenPerp)
            Else
                _g.DrawLine(linePen, lenPerp, Snap(sy), lenPerp, Snap(ey))
            End If
            ' For lines with drawn dashes, solid pieces of EndPieceMm are laid over both ends, so
            ' the ends are marked whatever the dash phase. Each piece is clipped so it never runs
            ' past the far end.
            If HasDash(dash) Then
                Dim ep As Single = CSng(EndPieceMm * Scale)
                ' A new Pen has flat caps and no dash, so these pieces are exactly ep long and
                ' lenPx wide.
                Using brush As New Pen(color, CSng(lenPx))
                    If horiz Then
                        Dim l = Snap(Math.Min(sx, ex)), r = Snap(Math.Max(sx, ex))
                        _g.DrawLine(brush, l, lenPerp, Math.Min(r, l + ep), lenPerp)
                        _g.DrawLine(brush, Math.Max(l, r - ep), lenPerp, r, lenPerp)
                    Else
                        Dim t = Snap(Math.Min(sy, ey)), b = Snap(Math.Max(sy, ey))
                        _g.DrawLine(brush, lenPerp, t, lenPerp, Math.Min(b, t + ep))
                        _g.DrawLine(brush, lenPerp, Math.Max(t, b - ep), lenPerp, b)
                    End If
                End Using
            End If
            _g.SmoothingMode = sm
        End Using
    End Sub

    ''' <summary> <c>False</c> disables all pixel snapping. </summary>
    Public Property SnapLines As Boolean = True

    ''' <summary> True when the pattern has at least one drawn segment. </summary>
    Private Shared Function HasDash(dash As Integer) As Boolean
        ' Returns False for solid codes and for dot-only patterns such as type 2, where every
        ' drawn segment is zero. Those lines get the solid snapping width and no end pieces.
        Dim pat As Double() = LineStyles.Pattern(dash)
        If pat Is Nothing Then Return False
        For i As Integer = 0 To pat.Length - 1 Step 2
            If pat(i) > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Math.Round rounds halves to even, so 2.5 snaps to 2 and 3.5 to 4.
    ''' </summary>
    Private Shared Function Snap(v As Single) As Single
        Return CSng(Math.Round(CDbl(v)))
    End Function

    Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                        widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawRect
        ' Corners are ordered in device space, so callers may pass them in any order.
        Dim left As Single = Math.Min(DX(x1), DX(x2)), right As Single = Math.Max(DX(x1), DX(x2))
        Dim top As Single = Math.Min(DY(y1), DY(y2)), bottom As Single = Math.Max(DY(y1), DY(y2))
        If Not (Ok(left) AndAlso Ok(right) AndAlso Ok(top) AndAlso Ok(bottom)) Then Return
        ' Dashed rectangles are drawn as four world-space DrawLine calls, so each edge is snapped
        ' and gets end pieces.
        If LineStyles.Pattern(dash) IsNot Nothing Then
            Dim lX As Double = Math.Min(x1, x2), rX As Double = Math.Max(x1, x2)
            Dim bY As Double = Math.Min(y1, y2), tY As Double = Math.Max(y1, y2)
            DrawLine(lX, tY, rX, tY, widthMm, dash, color, layer)
            DrawLine(lX, bY, rX, bY, widthMm, dash, color, layer)
            DrawLine(lX, tY, lX, bY, widthMm, dash, color, layer)
            DrawLine(rX, tY, rX, bY, widthMm, dash, color, layer)
            ' When dashes are drawn, a square one pen width wide is filled at each corner so the
            ' corners are solid.
            If HasDash(dash) Then
                Dim cc As (Double, Double)() =
                   {(lX, tY), (rX, tY), (lX, bY), (rX, bY)}
                For Each c In cc
                    FillRect(c.Item1 - widthMm / 2, c.Item2 - widthMm / 2,
                             c.Item1 + widthMm / 2, c.Item2 + widthMm / 2, color, layer)
                Next
            End If
            Return
        End If
        ' With snapping on, the pen width is floored to whole pixels.
        Using rectPen = MakePen(widthMm, color, dash, SnapLines)
            If SnapLines Then
                Dim sm = _g.SmoothingMode
                _g.SmoothingMode = SmoothingMode.None
                ' While snapping, each side is at least 1 px, so a degenerate rectangle still
                ' shows as a dot or a line.
                _g.DrawRectangle(rectPen, Snap(left), Snap(top),
                                 Math.Max(Snap(right) - Snap(left), 1.0F),
                                 Math.Max(Snap(bottom) - Snap(top), 1.0F))
                _g.SmoothingMode = sm
            Else
                _g.DrawRectangle(rectPen, left, top,
                                 Math.Max(right - left, 0.1F),
                                 Math.Max(bottom - top, 0.1F))
            End If
        End Using
    End Sub

    Public Sub DrawCircle(cx As Double, cy As Double, r As Double, widthMm As Double,
                          dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawCircle
        ' rr is the radius in device pixels. Circles smaller than 0.1 px are skipped.
        Dim rr As Single = CSng(r * Scale)
        If Not (Ok(rr) AndAlso Ok(DX(cx)) AndAlso Ok(DY(cy))) OrElse rr < 0.1F Then Return
        Dim box As RectangleF = CircleBox(cx, cy, rr, widthMm)
        ' PlotThinCircle returns True only when it has drawn the circle itself; otherwise an
        ' anti-aliased ellipse is drawn.
        If PlotThinCircle(box, widthMm, dash, color) Then Return
        Using circlePen = MakePen(widthMm, color, dash)
            _g.DrawEllipse(circlePen, box)
        End Using
    End Sub

    ''' <summary>
    ''' A thin solid full circle whose radius is a whole number of pixels,
    ''' plotted pixel by pixel without anti-aliasing.
    ''' </summary>
    Private Function PlotThinCircle(box As RectangleF, widthMm As Double,
                                    dash As Integer, color As Color) As Boolean
        ' Applies only while snapping, only for a solid pen, and only when the pen is under 1.5
        ' device pixels wide.
        If Not (SnapLines AndAlso widthMm * Scale < 1.5) OrElse
           LineStyles.Pattern(dash) IsNot Nothing Then Return False
        ' diaPx holds half the box width, which is the radius. It must be a whole number from 2 to
        ' 2000, as it is after CircleBox has rounded it.
        Dim diaPx As Integer = CInt(box.Width / 2)
        If diaPx < 2 OrElse diaPx > 2000 OrElse
           Math.Abs(CSng(box.Width / 2) - diaPx) > 0.001 Then Return False
        Dim cx As Integer = CInt(box.X + diaPx)
        Dim cy As Integer = CInt(box.Y + diaPx)
        Dim sm = _g.SmoothingMode
        _g.SmoothingMode = SmoothingMode.None
        Using b As New SolidBrush(color)
            ' Walks one octant: for each yOff, xOff = floor(sqrt(r^2 - yOff^2) + 0.25), stopping
            ' once yOff passes xOff. For r = 5 this gives (0,5), (1,5), (2,4), (3,4), then yOff 4
            ' against xOff 3 stops.
            For yOff As Integer = 0 To diaPx
                Dim xOff As Integer = CInt(Math.Floor(Math.Sqrt(
                       Math.Max(0.0, diaPx * CDbl(diaPx) - yOff * CDbl(yOff))) + 0.25))
                If yOff > xOff Then Exit For
                ' Swapping and negating the offsets mirrors each point into all eight octants, so
                ' pixels on the axes and diagonals are filled more than once.
                For Each p In {(yOff, xOff), (xOff, yOff)}
                    For Each sx As Integer In {1, -1}
                        For Each sy As Integer In {1, -1}
                            _g.FillRectangle(b, cx + sx * p.Item1, cy + sy * p.Item2, 1, 1)
                        Next
                    Next
                Next
            Next
        End Using
        _g.SmoothingMode = sm
        Return True
    End Function

    ''' <summary> Circle bounding box; for thin lines the centre and radius are
    ''' snapped to whole pixels. </summary>
    Private Function CircleBox(cx As Double, cy As Double, rr As Single,
                               widthMm As Double) As RectangleF
        Dim midX As Single = DX(cx), midY As Single = DY(cy)
        ' For thin snapped circles the centre takes the ThinRound bias and the radius is rounded
        ' with halves to even, which lets PlotThinCircle accept the result.
        If SnapLines AndAlso widthMm * Scale < 1.5 AndAlso rr >= 1.0F Then
            midX = CSng(Math.Floor(midX + ThinRound))
            midY = CSng(Math.Floor(midY + ThinRound))
            rr = CSng(Math.Round(CDbl(rr)))
        End If
        ' The box is centred on the (possibly snapped) centre, with both sides 2 * rr.
        Return New RectangleF(midX - rr, midY - rr, 2 * rr, 2 * rr)
    End Function

    ''' <summary>
    ''' Offset of the FIRST text line's baseline from the anchor point, in text
    ''' heights; lines are 1.5 text heights apart. </summary>
    Public Shared Function FirstBaselineOffset(v As VAlign, lineCount As Integer,
                                               Optional dwg As Boolean = False) As Double
        ' The pitch matches the 1.5-height line gap in DrawText. Positive results move the
        ' baseline down in the text's own frame.
        Dim pitch As Double = 1.5
        Select Case v
            ' Top ignores lineCount, because later lines simply go further down.
            Case VAlign.Top : Return If(dwg, DwgTopFactor, TopFactor)
            ' Centres the block: for 3 lines with the image factor, 0.445 - 1.5 * 1 = -1.055
            ' heights.
            Case VAlign.Middle : Return If(dwg, MiddleFactor, ImageMiddleFactor) - pitch * (lineCount - 1) / 2
            ' This puts the last line's baseline at -0.254 heights. For example, 2 lines start at
            ' -1.754.
            Case VAlign.Bottom : Return -0.254 - pitch * (lineCount - 1)
            ' Any other alignment places the first baseline on the anchor itself.
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' The font em size is the text height times TextEmFactor, and CapFactor times the height gives
    ''' the cap height that DrawText checks against its size limits.
    ''' </summary>
    Public Const TextEmFactor As Single = 1.243F
    Public Const CapFactor As Single = 0.903661F
    Public Const TopFactor As Double = 1.243
    Public Const DwgTopFactor As Double = 1.086
    Public Const MiddleFactor As Double = 0.543
    Public Const ImageMiddleFactor As Double = 0.445
    Public Const BottomFactor As Double = 0.254

    ''' <summary>
    ''' Font sizes are given in pixels, so they match the device units computed from Scale.
    ''' </summary>
    Private Function MakeFont(sizePx As Single, style As FontStyle) As Font
        Try
            Return New Font(FontName, sizePx, style, GraphicsUnit.Pixel)
        Catch ex As ArgumentException
            ' If the family rejects the requested style with an ArgumentException, the font is
            ' built again as Regular.
            Return New Font(FontName, sizePx, FontStyle.Regular, GraphicsUnit.Pixel)
        End Try
    End Function

    Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double,
                        angleDeg As Double, h As HAlign, v As VAlign,
                        color As Color, layer As String,
                        Optional style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
        Dim heightPx As Single = CSng(heightMm * Scale)
        Dim capPx As Single = heightPx * CapFactor
        ' Example: 2.5 mm at Scale 0.6 is 1.5 px high, so the cap height is about 1.36 px, which
        ' is under ThinPx, and the text is skipped. Empty text, bad coordinates or angles, and cap
        ' heights above 5000 px are skipped too.
        If capPx < ThinPx OrElse Not Ok(capPx) OrElse capPx > 5000 OrElse
           Not (Ok(DX(x)) AndAlso Ok(DY(y))) OrElse Not Ok(angleDeg) OrElse
           String.IsNullOrEmpty(text) Then Return
        ' CRLF pairs are turned into LF before splitting, so each line is drawn separately.
        Dim h1 = text.Replace(Environment.NewLine, vbLf).Split(ControlChars.Lf)
        Using fnt = MakeFont(CSng(heightPx * TextEmFactor), style),
              brush As New SolidBrush(color)
            Dim ff = fnt.FontFamily
            ' The ascent in pixels, taken from the family metrics, converts a baseline into the
            ' top edge that DrawString expects.
            Dim ascent As Single = fnt.Size * ff.GetCellAscent(fnt.Style) / ff.GetEmHeight(fnt.Style)
            Dim gap As Single = CSng(heightPx * 1.5)
            Dim baseY0 As Single = CSng(heightPx * FirstBaselineOffset(v, h1.Length, False))
            ' Transforms apply in order: move to the anchor, then rotate, then stretch within the
            ' rotated frame. The angle is negated because device Y points down, so positive angles
            ' turn counter-clockwise on screen. Restore undoes all of them.
            Dim st = _g.Save()
            _g.TranslateTransform(DX(x), DY(y))
            If Math.Abs(angleDeg) > 0.01 Then _g.RotateTransform(CSng(-angleDeg))
            If TextStretch > 0 AndAlso Math.Abs(TextStretch - 1.0) > 0.000001 Then
                _g.ScaleTransform(CSng(TextStretch), 1)
            End If
            ' GenericTypographic adds no layout padding, so the measured width lines up with the
            ' glyphs for centre and right alignment.
            Dim sf = StringFormat.GenericTypographic
            For i = 0 To h1.Length - 1
                Dim w = _g.MeasureString(h1(i), fnt, PointF.Empty, sf).Width
                Dim dx0 As Single
                ' Every HAlign other than Left and Center aligns right.
                Select Case h
                    Case HAlign.Left : dx0 = 0
                    Case HAlign.Center : dx0 = -w / 2
                    Case Else : dx0 = -w
                End Select
                Dim py As Single = baseY0 + i * gap
                ' The device anchor is passed so the rounding happens in absolute device pixels,
                ' not relative to the anchor.
                If SnapTextBaseline Then py = SnappedBaseline(py, DX(x), DY(y), angleDeg)
                ' DrawString positions the top of the line box, so the ascent is subtracted to put
                ' the baseline at py.
                _g.DrawString(h1(i), fnt, brush, dx0, py - ascent, sf)
            Next
            _g.Restore(st)
        End Using
    End Sub

    ''' <summary> Snaps a text baseline to whole device pixels when the text is
    ''' rotated by a multiple of 90 degrees. </summary>
    Private Shared Function SnappedBaseline(baseY As Single, px As Single,
                                            py As Single, angleDeg As Double) As Single
        ' Brings the angle into the range 0 to 360, so -90 becomes 270.
        Dim t As Double = angleDeg Mod 360.0
        If t < 0 Then t += 360.0
        ' Rounds to the nearest quarter turn. Angles more than 0.01 degrees away from one are
        ' returned unchanged, and 359.995 becomes quarter 4, which is the same as 0.
        Dim q As Integer = CInt(t / 90.0)
        If Math.Abs(t - q * 90.0) > 0.01 Then Return baseY
        ' Each quarter turn maps the local baseline offset onto one device axis: 0 adds it to Y,
        ' 90 adds it to X, 180 subtracts it from Y, 270 subtracts it from X. Example at 0: py
        ' 100.3 and baseY 12.6 give round(112.9) - 100.3 = 12.7.
        Select Case q Mod 4
            Case 0 : Return CSng(Math.Round(CDbl(py + baseY)) - py)
            Case 1 : Return CSng(Math.Round(CDbl(px + baseY)) - px)
            Case 2 : Return CSng(py - Math.Round(CDbl(py - baseY)))
            Case Else : Return CSng(px - Math.Round(CDbl(px - baseY)))
        End Select
    End Function

    ''' <summary>
    ''' Angles are in radians, measured counter-clockwise in world space.
    ''' </summary>
    Public Sub DrawArc(cx As Double, cy As Double, r As Double, startRad As Double,
                       endRad As Double, widthMm As Double, dash As Integer,
                       color As Color, layer As String) Implements IDrawSink.DrawArc
        Dim rr As Single = CSng(r * Scale)
        If Not (Ok(rr) AndAlso Ok(DX(cx)) AndAlso Ok(DY(cy))) OrElse rr < 0.1F Then Return
        ' The sweep is brought into the range (0, 360]: start 350 degrees and end 10 degrees give
        ' -340, which becomes 20, and equal angles give a full 360.
        Dim sweep As Double = (endRad - startRad) * 180.0 / Math.PI
        While sweep <= 0
            sweep += 360.0
        End While
        While sweep > 360.0
            sweep -= 360.0
        End While
        Dim box As RectangleF = CircleBox(cx, cy, rr, widthMm)
        Using arcPen = MakePen(widthMm, color, dash)
            ' Full circles take the same route as DrawCircle; the Using block still disposes
            ' arcPen on the early return.
            If sweep > 359.999 Then
                If PlotThinCircle(box, widthMm, dash, color) Then Return
                _g.DrawEllipse(arcPen, box)
            Else
                ' A tiny piece of arc does not differ visually from the chord.
                Dim arcPx As Double = rr * sweep * Math.PI / 180.0
                Dim endRad2 As Double = startRad + sweep * Math.PI / 180.0
                ' Arcs shorter than 1 px, or sweeping less than 0.1 degrees, are drawn as the
                ' chord between their world endpoints.
                If arcPx < 1.0 OrElse sweep < 0.1 Then
                    _g.DrawLine(arcPen, DX(cx + r * Math.Cos(startRad)), DY(cy + r * Math.Sin(startRad)),
                                DX(cx + r * Math.Cos(endRad2)), DY(cy + r * Math.Sin(endRad2)))
                    Return
                End If
                Try
                    ' GDI+ measures angles clockwise in device space, so negating the start and
                    ' the sweep reproduces the counter-clockwise world arc after the Y flip.
                    _g.DrawArc(arcPen, box, CSng(-startRad * 180.0 / Math.PI), CSng(-sweep))
                Catch ex As OutOfMemoryException
                    _g.DrawLine(arcPen, DX(cx + r * Math.Cos(startRad)), DY(cy + r * Math.Sin(startRad)),
                                DX(cx + r * Math.Cos(endRad2)), DY(cy + r * Math.Sin(endRad2)))
                End Try
            End If
        End Using
    End Sub

    Public Sub FillPolygon(points As Double(), color As Color, layer As String) Implements IDrawSink.FillPolygon
        ' points is a flat list of x, y pairs. Fewer than three points draw nothing, and an odd
        ' trailing value is ignored.
        If points Is Nothing OrElse points.Length < 6 Then Return
        Dim pts(points.Length \ 2 - 1) As PointF
        For i = 0 To pts.Length - 1
            pts(i) = New PointF(DX(points(2 * i)), DY(points(2 * i + 1)))
            ' A single bad vertex cancels the whole polygon, not just that point.
            If Not (Ok(pts(i).X) AndAlso Ok(pts(i).Y)) Then Return
        Next
        Using brush As New SolidBrush(color)
            _g.FillPolygon(brush, pts)
        End Using
    End Sub

    Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                        color As Color, layer As String) Implements IDrawSink.FillRect
        Dim left As Single = Math.Min(DX(x1), DX(x2)), right As Single = Math.Max(DX(x1), DX(x2))
        Dim top As Single = Math.Min(DY(y1), DY(y2)), bottom As Single = Math.Max(DY(y1), DY(y2))
        ' Like the other primitives, this returns if any device edge fails Ok.
        If Not (Ok(left) AndAlso Ok(right) AndAlso Ok(top) AndAlso Ok(bottom)) Then Return
        Dim sm = _g.SmoothingMode
        ' Smoothing is off while filling, and each side is at least 0.5 px, so the corner squares
        ' DrawRect adds still appear.
        _g.SmoothingMode = SmoothingMode.None
        Using brush As New SolidBrush(color)
            _g.FillRectangle(brush, left, top,
                             Math.Max(right - left, 0.5F),
                             Math.Max(bottom - top, 0.5F))
        End Using
        _g.SmoothingMode = sm
    End Sub

    ''' <summary>
    ''' Paths are compared without regard to case. Each cached value is either a loaded image or
    ''' Nothing for a path that failed to load.
    ''' </summary>
    Private ReadOnly _images As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                         file As String, layer As String,
                         Optional angleRad As Double = 0) Implements IDrawSink.DrawImage
        Dim img As Image = Nothing
        If Not _images.TryGetValue(file, img) Then  ' caches also on failure
            Try
                img = Image.FromFile(file)
            Catch ex As Exception
                AppLog.Write("Image {0}: {1}: {2}", file, ex.GetType().Name, ex.Message)
            End Try
            ' Storing Nothing as well means a failing path is loaded and logged only once per
            ' sink.
            _images(file) = img
        End If
        If img Is Nothing Then Return
        ' Rotated images turn about the device point of (x1, y1). The signed width and height use
        ' Min with 0 so the drawn rectangle extends from that corner towards (x2, y2), with local
        ' Y negated. Images under 1 px in either direction are skipped.
        If Math.Abs(angleRad) > 0.000001 Then
            Dim w As Double = (x2 - x1) * Scale, h As Double = (y2 - y1) * Scale
            If Not (Ok(CSng(w)) AndAlso Ok(CSng(h)) AndAlso Ok(DX(x1)) AndAlso Ok(DY(y1))) OrElse
               Math.Abs(w) < 1 OrElse Math.Abs(h) < 1 Then Return
            Dim st = _g.Save()
            _g.TranslateTransform(DX(x1), DY(y1))
            _g.RotateTransform(CSng(-angleRad * 180.0 / Math.PI))
            _g.DrawImage(img, CSng(Math.Min(0, w)), CSng(Math.Min(0, -h)),
                         CSng(Math.Abs(w)), CSng(Math.Abs(h)))
            _g.Restore(st)
            Return
        End If
        ' Unrotated images use the ordered device rectangle and are skipped when it is under 1 px
        ' in either direction.
        Dim left As Single = Math.Min(DX(x1), DX(x2)), right As Single = Math.Max(DX(x1), DX(x2))
        Dim top As Single = Math.Min(DY(y1), DY(y2)), bottom As Single = Math.Max(DY(y1), DY(y2))
        If Not (Ok(left) AndAlso Ok(right) AndAlso Ok(top) AndAlso Ok(bottom)) OrElse
           right - left < 1.0F OrElse bottom - top < 1.0F Then Return
        _g.DrawImage(img, left, top, right - left, bottom - top)
    End Sub

    ''' <summary>
    ''' Only cached images are released. Clearing the cache means a later DrawImage loads the file
    ''' again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each img In _images.Values
            If img IsNot Nothing Then img.Dispose()
        Next
        _images.Clear()
    End Sub

End Class
End Namespace
