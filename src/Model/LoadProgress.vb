' Holds a stage label and a percentage, both fixed when the object is constructed.
Namespace Model

Public Class LoadProgress
    Public ReadOnly Property Stage As String
    Public ReadOnly Property Percent As Integer
    Public Sub New(stage As String, percent As Integer)
        _Stage = stage : _Percent = percent
    End Sub
End Class
End Namespace
