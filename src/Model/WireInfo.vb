Namespace Model

    ''' <summary>
    ''' A routed wire: its connection data, its run through the space and how it is drawn.
    ''' </summary>
    Public Class WireInfo
        Public Property FromName As String
        Public Property ToName As String
        Public Property ColourCode As String
        Public Property CrossSection As String
        ''' <summary>
        ''' The length in metres as the connection states it.
        ''' </summary>
        Public Property Length As Double
        ''' <summary>
        ''' The stored run, in the space's coordinates, and the routing part at each point
        ''' (Nothing where there is none).
        ''' </summary>
        Public ReadOnly Property Points As New List(Of Vec3)
        Public ReadOnly Property PointParts As New List(Of Part3D)
        Public Property StartPart As Part3D
        Public Property EndPart As Part3D
        Public ReadOnly Property Ducts As New List(Of Part3D)

        ''' <summary>
        ''' ARGB; the first is the base colour, the others stripes on it.
        ''' </summary>
        Public Property Colours As Integer()
        Public Property Radius As Double
        Public Property Hair As Boolean
        Public Property PartNumber As String
        Public Property OuterDiameter As String

        ''' <summary>
        ''' The run as drawn once a door has bent it (hinge points inserted), else Nothing; and
        ''' for each stored point its index in Shown.
        ''' </summary>
        Public Property Shown As List(Of Vec3)
        Public Property ShownIndex As Integer()

        ''' <summary>
        ''' A parameter on Points (segment index plus fraction) as a parameter on Shown, through
        ''' ShownIndex: the fraction is spread over the points Shown has between the two ends
        ''' of the segment.
        ''' </summary>
        Public Function ShownAt(at As Double) As Double
            Dim last = ShownIndex.Length - 1
            Dim i = Math.Max(0, Math.Min(last, CInt(Math.Floor(at))))
            If i = last Then Return ShownIndex(last)
            Dim f = Math.Max(0.0, Math.Min(1.0, at - i))
            Return ShownIndex(i) + f * (ShownIndex(i + 1) - ShownIndex(i))
        End Function
    End Class

    ''' <summary>
    ''' A cable's sheath: the stretch of its first core's run it covers, given as parameters on
    ''' the core's Points, with its radius and colour.
    ''' </summary>
    Public Class SheathInfo
        Public Property Core As Part3D
        Public Property FromAt As Double
        Public Property ToAt As Double
        Public Property Radius As Double
        Public Property Colour As Integer
    End Class

    ''' <summary>
    ''' How full a wire duct is: the area the wires take at its fullest routing point against
    ''' the duct's cross-section (mm²).
    ''' </summary>
    Public Class DuctFillInfo
        Public Property DuctArea As Double
        Public Property WireArea As Double
        Public Property WiresAtFullest As Integer
        Public Property Wires As Integer

        Public Overrides Function ToString() As String
            Return Lang.GetText("Layout.DuctFill", "fill {0:0.#} % ({1} of {2} wires at the fullest point)",
                                100 * WireArea / DuctArea, WiresAtFullest, Wires)
        End Function
    End Class

End Namespace
