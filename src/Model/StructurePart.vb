' Describes one level of a project structure, keyed by an integer kind code, and derives display
' text from that code. Prefix and KindText switch on the same five codes (1000, 1100, 1200, 1300,
' 1500). FullName joins Prefix with Name; any other code gets an empty prefix and a generic label
' containing the number.
Namespace Model
Public Class StructurePart
    Public Property Kind As Integer
    Public Property Name As String
    Public Property Description As String
    Public Property PartDescriptions As New List(Of String)
    Public Property SortValue As Double
    Public Property Record As Edb.EdbRecord

    ''' <summary>The section of the level: its kind, rounded down to hundreds (1000 … 1500).</summary>
    Public ReadOnly Property Section As Integer
        Get
            Return Kind
        End Get
    End Property

    Public ReadOnly Property Prefix As String
        Get
            ' Example: Kind 1300 with Name "A1" gives prefix "++", so FullName is "++A1".
            Select Case Kind
                Case 1000 : Return "=="
                Case 1100 : Return "="
                Case 1300 : Return "++"
                Case 1200 : Return "+"
                Case 1500 : Return "&"
                Case Else : Return ""
            End Select
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            ' Sheet.StableKey concatenates FullName for each level with no separator, so these
            ' prefixes are what split the levels apart.
            Return Prefix & Name
        End Get
    End Property

    Public ReadOnly Property KindText As String
        Get
            Select Case Kind
                Case 1000 : Return "Projectstructuur: Functionele toekenning"
                Case 1100 : Return "Projectstructuur: Functieaanduiding"
                Case 1300 : Return "Projectstructuur: Installatieplaats"
                Case 1200 : Return "Projectstructuur: Locatieaanduiding"
                Case 1500 : Return "Projectstructuur: Documenttype"
                ' An unlisted code such as 1400 yields "Projectstructuur (1400)".
                Case Else : Return $"Projectstructuur ({Kind})"
            End Select
        End Get
    End Property
End Class
End Namespace
