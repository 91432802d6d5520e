' A problem-report dialog: the user describes a fault, optionally gives an e-mail address, and
' picks what to attach, then previews, saves or sends the report. The constructor stores the
' project, sheet, render options and config, and BuildForm lays out the controls and wires up the
' buttons. Every action turns the control states into a BugReportOptions through CurrentOptions.
' BuildAsync then runs BugReport.Build on a worker thread while SetBusy locks the buttons. Save
' and Send must pass CheckInput first, but Show does not, so a preview is possible before anything
' is typed.
Imports System.Text.RegularExpressions
Imports GalriLia.Model
Imports GalriLia.Render
Imports GalriLia.Support

Namespace UI
Partial Public Class FrmBugReport
    Inherits Form

    Private ReadOnly _project As EplanProject
    Private ReadOnly _sheet As Sheet
    Private ReadOnly _options As RenderOptions
    Private ReadOnly _config As AppConfig

    Public Sub New(project As EplanProject, sheet As Sheet, options As RenderOptions, config As AppConfig)
        _project = project
        ' The sheet is only kept when a project exists, so each later null test on _sheet also
        ' covers a missing project.
        _sheet = If(project Is Nothing, Nothing, sheet)
        _options = options
        _config = config
        BuildForm()
    End Sub

    Private Sub BuildForm()
        Text = Lang.GetText("Report.Title", "Report a problem")
        BackColor = Color.FromArgb(192, 192, 192)
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont
        ClientSize = New Size(620, 560)
        MinimumSize = New Size(520, 480)
        ' Borrows the icon of the first open form. With no form open the dialog has no icon.
        Icon = If(Application.OpenForms.Count > 0, Application.OpenForms(0).Icon, Nothing)

        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(10), .ColumnCount = 1}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim intro As New Label() With {.AutoSize = True, .MaximumSize = New Size(590, 0), .Margin = New Padding(0, 0, 0, 8),
            .Text = Lang.GetText("Report.Intro", "Describe what is wrong: what you did, what you expected and what the viewer did. The report goes to the author of GalriLia (viewer-support.example). Nothing leaves your computer before you press Send; 'Show what is sent' shows all of it first.")}
        grid.Controls.Add(intro)

        grid.Controls.Add(New Label() With {.AutoSize = True, .Text = Lang.GetText("Report.Description", "What went wrong:")})
        _txtDescription.Multiline = True
        _txtDescription.ScrollBars = ScrollBars.Vertical
        _txtDescription.AcceptsReturn = True
        _txtDescription.Dock = DockStyle.Fill
        _txtDescription.MaxLength = 10000
        grid.Controls.Add(_txtDescription)

        grid.Controls.Add(New Label() With {.AutoSize = True, .Margin = New Padding(0, 8, 0, 0),
            .Text = Lang.GetText("Report.Email", "Your e-mail address (optional, only used to answer you):")})
        _txtEmail.Dock = DockStyle.Top
        _txtEmail.MaxLength = 200
        grid.Controls.Add(_txtEmail)

        Dim groupInclude As New GroupBox() With {.Text = Lang.GetText("Report.Include", "Send along"), .Dock = DockStyle.Top,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(0, 8, 0, 0), .Padding = New Padding(8)}
        Dim includePanel As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .FlowDirection = FlowDirection.TopDown,
            .AutoSize = True, .WrapContents = False}
        _chkLog.Text = Lang.GetText("Report.IncludeLog", "The program's log of this session (user, computer and folder names taken out)")
        _chkLog.Checked = True
        ' With no sheet, the page checkbox is unchecked and disabled, and the picture checkbox is
        ' disabled. The picture box starts unchecked either way, so a picture is only sent when
        ' the user ticks it.
        Dim pageText As String = If(_sheet Is Nothing, Lang.GetText("Report.NoPage", "(no page shown)"), _sheet.ToString())
        _chkPage.Text = Lang.GetText("Report.IncludePage", "The data of the page shown, {0} (every text in it masked: ""-F6"" becomes ""-X9"")", pageText)
        _chkPage.Checked = _sheet IsNot Nothing
        _chkPage.Enabled = _sheet IsNot Nothing
        _chkPicture.Text = Lang.GetText("Report.IncludePicture", "A picture of that page (its texts can be read on it)")
        _chkPicture.Enabled = _sheet IsNot Nothing
        _chkNames.Text = Lang.GetText("Report.IncludeNames", "The real names of the project and the page (else a code)")
        ' Without a project there are no real names to offer, so this choice stays off.
        _chkNames.Enabled = _project IsNot Nothing
        For Each box In New CheckBox() {_chkLog, _chkPage, _chkPicture, _chkNames}
            box.AutoSize = True
            box.MaximumSize = New Size(570, 0)
            includePanel.Controls.Add(box)
        Next
        groupInclude.Controls.Add(includePanel)
        grid.Controls.Add(groupInclude)

        _lblStatus.AutoSize = True
        _lblStatus.MaximumSize = New Size(590, 0)
        _lblStatus.Margin = New Padding(0, 6, 0, 0)
        grid.Controls.Add(_lblStatus)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True, .Margin = New Padding(0, 8, 0, 0)}
        _btnCancel.Text = Lang.GetText("Report.Cancel", "Cancel")
        _btnSend.Text = Lang.GetText("Report.Send", "Send")
        _btnSave.Text = Lang.GetText("Report.Save", "Save to file...")
        _btnShow.Text = Lang.GetText("Report.Show", "Show what is sent...")
        For Each b In New Button() {_btnCancel, _btnSend, _btnSave, _btnShow}
            b.AutoSize = True
            b.UseVisualStyleBackColor = True
            buttons.Controls.Add(b)
        Next
        grid.Controls.Add(buttons)

        ' Adds one row per control in the order they were added. With the eight controls above,
        ' row 2 holds the description. It is the only row sized by percent, so it takes all spare
        ' height while the other rows fit their content.
        grid.RowCount = grid.Controls.Count
        For rowIndex As Integer = 0 To grid.RowCount - 1
            grid.RowStyles.Add(New RowStyle(If(grid.Controls(rowIndex) Is _txtDescription, SizeType.Percent, SizeType.AutoSize), 100))
        Next
        Controls.Add(grid)
        ' Makes Esc act like the Cancel button and close the dialog.
        CancelButton = _btnCancel

        AddHandler _btnCancel.Click, Sub() Close()
        AddHandler _btnShow.Click, AddressOf OnShow
        AddHandler _btnSave.Click, AddressOf OnSave
        AddHandler _btnSend.Click, AddressOf OnSend
    End Sub

    ''' <summary>
    ''' Reads the controls on the UI thread. Page data and picture are forced off without a sheet,
    ''' even if a checkbox were somehow checked.
    ''' </summary>
    Private Function CurrentOptions() As BugReportOptions
        Return New BugReportOptions() With {.Description = _txtDescription.Text, .Email = _txtEmail.Text,
            .IncludeLog = _chkLog.Checked, .IncludePageData = _chkPage.Checked AndAlso _sheet IsNot Nothing,
            .IncludePicture = _chkPicture.Checked AndAlso _sheet IsNot Nothing, .IncludeNames = _chkNames.Checked}
    End Function

    ''' <summary>
    ''' Returns False and moves focus to the faulty field after telling the user. The description is
    ''' judged after trimming, so "   crash   " counts as 5 characters and is refused.
    ''' </summary>
    Private Function CheckInput() As Boolean
        If _txtDescription.Text.Trim().Length < 10 Then
            MessageBox.Show(Me, Lang.GetText("Report.NeedDescription", "Please describe the problem (a few words at least)."), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            _txtDescription.Focus()
            Return False
        End If
        Dim email As String = _txtEmail.Text.Trim()
        If email.Length > 0 AndAlso Not Regex.IsMatch(email, "^[^@\s]+@[^@\s]+\.[^@\s]+$") Then
            MessageBox.Show(Me, Lang.GetText("Report.BadEmail", "That e-mail address does not look right; leave it empty to stay anonymous."), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            _txtEmail.Focus()
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Can be called after an await, when the form may already be closed, so a disposed form is
    ''' left alone. Cancel is never disabled, so the user can always close the dialog.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean, status As String)
        If IsDisposed Then Return
        UseWaitCursor = busy
        For Each b In New Button() {_btnShow, _btnSave, _btnSend}
            b.Enabled = Not busy
        Next
        _lblStatus.Text = status
    End Sub

    ''' <summary>
    ''' The options and install id are gathered before the worker starts, because controls must only
    ''' be touched on the UI thread. Finally re-enables the buttons and clears the status even if
    ''' Build throws. The exception still reaches the caller.
    ''' </summary>
    Private Async Function BuildAsync() As Task(Of String)
        Dim options = CurrentOptions()
        Dim installId As String = _config.EnsureInstallId()
        SetBusy(True, Lang.GetText("Report.Building", "Putting the report together..."))
        Try
            Return Await Task.Run(Function() BugReport.Build(options, _project, _sheet, _options, installId))
        Finally
            SetBusy(False, "")
        End Try
    End Function

    Private Async Sub OnShow(sender As Object, e As EventArgs)
        Dim report As String
        Try
            report = Await BuildAsync()
        Catch ex As Exception
            AppLog.WriteError("Problem report: building", ex)
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' The await may outlast the form. After it, each base64 picture is replaced by its rough
        ' size: 4096 characters times 3, divided by 4, gives 3072 bytes, and divided by 1024 gives
        ' 3 KB.
        If IsDisposed Then Return
        ' The picture is only needed for the server, not to read.
        Dim shown As String = Regex.Replace(report, """picture"": ""([A-Za-z0-9+/=]+)""",
            Function(m As Match) """picture"": ""[" & Lang.GetText("Report.PictureSize", "PNG picture, {0} KB", m.Groups(1).Length * 3 \ 4 \ 1024) & "]""")
        ' The preview is a modal child window and is disposed when it closes. The report itself is
        ' not kept.
        Using form As New Form()
            form.Text = Lang.GetText("Report.ShowTitle", "What is sent")
            form.Size = New Size(900, 700)
            form.StartPosition = FormStartPosition.CenterParent
            form.ShowInTaskbar = False
            form.MinimizeBox = False
            form.BackColor = Color.FromArgb(192, 192, 192)
            Dim box As New TextBox() With {.Multiline = True}
            box.ReadOnly = True
            box.ScrollBars = ScrollBars.Both
            box.WordWrap = False
            box.Dock = DockStyle.Fill
            box.Font = New Font(FontFamily.GenericMonospace, 9.0F)
            ' The report uses LF line ends. A multiline TextBox only breaks lines at CRLF, so
            ' without this the JSON would show on one line.
            box.Text = shown.Replace(vbLf, vbCrLf)
            form.Controls.Add(box)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Async Sub OnSave(sender As Object, e As EventArgs)
        If Not CheckInput() Then Return
        ' Opens where the last report was saved, or in the program's folder the first time.
        Dim initialFolder As String = _config.ExportFolder("report", Application.StartupPath)
        Dim fileName As String
        Using dialog As New SaveFileDialog()
            dialog.InitialDirectory = initialFolder
            dialog.DefaultExt = "json"
            dialog.OverwritePrompt = True
            dialog.FileName = "GalriLia_report_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".json"
            dialog.Filter = Lang.GetText("Report.FileFilter", "Problem report (*.json)|*.json")
            ' Cancelling the file dialog ends the action before any report is built.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            fileName = dialog.FileName
        End Using
        ' The folder is remembered before building, so it is kept even if building or writing
        ' fails.
        _config.SetExportFolder("report", IO.Path.GetDirectoryName(fileName))
        Try
            Dim report As String = Await BuildAsync()
            ' Overwrites the file; the dialog has already asked about replacing it. Any build or
            ' write error goes to the catch below.
            IO.File.WriteAllText(fileName, report)
            _lblStatus.Text = Lang.GetText("Report.Saved", "Saved as {0}. You can mail it to the author.", fileName)
        Catch ex As Exception
            AppLog.WriteError("Problem report: saving", ex)
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Sub OnSend(sender As Object, e As EventArgs)
        ' Sending only starts once the description and the address pass the checks.
        If Not CheckInput() Then Return
        Dim report As String
        Try
            report = Await BuildAsync()
        Catch ex As Exception
            AppLog.WriteError("Problem report: building", ex)
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' The user may have closed the dialog while the report was being built. In that case
        ' nothing is sent.
        If IsDisposed Then Return
        SetBusy(True, Lang.GetText("Report.Sending", "Sending..."))
        Dim reference As String = Nothing
        Dim Failure As Exception = Nothing
        ' Any failure is caught and kept, so Finally can unlock the buttons before the result is
        ' handled outside the Try.
        Try
            reference = Await BugReport.SendAsync(report, _config.ReportUrl())
        Catch ex As Exception
            Failure = ex
        Finally
            SetBusy(False, "")
        End Try
        ' On success the reference returned by the server is logged and shown, and the dialog
        ' closes.
        If IsDisposed Then Return
        If Failure Is Nothing Then
            AppLog.Write("Problem report sent: number {0}", reference)
            MessageBox.Show(Me, Lang.GetText("Report.Thanks", "Thank you. The report arrived as number {0}.", reference), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Close()
            Return
        End If
        AppLog.WriteError("Problem report: sending", Failure)
        ' On failure the log gets the error and the user may choose to save instead. OnSave runs
        ' CheckInput again, asks for a file name, and rebuilds the report from the current control
        ' states.
        If MessageBox.Show(Me, Lang.GetText("Report.SendFailed", "The report could not be sent: {0}" & vbLf & vbLf & "Save it as a file instead, to mail it?", Failure.Message),
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            OnSave(sender, e)
        End If
    End Sub

End Class
End Namespace
