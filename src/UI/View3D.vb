Imports System.Runtime.InteropServices
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace UI
''' <summary>
''' The 3D view of a planning layout.
'''
''' Everything is drawn with plain OpenGL 1.1 on a Win32 pixel format.  Each part's triangles are
''' compiled into a display list the first time it's drawn, and the lists are thrown away whenever
''' the layout changes or a door moves.  Parts carried by an open door are drawn with the door's
''' rotation pushed onto the matrix stack.
'''
''' The camera is an orthographic orbit: drag with the left button to turn, with another button (or
''' Ctrl + left) to slide, wheel to zoom at the mouse.  Right-click (or the Menu key) opens a menu
''' of commands; keys 1, 3, 7, 9 and 0 set standard views.
''' </summary>
Partial Public Class View3D
    Inherits UserControl

#Region "Window"

    ' -- just enough of the Windows and OpenGL interface --

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PIXELFORMATDESCRIPTOR
        ''' <summary>
        ''' Field order and sizes must match the Win32 PIXELFORMATDESCRIPTOR exactly. It goes by
        ''' reference to ChoosePixelFormat and SetPixelFormat, which read nSize for its length.
        ''' </summary>
        Dim nSize, nVersion As UShort
        Dim dwFlags As UInteger
        Dim iPixelType, cColorBits As Byte
        Dim cRedBits, cRedShift, cGreenBits, cGreenShift, cBlueBits, cBlueShift, cAlphaBits, cAlphaShift As Byte
        Dim cAccumBits, cAccumRedBits, cAccumGreenBits, cAccumBlueBits, cAccumAlphaBits As Byte
        Dim cDepthBits, cStencilBits, cAuxBuffers As Byte
        Dim iLayerType, bReserved As Byte
        Dim dwLayerMask, dwVisibleMask, dwDamageMask As UInteger
    End Structure

    Private Declare Function GetDC Lib "user32.dll" (hWnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32.dll" (hWnd As IntPtr, hDC As IntPtr) As Integer
    Private Declare Function ChoosePixelFormat Lib "gdi32.dll" (hdc As IntPtr, ByRef pfd As PIXELFORMATDESCRIPTOR) As Integer
    Private Declare Function SetPixelFormat Lib "gdi32.dll" (hdc As IntPtr, format As Integer, ByRef pfd As PIXELFORMATDESCRIPTOR) As Boolean
    Private Declare Function SwapBuffers Lib "gdi32.dll" (hdc As IntPtr) As Boolean
    Private Declare Function wglCreateContext Lib "opengl32.dll" (hdc As IntPtr) As IntPtr
    Private Declare Function wglMakeCurrent Lib "opengl32.dll" (hdc As IntPtr, hglrc As IntPtr) As Boolean
    Private Declare Function wglDeleteContext Lib "opengl32.dll" (hglrc As IntPtr) As Boolean

    Private Declare Sub glViewport Lib "opengl32.dll" (x As Integer, y As Integer, width As Integer, height As Integer)
    Private Declare Sub glClearColor Lib "opengl32.dll" (r As Single, g As Single, b As Single, a As Single)
    Private Declare Sub glClear Lib "opengl32.dll" (mask As UInteger)
    Private Declare Sub glMatrixMode Lib "opengl32.dll" (mode As UInteger)
    Private Declare Sub glLoadIdentity Lib "opengl32.dll" ()
    Private Declare Sub glLoadMatrixd Lib "opengl32.dll" (m() As Double)
    Private Declare Sub glMultMatrixd Lib "opengl32.dll" (m() As Double)
    Private Declare Sub glPushMatrix Lib "opengl32.dll" ()
    Private Declare Sub glPopMatrix Lib "opengl32.dll" ()
    Private Declare Function glGetString Lib "opengl32.dll" (name As UInteger) As IntPtr
    Private Declare Sub glOrtho Lib "opengl32.dll" (left As Double, right As Double, bottom As Double, top As Double, zNear As Double, zFar As Double)
    Private Declare Sub glEnable Lib "opengl32.dll" (cap As UInteger)
    Private Declare Sub glDisable Lib "opengl32.dll" (cap As UInteger)
    Private Declare Sub glLightfv Lib "opengl32.dll" (light As UInteger, pname As UInteger, params() As Single)
    Private Declare Sub glLightModelfv Lib "opengl32.dll" (pname As UInteger, params() As Single)
    Private Declare Sub glLightModeli Lib "opengl32.dll" (pname As UInteger, param As Integer)
    Private Declare Sub glColorMaterial Lib "opengl32.dll" (face As UInteger, mode As UInteger)
    Private Declare Sub glMaterialfv Lib "opengl32.dll" (face As UInteger, pname As UInteger, params() As Single)
    Private Declare Sub glShadeModel Lib "opengl32.dll" (mode As UInteger)
    Private Declare Sub glDepthFunc Lib "opengl32.dll" (func As UInteger)
    Private Declare Sub glPolygonOffset Lib "opengl32.dll" (factor As Single, units As Single)
    Private Declare Sub glPolygonMode Lib "opengl32.dll" (face As UInteger, mode As UInteger)
    Private Declare Sub glLineWidth Lib "opengl32.dll" (width As Single)
    Private Declare Sub glColor4ub Lib "opengl32.dll" (r As Byte, g As Byte, b As Byte, a As Byte)

    Private Declare Sub glEnableClientState Lib "opengl32.dll" (array As UInteger)
    Private Declare Sub glDisableClientState Lib "opengl32.dll" (array As UInteger)
    Private Declare Sub glVertexPointer Lib "opengl32.dll" (size As Integer, type As UInteger, stride As Integer, pointer As IntPtr)
    Private Declare Sub glNormalPointer Lib "opengl32.dll" (type As UInteger, stride As Integer, pointer As IntPtr)
    Private Declare Sub glColorPointer Lib "opengl32.dll" (size As Integer, type As UInteger, stride As Integer, pointer As IntPtr)
    Private Declare Sub glDrawArrays Lib "opengl32.dll" (mode As UInteger, first As Integer, count As Integer)
    Private Declare Function glGenLists Lib "opengl32.dll" (range As Integer) As UInteger
    Private Declare Sub glNewList Lib "opengl32.dll" (list As UInteger, mode As UInteger)
    Private Declare Sub glEndList Lib "opengl32.dll" ()
    Private Declare Sub glCallList Lib "opengl32.dll" (list As UInteger)
    Private Declare Sub glDeleteLists Lib "opengl32.dll" (list As UInteger, range As Integer)
    Private Declare Sub glBlendFunc Lib "opengl32.dll" (sfactor As UInteger, dfactor As UInteger)
    ''' <summary>
    ''' GLboolean is a single byte: 0 stops depth writes and 1 resumes them.
    ''' </summary>
    Private Declare Sub glDepthMask Lib "opengl32.dll" (flag As Byte)
    Private Declare Sub glFinish Lib "opengl32.dll" ()

    Private Declare Sub glBegin Lib "opengl32.dll" (mode As UInteger)
    Private Declare Sub glEnd Lib "opengl32.dll" ()
    Private Declare Sub glVertex3d Lib "opengl32.dll" (x As Double, y As Double, z As Double)
    Private Declare Sub glNormal3d Lib "opengl32.dll" (x As Double, y As Double, z As Double)
    Private Declare Sub glTexCoord2d Lib "opengl32.dll" (s As Double, t As Double)
    Private Declare Sub glVertex2d Lib "opengl32.dll" (x As Double, y As Double)
    Private Declare Sub glRasterPos2d Lib "opengl32.dll" (x As Double, y As Double)
    Private Declare Sub glListBase Lib "opengl32.dll" (base As UInteger)
    ''' <summary>
    ''' The array is read as 16-bit codes, and each code is added to the base set by glListBase.
    ''' GlyphIndex produces these codes.
    ''' </summary>
    Private Declare Sub glCallLists Lib "opengl32.dll" (n As Integer, type As UInteger, lists() As UShort)

    ' building a run of font glyphs as OpenGL bitmap display lists
    Private Declare Function wglUseFontBitmapsW Lib "opengl32.dll" (hdc As IntPtr, first As UInteger, count As UInteger, listBase As UInteger) As Boolean
    Private Declare Function SelectObject Lib "gdi32.dll" (hdc As IntPtr, obj As IntPtr) As IntPtr
    Private Declare Function DeleteObject Lib "gdi32.dll" (obj As IntPtr) As Boolean

    ' pictures on the parts are drawn as OpenGL textures
    Private Declare Sub glGenTextures Lib "opengl32.dll" (n As Integer, ByRef textures As UInteger)
    Private Declare Sub glDeleteTextures Lib "opengl32.dll" (n As Integer, ByRef textures As UInteger)
    Private Declare Sub glBindTexture Lib "opengl32.dll" (target As UInteger, texture As UInteger)
    Private Declare Sub glTexParameteri Lib "opengl32.dll" (target As UInteger, pname As UInteger, param As Integer)
    Private Declare Sub glTexEnvi Lib "opengl32.dll" (target As UInteger, pname As UInteger, param As Integer)
    Private Declare Sub glPixelStorei Lib "opengl32.dll" (pname As UInteger, param As Integer)
    Private Declare Sub glTexImage2D Lib "opengl32.dll" (target As UInteger, level As Integer, internalFormat As Integer, width As Integer, height As Integer, border As Integer, format As UInteger, type As UInteger, pixels() As Byte)

    Private Const GL_VENDOR As UInteger = &H1F00UI
    Private Const GL_RENDERER As UInteger = &H1F01UI
    Private Const GL_VERSION As UInteger = &H1F02UI

    Private Const PFD_DOUBLEBUFFER As UInteger = 1, PFD_DRAW_TO_WINDOW As UInteger = 4, PFD_SUPPORT_OPENGL As UInteger = &H20

    Private Const GL_COLOR_BUFFER_BIT As UInteger = &H4000UI, GL_DEPTH_BUFFER_BIT As UInteger = &H100UI
    Private Const GL_DEPTH_TEST As UInteger = &HB71UI, GL_LIGHTING As UInteger = &HB50UI
    Private Const GL_LIGHT0 As UInteger = &H4000UI, GL_LIGHT1 As UInteger = &H4001UI
    Private Const GL_COLOR_MATERIAL As UInteger = &HB57UI, GL_NORMALIZE As UInteger = &HBA1UI
    Private Const GL_PROJECTION As UInteger = &H1701UI, GL_MODELVIEW As UInteger = &H1700UI
    Private Const GL_TRIANGLES As UInteger = &H4UI, GL_QUADS As UInteger = 7UI, GL_LINES As UInteger = 1UI
    Private Const GL_LINE_STRIP As UInteger = 3UI, GL_LINE_LOOP As UInteger = 2UI
    Private Const GL_UNSIGNED_SHORT As UInteger = &H1403UI, GL_FLOAT As UInteger = &H1406UI, GL_UNSIGNED_BYTE As UInteger = &H1401UI
    Private Const GL_VERTEX_ARRAY As UInteger = &H8074UI, GL_NORMAL_ARRAY As UInteger = &H8075UI, GL_COLOR_ARRAY As UInteger = &H8076UI
    Private Const GL_COMPILE As UInteger = &H1300UI
    Private Const GL_POSITION As UInteger = &H1203UI, GL_DIFFUSE As UInteger = &H1201UI, GL_AMBIENT As UInteger = &H1200UI, GL_SPECULAR As UInteger = &H1202UI, GL_SHININESS As UInteger = &H1601UI
    Private Const GL_LIGHT_MODEL_AMBIENT As UInteger = &HB53UI, GL_LIGHT_MODEL_TWO_SIDE As UInteger = &HB52UI
    Private Const GL_FRONT_AND_BACK As UInteger = &H408UI, GL_AMBIENT_AND_DIFFUSE As UInteger = &H1602UI
    Private Const GL_LINE As UInteger = &H1B01UI, GL_FILL As UInteger = &H1B02UI
    Private Const GL_POLYGON_OFFSET_FILL As UInteger = &H8037UI
    Private Const GL_SMOOTH As UInteger = &H1D01UI, GL_LEQUAL As UInteger = &H203UI
    Private Const GL_BLEND As UInteger = &HBE2UI, GL_SRC_ALPHA As UInteger = &H302UI, GL_ONE_MINUS_SRC_ALPHA As UInteger = &H303UI
    ' textures
    Private Const GL_TEXTURE_2D As UInteger = &HDE1UI, GL_RGBA As Integer = &H1908, GL_BGRA_EXT As UInteger = &H80E1UI
    Private Const GL_TEXTURE_MAG_FILTER As UInteger = &H2800UI, GL_TEXTURE_MIN_FILTER As UInteger = &H2801UI
    Private Const GL_TEXTURE_WRAP_S As UInteger = &H2802UI, GL_TEXTURE_WRAP_T As UInteger = &H2803UI
    Private Const GL_LINEAR As Integer = &H2601, GL_CLAMP As Integer = &H2900
    Private Const GL_TEXTURE_ENV As UInteger = &H2300UI, GL_TEXTURE_ENV_MODE As UInteger = &H2200UI, GL_MODULATE As Integer = &H2100
    Private Const GL_UNPACK_ALIGNMENT As UInteger = &HCF5UI

#End Region

#Region "Settings"

    ''' <summary>
    ''' The colour the edges of the parts are drawn in.
    ''' </summary>
    Public Property EdgeColor As Color = Color.Black

    ''' <summary>
    ''' Background colour of the view.
    ''' </summary>
    Public Property BackgroundColor As Color = Color.FromArgb(192, 192, 192)

    ''' <summary>
    ''' Colour in which the selected part is highlighted.
    ''' </summary>
    Public Property HighlightColor As Color = Color.FromArgb(255, 200, 0)

    ''' <summary>
    ''' The tape-measure colour.
    ''' </summary>
    Public Property MeasureColor As Color = Color.FromArgb(220, 0, 120)

    Public Event PartClicked(part As Part3D)
    Public Event PartActivated(part As Part3D)
    Public Event OptionsChanged()

#End Region

#Region "Status"

    Private _hdc As IntPtr
    Private _hglrc As IntPtr
    Private _glFailed As String

    Private _space As LayoutSpace
    Private ReadOnly _lists As New Dictionary(Of Part3D, UInteger)
    Private ReadOnly _plainLists As New Dictionary(Of Part3D, UInteger)   ' the same without colours, drawn in the highlight colour
    Private ReadOnly _edgeLists As New Dictionary(Of Part3D, UInteger)    ' each part's edges
    Private ReadOnly _doorOfPart As New Dictionary(Of Part3D, DoorHinge) ' the door that carries each part
    Private ReadOnly _textures As New Dictionary(Of BoxPicture, UInteger)
    ''' <summary>
    ''' Set when the layout changes. The next paint then throws away every list and texture, not
    ''' only the stale ones.
    ''' </summary>
    Private _listsDirty As Boolean

    ' camera
    Private _target As New Vec3(0, 0, 0)
    ''' <summary>
    ''' _scale is world units per pixel, so a smaller value means zoomed in. _pitch stays within
    ''' ±89.9 degrees (see Axes).
    ''' </summary>
    Private _yaw As Double = -25, _pitch As Double = 20, _scale As Double = 1.0
    ''' <summary>
    ''' True while the camera shows the automatic fit. Orbiting, sliding, wheel zoom and ZoomToPart
    ''' clear it, and after that resizes no longer refit.
    ''' </summary>
    Private _autoFit As Boolean
    Private _fitSize As Size          ' the size the camera was last fitted to

    ' mouse
    Private _down, _last As Point
    Private _button As MouseButtons = 0
    Private _dragged As Boolean

    Private _selected As Part3D
    Private _showTransparency As Boolean = True
    Private _showEdges As Boolean = True
    ''' <summary>
    ''' Starts off screen, so the first click never counts as a repeated click on the same spot.
    ''' </summary>
    Private _clickPoint As Point = New Point(-100, -100)   ' where the last click landed
    ''' <summary>
    ''' Tick count of the last selecting click. It is set to 0 after a double click, so a third
    ''' click starts afresh.
    ''' </summary>
    Private _clickTime As Long

    Private _animateDoors As Boolean = True
    Private ReadOnly _doorTimer As New Timer With {.Interval = 15}   ' ~65 fps while anything is moving
    Private ReadOnly _doorClock As New Stopwatch                      ' paces the swings to real degrees per second
    Private ReadOnly _wireClock As New Stopwatch                      ' paces how often the door wires follow during a swing
    Private Const DoorSpeed As Double = 180.0                         ' degrees per second
    ''' <summary>
    ''' The shortest time between two updates of the wires that follow a moving door.
    ''' </summary>
    Private Const WireStepMs As Integer = 50

    ''' <summary>Parts whose display lists must be rebuilt before the next paint.</summary>
    Private ReadOnly _stale As New HashSet(Of Part3D)

    Private ReadOnly _menu As New ContextMenuStrip
    Private ReadOnly _miView, _miFront, _miBack, _miTop, _miBottom, _miLeft, _miRight As New ToolStripMenuItem
    Private ReadOnly _miDoors, _miOpen90, _miOpen120, _miClose, _miOpenMax, _miOpenAll, _miOpenAllMax, _miCloseAll, _miAnimate As New ToolStripMenuItem
    Private ReadOnly _miTransparency, _miEdges, _miFit, _miMeasure As New ToolStripMenuItem
    Private _menuDoor As DoorHinge

    ' measuring tape
    Private _measuring As Boolean
    Private _hover As Vec3?
    Private Enum SnapKind
        None
        Corner
        Centre
    End Enum
    Private _hoverSnap As SnapKind
    Private _hoverAt As Point = New Point(-100, -100)
    Private _measureA, _measureB As Vec3?
    Private Const SnapPixels As Double = 10.0          ' how close on screen a point must be to snap to it

    ' an OpenGL font (wglUseFontBitmapsW) drawn with raster positions
    Private _fontLists As UInteger
    Private Const FontFirst As Integer = 32            ' the first code of the font; 'Delta' is glyph 224
    ''' <summary>
    ''' 224 codes from 32 (so 32 to 255), plus one list for Delta.
    ''' </summary>
    Private Const FontCount As Integer = 225
    Private Shared ReadOnly Delta As Char = ChrW(&H394)

    ' the extents of all parts with geometry, for the depth range of the camera
    Private _sceneCentre As New Vec3(0, 0, 0)
    ''' <summary>
    ''' This is the length of the whole bounding diagonal, not half of it, so the depth range has
    ''' room to spare. It stays 1000 until a scene is measured.
    ''' </summary>
    Private _sceneRadius As Double = 1000

    ''' <summary>Per-part depth offset, so that coinciding faces resolve in a fixed order.</summary>
    Private ReadOnly _depthOffsets As New Dictionary(Of Part3D, Single)

    Public Sub New()
        ' WinForms double buffering is off and nothing erases the background. OpenGL draws
        ' straight into the window's own DC and swaps its own buffers.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.Opaque, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
        DoubleBuffered = False
        TabStop = True
        BuildMenu()
        AddHandler _doorTimer.Tick, AddressOf OnDoorTick
    End Sub

#End Region

#Region "Pane"

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle Or &H20 ' CS_OWNDC: the window keeps its own device context, as OpenGL needs.
            Return cp
        End Get
    End Property

    Public ReadOnly Property Space As LayoutSpace
        Get
            Return _space
        End Get
    End Property

    Public Property SelectedPart As Part3D
        Get
            Return _selected
        End Get
        Set(value As Part3D)
            ' The setter only repaints and raises no event. The mouse and keyboard callers raise
            ' PartClicked themselves.
            If value Is _selected Then Return
            _selected = value
            Invalidate()
        End Set
    End Property

    Public Sub ShowSpace(space As LayoutSpace)
        _space = space
        _selected = Nothing
        _measureA = Nothing : _measureB = Nothing : _hover = Nothing
        ' Without a space the tape is switched off. With a space it stays on, with its points
        ' cleared.
        If space Is Nothing Then Measuring = False

        ' Rebuild the lists, measure the scene, then zoom to fit.
        _listsDirty = True
        ' This must run before any list is built, because ListFrame reads _doorOfPart. Lists built
        ' with an old door map would sit in the wrong frame.
        ComputeScene()
        ' ZoomFit fits to the current ClientSize, which may not be final yet. Clearing _fitSize
        ' afterwards makes NeedsRefit true at the next paint or resize.
        ZoomFit()
        ' the next paint fits again at the real window size
        _fitSize = Size.Empty
    End Sub

    ''' <summary>
    ''' Measures the scene and gives each part its depth offset; also notes which door carries
    ''' which part.
    ''' </summary>
    Private Sub ComputeScene()
        _sceneCentre = New Vec3(0, 0, 0)
        ' These are the defaults for an empty space. With the target at the origin, the depth
        ' range then spans ±1010.
        _sceneRadius = 1000
        _depthOffsets.Clear() : _doorOfPart.Clear()
        If _space Is Nothing Then Return

        For Each p In _space.Parts
            _depthOffsets(p) = DepthOffset(p)
        Next
        ' Every part carried by a door (the door itself and all its children):
        For Each h In _space.Doors()
            ' A part under several doors ends up with the last door that Doors() lists.
            For Each d In h.Door.SelfAndDescendants()
                _doorOfPart(d) = h
            Next
        Next

        ' The extents of all parts with geometry.
        Dim mn As New Vec3(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Dim mx As New Vec3(Double.MinValue, Double.MinValue, Double.MinValue)
        Dim any As Boolean
        Dim a, b As Vec3
        For Each p In _space.Parts
            ' Parts count here whether shown or not, so hiding parts never shrinks the depth
            ' range. The fit uses only the shown ones.
            If p.HasGeometry AndAlso p.WorldBounds(a, b, False) Then
                mn = Vec3.Min(mn, a) : mx = Vec3.Max(mx, b)
                any = True
            End If
        Next
        If any Then
            _sceneCentre = (mn + mx) * 0.5
            ' At least 10, so a tiny or flat scene still gets a usable depth range.
            _sceneRadius = Math.Max(10.0, (mx - mn).Length)
        End If
    End Sub

    ''' <summary>
    ''' Depth offset for a part: deeper nested parts and small parts get less, doors one less, so
    ''' that details win over the bodies they sit on.
    ''' </summary>
    Private Shared Function DepthOffset(p As Part3D) As Single
        Dim level = 0, o As Part3D = p.Parent
        ' Nesting counts at most 10 levels, which keeps the base offset at 1 or more.
        While o IsNot Nothing AndAlso level < 10
            level += 1
            o = o.Parent
        End While
        ' Example: a top-level part (level 0) gets 41, a part three levels down gets 29, and one
        ' ten or more levels down gets 1.
        Dim d = 1.0 + 4.0 * (10 - level)
        If p.HasGeometry Then
            ' bigger parts get a little more
            Dim meshSize = (p.Mesh.BoundsMax - p.Mesh.BoundsMin).Length
            ' The bonus is log2(size / 50) / 2.7, clamped to 0..2. A mesh diagonal of 50 adds 0,
            ' 400 adds 3 / 2.7 ≈ 1.1, and anything from about 2100 adds 2.
            d += Math.Max(0, Math.Min(2, Math.Log(Math.Max(meshSize, 1) / 50, 2) / 2.7))
        End If
        If LayoutSpace.IsDoor(p) Then d -= 1
        ' Every result is at least 1, so even a door at the deepest level keeps a positive offset.
        Return CSng(Math.Max(1.0, d))
    End Function

    ''' <summary>Half the depth range of the projection: enough for the whole scene from the camera's target.</summary>
    Private Function ViewDepth() As Double
        ' The target's distance from the scene centre plus the scene size. Every part then lies
        ' within ±ViewDepth of the target along the view, wherever the camera has slid.
        Return (_target - _sceneCentre).Length + _sceneRadius + 10
    End Function

    Public Property ShowTransparency As Boolean
        Get
            Return _showTransparency
        End Get
        Set(value As Boolean)
            If value = _showTransparency Then Return
            _showTransparency = value
            Invalidate()
        End Set
    End Property

    Public Property ShowEdges As Boolean
        Get
            Return _showEdges
        End Get
        Set(value As Boolean)
            If value = _showEdges Then Return
            _showEdges = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Something was shown or hidden: the door wires follow, the affected lists are rebuilt.</summary>
    Public Sub VisibilityChanged()
        ' The parts it returns get their lists rebuilt at the next paint, except those carried by
        ' a door (see MarkStale).
        If _space IsNot Nothing Then MarkStale(_space.RefreshDoorWires())
        Invalidate()
    End Sub

    Public Sub ZoomFit()
        FitVisible()
        Invalidate()
    End Sub

    ''' <summary>Fits all visible parts into the view.</summary>
    Private Sub FitVisible()
        Dim extent = VisibleBounds()
        If extent Is Nothing Then
            ' Nothing is shown: reset to the origin at one unit per pixel.
            _target = New Vec3(0, 0, 0) : _scale = 1.0
        Else
            FitBox(extent.Item1, extent.Item2)
        End If
        ' Remember the size that was fitted to, so NeedsRefit only refits when the window has
        ' really changed size.
        _autoFit = True
        _fitSize = ClientSize
    End Sub

    ''' <summary>Should the view repeat the automatic fit?  Only before the user has moved the
    ''' camera, only while a space is shown, and only once the window has a real size that differs
    ''' from the last fit.</summary>
    Private Function NeedsRefit() As Boolean
        ' Sizes under 50 pixels are not refitted to, because FitBox would treat them as 50 anyway.
        Return _autoFit AndAlso _space IsNot Nothing AndAlso
               ClientSize.Width >= 50 AndAlso ClientSize.Height >= 50 AndAlso
               ClientSize <> _fitSize
    End Function

    Public Sub ZoomToPart(p As Part3D)
        Dim mn As Vec3, mx As Vec3
        If p IsNot Nothing AndAlso p.WorldBounds(mn, mx, True) Then
            FitBox(mn, mx)
            ' Clear the automatic fit so that a resize doesn't replace the zoom to this part.
            _autoFit = False : Invalidate()
        End If
    End Sub

    Public Sub SetView(yaw As Double, pitch As Double)
        _yaw = yaw : _pitch = pitch
        ' Each standard view refits the visible parts and turns the automatic fit back on.
        ZoomFit()
    End Sub

    Private Sub FitBox(mn As Vec3, mx As Vec3)
        _target = (mn + mx) * 0.5
        Dim r, u, fwd As Vec3
        Axes(r, u, fwd)

        ' Project all eight corners onto the screen axes and fit width and height separately.
        Dim hw = 0.0, hh = 0.0
        For k = 0 To 7
            ' Bits 0, 1 and 2 of k choose max or min in X, Y and Z, which gives the eight box
            ' corners.
            Dim c As New Vec3(If((k And 1) <> 0, mx.X, mn.X), If((k And 2) <> 0, mx.Y, mn.Y), If((k And 4) <> 0, mx.Z, mn.Z))
            Dim d = c - _target
            hw = Math.Max(hw, Math.Abs(d.Dot(r)))
            hh = Math.Max(hh, Math.Abs(d.Dot(u)))
        Next
        Dim w = Math.Max(ClientSize.Width, 50)
        Dim h = Math.Max(ClientSize.Height, 50)
        ' The factor 0.9 leaves a 5% margin on each side. Example: corners reaching 500 units
        ' right of the target in an 800 × 600 window give 2 × 500 / 720 ≈ 1.39 units per pixel,
        ' unless the height needs more.
        _scale = Math.Max(2 * hw / (w * 0.9), 2 * hh / (h * 0.9))
        ' A point-sized box gives 0 and bad bounds give NaN. Both fall back to one unit per pixel.
        If _scale <= 0 OrElse Double.IsNaN(_scale) Then _scale = 1
    End Sub

    ''' <summary>Three orthogonal vectors for the current camera: <paramref name="r"/> (right),
    ''' <paramref name="u"/> (up) and <paramref name="f"/> (the viewing direction).</summary>
    Private Sub Axes(ByRef r As Vec3, ByRef u As Vec3, ByRef f As Vec3)
        Dim a = _yaw * Math.PI / 180
        Dim b = _pitch * Math.PI / 180
        ' Yaw 0 and pitch 0 look along +Y, with right = +X and up = +Z. Positive pitch looks down,
        ' and yaw 90 looks along +X.
        f = New Vec3(Math.Sin(a) * Math.Cos(b), Math.Cos(a) * Math.Cos(b), -Math.Sin(b))
        ' At pitch ±90 the view direction is parallel to Z and this cross product vanishes. That
        ' is why pitch is held within ±89.9.
        r = f.Cross(New Vec3(0, 0, 1)).Normalized()
        u = r.Cross(f)
    End Sub

    ''' <summary>The matrix from world to camera space.</summary>
    Private Function ViewMatrix() As Double()
        ' The matrix is column-major for glLoadMatrixd. The rows of the rotation are r, u and −f,
        ' and the translation puts the target at the camera origin, so the orthographic depth
        ' range is centred on it.
        Dim r, u, fwd As Vec3
        Axes(r, u, fwd)
        '     right    up   back = -forward
        Return {r.X, u.X, -fwd.X, 0, r.Y, u.Y, -fwd.Y, 0, r.Z, u.Z, -fwd.Z, 0, -r.Dot(_target), -u.Dot(_target), fwd.Dot(_target), 1}
    End Function

    ''' <summary>The minimum and maximum of all visible parts of the scene; nothing found = <c>Nothing</c>.</summary>
    Private Function VisibleBounds() As Tuple(Of Vec3, Vec3)
        If _space Is Nothing Then Return Nothing
        Dim any As Boolean, mn As New Vec3(Double.MaxValue, Double.MaxValue, Double.MaxValue), mx As New Vec3(Double.MinValue, Double.MinValue, Double.MinValue)
        Dim a, b As Vec3
        For Each p In _space.Parts
            If p.IsShown AndAlso p.WorldBounds(a, b, False) Then
                mn = Vec3.Min(mn, a) : mx = Vec3.Max(mx, b) : any = True
            End If
        Next
        Return If(any, Tuple.Create(mn, mx), Nothing)
    End Function

#End Region

#Region "GL-Drawing-area"

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            ' With CS_OWNDC this DC stays valid for the window's lifetime. It is kept and used for
            ' every paint and for the font lists.
            _hdc = GetDC(Handle)

            ' Ask for a pixel format OpenGL can draw on (window, double buffered, RGBA) with
            ' 32 colour bits and a 24-bit depth buffer, then create the context.
            Dim pfd As New PIXELFORMATDESCRIPTOR With {
                .nSize = CUShort(Marshal.SizeOf(GetType(PIXELFORMATDESCRIPTOR))),
                .nVersion = 1, .dwFlags = PFD_DRAW_TO_WINDOW Or PFD_SUPPORT_OPENGL Or PFD_DOUBLEBUFFER,
                .iPixelType = 0, .cColorBits = 32, .cDepthBits = 24, .iLayerType = 0}
            Dim format = ChoosePixelFormat(_hdc, pfd)
            ' On failure _glFailed holds the reason and _hglrc stays zero. OnPaint then shows the
            ' text instead of drawing.
            If format = 0 OrElse Not SetPixelFormat(_hdc, format, pfd) Then
                _glFailed = "No OpenGL pixel format"
                Return
            End If
            _hglrc = wglCreateContext(_hdc)
            If _hglrc = IntPtr.Zero Then
                _glFailed = "OpenGL context could not be created"
                Return
            End If
            ' The context is made current again on every paint. glGetString below needs a current
            ' context.
            wglMakeCurrent(_hdc, _hglrc)
            AppLog.Write("3D view: OpenGL context created (pixel format {0})", format)

            ' Which driver is actually drawing.
            Try
                Dim vendor = Marshal.PtrToStringAnsi(glGetString(GL_VENDOR))
                Dim renderer = Marshal.PtrToStringAnsi(glGetString(GL_RENDERER))
                Dim version = Marshal.PtrToStringAnsi(glGetString(GL_VERSION))
                Dim software = renderer IsNot Nothing AndAlso renderer.IndexOf("GDI Generic", StringComparison.OrdinalIgnoreCase) >= 0
                AppLog.Write("3D view: OpenGL {0} by {1}, version {2}{3}", renderer, vendor, version,
                             If(software, " (Windows' software renderer: drawn by the CPU)", " (graphics card)"))
            Catch ex As Exception
                AppLog.Write("3D view: OpenGL renderer unknown: {0}", ex.Message)
            End Try
        Catch ex As Exception
            _glFailed = ex.Message
            AppLog.WriteError("3D view: OpenGL", ex)
        End Try
    End Sub

    ''' <summary>Throws away all display lists and textures.</summary>
    Private Sub DeleteLists()
        ' Only valid with this control's context current. It is called only from OnPaint, after
        ' wglMakeCurrent.
        For Each L In _lists.Values
            If L <> 0 Then glDeleteLists(L, 1)
        Next
        For Each L In _plainLists.Values
            If L <> 0 Then glDeleteLists(L, 1)
        Next
        For Each L In _edgeLists.Values
            If L <> 0 Then glDeleteLists(L, 1)
        Next
        _lists.Clear() : _plainLists.Clear() : _edgeLists.Clear()
        For Each t In _textures.Values
            ' The name goes by reference, so it is passed through a local copy.
            Dim tex = t
            If tex <> 0 Then glDeleteTextures(1, tex)
        Next
        _textures.Clear()
    End Sub

    ''' <summary>The texture of a picture, uploaded the first time it's needed (0 if that failed).</summary>
    Private Function TextureOf(pic As BoxPicture) As UInteger
        Dim tex As UInteger
        ' A failed upload is cached as 0 too, so it isn't retried every frame.
        If _textures.TryGetValue(pic, tex) Then Return tex
        tex = 0
        Try
            glGenTextures(1, tex)
            If tex <> 0 Then
                glBindTexture(GL_TEXTURE_2D, tex)
                ' Rows are read tightly packed, with no padding to 4 bytes at the end of each row.
                glPixelStorei(GL_UNPACK_ALIGNMENT, 1)
                glTexParameteri(GL_TEXTURE_2D, GL_TEXTURE_MIN_FILTER, GL_LINEAR)
                glTexParameteri(GL_TEXTURE_2D, GL_TEXTURE_MAG_FILTER, GL_LINEAR)
                glTexParameteri(GL_TEXTURE_2D, GL_TEXTURE_WRAP_S, GL_CLAMP)
                glTexParameteri(GL_TEXTURE_2D, GL_TEXTURE_WRAP_T, GL_CLAMP)
                ' Pixels must hold Width × Height × 4 bytes in B, G, R, A order. The first row
                ' lands at t = 0.
                glTexImage2D(GL_TEXTURE_2D, 0, GL_RGBA, pic.Width, pic.Height, 0, GL_BGRA_EXT, GL_UNSIGNED_BYTE, pic.Pixels)
                glBindTexture(GL_TEXTURE_2D, 0)
            End If
        Catch ex As Exception
            AppLog.WriteError("3D view: picture texture", ex)
            tex = 0
        End Try
        _textures(pic) = tex
        Return tex
    End Function

    ''' <summary>Draws the pictures of the visible parts as textured quads just in front of their faces.</summary>
    Private Sub DrawPictures(selected As Part3D)
        Dim started = False
        For Each p In _space.Parts
            ' The selected part's pictures are left out so its highlight stays whole.
            If p IsNot selected AndAlso p.IsShown AndAlso p.HasGeometry Then
                Dim pic = p.Mesh.Picture
                If pic IsNot Nothing AndAlso pic.Corners IsNot Nothing AndAlso pic.Corners.Length = 4 Then
                    Dim tex = TextureOf(pic)
                    If tex <> 0 Then
                        If Not started Then
                            glEnable(GL_TEXTURE_2D)
                            glTexEnvi(GL_TEXTURE_ENV, GL_TEXTURE_ENV_MODE, GL_MODULATE)
                            glEnable(GL_BLEND) : glBlendFunc(GL_SRC_ALPHA, GL_ONE_MINUS_SRC_ALPHA)
                            ' No polygon offset for the quads. The 0.1 lift along the normal keeps
                            ' them in front of the face.
                            glPolygonOffset(0, 0)
                            started = True
                        End If
                        glBindTexture(GL_TEXTURE_2D, tex)
                        ' Transparency is clamped to 0..255 and subtracted from 255, so a part
                        ' with 100 gets alpha 155.
                        glColor4ub(255, 255, 255, CByte(255 - Math.Max(0, Math.Min(255, p.Transparency))))
                        Dim f = p.World
                        Dim n = f.ApplyDir(pic.Normal).Normalized()
                        Dim lift = n * 0.1
                        ' Corners 0 to 3 get (0,1), (1,1), (1,0) and (0,0), so corners 2 and 3
                        ' take the first row of Pixels.
                        Dim uv = {(0.0, 1.0), (1.0, 1.0), (1.0, 0.0), (0.0, 0.0)}
                        glBegin(GL_QUADS)
                        glNormal3d(n.X, n.Y, n.Z)
                        For k = 0 To 3
                            Dim v = f.Apply(pic.Corners(k)) + lift
                            glTexCoord2d(uv(k).Item1, uv(k).Item2)
                            glVertex3d(v.X, v.Y, v.Z)
                        Next
                        glEnd()
                    End If
                End If
            End If
        Next
        If started Then
            glBindTexture(GL_TEXTURE_2D, 0) : glDisable(GL_TEXTURE_2D) : glDisable(GL_BLEND)
        End If
    End Sub

    ''' <summary>The display list of a part's edges (0 if it has none).</summary>
    Private Function EdgeListOf(p As Part3D) As UInteger
        Dim list As UInteger
        If _edgeLists.TryGetValue(p, list) Then Return list
        list = 0
        ' Built in the same frame as the triangle lists, so PushDoor places edges and faces alike.
        Dim edges = p.BuildWorldEdges(ListFrame(p))
        ' At least six floats, which is one line of two points. The result, even 0, is cached.
        If edges.Length >= 6 Then
            Dim pin = GCHandle.Alloc(edges, GCHandleType.Pinned)
            Try
                glEnableClientState(GL_VERTEX_ARRAY)
                glVertexPointer(3, GL_FLOAT, 0, pin.AddrOfPinnedObject())
                list = glGenLists(1)
                If list <> 0 Then
                    glNewList(list, GL_COMPILE)
                    ' Three floats per vertex, two vertices per line.
                    glDrawArrays(GL_LINES, 0, edges.Length \ 3)
                    glEndList()
                End If
            Finally
                glDisableClientState(GL_VERTEX_ARRAY)
                pin.Free()
            End Try
        End If
        _edgeLists(p) = list
        Return list
    End Function

    ''' <summary>Compiles a part's triangles into a display list, with or without their colours.</summary>
    Private Function Compile(p As Part3D, withColours As Boolean) As UInteger
        ' Door-carried parts are compiled in their closed position and turned at draw time by
        ' PushDoor.
        Dim soup = p.BuildWorldTriangles(ListFrame(p))
        If soup Is Nothing OrElse soup.Count = 0 Then Return 0
        ' Pinned only while compiling. GL_COMPILE copies the array contents into the list when
        ' glDrawArrays runs, so the arrays are not needed afterwards.
        Dim pos = GCHandle.Alloc(soup.Positions, GCHandleType.Pinned)
        Dim nrm = GCHandle.Alloc(soup.Normals, GCHandleType.Pinned)
        Dim col = GCHandle.Alloc(soup.Colours, GCHandleType.Pinned)
        Try
            glEnableClientState(GL_VERTEX_ARRAY)
            glEnableClientState(GL_NORMAL_ARRAY)
            If withColours Then
                glEnableClientState(GL_COLOR_ARRAY)
            Else
                ' The plain list has no colour array. The current glColor, the highlight, then
                ' gives the colour through GL_COLOR_MATERIAL.
                glDisableClientState(GL_COLOR_ARRAY)
            End If
            glVertexPointer(3, GL_FLOAT, 0, pos.AddrOfPinnedObject())
            glNormalPointer(GL_FLOAT, 0, nrm.AddrOfPinnedObject())
            If withColours Then glColorPointer(4, GL_UNSIGNED_BYTE, 0, col.AddrOfPinnedObject())
            Dim list = glGenLists(1)
            ' A Return inside Try still runs Finally, which disables the arrays and frees the
            ' pins.
            If list = 0 Then Return 0
            glNewList(list, GL_COMPILE)
            glDrawArrays(GL_TRIANGLES, 0, soup.Count)
            glEndList()
            Return list
        Finally
            glDisableClientState(GL_COLOR_ARRAY)
            glDisableClientState(GL_NORMAL_ARRAY)
            glDisableClientState(GL_VERTEX_ARRAY)
            pos.Free()
            nrm.Free()
            col.Free()
        End Try
    End Function

    Private Function ListOf(p As Part3D) As UInteger
        Dim list As UInteger
        If Not _lists.TryGetValue(p, list) Then
            ' Compiled on first draw, in the context OnPaint made current. A 0 result is cached
            ' like a real list.
            list = Compile(p, True)
            _lists(p) = list
        End If
        Return list
    End Function

    Private Function PlainListOf(p As Part3D) As UInteger
        Dim list As UInteger
        If Not _plainLists.TryGetValue(p, list) Then
            list = Compile(p, False)
            _plainLists(p) = list
        End If
        Return list
    End Function

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' OnPaint covers the whole area; nothing to do here.
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If _hglrc = IntPtr.Zero Then
            e.Graphics.Clear(BackgroundColor)
            TextRenderer.DrawText(e.Graphics, If(_glFailed, Lang.GetText("View3D.NoOpenGL", "OpenGL is not available")), Font, ClientRectangle, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Return
        End If
        ' This runs before any drawing, so the first frame after ShowSpace or a resize already
        ' uses the new fit.
        If NeedsRefit() Then FitVisible()

        Try
            wglMakeCurrent(_hdc, _hglrc)

            ' A full reset covers everything in the stale set, so the set is cleared along with
            ' it.
            If _listsDirty Then
                DeleteLists()
                _listsDirty = False
                _stale.Clear()
            ElseIf _stale.Count > 0 Then
                ' Only the lists are dropped here. The next DrawPart or EdgeListOf rebuilds them.
                For Each s In _stale
                    Dim L As UInteger
                    If _lists.TryGetValue(s, L) Then
                        If L <> 0 Then glDeleteLists(L, 1)
                        _lists.Remove(s)
                    End If
                    If _plainLists.TryGetValue(s, L) Then
                        If L <> 0 Then glDeleteLists(L, 1)
                        _plainLists.Remove(s)
                    End If
                    If _edgeLists.TryGetValue(s, L) Then
                        If L <> 0 Then glDeleteLists(L, 1)
                        _edgeLists.Remove(s)
                    End If
                Next
                _stale.Clear()
            End If
            ' At least one pixel each way. A zero-sized window would make glOrtho's left and right
            ' equal.
            Dim w = Math.Max(ClientSize.Width, 1), h = Math.Max(ClientSize.Height, 1)
            glViewport(0, 0, w, h)
            glClearColor(BackgroundColor.R / 255.0F, BackgroundColor.G / 255.0F, BackgroundColor.B / 255.0F, 1)
            glClear(GL_COLOR_BUFFER_BIT Or GL_DEPTH_BUFFER_BIT)

            glMatrixMode(GL_PROJECTION) : glLoadIdentity()
            ' The projection is in world units. An 800-pixel-wide window at 2 units per pixel
            ' spans 1600 units, ±800 around the target.
            Dim hw = w * _scale / 2, hh = h * _scale / 2, zRange = ViewDepth()
            glOrtho(-hw, hw, -hh, hh, -zRange, zRange)
            ' The lights below are set under this identity matrix, so their directions stay in
            ' camera space. They must stay before the camera matrix is loaded.
            glMatrixMode(GL_MODELVIEW) : glLoadIdentity()

            ' A main light and a mild fill light, fixed to the camera, so that no face turns black.
            glLightfv(GL_LIGHT0, GL_POSITION, {0.2F, 0.3F, 1.0F, 0})
            glLightfv(GL_LIGHT0, GL_DIFFUSE, {0.75F, 0.75F, 0.75F, 1})
            glLightfv(GL_LIGHT0, GL_SPECULAR, {0.15F, 0.15F, 0.15F, 1})
            glLightfv(GL_LIGHT1, GL_POSITION, {-0.6F, 0.8F, 0.3F, 0})
            glLightfv(GL_LIGHT1, GL_DIFFUSE, {0.25F, 0.25F, 0.25F, 1})
            glLightModelfv(GL_LIGHT_MODEL_AMBIENT, {0.32F, 0.32F, 0.32F, 1})
            ' Two-sided lighting also lights back faces, using their normals flipped.
            glLightModeli(GL_LIGHT_MODEL_TWO_SIDE, 1)

            ' The camera.
            glLoadMatrixd(ViewMatrix())

            ' LEQUAL lets something drawn later at the same depth still pass.
            glEnable(GL_DEPTH_TEST) : glDepthFunc(GL_LEQUAL)
            glEnable(GL_LIGHTING) : glEnable(GL_LIGHT0) : glEnable(GL_LIGHT1)
            glEnable(GL_NORMALIZE) : glShadeModel(GL_SMOOTH)
            ' With COLOR_MATERIAL, the vertex colours (or the highlight glColor) drive ambient and
            ' diffuse.
            glColorMaterial(GL_FRONT_AND_BACK, GL_AMBIENT_AND_DIFFUSE) : glEnable(GL_COLOR_MATERIAL)
            glMaterialfv(GL_FRONT_AND_BACK, GL_SPECULAR, {0.2F, 0.2F, 0.2F, 1})
            glMaterialfv(GL_FRONT_AND_BACK, GL_SHININESS, {20.0F})

            ' Filled faces are pushed back a little (per part, see DepthOffset) so the edges win.
            glEnable(GL_POLYGON_OFFSET_FILL) : glPolygonOffset(1, 1) : glPolygonMode(GL_FRONT_AND_BACK, GL_FILL)

            If _space IsNot Nothing Then
                ' First all opaque parts; the translucent ones are collected and drawn afterwards.
                Dim shownSelected = If(_selected IsNot Nothing AndAlso _selected.IsShown, _selected, Nothing)
                ' shownSelected above is Nothing when the selected part is hidden, so a hidden
                ' part is never highlighted.
                Dim translucent As New List(Of Part3D)
                For Each p In _space.Parts
                    If p.IsShown AndAlso p.HasGeometry Then
                        ' With transparency switched off, translucent parts are drawn opaque along
                        ' with the rest.
                        If _showTransparency AndAlso p.Transparency > 0 Then translucent.Add(p) Else DrawPart(p, p Is shownSelected, 255)
                    End If
                Next
                ' Pictures on the faces of the visible parts.
                DrawPictures(shownSelected)
                If translucent.Count > 0 Then
                    ' Translucent parts back to front, blended, without writing depth.
                    Dim r, u, fwd As Vec3
                    Axes(r, u, fwd)
                    ' Farthest first: a larger depth along the view direction sorts earlier.
                    translucent.Sort(Function(a, b) Depth(b, fwd).CompareTo(Depth(a, fwd)))
                    ' Depth writes are off so translucent parts don't hide each other. Depth
                    ' testing stays on, so opaque parts in front still cover them.
                    glEnable(GL_BLEND) : glBlendFunc(GL_SRC_ALPHA, GL_ONE_MINUS_SRC_ALPHA) : glDepthMask(0)
                    ' Alpha never drops below 160. Transparency 50 gives 205, and 95 or more gives
                    ' 160.
                    For Each p In translucent : DrawPart(p, p Is shownSelected, CByte(Math.Max(160, 255 - p.Transparency))) : Next
                    glDepthMask(1) : glDisable(GL_BLEND)
                End If

                ' Hair wires on top; the selected one in the highlight colour.
                DrawHairWires(shownSelected)
                ' A selected surface has no triangles of its own; it's drawn as a flat highlight.
                If shownSelected IsNot Nothing AndAlso Not shownSelected.HasGeometry AndAlso shownSelected.Kind = 170 Then DrawSurface(shownSelected)

                If _showEdges Then
                    ' Edges are drawn unlit and without depth writes. The fills were pushed back
                    ' by their offsets, so the edges show on the faces they bound.
                    glDisable(GL_LIGHTING) : glDepthMask(0)
                    glLineWidth(1)
                    glColor4ub(EdgeColor.R, EdgeColor.G, EdgeColor.B, 255)
                    For Each p In _space.Parts
                        If p.IsShown AndAlso p.HasGeometry Then
                            Dim el = EdgeListOf(p)
                            If el <> 0 Then
                                ' The same door rotation as the part's triangles, popped again
                                ' right after.
                                Dim rel = PushDoor(p) : glCallList(el) : If rel Then glPopMatrix()
                            End If
                        End If
                    Next
                    glDepthMask(1) : glEnable(GL_LIGHTING)
                End If
            End If

            ' The measuring tape is drawn over the scene, ignoring depth.
            DrawMeasure()

            glFinish()
            SwapBuffers(_hdc)
        Catch ex As Exception
            ' A failed frame is logged and not swapped. The next paint draws everything again.
            AppLog.WriteError("3D view: drawing", ex)
        End Try
    End Sub

    ''' <summary>Draws one part with its depth offset; the selected one in the highlight colour.</summary>
    Private Sub DrawPart(p As Part3D, selected As Boolean, alpha As Byte)
        Dim offset As Single = 1
        ' TryGetValue clears the variable on a miss, so it is set back to 1. Parts that
        ' ComputeScene hasn't seen use offset 1.
        If Not _depthOffsets.TryGetValue(p, offset) Then offset = 1
        ' The units grow with the part's offset. Higher offsets push a part further back, so
        ' nested details with lower offsets win on shared faces.
        glPolygonOffset(1, offset)
        Dim list = If(selected, PlainListOf(p), ListOf(p))
        If list = 0 Then Return
        Dim pushed = PushDoor(p)
        ' The plain list carries no colours, so this colour with the given alpha is what shows.
        If selected Then glColor4ub(HighlightColor.R, HighlightColor.G, HighlightColor.B, alpha)
        glCallList(list)
        If pushed Then glPopMatrix()
    End Sub

    ''' <summary>Draws all visible hair wires as line strips.</summary>
    Private Sub DrawHairWires(sel As Part3D)
        Dim open = False
        For Each p In _space.Parts
            If p.Wire Is Nothing OrElse Not p.Wire.Hair OrElse Not p.IsShown Then Continue For
            ' The shown points, when set, take precedence over the stored ones.
            Dim pts = If(p.Wire.Shown, p.Wire.Points)
            If pts Is Nothing OrElse pts.Count < 2 Then Continue For
            ' Lighting goes off once, before the first wire, and comes back after the last.
            If Not open Then glDisable(GL_LIGHTING) : glLineWidth(1) : open = True
            If p Is sel Then
                glColor4ub(HighlightColor.R, HighlightColor.G, HighlightColor.B, 255)
            Else
                ' Only the first wire colour is used. Without any, a fixed default colour applies.
                Dim col = Color.FromArgb(If(p.Wire.Colours IsNot Nothing AndAlso p.Wire.Colours.Length > 0, p.Wire.Colours(0), &HFF78AAF0))
                glColor4ub(col.R, col.G, col.B, 255)
            End If
            glBegin(GL_LINE_STRIP)
            For Each v In pts : glVertex3d(v.X, v.Y, v.Z) : Next
            glEnd()
        Next
        If open Then glEnable(GL_LIGHTING)
    End Sub

    ''' <summary>Draws a selected surface as a translucent rectangle in the highlight colour.</summary>
    Private Sub DrawSurface(p As Part3D)
        Dim pt = p.Record?.GetPoint(&HF479)
        If pt Is Nothing Then Return
        Dim f = p.World
        Dim lift = f.AxisZ * 0.5          ' slightly above its plane, so it doesn't fight with faces there
        Dim c(3) As Vec3
        ' A rectangle spanned from the frame origin by X along the frame's X axis and Y along its
        ' Y axis.
        c(0) = f.Origin + lift
        c(1) = f.Apply(New Vec3(pt.Value.X, 0, 0)) + lift
        c(2) = f.Apply(New Vec3(pt.Value.X, pt.Value.Y, 0)) + lift
        c(3) = f.Apply(New Vec3(0, pt.Value.Y, 0)) + lift

        ' Translucent over the scene, without depth writes. Faces in front of it still hide it.
        glEnable(GL_BLEND) : glBlendFunc(GL_SRC_ALPHA, GL_ONE_MINUS_SRC_ALPHA) : glDepthMask(0)
        glColor4ub(HighlightColor.R, HighlightColor.G, HighlightColor.B, 150)
        glBegin(GL_QUADS)
        glNormal3d(f.AxisZ.X, f.AxisZ.Y, f.AxisZ.Z)
        For Each v In c : glVertex3d(v.X, v.Y, v.Z) : Next
        glEnd()
        glDepthMask(1) : glDisable(GL_BLEND)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Fit again to the new size while the camera is still on automatic.
        If NeedsRefit() Then FitVisible()
        Invalidate()
    End Sub

#End Region

#Region "Mouse control"

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Focus lets keys reach OnKeyDown after a click. The button pressed decides the drag mode
        ' until release.
        Focus() : _down = e.Location : _last = e.Location : _button = e.Button : _dragged = False
        ' Capture keeps moves and the release coming even when the mouse leaves the control during
        ' a drag.
        Capture = True
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _button = 0 Then
            ' Hover: while measuring, the point under the mouse follows it.
            If _measuring AndAlso Math.Abs(e.X - _hoverAt.X) + Math.Abs(e.Y - _hoverAt.Y) >= 2 Then _hoverAt = e.Location : _hover = PickPoint(e.X, e.Y, _hoverSnap) : Invalidate()
            Return
        End If
        Dim dx = e.X - _last.X, dy = e.Y - _last.Y
        ' Beyond 3 pixels from the press it is a drag. Until then _last doesn't move, so the first
        ' drag step includes the whole movement so far.
        If Math.Abs(e.X - _down.X) + Math.Abs(e.Y - _down.Y) > 3 Then _dragged = True
        If Not _dragged Then Return
        ' Any drag ends the automatic fit.
        _last = e.Location : _autoFit = False
        If _button = MouseButtons.Left AndAlso (ModifierKeys And Keys.Control) = 0 Then
            ' Orbit around the target.
            _yaw += dx * 0.4
            ' 0.4 degrees per pixel. Yaw is unbounded, and pitch stays within ±89.9 (see Axes).
            _pitch = Math.Max(-89.9, Math.Min(89.9, _pitch + dy * 0.4))
        Else
            ' Slide: the scene follows the mouse.
            Dim r, u, f As Vec3
            Axes(r, u, f)
            ' Pixels times _scale give world units. Screen y grows downwards, hence + u.
            _target = _target - r * (dx * _scale) + u * (dy * _scale)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        Capture = False
        ' A click is a press and release of the same button without dragging.
        Dim isClick = Not _dragged AndAlso e.Button = MouseButtons.Left AndAlso _button = MouseButtons.Left
        Dim isMenu = Not _dragged AndAlso e.Button = MouseButtons.Right AndAlso _button = MouseButtons.Right
        _button = 0
        If isMenu Then ShowMenu(e.Location) : Return
        If isClick Then
            ' Measuring: a click fixes a point.
            If _measuring Then MeasureClick(e.Location) : Return
            ' The second click of a double click selects nothing new.
            Dim now = AppLog.TickCount64
            ' The same place means within half the system double-click rectangle of the previous
            ' click.
            Dim samePlace = Math.Abs(e.X - _clickPoint.X) <= SystemInformation.DoubleClickSize.Width \ 2 AndAlso
                            Math.Abs(e.Y - _clickPoint.Y) <= SystemInformation.DoubleClickSize.Height \ 2
            ' Setting _clickTime to 0 makes sure a third quick click counts as a new one.
            If samePlace AndAlso now - _clickTime <= SystemInformation.DoubleClickTime Then
                _clickTime = 0 : Return
            End If
            ' All parts under the mouse, nearest first; another click on the same spot selects the
            ' part behind the selected one.
            Dim all = PickAll(e.X, e.Y)
            Dim hit As Part3D = Nothing
            If all.Count > 0 Then
                ' If the selection isn't among the hits, IndexOf gives -1 and the nearest part is
                ' chosen. After the farthest part the cycle wraps to the nearest.
                Dim idx = If(samePlace AndAlso _selected IsNot Nothing, all.IndexOf(_selected) + 1, 0)
                hit = all(idx Mod all.Count)
            End If
            _clickPoint = e.Location : _clickTime = now
            SelectedPart = hit
            RaiseEvent PartClicked(hit)
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If e.Button <> MouseButtons.Left OrElse _measuring Then Return
        If _selected IsNot Nothing Then
            RaiseEvent PartActivated(_selected)
        Else
            ZoomFit()                                             ' double-click on empty space: see the whole thing
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Zoom towards the mouse position: the point under the mouse stays there.
        Dim f = If(e.Delta > 0, 1.0 / 1.2, 1.2)
        ' f above zooms in by 1.2 for a positive delta. A zero delta counts as zooming out.
        Dim r, u, fwd As Vec3
        Axes(r, u, fwd)
        Dim ox = (e.X - ClientSize.Width / 2.0) * _scale, oy = (ClientSize.Height / 2.0 - e.Y) * _scale
        ' Example at 2 units per pixel, mouse 100 pixels right of centre: ox = 200, and zooming in
        ' by 1/1.2 moves the target 33.3 to the right. The new scale of 1.667 puts the mouse 166.7
        ' further on, at 200 as before.
        _target += r * (ox * (1 - f)) + u * (oy * (1 - f))
        _scale *= f
        _autoFit = False : Invalidate()
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            ' Otherwise the arrow keys would be taken for focus navigation and never reach
            ' OnKeyDown.
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down : Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Home, Keys.F : ZoomFit()
            Case Keys.D1, Keys.NumPad1 : SetView(0, 0)           ' Front
            Case Keys.D3, Keys.NumPad3 : SetView(-90, 0)         ' Right
            ' 89.9 rather than 90 (see Axes).
            Case Keys.D7, Keys.NumPad7 : SetView(0, 89.9)        ' Top
            Case Keys.D9, Keys.NumPad9 : SetView(180, 0)         ' Back
            Case Keys.Apps : ShowMenu(New Point(ClientSize.Width \ 2, ClientSize.Height \ 2))
            Case Keys.D0, Keys.NumPad0 : SetView(-35, 30)        ' Isometric view
            Case Keys.Left : _yaw -= 10 : _autoFit = False : Invalidate()
            Case Keys.Right : _yaw += 10 : _autoFit = False : Invalidate()
            Case Keys.Up : _pitch = Math.Min(89.9, _pitch + 10) : _autoFit = False : Invalidate()
            Case Keys.Down : _pitch = Math.Max(-89.9, _pitch - 10) : _autoFit = False : Invalidate()
            Case Keys.M   ' Tape measure on and off
                If _space Is Nothing Then Return
                Measuring = Not _measuring
            Case Keys.Escape
                If _measuring Then
                    ' Esc first clears the points. With none set, it leaves measuring mode.
                    If (_measureA Is Nothing) Then Measuring = False Else _measureA = Nothing : _measureB = Nothing : Invalidate()
                Else
                    SelectedPart = Nothing : RaiseEvent PartClicked(Nothing)
                End If
        End Select
    End Sub

    ''' <summary>Depth of a part's centre along the viewing direction (0 without bounds).</summary>
    Private Shared Function Depth(p As Part3D, f As Vec3) As Double
        Dim mn, mx As Vec3
        ' Without bounds, the part sorts as if its centre were at the origin.
        If Not p.WorldBounds(mn, mx, False) Then Return 0
        Return ((mn + mx) * 0.5).Dot(f)
    End Function

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _measuring AndAlso _hover IsNot Nothing Then
            _hover = Nothing
            _hoverAt = New Point(-100, -100)
            Invalidate()
        End If
    End Sub

#End Region

#Region "Measuring tape"

    Public Property Measuring As Boolean
        Get
            Return _measuring
        End Get
        Set(value As Boolean)
            If value = _measuring Then Return
            _measuring = value
            ' Any change of mode drops the points taken so far.
            _measureA = Nothing : _measureB = Nothing : _hover = Nothing
            _hoverAt = New Point(-100, -100)
            Cursor = If(value, Cursors.Cross, Cursors.Default)
            If value Then
                ' Picks at the current mouse position so the hover marker appears without moving
                ' the mouse.
                Dim at = PointToClient(MousePosition)
                If ClientRectangle.Contains(at) Then
                    _hoverAt = at
                    _hover = PickPoint(at.X, at.Y, _hoverSnap)
                End If
            End If
            Invalidate()
        End Set
    End Property

    ''' <summary>A click while measuring: the first point, the second, then a new first one.</summary>
    Private Sub MeasureClick(at As Point)
        Dim snap As SnapKind
        Dim pt = PickPoint(at.X, at.Y, snap)
        ' A click that neither hits a part nor snaps to a point is ignored.
        If pt Is Nothing Then Return
        ' A third click starts a new measurement from that point.
        If _measureA Is Nothing OrElse _measureB IsNot Nothing Then
            _measureA = pt : _measureB = Nothing
        Else
            _measureB = pt
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' The point to measure at the given screen position: a corner or a centre of a part near the
    ''' mouse if one lies within <see cref="SnapPixels"/>, otherwise the point where the ray hits.
    ''' </summary>
    Private Function PickPoint(px As Integer, py As Integer, ByRef snap As SnapKind) As Vec3?
        snap = SnapKind.None
        If _space Is Nothing Then Return Nothing
        Dim r, u, f As Vec3
        Axes(r, u, f)

        ' Rays through the mouse and four points around it; the parts they hit first are the candidates.
        Dim hitPoint As Vec3? = Nothing
        Dim hitParts As New HashSet(Of Part3D)
        ' The four extra rays, 8 pixels off, find parts just beside the mouse so their corners can
        ' snap too.
        Dim spread = 8
        Dim offsets = {New Point(0, 0), New Point(-spread, 0), New Point(spread, 0), New Point(0, -spread), New Point(0, spread)}
        For Each o In offsets
            Dim origin = RayOrigin(px + o.X, py + o.Y, r, u, f)
            Dim best = -1.0
            Dim bestPart As Part3D = Nothing
            For Each p In _space.Parts
                If p.IsShown AndAlso p.HasGeometry Then
                    Dim d = p.RayHit(origin, f)
                    ' Only non-negative distances count as hits. The nearest hit per ray wins.
                    If d >= 0 AndAlso (best < 0 OrElse d < best) Then
                        best = d
                        bestPart = p
                    End If
                End If
            Next
            If bestPart IsNot Nothing Then
                hitParts.Add(bestPart)
                ' Only the centre ray gives the fallback point on a face.
                If o.X = 0 AndAlso o.Y = 0 Then hitPoint = origin + f * best
            End If
        Next

        ' The nearest snap point on screen; of nearly equally near ones the one closest to the camera.
        Dim bestDist = 10.001
        ' bestDist above starts just over SnapPixels, so the first candidate in range is always
        ' taken.
        Dim bestDepth = Double.MaxValue
        Dim bestPoint As Vec3? = Nothing
        Dim bestKind = SnapKind.None
        Dim consider = Sub(v As Vec3, kind As SnapKind)
                           Dim sx = ScreenX(v, r)
                           Dim sy = ScreenY(v, u)
                           Dim dist = Math.Sqrt((sx - px) * (sx - px) + (sy - py) * (sy - py))
                           If dist <= SnapPixels Then
                               Dim along = v.Dot(f)
                               ' AndAlso binds tighter than OrElse. Being nearer on screen by more
                               ' than 1.5 pixels wins outright, and within 1.5 pixels the point
                               ' nearer the camera wins.
                               If dist < bestDist - 1.5 OrElse dist <= bestDist + 1.5 AndAlso along < bestDepth Then
                                   bestDist = dist
                                   bestDepth = along
                                   bestPoint = v
                                   bestKind = kind
                               End If
                           End If
                       End Sub

        ' Corners of the parts under the mouse.
        For Each p In hitParts
            Dim w = p.World
            Dim pos = p.Mesh.Positions
            ' Every vertex of every triangle: nine floats per triangle, three per vertex.
            For i = 0 To p.Mesh.TriangleCount * 9 - 1 Step 3
                consider(w.Apply(New Vec3(pos(i), pos(i + 1), pos(i + 2))), SnapKind.Corner)
            Next
        Next

        ' Centres of all visible parts whose screen box lies near the mouse.
        Dim mn, mx As Vec3
        For Each p In _space.Parts
            If p.IsShown AndAlso p.HasGeometry AndAlso p.Mesh.Centers.Length <> 0 AndAlso p.WorldBounds(mn, mx, False) Then
                Dim minX = Double.MaxValue, maxX = Double.MinValue, minY = Double.MaxValue, maxY = Double.MinValue
                For k = 0 To 7
                    Dim c As New Vec3(If((k And 1) <> 0, mx.X, mn.X), If((k And 2) <> 0, mx.Y, mn.Y), If((k And 4) <> 0, mx.Z, mn.Z))
                    Dim cx = ScreenX(c, r)
                    Dim cy = ScreenY(c, u)
                    minX = Math.Min(minX, cx) : maxX = Math.Max(maxX, cx)
                    minY = Math.Min(minY, cy) : maxY = Math.Max(maxY, cy)
                Next
                ' Only parts whose screen box, widened by SnapPixels, contains the mouse have
                ' their centres tried.
                If px >= minX - SnapPixels AndAlso px <= maxX + SnapPixels AndAlso py >= minY - SnapPixels AndAlso py <= maxY + SnapPixels Then
                    Dim w = p.World
                    Dim cs = p.Mesh.Centers
                    For i = 0 To cs.Length - 3 Step 3
                        consider(w.Apply(New Vec3(cs(i), cs(i + 1), cs(i + 2))), SnapKind.Centre)
                    Next
                End If
            End If
        Next

        If bestPoint IsNot Nothing Then
            snap = bestKind
            Return bestPoint
        End If
        ' With no snap point in range, this is the face hit of the centre ray, or Nothing.
        Return hitPoint
    End Function

    Private Sub DrawMeasure()
        If Not _measuring Then Return
        Dim r, u, f As Vec3
        ' Drawn over the scene: no lighting, no depth test and no depth writes.
        Axes(r, u, f) : glDisable(GL_LIGHTING) : glDisable(GL_DEPTH_TEST) : glDepthMask(0)

        ' The line between the first point and the second (or the point under the mouse).
        Dim pA = _measureA, pB = If(_measureB, If(_measureA Is Nothing, Nothing, _hover))
        Dim c = MeasureColor
        ' While only the first point is fixed, the line follows the hovered point.
        If pA IsNot Nothing AndAlso pB IsNot Nothing Then
            glLineWidth(2) : glColor4ub(c.R, c.G, c.B, 255)
            glBegin(GL_LINES) : glVertex3d(pA.Value.X, pA.Value.Y, pA.Value.Z) : glVertex3d(pB.Value.X, pB.Value.Y, pB.Value.Z) : glEnd()
            glLineWidth(1)
        End If

        ' Markers and labels in pixel coordinates, so they keep their size.
        Dim w = ClientSize.Width, h = ClientSize.Height
        ' Pixel coordinates with y downwards, matching ScreenX and ScreenY. This replaces the
        ' scene projection until the next paint loads it again.
        glMatrixMode(GL_PROJECTION) : glLoadIdentity() : glOrtho(0, w, h, 0, -1, 1)
        glMatrixMode(GL_MODELVIEW) : glLoadIdentity()
        glEnable(GL_BLEND) : glBlendFunc(GL_SRC_ALPHA, GL_ONE_MINUS_SRC_ALPHA)

        ' The fixed points…
        For Each pt In {pA, _measureB}
            ' The fixed points always get filled squares.
            If pt IsNot Nothing Then Marker(ScreenX(pt.Value, r), ScreenY(pt.Value, u), True, c)
        Next
        ' …and the point under the mouse: a cross for a centre, a filled square for a corner.
        If _hover IsNot Nothing AndAlso _measureB Is Nothing Then
            If _hoverSnap = SnapKind.Centre Then
                CentreMarker(ScreenX(_hover.Value, r), ScreenY(_hover.Value, u), Color.FromArgb(0, 150, 60))
            Else
                ' Plain face hits get an outline, and corners get a filled square.
                Marker(ScreenX(_hover.Value, r), ScreenY(_hover.Value, u), _hoverSnap = SnapKind.Corner, Color.FromArgb(0, 150, 60))
            End If
        End If

        ' The label: length and Δx/Δy/Δz next to the middle of the line.
        If pA IsNot Nothing AndAlso pB IsNot Nothing Then
            Dim d = pB.Value - pA.Value
            Dim labelLines() As String = {MmText(d.Length), Delta & "X " & MmText(Math.Abs(d.X)) & "   " & Delta & "Y " & MmText(Math.Abs(d.Y)) & "   " & Delta & "Z " & MmText(Math.Abs(d.Z))}
            Dim mid = (pA.Value + pB.Value) * 0.5
            ' Placed 8 pixels right of and below the middle of the line. DrawLabel keeps the box
            ' on screen.
            DrawLabel(ScreenX(mid, r) + 8, ScreenY(mid, u) + 8, labelLines, c)
        End If

        ' Quick instruction in the top left corner.
        DrawLabel(8, 8, {Lang.GetText("View3D.Measure.Hint", "Measure: click two points (Esc to stop)")}, Color.FromArgb(60, 60, 60))

        ' Restores the state that the rest of OnPaint set up.
        glDisable(GL_BLEND) : glDepthMask(1) : glEnable(GL_DEPTH_TEST) : glEnable(GL_LIGHTING)
    End Sub

    ''' <summary>A square marker (filled or just an outline) on a light background, in pixel coordinates.</summary>
    Private Sub Marker(x As Double, y As Double, filled As Boolean, c As Color)
        glColor4ub(255, 255, 255, 230)
        glBegin(GL_QUADS)
        ' A white square 11 pixels wide goes behind an 8-pixel coloured one, so the marker shows
        ' on any background.
        glVertex2d(x - 5.5, y - 5.5) : glVertex2d(x + 5.5, y - 5.5) : glVertex2d(x + 5.5, y + 5.5) : glVertex2d(x - 5.5, y + 5.5)
        glEnd()
        glColor4ub(c.R, c.G, c.B, 255)
        If filled Then glBegin(GL_QUADS) Else glLineWidth(1.5F) : glBegin(GL_LINE_LOOP)
        glVertex2d(x - 4, y - 4) : glVertex2d(x + 4, y - 4) : glVertex2d(x + 4, y + 4) : glVertex2d(x - 4, y + 4)
        glEnd() : glLineWidth(1)
    End Sub

    ''' <summary>Marker for a centre: a circle with a cross, drawn once wide in white and once in colour.</summary>
    Private Sub CentreMarker(x As Double, y As Double, c As Color)
        For pass = 0 To 1
            If pass = 0 Then glColor4ub(255, 255, 255, 230) : glLineWidth(4) Else glColor4ub(c.R, c.G, c.B, 255) : glLineWidth(1.6F)
            glBegin(GL_LINE_LOOP)
            For i = 0 To 23
                ' 24 segments of 15 degrees each, with a radius of 6 pixels.
                Dim a = i * Math.PI / 12
                glVertex2d(x + 6 * Math.Cos(a), y + 6 * Math.Sin(a))
            Next
            glEnd()
            glBegin(GL_LINES)
            glVertex2d(x - 9, y) : glVertex2d(x + 9, y) : glVertex2d(x, y - 9) : glVertex2d(x, y + 9)
            glEnd()
        Next
        glLineWidth(1)
    End Sub

    ''' <summary>Start of the ray through a screen point, in front of the whole scene.</summary>
    Private Function RayOrigin(px As Integer, py As Integer, r As Vec3, u As Vec3, f As Vec3) As Vec3
        Dim ox = (px - ClientSize.Width / 2.0) * _scale, oy = (ClientSize.Height / 2.0 - py) * _scale
        ' Moved back by ViewDepth along the view, so the ray starts in front of every part.
        Return _target + r * ox + u * oy - f * ViewDepth()
    End Function

    ''' <summary>Screen coordinates of a world point (right/up axis of the camera).</summary>
    Private Function ScreenX(v As Vec3, r As Vec3) As Double
        ' The inverse of RayOrigin's offsets: pixels from the centre times _scale.
        Return ClientSize.Width / 2.0 + (v - _target).Dot(r) / _scale
    End Function
    Private Function ScreenY(v As Vec3, u As Vec3) As Double
        Return ClientSize.Height / 2.0 - (v - _target).Dot(u) / _scale
    End Function

    ''' <summary>A length in millimetres with one decimal place.</summary>
    Private Shared Function MmText(v As Double) As String
        ' Uses the current culture's decimal separator.
        Return v.ToString("0.0", Globalization.CultureInfo.CurrentCulture) & " mm"
    End Function

    ''' <summary>A label (dark text on white, coloured frame) whose top left corner is at the given point, kept inside the view.</summary>
    Private Sub DrawLabel(x As Double, y As Double, lines() As String, c As Color)
        If Not EnsureFont() Then Return
        Dim lineHeight = Font.Height, textWidth = 0
        ' The box size is measured with GDI on the same Font the glyph lists were built from.
        For Each line In lines : textWidth = Math.Max(textWidth, TextRenderer.MeasureText(line, Font, Size.Empty, TextFormatFlags.NoPadding).Width) : Next
        Dim boxWidth = textWidth + 10, boxHeight = lineHeight * lines.Length + 6
        ' Kept 2 pixels inside the view. Near the right or bottom edge the box moves left or up.
        x = Math.Max(2, Math.Min(x, ClientSize.Width - boxWidth - 2))
        y = Math.Max(2, Math.Min(y, ClientSize.Height - boxHeight - 2))
        glColor4ub(255, 255, 255, 225)
        glBegin(GL_QUADS)
        glVertex2d(x, y) : glVertex2d(x + boxWidth, y) : glVertex2d(x + boxWidth, y + boxHeight) : glVertex2d(x, y + boxHeight)
        glEnd()
        glColor4ub(c.R, c.G, c.B, 255)
        glBegin(GL_LINE_LOOP)
        glVertex2d(x + 0.5, y + 0.5) : glVertex2d(x + boxWidth - 0.5, y + 0.5) : glVertex2d(x + boxWidth - 0.5, y + boxHeight - 0.5) : glVertex2d(x + 0.5, y + boxHeight - 0.5)
        glEnd()
        glColor4ub(30, 30, 30, 255)
        For l = 0 To lines.Length - 1
            ' glRasterPos is transformed like a vertex, so it lands in the pixel projection that
            ' DrawMeasure set up.
            glRasterPos2d(x + 5, y + 3 + lineHeight * l + lineHeight * 0.78)  ' baseline within the box
            Dim codes = lines(l).Select(Function(ch) GlyphIndex(ch)).ToArray()
            ' Each code is added to _fontLists to pick that glyph's list.
            glListBase(_fontLists) : glCallLists(codes.Length, GL_UNSIGNED_SHORT, codes)
        Next
    End Sub

    ''' <summary>Builds the font's bitmap display lists the first time they're needed.</summary>
    Private Function EnsureFont() As Boolean
        If _fontLists <> 0 Then Return True
        ' 225 consecutive list names: 224 for codes 32..255 and one for Delta.
        Dim base = glGenLists(FontCount)
        If base = 0 Then Return False
        ' The glyphs come from this control's Font, which is selected into the window DC only
        ' while they are built.
        Dim hfont = Font.ToHfont(), previous = SelectObject(_hdc, hfont)
        Try
            ' The codes from 32 on; a second try if the first one fails.
            If Not wglUseFontBitmapsW(_hdc, CUInt(FontFirst), 224, base) Then
                wglUseFontBitmapsW(_hdc, CUInt(FontFirst), 224, base)
            End If

            ' 'Δ' is the last glyph, 224.
            wglUseFontBitmapsW(_hdc, CUInt(AscW(Delta)), 1, CUInt(CLng(base) + FontCount - 1))
        Finally
            SelectObject(_hdc, previous) : DeleteObject(hfont)
        End Try
        ' Set even if a glyph build call failed, so the build isn't repeated.
        _fontLists = base
        Return True
    End Function

    ''' <summary>Character → index of its glyph in the font's lists (others become '?').</summary>
    Private Shared Function GlyphIndex(ch As Char) As UShort
        If ch = Delta Then Return 224
        Dim code = AscW(ch)
        ' Example: 'A' (65) gives list 33. Characters outside 32..255 use '?' (63), which gives
        ' 31.
        If code < FontFirst OrElse code > 255 Then code = AscW("?"c)
        Return CUShort(code - FontFirst)
    End Function

#End Region

#Region "Hit testing: Beams"

    ''' <summary>
    ''' The nearest visible part at the given screen coordinates (Nothing if none).
    ''' </summary>
    Public Function Pick(px As Integer, py As Integer) As Part3D
        Dim all = PickAll(px, py)
        Return If(all.Count > 0, all(0), Nothing)
    End Function

    ''' <summary>All visible parts the ray through the given screen coordinates hits, nearest first.</summary>
    Public Function PickAll(px As Integer, py As Integer) As List(Of Part3D)
        Dim hits As New List(Of (Part3D, Double))
        If _space IsNot Nothing Then
            Dim r, u, f As Vec3
            Axes(r, u, f)
            Dim ox = (px - ClientSize.Width / 2.0) * _scale, oy = (ClientSize.Height / 2.0 - py) * _scale
            ' The same ray that RayOrigin builds.
            Dim origin = _target + r * ox + u * oy - f * ViewDepth()
            For Each p In _space.Parts
                If Not p.IsShown OrElse Not p.HasGeometry Then Continue For
                Dim d = p.RayHit(origin, f)
                If d >= 0 Then hits.Add((p, d))
            Next
        End If
        ' Nearest first. Pick, ShowMenu and the click cycling all rely on this order.
        hits.Sort(Function(a, b) a.Item2.CompareTo(b.Item2))
        Return hits.Select(Function(h) h.Item1).ToList()
    End Function

#End Region

End Class
End Namespace
