Option Strict On
Option Explicit On

Imports System.Drawing
Imports GalriLia.Model
Imports PdfSharpCore.Drawing
Imports PdfSharpCore.Pdf
Imports PdfSharpCore.Fonts

Namespace Render
''' <summary>Exports the sheets of a project as vector PDF, optionally with bookmarks
''' (one level per structure part) and links (symbols → report pages, report
''' device tags → device pages, cross references → target pages).</summary>
Public Module PdfExport

  ''' <summary>
  ''' Renderer bounds are taken as millimetres: 1 mm becomes 72 / 25.4 ≈ 2.835 pt, so a 210 mm wide
  ''' sheet gives a page about 595.3 pt wide.
  ''' </summary>
  Private Const PointsPerMm As Double = 72 / 25.4

  ''' <summary>Renders all sheets of the project to <paramref name="file"/>.
  ''' If <paramref name="smart"/> is set, bookmarks and links are added.
  ''' Returns the number of created links.</summary>
  Public Function ExportPdf(ByVal renderer As PageRenderer, ByVal project As EplanProject, ByVal sheets As IList(Of Sheet), _
                            ByVal file As String, ByVal smart As Boolean, Optional ByVal progress As Action(Of Integer, Integer) = Nothing, _
                            Optional ByVal cancel As Threading.CancellationToken = Nothing) As Integer
    Dim pxToPdf As Double = PointsPerMm
    ' A resolver is installed only when none is set, so a resolver already set by the host
    ' application is kept.
    If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New PdfSharpCore.Utils.FontResolver()
    ' One cache serves all pages, so the same image file (path compared ignoring case) is loaded
    ' once; the images are disposed in the Finally only after Save.
    Dim imageCache As New Dictionary(Of String, XImage)(StringComparer.OrdinalIgnoreCase)
    Dim xrefCount As Integer = 0
    Using doc As New PdfDocument()
      doc.Info.Title = If(project?.ProjectName, "")
      doc.Info.Creator = "GalriLia"
      doc.Info.Subject = If(smart, "EPLAN project (bookmarks, links)", "EPLAN project")
      Try
        Dim pages As New List(Of PdfPage)()
        Dim found As New List(Of PageLinks)()
        For i = 0 To sheets.Count - 1
          ' Cancellation is checked before each sheet; because Save comes last, a cancelled export
          ' writes no file.
          cancel.ThrowIfCancellationRequested()
          If progress IsNot Nothing Then progress(i, sheets.Count)
          Dim s = sheets(i)
          Dim r = renderer.ExportBounds(s, False)
          Dim page As PdfPage = doc.AddPage()
          page.Width = XUnit.FromPoint(r.Width * pxToPdf)
          page.Height = XUnit.FromPoint(r.Height * pxToPdf)
          Using g As XGraphics = XGraphics.FromPdfPage(page)
            ' The page is filled white first so everything the renderer draws lies on top of it.
            g.DrawRectangle(XBrushes.White, 0, 0, r.Width * pxToPdf, r.Height * pxToPdf)
            ' The sink shifts drawing by the bounds' top-left corner so the exported area starts
            ' at the page origin.
            renderer.Render(s, New PdfSink(g, pxToPdf, r.Left, r.Top, r.Height * pxToPdf, imageCache))
          End Using
          pages.Add(page)
          ' The renderer's collections are read right after this sheet is rendered and copied, so
          ' found(i) always belongs to pages(i).
          If smart Then
            Dim pl As New PageLinks With {.Bounds = r}
            pl.CrossRefs.AddRange(renderer.Links.Where(Function(l) l.Target IsNot Nothing))
            pl.Symbols.AddRange(renderer.Symbols.Where(Function(x) x.FunctionRecord IsNot Nothing))
            pl.ReportTags.AddRange(renderer.ReportTags)
            found.Add(pl)
          End If
        Next
        If smart Then
          ' Links and bookmarks are added only after every page exists, because a link or bookmark
          ' may point to a later page.
          xrefCount = AddLinks(doc, project, sheets, pages, found, cancel)
          AddBookmarks(doc, sheets, pages)
        End If
        ' This is the last cancellation point; after Save the file is complete.
        cancel.ThrowIfCancellationRequested()
        doc.Save(file)
      Finally
        For Each o As XImage In imageCache.Values
          If o IsNot Nothing Then o.Dispose()
        Next
      End Try
    End Using
    ' This stays 0 when smart is off.
    Return xrefCount
  End Function

  ''' <summary>Creates the links: symbol of a function → report page that names
  ''' the function, device tag on a report page → first page of the device, and
  ''' cross reference → its target page.</summary>
  Private Function AddLinks(ByVal doc As PdfDocument, ByVal project As EplanProject, ByVal sheets As IList(Of Sheet), _
                            ByVal pages As List(Of PdfPage), ByVal found As List(Of PageLinks), ByVal cancel As Threading.CancellationToken) As Integer
    ' A sheet listed twice maps to its first page.
    Dim pageIndex As New Dictionary(Of Sheet, Integer)()
    For i = 0 To sheets.Count - 1
      If Not pageIndex.ContainsKey(sheets(i)) Then pageIndex(sheets(i)) = i
    Next
    'Device tag→pages of the device (the page of the main function first,
    'then the other pages of the device).
    Dim devicePages As New Dictionary(Of String, List(Of Integer))(StringComparer.Ordinal)
    ' The first device that produces a key keeps it; later devices with the same key do not
    ' replace it.
    For Each dev In project.Devices
      If dev.Functions.Count = 0 Then Continue For
      Dim main = project.MainFunctionOf(dev.Functions(0))
      Dim pi As New List(Of Integer)()
      Dim p As Integer
      Dim ipage = If(main Is Nothing, Nothing, project.PageOf(main))
      If ipage IsNot Nothing AndAlso pageIndex.TryGetValue(ipage, p) Then pi.Add(p)
      For Each s In dev.Sheets
        If s Is Nothing OrElse Not pageIndex.TryGetValue(s, p) OrElse pi.Contains(p) Then Continue For
        pi.Add(p)
      Next
      ' Devices with no exported page are skipped, so every list in devicePages has an element 0.
      If pi.Count = 0 Then Continue For
      For Each k In TagKeys(main, dev.Tag)
        If Not devicePages.ContainsKey(k) Then devicePages(k) = pi
      Next
    Next
    'report search: each device tag found is associated with the pages
    Dim reportPagesByTag As New Dictionary(Of String, List(Of Integer))(StringComparer.Ordinal)
    ' The found index equals the page index, because with smart set found gets exactly one entry
    ' per sheet.
    For pi = 0 To found.Count - 1
      For Each rt In found(pi).ReportTags
        Dim k = TagKey(rt.Text)
        If k Is Nothing Then Continue For
        Dim list As List(Of Integer) = Nothing
        If Not reportPagesByTag.TryGetValue(k, list) Then
          list = New List(Of Integer)()
          reportPagesByTag(k) = list
        End If
        If Not list.Contains(pi) Then list.Add(pi)
      Next
    Next
    'Report pages sorted by page type (type 22 first, then 13, then the rest),
    'pages of the same rank by their index.
    Dim pageOrder As IndexSelector(Of Integer, Integer) = Function(i)
                                                             Select Case sheets(i).PageType
                                                               Case 13 : Return 1
                                                               Case 22 : Return 0
                                                               Case Else : Return 2
                                                             End Select
                                                           End Function
    ' Example: pages 5 (type 13), 2 (other), 7 (type 22) and 3 (type 13) sort to 7, 3, 5, 2.
    For Each idxList In reportPagesByTag.Values : idxList.Sort(Function(x, y) If(pageOrder(x) = pageOrder(y), x.CompareTo(y), pageOrder(x).CompareTo(pageOrder(y)))) : Next
    Dim xrefCount As Integer = 0
    Dim addedXref As PageRegionVisitor(Of Integer, RectangleF, Double, Double, Double, Double, Integer) = _
      Sub(pi, pageBounds, minX, minY, maxX, maxY, target)
        Dim pxToPdf As Double = PointsPerMm
        ' Coordinates are made relative to the sheet's top-left corner and scaled to points, like
        ' the drawing.
        Dim rect As New PdfRectangle(New XRect( _
          New XPoint((minX - pageBounds.Left) * pxToPdf, (minY - pageBounds.Top) * pxToPdf), _
          New XPoint((maxX - pageBounds.Left) * pxToPdf, (maxY - pageBounds.Top) * pxToPdf)))
        ' AddDocumentLink takes a one-based page number, hence target + 1.
        Dim link = CType(pages(pi).AddDocumentLink(rect, target + 1), PdfDictionary)
        ' A /Border of [0 0 0] gives the link zero width, so no frame is drawn around it.
        link.Elements.SetValue("/Border", New PdfArray(doc, New PdfItem() {New PdfInteger(0), New PdfInteger(0), New PdfInteger(0)}))
        xrefCount += 1
      End Sub
    Dim symbolTargets As New Dictionary(Of Edb.EdbRecord, List(Of String))()
    For pi = 0 To found.Count - 1
      cancel.ThrowIfCancellationRequested()
      Dim pl = found(pi)
      For Each sa In pl.Symbols
        Dim keys As List(Of String) = Nothing
        ' Keys are cached per function record because many symbols can share one function.
        If Not symbolTargets.TryGetValue(sa.FunctionRecord, keys) Then
          keys = TagKeys(project.MainFunctionOf(sa.FunctionRecord), Nothing)
          symbolTargets(sa.FunctionRecord) = keys
        End If
        For Each k In keys
          Dim idxList As List(Of Integer) = Nothing
          If Not reportPagesByTag.TryGetValue(k, idxList) Then Continue For
          Dim candidates As List(Of Integer) = idxList
          ' Only the first key that has report pages is used: it links to the first sorted report
          ' page other than the current one. If that key's only report page is the current page,
          ' no link is made and later keys are not tried.
          Dim others = candidates.Where(Function(x) x <> pi)
          Dim target = others.DefaultIfEmpty(-1).First()
          If target < 0 Then Exit For
          addedXref(pi, pl.Bounds, sa.MinX, sa.MinY, sa.MaxX, sa.MaxY, target)
          Exit For
        Next
      Next
      'Reports: device tag → first page of the device
      For Each rt In pl.ReportTags
        Dim k = TagKey(rt.Text)
        Dim idxList As List(Of Integer) = Nothing
        If k Is Nothing OrElse Not devicePages.TryGetValue(k, idxList) Then Continue For
        ' Element 0 is the page of the main function when that page is exported.
        addedXref(pi, pl.Bounds, rt.MinX, rt.MinY, rt.MaxX, rt.MaxY, idxList(0))
      Next
      'Cross references.
      For Each cr In pl.CrossRefs
        Dim ti As Integer
        ' Cross references to sheets outside this export get no link.
        If Not pageIndex.TryGetValue(cr.Target, ti) Then Continue For
        addedXref(pi, pl.Bounds, cr.MinX, cr.MinY, cr.MaxX, cr.MaxY, ti)
      Next
    Next
    Return xrefCount
  End Function

  ''' <summary>Key for comparing device tags (upper case, without spaces and empty prefixes).</summary>
  Private Function TagKey(ByVal text As String) As String
    If String.IsNullOrWhiteSpace(text) Then Return Nothing
    ' Example: "= + -k1" becomes "=+-K1" and then "-K1"; "=A1+" becomes "=A1".
    Dim k = text.Replace(" ", "").ToUpperInvariant()
    'drop empty structure prefixes: a '=' or '+' followed by another prefix or the end
    k = System.Text.RegularExpressions.Regex.Replace(k, "[=+](?=[=+\-]|$)", "")
    ' Text made only of empty prefixes, such as "=+", yields no key.
    Return If(k.Length = 0, Nothing, k)
  End Function

  ''' <summary>Key set of a main function: tag with structure, device tag, and the
  ''' given device tag, without duplicates.</summary>
  Private Function TagKeys(ByVal main As Edb.EdbRecord, ByVal deviceTag As String) As List(Of String)
    Dim keys As New List(Of String)()
    ' Order: tag with structure, device tag, given tag. With no main function only the given tag
    ' remains.
    For Each t In New String() {If(main Is Nothing, Nothing, EplanProject.TagWithStructure(main)), _
                                If(main Is Nothing, Nothing, EplanProject.DeviceTag(main)), deviceTag}
      Dim k = TagKey(t)
      If k IsNot Nothing AndAlso Not keys.Contains(k) Then keys.Add(k)
    Next
    Return keys
  End Function

  ''' <summary>Bookmarks: one level per structure part of the sheet, shared by the
  ''' sheets with the same parts; the top level is opened. The last level is the
  ''' sheet itself.</summary>
  Private Sub AddBookmarks(ByVal doc As PdfDocument, ByVal sheets As IList(Of Sheet), ByVal pages As List(Of PdfPage))
    Dim nodes As New Dictionary(Of String, PdfOutline)(StringComparer.OrdinalIgnoreCase)
    For i = 0 To sheets.Count - 1
      Dim s = sheets(i)
      Dim parent As PdfOutlineCollection = doc.Outlines, key As String = ""
      If s.Levels IsNot Nothing Then
        For Each level In s.Levels
          ' The key is the whole path joined with Chr(1), so equal names under different parents
          ' get separate nodes. Paths are compared ignoring case.
          key &= Chr(1) & level.FullName
          Dim outline As PdfOutline = Nothing
          If Not nodes.TryGetValue(key, outline) Then
            Dim description As String = level.Name
            If Not String.IsNullOrEmpty(level.Description) Then description &= " (" & level.Description & ")"
            ' A shared node points to the first sheet that created it; only top-level nodes start
            ' opened.
            outline = parent.Add(description, pages(i), CBool(parent Is doc.Outlines))
            nodes(key) = outline
          End If
          parent = outline.Outlines
        Next
      End If
      ' Each sheet gets its own leaf; sheets without Levels go straight to the top level.
      parent.Add(s.ToString(), pages(i), False)
    Next
  End Sub

  '-------------------------------------------------------------------------
  'The link areas collected on one page
  Private NotInheritable Class PageLinks
    Public Bounds As RectangleF
    Public ReadOnly CrossRefs As New List(Of PageLink)()
    Public ReadOnly Symbols As New List(Of SymbolArea)()
    Public ReadOnly ReportTags As New List(Of ReportTag)()
  End Class

End Module

End Namespace
