Imports System.Drawing.Text

Namespace UI
''' <summary>
''' Menu icons drawn from the Windows symbol font (Segoe Fluent Icons, else Segoe MDL2 Assets).
''' Without either font <see cref="Image"/> returns Nothing and callers draw their own.
''' </summary>
Public NotInheritable Class IconGlyphs

    Private Shared _family As FontFamily
    Private Shared _looked As Boolean

    Private Sub New()
    End Sub

    ''' <summary>The glyph <paramref name="codePoint"/> as a square bitmap of <paramref name="size"/> pixels
    ''' in <paramref name="color"/> (Nothing: the menu text colour); Nothing when no symbol font exists.</summary>
    Public Shared Function Image(codePoint As Integer, size As Integer, color As Color?) As Image
        Dim family = SymbolFamily()
        If family Is Nothing Then Return Nothing
        size = Math.Max(8, size)
        Dim bmp As New Bitmap(size, size)
        ' The em is 0.8 of the icon height, as for the start window's icons.
        Using g = Graphics.FromImage(bmp), f As New Font(family, size * 0.8F, FontStyle.Regular, GraphicsUnit.Pixel),
              ink As New SolidBrush(If(color, SystemColors.MenuText)),
              sf As New StringFormat(StringFormat.GenericTypographic)
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            g.DrawString(ChrW(codePoint), f, ink, New RectangleF(0, 0, size, size), sf)
        End Using
        Return bmp
    End Function

    ' Looked up once. GDI+ gives a stand-in for a missing font, so only a true match counts.
    Private Shared Function SymbolFamily() As FontFamily
        If _looked Then Return _family
        _looked = True
        For Each name In {"Segoe Fluent Icons", "Segoe MDL2 Assets"}
            Try
                Using fnt As New Font(name, 10.0F)
                    If String.Equals(fnt.Name, name, StringComparison.OrdinalIgnoreCase) Then
                        _family = New FontFamily(name)
                        Exit For
                    End If
                End Using
            Catch ex As ArgumentException
            End Try
        Next
        Return _family
    End Function

End Class
End Namespace
