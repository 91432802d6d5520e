' Holds what is gathered about one device: its identifying texts, plus the function records,
' sheets and part numbers collected into lists that are created empty and never replaced.
Imports GalriLia.Edb

Namespace Model
    Public Class DeviceInfo
        Public Property Tag As String
        Public Property Letter As String
        Public Property LayoutPath As String
        Public Property FunctionText As String
        Public Property TechnicalData As String
        Public ReadOnly Property Functions As List(Of EdbRecord) = New List(Of EdbRecord)
        Public ReadOnly Property Sheets As List(Of Sheet) = New List(Of Sheet)
        Public ReadOnly Property PartNumbers As List(Of String) = New List(Of String)
    End Class
End Namespace
