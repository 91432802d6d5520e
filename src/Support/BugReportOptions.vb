' Mutable settings for a bug report. The log and page data are included by default, while the
' picture and names are not.
Namespace Support

    Public Class BugReportOptions
        Public Property Description As String
        Public Property Email As String
        Public Property IncludeLog As Boolean = True
        Public Property IncludePageData As Boolean = True
        Public Property IncludePicture As Boolean
        Public Property IncludeNames As Boolean
    End Class
End Namespace
