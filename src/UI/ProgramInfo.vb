Namespace UI
''' <summary>
''' Program-wide values: beta build, usage count and the version text. Kept in GalriLia.UI, not at
''' the root, so a local named <c>use</c> elsewhere does not bind to <see cref="Use"/>.
''' </summary>
Public Module ProgramInfo

    ''' <summary>A beta build: shows the disclaimer at start and adds "_beta" to the history file.</summary>
    Public BETA As Boolean

    ''' <summary>How often the program was started (stored as AppConfig.UseCount).</summary>
    Public Use As Long

    ''' <summary>Product name and version, e.g. "GalriLia 1.0 beta"; <paramref name="withBuild"/> adds
    ''' the build number ("GalriLia 1.0.3 beta").</summary>
    Public Function VersionX(withBuild As Boolean) As String
        Dim v = GetType(ProgramInfo).Assembly.GetName().Version
        Return My.Application.Info.Title & " " & v.Major & "." & v.Minor & If(withBuild, "." & v.Build, "") &
            If(BETA, " beta", "")
    End Function

End Module
End Namespace
