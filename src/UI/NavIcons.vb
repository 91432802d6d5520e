' Builds the image list for the navigation tree and maps model objects to its image keys. Create
' reads the owner's DPI and sizes the images from the 20×16 design grid. It renders each icon by
' handing a painter to Draw, which scales the canvas so painters work in grid units; Centred also
' shifts square 16-unit designs into the middle of the wider grid. PartKey, StructureKey and
' PageKey turn a part, a structure kind or a page type into one of the string keys registered in
' Create, so the keys on both sides must stay identical. PartKey consults DoorSide, which picks a
' door variant from where a door sits among the other doors under the same kind-179 ancestor.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports GalriLia.Model

Namespace UI
''' <summary>
''' 左侧导航树的矢量图标：在 20×16 的网格上绘制，按 DPI 放大画布后渲染成位图，
''' 加入 ImageList；并提供构件、页面和结构类型到图标键的映射。
''' </summary>
Public NotInheritable Class NavIcons
    ''' <summary>
    ''' Private constructor prevents creating instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Design grid in logical units. Painters use coordinates in 0..20 by 0..16. Changing these
    ''' values changes both the bitmap size in Create and the mapping in Draw, while the painters'
    ''' hard-coded coordinates stay as they are.
    ''' </summary>
    Private Const GridW As Single = 20.0F
    Private Const GridH As Single = 16.0F

    ''' <summary>
    ''' Badge fill colours for the structure keys and the odc badge. LocColor is also reused as the
    ''' stroke of the model page and as the translucent fill of the surface icon.
    ''' </summary>
    Private Shared ReadOnly FctColor As Color = Color.FromArgb(230, 130, 20)
    Private Shared ReadOnly LocColor As Color = Color.FromArgb(40, 110, 210)
    Private Shared ReadOnly DocColor As Color = Color.FromArgb(50, 150, 90)
    Private Shared ReadOnly OdcColor As Color = Color.FromArgb(140, 80, 190)
    Private Shared ReadOnly StructColor As Color = Color.FromArgb(110, 110, 110)
    ''' <summary>
    ''' Outline and under-edge shadow of the page sheet that every page and form icon gets through
    ''' DrawSheet.
    ''' </summary>
    Private Shared ReadOnly SheetBorder As Color = Color.FromArgb(85, 85, 85)
    Private Shared ReadOnly SheetShadow As Color = Color.FromArgb(180, 180, 180)
    ''' <summary>
    ''' Shared outline colour for the 3D part painters: cubes, slabs, doors, rails, hinges, holes
    ''' and terminals.
    ''' </summary>
    Private Shared ReadOnly Edge3D As Color = Color.FromArgb(55, 55, 55)

    ''' <summary>
    ''' owner is used only to read the horizontal DPI through a temporary Graphics. The scale never
    ''' drops below 1, so displays under 96 DPI still get 20×16 images. Example: at 144 DPI the
    ''' scale is 1.5, giving 30×24 bitmaps; at 120 DPI it is 1.25, giving 25×20.
    ''' </summary>
    Public Shared Function Create(owner As Control) As ImageList
        Dim scale As Double
        Using g = owner.CreateGraphics()
            scale = Math.Max(1.0, g.DpiX / 96.0)
        End Using
        ' CInt rounds to the nearest integer, so a scale of 1.75 gives 35×28 pixels. Draw derives
        ' its transform from these rounded sizes, so the grid always fills the bitmap exactly.
        Dim w As Integer = CInt(GridW * scale)
        Dim h As Integer = CInt(GridH * scale)
        ' 32-bit depth keeps the per-pixel alpha of the transparent bitmaps, so anti-aliased edges
        ' blend with the tree background. ImageSize equals the size of the bitmaps Draw produces
        ' from the same w and h.
        Dim imgs As New ImageList With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New Size(w, h)}
        ' Square designs are wrapped in Centred because they are drawn inside a 16-unit square.
        ' They need the 2-unit shift to sit in the middle of the 20-unit width.
        imgs.Images.Add("project", Draw(w, h, Centred(AddressOf DrawProject)))
        imgs.Images.Add("folder", Draw(w, h, Centred(AddressOf DrawFolder)))
        ' The badges differ only in fill colour and sign. The struct badge passes an empty sign,
        ' which DrawBadge renders as a white dot instead of text.
        imgs.Images.Add("fct", Draw(w, h, Centred(Sub(g) DrawBadge(g, FctColor, "="))))
        imgs.Images.Add("loc", Draw(w, h, Centred(Sub(g) DrawBadge(g, LocColor, "+"))))
        imgs.Images.Add("doc", Draw(w, h, Centred(Sub(g) DrawBadge(g, DocColor, "&"))))
        imgs.Images.Add("struct", Draw(w, h, Centred(Sub(g) DrawBadge(g, StructColor, ""))))
        imgs.Images.Add("odc", Draw(w, h, Centred(Sub(g) DrawBadge(g, OdcColor, "A"))))
        imgs.Images.Add("device", Draw(w, h, Centred(AddressOf DrawDevice)))
        ' Page-shaped icons are not centred, because DrawSheet already uses almost the full
        ' 20-unit width (x 1.5 to 18.5).
        imgs.Images.Add("form", Draw(w, h, AddressOf DrawForm))
        imgs.Images.Add("page", Draw(w, h, AddressOf DrawSheet))
        imgs.Images.Add("page_ml", Draw(w, h, AddressOf DrawPageMultiLine))
        imgs.Images.Add("page_model", Draw(w, h, AddressOf DrawPageModel))
        imgs.Images.Add("page_sl", Draw(w, h, AddressOf DrawPageSingleLine))
        imgs.Images.Add("page_list", Draw(w, h, AddressOf DrawPageList))
        imgs.Images.Add("page_panel", Draw(w, h, AddressOf DrawPagePanel))
        imgs.Images.Add("page_pid", Draw(w, h, AddressOf DrawPagePid))
        imgs.Images.Add("page_cable", Draw(w, h, AddressOf DrawPageCable))
        imgs.Images.Add("page_topo", Draw(w, h, AddressOf DrawPageTopology))
        imgs.Images.Add("page_overview", Draw(w, h, AddressOf DrawPageOverview))
        imgs.Images.Add("page_fluid", Draw(w, h, AddressOf DrawPageFluid))
        imgs.Images.Add("page_drawing", Draw(w, h, AddressOf DrawPageDrawing))
        ' 3D 矢量构件
        imgs.Images.Add("l3_space", Draw(w, h, Centred(AddressOf DrawSpace3D)))
        imgs.Images.Add("l3_enclosure", Draw(w, h, Centred(AddressOf DrawEnclosure3D)))
        imgs.Images.Add("l3_door", Draw(w, h, Centred(Sub(g) DrawDoor3D(g, 0))))          ' 双开
        imgs.Images.Add("l3_door_left", Draw(w, h, Centred(Sub(g) DrawDoor3D(g, -1))))    ' 左铰
        imgs.Images.Add("l3_door_right", Draw(w, h, Centred(Sub(g) DrawDoor3D(g, 1))))    ' 右铰
        ' Panel and plate share the slab painter and differ only in colour and holes, mirroring
        ' the cat = 3 split that PartKey applies to mid 15100.
        imgs.Images.Add("l3_panel", Draw(w, h, Centred(Sub(g) DrawSlab3D(g, Color.FromArgb(150, 150, 150), False))))
        imgs.Images.Add("l3_plate", Draw(w, h, Centred(Sub(g) DrawSlab3D(g, Color.FromArgb(200, 210, 222), True))))
        ' The profile reuses the plain cube with a deep offset of 4. Its side reaches x + w + d =
        ' 3 + 9 + 4 = 16, the right edge of the centred square.
        imgs.Images.Add("l3_profile", Draw(w, h, Centred(Sub(g) DrawCube3D(g, 3, 3, 9, 9, 4, Color.FromArgb(80, 80, 80)))))
        imgs.Images.Add("l3_surface", Draw(w, h, Centred(AddressOf DrawSurface3D)))
        imgs.Images.Add("l3_device", Draw(w, h, Centred(AddressOf DrawDevice3D)))
        imgs.Images.Add("l3_duct", Draw(w, h, Centred(AddressOf DrawDuct3D)))
        imgs.Images.Add("l3_rail", Draw(w, h, Centred(AddressOf DrawRail3D)))
        imgs.Images.Add("l3_busbar", Draw(w, h, Centred(AddressOf DrawBusbar3D)))
        imgs.Images.Add("l3_hinge", Draw(w, h, Centred(AddressOf DrawHinge3D)))
        imgs.Images.Add("l3_area", Draw(w, h, Centred(AddressOf DrawArea3D)))
        imgs.Images.Add("l3_hole", Draw(w, h, Centred(AddressOf DrawHole3D)))
        imgs.Images.Add("l3_path", Draw(w, h, Centred(AddressOf DrawPath3D)))
        imgs.Images.Add("l3_point", Draw(w, h, Centred(AddressOf DrawPoint3D)))
        ' The same painter serves the single wire and the bundle. The flag switches between one
        ' thick core and three thinner, offset cores.
        imgs.Images.Add("l3_wire", Draw(w, h, Centred(Sub(g) DrawWire3D(g, False))))
        imgs.Images.Add("l3_wires", Draw(w, h, Centred(Sub(g) DrawWire3D(g, True))))
        imgs.Images.Add("l3_cable", Draw(w, h, Centred(AddressOf DrawCable3D)))
        imgs.Images.Add("l3_strip", Draw(w, h, Centred(AddressOf DrawTerminalStrip3D)))
        imgs.Images.Add("l3_terminal", Draw(w, h, Centred(AddressOf DrawTerminal3D)))
        imgs.Images.Add("l3_plc", Draw(w, h, Centred(AddressOf DrawPlcCard3D)))
        imgs.Images.Add("l3_lock", Draw(w, h, Centred(AddressOf DrawLock3D)))
        imgs.Images.Add("l3_gland", Draw(w, h, Centred(AddressOf DrawGland3D)))
        Return imgs
    End Function

    ''' <summary>
    ''' Checks the part's Kind first. For unlisted kinds it runs, in order: placement tests, the
    ''' parent's kind, door detection, and finally record values 61381 (mid) and 61382 (cat). This
    ''' order decides ties: a strip placement, or a child of a kind −8 part, is classified before
    ''' any door or record check. Every key returned here is one registered in Create.
    ''' </summary>
    Public Shared Function PartKey(p As Part3D) As String
        ' mid and cat are read once with default 0, so a part without a Record gets 0 for both.
        ' Such a part reaches l3_device unless an earlier test matches.
        Dim mid As Integer = If(p.Record Is Nothing, 0, p.Record.GetInt(61381, 0))
        Dim cat As Integer = If(p.Record Is Nothing, 0, p.Record.GetInt(61382, 0))
        Select Case p.Kind
            Case 179 : Return "l3_enclosure"
            Case 170 : Return "l3_surface"
            Case 173 : Return "l3_duct"
            Case 178 : Return "l3_rail"
            Case 174, 188, 189 : Return "l3_busbar"
            Case 175 : Return "l3_area"
            Case 176 : Return "l3_hole"
            Case 185, 238, -238 : Return "l3_path"
            Case 187 : Return "l3_point"
            ' The sign of the kind matters here: 166 gives l3_wire and −166 gives l3_wires, while
            ' 17 and 238 share one key for both signs.
            Case 166 : Return "l3_wire"
            Case -166 : Return "l3_wires"
            Case -17, 17 : Return "l3_cable"
            ' Kind −16000 takes the icon of its first child, recursing while the child is also
            ' −16000. Without children it shows the generic device.
            Case -16000 : Return If(p.Children.Count = 0, "l3_device", PartKey(p.Children(0)))
            Case -8 : Return "l3_strip"
            Case Else
                ' These placement tests come before the door and record checks. A record that is a
                ' strip placement shows l3_strip even if its mid would map elsewhere.
                If Layout3D.IsStripPlacement(p.Record) Then Return "l3_strip"
                ' Any part not already classified whose parent is kind −8 (the kind mapped to
                ' l3_strip above) shows as a single terminal.
                If p.Parent IsNot Nothing AndAlso p.Parent.Kind = -8 Then Return "l3_terminal"
                If Layout3D.IsPlcCardPlacement(p.Record) Then Return "l3_plc"
                If LayoutSpace.IsDoor(p) Then                  ' 门：按开扇方向（双开/左/右）
                    Select Case DoorSide(p)
                        Case -1 : Return "l3_door_left"
                        Case 1 : Return "l3_door_right"
                        Case Else : Return "l3_door"
                    End Select
                End If
                ' Record-based fallback. Example: mid 15100 with cat 3 gives l3_plate, and with
                ' any other cat gives l3_panel. mid 0 matches no case and returns l3_device.
                Select Case mid
                    Case 15000 : Return If(cat = 3, "l3_profile", "l3_enclosure")
                    Case 15100 : Return If(cat = 3, "l3_plate", "l3_panel")
                    Case 15101 : Return "l3_duct"
                    Case 15102 : Return "l3_rail"
                    ' p.Record cannot be Nothing here, because a non-zero mid was read from it.
                    ' Value 61383 = 3 selects the hinge; any other value selects the lock.
                    Case 15103 : Return If(p.Record.GetInt(61383, 0) = 3, "l3_hinge", "l3_lock")
                    ' Unlike its neighbours, this case returns only when 61383 is 3. Otherwise
                    ' control leaves the Select and the part falls through to l3_device.
                    Case 15104 : If p.Record.GetInt(61383, 0) = 3 Then Return "l3_gland"
                    Case 15500, 15530, 15550 : Return "l3_busbar"
                End Select
                Return "l3_device"
        End Select
    End Function

    ''' <summary>门的开扇方向：-1=左铰、1=右铰、0=双开。先读属性 62486（15/16），
    ''' 否则按所在包络区内各门 X 中心的位置判定。</summary>
    Private Shared Function DoorSide(p As Part3D) As Integer
        ' An explicit attribute value wins. Any other value, including the default 0, falls back
        ' to the geometric test below.
        Dim v As Integer = p.Record.GetInt(62486, 0)
        If v = 15 Then Return -1                                  ' 15=左铰
        If v = 16 Then Return 1                                   ' 16=右铰
        ' Walks up from the parent to the nearest kind-179 ancestor; the door part itself is not
        ' tested. Without such an ancestor the result is 0.
        Dim box As Part3D = p.Parent
        While Not (box Is Nothing OrElse box.Kind = 179) : box = box.Parent : End While
        If box Is Nothing Then Return 0
        ' dx receives this door's local X centre. mn and mx start at the extreme Double values, so
        ' the first measured door sets both.
        Dim dx As Double = 0.0, mn As Double = Double.MaxValue, mx As Double = Double.MinValue
        Dim cnt As Integer = 0
        ' SelfAndDescendants covers the ancestor and the parts nested below it, so doors at any
        ' depth under it take part in the min/max.
        For Each q As Part3D In box.SelfAndDescendants()          ' 包络区内所有门 X 中心点的 min/max
            If LayoutSpace.IsDoor(q) Then
                Dim mn3 As Vec3 = Nothing, mx3 As Vec3 = Nothing
                ' Doors whose WorldBounds call returns False are skipped and not counted.
                If q.WorldBounds(mn3, mx3, False) Then
                    ' The centre of the world-space box is mapped back into the ancestor's local
                    ' frame with the inverse world transform. Left and right are therefore judged
                    ' along the ancestor's own X axis, whatever its placement in the world.
                    Dim lc As Double = box.World.Inverse((mn3 + mx3) * 0.5).X
                    If q Is p Then dx = lc
                    mn = Math.Min(mn, lc) : mx = Math.Max(mx, lc) : cnt += 1
                End If
            End If
        Next
        ' Fewer than two measured doors, or centres spanning less than 1 unit, give 0. Example:
        ' centres at 100, 400 and 700 give mn = 100 and mx = 700. The door at 100 returns −1, the
        ' door at 700 returns 1, and the door at 400 returns 0. The 1.0 tolerance is in the
        ' ancestor's local units.
        If cnt < 2 OrElse mx - mn < 1.0 Then Return 0
        If Math.Abs(dx - mn) < 1.0 Then Return -1                 ' 偏左 → 左铰
        If Math.Abs(dx - mx) < 1.0 Then Return 1                  ' 偏右 → 右铰
        Return 0                                                  ' 居中 → 双开
    End Function

    ''' <summary>
    ''' Kinds 1100, 1200 and 1500 get their own coloured badges; every other structure kind gets the
    ''' grey dot badge.
    ''' </summary>
    Public Shared Function StructureKey(kind As Integer) As String
        Select Case kind
            Case 1100 : Return "fct"
            Case 1200 : Return "loc"
            Case 1500 : Return "doc"
            Case Else : Return "struct"
        End Select
    End Function

    ''' <summary>
    ''' Maps a page type number to a page icon. The listed group of types shares the table-like list
    ''' icon, and any unlisted type, including 0 or negative values, falls back to the blank sheet.
    ''' </summary>
    Public Shared Function PageKey(pageType As Integer) As String
        Select Case pageType
            Case 1 : Return "page_ml"
            Case 2 : Return "page_sl"
            Case 3 : Return "page_overview"
            Case 7 : Return "page_drawing"
            Case 8 : Return "page_panel"
            Case 34 : Return "page_fluid"
            Case 38 : Return "page_pid"
            Case 40 : Return "page_model"
            Case 43 : Return "page_topo"
            Case 54 : Return "page_cable"
            Case 9, 11, 12, 13, 14, 15, 17, 19, 21, 22, 24, 29, 30, 31, 46, 47, 50, 51, 55, 60, 62
                Return "page_list"
            Case Else : Return "page"
        End Select
    End Function

    ''' <summary>
    ''' Renders one icon: allocates an ARGB bitmap of the final pixel size, turns on anti-aliasing
    ''' for shapes and text, and scales the Graphics so grid coordinates cover the whole bitmap. Pen
    ''' widths in grid units scale the same way. Example: for 30×24 the transform is 1.5 in both
    ''' axes, so grid point (18.5, 13.5) lands at pixel (27.75, 20.25). The caller owns the returned
    ''' Bitmap; the Graphics is disposed before returning.
    ''' </summary>
    Private Shared Function Draw(w As Integer, h As Integer,
                                 painter As Action(Of Graphics)) As Bitmap
        Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Starts from fully transparent pixels, so only what the painter draws is visible in
            ' the 32-bit image list.
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            ' The scale is set before the painter runs. Centred's later TranslateTransform is
            ' prepended, so its 2-unit shift is measured in grid units, not pixels.
            g.ScaleTransform(w / GridW, h / GridH)
            painter(g)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Wraps a painter designed for a 16×16 square so it sits in the middle of the 20-unit-wide
    ''' grid: (20 − 16) / 2 = 2 units of margin on each side.
    ''' </summary>
    Private Shared Function Centred(painter As Action(Of Graphics)) As Action(Of Graphics)
        Return Sub(g)
                   g.TranslateTransform(2.0F, 0)
                   painter(g)
               End Sub
    End Function

    ''' <summary>
    ''' Builds a closed rounded rectangle from four quarter arcs of diameter 2r, clockwise from the
    ''' top-left corner; GraphicsPath joins consecutive arcs with straight edges. w and h should be
    ''' at least 2r. Example: RoundRect(1.5, 1.5, 13, 13, 2.5) uses 5-unit arcs and leaves 8-unit
    ''' straight sides. Callers dispose the returned path.
    ''' </summary>
    Private Shared Function RoundRect(x As Single, y As Single, w As Single, h As Single,
                                      r As Single) As GraphicsPath
        Dim gp As New GraphicsPath()
        Dim d As Single = r * 2
        gp.AddArc(x, y, d, d, 180, 90)
        gp.AddArc(x + w - d, y, d, d, 270, 90)
        gp.AddArc(x + w - d, y + h - d, d, d, 0, 90)
        gp.AddArc(x, y + h - d, d, d, 90, 90)
        gp.CloseFigure()
        Return gp
    End Function

    ''' <summary>
    ''' Scales the RGB channels by f and keeps alpha. An f between 0 and 1 keeps every channel
    ''' within 0..255, and CInt rounds the products. Example: Darker((120,120,120), 0.75) gives
    ''' (90,90,90).
    ''' </summary>
    Private Shared Function Darker(c As Color, f As Double) As Color
        Return Color.FromArgb(c.A, CInt(c.R * f), CInt(c.G * f), CInt(c.B * f))
    End Function

    ''' <summary>
    ''' Draws a rounded square badge inside the 16-unit square: a vertical gradient from a lighter
    ''' tint down to the base colour, a darker border, then a white sign. "=" and "+" are stroked,
    ''' an empty sign becomes a dot, and any other string is drawn as centred bold text.
    ''' </summary>
    Private Shared Sub DrawBadge(g As Graphics, back As Color, sign As String)
        Using path As GraphicsPath = RoundRect(1.5F, 1.5F, 13.0F, 13.0F, 2.5F)
            ' The brush rectangle (1 to 15) is half a unit larger than the path (1.5 to 14.5) on
            ' each side, so the whole badge lies inside the gradient range.
            Using fill As New LinearGradientBrush(New RectangleF(1, 1, 14, 14),
                    ControlPaint.Light(back, 0.3F), back, LinearGradientMode.Vertical)
                g.FillPath(fill, path)
            End Using
            Using bd As New Pen(Darker(back, 0.65), 1.0F)
                g.DrawPath(bd, path)
            End Using
        End Using

        ' Round caps make the 2-unit strokes end in semicircles, so the bars of = and + look like
        ' rounded pills.
        Using sg As Pen = New Pen(Color.White, 2.0F) With {
                    .StartCap = LineCap.Round, .EndCap = LineCap.Round}
            Select Case sign
                Case "="
                    g.DrawLine(sg, 4.5F, 6.2F, 11.5F, 6.2F)
                    g.DrawLine(sg, 4.5F, 9.8F, 11.5F, 9.8F)
                Case "+"
                    g.DrawLine(sg, 4.5F, 8.0F, 11.5F, 8.0F)
                    g.DrawLine(sg, 8.0F, 4.5F, 8.0F, 11.5F)
                Case ""
                    Using db As New SolidBrush(Color.White)
                        g.FillEllipse(db, 6, 6, 4, 4)
                    End Using
                Case Else
                    ' Under the grid transform, GraphicsUnit.Pixel means world units. A size of
                    ' 10.5 is therefore 10.5 grid units, and the letter scales with DPI like the
                    ' shapes.
                    Using f As New Font("Segoe UI", 10.5F, FontStyle.Bold, GraphicsUnit.Pixel),
                          tb As New SolidBrush(Color.White),
                          sf As New StringFormat With {
                              .Alignment = StringAlignment.Center,
                              .LineAlignment = StringAlignment.Center}
                        ' Both alignments are Center, so the sign is centred in this 16×15 box
                        ' around (8.5, 8.5). The badge square itself centres on (8, 8).
                        g.DrawString(sign, f, tb, New RectangleF(0.5F, 1.0F, 16.0F, 15.0F), sf)
                    End Using
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Draws the blank page behind every page and form icon. The white sheet runs from x 1.5 to
    ''' 18.5, with its top-right corner cut diagonally from (15, 1.5) to (18.5, 5) and the fold
    ''' drawn as an L inside that corner. A grey line just under the bottom edge acts as a shadow.
    ''' Overlay painters call this first so their marks land on top of the white fill.
    ''' </summary>
    Private Shared Sub DrawSheet(g As Graphics)
        Using page As New GraphicsPath()
            page.AddLines(New PointF() {
                New PointF(1.5F, 1.5F), New PointF(15.0F, 1.5F), New PointF(18.5F, 5.0F),
                New PointF(18.5F, 13.5F), New PointF(1.5F, 13.5F)})
            page.CloseFigure()
            g.FillPath(Brushes.White, page)
            Using bd As New Pen(SheetBorder, 1.0F)
                g.DrawPath(bd, page)
                g.DrawLines(bd, New PointF() {New PointF(15.0F, 1.5F), New PointF(15.0F, 5.0F), New PointF(18.5F, 5.0F)})
            End Using
        End Using
        Using sh As New Pen(SheetShadow, 1.0F)
            g.DrawLine(sh, 1.5F, 14.75F, 18.5F, 14.75F)
        End Using
    End Sub

    ''' <summary>
    ''' Three red strokes spaced 3 units apart, all running from y 4 to 11.5.
    ''' </summary>
    Private Shared Sub DrawPageMultiLine(g As Graphics)
        DrawSheet(g)
        Using red As New Pen(Color.FromArgb(200, 40, 40), 1.0F)
            For Each sx As Single In {5.5F, 8.5F, 11.5F}
                g.DrawLine(red, sx, 4.0F, sx, 11.5F)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A grey filled box with a slanted stroke rising from its top edge, and a thicker blue lead
    ''' continuing upward from the stroke's upper end at (7.5, 4.5).
    ''' </summary>
    Private Shared Sub DrawPageSingleLine(g As Graphics)
        DrawSheet(g)
        Using fill As New SolidBrush(Color.FromArgb(225, 225, 225))
            g.FillRectangle(fill, 4.5F, 9.5F, 7.5F, 3.5F)
        End Using
        Using p As New Pen(Color.FromArgb(70, 70, 70), 1.0F)
            g.DrawRectangle(p, 4.5F, 9.5F, 7.5F, 3.5F)
            g.DrawLine(p, 4.5F, 12.5F, 12.0F, 12.5F)
            g.DrawLine(p, 5.5F, 9.5F, 7.5F, 4.5F)
        End Using
        Using blue As New Pen(Color.FromArgb(40, 150, 220), 1.2F)
            g.DrawLine(blue, 7.5F, 4.5F, 7.5F, 1.5F)
        End Using
    End Sub

    ''' <summary>
    ''' Two 7-unit squares offset by (3, −3) and joined at their four corners form a wire-frame
    ''' cube. The front square is filled before any stroke, so the back square's edges stay visible
    ''' over the fill.
    ''' </summary>
    Private Shared Sub DrawPagePanel(g As Graphics)
        DrawSheet(g)
        Using fill As New SolidBrush(Color.FromArgb(253, 214, 170))
            g.FillRectangle(fill, 3.5F, 5.5F, 7.0F, 7.0F)
        End Using
        Using o As New Pen(Color.FromArgb(240, 130, 20), 1.2F)
            g.DrawRectangle(o, 3.5F, 5.5F, 7.0F, 7.0F)
            g.DrawRectangle(o, 6.5F, 2.5F, 7.0F, 7.0F)
            g.DrawLine(o, 3.5F, 5.5F, 6.5F, 2.5F)
            g.DrawLine(o, 10.5F, 5.5F, 13.5F, 2.5F)
            g.DrawLine(o, 10.5F, 12.5F, 13.5F, 9.5F)
            g.DrawLine(o, 3.5F, 12.5F, 6.5F, 9.5F)
        End Using
    End Sub

    ''' <summary>
    ''' A rounded vessel outline crossed by a vertical stroke and a short bar in blue, with a small
    ''' grey stand to its right.
    ''' </summary>
    Private Shared Sub DrawPagePid(g As Graphics)
        DrawSheet(g)
        Using pip As New Pen(Color.FromArgb(40, 160, 230), 1.4F)
            Using rounded As GraphicsPath = RoundRect(4.0F, 4.5F, 7.0F, 8.0F, 3.0F)
                g.DrawPath(pip, rounded)
            End Using
            g.DrawLine(pip, 7.5F, 2.5F, 7.5F, 8.0F)
            g.DrawLine(pip, 6.0F, 8.0F, 9.0F, 8.0F)
        End Using
        Using arm As New Pen(Color.FromArgb(110, 110, 110), 1.0F)
            g.DrawLine(arm, 13.0F, 8.5F, 13.0F, 12.5F)
            g.DrawLine(arm, 15.0F, 8.5F, 15.0F, 12.5F)
            g.DrawLine(arm, 12.5F, 8.5F, 15.5F, 8.5F)
        End Using
    End Sub

    ''' <summary>
    ''' Four bars share the base line y = 12.5 and grow by 2 units each: heights 2.5, 4.5, 6.5 and
    ''' 8.5 give tops at 10, 8, 6 and 4. Only the first bar is blue. xs and hs must have the same
    ''' length, since the loop indexes both.
    ''' </summary>
    Private Shared Sub DrawPageCable(g As Graphics)
        DrawSheet(g)
        Dim baseY As Single = 12.5F
        Dim xs As Single() = {4.5F, 7.0F, 9.5F, 12.0F}
        Dim hs As Single() = {2.5F, 4.5F, 6.5F, 8.5F}
        For i As Integer = 0 To xs.Length - 1
            Using f As New SolidBrush(If(i = 0,
                Color.FromArgb(40, 120, 190), Color.FromArgb(75, 75, 75)))
                g.FillRectangle(f, xs(i), baseY - hs(i), 2.0F, hs(i))
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Wire-frame box in LocColor: the front square, one polyline tracing the top-left, top and
    ''' right edges of the back face, and the top-right connector.
    ''' </summary>
    Private Shared Sub DrawPageModel(g As Graphics)
        DrawSheet(g)
        Using p As New Pen(LocColor, 1.0F)
            g.DrawRectangle(p, 5.0F, 6.5F, 4.5F, 4.5F)
            g.DrawLines(p, New PointF() {
                New PointF(5.0F, 6.5F), New PointF(7.0F, 4.5F),
                New PointF(11.5F, 4.5F), New PointF(11.5F, 9.0F), New PointF(9.5F, 11.0F)})
            g.DrawLine(p, 9.5F, 6.5F, 11.5F, 4.5F)
        End Using
    End Sub

    ''' <summary>
    ''' A green frame with a horizontal divider 2 units above its bottom edge (11.5 − 9.5).
    ''' </summary>
    Private Shared Sub DrawForm(g As Graphics)
        DrawSheet(g)
        Using p As New Pen(Color.FromArgb(124, 165, 82), 1.0F)
            g.DrawRectangle(p, 3.5F, 3.5F, 10.5F, 8.0F)
            g.DrawLine(p, 3.5F, 9.5F, 14.0F, 9.5F)
        End Using
    End Sub

    ''' <summary>
    ''' Yellow grid on the sheet. The fill covers x 2.5..14.5 and y 2.5..12.5, and two vertical plus
    ''' two horizontal rules, ending on the rectangle's own edges, split it into a 3×3 table.
    ''' </summary>
    Private Shared Sub DrawPageList(g As Graphics)
        DrawSheet(g)
        Dim r As New RectangleF(2.5F, 2.5F, 12.0F, 10.0F)
        Using fill As New SolidBrush(Color.FromArgb(232, 192, 20))
            g.FillRectangle(fill, r)
        End Using
        Using p As New Pen(Color.FromArgb(120, 95, 10), 1.0F)
            For Each px As Single In {6.5F, 10.5F}
                g.DrawLine(p, px, r.Top, px, r.Bottom)
            Next
            For Each py As Single In {5.8F, 9.2F}
                g.DrawLine(p, r.Left, py, r.Right, py)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Grey lines form a branching layout, and a thicker blue polyline runs over it from top to
    ''' bottom with one step to the right.
    ''' </summary>
    Private Shared Sub DrawPageTopology(g As Graphics)
        DrawSheet(g)
        Using gray As New Pen(Color.FromArgb(130, 130, 130), 1.0F)
            g.DrawLine(gray, 4.0F, 3.5F, 4.0F, 8.0F)
            g.DrawLine(gray, 8.5F, 3.5F, 8.5F, 12.5F)
            g.DrawLine(gray, 11.5F, 7.5F, 11.5F, 12.5F)
            g.DrawLine(gray, 4.0F, 7.5F, 13.0F, 7.5F)
        End Using
        Using blue As New Pen(Color.FromArgb(40, 150, 220), 1.4F)
            g.DrawLines(blue, New PointF() {
                New PointF(6.0F, 3.5F), New PointF(6.0F, 8.2F),
                New PointF(10.0F, 8.2F), New PointF(10.0F, 12.5F)})
        End Using
    End Sub

    ''' <summary>
    ''' Two rows of alternating colour blocks. The upper row starts k at 0 and covers x = 3, 5, …,
    ''' 13 (six blocks, first in c1). The lower row starts k at 1 and covers x = 3 … 15 (seven
    ''' blocks, first in c2), so the colours are staggered between rows.
    ''' </summary>
    Private Shared Sub DrawPageOverview(g As Graphics)
        DrawSheet(g)
        Dim c1 As Color = Color.FromArgb(205, 60, 225)
        Dim c2 As Color = Color.FromArgb(232, 170, 242)
        Using f1 As New SolidBrush(c1), f2 As New SolidBrush(c2)
            Dim k As Integer = 0
            For x As Single = 3.0F To 13.0F Step 2.0F
                g.FillRectangle(If(k Mod 2 = 0, f1, f2), x, 4.0F, 1.5F, 2.5F)
                k += 1
            Next
            k = 1
            For x As Single = 3.0F To 15.0F Step 2.0F
                g.FillRectangle(If(k Mod 2 = 0, f1, f2), x, 8.5F, 1.5F, 2.5F)
                k += 1
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Light blue background with three vertical lines meeting a horizontal one at y 9.5. A small
    ''' box sits to the right, crossed at y 6.2 by a line that runs past its right edge to x 14.5.
    ''' </summary>
    Private Shared Sub DrawPageFluid(g As Graphics)
        DrawSheet(g)
        Using fill As New SolidBrush(Color.FromArgb(205, 230, 248))
            g.FillRectangle(fill, 2.5F, 2.5F, 12.0F, 10.0F)
        End Using
        Using p As New Pen(Color.FromArgb(30, 150, 220), 1.0F)
            g.DrawLine(p, 4.0F, 3.5F, 4.0F, 9.5F)
            g.DrawLine(p, 6.0F, 3.5F, 6.0F, 9.5F)
            g.DrawLine(p, 8.0F, 3.5F, 8.0F, 9.5F)
            g.DrawLine(p, 3.5F, 9.5F, 10.0F, 9.5F)
            g.DrawRectangle(p, 10.5F, 4.5F, 3.0F, 3.5F)
            g.DrawLine(p, 10.5F, 6.2F, 14.5F, 6.2F)
            g.DrawLine(p, 5.0F, 9.5F, 5.0F, 12.5F)
            g.DrawLine(p, 9.0F, 9.5F, 9.0F, 12.5F)
        End Using
    End Sub

    ''' <summary>
    ''' A part outline with a hole and dashed centre lines crossing at the hole centre (8, 6.25).
    ''' Below it, a blue dimension line runs between two extension lines, with filled arrowheads
    ''' whose tips (3.6 and 12.4) point outward to them.
    ''' </summary>
    Private Shared Sub DrawPageDrawing(g As Graphics)
        DrawSheet(g)
        Dim black As Color = Color.FromArgb(60, 60, 60)
        Dim blue As Color = Color.FromArgb(40, 120, 200)
        Using outline As New Pen(black, 1.0F)
            g.DrawRectangle(outline, 3.5F, 3.5F, 9.0F, 5.5F)
            g.DrawEllipse(outline, 6.5F, 4.75F, 3.0F, 3.0F)
        End Using
        Using dash As New Pen(Color.FromArgb(150, 150, 150), 1.0F) With {
                .DashPattern = New Single() {1.5F, 1.0F}}
            g.DrawLine(dash, 8.0F, 3.0F, 8.0F, 9.5F)
            g.DrawLine(dash, 5.5F, 6.25F, 10.5F, 6.25F)
        End Using
        Using dim1 As New Pen(blue, 1.0F), arrow As New SolidBrush(blue)
            g.DrawLine(dim1, 3.5F, 9.5F, 3.5F, 12.5F)
            g.DrawLine(dim1, 12.5F, 9.5F, 12.5F, 12.5F)
            g.DrawLine(dim1, 4.0F, 11.5F, 12.0F, 11.5F)
            g.FillPolygon(arrow, New PointF() {
                New PointF(3.6F, 11.5F), New PointF(5.6F, 10.4F), New PointF(5.6F, 12.6F)})
            g.FillPolygon(arrow, New PointF() {
                New PointF(12.4F, 11.5F), New PointF(10.4F, 10.4F), New PointF(10.4F, 12.6F)})
        End Using
    End Sub

    ''' <summary>
    ''' One closed polyline outlines both tab and body. It is filled with a vertical gradient and
    ''' crossed by a line at y 6.5 that marks the top of the front flap.
    ''' </summary>
    Private Shared Sub DrawFolder(g As Graphics)
        Dim c As Color = Color.FromArgb(235, 190, 70)
        Using tab As New GraphicsPath()
            tab.AddLines(New PointF() {
                New PointF(1.5F, 3.5F), New PointF(6.0F, 3.5F), New PointF(7.5F, 5.0F),
                New PointF(14.5F, 5.0F), New PointF(14.5F, 13.5F), New PointF(1.5F, 13.5F)})
            tab.CloseFigure()
            Using fb As New LinearGradientBrush(New RectangleF(1, 3, 14, 11),
                    ControlPaint.Light(c, 0.4F), c, LinearGradientMode.Vertical)
                g.FillPath(fb, tab)
            End Using
            Using bd As New Pen(Darker(c, 0.6), 1.0F)
                g.DrawPath(bd, tab)
                g.DrawLine(bd, 1.5F, 6.5F, 14.5F, 6.5F)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A rounded blue cover with a horizontal gradient and a white label. A light vertical line at
    ''' x 4.5 is drawn last, so it crosses the cover over its full height.
    ''' </summary>
    Private Shared Sub DrawProject(g As Graphics)
        Dim c As Color = Color.FromArgb(50, 80, 140)
        Using page As GraphicsPath = RoundRect(2.5F, 1.5F, 11.0F, 13.0F, 1.5F)
            Using fill As New LinearGradientBrush(New RectangleF(2, 1, 12, 14),
                    ControlPaint.Light(c, 0.3F), c, LinearGradientMode.Horizontal)
                g.FillPath(fill, page)
            End Using
            Using bd As New Pen(Darker(c, 0.6), 1.0F)
                g.DrawPath(bd, page)
            End Using
        End Using
        g.FillRectangle(Brushes.White, 5.5F, 4.0F, 6.0F, 3.0F)
        Using rule As New Pen(Color.FromArgb(200, 200, 200), 1.0F)
            g.DrawLine(rule, 4.5F, 1.5F, 4.5F, 14.5F)
        End Using
    End Sub

    ''' <summary>
    ''' Two vertical stubs on x = 8 leave a gap between y 5 and 11, and a slanted stroke leaves the
    ''' lower stub toward the upper left.
    ''' </summary>
    Private Shared Sub DrawDevice(g As Graphics)
        Using p As New Pen(Color.FromArgb(40, 40, 40), 1.4F) With {
                .StartCap = LineCap.Round, .EndCap = LineCap.Round}
            g.DrawLine(p, 8.0F, 1.5F, 8.0F, 5.0F)
            g.DrawLine(p, 8.0F, 11.0F, 8.0F, 14.5F)
            g.DrawLine(p, 8.0F, 11.0F, 4.5F, 5.5F)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a box in oblique projection: the front face at (x, y, w, h), with a top face and a
    ''' right face offset by d up and to the right. Fills go top, side, then front, so the front
    ''' covers any overlap. Outlines come after all fills, so no fill hides an edge. Example:
    ''' DrawEnclosure3D's call (2.5, 3, 9, 12, 2.5) spans x 2.5 to 14 and y 0.5 to 15.
    ''' </summary>
    Private Shared Sub DrawCube3D(g As Graphics, x As Single, y As Single, w As Single, h As Single,
                                  d As Single, c As Color)
        Dim top As PointF() = {New PointF(x, y), New PointF(x + d, y - d),
                               New PointF(x + w + d, y - d), New PointF(x + w, y)}
        Dim side As PointF() = {New PointF(x + w, y), New PointF(x + w + d, y - d),
                                New PointF(x + w + d, y + h - d), New PointF(x + w, y + h)}
        Using ft As New SolidBrush(ControlPaint.Light(c, 0.6F)),
              fs As New SolidBrush(Darker(c, 0.7)),
              ff As New SolidBrush(c)
            g.FillPolygon(ft, top)
            g.FillPolygon(fs, side)
            g.FillRectangle(ff, x, y, w, h)
        End Using
        Using bd As New Pen(Edge3D, 0.8F) With {.LineJoin = LineJoin.Round}
            g.DrawPolygon(bd, top)
            g.DrawPolygon(bd, side)
            g.DrawRectangle(bd, x, y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' Unfilled wire-frame cube: a front square, a back square offset by (4, −4), and four
    ''' connectors.
    ''' </summary>
    Private Shared Sub DrawSpace3D(g As Graphics)
        Using p As New Pen(Color.FromArgb(70, 70, 70), 1.0F)
            g.DrawRectangle(p, 1.5F, 5.5F, 9.0F, 9.0F)
            g.DrawRectangle(p, 5.5F, 1.5F, 9.0F, 9.0F)
            g.DrawLine(p, 1.5F, 5.5F, 5.5F, 1.5F)
            g.DrawLine(p, 10.5F, 5.5F, 14.5F, 1.5F)
            g.DrawLine(p, 10.5F, 14.5F, 14.5F, 10.5F)
            g.DrawLine(p, 1.5F, 14.5F, 5.5F, 10.5F)
        End Using
    End Sub

    ''' <summary>
    ''' The inset door panel sits 1.2 units inside the front face on every side (3.7 vs 2.5, 4.2 vs
    ''' 3.0, 10.3 vs 11.5, 13.8 vs 15). A short handle stroke sits near its right edge.
    ''' </summary>
    Private Shared Sub DrawEnclosure3D(g As Graphics)
        DrawCube3D(g, 2.5F, 3.0F, 9.0F, 12.0F, 2.5F, Color.FromArgb(175, 175, 175))
        Using gb As New LinearGradientBrush(New RectangleF(3.5F, 4.0F, 7.0F, 10.0F),
                Color.FromArgb(235, 235, 235), Color.FromArgb(200, 200, 200), LinearGradientMode.Horizontal)
            g.FillRectangle(gb, 3.7F, 4.2F, 6.6F, 9.6F)
        End Using
        Using f As New Pen(Color.FromArgb(110, 110, 110), 0.7F)
            g.DrawRectangle(f, 3.7F, 4.2F, 6.6F, 9.6F)
        End Using
        Using h As New Pen(Edge3D, 1.2F) With {
                .StartCap = LineCap.Round, .EndCap = LineCap.Round}
            g.DrawLine(h, 9.0F, 7.5F, 9.0F, 10.0F)
        End Using
    End Sub

    ' 门 3D：深灰门扇 + 打开的浅色门板；hinge=1 时门板铰在右侧，否则铰在左侧。
    Private Shared Sub DrawDoor3D(g As Graphics, hinge As Integer)
        Using fb As New SolidBrush(Color.FromArgb(95, 95, 95))      ' 门扇深灰实心
            g.FillRectangle(fb, 3.0F, 2.0F, 10.0F, 12.5F)
        End Using
        Using ob As New Pen(Edge3D, 0.8F)
            g.DrawRectangle(ob, 3.0F, 2.0F, 10.0F, 12.5F)
        End Using

        ' hx is the hinge edge of the opened leaf and cx is its free edge, 3.5 units toward the
        ' middle of the frame. The leaf is a trapezoid whose free edge (0.8 to 15.5) is taller
        ' than its hinge edge (2.0 to 14.5).
        Dim hx As Single = If(hinge = 1, 13.0F, 3.0F)
        Dim cx As Single = If(hinge = 1, 6.5F, 9.5F)
        Dim frame As PointF() = {New PointF(hx, 2.0F), New PointF(cx, 0.8F),
                                 New PointF(cx, 15.5F), New PointF(hx, 14.5F)}
        Using ag As New LinearGradientBrush(
                New RectangleF(Math.Min(hx, cx), 0.8F, Math.Abs(cx - hx) + 0.1F, 14.7F),
                Color.FromArgb(230, 230, 230), Color.FromArgb(185, 185, 185),
                LinearGradientMode.Horizontal)
            g.FillPolygon(ag, frame)
        End Using
        Using f As New Pen(Edge3D, 0.8F) With {.LineJoin = LineJoin.Round}
            g.DrawPolygon(f, frame)
        End Using

        ' The handle sits 1.3 units from the free edge toward the hinge, so it stays on the leaf:
        ' x 7.8 for hinge = 1 and 8.2 otherwise.
        Dim hc As Single = cx + If(hinge = 1, 1.3F, -1.3F)
        Using hg As New Pen(Edge3D, 1.2F) With {
                .StartCap = LineCap.Round, .EndCap = LineCap.Round}
            g.DrawLine(hg, hc, 7.0F, hc, 9.5F)
        End Using
    End Sub

    ''' <summary>
    ''' Isometric slab: a top rhombus plus two side faces of thickness t hanging below its front
    ''' edges. The top is lightened, the left face uses c, and the right face is darkened. With
    ''' holes set, four flattened ellipses (1.4 × 0.9, matching the foreshortened top) are placed
    ''' near the rhombus corners.
    ''' </summary>
    Private Shared Sub DrawSlab3D(g As Graphics, c As Color, holes As Boolean)
        Dim t As Single = 1.6F
        Dim topF As PointF() = {New PointF(1.0F, 9.0F), New PointF(8.5F, 4.5F),
                                New PointF(15.0F, 7.5F), New PointF(7.5F, 12.0F)}
        Dim leftF As PointF() = {New PointF(1.0F, 9.0F), New PointF(7.5F, 12.0F),
                                 New PointF(7.5F, 12.0F + t), New PointF(1.0F, 9.0F + t)}
        Dim rightF As PointF() = {New PointF(7.5F, 12.0F), New PointF(15.0F, 7.5F),
                                  New PointF(15.0F, 7.5F + t), New PointF(7.5F, 12.0F + t)}
        Using ft As New SolidBrush(ControlPaint.Light(c, 0.35F)),
              fl As New SolidBrush(c),
              fr As New SolidBrush(Darker(c, 0.7))
            g.FillPolygon(ft, topF)
            g.FillPolygon(fl, leftF)
            g.FillPolygon(fr, rightF)
        End Using
        Using bd As New Pen(Edge3D, 0.8F) With {.LineJoin = LineJoin.Round}
            g.DrawPolygon(bd, topF)
            g.DrawPolygon(bd, leftF)
            g.DrawPolygon(bd, rightF)
        End Using
        If holes Then
            Using hb As New SolidBrush(Color.FromArgb(90, 90, 90))
                Dim centres As PointF() = {New PointF(4.0F, 8.6F), New PointF(8.3F, 6.1F),
                                          New PointF(12.0F, 7.9F), New PointF(7.7F, 10.4F)}
                For Each ch As PointF In centres
                    g.FillEllipse(hb, ch.X - 0.7F, ch.Y - 0.45F, 1.4F, 0.9F)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A flat rhombus filled with LocColor at alpha 70 and outlined with a dashed pen, with no
    ''' thickness faces.
    ''' </summary>
    Private Shared Sub DrawSurface3D(g As Graphics)
        Dim quad As PointF() = {New PointF(1.5F, 9.5F), New PointF(8.5F, 5.0F),
                                New PointF(14.5F, 8.0F), New PointF(7.5F, 12.5F)}
        Using fb As New SolidBrush(Color.FromArgb(70, LocColor))
            g.FillPolygon(fb, quad)
        End Using
        Using bd As New Pen(LocColor, 1.0F) With {.DashStyle = DashStyle.Dash, .LineJoin = LineJoin.Round}
            g.DrawPolygon(bd, quad)
        End Using
    End Sub

    ''' <summary>
    ''' A light cube with a dark label strip and a green lamp drawn onto its front face.
    ''' </summary>
    Private Shared Sub DrawDevice3D(g As Graphics)
        DrawCube3D(g, 3.0F, 5.0F, 8.0F, 9.5F, 3.0F, Color.FromArgb(205, 205, 205))
        Using p As New SolidBrush(Color.FromArgb(120, 120, 120))
            g.FillRectangle(p, 4.5F, 6.5F, 5.0F, 2.0F)
        End Using
        Using lamp As New SolidBrush(Color.FromArgb(40, 170, 70))
            g.FillEllipse(lamp, 4.5F, 10.5F, 2.0F, 2.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Six slots at x = 2.5, 4.5, …, 10.5 are cut into the front face of a long cube; the next
    ''' step, 12.5, exceeds the limit of 12.
    ''' </summary>
    Private Shared Sub DrawDuct3D(g As Graphics)
        DrawCube3D(g, 1.0F, 7.0F, 12.0F, 6.0F, 2.5F, Color.FromArgb(150, 150, 150))
        Using sl As New Pen(Color.FromArgb(60, 60, 60), 0.9F)
            For sx As Single = 2.5F To 12.0F Step 2.0F
                g.DrawLine(sl, sx, 7.5F, sx, 11.0F)
            Next
        End Using
    End Sub

    ' 导轨：深色侧面 + 浅色轨面 + 三个安装孔
    Private Shared Sub DrawRail3D(g As Graphics)
        ' The darker side polygon is filled first and the lighter face over it, so the face
        ' overlaps the side's upper edge. Outlines follow in the same order.
        Dim lite As Color = Color.FromArgb(195, 200, 208)
        Using fl As New SolidBrush(lite), fs As New SolidBrush(Darker(lite, 0.75))
            g.FillPolygon(fs, New PointF() {New PointF(1.0F, 10.5F), New PointF(13.0F, 4.5F),
                                            New PointF(15.0F, 5.5F), New PointF(3.0F, 11.5F)})
            g.FillPolygon(fl, New PointF() {New PointF(2.0F, 8.5F), New PointF(13.0F, 3.0F),
                                            New PointF(14.0F, 3.5F), New PointF(14.0F, 5.0F),
                                            New PointF(3.0F, 10.5F), New PointF(2.0F, 10.0F)})
        End Using
        Using bd As New Pen(Edge3D, 0.8F) With {.LineJoin = LineJoin.Round}
            g.DrawPolygon(bd, New PointF() {New PointF(1.0F, 10.5F), New PointF(13.0F, 4.5F),
                                            New PointF(15.0F, 5.5F), New PointF(3.0F, 11.5F)})
            g.DrawPolygon(bd, New PointF() {New PointF(2.0F, 8.5F), New PointF(13.0F, 3.0F),
                                            New PointF(14.0F, 3.5F), New PointF(14.0F, 5.0F),
                                            New PointF(3.0F, 10.5F), New PointF(2.0F, 10.0F)})
        End Using
        ' Hole centres step 3.5 in X and −1.75 in Y, the same −0.5 slope as the rail edges, so the
        ' holes line up along the face.
        Using fbar As New SolidBrush(Color.FromArgb(80, 80, 80))
            For Each p As PointF In New PointF() {New PointF(5.0F, 7.4F), New PointF(8.5F, 5.65F),
                                                  New PointF(12.0F, 3.9F)}
                g.FillEllipse(fbar, p.X - 1.0F, p.Y - 0.35F, 2.0F, 0.9F)
            Next
        End Using
    End Sub

    ' 单个端子：端子体 + 上下两孔 + 两条色带 + 金属条
    Private Shared Sub DrawTerminalSlice(g As Graphics, x As Single, w As Single, body As Color)
        ' The inset margin is 18% of w but at least 0.4, and the hole diameter is capped at 2.
        ' Example: w = 3 gives margin 0.54 and dia min(2, 1.92) = 1.92; w = 4.5 gives margin 0.81
        ' and dia 2.
        DrawCube3D(g, x, 4.0F, w, 10.5F, 2.0F, body)
        Dim margin As Single = Math.Max(0.4F, w * 0.18F)
        Using metal As New SolidBrush(Color.FromArgb(245, 245, 240)),
              yellow As New SolidBrush(Color.FromArgb(240, 130, 30)),
              hole As New SolidBrush(Color.FromArgb(60, 60, 60))
            Dim dia As Single = Math.Min(2.0F, w - 2 * margin)
            Dim hx As Single = x + (w - dia) / 2
            ' Holes are centred horizontally in the slice. The lower hole's bottom edge sits at
            ' 13.7, inside the front face, which ends at 14.5.
            g.FillEllipse(hole, hx, 4.8F, dia, dia)
            g.FillEllipse(hole, hx, 13.7F - dia, dia, dia)
            g.FillRectangle(yellow, x + margin, 7.4F, w - 2 * margin, 1.3F)
            g.FillRectangle(yellow, x + margin, 10.2F, w - 2 * margin, 1.3F)
            g.FillRectangle(metal, x + margin, 9.0F, w - 2 * margin, 0.9F)
        End Using
    End Sub

    Private Shared Sub DrawTerminal3D(g As Graphics)
        DrawTerminalSlice(g, 5.0F, 4.5F, Color.FromArgb(140, 140, 145))
    End Sub

    ''' <summary>
    ''' Four 3-unit slices at x = 1, 4, 7 and 10, drawn left to right, so each slice's front face
    ''' covers the previous slice's right side; the last slice is yellow. The rightmost depth edge
    ''' ends at 10 + 3 + 2 = 15.
    ''' </summary>
    Private Shared Sub DrawTerminalStrip3D(g As Graphics)
        Dim body As Color = Color.FromArgb(140, 140, 145)
        For i As Integer = 0 To 3
            Dim bc As Color = If(i = 3, Color.FromArgb(225, 205, 60), body)
            DrawTerminalSlice(g, 1 + i * 3.0F, 3.0F, bc)
        Next
    End Sub

    ' PLC模块：外壳 + 状态 LED(绿绿红) + 白色铭牌 + 灰色前面板 + 深色接线孔
    Private Shared Sub DrawPlcCard3D(g As Graphics)
        ' Dark housing cube. Its front face spans x 3.5..11 and y 3..15, and the details below are
        ' placed inside it.
        DrawCube3D(g, 3.5F, 3.0F, 7.5F, 12.0F, 2.5F, Color.FromArgb(72, 76, 84))
        Dim led As Color() = New Color() {Color.FromArgb(60, 210, 90), Color.FromArgb(60, 210, 90),
                                          Color.FromArgb(235, 60, 50)}
        For i As Integer = 0 To 2
            Using b As New SolidBrush(led(i))
                ' LEDs sit 1.9 units apart at x = 4.6, 6.5 and 8.4, coloured in array order.
                g.FillEllipse(b, 4.6F + i * 1.9F, 3.9F, 1.4F, 1.4F)
            End Using
        Next
        Using plaque As New SolidBrush(Color.FromArgb(235, 235, 230))
            g.FillRectangle(plaque, 4.5F, 6.1F, 5.5F, 1.2F)
        End Using
        Using face As New SolidBrush(Color.FromArgb(120, 124, 132))
            g.FillRectangle(face, 4.5F, 8.0F, 5.5F, 6.2F)
        End Using
        Using hole As New SolidBrush(Color.FromArgb(30, 30, 34))
            ' Two columns of four holes, with rows 1.45 apart from y 8.6 to 12.95. The lowest row
            ' ends at 13.85, inside the face panel (8.0 to 14.2).
            For i As Integer = 0 To 3
                Dim y As Single = 8.6F + i * 1.45F
                g.FillRectangle(hole, 5.1F, y, 1.6F, 0.9F)
                g.FillRectangle(hole, 7.8F, y, 1.6F, 0.9F)
            Next
        End Using
    End Sub

    ' 母线：3 根并行铜排，每根为一个立体矩形条
    Private Shared Sub DrawBusbar3D(g As Graphics)
        ' Bars start at hy = 3.5, 7.5 and 11.5. With height 2 and depth 2, each bar's top face
        ' fills exactly the 2-unit gap above it, so the three bars stack without overlapping.
        Dim cu As Color = Color.FromArgb(215, 120, 60)
        For i As Integer = 0 To 2
            Dim hy As Single = 3.5F + 4 * i
            DrawCube3D(g, 1.5F, hy, 11.0F, 2.0F, 2.0F, cu)
        Next
    End Sub

    ' 铰链：左右两片带圆角的铰链板 + 四个安装孔 + 中间三节铰链轴
    Private Shared Sub DrawHinge3D(g As Graphics)
        Dim metal As Color = Color.FromArgb(185, 185, 185)
        Dim pin As Color = Color.FromArgb(120, 120, 120)
        Dim r As Single = 1.6F
        ' Each leaf is one closed path: a top edge, two quarter arcs (negative sweep on the left
        ' leaf, positive on the right), a bottom edge, then a stepped inner edge. The steps
        ' interlock: the left leaf reaches x 7.5 between y 6.6 and 9.4, and the right leaf reaches
        ' x 8.5 above 5.4 and below 10.6. The knuckles at x 7..9 cover both.
        Using leftLeaf As New GraphicsPath(), rightLeaf As New GraphicsPath()
            leftLeaf.AddLine(6.0F, 3.0F, 0.8F + r, 3.0F)
            leftLeaf.AddArc(0.8F, 3.0F, 2 * r, 2 * r, 270.0F, -90.0F)
            leftLeaf.AddArc(0.8F, 13.0F - 2 * r, 2 * r, 2 * r, 180.0F, -90.0F)
            leftLeaf.AddLine(0.8F + r, 13.0F, 6.0F, 13.0F)
            leftLeaf.AddLine(6.0F, 13.0F, 6.0F, 9.4F)
            leftLeaf.AddLine(6.0F, 9.4F, 7.5F, 9.4F)
            leftLeaf.AddLine(7.5F, 9.4F, 7.5F, 6.6F)
            leftLeaf.AddLine(7.5F, 6.6F, 6.0F, 6.6F)
            leftLeaf.CloseFigure()
            rightLeaf.AddLine(10.0F, 3.0F, 15.2F - r, 3.0F)
            rightLeaf.AddArc(15.2F - 2 * r, 3.0F, 2 * r, 2 * r, 270.0F, 90.0F)
            rightLeaf.AddArc(15.2F - 2 * r, 13.0F - 2 * r, 2 * r, 2 * r, 0.0F, 90.0F)
            rightLeaf.AddLine(15.2F - r, 13.0F, 8.5F, 13.0F)
            rightLeaf.AddLine(8.5F, 13.0F, 8.5F, 10.6F)
            rightLeaf.AddLine(8.5F, 10.6F, 10.0F, 10.6F)
            rightLeaf.AddLine(10.0F, 10.6F, 10.0F, 5.4F)
            rightLeaf.AddLine(10.0F, 5.4F, 8.5F, 5.4F)
            rightLeaf.AddLine(8.5F, 5.4F, 8.5F, 3.0F)
            rightLeaf.CloseFigure()
            Using fill As New SolidBrush(metal),
                  bd As New Pen(Edge3D, 0.5F) With {.LineJoin = LineJoin.Round}
                g.FillPath(fill, leftLeaf)
                g.FillPath(fill, rightLeaf)
                g.DrawPath(bd, leftLeaf)
                g.DrawPath(bd, rightLeaf)
            End Using
        End Using

        ' Mounting holes are filled white with a thin ring. The centres at x 3.1 and 12.9 sit 2.3
        ' units in from the leaves' outer edges (0.8 and 15.2).
        Using white As New SolidBrush(Color.White), ring As New Pen(Edge3D, 0.5F)
            Dim holes As PointF() = {New PointF(3.1F, 5.4F), New PointF(3.1F, 10.6F),
                                     New PointF(12.9F, 5.4F), New PointF(12.9F, 10.6F)}
            For Each hp As PointF In holes
                g.FillEllipse(white, hp.X - 0.95F, hp.Y - 0.95F, 1.9F, 1.9F)
                g.DrawEllipse(ring, hp.X - 0.95F, hp.Y - 0.95F, 1.9F, 1.9F)
            Next
        End Using

        ' Caps at both pin ends: one ends where the top knuckle starts (2.2), and the other starts
        ' at the bottom knuckle's lower edge (13.8).
        Using cap As New SolidBrush(Darker(pin, 0.75)), capEdge As New Pen(Edge3D, 0.4F)
            g.FillRectangle(cap, 7.5F, 1.3F, 1.0F, 0.9F)
            g.FillRectangle(cap, 7.5F, 13.8F, 1.0F, 0.9F)
            g.DrawRectangle(capEdge, 7.5F, 1.3F, 1.0F, 0.9F)
            g.DrawRectangle(capEdge, 7.5F, 13.8F, 1.0F, 0.9F)
        End Using

        Using knuckleEdge As New Pen(Edge3D, 0.5F)
            ' Three knuckles with 0.8-unit gaps between them (5.6–6.4 and 9.6–10.4). Each brush's
            ' three-stop ColorBlend replaces its two constructor colours: dark at the left, a
            ' light highlight at 40% of the width, dark again at the right. The brush rectangle is
            ' 0.1 wider than the knuckle on each side.
            Dim knuckles As (Top As Single, Bottom As Single)() = {(2.2F, 5.6F), (6.4F, 9.6F), (10.4F, 13.8F)}
            For Each kn As (Top As Single, Bottom As Single) In knuckles
                Dim rc As New RectangleF(7.0F, kn.Top, 2.0F, kn.Bottom - kn.Top)
                Using kb As New LinearGradientBrush(New RectangleF(6.9F, rc.Y, 2.2F, rc.Height),
                        Darker(pin, 0.8), pin, LinearGradientMode.Horizontal)
                    kb.InterpolationColors = New ColorBlend(3) With {
                        .Colors = New Color() {Darker(pin, 0.8), ControlPaint.Light(pin, 0.7F), Darker(pin, 0.75)},
                        .Positions = New Single() {0.0F, 0.4F, 1.0F}}
                    g.FillRectangle(kb, rc)
                End Using
                g.DrawRectangle(knuckleEdge, rc.X, rc.Y, rc.Width, rc.Height)
            Next
        End Using
    End Sub

    ' 锁：侧面把手 + 深色锁体 + 圆形锁芯（带钥匙孔和中心铆钉）
    Private Shared Sub DrawLock3D(g As Graphics)
        ' The handle is drawn first, so the body drawn afterwards (x 2 to 11.5) covers its left
        ' part from x 9 to 11.5, and only the rest shows.
        Using hb As New LinearGradientBrush(New RectangleF(9.0F, 4.0F, 6.0F, 7.0F),
                Color.FromArgb(235, 236, 240), Color.FromArgb(130, 132, 140), LinearGradientMode.Vertical)
            g.FillPolygon(hb, New PointF() {New PointF(9.0F, 4.5F), New PointF(13.0F, 4.0F),
                New PointF(15.0F, 5.5F), New PointF(15.0F, 9.5F), New PointF(13.0F, 11.0F),
                New PointF(9.0F, 10.5F)})
        End Using
        Using hp As New Pen(Color.FromArgb(90, 92, 100), 0.6F) With {.LineJoin = LineJoin.Round}
            g.DrawPolygon(hp, New PointF() {New PointF(9.0F, 4.5F), New PointF(13.0F, 4.0F),
                New PointF(15.0F, 5.5F), New PointF(15.0F, 9.5F), New PointF(13.0F, 11.0F),
                New PointF(9.0F, 10.5F)})
            g.DrawLine(hp, 13, 4, 13, 11) ' 把手接缝
        End Using

        Using body As GraphicsPath = RoundRect(2.0F, 0.8F, 9.5F, 14.4F, 2.2F)
            Using fill As New LinearGradientBrush(New RectangleF(2.0F, 0.8F, 9.5F, 14.4F),
                  Color.FromArgb(62, 62, 66), Color.FromArgb(18, 18, 20), LinearGradientMode.ForwardDiagonal)
                g.FillPath(fill, body)
            End Using
            Using ed As New Pen(Color.FromArgb(110, 110, 116), 0.6F)
                g.DrawPath(ed, body)
            End Using
        End Using

        ' The cylinder is centred horizontally on the body (2 + 9.5 / 2 = 6.75) and placed low, at
        ' y 9.6. Discs of radius 3.6, 2.6 and 2.1 are stacked from largest to smallest, each
        ' covering the middle of the previous one.
        Dim kx As Single = 6.75F, ky As Single = 9.6F
        Using ring As New LinearGradientBrush(New RectangleF(kx - 3.6F, ky - 3.6F, 7.2F, 7.2F),
              Color.FromArgb(250, 250, 252), Color.FromArgb(120, 122, 130), LinearGradientMode.ForwardDiagonal)
            g.FillEllipse(ring, kx - 3.6F, ky - 3.6F, 7.2F, 7.2F)
        End Using
        Using metal As New SolidBrush(Color.FromArgb(95, 97, 105))
            g.FillEllipse(metal, kx - 2.6F, ky - 2.6F, 5.2F, 5.2F)
        End Using
        Using bezel As New LinearGradientBrush(New RectangleF(kx - 2.1F, ky - 2.1F, 4.2F, 4.2F),
              Color.FromArgb(225, 226, 232), Color.FromArgb(160, 162, 170), LinearGradientMode.ForwardDiagonal)
            g.FillEllipse(bezel, kx - 2.1F, ky - 2.1F, 4.2F, 4.2F)
        End Using
        ' The keyhole is a 0.8-wide vertical slot plus a 1.9-unit circle, both centred on (kx,
        ' ky). The rivet drawn next lands on top of them.
        Using hole As New SolidBrush(Color.FromArgb(15, 15, 18))
            g.FillRectangle(hole, kx - 0.4F, ky - 1.8F, 0.8F, 3.6F)
            g.FillEllipse(hole, kx - 0.95F, ky - 0.95F, 1.9F, 1.9F)
        End Using
        Using rivet As New SolidBrush(Color.FromArgb(200, 202, 208))
            g.FillEllipse(rivet, kx - 0.35F, ky - 0.35F, 0.7F, 0.7F)
        End Using
    End Sub

    ' 电缆格兰头（自上而下）：拱形顶盖 → 带竖纹的压紧螺母 → 安装环 → 锁紧段 → 螺纹头
    Private Shared Sub DrawGland3D(g As Graphics)
        Dim chrome As Color = Color.FromArgb(200, 202, 206)
        Dim dark As Color = Color.FromArgb(95, 97, 102)
        ' One edge pen outlines every section. Sections are stacked so each starts where the
        ' previous ends: dome to 3.1, nut 3.1–7.4, ring 7.4–8.3, locking part 8.3–11.3, and head
        ' from 11.3.
        Using edge As New Pen(dark, 0.6F) With {.LineJoin = LineJoin.Round}

            ' 拱形顶盖：顶部半圆拱
            Using bow As New LinearGradientBrush(New RectangleF(4.0F, 0.6F, 8.0F, 5.0F),
                Color.FromArgb(235, 236, 240), Color.FromArgb(165, 167, 172), LinearGradientMode.Horizontal)
                ' Starting at 180° and sweeping 180° fills the upper half of the 8×5 ellipse. The
                ' dome's flat base therefore lies on the ellipse's centre line, y = 0.6 + 2.5 =
                ' 3.1, exactly where the nut starts.
                g.FillPie(bow, 4.0F, 0.6F, 8.0F, 5.0F, 180.0F, 180.0F)
            End Using
            g.DrawArc(edge, 4.0F, 0.6F, 8.0F, 5.0F, 180.0F, 180.0F)

            ' 压紧螺母：矩形 + 竖条纹（圆筒表面）
            Using top As New LinearGradientBrush(New RectangleF(3.0F, 3.1F, 10.0F, 4.3F),
                Color.FromArgb(225, 227, 231), Color.FromArgb(150, 152, 158), LinearGradientMode.Horizontal)
                g.FillRectangle(top, 3.0F, 3.1F, 10.0F, 4.3F)
            End Using
            Using stripe As New Pen(Color.FromArgb(130, 132, 138), 0.45F)
                Dim sx As Single = 4.2F
                ' Stripes fall every 1.3 units from x 4.2 while sx stays at or below 12. Each is
                ' inset 0.3 from the nut's top and bottom edges (3.4 vs 3.1, 7.1 vs 7.4).
                While sx <= 12.0F
                    g.DrawLine(stripe, sx, 3.4F, sx, 7.1F)
                    sx += 1.3F
                End While
            End Using
            g.DrawRectangle(edge, 3.0F, 3.1F, 10.0F, 4.3F)

            ' 安装环：灰色窄环
            Using ridge As New SolidBrush(Color.FromArgb(160, 162, 168))
                g.FillRectangle(ridge, 4.3F, 7.4F, 7.4F, 0.9F)
            End Using
            g.DrawRectangle(edge, 4.3F, 7.4F, 7.4F, 0.9F)

            ' 锁紧段：左亮面 + 正面 + 右暗面
            Using shoulder As New SolidBrush(ControlPaint.Light(chrome, 0.5F)),
                  base As New SolidBrush(chrome),
                  groove As New SolidBrush(Darker(chrome, 0.78))
                ' Lightened left and darkened right trapezoids flank the flat front. Their outer
                ' ends (8.8–10.9) are shorter than the front (8.3–11.3), so the section narrows at
                ' its sides. A single polygon then outlines the whole section.
                g.FillPolygon(shoulder, New PointF() {New PointF(1.5F, 8.8F), New PointF(4.5F, 8.3F),
                                                      New PointF(4.5F, 11.3F), New PointF(1.5F, 10.9F)})
                g.FillRectangle(base, 4.5F, 8.3F, 7.0F, 3.0F)
                g.FillPolygon(groove, New PointF() {New PointF(11.5F, 8.3F), New PointF(14.5F, 8.8F),
                                                    New PointF(14.5F, 10.9F), New PointF(11.5F, 11.3F)})
            End Using
            g.DrawPolygon(edge, New PointF() {New PointF(1.5F, 8.8F), New PointF(4.5F, 8.3F),
                                              New PointF(11.5F, 8.3F), New PointF(14.5F, 8.8F),
                                              New PointF(14.5F, 10.9F), New PointF(11.5F, 11.3F),
                                              New PointF(4.5F, 11.3F), New PointF(1.5F, 10.9F)})
            g.DrawLine(edge, 4.5F, 8.3F, 4.5F, 11.3F)
            g.DrawLine(edge, 11.5F, 8.3F, 11.5F, 11.3F)

            ' 螺纹头：横向螺纹线 + 底部开口与线芯
            Using head As New LinearGradientBrush(New RectangleF(3.6F, 11.3F, 8.8F, 3.9F),
                Color.FromArgb(215, 217, 221), Color.FromArgb(140, 142, 148), LinearGradientMode.Horizontal)
                g.FillRectangle(head, 3.6F, 11.3F, 8.8F, 3.6F)
            End Using
            ' Two thread lines divide the head. The opening ellipse (13.9 to 15.8) is filled after
            ' the head outline, so it covers that outline's bottom line at 14.9.
            For Each wy As Single In {12.3F, 13.4F}
                g.DrawLine(edge, 3.6F, wy, 12.4F, wy)
            Next
            g.DrawRectangle(edge, 3.6F, 11.3F, 8.8F, 3.6F)
            Using hole As New SolidBrush(Color.FromArgb(185, 187, 191))
                g.FillEllipse(hole, 3.6F, 13.9F, 8.8F, 1.9F)
            End Using
            g.DrawEllipse(edge, 3.6F, 13.9F, 8.8F, 1.9F)
            Using core As New SolidBrush(Color.FromArgb(85, 87, 92))
                g.FillEllipse(core, 4.6F, 14.1F, 6.8F, 1.5F)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' HatchBrush draws diagonal strokes in c over a background of c at alpha 70. The area reads as
    ''' translucent red with solid lines inside a solid border.
    ''' </summary>
    Private Shared Sub DrawArea3D(g As Graphics)
        Dim c As Color = Color.FromArgb(210, 50, 50)
        Using fill As New HatchBrush(HatchStyle.BackwardDiagonal,
                c, Color.FromArgb(70, c))
            g.FillRectangle(fill, 2.5F, 3.5F, 11.0F, 9.0F)
        End Using
        Using bd As New Pen(c, 1.0F)
            g.DrawRectangle(bd, 2.5F, 3.5F, 11.0F, 9.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Dark disc of diameter 8 centred at (8, 8). Blue axis lines pass through its centre and
    ''' extend 2.5 units beyond it on each side (1.5 to 14.5).
    ''' </summary>
    Private Shared Sub DrawHole3D(g As Graphics)
        Using fill As New SolidBrush(Color.FromArgb(90, 90, 90))
            g.FillEllipse(fill, 4, 4, 8, 8)
        End Using
        Using bd As New Pen(Edge3D, 1.0F)
            g.DrawEllipse(bd, 4, 4, 8, 8)
        End Using
        Using axis As New Pen(Color.FromArgb(40, 150, 220), 0.8F)
            g.DrawLine(axis, 8, 1.5F, 8, 14.5F)
            g.DrawLine(axis, 1.5F, 8, 14.5F, 8)
        End Using
    End Sub

    ''' <summary>
    ''' A ring of diameter 9 and a filled dot of diameter 3, both centred at (8, 8).
    ''' </summary>
    Private Shared Sub DrawPoint3D(g As Graphics)
        Dim c As Color = Color.FromArgb(40, 160, 70)
        Using bd As New Pen(c, 1.4F)
            g.DrawEllipse(bd, 3.5F, 3.5F, 9.0F, 9.0F)
        End Using
        Using fill As New SolidBrush(c)
            g.FillEllipse(fill, 6.5F, 6.5F, 3.0F, 3.0F)
        End Using
    End Sub

    ''' <summary>
    ''' A filled dot of diameter 3 is centred on each end point of the polyline: (1 + 1.5, 11.5 +
    ''' 1.5) = (2.5, 13) and (12 + 1.5, 1.5 + 1.5) = (13.5, 3).
    ''' </summary>
    Private Shared Sub DrawPath3D(g As Graphics)
        Dim pts As PointF() = {New PointF(2.5F, 13.0F), New PointF(2.5F, 7.0F),
                               New PointF(9.0F, 7.0F), New PointF(13.5F, 3.0F)}
        Using p As New Pen(Color.FromArgb(200, 50, 200), 1.4F) With {.LineJoin = LineJoin.Round}
            g.DrawLines(p, pts)
        End Using
        Using fill As New SolidBrush(Color.FromArgb(120, 30, 120))
            g.FillEllipse(fill, 1.0F, 11.5F, 3.0F, 3.0F)
            g.FillEllipse(fill, 12.0F, 1.5F, 3.0F, 3.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Each core is stroked twice on the same path: first with a wider, darker pen, then in the
    ''' core colour. This leaves a dark rim of (haloW − coreW) / 2 on each side: 0.6 for a single
    ''' wire and 0.5 in a bundle. The path rises from the bottom, bends 45° over 2 units, and runs
    ''' right to x 13.2, where a copper pin of height coreW continues to 15.5.
    ''' </summary>
    Private Shared Sub DrawWire3D(g As Graphics, bundle As Boolean)
        Dim cores As Color() = If(bundle,
            {Color.FromArgb(40, 90, 210), Color.FromArgb(42, 42, 42), Color.FromArgb(124, 190, 40)},
            {Color.FromArgb(40, 90, 210)})
        Dim haloW As Single = If(bundle, 2.4F, 3.4F)
        Dim coreW As Single = If(bundle, 1.4F, 2.2F)
        ' In a bundle, core i starts at bx = 2 + 2.7i and turns at by = 3.5 + 2.7i, giving nested
        ' L-shapes at (2, 3.5), (4.7, 6.2) and (7.4, 8.9). A single wire uses (3.5, 6).
        For i As Integer = 0 To cores.Length - 1
            Dim bx As Single = If(bundle, 2.0F + 2.7F * i, 3.5F)
            Dim by As Single = If(bundle, 3.5F + 2.7F * i, 6.0F)
            Dim path As PointF() = {
                New PointF(bx, 15.0F), New PointF(bx, by + 2.0F),
                New PointF(bx + 2.0F, by), New PointF(13.2F, by)}
            Using halo As New Pen(Darker(cores(i), 0.6), haloW) With {.LineJoin = LineJoin.Round}
                g.DrawLines(halo, path)
            End Using
            Using core As New Pen(cores(i), coreW) With {.LineJoin = LineJoin.Round}
                g.DrawLines(core, path)
            End Using
            Using pin As New SolidBrush(Color.FromArgb(215, 120, 60))
                g.FillRectangle(pin, 13.2F, by - coreW / 2.0F, 2.3F, coreW)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Three cores fan out from the shared point (9, 7), each a darker 2.1 stroke with a 1.2
    ''' coloured core on top. The sheath is drawn afterwards so it hides where the cores start. A
    ''' 5.6 dark line under a 4.0 grey line on the same segment leaves 0.8 of dark edge on each
    ''' side, and flat caps give a square cut end. A thin highlight along the sheath comes last.
    ''' </summary>
    Private Shared Sub DrawCable3D(g As Graphics)
        Dim cores As Color() = {Color.FromArgb(140, 80, 32), Color.FromArgb(40, 90, 210),
                                Color.FromArgb(124, 190, 40)}
        Dim ends As PointF() = {New PointF(12.0F, 1.5F), New PointF(14.8F, 4.2F),
                                New PointF(14.8F, 8.0F)}
        For i As Integer = 0 To 2
            Using sh As New Pen(Darker(cores(i), 0.6), 2.1F) With {
                    .StartCap = LineCap.Round, .EndCap = LineCap.Round}
                g.DrawLine(sh, 9.0F, 7.0F, ends(i).X, ends(i).Y)
            End Using
            Using core As New Pen(cores(i), 1.2F) With {
                    .StartCap = LineCap.Round, .EndCap = LineCap.Round}
                g.DrawLine(core, 9.0F, 7.0F, ends(i).X, ends(i).Y)
            End Using
        Next
        Using sheath As New Pen(Color.FromArgb(70, 70, 70), 5.6F) With {
                .StartCap = LineCap.Flat, .EndCap = LineCap.Flat}
            g.DrawLine(sheath, 1.2F, 14.8F, 9.2F, 6.8F)
        End Using
        Using wrap As New Pen(Color.FromArgb(150, 150, 150), 4.0F) With {
                .StartCap = LineCap.Flat, .EndCap = LineCap.Flat}
            g.DrawLine(wrap, 1.2F, 14.8F, 9.2F, 6.8F)
        End Using
        Using hi As New Pen(Color.FromArgb(200, 200, 200), 1.0F)
            g.DrawLine(hi, 1.6F, 13.6F, 8.4F, 6.8F)
        End Using
    End Sub

End Class
End Namespace
