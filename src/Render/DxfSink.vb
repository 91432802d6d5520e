' Collects drawing calls made through IDrawSink as DXF group-code/value pairs in a text buffer and
' writes them as an R12 DXF file. Every entity method first goes through Common, which records the
' cleaned layer name and any non-solid line style, then appends the entity's own coordinate pairs.
' Save must come after all drawing, because it builds the HEADER and TABLES sections from the
' layers and line styles collected so far. It then writes the entity buffer and closes the file.
' Numbers are formatted with the invariant culture, so the decimal separator is always a point.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Render

    ''' <summary>
    ''' DXF-Ausgabe: alle Ausgabeeinheiten werden 1:1 als DXF-Einheiten geschrieben.
    ''' </summary>
    Public Class DxfSink
        Implements IDrawSink

        ''' <summary>
        ''' Body of the ENTITIES section; pairs pile up in call order and are only written out by
        ''' Save.
        ''' </summary>
        Private ReadOnly _sb As New StringBuilder()
        ''' <summary>
        ''' Case-insensitive, so "Wall" and "wall" give a single LAYER table entry spelled as first
        ''' added.
        ''' </summary>
        Private ReadOnly _layers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' When False, DrawImage writes nothing at all.
        ''' </summary>
        Public Property ImagesAsFrame As Boolean = True
        ''' <summary>
        ''' Dash codes of the non-solid styles used; sorted, so LTYPE entries come out in ascending
        ''' dash-code order.
        ''' </summary>
        Private ReadOnly _lineStyles As New SortedSet(Of Integer)
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ' --- low-level ---
        Private Sub Pair(code As Integer, value As String)
            ' Each pair takes two lines: the group code, then its value.
            _sb.Append(code.ToString(Inv)).Append(Environment.NewLine).Append(value).Append(Environment.NewLine)
        End Sub
        Private Sub Pair(code As Integer, value As Double)
            ' Up to six decimals with trailing zeros dropped, e.g. 12.5 gives "12.5" and 3.0 gives
            ' "3".
            Pair(code, value.ToString("0.######", Inv))
        End Sub

        Private Shared Function CleanLayer(l As String) As String
            ' Leerer Layername: auf "0" (Default-Layer) zurückfallen.
            If String.IsNullOrEmpty(l) Then Return "0"
            Dim sb As New StringBuilder()
            For Each ch In l
                ' Every other character becomes an underscore and the length stays the same, e.g.
                ' "Walls 2.OG" becomes "Walls_2_OG".
                If Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "-"c OrElse ch = "$"c Then
                    sb.Append(ch)
                Else
                    sb.Append("_"c)
                End If
            Next
            Return sb.ToString()
        End Function

        Private Sub Common(entity As String, layer As String, color As System.Drawing.Color, Optional dash As Integer = 0)
            Dim l As String = CleanLayer(layer)
            _layers.Add(l)
            Pair(0, entity)
            Pair(8, l)
            ' #3: Strichart als DXF-Linientyp (solid = kein Code 6)
            If Not LineStyles.IsSolid(dash) Then
                ' Remembered so that Save can define an LTYPE for every line type name referenced
                ' here.
                _lineStyles.Add(dash)
                Pair(6, LineStyles.DxfName(dash))
            End If
            Dim aci As Integer = ToAci(color)
            ' When code 62 is omitted, the entity takes its colour from the layer, and Save
            ' defines every layer with colour 7.
            If aci <> 7 Then ' 7 = white/foreground, skip
                Pair(62, aci.ToString(Inv))
            End If
        End Sub

        ''' <summary>
        ''' Coarse RGB to colour-index mapping where the first match wins: (220,40,40) gives 1,
        ''' (255,165,0) gives 2, (128,128,128) gives 8, and black, pure white or any unmatched
        ''' colour gives 7.
        ''' </summary>
        Private Shared Function ToAci(c As System.Drawing.Color) As Integer
            If c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80 Then Return 1
            If c.R > 150 AndAlso c.G > 150 AndAlso c.B < 80 Then Return 2
            If c.R < 80 AndAlso c.G > 120 AndAlso c.B < 80 Then Return 3
            If c.R < 80 AndAlso c.G > 120 AndAlso c.B > 120 Then Return 4
            If c.R < 80 AndAlso c.G < 80 AndAlso c.B > 150 Then Return 5
            If c.R > 150 AndAlso c.G < 80 AndAlso c.B > 150 Then Return 6
            If c.R = c.G AndAlso c.G = c.B AndAlso c.R > 100 AndAlso c.R < 255 Then Return 8
            Return 7
        End Function

        Private Shared Function DxfText(s As String) As String
            ' \U+XXXX-Escapes fuer alle Zeichen ausserhalb ASCII (DXF-Standard): robust fuer Umlaute.
            Dim sb As New StringBuilder()
            For Each ch In s
                ' Control characters, including tab and CR, are dropped.
                If ch < " "c Then Continue For
                If ch > "~"c Then
                    ' Everything above '~' becomes a four-hex-digit escape, e.g. 'ä' becomes
                    ' "\U+00E4". AscW yields a UTF-16 code unit, so a surrogate pair becomes two
                    ' escapes.
                    sb.Append("\U+").Append(AscW(ch).ToString("X4"))
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

        ' --- IDrawSink ---
        Public Sub DrawLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double,
                            dash As Integer, color As System.Drawing.Color, layer As String) Implements IDrawSink.DrawLine
            Common("LINE", layer, color, dash)
            ' Entities are flat: every Z group is written as 0.
            Pair(10, x1) : Pair(20, y1) : Pair(30, 0) : Pair(11, x2) : Pair(21, y2) : Pair(31, 0)
        End Sub

        Public Sub DrawRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double, widthMm As Double,
                            dash As Integer, color As System.Drawing.Color, layer As String) Implements IDrawSink.DrawRect
            ' The rectangle is written as four separate LINE entities going around the corners in
            ' order.
            DrawLine(x1, y1, x2, y1, widthMm, dash, color, layer)
            DrawLine(x2, y1, x2, y2, widthMm, dash, color, layer)
            DrawLine(x2, y2, x1, y2, widthMm, dash, color, layer)
            DrawLine(x1, y2, x1, y1, widthMm, dash, color, layer)
        End Sub

        Public Sub DrawCircle(cx As Double, cy As Double, r As Double, widthMm As Double,
                              dash As Integer, color As System.Drawing.Color, layer As String) Implements IDrawSink.DrawCircle
            Common("CIRCLE", layer, color, dash)
            Pair(10, cx) : Pair(20, cy) : Pair(30, 0) : Pair(40, r)
        End Sub

        Public Sub DrawText(x As Double, y As Double, text As String, heightMm As Double, angleDeg As Double,
                            h As HAlign, v As VAlign, color As System.Drawing.Color, layer As String,
                            Optional style As FontStyle = FontStyle.Regular) Implements IDrawSink.DrawText
            ' Each line of the text becomes its own TEXT entity.
            Dim lines As String() = text.Replace(Environment.NewLine, vbLf).Split(ControlChars.Lf)
            ' Line spacing is 1.5 times the text height.
            Dim lh As Double = heightMm * 1.5
            Dim dy0 As Double = -heightMm * GdiSink.FirstBaselineOffset(v, lines.Length, True)
            Dim rad As Double = angleDeg * Math.PI / 180
            ' (s, c) is the direction perpendicular to the baseline. At 0° a line moves only in y
            ' by dy; at 90° ax = x - dy and ay = y.
            Dim s As Double = -Math.Sin(rad)
            Dim c As Double = Math.Cos(rad)
            For i As Integer = 0 To lines.Length - 1
                ' Lines step down by lh, e.g. with height 2 the second line sits at dy0 - 3.
                Dim dy As Double = dy0 - i * lh
                Dim ax As Double = x + s * dy
                Dim ay As Double = y + c * dy
                Common("TEXT", layer, color)
                Pair(10, ax) : Pair(20, ay) : Pair(30, 0)
                ' Code 40 is scaled, e.g. 2.5 mm is written as 2.2575.
                Pair(40, heightMm * DxfHeightFactor)
                Pair(1, DxfText(lines(i)))
                ' The rotation group is written only when the angle is not close to zero.
                If Math.Abs(angleDeg) > 0.001 Then Pair(50, angleDeg)
                ' group 72/11/21: horizontal alignment - second point needed
                Dim ha As Integer = CInt(h)
                ' The HAlign value is written directly as group 72. Any non-zero alignment also
                ' gets the second alignment point, set equal to the insertion point.
                If ha <> 0 Then
                    Pair(72, ha.ToString(Inv))
                    Pair(11, ax) : Pair(21, ay) : Pair(31, 0)
                End If
            Next
        End Sub

        Public Sub FillRect(x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                            color As System.Drawing.Color, layer As String) Implements IDrawSink.FillRect
            ' top corners switched so the solid is not bow-tie shaped (DXF SOLID corner order)
            Common("SOLID", layer, color)
            ' Corners go (x1,y1), (x2,y1), (x1,y2), (x2,y2), a Z order rather than the perimeter
            ' order.
            Pair(10, x1) : Pair(20, y1) : Pair(30, 0)
            Pair(11, x2) : Pair(21, y1) : Pair(31, 0)
            Pair(12, x1) : Pair(22, y2) : Pair(32, 0)
            Pair(13, x2) : Pair(23, y2) : Pair(33, 0)
        End Sub

        Public Sub DrawArc(cx As Double, cy As Double, r As Double, startRad As Double, endRad As Double,
                           widthMm As Double, dash As Integer, color As System.Drawing.Color, layer As String) Implements IDrawSink.DrawArc
            Common("ARC", layer, color, dash)
            Pair(10, cx) : Pair(20, cy) : Pair(30, 0) : Pair(40, r)
            Pair(50, startRad * 180 / Math.PI) : Pair(51, endRad * 180 / Math.PI)
        End Sub

        Public Sub FillPolygon(points As Double(), color As System.Drawing.Color, layer As String) Implements IDrawSink.FillPolygon
            ' Fewer than three points write nothing; with an odd length the last value is ignored
            ' by the integer division.
            If points Is Nothing OrElse points.Length < 6 Then Return
            ' fan into triangles; the 4th corner repeats the 3rd
            For i As Integer = 1 To points.Length \ 2 - 2
                Common("SOLID", layer, color)
                Pair(10, points(0)) : Pair(20, points(1)) : Pair(30, 0)
                Pair(11, points(2 * i)) : Pair(21, points(2 * i + 1)) : Pair(31, 0)
                Pair(12, points(2 * i + 2)) : Pair(22, points(2 * i + 3)) : Pair(32, 0)
                Pair(13, points(2 * i + 2)) : Pair(23, points(2 * i + 3)) : Pair(33, 0)
            Next
        End Sub

        Public Sub DrawImage(x1 As Double, y1 As Double, x2 As Double, y2 As Double, file As String,
                             layer As String,
                             Optional angleRad As Double = 0.0) Implements IDrawSink.DrawImage
            ' #8: Bild als Rahmen + Dateiname-Text; gedreht nur als Rahmen
            If Not ImagesAsFrame Then Return
            ' A rotated image gets only its frame, with no file-name text; the corners are turned
            ' about (x1,y1).
            If Math.Abs(angleRad) > 0.000001 Then
                Dim cs As Double = Math.Cos(angleRad)
                Dim sn As Double = Math.Sin(angleRad)
                ' Corner offsets relative to (x1,y1), listed in order around the rectangle.
                Dim lx() As Double = {0, x2 - x1, x2 - x1, 0}
                Dim ly() As Double = {0, 0, y2 - y1, y2 - y1}
                For i As Integer = 0 To 3
                    ' Wraps 3 back to 0 so the frame closes.
                    Dim j As Integer = (i + 1) Mod 4
                    DrawLine(x1 + lx(i) * cs - ly(i) * sn, y1 + lx(i) * sn + ly(i) * cs,
                             x1 + lx(j) * cs - ly(j) * sn, y1 + lx(j) * sn + ly(j) * cs, 0.13, 0, System.Drawing.Color.Gray, layer)
                Next
                Return
            End If
            DrawRect(x1, y1, x2, y2, 0.13, 0, System.Drawing.Color.Gray, layer)
            ' The file name is placed 1 unit inside the lower-left corner, in grey at height 1.8.
            DrawText(Math.Min(x1, x2) + 1, Math.Min(y1, y2) + 1, Path.GetFileName(file), 1.8, 0, HAlign.Left, VAlign.Bottom, System.Drawing.Color.Gray, layer)
        End Sub

        ''' <summary>Faktor von der Schrifthoehe (mm) auf die DXF-Texthoehe (Code 40).</summary>
        Public Const DxfHeightFactor As Double = 0.903

        Public Sub Save(fileName As String)
            ' HEADER (Millimeter)
            Dim head As New StringBuilder()
            ' Mirrors Pair but writes to a separate builder. The tables depend on everything drawn
            ' so far, yet they must precede the entities in the file.
            Dim hp = Sub(c As Integer, val As String) head.Append(c.ToString(Inv)).Append(Environment.NewLine).Append(val).Append(Environment.NewLine)
            hp(0, "SECTION") : hp(2, "HEADER")
            hp(9, "$ACADVER") : hp(1, "AC1009") ' DXF R12
            hp(9, "$INSUNITS") : hp(70, "4") ' millimeters
            hp(9, "$MEASUREMENT") : hp(70, "1")
            hp(0, "ENDSEC")
            ' TABLES: LTYPE- und LAYER-Definitionen (Bedingung: LAYER verweisen nur auf vorhandene LTYPE)
            hp(0, "SECTION") : hp(2, "TABLES")
            ' The count is the collected styles plus the CONTINUOUS entry.
            hp(0, "TABLE") : hp(2, "LTYPE") : hp(70, (_lineStyles.Count + 1).ToString(Inv))
            ' CONTINUOUS is always defined because every layer below refers to it.
            hp(0, "LTYPE") : hp(2, "CONTINUOUS") : hp(70, "0") : hp(3, "Solid") : hp(72, "65") : hp(73, "0") : hp(40, "0")
            For Each dash As Integer In _lineStyles
                Dim pat() As Double = LineStyles.Pattern(dash)
                hp(0, "LTYPE") : hp(2, LineStyles.DxfName(dash)) : hp(70, "0") : hp(3, LineStyles.DxfName(dash))
                ' Group 40 is the total pattern length; group 49 elements alternate between dashes
                ' (positive) and gaps (negative). For example, pattern {5,2} gives 40 "7", then 49
                ' "5" and 49 "-2".
                hp(72, "65") : hp(73, pat.Length.ToString(Inv)) : hp(40, pat.Sum().ToString("0.###", Inv))
                For i As Integer = 0 To pat.Length - 1
                    hp(49, ((If(i Mod 2 = 0, 1, -1)) * pat(i)).ToString("0.###", Inv))
                Next
            Next
            hp(0, "ENDTAB")
            ' If nothing was drawn, this table is empty with a count of 0.
            hp(0, "TABLE") : hp(2, "LAYER") : hp(70, _layers.Count.ToString(Inv))
            For Each l As String In _layers
                ' Every layer gets colour 7 and CONTINUOUS; groups 62 and 6 on an entity override
                ' these.
                hp(0, "LAYER") : hp(2, l) : hp(70, "0") : hp(62, "7") : hp(6, "CONTINUOUS")
            Next
            hp(0, "ENDTAB")
            hp(0, "ENDSEC")
            ' ENTITIES is opened here so that the buffered entity pairs follow it directly.
            hp(0, "SECTION") : hp(2, "ENTITIES")

            ' Overwrites the file as UTF-8 without a BOM. Text content is already ASCII-escaped,
            ' but cleaned layer names may still hold non-ASCII letters.
            Using sw As New StreamWriter(fileName, False, New UTF8Encoding(False))
                sw.Write(head.ToString())
                sw.Write(_sb.ToString())
                ' Closes ENTITIES and ends the file. The buffers are not cleared, so a later Save
                ' rewrites everything plus any entities added since.
                sw.Write("0" & Environment.NewLine & "ENDSEC" & Environment.NewLine &
                         "0" & Environment.NewLine & "EOF" & Environment.NewLine)
            End Using
        End Sub

    End Class

End Namespace
