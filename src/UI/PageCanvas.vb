' Shows one page (sheet) of a drawing in a pannable, zoomable view and turns mouse and key input
' into page events, link clicks and function selection. ShowSheet resets all per-page state and
' fits the page; OnPaint then draws it through the PageRenderer and copies the renderer's link and
' symbol areas, which every later hit test uses. A screen pixel maps to page millimetres through
' _bounds, _scale (pixels per mm) and _panX/_panY, with the page's Y axis pointing up on screen.
' Measuring mode replaces link hovering with snapping to points collected during painting, and
' draws the distance between two clicked points.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports GalriLia.Edb
Imports GalriLia.Model
Imports GalriLia.Render

Namespace UI
    Public Class PageCanvas
        Inherits Control

        Private _renderer As PageRenderer
        Private _sheet As Sheet
        ''' <summary>
        ''' Page extent in millimetres, taken from the renderer in ShowSheet and kept as is when no
        ''' sheet is shown.
        ''' </summary>
        Private _bounds As RectangleF
        ''' <summary>
        ''' Pixels per millimetre; ZoomFit replaces the default, and wheel zooming keeps it within
        ''' 0.2 to 200.
        ''' </summary>
        Private _scale As Double = 2.0
        ''' <summary>
        ''' Pixel position of the page's Left edge; _panY is the pixel row of _bounds.Top, which is
        ''' the page's lower edge on screen because page Y grows upward.
        ''' </summary>
        Private _panX As Double
        Private _panY As Double
        ''' <summary>
        ''' _dragging is set by a left or middle press; _moved only once the pointer has gone more
        ''' than 3 px, so a short press still counts as a click.
        ''' </summary>
        Private _dragging, _moved As Boolean
        Private _dragStart As Point
        ''' <summary>
        ''' Pan values at the press, so dragging sets the pan from the total offset instead of
        ''' adding up each move.
        ''' </summary>
        Private _panStartX, _panStartY As Double

        ' Linkfelder der gerade gezeichneten Seite
        Private _links As New List(Of PageLink)
        ''' <summary>
        ''' Compared by reference in SetHover, so an unchanged hover neither repaints nor raises
        ''' LinkHover again.
        ''' </summary>
        Private _hover As PageLink

        ' Symbolflächen der gerade gezeichneten Seite
        Private _symbols As New List(Of SymbolArea)

        ' Aktuell markierte Funktion (Klick im Seitenfenster und/oder gewählter
        ' Baum-Knoten).
        Private _selected As EdbRecord

        ' Kurzzeitmarkierung eines programmatischen Sprungs (Suche).
        Private _flashPos As PointD?
        ''' <summary>
        ''' Start time in AppLog.TickCount64 units, which PaintFlash and OnFlashTick compare against
        ''' FlashMs.
        ''' </summary>
        Private _flashStart As Long
        Private Const FlashMs As Integer = 1800
        ''' <summary>
        ''' Each tick repaints so the pulse animates; OnFlashTick stops the timer once FlashMs has
        ''' passed.
        ''' </summary>
        Private ReadOnly _flashTimer As New Timer() With {.Interval = 40}

        ' Farbe der Messlinie, der Messpunkte und der Messbeschriftung.
        Public Property MeasureColor As Color = Color.FromArgb(220, 0, 120)

        ' Messmodus: zwei Punkte anklicken -> Abstand.
        Private _measuring As Boolean
        ''' <summary>
        ''' Snap candidates of the current page; OnPaint fills them only in measuring mode, and they
        ''' outlive mode toggles until ShowSheet clears them.
        ''' </summary>
        Private _snaps As List(Of SnapPoint)
        ''' <summary>
        ''' Sheet the snap points were taken from, so a different sheet causes a new collection on
        ''' the next paint.
        ''' </summary>
        Private _snapSheet As Sheet
        ''' <summary>
        ''' Point under the pointer in measuring mode; it is the rubber-band end while only the
        ''' first point is set.
        ''' </summary>
        Private _hoverPt As MeasurePoint?
        Private _measureA As MeasurePoint?
        Private _measureB As MeasurePoint?
        ''' <summary>
        ''' Snap radius in screen pixels; PickMeasurePoint divides it by _scale, so it stays the
        ''' same on screen at any zoom.
        ''' </summary>
        Private Const SnapPixels As Double = 10

        Private ReadOnly _menu As New ContextMenuStrip()
        Private ReadOnly _miMeasure As New ToolStripMenuItem()
        Private ReadOnly _miFit As New ToolStripMenuItem()

        Public Property PaperColor As Color = Color.White

        Public Event MouseMm(x As Double, y As Double)
        Public Event LinkClicked(link As PageLink)
        Public Event LinkHover(link As PageLink)
        Public Event NavigateBack()
        Public Event NavigateForward()

        ' Linksklick ohne Ziehen auf eine Funktion (Nothing, wenn auf eine leere Fläche geklickt wird)
        Public Event SymbolClicked(f As EdbRecord)

        Public Sub New()
            ' Selectable is needed because OnMouseDown calls Focus so that M and Escape reach
            ' OnKeyDown; ResizeRedraw repaints on resize but does not refit the page.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.Selectable Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.FromArgb(60, 60, 60)
            AddHandler _flashTimer.Tick, AddressOf OnFlashTick

            _miMeasure.ShortcutKeyDisplayString = "M"
            ' The menu only shows "M" and "F5" as hints; the M key itself is handled in OnKeyDown.
            AddHandler _miMeasure.Click, Sub() Measuring = Not _measuring
            _miFit.ShortcutKeyDisplayString = "F5"
            AddHandler _miFit.Click, Sub() ZoomFit()
            _menu.Items.AddRange(New ToolStripItem() {_miMeasure, New ToolStripSeparator(), _miFit})
        End Sub

        Public ReadOnly Property Sheet As Sheet
            Get
                Return _sheet
            End Get
        End Property

        ''' <summary>
        ''' Everything tied to the previous page is dropped here; links and symbols stay empty until
        ''' the next paint refills them from the renderer.
        ''' </summary>
        Public Sub ShowSheet(renderer As PageRenderer, sheet As Sheet)
            _renderer = renderer
            _sheet = sheet
            ' Clearing the last logged sheet lets a drawing error be logged again after the page
            ' is shown anew.
            _lastErrorSheet = Nothing
            _links = New List(Of PageLink)()
            _symbols = New List(Of SymbolArea)()
            _selected = Nothing
            SetHover(Nothing)
            StopFlash()
            _snaps = Nothing
            _snapSheet = Nothing
            _measureA = Nothing
            _measureB = Nothing
            _hoverPt = Nothing
            If sheet Is Nothing Then Measuring = False
            ' With no sheet, _bounds keeps its old value, and ZoomFit only repaints the empty
            ' hint.
            If sheet IsNot Nothing Then _bounds = renderer.SheetBounds(sheet)
            ZoomFit()
        End Sub

        ''' <summary>Ansichtszustand (Zoom + Verschiebung).</summary>
        Public Function SaveView() As (Scale As Double, PanX As Double, PanY As Double)
            Return (_scale, _panX, _panY)
        End Function

        ''' <summary>
        ''' A non-positive scale is ignored, because the pixel-to-mm conversions divide by _scale.
        ''' </summary>
        Public Sub RestoreView(view As (Scale As Double, PanX As Double, PanY As Double))
            If _sheet Is Nothing OrElse view.Scale <= 0 Then Return
            _scale = view.Scale
            _panX = view.PanX
            _panY = view.PanY
            Invalidate()
        End Sub

        ''' <summary>
        ''' Fits the page with a 10 px margin on each side, using the smaller axis factor. Example:
        ''' 820×620 px and a 420×297 mm page give scale min(800/420, 600/297) ≈ 1.905, so panX = 10
        ''' and panY ≈ (620 + 565.7) / 2 ≈ 592.9.
        ''' </summary>
        Public Sub ZoomFit()
            If _sheet Is Nothing OrElse Width < 20 OrElse Height < 20 Then Invalidate() : Return
            _scale = Math.Min((Width - 20) / _bounds.Width, (Height - 20) / _bounds.Height)
            _panX = (Width - _bounds.Width * _scale) / 2
            ' panY is the page's bottom edge on screen, so half of the page height is added rather
            ' than subtracted.
            _panY = (Height + _bounds.Height * _scale) / 2
            Invalidate()
        End Sub

        ' markiert eine (andere) Funktion, z.B. ausgewählter Baum-Knoten
        Public Sub SelectFunction(f As EdbRecord)
            _selected = f
            Invalidate()
        End Sub

        ' kurzzeitige Hervorhebung eines Punkts (Suchtreffer)
        Public Sub Flash(pos As PointD)
            _flashPos = pos
            _flashStart = AppLog.TickCount64
            ' Calling Flash again restarts the 1800-count pulse at the new position.
            _flashTimer.Start()
            Invalidate()
        End Sub

        Private Sub StopFlash()
            _flashTimer.Stop()
            _flashPos = Nothing
        End Sub

        Private Sub OnFlashTick(sender As Object, e As EventArgs)
            ' Repaints once more after stopping, so the ring disappears.
            If AppLog.TickCount64 - _flashStart > FlashMs Then StopFlash()
            Invalidate()
        End Sub

        ''' <summary>
        ''' The inverse of ToPxX/ToPxY; the Y pair subtracts because screen Y grows downward while
        ''' page Y grows upward.
        ''' </summary>
        Private Function ToMmX(px As Integer) As Double
            Return _bounds.Left + (px - _panX) / _scale
        End Function

        Private Function ToMmY(py As Integer) As Double
            Return _bounds.Top + (_panY - py) / _scale
        End Function

        Private Function ToPxX(mm As Double) As Single
            Return CSng(_panX + (mm - _bounds.Left) * _scale)
        End Function

        ''' <summary>
        ''' A rectangle's MaxY therefore maps to its upper pixel row, which is why the paint methods
        ''' take y1 from MaxY.
        ''' </summary>
        Private Function ToPxY(mm As Double) As Single
            Return CSng(_panY - (mm - _bounds.Top) * _scale)
        End Function

        Public ReadOnly Property SelectedFunction As EdbRecord
            Get
                Return _selected
            End Get
        End Property

        ''' <summary>
        ''' Among overlapping symbol areas the smallest is chosen, so a small symbol inside a larger
        ''' one can still be hit. The result depends on the areas stored by the last successful
        ''' paint.
        ''' </summary>
        Private Function SymbolAt(p As Point) As SymbolArea
            If _sheet Is Nothing OrElse _symbols.Count = 0 OrElse _scale <= 0 _
               Then Return Nothing
            Dim mx = ToMmX(p.X), my = ToMmY(p.Y)
            Return _symbols.Where(Function(s) s.Contains(mx, my)) _
                           .OrderBy(Function(s) s.Area).FirstOrDefault()
        End Function

        ' kleinstes Linkfeld unter dem Mauszeiger
        Private Function LinkAt(p As Point) As PageLink
            If _sheet Is Nothing OrElse _links.Count = 0 OrElse _scale <= 0 Then Return Nothing
            Dim mx = ToMmX(p.X), my = ToMmY(p.Y)
            Return _links.Where(Function(l) l.Contains(mx, my)) _
                         .OrderBy(Function(l) l.Area).FirstOrDefault()
        End Function

        Private Sub SetHover(link As PageLink)
            ' Reference comparison keeps repeated mouse moves over the same link from raising
            ' LinkHover and repainting each time.
            If link Is _hover Then Return
            _hover = link
            ' While dragging, the SizeAll cursor set by OnMouseMove is left in place.
            If Not _dragging Then Cursor = If(_measuring, Cursors.Cross, If(link Is Nothing, Cursors.Default, Cursors.Hand))
            RaiseEvent LinkHover(link)
            Invalidate()
        End Sub

        ' Seite, deren Zeichenfehler bereits protokolliert wurde.
        Private _lastErrorSheet As Sheet

        ''' <summary>
        ''' Draws the background, a 4 px offset shadow, the paper, the page, then the overlays. The
        ''' overlays are drawn even when page rendering fails.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(BackColor)
            If _sheet Is Nothing OrElse _renderer Is Nothing Then
                TextRenderer.DrawText(e.Graphics, Lang.GetText("Canvas.Empty", "Open an EPLAN project (.zw1) and select a page"),
                                      Font, ClientRectangle, Color.Silver, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Return
            End If
            Dim px As Single = CSng(_panX), py As Single = CSng(_panY)
            Dim pw As Single = CSng(_bounds.Width * _scale), ph As Single = CSng(_bounds.Height * _scale)
            Using sh As New SolidBrush(Color.FromArgb(35, 35, 35))
                ' The shadow's upper edge is py - ph because py is the page's bottom edge on
                ' screen.
                e.Graphics.FillRectangle(sh, px + 4, py - ph + 4, pw, ph)
            End Using
            Using bg As New SolidBrush(PaperColor)
                e.Graphics.FillRectangle(bg, px, py - ph, pw, ph)
            End Using

            Try
                Using sink As New GdiSink(e.Graphics, _scale, _bounds.Left, _bounds.Top, _panX, _panY)
                    ' Fangpunkte nur im aktiven Messmodus und nur einmal je Seite sammeln.
                    Dim collector = If(_measuring AndAlso (_snaps Is Nothing OrElse _snapSheet IsNot _sheet),
                                       New SnapCollector(_renderer), Nothing)
                    ' When snap points are needed, a TeeSink passes each drawing call to both the
                    ' screen sink and the collector, so one render pass does both jobs.
                    _renderer.Render(_sheet, If(collector IsNot Nothing, New TeeSink(sink, collector), CType(sink, IDrawSink)))
                    If collector IsNot Nothing Then
                        _snaps = collector.Points
                        _snapSheet = _sheet
                    End If
                End Using
                ' Hit-testing relies on these copies; if Render throws, the lists from the last
                ' successful paint (or the empty ones from ShowSheet) remain.
                _links = _renderer.Links.ToList()
                _symbols = _renderer.Symbols.ToList()
            Catch ex As Exception
                ' Zeichenfehler dürfen die Oberfläche nicht zerlegen; je Seite
                ' wird der Fehler nur einmal protokolliert.
                If _sheet IsNot _lastErrorSheet Then
                    AppLog.WriteError("Paint sheet " & _sheet.Name, ex)
                    _lastErrorSheet = _sheet
                End If
                TextRenderer.DrawText(e.Graphics,
                    Lang.GetText("Canvas.DrawError", "Drawing error: {0}", ex.Message),
                    Font, New Point(10, 10), Color.OrangeRed)
            End Try
            ' Order sets stacking: selection, then link hover, flash ring and measurement on top.
            PaintSelection(e.Graphics)
            PaintHover(e.Graphics)
            PaintFlash(e.Graphics)
            PaintMeasure(e.Graphics)
        End Sub

        ' leichte Rahmen um markierte Funktionen
        Private Sub PaintSelection(g As Graphics)
            If _selected Is Nothing Then Return
            ' Matches by record reference, so every symbol area of the selected function is
            ' framed, labels with a thinner pen.
            For Each s In _symbols.Where(Function(x) x.FunctionRecord Is _selected)
                Dim x1 = ToPxX(s.MinX), x2 = ToPxX(s.MaxX)
                ' MaxY gives the upper pixel row y1 and MinY the lower y2, so the rectangle height
                ' is positive.
                Dim y1 = ToPxY(s.MaxY), y2 = ToPxY(s.MinY)
                Using b As New SolidBrush(Color.FromArgb(28, 255, 140, 0))
                    g.FillRectangle(b, x1, y1, x2 - x1, y2 - y1)
                End Using
                Using pen As New Pen(Color.FromArgb(220, 255, 140, 0), If(s.IsLabel, 1, 2))
                    pen.DashStyle = DashStyle.Dash
                    g.DrawRectangle(pen, x1, y1, x2 - x1, y2 - y1)
                End Using
            Next
        End Sub

        Private Sub PaintHover(g As Graphics)
            If _hover Is Nothing Then Return
            Dim x1 = ToPxX(_hover.MinX), x2 = ToPxX(_hover.MaxX)
            Dim y1 = ToPxY(_hover.MaxY), y2 = ToPxY(_hover.MinY)
            Using b As New SolidBrush(Color.FromArgb(50, 0, 120, 215))
                g.FillRectangle(b, x1, y1, x2 - x1, y2 - y1)
            End Using
            Using pen As New Pen(Color.FromArgb(160, 0, 120, 215), 1)
                g.DrawRectangle(pen, x1, y1, x2 - x1, y2 - y1)
            End Using
        End Sub

        ' Puls-Ring um eine gesuchte Stelle (blendet mit der Zeit aus)
        Private Sub PaintFlash(g As Graphics)
            If _flashPos Is Nothing Then Return
            ' t runs from 0 to 1 across FlashMs; past 1 nothing is drawn even if the timer has not
            ' stopped yet.
            Dim t = (AppLog.TickCount64 - _flashStart) / CDbl(FlashMs)
            If t > 1.0 Then Return
            Dim x = ToPxX(_flashPos.Value.X), y = ToPxY(_flashPos.Value.Y)
            ' Base radius is 8 px per mm scale but at least 14 px, pulsing ±25% with sin(6πt),
            ' that is three pulses. Example: scale 2 gives 16 px, and at t = 1/12 it is 20 px.
            Dim r As Single = CSng(Math.Max(14, 8 * _scale) * (1.0 + 0.25 * Math.Sin(t * Math.PI * 6)))
            ' Opacity fades linearly, e.g. t = 0.5 gives alpha 128 (127.5 rounded).
            Dim a = CInt(255 * (1 - t))
            Dim sm = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using pen As New Pen(Color.FromArgb(a, 255, 140, 0), 3)
                g.DrawEllipse(pen, x - r, y - r, 2 * r, 2 * r)
            End Using
            g.SmoothingMode = sm
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If _sheet Is Nothing Then Return
            ' One wheel step zooms by 1.25 or 0.8; after clamping, f is recomputed as the real
            ' ratio, e.g. 199 → 200 gives f ≈ 1.005.
            Dim f = If(e.Delta > 0, 1.25, 0.8)
            Dim newScale = Math.Max(0.2, Math.Min(200, _scale * f))
            f = newScale / _scale
            ' Scaling the pointer-to-pan offset by f keeps the page point under the pointer fixed:
            ' its pixel is pan + k·scale before and e.X after.
            _panX = e.X - (e.X - _panX) * f
            _panY = e.Y - (e.Y - _panY) * f
            _scale = newScale
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Takes focus so the M and Escape keys work after clicking into the page.
            Focus()
            Select Case e.Button
                Case MouseButtons.Left, MouseButtons.Middle
                    ' The middle button also pans, but only a left release without movement counts
                    ' as a click.
                    _dragging = True : _moved = False
                    _dragStart = e.Location : _panStartX = _panX : _panStartY = _panY
                Case MouseButtons.XButton1
                    RaiseEvent NavigateBack()
                Case MouseButtons.XButton2
                    RaiseEvent NavigateForward()
            End Select
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _dragging Then
                ' A 3 px threshold separates a click from a drag; panning starts only after it is
                ' crossed.
                If Not _moved AndAlso (Math.Abs(e.X - _dragStart.X) > 3 OrElse Math.Abs(e.Y - _dragStart.Y) > 3) Then
                    _moved = True : Cursor = Cursors.SizeAll
                End If
                If _moved Then
                    _panX = _panStartX + (e.X - _dragStart.X)
                    _panY = _panStartY + (e.Y - _dragStart.Y)
                    Invalidate()
                End If
            ElseIf _measuring Then
                _hoverPt = PickMeasurePoint(e.Location)
                Invalidate()
            Else
                SetHover(LinkAt(e.Location))
            End If
            ' Raised on every move while a sheet is shown, including during drags and in measuring
            ' mode.
            If _sheet IsNot Nothing AndAlso _scale > 0 Then RaiseEvent MouseMm(ToMmX(e.X), ToMmY(e.Y))
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            ' Must be computed before the drag flags are reset on the next line.
            Dim click = _dragging AndAlso Not _moved AndAlso e.Button = MouseButtons.Left
            _dragging = False : _moved = False
            Cursor = If(_measuring, Cursors.Cross, Cursors.Default)
            ' The right button never starts a drag, so its release only opens the menu.
            If e.Button = MouseButtons.Right Then ShowMenu(e.Location) : Return
            If click AndAlso _measuring Then MeasureClick(e.Location) : Return
            If click Then
                Dim l = LinkAt(e.Location)
                If l IsNot Nothing Then
                    SetHover(Nothing)
                    RaiseEvent LinkClicked(l)
                    Return
                Else
                    ' Funktionssymbol unter dem Klick markieren (eine leere Fläche
                    ' hebt die Auswahl auf) und die Auswahl melden
                    Dim f = SymbolAt(e.Location)?.FunctionRecord
                    ' A click on empty space gives Nothing and clears the selection.
                    If f IsNot _selected Then _selected = f : Invalidate()
                    ' Raised even when the selection did not change, so listeners also see
                    ' repeated clicks on the same function.
                    RaiseEvent SymbolClicked(f)
                End If
            End If
            ' Refreshes the hover after a drag or click, because no hover updates were done while
            ' dragging.
            If Not _measuring Then SetHover(LinkAt(e.Location))
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            ' During a drag the pointer may leave and come back, so the hover is kept.
            If Not _dragging Then SetHover(Nothing)
            If _hoverPt IsNot Nothing Then _hoverPt = Nothing : Invalidate()
        End Sub

        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e)
            If Not _measuring Then ZoomFit()
        End Sub

        ' Escape im Messmodus selbst behandeln
        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            ' Escape is normally preprocessed as a dialog key; claiming it here lets OnKeyDown see
            ' it while measuring.
            If keyData = Keys.Escape AndAlso _measuring Then Return True
            Return MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled Then Return
            Select Case e.KeyCode
                Case Keys.Escape
                    ' The first Escape discards the started or finished measurement, and a second
                    ' one leaves measuring mode.
                    If _measuring Then
                        If _measureA IsNot Nothing Then
                            _measureA = Nothing
                            _measureB = Nothing
                            Invalidate()
                        Else
                            Measuring = False
                        End If
                        e.Handled = True
                    End If
                Case Keys.M
                    ' Only the bare M key toggles, so shortcuts with modifiers are left to other
                    ' handlers.
                    If _sheet IsNot Nothing AndAlso e.Modifiers = Keys.None Then
                        Measuring = Not _measuring
                        e.Handled = True
                    End If
            End Select
        End Sub

        Private Sub ShowMenu(at As Point)
            _miMeasure.Text = Lang.GetText("Canvas.Menu.Measure", "Measure")
            ' Text and state are set on each opening, so the menu follows the current language and
            ' mode.
            _miMeasure.Checked = _measuring
            _miMeasure.Enabled = _sheet IsNot Nothing
            _miFit.Text = Lang.GetText("Canvas.Menu.Fit", "Zoom to fit")
            _miFit.Enabled = _sheet IsNot Nothing
            _menu.Show(Me, at)
        End Sub

        ' Messmodus umschalten: eigener Maus-Modus; Punkte fangen End-, Mittel-
        ' und Zentrumspunkte der gezeichneten Grafik.
        Public Property Measuring As Boolean
            Get
                Return _measuring
            End Get
            Set(value As Boolean)
                ' Every change discards measured points; snap points are kept and collected on the
                ' next paint if missing.
                If value = _measuring Then Return
                _measuring = value
                _measureA = Nothing
                _measureB = Nothing
                _hoverPt = Nothing
                ' Entering the mode clears the link hover because links are not hit-tested while
                ' measuring.
                If value Then SetHover(Nothing)
                Cursor = If(value, Cursors.Cross, Cursors.Default)
                Invalidate()
            End Set
        End Property

        Private Sub MeasureClick(at As Point)
            Dim pt = PickMeasurePoint(at)
            If pt Is Nothing Then Return
            ' A click after a finished measurement starts a new one with this point as A.
            If _measureA Is Nothing OrElse _measureB IsNot Nothing Then
                _measureA = pt : _measureB = Nothing
            Else
                _measureB = pt
            End If
            Invalidate()
        End Sub

        ''' <summary>
        ''' A picked page point in mm with its snap kind (None for a free point) and the factor
        ''' taken from the snap data.
        ''' </summary>
        Private Structure MeasurePoint
            Public X As Double
            Public Y As Double
            Public Kind As SnapKind
            Public Factor As Double
        End Structure

        Private Function PickMeasurePoint(p As Point) As MeasurePoint?
            If _sheet Is Nothing OrElse _scale <= 0 Then Return Nothing
            ' Same conversion as ToMmX/ToMmY.
            Dim mx = _bounds.Left + (p.X - _panX) / _scale
            Dim my = _bounds.Top + (_panY - p.Y) / _scale
            ' Clicks more than 1 mm outside the page yield no point, so MeasureClick ignores them.
            If mx < _bounds.Left - 1 OrElse mx > _bounds.Right + 1 _
               OrElse my < _bounds.Top - 1 OrElse my > _bounds.Bottom + 1 Then Return Nothing

            Dim best As SnapPoint? = Nothing
            Dim bestD = Double.MaxValue
            Dim near As SnapPoint? = Nothing
            Dim nearD = Double.MaxValue
            If _snaps IsNot Nothing Then
                ' Snap radius in mm, e.g. 10 px at scale 2 is 5 mm.
                Dim r = SnapPixels / _scale
                For Each s In _snaps
                    Dim dx = s.X - mx, dy = s.Y - my
                    Dim d = Math.Sqrt(dx * dx + dy * dy)
                    ' The nearest snap at any distance is tracked only to give a free point its
                    ' factor.
                    If d < nearD Then nearD = d : near = s
                    If d > r Then Continue For
                    ' Bei (fast) gleichem Abstand End- und Zentrumspunkte
                    ' gegenüber Mittelpunkten bevorzugen.
                    Dim tie = Math.Abs(d - bestD) * _scale <= 1.5
                    ' A candidate replaces the best only if it is over 1.5 px closer, or if it
                    ' lies within 1.5 px of it and replaces a Middle point with a non-Middle
                    ' point. Example at scale 2: Middle at 3.0 mm, then an end point at 3.4 mm
                    ' (0.8 px apart) takes over; a later end point at 2.9 mm does not. Among
                    ' near-equal points, the earlier one in the list therefore wins.
                    If d < bestD - 1.5 / _scale OrElse
                       (tie AndAlso best.HasValue AndAlso best.Value.Kind = SnapKind.Middle AndAlso
                        s.Kind <> SnapKind.Middle) Then
                        bestD = d : best = s
                    End If
                Next
            End If
            If best.HasValue Then
                Return New MeasurePoint With {.X = best.Value.X, .Y = best.Value.Y,
                                              .Kind = best.Value.Kind, .Factor = best.Value.Factor}
            End If
            ' With no snap in range, the raw pointer position is used, with factor 1 when there
            ' are no snap points at all.
            Return New MeasurePoint With {.X = mx, .Y = my, .Kind = SnapKind.None,
                                          .Factor = If(near Is Nothing, 1.0, near.Value.Factor)}
        End Function

        ''' <summary>
        ''' Factor for the measured distance: the shared one if both agree, otherwise one that
        ''' differs from 1 wins, A's first. Example: (1, 50) gives 50; (20, 50) gives 20.
        ''' </summary>
        Private Shared Function MeasureFactorOf(a As MeasurePoint, b As MeasurePoint) As Double
            If Math.Abs(a.Factor - b.Factor) < 0.000001 Then Return a.Factor
            If Math.Abs(a.Factor - 1.0) < 0.000001 Then Return b.Factor
            Return a.Factor
        End Function

        Private Shared Function MmText(v As Double) As String
            Return v.ToString("0.0", Globalization.CultureInfo.CurrentCulture) & " mm"
        End Function

        Private Sub PaintMeasure(g As Graphics)
            If Not _measuring OrElse _sheet Is Nothing Then Return
            Dim sm = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim a = _measureA
            ' With only A set, the hover point acts as B, so the line follows the pointer; with no
            ' A nothing is drawn.
            Dim b = If(_measureB, If(a Is Nothing, Nothing, _hoverPt))
            If a IsNot Nothing AndAlso b IsNot Nothing Then
                Using p As New Pen(MeasureColor, 2)
                    g.DrawLine(p, ToPxX(a.Value.X), ToPxY(a.Value.Y), ToPxX(b.Value.X), ToPxY(b.Value.Y))
                End Using
            End If
            ' Only fixed points get the measure colour; the hover point is marked separately.
            For Each pt In {a, _measureB}
                If pt IsNot Nothing Then DrawMarker(g, pt.Value, MeasureColor)
            Next
            ' The green hover marker is shown only while a point can still be picked for the
            ' current measurement.
            If _hoverPt IsNot Nothing AndAlso _measureB Is Nothing Then _
                DrawMarker(g, _hoverPt.Value, Color.FromArgb(0, 150, 60))
            If a IsNot Nothing AndAlso b IsNot Nothing Then
                Dim f = MeasureFactorOf(a.Value, b.Value)
                Dim dx = b.Value.X - a.Value.X, dy = b.Value.Y - a.Value.Y
                Dim d = Math.Sqrt(dx * dx + dy * dy)
                ' Values are scaled by the factor. Example: A(10,10), B(13,14) and f = 50 give
                ' "250.0 mm" and ΔX 150.0 / ΔY 200.0.
                Dim lines As New List(Of String) From {
                    MmText(d * f),
                    "ΔX " & MmText(Math.Abs(dx) * f) & "   ΔY " & MmText(Math.Abs(dy) * f)
                }
                ' For factors other than 1, the unscaled paper distance is added, e.g. "Scale
                ' 1:50, on paper 5.0 mm".
                If Math.Abs(f - 1.0) > 0.000001 Then _
                    lines.Add(Lang.GetText("Canvas.Measure.Scale", "Scale 1:{0}, on paper {1}",
                                     f.ToString("0.##", Globalization.CultureInfo.CurrentCulture), MmText(d)))
                ' The label is placed 10 px right of and below the line's midpoint; DrawLabel
                ' moves it back into view.
                DrawLabel(g, (ToPxX(a.Value.X) + ToPxX(b.Value.X)) / 2 + 10,
                          (ToPxY(a.Value.Y) + ToPxY(b.Value.Y)) / 2 + 10, lines, MeasureColor)
            End If
            ' Shown on every paint in measuring mode as a reminder of how to leave it.
            DrawLabel(g, 8, 8,
                      {Lang.GetText("Canvas.Measure.Hint", "Measure: click two points (Esc to stop)")}.ToList(),
                      Color.FromArgb(60, 60, 60))
            g.SmoothingMode = sm
        End Sub

        Private Sub DrawMarker(g As Graphics, pt As MeasurePoint, c As Color)
            Dim x = ToPxX(pt.X), y = ToPxY(pt.Y)
            Const k As Single = 4.5F
            ' The white halo is drawn under each marker so it stays visible on light and dark
            ' drawing content.
            Using halo As New Pen(Color.White, 3.5F), pen As New Pen(c, 1.6F), fill As New SolidBrush(c)
                Select Case pt.Kind
                    Case SnapKind.Centre
                        For Each p In {halo, pen}
                            ' Centre points get a circle with a cross; Middle a filled triangle,
                            ' EndPoint a filled square, free points a hollow square.
                            g.DrawEllipse(p, x - k - 1, y - k - 1, 11, 11)
                            g.DrawLine(p, x - k - 4, y, x + k + 4, y)
                            g.DrawLine(p, x, y - k - 4, x, y + k + 4)
                        Next
                    Case SnapKind.Middle
                        Dim tri = New PointF() {New PointF(x, y - k - 1), New PointF(x + k + 1, y + k), New PointF(x - k - 1, y + k)}
                        g.DrawPolygon(halo, tri)
                        g.FillPolygon(fill, tri)
                    Case SnapKind.EndPoint
                        g.DrawRectangle(halo, x - k, y - k, 9, 9)
                        g.FillRectangle(fill, x - k, y - k, 9, 9)
                    Case Else
                        g.DrawRectangle(halo, x - k, y - k, 9, 9)
                        g.DrawRectangle(pen, x - k, y - k, 9, 9)
                End Select
            End Using
        End Sub

        Private Sub DrawLabel(g As Graphics, x As Single, y As Single, lines As List(Of String), c As Color)
            Dim lh = Font.Height
            Dim w = 0
            For Each s In lines
                w = Math.Max(w, TextRenderer.MeasureText(g, s, Font, Size.Empty, TextFormatFlags.NoPadding).Width)
            Next
            ' Box size: widest line plus 6 px each side, and one font height per line plus 4 px
            ' above and below.
            Dim bw = w + 12, bh = lh * lines.Count + 8
            ' Keeps the box 2 px inside the client area; if it is larger than the client, Math.Max
            ' pins it to 2.
            x = Math.Max(2, Math.Min(x, CSng(ClientSize.Width - bw - 2)))
            y = Math.Max(2, Math.Min(y, CSng(ClientSize.Height - bh - 2)))
            Using fill As New SolidBrush(Color.FromArgb(235, 255, 255, 255)), pen As New Pen(c)
                g.FillRectangle(fill, x, y, bw, bh)
                g.DrawRectangle(pen, x, y, bw, bh)
            End Using
            For i = 0 To lines.Count - 1
                TextRenderer.DrawText(g, lines(i), Font, New Point(CInt(x) + 6, CInt(y) + 4 + lh * i),
                                      Color.FromArgb(30, 30, 30), TextFormatFlags.NoPadding)
            Next
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The timer and menu are created and owned by this control, so it disposes them here.
            If disposing Then
                _flashTimer.Dispose()
                _menu.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
