Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Render
''' <summary>Text measurement and wrapping in millimetres (~50 px/mm), with System.Drawing.</summary>
Public NotInheritable Class TextLayout

  Private Sub New()
  End Sub

  ''' <summary>
  ''' A 2.5 mm text is measured with a 2.5 * 50 * 1.243 ≈ 155.4 px font.
  ''' </summary>
  Private Const PxPerMm As Single = 50

  'The measurement takes place via a bitmap, and therefore it must be serialized.
  Private Shared _bmp As Bitmap
  Private Shared _g As Graphics
  Private Shared ReadOnly _lock As New Object()

  'The Font object is relatively expensive to create; it is cached per height and style.
  Private Shared ReadOnly _fonts As New Dictionary(Of Integer, Font)

  ''' <summary>The width of the text in millimetres.</summary>
  Public Shared Function Measure(ByVal text As String, ByVal heightMm As Double, Optional ByVal style As FontStyle = FontStyle.Regular) As Double
    If String.IsNullOrEmpty(text) Then Return 0
    SyncLock _lock
      ' The 1×1 bitmap is created once, inside the lock, and kept for all later measurements.
      If _g Is Nothing Then _bmp = New Bitmap(1, 1) : _g = Graphics.FromImage(_bmp)
      ' Key = height in hundredths of a mm * 16 + Bold/Italic bits; e.g. 2.5 mm bold gives 250 *
      ' 16 + 1 = 4001. Underline and strikeout are ignored.
      Dim key As Integer = CInt(heightMm * 100) * 16 + (CInt(style) And 3)
      Dim f As Font = Nothing
      If Not _fonts.TryGetValue(key, f) Then
        Try
          ' The height is held at 0.1 mm or more so the font size stays positive. If the style is
          ' rejected, a regular font is cached under the styled key.
          f = New Font("Tahoma", CSng(Math.Max(0.1, heightMm) * PxPerMm * 1.243F), style And (FontStyle.Bold Or FontStyle.Italic), GraphicsUnit.Pixel)
        Catch ex As ArgumentException
          f = New Font("Tahoma", CSng(Math.Max(0.1, heightMm) * PxPerMm * 1.243F), FontStyle.Regular, GraphicsUnit.Pixel)
        End Try
        _fonts(key) = f
      End If
      Return _g.MeasureString(text, f, PointF.Empty, StringFormat.GenericTypographic).Width / PxPerMm
    End SyncLock
  End Function

  ''' <summary>The number of text lines (separated by line feeds).</summary>
  Public Shared Function LineCount(ByVal text As String) As Integer
    If String.IsNullOrEmpty(text) Then Return 1
    ' Empty text counts as one line; CRLF counts as one break.
    Return text.Replace(Environment.NewLine, vbLf).Split(CChar(vbLf)).Length
  End Function

  ''' <summary>Cuts the lines that do not fit into a text box of the given height
  ''' (at least one line stays).</summary>
  Public Shared Function Clip(ByVal text As String, ByVal boxHeightMm As Double, ByVal heightMm As Double) As String
    If String.IsNullOrEmpty(text) OrElse boxHeightMm <= 0 OrElse heightMm <= 0 Then Return text
    ' Example: a 10 mm box with 2.5 mm text gives 10 / 3.75 = 2.67, so 2 lines. The epsilon keeps
    ' exact fits such as 7.5 / 3.75 at 2 despite round-off.
    Dim maxLines As Integer = Math.Max(1, CInt(Math.Floor(boxHeightMm / (TextLineStep * heightMm) + 0.000001R)))
    Dim lines() As String = text.Replace(Environment.NewLine, vbLf).Split(CChar(vbLf))
    ' Text that fits is returned unchanged, keeping CRLF; clipped text is joined with LF only.
    If lines.Length <= maxLines Then Return text
    Return String.Join(CStr(vbLf), lines.Take(maxLines))
  End Function

  ''' <summary>Line step (of the text height, 1 line full-width + half-width of empty space).</summary>
  Public Const LineStep As Double = 1.5

  ''' <summary>Line step used for clipping, in text heights.</summary>
  Public Const TextLineStep As Double = 1.5
  ''' <summary>Narrowing of the text-box that is safe for the line length.</summary>
  Public Const WrapFactor As Double = 0.999

  ''' <summary>Wordwrap text, returning the row separated by '\n'.</summary>
  Public Shared Function Wrap(ByVal text As String, ByVal widthMm As Double, ByVal heightMm As Double, Optional ByVal breakWords As Boolean = False, Optional ByVal style As FontStyle = FontStyle.Regular) As String
    If String.IsNullOrEmpty(text) OrElse widthMm <= 0 Then Return text
    ' The width is reduced by 0.1% so a line measured right at the limit is still wrapped.
    widthMm *= WrapFactor
    Dim res As New StringBuilder()
    Dim rows() As String = text.Replace(Environment.NewLine, vbLf).Split(CChar(vbLf))
    For r = 0 To rows.Length - 1
      If r > 0 Then res.Append(vbLf)
      If breakWords Then 'break between any two characters
        Dim sb As String = ""
        For Each c In rows(r)
          ' A line is never broken while it holds only blanks; a space at the break point is
          ' dropped.
          If sb.Length > 0 AndAlso sb.Trim().Length > 0 AndAlso Measure(sb & c, heightMm, style) > widthMm Then
            res.Append(sb).Append(vbLf) : sb = If(c = " "c, "", c.ToString())
          Else : sb &= c : End If
        Next
        res.Append(sb)
      Else
        'Break at spaces, and inside a word after a semicolon.
        Dim sb As String = ""
        Dim words() As String = rows(r).Split(" "c)
        For w = 0 To words.Length - 1
          ' The word is split after every semicolon that is not last: "a;b;c" gives "a;", "b;",
          ' "c".
          Dim chunks() As String = Regex.Split(words(w), "(?<=;)(?=.)")
          For k = 0 To chunks.Length - 1
            Dim ch As String = chunks(k), sep As String = If(k = 0, " ", "")
            Dim ns As String = If(sb.Length = 0, ch, sb & sep & ch)
            ' An empty line always takes the next chunk even if it is too wide, so no empty line
            ' is produced.
            If Measure(ns, heightMm, style) <= widthMm OrElse
               (sb.Length = 0 AndAlso (Not breakWords OrElse k <> 0)) Then
              sb = ns
            ElseIf breakWords AndAlso k = 0 Then
              Dim nw As String = If(sb.Length = 0, ch, " " & ch)
              For Each c In nw
                If sb.Length > 0 AndAlso Measure(sb & c, heightMm, style) > widthMm Then
                  res.Append(sb).Append(vbLf) : sb = If(c = " "c, "", c.ToString())
                Else : sb &= c : End If
              Next
            Else 'new line; at a break inside a word the semicolon is dropped
              ' Example: "ab;cd" where "ab;cd" is too wide gives "ab" and "cd".
              res.Append(If(k > 0 AndAlso sb.EndsWith(";"), sb.Substring(0, sb.Length - 1), sb)).Append(vbLf) : sb = ch
            End If
          Next
        Next
        res.Append(sb)
      End If
    Next
    Return res.ToString()
  End Function

End Class

End Namespace
