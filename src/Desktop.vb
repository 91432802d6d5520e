''' <summary>
''' Opens a file, folder or web address with the program the system has for it.
''' Mono's shell execute on Linux does not reach xdg-open (it fails with "Access denied" or
''' "Cannot find the specified file"), so there the opener is started directly.
''' </summary>
Public Module Desktop

    ''' <summary>Shell-opens <paramref name="target"/>; errors reach the caller.</summary>
    Public Sub Open(target As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start(New ProcessStartInfo("xdg-open", Chr(34) & target & Chr(34)) With {.UseShellExecute = False})
        Else
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
        End If
    End Sub

End Module
