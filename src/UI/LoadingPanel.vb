Namespace UI
''' <summary>
''' The box shown over the page while a project is opened: a title, the current stage and a
''' progress bar (0..100, or running without end while the lists are filled). Colours, padding and
''' size come from the form's designer.
''' </summary>
Public Class LoadingPanel
    Inherits Panel

    Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 34,
        .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    Private ReadOnly _stage As New Label With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 40,
        .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    Private ReadOnly _bar As New ProgressBar With {.Dock = DockStyle.Top, .Height = 22, .Minimum = 0, .Maximum = 100,
        .MarqueeAnimationSpeed = 30}

    Public Sub New()
        BorderStyle = BorderStyle.FixedSingle
        ' Docked to the top in reverse order: the title first, then the stage, then the bar.
        Controls.Add(_bar)
        Controls.Add(_stage)
        Controls.Add(_title)
    End Sub

    ''' <summary>Shows the panel centred on <paramref name="owner"/> with the title and progress 0.</summary>
    Public Sub Start(owner As Control, title As String)
        ' The title is larger and bold, made once from the panel's font.
        If Not _title.Font.Bold Then _title.Font = New Font(Font.FontFamily, Font.SizeInPoints * 1.3F, FontStyle.Bold)
        _title.Text = title
        SetProgress("", 0)
        CenterIn(owner)
        BringToFront()
        Visible = True
        Update()
    End Sub

    ''' <summary>Hides the panel and stops a running bar.</summary>
    Public Sub [Stop]()
        Visible = False
        _bar.Style = ProgressBarStyle.Blocks
    End Sub

    ''' <summary>The stage text and how far the loading is, in percent.</summary>
    Public Sub SetProgress(stage As String, percent As Integer)
        _bar.Style = ProgressBarStyle.Blocks
        _bar.Value = Math.Max(0, Math.Min(100, percent))
        _stage.Text = stage
    End Sub

    ''' <summary>Work of unknown length: the bar runs without end under <paramref name="text"/>.</summary>
    Public Sub SetBusy(text As String)
        _stage.Text = text
        _bar.Style = ProgressBarStyle.Marquee
        Update()
    End Sub

    ''' <summary>Centres the panel over the client area of <paramref name="host"/>, which may be any
    ''' control around the panel's own container; it stays inside that container.</summary>
    Public Sub CenterIn(host As Control)
        If Parent Is Nothing OrElse host Is Nothing Then Return
        Dim r = host.ClientRectangle
        Dim centre = Parent.PointToClient(host.PointToScreen(New Point(r.Left + r.Width \ 2, r.Top + r.Height \ 2)))
        Dim x = centre.X - Width \ 2, y = centre.Y - Height \ 2
        x = Math.Max(0, Math.Min(x, Parent.ClientSize.Width - Width))
        y = Math.Max(0, Math.Min(y, Parent.ClientSize.Height - Height))
        Location = New Point(x, y)
    End Sub

End Class
End Namespace
