Imports System.Drawing.Printing
Imports GalriLia.Model

Namespace Render
''' <summary>
''' Prints sheets one per page: each sheet's export area is fitted into the page
''' margins and centred; a sheet wider than high asks for a landscape page.
''' </summary>
Public Class SheetPrintDocument
    Inherits PrintDocument

    ''' <summary>
    ''' World units per 1/100 inch while a sheet is drawn: 4 gives 1/400 inch (0.064 mm), fine
    ''' enough that the one-unit floor of GdiSink pens and texts does not show on paper.
    ''' </summary>
    Private Const UnitsPerDisplay As Single = 4.0F
    ''' <summary>Thinnest printed line in mm of paper.</summary>
    Private Const MinPenMm As Double = 0.1

    Private ReadOnly _renderer As PageRenderer
    Private ReadOnly _sheets As List(Of Sheet)
    Private _index As Integer

    Public Sub New(renderer As PageRenderer, sheets As List(Of Sheet), title As String)
        _renderer = renderer
        _sheets = sheets
        DocumentName = title
    End Sub

    Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
        ' Each Print (also each preview) starts again at the first sheet.
        _index = 0
        MyBase.OnBeginPrint(e)
    End Sub

    Protected Overrides Sub OnQueryPageSettings(e As QueryPageSettingsEventArgs)
        If _index < _sheets.Count Then
            Dim b = _renderer.ExportBounds(_sheets(_index))
            e.PageSettings.Landscape = b.Width > b.Height
        End If
        MyBase.OnQueryPageSettings(e)
    End Sub

    Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
        MyBase.OnPrintPage(e)
        If _index >= _sheets.Count Then
            e.HasMorePages = False
            Return
        End If
        Dim sheet = _sheets(_index)
        Dim b = _renderer.ExportBounds(sheet)
        ' Page area inside the margins, in 1/100 inch. It is taken from PageBounds rather than
        ' MarginBounds because Mono turns MarginBounds for landscape but leaves the page (and the
        ' preview image) upright; PageBounds keeps the drawing on the paper there.
        Dim m = e.PageSettings.Margins
        Dim area As New RectangleF(e.PageBounds.Left + m.Left, e.PageBounds.Top + m.Top,
                                   e.PageBounds.Width - m.Left - m.Right, e.PageBounds.Height - m.Top - m.Bottom)
        If area.Width <= 0 OrElse area.Height <= 0 Then area = e.MarginBounds
        ' 1/100 inch per mm of sheet: 100 / 25.4 at full size, shrunk so the whole area fits.
        Dim fit As Double = Math.Min(area.Width / b.Width, area.Height / b.Height)
        Dim k As Double = fit * UnitsPerDisplay
        Dim w = b.Width * fit, h = b.Height * fit
        Dim x0 = (area.Left + (area.Width - w) / 2) * UnitsPerDisplay
        Dim y1 = (area.Top + (area.Height - h) / 2 + h) * UnitsPerDisplay
        Dim g = e.Graphics
        Dim st = g.Save()
        Try
            ' The printer graphics keep their state from page to page, so the unit is set each time.
            g.PageUnit = GraphicsUnit.Display
            g.ScaleTransform(1.0F / UnitsPerDisplay, 1.0F / UnitsPerDisplay)
            Using sink As New GdiSink(g, k, b.Left, b.Top, x0, y1) With {
                .SnapLines = False,
                .MinPen = CSng(MinPenMm * 100.0 / 25.4 * UnitsPerDisplay)}
                _renderer.Render(sheet, sink)
            End Using
        Finally
            g.Restore(st)
        End Try
        _index += 1
        e.HasMorePages = _index < _sheets.Count
    End Sub

End Class
End Namespace
