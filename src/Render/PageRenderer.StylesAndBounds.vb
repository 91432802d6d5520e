' Derives the per-sheet details that rendering needs: grid references that turn a drawing
' coordinate into a column and row label, using the frame's stored column widths and row heights;
' the text arrangement chosen for a symbol variant; sheet-level property texts such as page counts
' and neighbour-page references; text height, line width, layer name and colour; image file
' lookup; and the rectangle a sheet occupies. A form sheet serves as its own frame, while a page
' finds its frame through _project.FrameFor. Coordinates are divided by PageScale before the grid
' lookup. Column widths, images found by search, reported missing images and sheet bounds are
' memoised per record, spec or sheet, so later calls return the first result.
Option Strict On

Imports System.Globalization
Imports System.IO
Imports GalriLia.Edb
Imports GalriLia.Model

Namespace Render

    Partial Public Class PageRenderer



        ' Marker value for "no symbol texts".


        ' Column-width cache per frame record.

        ' Active text-height scale.

        ' Images found in a subfolder - resolved once, not per occurrence.

        Private Function GridReference(col As String, y As Double, page As Sheet) As String
            ' An empty column yields an empty reference rather than a lone dot, so callers can
            ' append the result unconditionally.
            If String.IsNullOrEmpty(col) Then Return ""
            Dim frame As Sheet = If(page.Kind = SheetKind.Form, page, _project.FrameFor(page))
            ' A row is appended only when the frame's user property 12026 is exactly "1".
            ' Otherwise, or when RowNumber gives nothing, the result is just the column, e.g.
            ' ".4".
            If frame IsNot Nothing AndAlso frame.Record.GetUser(12026, 0) = "1" Then
                ' RowNumber works in unscaled frame units, so y is divided by PageScale first,
                ' just as RefColumn does for x.
                Dim row As String = RowNumber(y / PageScale(page), page)
                If Not String.IsNullOrEmpty(row) Then
                    ' With column "4", row "2" and separator S, the result is ".4S2", or ".2S4"
                    ' when the project swaps row and column.
                    If _project.XrefSwapRowAndColumn Then
                        Return "." & row & _project.XrefRowSeparator & col
                    End If
                    Return "." & col & _project.XrefRowSeparator & row
                End If
            End If
            Return "." & col
        End Function

        Private Shared Function CpRelativeText(so As EdbPropertySet) As Boolean
            ' Tests bit 16 of property 60954 on the sub-object. Other bits of that value are
            ' ignored.
            Return (so.GetInt(60954, 0) And 16) <> 0
        End Function

        ''' <summary>
        ''' Picks the arrangement number whose property texts are drawn for a symbol variant. A
        ''' NoSymbolTexts result suppresses them, and 0 means no arrangement could be found.
        ''' </summary>
        Private Function SelectedArrangement(variantRec As EdbRecord, f As EdbRecord) As Integer
            Dim flags As Integer = f.GetInt(60792, 0)
            ' These three early exits take priority over any arrangement bits, so a record with
            ' the T_TABLE flag never gets symbol texts.
            If (flags And T_TABLE) <> 0 Then Return NoSymbolTexts
            If Not f.Has(60792) AndAlso f.GetInt(61381, 0) = 401 Then Return NoSymbolTexts
            If f.GetInt(60147, 0) = 8 Then Return NoSymbolTexts
            ' The low seven bits of 60792 hold an explicit arrangement. Only when they are zero
            ' does the method fall back to the variant's own texts.
            Dim arrangement As Integer = flags And 127
            If arrangement <> 0 Then Return arrangement
            If f.Table IsNot Nothing AndAlso String.Equals(f.Table.Name, "IPoint", StringComparison.OrdinalIgnoreCase) Then
                Dim ipointArr As Integer = IPointArrangement(variantRec)
                If ipointArr > 0 Then Return ipointArr
            End If
            ' Gathers the distinct arrangement ids (60952) carried by property-text sub-objects.
            ' Duplicates collapse in the set.
            Dim values As New HashSet(Of Integer)
            For Each so As EdbSubObject In variantRec.SubObjects
                If so.Kind = T_PROPTEXT AndAlso so.Has(60952) Then
                    values.Add(so.GetInt(60952, 0))
                End If
            Next
            If values.Count = 0 Then Return 0
            Dim selected As Integer = variantRec.GetInt(60824, 0)
            ' The variant's stored selection wins only if some text actually uses it. For example,
            ' ids {3, 5} with selection 4 fall through to the minimum, 3.
            If selected > 0 AndAlso values.Contains(selected) Then Return selected
            ' When exactly 1 to 9 are all present, 9 is chosen instead of the minimum 1.
            If values.Count = 9 AndAlso Enumerable.Range(1, 9).All(Function(n) values.Contains(n)) Then Return 9
            Return values.Min()
        End Function

        ''' <summary>
        ''' Returns the arrangement for a record from the IPoint table, or 0 when none applies, so
        ''' the caller falls back to the generic rule.
        ''' </summary>
        Private Shared Function IPointArrangement(variantRec As EdbRecord) As Integer
            ' First pass: any 60823 marker whose 60824 value matches an existing property-text id
            ' is used directly. The first match in sub-object order wins.
            For Each so As EdbSubObject In variantRec.SubObjects
                If so.MarkerPid = 60823 Then
                    Dim value As Integer = so.GetInt(60824, 0)
                    If value > 0 AndAlso variantRec.SubObjects.Any(Function(other) other.Kind = T_PROPTEXT AndAlso other.GetInt(60952, 0) = value) Then
                        Return value
                    End If
                End If
            Next
            ' Second pass: only the first marker's direction is consulted, mapping 2→1, 8→9, 1→13
            ' and 4→5. Other directions give 0.
            Dim marker As EdbSubObject = variantRec.SubObjects.FirstOrDefault(Function(so) so.MarkerPid = 60823)
            If marker Is Nothing Then Return 0
            Dim id As Integer
            Select Case marker.GetInt(PID_CP_DIR, 0)
                Case 2
                    id = 1
                Case 8
                    id = 9
                Case 1
                    id = 13
                Case 4
                    id = 5
                Case Else
                    Return 0
            End Select
            ' The mapped id is kept only if a property text with that id exists, so an arrangement
            ' with no texts is never returned.
            Return If(variantRec.SubObjects.Any(Function(so) so.Kind = T_PROPTEXT AndAlso so.GetInt(60952, 0) = id), id, 0)
        End Function

        ''' <summary>
        ''' Resolves the display text for sheet property pid. Page- and form-specific ids are
        ''' answered here from the page list and the levels. Everything else, and any special case
        ''' that yields nothing, falls through to _project.ResolveProperty, then to the frame's raw
        ''' user text, and finally to date/time formatting.
        ''' </summary>
        Private Function ResolveSheetProperty(pid As Integer, pageSheet As Sheet, Optional selector As Integer = 0, Optional index As Integer = 0) As String
            ' The report form name overrides 18000 for every sheet kind and skips all later
            ' formatting.
            If _reportFormName IsNot Nothing AndAlso pid = 18000 Then Return _reportFormName
            If pageSheet.Kind = SheetKind.Form Then
                Select Case pid
                    Case 11015
                        Return pageSheet.Name
                    Case 11016
                        ' For forms, 11016 returns the form's own name only when 60901 is 255.
                        ' Otherwise it falls through to general resolution.
                        If pageSheet.Record.GetInt(60901, 0) = 255 Then Return pageSheet.Name
                End Select
            End If
            If pageSheet.Kind = SheetKind.Page Then
                ' pageIndex is -1 if the sheet is not in Pages. For 25020 this gives "0", and
                ' 11040 and 11041 then return "".
                Dim pageIndex As Integer = _project.Pages.IndexOf(pageSheet)
                If pid = 11016 Then
                    Dim formName As String = _project.ResolveProperty(11016, 0, pageSheet, False)
                    If Not String.IsNullOrEmpty(formName) Then Return formName
                    Return _project.FrameFor(pageSheet)?.Name
                ElseIf pid = 11000 Then
                    Return pageSheet.Name
                ElseIf pid = 11015 Then
                    Return _project.PageFormName(pageSheet)
                ElseIf pid = 25020 Then
                    Return (pageIndex + 1).ToString()
                ElseIf pid = 10300 Then
                    Return _project.Pages.Count.ToString()
                ElseIf pid >= 1000 AndAlso pid <= 1099 Then
                    If selector <> 0 Then
                        Return _project.StructureField(pid, selector, pageSheet.Levels, index)
                    End If
                ElseIf pid = 1120 OrElse pid = 1220 OrElse pid = 1520 Then
                    ' Integer division keeps the hundreds: 1120 → 1100, 1220 → 1200, 1520 → 1500.
                    ' The first level of that kind supplies its name.
                    Dim kind As Integer = pid \ 100 * 100
                    Return pageSheet.Levels.Where(Function(l) l.Kind = kind).Select(Function(l) l.Name).FirstOrDefault()
                ElseIf pid = 11043 Then
                    ' Returns the name of the last page, in project order, whose levels match this
                    ' page. The page count is returned only if no page matches.
                    Dim last As Sheet = Nothing
                    For Each p As Sheet In _project.Pages
                        If SameLevels(p, pageSheet) Then last = p
                    Next
                    Return If(last IsNot Nothing, last.Name, _project.Pages.Count.ToString())
                ElseIf pid = 11042 OrElse pid = 11004 Then
                    ' Outside a report area 11004 is a count of pages sharing this page's levels.
                    ' Inside one it is the end of the run of consecutive page numbers.
                    If pid = 11004 AndAlso Not _inReportArea Then
                        Return _project.Pages.Where(Function(p) SameLevels(p, pageSheet)).Count().ToString()
                    End If
                    Dim text As String = pageSheet.Record.GetUser(11033, 0)
                    Dim number As Integer
                    ' If 11033 is not an integer, neither 11042 nor 11004 returns here; both fall
                    ' through to general resolution.
                    If Integer.TryParse(text, number) Then
                        If pid = 11042 Then Return text
                        Dim lastNumber As Integer = number
                        ' Walks forward while each page's 11033 is the previous number plus one.
                        ' For example, numbers 4, 5, 6, 8 starting at 4 give "6".
                        For i As Integer = pageIndex + 1 To _project.Pages.Count - 1
                            Dim nextNumber As Integer
                            If Not Integer.TryParse(_project.Pages(i).Record.GetUser(11033, 0), nextNumber) OrElse nextNumber <> lastNumber + 1 Then
                                Exit For
                            End If
                            lastNumber = nextNumber
                        Next
                        Return lastNumber.ToString()
                    End If
                ElseIf pid = 11040 Then
                    ' 11040 refers to the next page and 11041 to the previous one, giving an empty
                    ' string at the ends of the list.
                    Return If(pageIndex >= 0 AndAlso pageIndex < _project.Pages.Count - 1, _project.PageReference(_project.Pages(pageIndex + 1), pageSheet, True), "")
                ElseIf pid = 11041 Then
                    Return If(pageIndex > 0, _project.PageReference(_project.Pages(pageIndex - 1), pageSheet, True), "")
                End If
            End If
            Dim result As String = _project.ResolveProperty(pid, index, pageSheet, True)
            ' Pages whose property is still unresolved try the frame's user value for the same pid
            ' and index, passed through _project.Text.
            If result Is Nothing AndAlso pageSheet.Kind = SheetKind.Page Then
                Dim frame As Sheet = _project.FrameFor(pageSheet)
                If frame IsNot Nothing Then
                    Dim raw As String = frame.Record.GetUser(pid, index)
                    If Not String.IsNullOrEmpty(raw) Then
                        result = _project.Text(raw)
                    End If
                End If
            End If
            If result IsNot Nothing Then
                ' Date/time formatting runs on every non-null result, including the page-specific
                ' ones that reach this point.
                result = _project.FormatDateTime(pid, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Two sheets match when their level lists have the same length and agree position by
        ''' position on kind and on full name, ignoring case.
        ''' </summary>
        Private Shared Function SameLevels(first As Sheet, second As Sheet) As Boolean
            If first.Levels.Count <> second.Levels.Count Then Return False
            For i As Integer = 0 To first.Levels.Count - 1
                If first.Levels(i).Kind <> second.Levels(i).Kind OrElse Not String.Equals(first.Levels(i).FullName, second.Levels(i).FullName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Row labels count from the bottom of the stack. With origin Y 0 and three rows of 50, y =
        ''' 60 ends inside the second band (edge 100), giving 3 − 1 = "2".
        ''' </summary>
        Private Function RowNumber(y As Double, pageSheet As Sheet) As String
            Dim frame As Sheet = If(pageSheet.Kind = SheetKind.Form, pageSheet, _project.FrameFor(pageSheet))
            If frame Is Nothing Then Return Nothing
            Dim sizes As List(Of Double) = GridSizes(frame.Record, 1006)
            ' Without stored row heights there is no row label, and GridReference then omits the
            ' row.
            If sizes.Count = 0 Then Return Nothing
            Dim origin As PointD? = frame.Record.GetPoint(60263)
            Dim edge As Double = If(origin.HasValue, origin.Value.Y, 0.0)
            For i As Integer = 0 To sizes.Count - 1
                edge += sizes(i)
                ' The small tolerance puts a y lying exactly on a boundary in the lower band. Any
                ' y past the last edge is labelled "1".
                If y < edge + 0.000001 Then
                    Return (sizes.Count - i).ToString()
                End If
            Next
            Return "1"
        End Function

        ''' <summary>
        ''' Reads every 897 property of the given type code. Each blob is a 4-byte count followed by
        ''' that many 8-byte doubles, and the values of all matching blobs are appended in property
        ''' order.
        ''' </summary>
        Private Function GridSizes(frameRec As EdbRecord, typeCode As Integer) As List(Of Double)
            Dim sizes As New List(Of Double)
            For Each prop As EdbProp In frameRec.Props
                If prop.Pid = 897 AndAlso prop.TypeCode = typeCode AndAlso TypeOf prop.Value Is Byte() Then
                    Dim data As Byte() = CType(prop.Value, Byte())
                    If data.Length >= 4 Then
                        For i As Integer = 0 To BitConverter.ToInt32(data, 0) - 1
                            ' Stops reading as soon as the declared count would run past the blob,
                            ' so a truncated blob yields only its complete doubles.
                            If 4 + 8 * i + 8 > data.Length Then Exit For
                            sizes.Add(BitConverter.ToDouble(data, 4 + 8 * i))
                        Next
                    End If
                End If
            Next
            Return sizes
        End Function

        Private Function RefColumn(x As Double, page As Sheet) As String
            Return ColumnNumber(x / PageScale(page), page)
        End Function

        ''' <summary>
        ''' Turns a column index into its label: a letter when the frame's 12011 is "1" and the
        ''' index is 0–25, otherwise the index plus any numeric offset from 12025.
        ''' </summary>
        Private Function ColumnNumber(x As Double, pageSheet As Sheet) As String
            Dim columnText As String = ColumnIndex(x, pageSheet)
            If columnText Is Nothing Then Return Nothing
            Dim frame As Sheet = If(pageSheet.Kind = SheetKind.Form, pageSheet, _project.FrameFor(pageSheet))
            Dim letterIndex As Integer
            If frame IsNot Nothing AndAlso frame.Record.GetUser(12011, 0) = "1" AndAlso Integer.TryParse(columnText, letterIndex) AndAlso letterIndex >= 0 AndAlso letterIndex < 26 Then
                ' The index is zero-based, so column 0 becomes "A" and 25 becomes "Z". Indices of
                ' 26 and above keep their numeric form.
                Return ChrW(65 + letterIndex).ToString()
            End If
            ' A page's own 12025 offset takes precedence over the frame's. For example, index "2"
            ' with offset 1 gives "3".
            Dim offsetText As String = If(pageSheet.Kind = SheetKind.Page, pageSheet.Record.GetUser(12025, 0), Nothing)
            If String.IsNullOrEmpty(offsetText) AndAlso frame IsNot Nothing Then
                offsetText = frame.Record.GetUser(12025, 0)
            End If
            Dim offset As Integer
            Dim column As Integer
            If Not String.IsNullOrEmpty(offsetText) AndAlso Integer.TryParse(offsetText, offset) AndAlso offset <> 0 AndAlso Integer.TryParse(columnText, column) Then
                Return (column + offset).ToString(CultureInfo.InvariantCulture)
            End If
            Return columnText
        End Function

        ''' <summary>
        ''' Returns the zero-based column containing x, clamped to the last column for x beyond the
        ''' right edge, or Nothing when there is no frame or no widths.
        ''' </summary>
        Private Function ColumnIndex(x As Double, pageSheet As Sheet) As String
            Dim frame As Sheet = If(pageSheet.Kind = SheetKind.Form, pageSheet, _project.FrameFor(pageSheet))
            If frame Is Nothing Then Return Nothing
            Dim widths As List(Of Double) = ColumnWidths(frame.Record)
            If widths.Count = 0 Then Return Nothing
            Dim origin As PointD? = frame.Record.GetPoint(60263)
            ' With an origin, a boundary x belongs to the column on its right. Widths of 50 from
            ' origin X 10 give x = 60 → "1" and x = 59 → "0".
            If origin.HasValue Then
                Dim edge As Double = origin.Value.X
                For i As Integer = 0 To widths.Count - 1
                    edge += widths(i)
                    If x < edge - 0.000001 Then Return i.ToString()
                Next
                Return (widths.Count - 1).ToString()
            Else
                Dim edge As Double = 0.0
                For i As Integer = 0 To widths.Count - 1
                    edge += widths(i)
                    ' Without an origin, the comparison is inclusive, so a boundary x belongs to
                    ' the column on its left.
                    If x <= edge + 0.000001 Then Return i.ToString()
                Next
                Return (widths.Count - 1).ToString()
            End If
        End Function

        ''' <summary>
        ''' Unlike GridSizes, this reads only the first 1005 property and caches the list per frame
        ''' record, including an empty list, so later changes to the record are not seen.
        ''' </summary>
        Private Function ColumnWidths(frameRec As EdbRecord) As List(Of Double)
            Dim widths As List(Of Double) = Nothing
            If _columns.TryGetValue(frameRec, widths) Then Return widths
            widths = New List(Of Double)
            For Each prop As EdbProp In frameRec.Props
                If prop.Pid = 897 AndAlso prop.TypeCode = 1005 AndAlso TypeOf prop.Value Is Byte() Then
                    Dim data As Byte() = CType(prop.Value, Byte())
                    ' A blob shorter than the count field ends the search and leaves an empty
                    ' list.
                    If data.Length < 4 Then Exit For
                    For i As Integer = 0 To BitConverter.ToInt32(data, 0) - 1
                        If 4 + 8 * i + 8 > data.Length Then Exit For
                        widths.Add(BitConverter.ToDouble(data, 4 + 8 * i))
                    Next
                    Exit For
                End If
            Next
            _columns(frameRec) = widths
            Return widths
        End Function

        ''' <summary>
        ''' Returns the text height, scaling by _layerTextScale only on layers whose 61435 is 8,
        ''' and, when there is no layer, only for the default height.
        ''' </summary>
        Private Function TextHeight(p As EdbPropertySet, layerRec As EdbRecord) As Double
            If p.Has(60961) Then
                Dim height As Double = p.GetDouble(60961, 2.5)
                ' An explicit height is scaled only on a layer with 61435 = 8. With no layer it is
                ' returned unscaled.
                If _layerTextScale <> 1.0 AndAlso layerRec IsNot Nothing AndAlso layerRec.GetInt(61435, 0) = 8 Then
                    height *= _layerTextScale
                End If
                Return height
            ElseIf layerRec IsNot Nothing AndAlso layerRec.GetInt(61435, 0) <> 8 Then
                Return layerRec.GetDouble(60961, 2.5)
            Else
                ' With no explicit height and either no layer or a 61435 = 8 layer, the layer's
                ' height or 2.5 is scaled. For example, no layer with scale 1.2 gives 3.0.
                Return If(layerRec Is Nothing, 2.5, layerRec.GetDouble(60961, 2.5)) * _layerTextScale
            End If
        End Function

        ''' <summary>
        ''' An explicit 60414 width always wins. Only the fallback differs by layer kind.
        ''' </summary>
        Private Shared Function LineWidth(p As EdbPropertySet, layerRec As EdbRecord) As Double
            If layerRec IsNot Nothing AndAlso layerRec.GetInt(61426, 0) = LAYER_BUNDLE Then
                Return p.GetDouble(60414, layerRec.GetDouble(61429, 1.0))
            End If
            ' For ordinary layers the fallback is the layer width capped at 0.5, so a layer width
            ' of 0.7 gives 0.5. Without a layer it is 0.25.
            Return p.GetDouble(60414, If(layerRec Is Nothing, 0.25, Math.Min(layerRec.GetDouble(61429, 0.25), 0.5)))
        End Function

        Private Shared Function LayerNameOf(layerRec As EdbRecord) As String
            ' Layer name "0" stands for both a missing layer and a layer without a stored name.
            If layerRec Is Nothing Then Return "0"
            Return If(layerRec.GetString(61424), "0")
        End Function

        ''' <summary>
        ''' Maps a 1-based justification code to a column and row, with codes outside 1–12 treated
        ''' as 7. For example, 5 gives h = 4 Mod 3 = 1 and v = 4 \ 3 = 1, while 7 gives h = 0 and v
        ''' = 2.
        ''' </summary>
        Public Shared Sub Justification(j As Integer, ByRef h As HAlign, ByRef v As VAlign)
            If j < 1 OrElse j > 12 Then j = 7
            h = CType((j - 1) Mod 3, HAlign)
            v = CType((j - 1) \ 3, VAlign)
        End Sub

        Private Function ColorOf(p As EdbPropertySet, layerRec As EdbRecord) As Color
            ' An element's own colour 60413 overrides the layer colour only when layer colours are
            ' enabled. When they are disabled everything is black.
            If Options.UseLayerColors AndAlso p IsNot Nothing AndAlso p.Has(60413) Then
                Return EplanColor(p.GetInt(60413, 0))
            End If
            Return ColorOf(layerRec)
        End Function

        Private Function ColorOf(layerRec As EdbRecord) As Color
            If Not Options.UseLayerColors OrElse layerRec Is Nothing Then Return Color.Black
            Return EplanColor(layerRec.GetInt(61428, 0))
        End Function

        ''' <summary>
        ''' Maps a colour number to an RGB value. Codes -3 and -4 return directly, and every other
        ''' result that is near white is replaced with black.
        ''' </summary>
        Public Shared Function EplanColor(i As Integer) As Color
            If i = -3 Then Return Color.White
            If i = -4 Then Return Color.FromArgb(225, 225, 225)
            Dim result As Color
            Select Case i
                Case 0 To 7
                    result = Fixed(i)
                Case 8 To 15
                    result = BgDependent(i)
                ' Codes 266–281 reuse the Fixed table from index 0, and 256–263 do likewise. Codes
                ' 264 and 265 map to BgDependent entries 8 and 9.
                Case 266 To 281
                    result = Fixed(i - 266)
                Case 256 To 263
                    result = Fixed(i - 256)
                Case 264, 265
                    result = BgDependent(i - 256)
                Case 16 To 249
                    result = AciHue(i)
                Case 250 To 255
                    result = AciGray(i - 250)
                Case Else
                    result = Color.Black
            End Select
            ' Any colour with all channels above 230 becomes black. The direct returns for -3 and
            ' -4 bypass this check, so they stay light.
            If result.R > 230 AndAlso result.G > 230 AndAlso result.B > 230 Then
                result = Color.Black
            End If
            Return result
        End Function

        ''' <summary>
        ''' The tens digit picks a hue in 15° steps, and the units digit picks a Shades entry, with
        ''' odd units blended halfway towards white. For code 30 the hue is 30°, sector 0.5, x =
        ''' 0.5, giving red 1, green 0.5 and blue 0 before shading.
        ''' </summary>
        Private Shared Function AciHue(i As Integer) As Color
            Dim hue As Double = (i \ 10 - 1) * 15.0
            Dim shadeIndex As Integer = i Mod 10
            Dim shade As Double = Shades(shadeIndex)
            Dim pale As Boolean = shadeIndex Mod 2 = 1
            Dim sector As Double = hue / 60.0
            ' x is the rising or falling component inside the current 60° sector of the standard
            ' hue-to-RGB conversion.
            Dim x As Double = 1.0 - Math.Abs(sector Mod 2.0 - 1.0)
            Dim red, green, blue As Double
            Select Case CInt(Math.Floor(sector)) Mod 6
                Case 0
                    red = 1.0
                    green = x
                    blue = 0.0
                Case 1
                    red = x
                    green = 1.0
                    blue = 0.0
                Case 2
                    red = 0.0
                    green = 1.0
                    blue = x
                Case 3
                    red = 0.0
                    green = x
                    blue = 1.0
                Case 4
                    red = x
                    green = 0.0
                    blue = 1.0
                Case Else
                    red = 1.0
                    green = 0.0
                    blue = x
            End Select
            If pale Then
                red = 0.5 + red / 2.0
                green = 0.5 + green / 2.0
                blue = 0.5 + blue / 2.0
            End If
            Return Color.FromArgb(CInt(red * shade * 255.0), CInt(green * shade * 255.0), CInt(blue * shade * 255.0))
        End Function

        Private Shared Function AciGray(k As Integer) As Color
            ' k is the offset from 250, so only Grays entries 0 to 5 are read.
            Dim level As Integer = Grays(k)
            Return Color.FromArgb(level, level, level)
        End Function

        Private Shared Function MissingImagePath(spec As String) As String
            If String.IsNullOrEmpty(spec) Then Return Nothing
            ' The placeholder expands to a fixed folder ending in a "*" segment. That segment
            ' absorbs one following "..", so "$(MD_IMG)\..\x.png" and "$(MD_IMG)\x.png" both end
            ' in that folder's "x.png".
            Dim expanded As String = spec.Replace("$(MD_IMG)", "C:\Users\Public\EPLAN\Data\Afbeeldingen\*")
            Dim parts As New List(Of String)
            For Each part As String In expanded.Split(New Char() {"\"c}, StringSplitOptions.None)
                ' A ".." with nothing left to pop is dropped, and empty segments from doubled
                ' backslashes are kept.
                If part = ".." Then
                    If parts.Count > 0 Then parts.RemoveAt(parts.Count - 1)
                ElseIf part <> "." Then
                    parts.Add(part)
                End If
            Next
            ' The "*" segment is removed only after ".." handling, so it never appears in the
            ' returned path.
            Return String.Join("\", parts.Where(Function(x) x <> "*"))
        End Function

        Private Function ResolveImage(spec As String) As String
            If String.IsNullOrEmpty(spec) Then Return Nothing
            Dim relative As String = spec
            ' A leading "$(...)" prefix is stripped with any following separators, and the rest is
            ' treated as relative to the image or database folder.
            If relative.StartsWith("$(") Then
                Dim closing As Integer = relative.IndexOf(")"c)
                If closing > 0 Then
                    relative = relative.Substring(closing + 1).TrimStart("\"c, "/"c)
                End If
            End If
            ' Candidates are tried in order: the image folder plus the relative path, the image
            ' folder plus the bare file name, and the database folder plus the relative path.
            Dim candidates As String() = {Path.Combine(_project.ImageFolder(), relative), Path.Combine(_project.ImageFolder(), Path.GetFileName(relative)), Path.Combine(_project.EdbFolder, relative)}
            For Each candidate As String In candidates
                If File.Exists(candidate) Then Return candidate
            Next
            Try
                Dim folder As String = _project.ImageFolder()
                If Not String.IsNullOrEmpty(folder) AndAlso Directory.Exists(folder) Then
                    Dim found As String = Nothing
                    ' The recursive search by file name runs once per spec. A miss is cached as
                    ' Nothing, so later calls skip the directory walk.
                    If Not _imageInSubfolder.TryGetValue(spec, found) Then
                        found = Directory.GetFiles(folder, Path.GetFileName(relative), SearchOption.AllDirectories).FirstOrDefault()
                        _imageInSubfolder(spec) = found
                    End If
                    If found IsNot Nothing Then Return found
                End If
            Catch ex As Exception
            End Try
            ' HashSet.Add is true only on the first miss, so each missing spec is logged once per
            ' renderer.
            If _missingImages.Add(spec) Then
                AppLog.Write("Image '{0}' not found, tried: {1}", New Object() {spec, String.Join(" | ", candidates)})
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Measures a sheet once by rendering it into an extents collector, then caches the result
        ''' per sheet for later calls.
        ''' </summary>
        Public Function SheetBounds(sheet As Sheet) As RectangleF
            Dim cached As RectangleF
            If _bounds.TryGetValue(sheet, cached) Then Return cached
            Dim ext As New Extents()
            Me.Render(sheet, ext)
            Dim bounds As RectangleF
            If ext.IsEmpty Then
                ' Nothing drawn gives a 420 × 297 sheet at the origin.
                bounds = New RectangleF(0F, 0F, 420F, 297F)
            Else
                ' Starts from the drawn extents padded by 5 on every side. A frame extent with
                ' positive size replaces that, and skips the standard-size check below.
                bounds = New RectangleF(CSng(ext.MinX - 5.0), CSng(ext.MinY - 5.0), CSng(ext.MaxX - ext.MinX + 10.0), CSng(ext.MaxY - ext.MinY + 10.0))
                Dim frame As RectangleF? = FrameExtent(sheet)
                Dim fromFrame As Boolean = False
                If frame.HasValue AndAlso frame.Value.Width > 0F AndAlso frame.Value.Height > 0F Then
                    bounds = frame.Value
                    fromFrame = True
                End If
                ' Otherwise the first listed size that contains the extents, within 1 unit and
                ' starting near the origin, is used. For example, extents from (10, 5) to (280,
                ' 200) give (0, 0, 297, 210).
                For Each size As SizeF In New SizeF() {New SizeF(297F, 210F), New SizeF(210F, 297F), New SizeF(420F, 297F), New SizeF(297F, 420F), New SizeF(594F, 420F), New SizeF(841F, 594F)}
                    If fromFrame Then Exit For
                    If ext.MinX >= -1.0 AndAlso ext.MinY >= -1.0 AndAlso ext.MaxX <= size.Width + 1.0F AndAlso ext.MaxY <= size.Height + 1.0F Then
                        bounds = New RectangleF(0F, 0F, size.Width, size.Height)
                        Exit For
                    End If
                Next
            End If
            _bounds(sheet) = bounds
            Return bounds
        End Function

        Private Function FrameExtent(pageSheet As Sheet) As RectangleF?
            Return FrameArea(pageSheet, False, False)
        End Function

        ''' <summary>
        ''' Export prefers the frame area computed with export settings and falls back to the cached
        ''' SheetBounds when no frame area is available.
        ''' </summary>
        Public Function ExportBounds(sheet As Sheet, Optional asImage As Boolean = False) As RectangleF
            Dim area As RectangleF? = FrameArea(sheet, True, asImage)
            If area.HasValue Then Return area.Value
            Return SheetBounds(sheet)
        End Function

    End Class

End Namespace
