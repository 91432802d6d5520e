Imports System.Drawing.Drawing2D
Imports PdfSharpCore.Drawing
Imports PdfSharpCore.Pdf

Namespace Render

    ' Same drawing language as GdiSink, through PDFsharp.
    Public Class PdfSink
        Implements IDrawSink

        Private ReadOnly _g As XGraphics
        Private ReadOnly _k As Double
        ' Drawing window in world millimetres.
        Private ReadOnly _left As Double, _bottom As Double, _heightPt As Double

        ' Path ==> loaded image, shared by the exporter.
        Private ReadOnly _images As Dictionary(Of String, XImage)
        ' Fonts by size and style (created once).
        Private ReadOnly _fonts As New Dictionary(Of String, XFont)(StringComparer.Ordinal)

        Public Sub New(g As XGraphics, pointsPerMm As Double, left As Double,
                       bottom As Double, heightPt As Double,
                       images As Dictionary(Of String, XImage))
            _g = g : _k = pointsPerMm : _left = left : _bottom = bottom
            _heightPt = heightPt : _images = images
        End Sub

        Private Function DX(x As Double) As Double
            Return (x - _left) * _k
        End Function

        ''' <summary>
        ''' Page y runs downward from the top while world y runs up. For example, heightPt 500,
        ''' bottom 0, _k 2.835 and y = 10 give 500 - 28.35 = 471.65.
        ''' </summary>
        Private Function DY(y As Double) As Double
            Return _heightPt - (y - _bottom) * _k
        End Function

        ' NaN/Infinity would be written into the PDF as unusable tokens, which
        ' corrupts the whole file, and PDFsharp does not reject them itself.  A
        ' broken symbol can project a point to ±Infinity at a far-too-small page
        ' scale, so every coordinate we emit is checked here.
        Private Shared Function Ok(v As Double) As Boolean
            ' Also rejects magnitudes of 1e6 points or more.
            Return Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v) AndAlso Math.Abs(v) < 1000000
        End Function

        Private Shared Function ToX(c As Color) As XColor
            ' Alpha is carried through.
            Return XColor.FromArgb(c.A, c.R, c.G, c.B)
        End Function

        ' Same stroke rule as GdiSink: never below the hairline, so detail is not lost.
        Public Const MinWidthMm As Double = 0.1

        Private Function MakePen(widthMm As Double, color As Color, dash As Integer) As XPen
            ' A NaN or infinite width falls to the 0.1 mm minimum. At 72 points per inch that is
            ' about 0.28 pt.
            Dim pt As Double = Math.Max(MinWidthMm, If(Ok(widthMm), widthMm, 0.0)) * _k
            Dim pen As New XPen(ToX(color), pt) With {
                .LineCap = XLineCap.Round, .LineJoin = XLineJoin.Round}
            Dim pat = LineStyles.Pattern(dash)
            If pat Is Nothing Then Return pen
            Dim r(pat.Length - 1) As Double
            For i = 0 To pat.Length - 1
                ' Pattern entries are in mm, but XPen.DashPattern is in multiples of the pen
                ' width. For example, a 2 mm dash with a 0.5 mm pen becomes 4.
                r(i) = pat(i) * _k / pt
            Next
            ' A zero or negative dash (a dot) would vanish with flat caps, so it gets one pen
            ' width. That width is taken from the nearest earlier dash, or from the following gap
            ' when there is none, keeping the period length.
            For i = 0 To pat.Length - 1 Step 2
                If pat(i) <= 0 Then
                    r(i) = 1
                    Dim j As Integer = -1
                    For k = i - 2 To 0 Step -2
                        If pat(k) > 0 Then j = k : Exit For
                    Next
                    If j < 0 Then j = (i + 1) Mod pat.Length
                    r(j) -= 1
                End If
            Next
            Dim w(pat.Length - 1) As Double
            For i = 0 To pat.Length - 1
                ' Keeps every entry positive even after the subtraction above.
                w(i) = Math.Max(MinWidthMm, r(i))
            Next
            ' Round caps would lengthen each dash by half a width at both ends and eat the gaps.
            pen.LineCap = XLineCap.Flat
            pen.DashStyle = XDashStyle.Custom
            pen.DashPattern = w
            Return pen
        End Function

        ''' <summary>
        ''' True only when the pattern has at least one dash of positive length. A Nothing pattern
        ''' means solid.
        ''' </summary>
        Private Shared Function HasDash(dash As Integer) As Boolean
            Dim pat = LineStyles.Pattern(dash)
            If pat Is Nothing Then Return False
            For i = 0 To pat.Length - 1 Step 2
                If pat(i) > 0 Then Return True
            Next
            Return False
        End Function

        Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawLine
            ' Do not even create the pen with out-of-range coordinates.
            If Not (Ok(DX(x1)) AndAlso Ok(DY(y1)) AndAlso Ok(DX(x2)) AndAlso Ok(DY(y2))) Then Return
            _g.DrawLine(MakePen(widthMm, color, dash), DX(x1), DY(y1), DX(x2), DY(y2))
            ' A broken line gets a short solid piece at each end, so its ends
            ' are always visible.
            If HasDash(dash) Then
                Dim ux As Double = x2 - x1, uy As Double = y2 - y1
                Dim len As Double = Math.Sqrt(ux * ux + uy * uy)
                ' Zero-length lines get no end pieces. Each piece is 0.7 mm long, or the whole
                ' line if shorter; for a 10 mm line, f = 0.07.
                If len >= 0.000001 Then
                    Dim f As Double = Math.Min(0.7, len) / len
                    Dim dp As XPen = MakePen(widthMm, color, 0)
                    ' Flat caps keep the end pieces from overshooting the line's end points.
                    dp.LineCap = XLineCap.Flat
                    _g.DrawLine(dp, DX(x1), DY(y1), DX(x1 + ux * f), DY(y1 + uy * f))
                    _g.DrawLine(dp, DX(x2 - ux * f), DY(y2 - uy * f), DX(x2), DY(y2))
                End If
            End If
        End Sub

        Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawRect
            ' Corners are sorted so the Ok checks and sizes do not depend on argument order.
            Dim l As Double = Math.Min(x1, x2), r As Double = Math.Max(x1, x2)
            Dim b As Double = Math.Min(y1, y2), t As Double = Math.Max(y1, y2)
            If Not (Ok(DX(l)) AndAlso Ok(DX(r)) AndAlso Ok(DY(b)) AndAlso Ok(DY(t))) Then Return
            ' Any patterned rectangle is drawn side by side, not only one with real dashes.
            If LineStyles.Pattern(dash) IsNot Nothing Then
                ' Broken lines: the four sides drawn separately, with square
                ' dots filling exactly the corners.
                DrawLine(l, t, r, t, widthMm, dash, color, layer)
                DrawLine(l, b, r, b, widthMm, dash, color, layer)
                DrawLine(l, t, l, b, widthMm, dash, color, layer)
                DrawLine(r, t, r, b, widthMm, dash, color, layer)
                If HasDash(dash) Then
                    Dim wc As Double = Math.Max(MinWidthMm, If(Ok(widthMm), widthMm, 0.0))
                    For Each cp In {(l, t), (r, t), (l, b), (r, b)}
                        ' Each square is one pen width wide and centred on its corner.
                        FillRect(cp.Item1 - wc / 2, cp.Item2 - wc / 2,
                                 cp.Item1 + wc / 2, cp.Item2 + wc / 2,
                                 color, layer)
                    Next
                End If
                Return
            End If
            ' After the y flip, DY(t) is the top edge. The 0.01 pt minimum keeps degenerate
            ' rectangles drawn.
            _g.DrawRectangle(MakePen(widthMm, color, dash),
                             DX(l), DY(t), Math.Max((r - l) * _k, 0.01), Math.Max((t - b) * _k, 0.01))
        End Sub

        Public Sub DrawCircle(cx As Double, cy As Double, r As Double,
                              widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawCircle
            Dim rr As Double = r * _k
            ' Zero or negative radii draw nothing.
            If Not (Ok(rr) AndAlso Ok(DX(cx)) AndAlso Ok(DY(cy))) OrElse rr <= 0 Then Return
            _g.DrawEllipse(MakePen(widthMm, color, dash), DX(cx) - rr, DY(cy) - rr, 2 * rr, 2 * rr)
        End Sub

        ' PDFsharp's XGraphicsPath.AddArc distorts circular arcs into ellipses,
        ' so corners come out visibly thinner than the line width.  The arc is
        ' therefore approximated with Bézier curves and drawn directly through
        ' _g.DrawBeziers.
        Public Sub DrawArc(cx As Double, cy As Double, r As Double,
                           startRad As Double, endRad As Double,
                           widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawArc
            If Not (Ok(r) AndAlso Ok(cx) AndAlso Ok(cy) AndAlso Ok(startRad) AndAlso Ok(endRad)) OrElse r <= 0 Then Return
            ' Brings the sweep into (0, 2π]. Equal start and end angles draw a full circle, as
            ' Extents.DrawArc assumes.
            Dim sweep As Double = endRad - startRad
            While sweep <= 0
                sweep += 2 * Math.PI
            End While
            While sweep > 2 * Math.PI
                sweep -= 2 * Math.PI
            End While
            Dim pen As XPen = MakePen(widthMm, color, dash)
            If sweep > 2 * Math.PI - 0.00001 Then
                Dim rr As Double = r * _k
                _g.DrawEllipse(pen, DX(cx) - rr, DY(cy) - rr, 2 * rr, 2 * rr)
                Return
            End If
            ' One Bézier per quarter turn or less. The epsilon stops an exact 90° from being split
            ' into two. For example, a sweep of π gives n = 2 and d = π/2.
            Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(sweep / (Math.PI / 2) - 0.000001)))
            Dim d As Double = sweep / n
            ' The standard tangent length for an arc approximated by Béziers of ≤ 90°.
            Dim hh As Double = 4 / 3 * Math.Tan(d / 4) * r
            ' The start point, plus two control points and an end point per segment, as
            ' DrawBeziers expects.
            Dim pts(3 * n) As XPoint
            Dim ang As Double = startRad
            pts(0) = New XPoint(DX(cx + r * Math.Cos(ang)), DY(cy + r * Math.Sin(ang)))
            For i As Integer = 0 To n - 1
                Dim a2 As Double = ang + d
                Dim c1 As Double = Math.Cos(ang), s1 As Double = Math.Sin(ang)
                Dim c2 As Double = Math.Cos(a2), s2 As Double = Math.Sin(a2)
                ' Controls lie on the tangent (-sin, cos): forward from the segment start and
                ' backward from its end.
                pts(3 * i + 1) = New XPoint(DX(cx + r * c1 - hh * s1), DY(cy + r * s1 + hh * c1))
                pts(3 * i + 2) = New XPoint(DX(cx + r * c2 + hh * s2), DY(cy + r * s2 - hh * c2))
                pts(3 * i + 3) = New XPoint(DX(cx + r * c2), DY(cy + r * s2))
                ang = a2
            Next
            _g.DrawBeziers(pen, pts)
        End Sub

        Public Sub FillPolygon(points() As Double, color As Color, layer As String) Implements IDrawSink.FillPolygon
            ' Fewer than three vertices are skipped. An odd trailing value is dropped by the
            ' integer division.
            If points Is Nothing OrElse points.Length < 6 Then Return
            Dim n As Integer = points.Length \ 2
            Dim pts(n - 1) As XPoint
            For i = 0 To n - 1
                Dim px As Double = DX(points(2 * i)), py As Double = DY(points(2 * i + 1))
                ' One out-of-range vertex drops the whole polygon.
                If Not (Ok(px) AndAlso Ok(py)) Then Return
                pts(i) = New XPoint(px, py)
            Next
            ' Winding fill keeps self-overlapping regions filled.
            _g.DrawPolygon(New XSolidBrush(ToX(color)), pts, XFillMode.Winding)
        End Sub

        Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            color As Color, layer As String) Implements IDrawSink.FillRect
            Dim l As Double = Math.Min(DX(x1), DX(x2)), r As Double = Math.Max(DX(x1), DX(x2))
            ' The top is the smaller page y because of the flip.
            Dim t As Double = Math.Min(DY(y1), DY(y2)), b As Double = Math.Max(DY(y1), DY(y2))
            If Not (Ok(l) AndAlso Ok(r) AndAlso Ok(t) AndAlso Ok(b)) Then Return
            _g.DrawRectangle(New XSolidBrush(ToX(color)), l, t, Math.Max(r - l, 0.01), Math.Max(b - t, 0.01))
        End Sub

        ' Tahoma with Unicode encoding, so every text character comes out right
        ' in every viewer; falls back to the regular style when the requested
        ' style is not available.  Cached per (size, style): a font is expensive
        ' to create.
        Private Function FontFor(emPt As Double, style As FontStyle) As XFont
            ' The invariant culture keeps the key independent of the locale's decimal separator.
            ' Sizes differing below 0.001 pt share one font.
            Dim key As String = emPt.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "|" & CInt(style).ToString()
            Dim f As XFont = Nothing
            If _fonts.TryGetValue(key, f) Then Return f
            ' Keeps only the bold and italic bits; underline and strikeout are dropped.
            Dim st = CType(CInt(style) And 3, XFontStyle)
            Dim po As New XPdfFontOptions(PdfFontEncoding.Unicode)
            Try
                f = New XFont("Tahoma", emPt, st, po)
            Catch ex As Exception
                f = New XFont("Tahoma", emPt, XFontStyle.Regular, po)
            End Try
            _fonts(key) = f
            Return f
        End Function

        Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double,
                            h As HAlign, v As VAlign, color As Color, layer As String,
                            Optional style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
            If String.IsNullOrEmpty(text) Then Return
            Dim emPt As Double = heightMm * _k
            ' Heights at or below 0.01 pt or above 5000 pt are not drawn.
            If Not Ok(emPt) OrElse emPt <= 0.01 OrElse emPt > 5000 Then Return
            If Not (Ok(DX(x)) AndAlso Ok(DY(y)) AndAlso Ok(angleDeg)) Then Return
            Dim lines = text.Replace(Environment.NewLine, Chr(10)).Split(Chr(10))
            ' For example, 2.5 mm at 2.835 pt/mm gives a 7.09 pt height and an 8.81 pt font.
            Dim font As XFont = FontFor(emPt * 1.243F, style)
            Dim brush As New XSolidBrush(ToX(color))
            ' Same spacing as SymbolExtents, so label boxes match the drawn lines.
            Dim lineSpacing As Double = emPt * 1.5
            Dim first As Double = emPt * GdiSink.FirstBaselineOffset(v, lines.Length, False)
            ' Save/Restore in Finally keeps the translate and rotate from leaking into later
            ' drawing, even when drawing throws.
            Dim st As XGraphicsState = _g.Save()
            Try
                _g.TranslateTransform(DX(x), DY(y))
                ' Negated because page y points down, so a counter-clockwise world angle is
                ' clockwise on the page.
                If Math.Abs(angleDeg) > 0.01 Then _g.RotateTransform(-angleDeg)
                For i = 0 To lines.Length - 1
                    ' Empty lines are skipped but still use up their line slot, since the offset
                    ' is based on i.
                    If lines(i).Length = 0 Then Continue For
                    Dim wPt As Double = _g.MeasureString(lines(i), font).Width
                    Dim ox As Double
                    Select Case h
                        Case HAlign.Left : ox = 0.0
                        Case HAlign.Center : ox = -wPt / 2.0
                        Case Else : ox = -wPt
                    End Select
                    ' BaseLineLeft makes ox the left edge and the y value the baseline.
                    _g.DrawString(lines(i), font, brush, ox, first + i * lineSpacing, XStringFormats.BaseLineLeft)
                Next
            Finally
                _g.Restore(st)
            End Try
        End Sub

        ' Transparent images do not come out right in the PDF, so each image is
        ' flattened onto a white background (transparent pixels become white,
        ' exactly what a white page does to the image) and passed on as a PNG
        ' without an alpha channel.  Metafiles are rasterised at four times their
        ' resolution, never larger than 8000 pixels a side.
        Private Shared Function LoadOnWhite(file As String) As XImage
            Dim data As Byte()
            Using src As Image = Image.FromFile(file)
                Dim f As Integer = If(TypeOf src Is Imaging.Metafile, 4, 1)
                ' Metafiles are rasterised at 4× size. Each side is held within 1..8000 pixels.
                Dim w As Integer = Math.Max(1, Math.Min(8000, src.Width * f))
                Dim h As Integer = Math.Max(1, Math.Min(8000, src.Height * f))
                Using bmp As New Bitmap(w, h, Imaging.PixelFormat.Format24bppRgb)
                    ' Scaling the DPI by the same factor keeps the physical size unchanged. The
                    ' floor of 1 avoids a zero resolution.
                    bmp.SetResolution(Math.Max(1.0F, src.HorizontalResolution * f),
                                      Math.Max(1.0F, src.VerticalResolution * f))
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.White)
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.DrawImage(src, New Rectangle(0, 0, w, h))
                    End Using
                    Using ms As New System.IO.MemoryStream()
                        bmp.Save(ms, Imaging.ImageFormat.Png)
                        data = ms.ToArray()
                    End Using
                End Using
            End Using
            ' data is captured, so every call of the factory gets a fresh stream.
            Return XImage.FromStream(Function() New System.IO.MemoryStream(data))
        End Function

        Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                             [file] As String, layer As String,
                             Optional angleRad As Double = 0.0) Implements IDrawSink.DrawImage
            ' Each file is loaded once and cached, failures included, so that a
            ' broken or empty file does not spoil the whole page.
            Dim img As XImage = Nothing
            ' A failed load is stored as Nothing, so the file is not retried and later calls just
            ' skip it.
            If Not _images.TryGetValue([file], img) Then
                Try
                    img = LoadOnWhite([file])
                Catch ex As Exception
                    AppLog.Write("PDF: image {0}: {1}", [file], ex.Message)
                End Try
                _images([file]) = img
            End If
            If img Is Nothing Then Return
            If Math.Abs(angleRad) > 0.000001 Then
                ' Rotated image: anchored at (x1, y1) and turned about that
                ' point in page coordinates.
                Dim wPt As Double = (x2 - x1) * _k, hPt As Double = (y2 - y1) * _k
                If Not (Ok(wPt) AndAlso Ok(hPt) AndAlso Ok(DX(x1)) AndAlso Ok(DY(y1))) _
                        OrElse Math.Abs(wPt) < 0.01 OrElse Math.Abs(hPt) < 0.01 Then Return
                Dim st As XGraphicsState = _g.Save()
                Try
                    _g.TranslateTransform(DX(x1), DY(y1))
                    _g.RotateTransform(-angleRad * 180 / Math.PI)
                    ' Negative sizes are drawn with absolute dimensions and offset, not mirrored.
                    ' -hPt makes the image extend up the page from the anchor; for example, 50 ×
                    ' 30 pt is drawn at (0, -30).
                    _g.DrawImage(img, Math.Min(0, wPt), Math.Min(0, -hPt),
                                 Math.Abs(wPt), Math.Abs(hPt))
                Finally
                    _g.Restore(st)
                End Try
                Return
            End If
            Dim l As Double = Math.Min(DX(x1), DX(x2)), r As Double = Math.Max(DX(x1), DX(x2))
            Dim t As Double = Math.Min(DY(y1), DY(y2)), b As Double = Math.Max(DY(y1), DY(y2))
            If Not (Ok(l) AndAlso Ok(r) AndAlso Ok(t) AndAlso Ok(b)) _
                    OrElse r - l < 0.01 OrElse b - t < 0.01 Then Return
            _g.DrawImage(img, l, t, r - l, b - t)
        End Sub

    End Class

End Namespace
