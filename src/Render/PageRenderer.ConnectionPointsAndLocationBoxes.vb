' Works out the connection points of a placed symbol and draws location boxes and rounded
' rectangles for the page renderer. AddConnectionPoints appends points to a caller-owned list,
' taking them first from the referenced symbol variant and then from the record itself.
' DrawLocationBox gets its label text and label height from the function record, then uses
' LocationLabelUpright to choose between a notched and a plain outline, which it sends to the
' IDrawSink. DrawRoundedRect sends a stadium outline to the same sink.
Option Strict On
Option Explicit On

Imports GalriLia.Model
Imports System.Drawing.Drawing2D
Imports GalriLia.Edb

Namespace Render
Partial Public Class PageRenderer

#Region "Object kinds"


#End Region


#Region "Connection points"

    Private Sub AddConnectionPoints(r As EdbRecord, list As List(Of ConnPoint), isFunction As Boolean)
        Dim origin = r.GetPointOrZero(PID_SYM_POS)

        ' The symbol variant goes first and the record second, so the variant's points come before
        ' the record's own points in the list.
        Dim srcList As New List(Of EdbRecord)
        Dim symId As Integer = r.GetInt(PID_SYM_SYMBOL)

        If HasSymbol(r) Then
            Dim v = _project.SymbolVariant(r.GetInt(PID_SYM_LIB), CInt(symId), r.GetInt(PID_SYM_VARIANT))
            If v IsNot Nothing Then srcList.Add(v)
        End If
        srcList.Add(r)

        Dim mainConn As Integer = -1
        Dim mainPos As PointD
        ' When the record has its own connection position, that position replaces the one of the
        ' sub-object with the same index; otherwise mainConn stays -1.
        If r.Has(PID_CP_POS) Then
            mainConn = r.GetInt(60861)
            mainPos = r.GetPointOrZero(PID_CP_POS)
        End If

        ' Marks where this record's points begin, so the two-point step below looks only at points
        ' added in this call.
        Dim start = list.Count
        For Each src In srcList
            For Each cp In src.SubObjects
                If cp.MarkerPid <> 60823 Then Continue For
                Dim cpDir As Integer = cp.GetInt(PID_CP_DIR)
                ' Points whose direction gives 0 from OppositeDir are skipped.
                If OppositeDir(cpDir) = 0 Then Continue For

                Dim pz = cp.GetPointOrZero(PID_CP_POS)
                Dim pzC = cp.GetInt(60861)
                If pzC = mainConn Then
                    pz = mainPos
                End If

                ' Positions are relative to the symbol's placement, so origin is added. Functions
                ' are keyed by OwnerKeyOf, other records by their Id.
                list.Add(New ConnPoint With {
                    .X = origin.X + pz.X, .Y = origin.Y + pz.Y,
                    .Dir = cpDir,
                    .Owner = If(isFunction, OwnerKeyOf(r), r.Id),
                    .Index = pzC,
                    .IsFunction = isFunction})
            Next
        Next

        ' With exactly two points, the directions are set so that each point faces away from the
        ' other along their shared axis. For example, two vertical points at Y=10 and Y=0 get
        ' directions 1 and 4. Two horizontal points at X=5 and X=0 get directions 2 and 8.
        If mainConn >= 0 AndAlso list.Count - start = 2 Then
            Dim c1 = list(start)
            Dim c2 = list(start + 1)
            Dim vertical = Function(d As Integer) d = 1 OrElse d = 4

            If vertical(c1.Dir) AndAlso vertical(c2.Dir) AndAlso Math.Abs(c1.Y - c2.Y) > 0.000001 Then
                c1.Dir = If(c1.Y > c2.Y, 1, 4)
                c2.Dir = If(c2.Y > c1.Y, 1, 4)
            ElseIf Not vertical(c1.Dir) AndAlso Not vertical(c2.Dir) AndAlso Math.Abs(c1.X - c2.X) > 0.000001 Then
                c1.Dir = If(c1.X > c2.X, 2, 8)
                c2.Dir = If(c2.X > c1.X, 2, 8)
            End If

            ' The adjusted values are stored back into the list.
            list(start) = c1
            list(start + 1) = c2
        End If
    End Sub

#End Region

#Region "Location box function"

    '''<summary>Lokalizacijsko polje: pravokotnik z etiketo (oznaka naprave) na levi strani.
    '''Etiketa je oznaka naprave, sicer referenčna oznaka funkcije. Če etikete ni, polja ne narišemo.
    '''</summary>
    ''' <returns>Ali je bila posebnost narisana</returns>
    Private Function DrawLocationBox(so As EdbSubObject, f As EdbRecord, layerRec As EdbRecord, layerName As String, sink As IDrawSink) As Boolean
        ' The device tag comes first and the function property 20010 is the fallback. With
        ' neither, nothing is drawn and False is returned.
        Dim ft As String = EplanProject.DeviceTag(f, _sheet)
        If String.IsNullOrEmpty(ft) Then ft = _project.ResolveFunctionProperty(20010, 0, f, 0)
        If String.IsNullOrEmpty(ft) Then Return False

        Dim textH As Double = LocationLabelHeight(f)

        '--- Pravokotnik; vogala sta lahko v poljubnem vrstnem redu
        Dim a As PointD = so.GetPointOrZero(61651)
        Dim b As PointD = so.GetPointOrZero(61652)
        Dim left = Math.Min(a.X, b.X)
        Dim right = Math.Max(a.X, b.X)
        Dim bottom = Math.Min(a.Y, b.Y)
        Dim top = Math.Max(a.Y, b.Y)

        '--- Na levi strani je v polje vrinjen izrez za napis, širok 1,5 višine napisa + 1,125 mm
        '    in visok kot dolžina napisa + 1 mm
        Dim tw As Double = TextLayout.Measure(ft, textH, Nothing) + 1.0
        Dim LineW As Double = LineWidth(so, layerRec)
        Dim LineT As Integer = LineType(so, layerRec)
        Dim Col As Color = ColorOf(so, layerRec)

        ' With a text height of 2.5, the notch is 4.875 wide (1.5×2.5+1.125) and reaches down from
        ' the top by the measured text length plus 1.
        Dim bw = 1.5 * textH + 1.125
        Dim pts As PointD() = {
                New PointD(left, top - tw),
                New PointD(left + bw, top - tw),
                New PointD(left + bw, top),
                New PointD(right, top),
                New PointD(right, bottom),
                New PointD(left, bottom)}
        ' brez izreza: izrez izklopljen, obrnjena naprava ali etiketa ni pokončna
        If Not _project.LocationBoxNotch OrElse (f.GetInt(60792) And 127) = 5 OrElse Not LocationLabelUpright(f) Then
            pts = {
                New PointD(left, top),
                New PointD(right, top),
                New PointD(right, bottom),
                New PointD(left, bottom)}
        End If

        ' The modulo closes the outline from the last point back to the first. Each edge is
        ' normalised so that it runs toward larger X, and a vertical edge runs from the higher Y
        ' to the lower Y.
        For i = 0 To pts.Length - 1
            Dim p1 = pts(i), p2 = pts((i + 1) Mod pts.Length)
            If p2.X < p1.X - 0.000001 OrElse (Math.Abs(p2.X - p1.X) <= 0.000001 AndAlso p2.Y > p1.Y) Then
                Dim t = p1 : p1 = p2 : p2 = t
            End If
            sink.DrawLine(p1.X, p1.Y, p2.X, p2.Y, LineW, LineT, Col, layerName)
        Next
        ' A square one line-width wide is filled at each vertex to cover the corner joins between
        ' segments.
        For Each p In pts
            sink.FillRect(p.X - LineW / 2, p.Y - LineW / 2, p.X + LineW / 2, p.Y + LineW / 2, Col, layerName)
        Next

        Return True
    End Function

    Private Sub DrawRoundedRect(so As EdbPropertySet, w As Double, dash As Integer, col As Color, layerName As String, sink As IDrawSink)
        Dim a As PointD = so.GetPointOrZero(61661)
        Dim b As PointD = so.GetPointOrZero(61662)
        Dim left = Math.Min(a.X, b.X)
        Dim right = Math.Max(a.X, b.X)
        Dim bottom = Math.Min(a.Y, b.Y)
        Dim top = Math.Max(a.Y, b.Y)
        ' A box with zero width or zero height draws nothing.
        If right - left < 0.000001 OrElse top - bottom < 0.000001 Then Return

        ' The corner radius is half the shorter side, so the shorter sides become full
        ' semicircles.
        Dim cr = 0.5 * Math.Min(right - left, top - bottom)

        If top - bottom - 2 * cr > 0.000001 Then
            sink.DrawLine(left, top - cr, left, bottom + cr, w, dash, col, layerName)
            sink.DrawLine(right, top - cr, right, bottom + cr, w, dash, col, layerName)

            sink.DrawArc(left + cr, top - cr, cr, 0, Math.PI, w, dash, col, layerName)
            sink.DrawArc(left + cr, bottom + cr, cr, Math.PI, 2 * Math.PI, w, dash, col, layerName)
        ElseIf right - left - 2 * cr > 0.000001 Then
            sink.DrawLine(left + cr, top, right - cr, top, w, dash, col, layerName)
            sink.DrawLine(left + cr, bottom, right - cr, bottom, w, dash, col, layerName)

            sink.DrawArc(right - cr, bottom + cr, cr, -Math.PI / 2, Math.PI / 2, w, dash, col, layerName)
            sink.DrawArc(left + cr, bottom + cr, cr, Math.PI / 2, 3 * Math.PI / 2, w, dash, col, layerName)
        Else
            sink.DrawArc(left + cr, bottom + cr, cr, 0, 2 * Math.PI, w, dash, col, layerName)
        End If
    End Sub

    Private Function LocationLabelUpright(f As EdbRecord) As Boolean
        Dim symVar = _project.SymbolVariant(f.GetInt(PID_SYM_LIB), f.GetInt(PID_SYM_SYMBOL), f.GetInt(PID_SYM_VARIANT))
        ' For a symbol, only texts matching the selected arrangement are searched. Without a
        ' symbol, the record's own sub-objects are searched instead.
        Dim stForm = If(symVar Is Nothing, NoSymbolTexts, SelectedArrangement(symVar, f))
        Dim sf As IEnumerable(Of EdbSubObject) = If(stForm = NoSymbolTexts, f.SubObjects,
            symVar.SubObjects.Where(Function(so2) SymbolTextFlagMatch(so2, stForm)))
        Dim label = sf.FirstOrDefault(
            Function(so) so.Kind = T_PROPTEXT AndAlso EplanProject.NormalizePid(so.GetInt(60771)) = 20010)

        ' A missing label counts as upright. A label counts as upright when its angle is between
        ' 30° and 150° or between 210° and 330°; for example, 90° qualifies and 0° does not.
        If label Is Nothing Then Return True
        Return Math.Abs(Math.Sin(TextAngle(label))) > 0.5
    End Function

    Private Function LocationLabelHeight(f As EdbRecord) As Double
        For Each so In f.SubObjects
            If so.Kind = T_PROPTEXT AndAlso EplanProject.NormalizePid(so.GetInt(60771)) = 20010 Then
                ' The height comes from the first property-20010 text on the record itself, using
                ' that text's layer.
                Return TextHeight(so, _project.Layer(so.GetInt(60411, -1)))
            End If
        Next
        ' Without such a text, layer 400 supplies the height, and 2.5 is used when that layer is
        ' missing.
        Dim l = _project.Layer(400)
        Return If(l Is Nothing, 2.5, l.GetDouble(60961, 2.5))
    End Function

#End Region

#Region "Cross-referencing"

    ''' <summary>Ali je vrsta funkcije glavni sklic naprave
    ''' (kind 200-299 in 400, ter 1203)</summary>
    Private Shared Function IsMainReferenceKind(f As EdbRecord) As Boolean
        Select Case f.GetInt(61381)
            Case 200 To 299, 400, FurtherDeviceDefinition
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function CrossReference(pid As Integer, f As EdbRecord) As String
        ' Two locals are passed to the fuller overload and then ignored, so only the string is
        ' returned.
        Dim dummy1 As Sheet = Nothing, dummy2 As EdbRecord = Nothing
        Return CrossReference(pid, f, dummy1, dummy2)
    End Function

#End Region

End Class
End Namespace
