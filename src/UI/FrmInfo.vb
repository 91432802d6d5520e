' Builds a fixed-size dialog with no icon or taskbar entry. It sizes itself to a single top-down
' column. The column shows the application title, the text from VersionX(True), a line on what the
' program views, a note shown only when BETA is set, and an OK button.
Namespace UI
''' <summary>
''' Help / About: the program name, its version and, for a beta build, the beta note. Opened as the
''' default instance (FrmInfo.ShowDialog).
''' </summary>
Public Class FrmInfo
    Inherits Form

    Public Sub New()
        Text = Lang.GetText("About.Title", "About {0}", My.Application.Info.Title)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(18)

        ' Location matches the form's 18-pixel padding, and the panel grows to fit its contents;
        ' the auto-sized form then grows around it.
        Dim layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Location = New Point(18, 18),
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False}
        ' The size is in points taken from the form's font, so a 9 pt message font gives a 14.4 pt
        ' bold title.
        layout.Controls.Add(New Label With {.Text = My.Application.Info.Title, .AutoSize = True,
            .Font = New Font(Font.FontFamily, Font.SizeInPoints * 1.6F, FontStyle.Bold), .Margin = New Padding(0, 0, 0, 6)})
        layout.Controls.Add(New Label With {.Text = VersionX(True), .AutoSize = True})
        layout.Controls.Add(New Label With {.Text = Lang.GetText("About.What", "Viewer for project databases (.zw1, .elk, .edb)"),
            .AutoSize = True, .Margin = New Padding(0, 6, 0, 0)})
        If BETA Then
            ' A height of 0 in MaximumSize leaves the height free, so the note wraps at 420 pixels
            ' and grows downward.
            layout.Controls.Add(New Label With {.Text = Lang.GetText("About.Beta", "This is a beta version: some pages may not be drawn correctly."),
                .AutoSize = True, .MaximumSize = New Size(420, 0), .Margin = New Padding(0, 6, 0, 0)})
        End If
        Dim ok As New Button With {.Text = Lang.GetText("Common.OK", "OK"), .DialogResult = DialogResult.OK,
            .Anchor = AnchorStyles.Right, .Margin = New Padding(0, 16, 0, 0), .UseVisualStyleBackColor = True}
        layout.Controls.Add(ok)
        Controls.Add(layout)
        ' The same button for both makes Enter and Escape close the dialog with DialogResult.OK.
        AcceptButton = ok
        CancelButton = ok
    End Sub

End Class
End Namespace
