Namespace UI
Partial Class FrmBugReport

    Private ReadOnly _txtDescription As New TextBox()
    Private ReadOnly _txtEmail As New TextBox()
    Private ReadOnly _chkLog As New CheckBox()
    Private ReadOnly _chkPage As New CheckBox()
    Private ReadOnly _chkPicture As New CheckBox()
    Private ReadOnly _chkNames As New CheckBox()
    Private ReadOnly _btnShow As New Button()
    Private ReadOnly _btnSave As New Button()
    Private ReadOnly _btnSend As New Button()
    Private ReadOnly _btnCancel As New Button()
    Private ReadOnly _lblStatus As New Label()

End Class
End Namespace
