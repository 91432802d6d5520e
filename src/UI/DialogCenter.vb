Imports System.Runtime.InteropServices
Imports System.Text

Namespace UI
''' <summary>
''' Centres message boxes and the common dialogs over the main window instead of the screen. Windows
''' only (a CBT hook on the UI thread); where user32 does not exist (Mono) nothing is changed.
''' </summary>
Public NotInheritable Class DialogCenter

    Private Delegate Function HookProc(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left, Top, Right, Bottom As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function SetWindowsHookEx(idHook As Integer, lpfn As HookProc, hMod As IntPtr, threadId As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function UnhookWindowsHookEx(hook As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function CallNextHookEx(hook As IntPtr, code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef r As RECT) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, after As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As Integer) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetClassName(hWnd As IntPtr, name As StringBuilder, max As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")>
    Private Shared Function GetCurrentThreadId() As Integer
    End Function

    Private Const WH_CBT As Integer = 5
    Private Const HCBT_ACTIVATE As Integer = 5
    Private Const SWP_NOSIZE As Integer = &H1, SWP_NOZORDER As Integer = &H4, SWP_NOACTIVATE As Integer = &H10

    Private Shared _owner As Form
    Private Shared _hook As IntPtr
    ' Kept in a field so the delegate handed to Windows is not collected.
    Private Shared _proc As HookProc
    Private Shared _lastCentred As IntPtr

    Private Sub New()
    End Sub

    ''' <summary>From now on dialogs of this thread open centred over <paramref name="owner"/>.</summary>
    Public Shared Sub Install(owner As Form)
        If _hook <> IntPtr.Zero Then Return
        _owner = owner
        Try
            _proc = AddressOf OnHook
            _hook = SetWindowsHookEx(WH_CBT, _proc, IntPtr.Zero, GetCurrentThreadId())
        Catch ex As Exception
            ' No user32 / kernel32 (Mono on Linux): dialogs keep their own position.
            _hook = IntPtr.Zero
        End Try
    End Sub

    Public Shared Sub Uninstall()
        If _hook <> IntPtr.Zero Then
            Try
                UnhookWindowsHookEx(_hook)
            Catch ex As Exception
            End Try
        End If
        _hook = IntPtr.Zero
        _owner = Nothing
    End Sub

    Private Shared Function OnHook(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        ' wParam is the window being activated; a dialog is centred only the first time.
        If code = HCBT_ACTIVATE AndAlso wParam <> _lastCentred Then
            Try
                CenterDialog(wParam)
            Catch ex As Exception
            End Try
        End If
        Return CallNextHookEx(_hook, code, wParam, lParam)
    End Function

    Private Shared Sub CenterDialog(hWnd As IntPtr)
        Dim owner = _owner
        If owner Is Nothing OrElse owner.IsDisposed OrElse Not owner.Visible OrElse owner.WindowState = FormWindowState.Minimized Then Return
        Dim name As New StringBuilder(64)
        GetClassName(hWnd, name, name.Capacity)
        ' "#32770" is the class of message boxes and the common dialogs.
        If name.ToString() <> "#32770" Then Return
        _lastCentred = hWnd
        Dim r As RECT
        If Not GetWindowRect(hWnd, r) Then Return
        Dim w = r.Right - r.Left, h = r.Bottom - r.Top
        Dim b = owner.Bounds
        Dim area = Screen.FromControl(owner).WorkingArea
        Dim x = Math.Max(area.Left, Math.Min(b.Left + (b.Width - w) \ 2, area.Right - w))
        Dim y = Math.Max(area.Top, Math.Min(b.Top + (b.Height - h) \ 2, area.Bottom - h))
        SetWindowPos(hWnd, IntPtr.Zero, x, y, 0, 0, SWP_NOSIZE Or SWP_NOZORDER Or SWP_NOACTIVATE)
    End Sub

End Class
End Namespace
