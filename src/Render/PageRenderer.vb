' Turns one sheet's records into drawing primitives sent to an IDrawSink, in a fixed layering
' order. Render first resets the per-sheet state and, for pages, finds the connection segments. It
' then draws images, the plot frame, the sorted sheet records, the report form or page form, the
' page content, the connection pass and finally the function designations on top. Several fields,
' such as _linkScale, _sheetObject, _layerTextScale and _tagExtents, act as hidden parameters:
' Render sets them just before a draw call and resets them after it, so the draw methods rely on
' that order. Every draw goes through SafeDraw, and the count in _errors is logged at most once
' per sheet.
Imports System.Globalization
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

    ''' <summary>Interprets EPLAN records into drawing primitives. Recursive:
    ''' groups nest, symbols expand to their variant's instances, part symbols
    ''' render plot macros.</summary>
    Partial Public Class PageRenderer

        ' core structure ids
        Public Const T_GROUP As Integer = 26
        Public Const T_TEXT As Integer = 30
        Public Const T_LINE As Integer = 31
        Public Const T_CIRCLE As Integer = 32       ' ellipse / arc
        Public Const T_POLYLINE As Integer = 34
        Public Const T_SPLINE As Integer = 44
        Public Const T_SYMBOLREF As Integer = 42
        Public Const T_CONNSYMBOL As Integer = 130  ' connection symbol (junction/contact)
        Public Const T_CONNPOINT As Integer = 48    ' connection points (explicit vertices)
        Public Const T_PROPTEXT As Integer = 53         ' PAGEPROPERTYTEXT (project/page names - title block)
        Public Const T_RECT As Integer = 89
        Public Const T_ROUNDRECT As Integer = 90
        Public Const T_SIZEBOX As Integer = 142     ' box-size marker of a symbol
        Public Const T_VIEWPORT As Integer = 190
        Public Const T_MODELPART As Integer = 191
        Public Const T_MODELLABEL As Integer = 167
        Public Const T_DIMENSION As Integer = 97
        Public Const T_DIMGROUP As Integer = 98

        Public Const T_IMAGE As Integer = 91
        Public Const T_BLOCKREF As Integer = 144   ' block instance (symbolic block library)
        Public Const T_TABLE As Integer = 128
        Public Const T_QRCODE As Integer = 268
        Public Const T_TEXTBOX As Integer = 83
        ''' <summary>
        ''' Render compares TypeId with the literal 3, which is the same value as this constant,
        ''' when it collects report rows.
        ''' </summary>
        Public Const T_REPORTROW As Integer = 3   ' row of a report table-text (structureid of its children)

        ' spec section 5
        Public Const PID_SYM_POS As Integer = 60762   ' C_POSITION position point
        Public Const PID_SYM_LIB As Integer = 61261   ' C_LIBRARY library name
        Public Const PID_SYM_SYMBOL As Integer = 61262 ' symbol name
        Public Const PID_SYM_VARIANT As Integer = 61263 ' symbol variant
        Public Const PID_CP_POS As Integer = 60862 ' C_POSITION on symbolreference/connsymbol
        Public Const PID_CP_DIR As Integer = 60863 ' C_POSITION second point (pin direction)
        Public Const LAYER_CONNECTIONS As Integer = 311 ' autoconnection stubs (style)

        ''' <summary>
        ''' Source of every record, frame, form and layer lookup used while rendering; it is set
        ''' once in the constructor.
        ''' </summary>
        Private ReadOnly _project As EplanProject
        Public Property Options As New RenderOptions
        ''' <summary>
        ''' Cleared at the start of every Render, so it describes only the most recently rendered
        ''' sheet.
        ''' </summary>
        Public ReadOnly Property Unhandled As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Lets the failure summary at the end of Render be written once per sheet for the lifetime
        ''' of this renderer, even if the sheet is rendered again.
        ''' </summary>
        Private ReadOnly _loggedSheets As New HashSet(Of Sheet)
        Private ReadOnly _bounds As New Dictionary(Of Sheet, RectangleF)
        Private _errors As Integer
        Private ReadOnly _qrCache As New Dictionary(Of String, Boolean(,))
        Private ReadOnly _missingImages As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Set per sheet from PageScale. When it is not 1.0, text and connections are drawn through
        ''' ScaledSink with factor 1/_pageScale. For example, a scale of 1.25 gives a factor of 0.8.
        ''' </summary>
        Private _pageScale As Double = 1.0   ' >1 squeezes the content (scroll column)
        ''' <summary>
        ''' Render switches this between 1.0, for the plot frame and the forms, and 1/_pageScale,
        ''' for the page's own images and content. It ends each Render at 1.0.
        ''' </summary>
        Private _linkScale As Double = 1.0   ' additional scale when links are drawn on the maximized page
        Private _blockScale As Double = 1.0  ' EPLAN block scale on the current page
        Private Const CentreLineOvershoot As Double = 2.16
        Private Const BackgroundColorIndex As Integer = 8
        ''' <summary>
        ''' True only while Render draws a record taken directly from the sheet, either in the main
        ''' loop or in the unified line pass. For symbol references in the final pass it is also
        ''' true, but it is false for connection symbols there.
        ''' </summary>
        Private _sheetObject As Boolean
        Private Const DimArrowLength As Double = 1.2375
        Private Const DimArrowHalfWidth As Double = 0.2875
        Private Const DimOriginRadius As Double = 0.625
        Private Const DimOvershoot As Double = 2.0
        Private Const DimLineGap As Double = 1.0
        Private Const LineArrowLength As Double = 1.9
        Private Const LineArrowHalfWidth As Double = 0.38
        Private _capsuleInRow As Boolean
        Private _representationColor As Color?
        Private Const ContactImageLeft As Double = 3.3
        Private Const ContactImageGap As Double = 2.25
        Private Const ChainGap As Double = 0.75
        Private _tagExtents As SymbolExtents
        ''' <summary>
        ''' Replaced with a new list at every Render. It stays empty when the sheet is not a page or
        ''' when FindSegments throws.
        ''' </summary>
        Private _segments As New List(Of Segment)
        ''' <summary>
        ''' Filled from the function endpoints of _segments through CpKey, so it holds only the
        ''' endpoints of segments found on the current page.
        ''' </summary>
        Private ReadOnly _connected As New HashSet(Of Long)
        Private ReadOnly _touchAlias As New Dictionary(Of Long, Long)
        Private ReadOnly _nodeColor As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Symbol references whose ids are in this set are held back from the main loop and drawn
        ''' in the final connection pass, above lines and circles.
        ''' </summary>
        Private ReadOnly _nodesOnTop As New HashSet(Of Integer)
        Private _symbolColor As Color?
        Private ReadOnly _nodeLineType As New Dictionary(Of Integer, Integer)
        Private _symbolLineType As Integer?
        Private _sheet As Sheet
        Private _ipointTypes As HashSet(Of Integer)
        Private _potentialTypes As HashSet(Of Integer)
        Private _connAt As Dictionary(Of Long, List(Of ConnEnd))
        Private Const UnknownLayerWidth As Double = 0.1
        Private Const LAYER_EXTERNAL_CONNECTIONS As Integer = 550
        Private Const LAYER_EXTERNAL_CONNECTIONS_OLD As Integer = 326
        Private _potentialColors As Dictionary(Of String, Integer)
        Private _potentialWidths As Dictionary(Of String, Double)
        Public Const LAYER_BUNDLE As Integer = 317
        Private ReadOnly _stubLayers As New Dictionary(Of Long, Integer)
        Private _instanceById As Dictionary(Of Integer, EdbRecord)
        Private Const FurtherDeviceDefinition As Integer = 1203
        Private Const FluidDeviceDefinition As Integer = 6003
        Private Const NoSymbolTexts As Integer = Integer.MinValue
        Private _reportFormName As String
        Private _inReportForm As Boolean
        Private _inReportArea As Boolean
        Private ReadOnly _columns As New Dictionary(Of EdbRecord, List(Of Double))
        Private _layerTextScale As Double = 1.0
        Private ReadOnly _imageInSubfolder As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Shared, so its contents outlive any single renderer and are seen by every PageRenderer
        ''' instance.
        ''' </summary>
        Private Shared ReadOnly _blackBoxTexts As New Dictionary(Of Integer, List(Of EdbSubObject))

        ' tag PIDs always worth drawing regardless of the attribute editor's
        ' visibility table
        Private Shared ReadOnly TagPids As New HashSet(Of Integer) From {
            20003, 20005, 20006, 20010, 20012, 20013, 20014, 20037}

        ' EPLAN's 16 background-dependent colors
        Private Shared ReadOnly BgDependent As Color() = {
            Color.FromArgb(1, 255, 0), Color.FromArgb(255, 0, 0),
            Color.FromArgb(255, 255, 0), Color.FromArgb(1, 255, 0),
            Color.FromArgb(1, 255, 255), Color.FromArgb(255, 255, 0),
            Color.FromArgb(255, 0, 255), Color.FromArgb(255, 255, 255),
            Color.FromArgb(255, 255, 255), Color.FromArgb(191, 191, 191),
            Color.FromArgb(255, 0, 0), Color.FromArgb(255, 127, 127),
            Color.FromArgb(165, 0, 0), Color.FromArgb(165, 82, 82),
            Color.FromArgb(127, 0, 0), Color.FromArgb(127, 63, 63)}
        Private Shared ReadOnly Fixed As Color() = {
            Color.FromArgb(0, 0, 0), Color.FromArgb(255, 0, 0), Color.FromArgb(255, 255, 0),
            Color.FromArgb(1, 255, 0), Color.FromArgb(1, 255, 255), Color.FromArgb(0, 0, 255),
            Color.FromArgb(255, 0, 255), Color.FromArgb(255, 255, 255), Color.FromArgb(128, 128, 128),
            Color.FromArgb(128, 0, 0), Color.FromArgb(128, 128, 0), Color.FromArgb(0, 128, 0),
            Color.FromArgb(0, 128, 128), Color.FromArgb(0, 0, 128), Color.FromArgb(128, 0, 128),
            Color.FromArgb(175, 175, 175)}
        Private Shared ReadOnly Shades As Double() = {1.0, 1.0, 0.65, 0.65, 0.5, 0.5, 0.3, 0.3, 0.15, 0.15}
        Private Shared ReadOnly Grays As Integer() = {84, 118, 152, 186, 220, 255}

        ''' <summary>
        ''' Only the project is stored here; all per-sheet state is reset at the start of Render.
        ''' </summary>
        Public Sub New(project As EplanProject)
            _project = project
        End Sub

        ''' <summary>Renders one sheet into the sink.</summary>
        Public Sub Render(sheet As Sheet, sink As IDrawSink)
            ' The trace wrapper is applied before the text, connection and probe sinks are built,
            ' so those sinks wrap it and their output is traced as well.
            If Options.Trace Then
                TraceLine("==== page {0} ({1})", sheet.Name, sheet.ToString())
                sink = New TraceSink(sink)   ' logs every primitive before drawing it
            End If
            ' Per-sheet collections are emptied so that results from the previous sheet do not
            ' carry over. Caches such as _qrCache, _missingImages and _imageInSubfolder are kept
            ' across sheets.
            Unhandled.Clear()
            Links.Clear()
            Symbols.Clear()
            ReportTags.Clear()
            Failures.Clear()
            _errors = 0
            _sheet = sheet
            _segments = New List(Of Segment)
            _connected.Clear()
            _nodeColor.Clear()
            _nodeLineType.Clear()
            _nodesOnTop.Clear()
            ' If FindSegments throws, the failure counts as one error and is logged and recorded.
            ' Rendering continues with the empty list assigned just above.
            If sheet.Kind = SheetKind.Page Then
                Try
                    _segments = FindSegments(sheet)
                Catch ex As Exception
                    _errors += 1
                    AppLog.Write("Connections on {0}: {1}", sheet.Name, ex.Message)
                    Failures.Add("automatic connections: " & ex.GetType().Name & ": " & ex.Message)
                End Try
                For Each s In _segments   ' connected endpoints - no potential conductor gray
                    If s.A.IsFunction Then _connected.Add(CpKey(s.A.Owner, s.A.Index))
                    If s.B.IsFunction Then _connected.Add(CpKey(s.B.Owner, s.B.Index))
                Next
            End If
            ' when squeezed, layout coordinates are divided by the scale
            _pageScale = PageScale(sheet)
            ' When the scale is exactly 1.0, the original sink is used without a wrapper. The text
            ' sink and the connection sink differ only in the first Boolean passed to ScaledSink.
            Dim textSink = If(_pageScale = 1.0, sink, New ScaledSink(sink, 1.0 / _pageScale, False, True))
            Dim connectionSink = If(_pageScale = 1.0, sink, New ScaledSink(sink, 1.0 / _pageScale, True, True))
            ' _renderSink keeps the unscaled sink, and _pageSink keeps the sink used for text.
            _renderSink = sink : _pageSink = textSink
            _linkScale = 1.0 / _pageScale
            ' elements on the low layers (below 64) belong to the plot frame
            Dim isFrame As Func(Of EdbRecord, Boolean) = Function(x) x.GetInt(60405, 64) < 64
            ' Framing requires the option to be on, the sheet to be a page, and the project to
            ' supply a frame for it.
            Dim framed = Options.DrawPlotFrame AndAlso sheet.Kind = SheetKind.Page AndAlso _project.FrameFor(sheet) IsNot Nothing
            ' Without a frame, every image is drawn here. With a frame, only the frame-layer
            ' images are drawn here, and the page's remaining images wait until after the frame so
            ' that they land above it.
            For Each img In _project.InstancesOf(sheet)   ' EPLAN draws images below the symbols
                If img.TypeId <> T_IMAGE Then Continue For
                If Not framed OrElse isFrame(img) Then SafeDraw(Sub() DrawImage(img), sheet, img)
            Next
            _linkScale = 1.0
            ' the plot frame's own content, ordered by layer
            If Options.DrawPlotFrame AndAlso sheet.Kind = SheetKind.Page Then
                Dim frm = _project.FrameFor(sheet)
                If frm IsNot Nothing Then
                    ' OrderBy is stable, so frame records on the same layer keep their InstancesOf
                    ' order. Records lacking 60405 sort as layer 64.
                    For Each rec In _project.InstancesOf(frm).OrderBy(Function(x) x.GetInt(60405, 64))
                        SafeDraw(Sub() DrawElement(rec, sheet), sheet, rec)
                    Next
                End If
            End If
            If framed Then   ' the page's own images over the frame are squeezed
                _linkScale = 1.0 / _pageScale
                For Each rec In _project.InstancesOf(sheet)
                    If rec.TypeId = T_IMAGE AndAlso Not isFrame(rec) Then
                        SafeDraw(Sub() DrawImage(rec), sheet, rec)
                    End If
                Next
            End If
            _linkScale = 1.0 / _pageScale
            Dim rows As List(Of EdbRecord) = Nothing
            Dim segPass = Options.DrawConnections AndAlso sheet.Kind = SheetKind.Page
            Dim gathered = _project.InstancesOf(sheet).ToList()
            If sheet.Kind = SheetKind.Page Then
                ' The stable sort keeps the original order within a layer, and the partitions
                ' below preserve that order because Where keeps sequence order.
                gathered = gathered.OrderBy(Function(x) x.GetInt(60405, 64)).ToList()
                ' filled rects on layers whose 61435 value is below 8 are drawn
                ' first, beneath the rest of the page
                Dim isBackground = Function(x As EdbRecord)
                                       If x.TypeId <> T_RECT OrElse x.GetInt(61656, 0) <> 1 Then Return False
                                       Dim layer = _project.Layer(x.GetInt(60411, -1))
                                       Return layer IsNot Nothing AndAlso layer.Has(61435) AndAlso layer.GetInt(61435, 8) < 8
                                   End Function
                gathered = gathered.Where(isBackground).Concat(gathered.Where(Function(x) Not isBackground(x))).ToList()
                ' modelparts follow the background rects, ordered by id;
                ' viewports come last
                Dim modelparts = gathered.Where(Function(x) x.TypeId = T_MODELPART).OrderBy(Function(x) x.Id).ToList()
                ' Viewports move to the end only when at least one modelpart exists. For example,
                ' [bgRect, line, modelpart 9, viewport, modelpart 4] becomes [bgRect, modelpart 4,
                ' modelpart 9, line, viewport].
                If modelparts.Count > 0 Then
                    Dim others = gathered.Where(Function(x) x.TypeId <> T_MODELPART AndAlso Not x.TypeId = T_VIEWPORT).ToList()
                    Dim viewports = gathered.Where(Function(x) x.TypeId = T_VIEWPORT).ToList()
                    gathered = others.Where(isBackground).Concat(modelparts).Concat(others.Where(Function(x) Not isBackground(x))).Concat(viewports).ToList()
                End If
            End If
            Dim nonConn As New List(Of EdbRecord)
            ' Images were already drawn above. When connections are drawn on a page, connection
            ' symbols and on-top symbol references are deferred to the final pass, and lines and
            ' circles are deferred to the unified pass. Records of type 3 are gathered for the
            ' report table, and everything else is drawn at once.
            For Each rec In gathered
                If rec.TypeId = T_IMAGE Then Continue For   ' images precede symbols
                If segPass AndAlso (rec.TypeId = T_CONNSYMBOL OrElse (rec.TypeId = T_SYMBOLREF AndAlso _nodesOnTop.Contains(rec.Id))) Then Continue For
                If segPass AndAlso (rec.TypeId = T_LINE OrElse rec.TypeId = T_CIRCLE) Then
                    nonConn.Add(rec)   ' drawn in the unified (node) pass below
                    Continue For
                End If
                If rec.TypeId = 3 Then
                    If rows Is Nothing Then rows = New List(Of EdbRecord)
                    rows.Add(rec)   ' report rows - stacked into the table
                Else
                    _sheetObject = True
                    SafeDraw(Sub() DrawElement(rec, sheet), sheet, rec)
                    _sheetObject = False
                End If
            Next
            ' Report rows, if present, replace the page form. _inReportForm is true only while
            ' RenderReportForm runs.
            If sheet.Kind = SheetKind.Page Then   ' report rows or the page form, then the page content
                _linkScale = 1.0
                If rows IsNot Nothing Then
                    _inReportForm = True
                    SafeDraw(Sub() RenderReportForm(sheet, rows), sheet, sheet.Record)
                    _inReportForm = False
                Else
                    Dim form = _project.FormByName(_project.PageFormName(sheet))
                    ' The page form is skipped when it is the same object as the frame, which has
                    ' already been drawn. Table records within the form are not drawn.
                    If form IsNot Nothing AndAlso form IsNot _project.FrameFor(sheet) Then
                        For Each rec In _project.InstancesOf(form).OrderBy(Function(x) x.GetInt(60405, 64))
                            If rec.TypeId <> T_TABLE Then
                                SafeDraw(Sub() DrawElement(rec, sheet), sheet, rec)
                            End If
                        Next
                    End If
                End If
                _linkScale = 1.0 / _pageScale
                ' Page content uses the connection sink, so on a squeezed page it is scaled by
                ' 1/_pageScale.
                SafeDraw(Sub() RenderPageContent(sheet, connectionSink), sheet, sheet.Record)
            End If
            ' connection symbol endpoints and the rest of the unified pass
            If Options.DrawConnections AndAlso sheet.Kind = SheetKind.Page Then
                SafeDraw(Sub() DrawConnectionSymbolNodes(sheet), sheet, sheet.Record)
                _linkScale = 1.0 / _pageScale
                ' unified pass: every line/circle with one z-order
                For Each p In nonConn
                    Dim pr = p
                    _sheetObject = True
                    SafeDraw(Sub() DrawElement(pr, sheet), sheet, p)
                    _sheetObject = False
                Next
                _linkScale = 1.0 / _pageScale
                For Each rec In _project.InstancesOf(sheet)
                    If rec.TypeId = T_CONNSYMBOL OrElse (rec.TypeId = T_SYMBOLREF AndAlso _nodesOnTop.Contains(rec.Id)) Then
                        Dim cr = rec
                        _sheetObject = (rec.TypeId = T_SYMBOLREF)
                        SafeDraw(Sub() DrawElement(cr, sheet), sheet, rec)
                        _sheetObject = False
                    End If
                Next
            End If
            ' function text boxes on top of the page content
            For Each func In _project.FunctionsOf(sheet)
                Dim fn = func
                ' Page functions other than type 88 draw their designations through a TeeSink. The
                ' TeeSink both draws them and gathers their bounds into extents, which become the
                ' hit regions added to Symbols. Other functions, and all functions on non-page
                ' sheets, are drawn with DrawElement.
                If sheet.Kind = SheetKind.Page AndAlso fn.TypeId <> 88 Then
                    Dim extents As New SymbolExtents
                    Dim rawSink As IDrawSink = New TeeSink(sink, extents)
                    Dim probeSink = If(_pageScale = 1.0, rawSink, New ScaledSink(rawSink, 1.0 / _pageScale, False, True))
                    _tagExtents = extents
                    ' on a squeezed (scroll column) page the designation text
                    ' (60147 = 8) is drawn at the page scale too
                    _layerTextScale = If(fn.GetInt(60147, 0) = 8, _pageScale, 1.0)
                    ' The Finally block clears _tagExtents and the text scale even if an exception
                    ' escapes, so later drawing neither collects into these extents nor keeps the
                    ' scale.
                    Try
                        SafeDraw(Sub() DrawFunctionDesignations(fn, sheet, probeSink), sheet, fn)
                    Finally
                        _layerTextScale = 1.0
                        _tagExtents = Nothing
                    End Try
                    ' Area and LabelArea return Nothing when nothing was recorded, and in that
                    ' case no SymbolArea is added. The rect's Top is stored as MinY and its Bottom
                    ' as MaxY.
                    Dim symArea = extents.Area()
                    If symArea IsNot Nothing Then
                        Symbols.Add(New SymbolArea With {
                            .FunctionRecord = fn, .MinX = symArea.Value.Left, .MinY = symArea.Value.Top,
                            .MaxX = symArea.Value.Right, .MaxY = symArea.Value.Bottom})
                    End If
                    Dim labelArea = extents.LabelArea()   ' the designation text itself
                    If labelArea IsNot Nothing Then
                        Symbols.Add(New SymbolArea With {.FunctionRecord = fn,
                            .MinX = labelArea.Value.Left, .MinY = labelArea.Value.Top,
                            .MaxX = labelArea.Value.Right, .MaxY = labelArea.Value.Bottom, .IsLabel = True})
                    End If
                Else
                    SafeDraw(Sub() DrawElement(fn, sheet), sheet, fn)
                End If
            Next
            _linkScale = 1.0
            ' HashSet.Add returns False for a sheet that has already been logged, so this summary
            ' appears once per sheet for this renderer.
            If _errors > 0 AndAlso _loggedSheets.Add(sheet) Then
                AppLog.Write("Render {0}: {1} objects failed", sheet.Name, _errors)
            End If
        End Sub

        ''' <summary>
        ''' Formatting with the invariant culture keeps numbers in the trace independent of the
        ''' machine's locale, and the TRACE prefix marks these log lines.
        ''' </summary>
        Private Shared Sub TraceLine(format As String, ParamArray args As Object())
            AppLog.Write("TRACE " & String.Format(CultureInfo.InvariantCulture, format, args))
        End Sub

    End Class

End Namespace
