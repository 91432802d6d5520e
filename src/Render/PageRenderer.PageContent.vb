Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render
Partial Public Class PageRenderer

    ''' <summary>TypeId of the function records among a device's parts (the value the
    ''' project's own sample data uses).</summary>
    Private Const T_FUNCTION As Integer = 17
    ''' <summary>Sub-object kind of a symbol.</summary>
    Private Const T_SYMBOL As Integer = T_SYMBOLREF
    ''' <summary>Function designation (first value) of a part.</summary>
    Private Const PID_NAME As Integer = 60185

    ' The sink Render draws into: unscaled for frame and form content, squeezed for the page
    ' content. Render sets _linkScale before each group, which picks one of the two.
    Private _renderSink As IDrawSink
    Private _pageSink As IDrawSink

    Private ReadOnly Property CurrentSink As IDrawSink
        Get
            Return If(_linkScale = 1.0, _renderSink, _pageSink)
        End Get
    End Property

    ''' <summary>Draws one instance or function record of the page being rendered.</summary>
    Private Sub DrawElement(rec As EdbRecord, sheet As Sheet)
        DrawInstance(rec, sheet, CurrentSink)
    End Sub

    ''' <summary>Draws one image record of the page being rendered.</summary>
    Private Sub DrawImage(img As EdbRecord)
        DrawInstance(img, _sheet, CurrentSink)
    End Sub

    ''' <summary>Report rows in place of the page form, drawn unscaled.</summary>
    Private Sub RenderReportForm(sheet As Sheet, rows As List(Of EdbRecord))
        DrawReportRows(sheet, rows, CurrentSink)
    End Sub

    ''' <summary>The page's generated content after the forms: report texts, then the automatic
    ''' connections.</summary>
    Private Sub RenderPageContent(sheet As Sheet, sink As IDrawSink)
        DrawReportTexts(sheet, sink)
        If Options.DrawConnections Then DrawAutoConnections(sink)
    End Sub

    ''' <summary>Junction dots (60794 = 1) of the connection symbols, under the lines, in the
    ''' node colour when one is known, else in the connection layer's colour.</summary>
    Private Sub DrawConnectionSymbolNodes(sheet As Sheet)
        Dim lay As EdbRecord = _project.Layer(LAYER_CONNECTIONS)
        Dim layerName As String = LayerNameOf(lay)
        For Each rec In _project.InstancesOf(sheet)
            If rec.TypeId <> T_CONNSYMBOL OrElse rec.GetInt(60794, 0) <> 1 OrElse Not IsVisible(rec) Then Continue For
            Dim ci As Integer
            Dim col As Color = If(_nodeColor.TryGetValue(rec.Id, ci) AndAlso Options.UseLayerColors, EplanColor(ci),
                                  If(lay Is Nothing, Color.Red, ColorOf(lay)))
            Dim p = rec.GetPointOrZero(PID_SYM_POS)
            Dim xy(49) As Double
            For i = 0 To 24
                xy(i * 2) = p.X + 0.8 * Math.Cos(2 * Math.PI * i / 24)
                xy(i * 2 + 1) = p.Y + 0.8 * Math.Sin(2 * Math.PI * i / 24)
            Next
            CurrentSink.FillPolygon(xy, col, layerName)
        Next
    End Sub

    ''' <summary>A function's symbol, property texts and designations; the tag texts feed
    ''' _tagExtents.</summary>
    Private Sub DrawFunctionDesignations(fn As EdbRecord, sheet As Sheet, sink As IDrawSink)
        If IsVisible(fn) Then DrawFunction(fn, sheet, sink)
    End Sub

    ''' <summary>True when t lies on the stretch between the facing points a and b, at most
    ''' radius away from it.</summary>
    Private Shared Function TouchingPointTarget(a As ConnPoint, b As ConnPoint, t As PointD, radius As Double) As Boolean
        Dim dx = b.X - a.X, dy = b.Y - a.Y
        Dim len2 = dx * dx + dy * dy
        If len2 < 0.000000000001 Then Return Math.Abs(t.X - a.X) <= radius AndAlso Math.Abs(t.Y - a.Y) <= radius
        Dim u = ((t.X - a.X) * dx + (t.Y - a.Y) * dy) / len2
        If u < 0 OrElse u > 1 Then Return False
        Dim px = a.X + u * dx - t.X, py = a.Y + u * dy - t.Y
        Return px * px + py * py <= radius * radius
    End Function

    ''' <summary>A symbol text belongs to the arrangement when it names none or this one.</summary>
    Private Shared Function SymbolTextFlagMatch(so As EdbSubObject, arrangement As Integer) As Boolean
        Return Not so.Has(60952) OrElse so.GetInt(60952, 0) = arrangement
    End Function

End Class
End Namespace
