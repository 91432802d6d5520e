Namespace UI
''' <summary>
''' The bar above the page that tells the project was changed on disk: a message, links to the
''' changed pages, a Reload button, the "reload automatically" check and a close button. It sets its
''' own texts (it is excluded from the automatic translation) and can hide itself after a time.
''' </summary>
Public Class ChangeBar
    Inherits Panel

    Private Shared ReadOnly BarBack As Color = Color.FromArgb(255, 244, 206)
    Private Shared ReadOnly BarText As Color = Color.FromArgb(40, 40, 40)

    ''' <summary>The Reload button was clicked.</summary>
    Public Event ReloadClicked()
    ''' <summary>The bar was closed with its close button.</summary>
    Public Event Dismissed()
    ''' <summary>A page link was clicked; <paramref name="key"/> is the page's StableKey.</summary>
    Public Event PageClicked(key As String)
    ''' <summary>The user switched "reload automatically".</summary>
    Public Event AutoReloadChanged(value As Boolean)

    Private ReadOnly _texts As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True,
        .Padding = New Padding(4, 5, 4, 2)}
    Private ReadOnly _buttons As New FlowLayoutPanel With {.Dock = DockStyle.Right, .WrapContents = False,
        .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(0, 2, 2, 2)}
    Private ReadOnly _reload As New Button With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .UseVisualStyleBackColor = True, .Margin = New Padding(3, 1, 6, 1)}
    Private ReadOnly _auto As New CheckBox With {.AutoSize = True, .Margin = New Padding(3, 5, 6, 1)}
    Private ReadOnly _close As New Button With {.Text = "×", .FlatStyle = FlatStyle.Flat, .Size = New Size(26, 24),
        .Margin = New Padding(3, 1, 0, 1)}
    Private ReadOnly _tip As New ToolTip()
    Private ReadOnly _hideTimer As New Timer()
    Private _settingAuto As Boolean

    Public Sub New()
        Dock = DockStyle.Top
        Visible = False
        BackColor = BarBack
        ForeColor = BarText
        Padding = New Padding(0, 0, 0, 1)
        _close.FlatAppearance.BorderSize = 0
        _buttons.Controls.AddRange(New Control() {_reload, _auto, _close})
        Controls.Add(_texts)
        Controls.Add(_buttons)
        AddHandler _reload.Click, Sub() RaiseEvent ReloadClicked()
        AddHandler _close.Click, Sub()
                                     HideBar()
                                     RaiseEvent Dismissed()
                                 End Sub
        AddHandler _auto.CheckedChanged, Sub()
                                             ' A value set from code is not reported back.
                                             If Not _settingAuto Then RaiseEvent AutoReloadChanged(_auto.Checked)
                                         End Sub
        AddHandler _hideTimer.Tick, Sub() HideBar()
        RefreshTexts()
    End Sub

    ''' <summary>The state of "reload automatically". Setting it raises no AutoReloadChanged.</summary>
    Public Property AutoReload As Boolean
        Get
            Return _auto.Checked
        End Get
        Set(value As Boolean)
            _settingAuto = True
            Try
                _auto.Checked = value
            Finally
                _settingAuto = False
            End Try
        End Set
    End Property

    ''' <summary>Shows the bar with <paramref name="message"/>, then a link per page (at most 8), then
    ''' <paramref name="moreText"/> (may be Nothing). The Reload button is there only when
    ''' <paramref name="offerReload"/>; with <paramref name="hideAfterMs"/> &gt; 0 the bar hides itself
    ''' after that many milliseconds.</summary>
    Public Sub ShowMessage(message As String, links As List(Of (Text As String, Target As String)), moreText As String,
                           offerReload As Boolean, hideAfterMs As Integer)
        _hideTimer.Stop()
        _texts.SuspendLayout()
        For Each c In _texts.Controls.Cast(Of Control).ToList()
            c.Dispose()
        Next
        _texts.Controls.Clear()
        _texts.Controls.Add(TextLabel(message))
        If links IsNot Nothing Then
            For Each l In links.Take(8)
                Dim link As New LinkLabel With {.Text = l.Text, .AutoSize = True, .Margin = New Padding(0, 0, 8, 2),
                    .LinkColor = Color.FromArgb(0, 90, 180), .ActiveLinkColor = Color.FromArgb(0, 60, 140)}
                Dim target = l.Target
                AddHandler link.LinkClicked, Sub() RaiseEvent PageClicked(target)
                _texts.Controls.Add(link)
            Next
        End If
        If Not String.IsNullOrEmpty(moreText) Then _texts.Controls.Add(TextLabel(moreText.Trim()))
        _texts.ResumeLayout()
        _reload.Visible = offerReload
        Visible = True
        FitHeight()
        If hideAfterMs > 0 Then
            _hideTimer.Interval = hideAfterMs
            _hideTimer.Start()
        End If
    End Sub

    ''' <summary>Hides the bar and stops the hide timer.</summary>
    Public Sub HideBar()
        _hideTimer.Stop()
        Visible = False
    End Sub

    ''' <summary>Reads the bar's own texts again (after a change of the program language).</summary>
    Public Sub RefreshTexts()
        _reload.Text = Lang.GetText("ChangeBar.Reload", "Reload")
        _auto.Text = Lang.GetText("ChangeBar.AutoReload", "Reload automatically")
        _tip.SetToolTip(_close, Lang.GetText("ChangeBar.Close", "Close; the project shown stays as it is"))
        _tip.SetToolTip(_auto, Lang.GetText("ChangeBar.AutoReloadTip", "Show a project changed on disk at once"))
    End Sub

    Private Shared Function TextLabel(text As String) As Label
        Return New Label With {.Text = text, .AutoSize = True, .Margin = New Padding(0, 0, 6, 2)}
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        FitHeight()
    End Sub

    ' The bar is as high as its wrapped texts or its buttons, whichever is higher.
    Private Sub FitHeight()
        Dim textWidth = Math.Max(50, ClientSize.Width - _buttons.PreferredSize.Width)
        ' A text longer than the bar is wide wraps instead of being cut off.
        For Each l In _texts.Controls.OfType(Of Label)()
            l.MaximumSize = New Size(Math.Max(20, textWidth - _texts.Padding.Horizontal - l.Margin.Horizontal), 0)
        Next
        Dim h = Math.Max(_texts.GetPreferredSize(New Size(textWidth, 0)).Height, _buttons.PreferredSize.Height) + Padding.Vertical
        If Height <> h Then Height = h
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _hideTimer.Dispose()
            _tip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
