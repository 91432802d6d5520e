Imports System.Runtime.InteropServices

Namespace UI
''' <summary>
''' The grey hint in an empty text box (TextBox.PlaceholderText of newer .NET). Windows draws it
''' through EM_SETCUEBANNER; where that call does not exist (Mono) the box shows no hint.
''' </summary>
Friend Module CueBanner

    Private Const EM_SETCUEBANNER As Integer = &H1501

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function

    Public Sub [Set](box As TextBox, text As String)
        ' The hint is sent whenever the box gets a (new) window handle.
        AddHandler box.HandleCreated, Sub() Send(box, text)
        If box.IsHandleCreated Then Send(box, text)
    End Sub

    Private Sub Send(box As TextBox, text As String)
        Try
            SendMessage(box.Handle, EM_SETCUEBANNER, IntPtr.Zero, text)
        Catch ex As Exception
            ' No user32 here: no hint.
        End Try
    End Sub

End Module
End Namespace
