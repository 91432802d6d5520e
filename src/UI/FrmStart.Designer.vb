Namespace UI
Partial Public Class FrmStart
  Inherits Form

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      _pinFont?.Dispose()
      _tip.Dispose()
      For Each img In {_miOpen.Image, _imgPin, _imgUnpin, _miRemove.Image, _miCopy.Image, _miFolder.Image}
        img?.Dispose()
      Next
      _menu.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Private ReadOnly _search As New TextBox()
  Private ReadOnly _list As New ListBox()
  Private ReadOnly _btnOpen As New Button()
  Private ReadOnly _lnkContinue As New LinkLabel()
  Private ReadOnly _lnkExit As New LinkLabel()
  Private ReadOnly _chkShow As New CheckBox()
  Private ReadOnly _lblEmpty As New Label()
  Private ReadOnly _menu As New ContextMenuStrip()
  Private ReadOnly _miOpen As New ToolStripMenuItem()
  Private ReadOnly _miPin As New ToolStripMenuItem()
  Private ReadOnly _miRemove As New ToolStripMenuItem()
  Private ReadOnly _miCopy As New ToolStripMenuItem()
  Private ReadOnly _miFolder As New ToolStripMenuItem()
  Private ReadOnly _tip As New ToolTip()

End Class
End Namespace
