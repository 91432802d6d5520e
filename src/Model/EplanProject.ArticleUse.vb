' Nests a plain value record of one article use inside EplanProject: part number, quantity,
' position and article variant.
Namespace Model
    Partial Public Class EplanProject

#Region "Action Article Notes + Articles + function templates"

        Public Structure ArticleUse
            Public PartNumber As String
            Public Quantity As Integer
            Public Position As Integer
            Public ArticleVariant As String
        End Structure

#End Region

    End Class
End Namespace
