Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Render

''' <summary>
''' Encoding and drawing of the ZW1 line types.
'''
''' A segment code is stored in the drawing as
''' <c>type + 100*(length_mm*10)</c>, with length in 0.1 mm. The object default
''' length is 6 mm and the layer default 4 mm.
''' </summary>
Public NotInheritable Class LineStyles

    ''' <summary>
    ''' Both defaults are in mm. LengthOf falls back to the layer default.
    ''' </summary>
    Public Const DefaultObjectLength As Double = 6.0
    Public Const DefaultLayerLength As Double = 4.0
    ''' <summary>
    ''' Types 8 and above, including this one, are solid for Pattern.
    ''' </summary>
    Public Const WavyType As Integer = 41

    Private Sub New()
    End Sub

    ''' <summary>Encode type+length to a stored code.</summary>
    Public Shared Function Encode(lineType As Integer, lengthMm As Double) As Integer
        ' Types outside 1 to 99 encode to 0, which means solid.
        If lineType <= 0 OrElse lineType > 99 Then Return 0
        ' The length's sign is dropped and it is capped at 1000 mm. Example: type 3 at 6 mm gives
        ' 3 + 100 * 60 = 6003.
        Dim tenths As Integer = CInt(Math.Min(Math.Abs(lengthMm), 1000.0) * 10)
        Return lineType + 100 * tenths
    End Function

    Public Shared Function TypeOfCode(code As Integer) As Integer
        Return If(code > 0, code Mod 100, 0)
    End Function

    Public Shared Function LengthOf(code As Integer) As Double
        ' A zero or missing length means 4 mm. Example: 6003 gives 60 tenths, which is 6.0 mm.
        Dim tenths As Integer = If(code <= 0, 0, code \ 100)
        Return If(tenths > 0, tenths / 10.0, DefaultLayerLength)
    End Function

    Public Shared Function IsSolid(code As Integer) As Boolean
        Dim t As Integer = TypeOfCode(code)
        ' Types 1 to 7 are patterned. Types 1 and 7 use the plain {0.5, 0.5} pattern.
        Return t = 0 OrElse t >= 8
    End Function

    ''' <summary>dash, gap, dash, gap ... in mm. Nothing means solid line.</summary>
    Public Shared Function Pattern(code As Integer) As Double()
        If IsSolid(code) Then Return Nothing
        Dim v As Double = LengthOf(code)
        Dim raw As Double()
        Select Case TypeOfCode(code)
            ' Entries are fractions of the length. Zero entries are dots, and ApplyDash widens
            ' them to one pen width.
            Case 2 : raw = {0.0, 0.5, 0.0, 0.5}
            Case 3 : raw = {0.8, 0.1, 0.0, 0.1}
            Case 4 : raw = {0.5, 0.1, 0.1, 0.1, 0.1, 0.1}
            Case 5 : raw = {0.66, 0.34}
            Case 6 : raw = {0.65, 0.125, 0.1, 0.125}
            Case Else : raw = {0.5, 0.5}
        End Select
        Return raw.Select(Function(x) x * v).ToArray()
    End Function

    ''' <summary>DXF exporter linetype name for the given code.</summary>
    Public Shared Function DxfName(code As Integer) As String
        If IsSolid(code) Then Return "CONTINUOUS"
        Dim family As String
        Select Case TypeOfCode(code)
            Case 2 : family = "EPL_DOT"
            Case 3 : family = "EPL_DASHDOT"
            Case 4 : family = "EPL_DASHDOTDOT"
            Case 5 : family = "EPL_DASH2"
            Case 6 : family = "EPL_LONGSHORT"
            Case Else : family = "EPL_DASH"
        End Select
        ' Invariant culture guarantees '.' before it is replaced. Example: type 5 at 2.5 mm gives
        ' "EPL_DASH2_2_5".
        Return family & "_" & (LengthOf(code)).ToString("0.#", CultureInfo.InvariantCulture).Replace(".", "_")
    End Function

End Class
End Namespace
