' SymbolExtents and Extents are drawing sinks that draw nothing and only record bounding boxes.
' SymbolExtents sends every non-text call to a graphics box and text anchors to a text box. While
' InLabel is set, it also sends an estimated rotated text rectangle to a label box. Area prefers
' the graphics box and falls back to the text box, while LabelArea reads only the label box.
' Extents keeps a running min/max of the points each call contributes, such as corners, circle
' squares or arc extremes.
Namespace Render

    ' Bounding box of everything drawn into it, in WORLD millimetres.
    Public Class SymbolExtents
        Implements IDrawSink

        ''' <summary>
        ''' Receives every non-text call. Text never reaches it, so Area sees text only when no
        ''' graphics were drawn.
        ''' </summary>
        Private ReadOnly _graphics As New Extents
        Private ReadOnly _texts As New Extents
        ''' <summary>
        ''' Filled only by AddTextBox, with the four rotated corners of each label text rectangle.
        ''' </summary>
        Private ReadOnly _labels As New Extents
        ''' <summary>
        ''' Read at each DrawText call, so it must be set before the label text is drawn. Text drawn
        ''' while it is False never reaches LabelArea.
        ''' </summary>
        Public Property InLabel As Boolean

        Public Sub New()
        End Sub

        ' Bounds of the INSTRUCTION LABEL TEXT ONLY (circuit label, procedure
        ' number, device reference...).  Everything else — equipment, lines,
        ' borders, ducting, referenced sub-drawings — does not touch this box,
        ' so its centre is the centre of the text block.  Null when the symbol
        ' draws no label.
        Public Function LabelArea() As RectangleF?
            ' Stays empty until a DrawText call with InLabel set and non-empty text has run.
            If _labels.IsEmpty Then Return Nothing
            ' Adds a 0.3 mm margin on every side; a label spanning x 10..20 gives 9.7..20.3.
            Return RectangleF.FromLTRB(CSng(_labels.MinX - 0.3),
                                       CSng(_labels.MinY - 0.3),
                                       CSng(_labels.MaxX + 0.3),
                                       CSng(_labels.MaxY + 0.3))
        End Function

        ' Bounds of all ink in mm, always a little generous so decorative circles
        ' and the like never end up clipped; Nothing when the symbol draws nothing.
        Public Function Area() As RectangleF?
            ' Normally the graphics alone.  When a symbol is nothing but its text
            ' (a row number, a range "40..49", a note...) we DO keep those bounds:
            ' an invisible box would put the text in the wrong place, independent
            ' of how tightly we fit.
            Dim e = If(_graphics.IsEmpty, _texts, _graphics)
            ' Graphics from (0,0) to (10,5) give (-0.75,-0.75)-(10.75,5.75). In the text fallback
            ' only anchor points are present, so the 0.75 margin is all the room the glyphs get.
            If e.IsEmpty Then Return Nothing
            Return RectangleF.FromLTRB(CSng(e.MinX - 0.75), CSng(e.MinY - 0.75),
                                       CSng(e.MaxX + 0.75), CSng(e.MaxY + 0.75))
        End Function

        Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawLine
            _graphics.DrawLine(x1, y1, x2, y2, widthMm, dash, color, layer)
        End Sub
        Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawRect
            _graphics.DrawRect(x1, y1, x2, y2, widthMm, dash, color, layer)
        End Sub
        Public Sub DrawCircle(cx As Double, cy As Double, r As Double,
                              widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawCircle
            _graphics.DrawCircle(cx, cy, r, widthMm, dash, color, layer)
        End Sub
        Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double,
                            h As HAlign, v As VAlign, color As Color, layer As String,
                            Optional style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
            ' Only the anchor point is recorded here, never the glyph size.
            _texts.DrawText(x, y, text, heightMm, angleDeg, h, v, color, layer, style)
            ' Label text is counted twice: its anchor in _texts and its estimated rectangle in
            ' _labels.
            If InLabel Then AddTextBox(_labels, x, y, text, heightMm, angleDeg, h, v, style)
        End Sub

        ' Keeps only the user-visible instruction-label text: conservative glyph
        ' size and aligned bounds from the same text layout used by GDI+/PDF.
        Private Shared Sub AddTextBox(e As Extents,
                                      x As Double, y As Double, text As String,
                                      heightMm As Double, angleDeg As Double,
                                      h As HAlign, v As VAlign,
                                      style As FontStyle)
            ' Empty or missing text adds nothing, so on its own it cannot make LabelArea non-null.
            If String.IsNullOrEmpty(text) Then Return
            ' Environment.NewLine is folded to Chr(10), so both it and bare line feeds start a new
            ' line.
            Dim lines = text.Replace(Environment.NewLine, Chr(10)).
                Split(Chr(10))
            ' Width is that of the widest line; every line is taken to start at the same x offset.
            Dim width = lines.Max(Function(l) TextLayout.Measure(l, heightMm, style))
            Dim lineSpacing As Double = heightMm * 1.5
            ' Two lines at 2.5 mm give 2.5 + 1 × 3.75 = 6.25 mm of total height.
            Dim lineHeight As Double = heightMm +
                                       (lines.Length - 1) * lineSpacing
            ' Horizontal offset of the rectangle from the anchor before rotation: Center gives
            ' -w/2, Left gives 0, and any other value is treated as right-aligned, giving -w.
            Dim left As Double = If(h = HAlign.Center, -width / 2,
                                    If(h = HAlign.Left, 0.0, -width))
            Dim top As Double, bottom As Double
            ' Offsets are measured from the anchor along the text's own vertical axis before
            ' rotation. The Else case places the anchor on the first line: one 2 mm line spans
            ' -0.5 to 2.
            Select Case v
                Case VAlign.Top
                    top = -lineHeight : bottom = 0.0
                Case VAlign.Middle
                    top = -lineHeight / 2 : bottom = lineHeight / 2
                Case VAlign.Bottom
                    top = 0.0 : bottom = lineHeight
                Case Else
                    top = -(lines.Length - 1) * lineSpacing - 0.25 * heightMm
                    bottom = heightMm
            End Select
            ' Each corner (px, py) is rotated by angleDeg about the anchor. At 90° the corner (w,
            ' 0) lands at (x, y + w).
            Dim a = angleDeg * Math.PI / 180.0
            Dim c = Math.Cos(a)
            Dim s = Math.Sin(a)
            For Each px In {left, left + width}
                For Each py In {top, bottom}
                    ' A zero-length line adds exactly one point to e. Width, dash, colour and
                    ' layer are ignored by Extents.
                    e.DrawLine(x + px * c - py * s, y + px * s + py * c,
                               x + px * c - py * s, y + px * s + py * c,
                               0, 0, Color.Empty, Nothing)
                Next
            Next
        End Sub

        Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                             [file] As String, layer As String,
                             Optional angleRad As Double = 0.0) Implements IDrawSink.DrawImage
            ' Images count as graphics, so a symbol made only of an image still gets an Area.
            _graphics.DrawImage(x1, y1, x2, y2, [file], layer, angleRad)
        End Sub
        Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            color As Color, layer As String) Implements IDrawSink.FillRect
            _graphics.FillRect(x1, y1, x2, y2, color, layer)
        End Sub
        Public Sub DrawArc(cx As Double, cy As Double, r As Double,
                           startRad As Double, endRad As Double,
                           widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawArc
            _graphics.DrawArc(cx, cy, r, startRad, endRad, widthMm, dash, color, layer)
        End Sub
        Public Sub FillPolygon(points() As Double, color As Color, layer As String) Implements IDrawSink.FillPolygon
            _graphics.FillPolygon(points, color, layer)
        End Sub

    End Class

    ' Bounding box of all points drawn into it; stroke widths and text sizes
    ' are not taken into account.
    Public Class Extents
        Implements IDrawSink

        ''' <summary>
        ''' Minima start at MaxValue and maxima at MinValue, so the first Add sets all four bounds
        ''' to that point.
        ''' </summary>
        Public MinX As Double = Double.MaxValue,
               MinY As Double = Double.MaxValue,
               MaxX As Double = Double.MinValue,
               MaxY As Double = Double.MinValue

        Public ReadOnly Property IsEmpty As Boolean
            Get
                ' True only before the first Add, because afterwards MinX <= MaxX.
                Return MinX > MaxX
            End Get
        End Property

        Private Sub Add(x As Double, y As Double)
            MinX = Math.Min(MinX, x) : MinY = Math.Min(MinY, y)
            MaxX = Math.Max(MaxX, x) : MaxY = Math.Max(MaxY, y)
        End Sub

        Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawLine
            ' Stroke width is ignored, so thick lines stick out past these bounds.
            Add(x1, y1) : Add(x2, y2)
        End Sub

        Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawRect
            Add(x1, y1) : Add(x2, y2)
        End Sub

        Public Sub DrawCircle(cx As Double, cy As Double, r As Double,
                              widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawCircle
            ' Uses the circle's axis-aligned bounding square.
            Add(cx - r, cy - r) : Add(cx + r, cy + r)
        End Sub

        Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double,
                            h As HAlign, v As VAlign, color As Color, layer As String,
                            Optional style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
            ' Only the anchor point is added; the text's length and height do not count.
            Add(x, y)
        End Sub

        Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                             [file] As String, layer As String,
                             Optional angleRad As Double = 0.0) Implements IDrawSink.DrawImage
            ' A rotated image is turned about (x1, y1), so all four corners are added. With w=10,
            ' h=4 at 90° they are (x1,y1), (x1,y1+10), (x1-4,y1+10) and (x1-4,y1).
            If Math.Abs(angleRad) > 0.000001 Then
                Dim ca As Double = Math.Cos(angleRad)
                Dim sa As Double = Math.Sin(angleRad)
                Dim w As Double = x2 - x1
                Dim h As Double = y2 - y1
                Add(x1, y1)
                Add(x1 + w * ca, y1 + w * sa)
                Add(x1 + w * ca - h * sa, y1 + w * sa + h * ca)
                Add(x1 - h * sa, y1 + h * ca)
                Return
            End If
            ' Without rotation, two opposite corners already fix the box.
            Add(x1, y1) : Add(x2, y2)
        End Sub

        Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            color As Color, layer As String) Implements IDrawSink.FillRect
            Add(x1, y1) : Add(x2, y2)
        End Sub

        Public Sub DrawArc(cx As Double, cy As Double, r As Double,
                           startRad As Double, endRad As Double,
                           widthMm As Double, dash As Integer, color As Color, layer As String) Implements IDrawSink.DrawArc
            ' The end angle is moved past the start, so the sweep runs counter-clockwise from
            ' startRad. Equal angles give a full turn.
            Dim a1 As Double = endRad
            While a1 <= startRad
                a1 += 2 * Math.PI
            End While
            Add(cx + r * Math.Cos(startRad), cy + r * Math.Sin(startRad))
            Add(cx + r * Math.Cos(a1), cy + r * Math.Sin(a1))
            ' The first multiple of π/2 at or after startRad. Each axis crossing before a1 adds an
            ' extreme point the endpoints miss: from -π/4 to π/4, k=0 adds (cx+r, cy).
            Dim k As Double = Math.Ceiling(startRad / (Math.PI / 2))
            While k * Math.PI / 2 < a1
                Dim a As Double = k * Math.PI / 2
                Add(cx + r * Math.Cos(a), cy + r * Math.Sin(a))
                k += 1
            End While
        End Sub

        Public Sub FillPolygon(points() As Double, color As Color, layer As String) Implements IDrawSink.FillPolygon
            ' Values are read as x,y pairs; a trailing odd value is skipped.
            For i = 0 To points.Length - 2 Step 2
                Add(points(i), points(i + 1))
            Next
        End Sub

    End Class

End Namespace
