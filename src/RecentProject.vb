Public Class RecentProject
    Public Property FileName As String
    Public Property FullPath As String
    Public Property Crc As UInteger

    ' Filter bij het laatste gebruik; LastPage onthoudt de laatst getoonde pagina.
    Public Property FilterFunction As String
    Public Property FilterLocation As String
    Public Property FilterDocument As String
    Public Property LastPage As String

    ' Wanneer het bestand voor het laatst is geopend.
    Public Property LastOpened As Date?

    ' Geprikt naar de bovenkant van de lijst.
    Public Property Pinned As Boolean

    ''' <summary>
    ''' LastPage does not count as a filter.
    ''' </summary>
    Public Function HasFilter() As Boolean
        Return Not String.IsNullOrEmpty(FilterFunction) OrElse
               Not String.IsNullOrEmpty(FilterLocation) OrElse
               Not String.IsNullOrEmpty(FilterDocument)
    End Function

    Public Function FilterText() As String
        ' Empty parts are left out and the rest are joined by two spaces. For example, "=A1", "",
        ' "+B2" gives "=A1  +B2", and no filters give an empty string.
        Return String.Join("  ", (New String() {FilterFunction, FilterLocation, FilterDocument}).Where(Function(x) Not String.IsNullOrEmpty(x)))
    End Function
End Class
