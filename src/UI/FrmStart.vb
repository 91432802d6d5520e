' Shows a start window listing the recent projects held in an AppConfig, so the user can open one,
' browse for a file, continue with no project, or exit. FillList rebuilds the owner-drawn list
' from the config whenever the search text changes, a pin is toggled or an entry is removed. It
' lists pinned entries first, then date groups from GroupName. OnMeasureItem, OnDrawItem and the
' mouse handlers share the same geometry (PinRect, DpiScale) and the hover state in _hot and
' _hotPin. The caller reads Chosen, BrowseChosen or ExitChosen after the form closes; continuing
' or pressing Esc leaves all three unset.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO

Namespace UI
Public Partial Class FrmStart
  Inherits Form

  Private Const GlyphPin As String = ChrW(&HE718) ' outline push-pin
  Private Const GlyphPinned As String = ChrW(&HE840) ' the same pin filled
  Private Const GlyphUnpin As String = ChrW(&HE77A)

  ' Recent list styling: a light gray background, a gray path line, and red for a
  ' file that's gone missing.
  Private Shared ReadOnly ListBack As Color = Color.FromArgb(214, 214, 214)
  Private Shared ReadOnly HotBack As Color = Color.FromArgb(226, 226, 226)
  Private Shared ReadOnly SelBack As Color = Color.FromArgb(188, 204, 224)
  Private Shared ReadOnly PathColor As Color = Color.FromArgb(90, 90, 90)
  Private Shared ReadOnly MissingColor As Color = Color.FromArgb(170, 30, 30)
  Private Shared ReadOnly DividerColor As Color = Color.FromArgb(150, 150, 150)

  ''' <summary>
  ''' Pin toggles, removals and the show-at-start checkbox change this config's entries in place and
  ''' save it at once, so those changes persist even if the window is then cancelled.
  ''' </summary>
  Private ReadOnly _config As AppConfig
  Private _pinFont As Font ' Segoe Fluent Icons / MDL2 Assets, for the pin buttons and menu icons
  ''' <summary>
  ''' Index of the list item under the mouse, or -1 for none. Only project rows become hot, and
  ''' FillList resets it because rebuilding shifts every index.
  ''' </summary>
  Private _hot As Integer = -1
  Private _hotPin As Boolean ' whether the cursor is currently over a pin button

  ' A list row — either a group header or a recent project.
  Private NotInheritable Class Row
    Public Header As String
    Public Divider As Boolean ' draws a separating line above the header (after the pinned group)
    Public Project As RecentProject
  End Class

  ''' <summary>
  ''' Row whose context menu was opened last, set on right-click. Every menu item acts on it rather
  ''' than on the current selection.
  ''' </summary>
  Private _menuRow As Row
  Private _imgPin, _imgUnpin As Image ' the pin / unpin glyph icons; disposed with the form

#Region "Construction"

  ''' <summary>
  ''' Set only by Pick, which also sets DialogResult to OK before closing.
  ''' </summary>
  Public Property Chosen As RecentProject ' the recent file to open (nothing = browse/none)
  Public Property BrowseChosen As Boolean ' "Open a project..."
  Public Property ExitChosen As Boolean ' "Close program"

  ''' <summary>
  ''' _config must be assigned before BuildForm, which reads ShowStartWindow for the checkbox.
  ''' FillList must run after BuildForm has configured the list and the empty-state label.
  ''' </summary>
  Public Sub New(config As AppConfig)
    _config = config
    BuildForm()
    FillList()
  End Sub

  Private Sub BuildForm()
    Text = Lang.GetText("Start.Title", "Start loading a project")
    BackColor = Color.FromArgb(192, 192, 192)
    ' A sizable window centred on its owner; Esc closes it (see ProcessCmdKey).
    FormBorderStyle = FormBorderStyle.Sizable
    MinimizeBox = False
    MaximizeBox = False
    ShowInTaskbar = False
    StartPosition = FormStartPosition.CenterParent
    ' Set before SymbolFont and the header font below, because both derive their sizes from Font.
    Font = SystemFonts.MessageBoxFont
    ClientSize = New Size(820, 500)
    MinimumSize = New Size(600, 360)
    KeyPreview = True
    ShowIcon = False

    ' Segoe Fluent Icons ships from Windows 11 onward; Segoe MDL2 Assets is its
    ' predecessor and uses the same pin code points. SymbolFont() uses whichever exists;
    ' pin buttons fall back to a drawn pushpin only if neither does (older Windows).
    _pinFont = SymbolFont()

    ' Left column stretches and the right is fixed at 230 px. Rows are headings, search box, list
    ' (taking the spare height) and checkbox.
    Dim layout = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .ColumnCount = 2,
                                              .RowCount = 4}
    layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
    layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230))
    layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
    layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
    layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
    layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

    ' Slightly larger than the base font for the two column headers.
    Dim headFont As New Font(Font.FontFamily, Font.SizeInPoints * 1.45F, FontStyle.Regular)
    layout.Controls.Add(New Label() With {.Text = Lang.GetText("Start.Recent", "Open recent"),
                                          .AutoSize = True, .Font = headFont, .Margin = New Padding(0, 0, 0, 8)}, 0, 0)
    layout.Controls.Add(New Label() With {.Text = Lang.GetText("Start.GetStarted", "Get started"),
                                          .AutoSize = True, .Font = headFont, .Margin = New Padding(16, 0, 0, 8)}, 1, 0)

    With _search
      .Dock = DockStyle.Fill
      .Margin = New Padding(0, 0, 0, 6)
      CueBanner.Set(_search, Lang.GetText("Start.Search", "Search recent projects"))
    End With
    ' Each keystroke in the search box rebuilds the whole list from the config.
    AddHandler _search.TextChanged, Sub() FillList()
    AddHandler _search.KeyDown, AddressOf OnSearchKeyDown
    layout.Controls.Add(_search, 0, 1)

    ' A panel that fills the rest of the left column and holds both the list and
    ' the empty-state label in exactly the space the list would have, so an
    ' empty Recent list keeps its height. Whichever is needed is brought to front.
    Dim listHolder = New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
    With _list
      .Dock = DockStyle.Fill
      .BorderStyle = BorderStyle.FixedSingle
      .BackColor = ListBack
      .DrawMode = DrawMode.OwnerDrawVariable
      .IntegralHeight = False
    End With
    AddHandler _list.MeasureItem, AddressOf OnMeasureItem
    AddHandler _list.DrawItem, AddressOf OnDrawItem
    AddHandler _list.MouseUp, AddressOf OnListMouseUp
    AddHandler _list.MouseMove, AddressOf OnListMouseMove
    ' Leaving the list clears the hover, so no row keeps its hot background or pin.
    AddHandler _list.MouseLeave, Sub() SetHot(-1)
    AddHandler _list.KeyDown, AddressOf OnListKeyDown
    AddHandler _list.KeyPress, AddressOf OnListKeyPress
    ' Rows are laid out relative to the list width, so repaint on resize.
    AddHandler _list.Resize, Sub() _list.Invalidate()

    ' The "No ... projects" sentence lies over the list and covers it, keeping the panel's height.
    With _lblEmpty
      .Dock = DockStyle.Fill
      .TextAlign = ContentAlignment.MiddleCenter
      .BackColor = ListBack
      .ForeColor = PathColor
      .Visible = False
    End With
    listHolder.Controls.Add(_lblEmpty)
    ' Both controls fill the same panel; FillList brings whichever one applies to the front.
    listHolder.Controls.Add(_list)
    layout.Controls.Add(listHolder, 0, 2)

    ' The right side: the primary "Open a project..." button at the top, and under it
    ' the quieter "Continue without a project" link (start with no project open).
    Dim actions = New FlowLayoutPanel() With {.Dock = DockStyle.Fill,
                                              .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
                                              .Margin = New Padding(16, 0, 0, 0)}
    With _btnOpen
      .Text = $"{Lang.GetText("Start.Open", "Open a project...")}{vbLf}{Lang.GetText("Start.OpenTypes", ".zw1, .elk, .edb")}"
      .TextAlign = ContentAlignment.MiddleLeft
      .Size = New Size(210, 58)
      .Padding = New Padding(8, 0, 0, 0)
      .UseVisualStyleBackColor = True
    End With
    ' Browsing is reported through BrowseChosen with OK; Chosen stays Nothing.
    AddHandler _btnOpen.Click, Sub()
                                 BrowseChosen = True
                                 DialogResult = DialogResult.OK
                                 Close()
                               End Sub
    actions.Controls.Add(_btnOpen)
    With _lnkContinue
      .Text = $"{Lang.GetText("Start.Continue", "Continue without a project")} " + "→"
      .AutoSize = True
      .Margin = New Padding(3, 14, 0, 0)
    End With
    ' Closes without setting any flag or DialogResult, so the caller sees no choice at all; Escape
    ' in ProcessCmdKey behaves the same.
    AddHandler _lnkContinue.LinkClicked, Sub() Close()
    actions.Controls.Add(_lnkContinue)
    With _lnkExit
      .Text = Lang.GetText("Start.Exit", "Close program")
      .AutoSize = True
      .Margin = New Padding(3, 10, 0, 0)
    End With
    AddHandler _lnkExit.LinkClicked, Sub()
                                       ExitChosen = True
                                       Close()
                                     End Sub
    actions.Controls.Add(_lnkExit)
    layout.Controls.Add(actions, 1, 1)
    ' Spanning rows 1 and 2 puts the buttons beside both the search box and the list.
    layout.SetRowSpan(actions, 2)

    ' "Show this window when the program starts" as a checkbox; it saves the change immediately.
    With _chkShow
      .Text = Lang.GetText("Start.ShowAtStart", "Show this window when the program starts")
      .AutoSize = True
      .Checked = _config.ShowStartWindow
      .Margin = New Padding(0, 8, 0, 0)
    End With
    ' Every check or uncheck is written to the config immediately, not on close.
    AddHandler _chkShow.CheckedChanged, Sub()
                                          _config.ShowStartWindow = _chkShow.Checked
                                          _config.Save()
                                        End Sub
    layout.Controls.Add(_chkShow, 0, 3)
    layout.SetColumnSpan(_chkShow, 2)

    Controls.Add(layout)

    ' Row context menu; the pin item's text and icon are set each time it opens.
    _miOpen.Text = Lang.GetText("Start.MenuOpen", "Open")
    _miRemove.Text = Lang.GetText("Start.MenuRemove", "Remove from list")
    _miCopy.Text = Lang.GetText("Start.MenuCopy", "Copy path")
    _miFolder.Text = Lang.GetText("Start.MenuFolder", "Open containing folder")
    ' The bold item marks the action a left-click on the row performs.
    _miOpen.Font = New Font(_menu.Font, FontStyle.Bold)
    AddHandler _miOpen.Click, Sub()
                                If _menuRow IsNot Nothing Then Pick(_menuRow.Project)
                              End Sub
    AddHandler _miPin.Click, Sub() TogglePin(_menuRow)
    AddHandler _miRemove.Click, Sub() RemoveRow(_menuRow)
    AddHandler _miCopy.Click, Sub()
                                ' If the clipboard cannot be set, the ExternalException is
                                ' swallowed and copying does nothing.
                                If _menuRow IsNot Nothing AndAlso Not String.IsNullOrEmpty(_menuRow.Project.FullPath) Then
                                  Try
                                    Clipboard.SetText(_menuRow.Project.FullPath)
                                  Catch ex As Runtime.InteropServices.ExternalException
                                  End Try
                                End If
                              End Sub
    AddHandler _miFolder.Click, Sub() OpenFolder(_menuRow)
    _menu.Items.AddRange(New ToolStripItem() {_miOpen, New ToolStripSeparator(), _miPin, _miRemove,
                                              New ToolStripSeparator(), _miCopy, _miFolder})
    ' Icon size follows the screen DPI, e.g. 16 px at 96 DPI and 24 px at 144 DPI. It must be set
    ' before the GlyphImage calls, which size their bitmaps from it.
    _menu.ImageScalingSize = New Size(CInt(16 * DpiScale), CInt(16 * DpiScale))
    ' Both pin images are kept in fields so a right-click can swap the menu's pin icon between
    ' them.
    _imgPin = GlyphImage(GlyphPin)
    _imgUnpin = GlyphImage(GlyphUnpin)
    _miOpen.Image = GlyphImage(ChrW(&HE8E5))
    _miPin.Image = _imgPin
    _miRemove.Image = GlyphImage(ChrW(&HE711))
    _miCopy.Image = GlyphImage(ChrW(&HE8C8))
    _miFolder.Image = GlyphImage(ChrW(&HE838))
  End Sub

#End Region

#Region "Icon rendering"

  ' Renders one symbol-font glyph as an icon on a transparent background, dark gray.
  Private Function GlyphImage(glyph As String) As Image
    ' No symbol font → the menu just shows no icons.
    If _pinFont Is Nothing Then Return Nothing
    ' The glyph is centred in a bitmap of exactly the menu icon size; at 24 px the em is 19.2 px.
    Dim px = _menu.ImageScalingSize
    ' The em is 0.8 × the icon height, the same for every glyph, so all menu icons
    ' keep the same visual weight.
    Dim bmp As New Bitmap(px.Width, px.Height)
    Using g = Graphics.FromImage(bmp), f As New Font(_pinFont.FontFamily, px.Height * 0.8F,
                                                     FontStyle.Regular, GraphicsUnit.Pixel),
        ink As New SolidBrush(Color.FromArgb(40, 40, 40)),
        sf As New StringFormat(StringFormat.GenericTypographic)
      g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
      sf.Alignment = StringAlignment.Center
      sf.LineAlignment = StringAlignment.Center
      g.DrawString(glyph, f, ink, New RectangleF(0, 0, px.Width, px.Height), sf)
    End Using
    Return bmp
  End Function

  Private Function SymbolFont() As Font
    ' The newer font name is tried first; returns Nothing when neither is installed, which
    ' switches DrawPin to its drawn fallback.
    For Each fam In {"Segoe Fluent Icons", "Segoe MDL2 Assets"}
      Try
        ' Sized at 1.15 times the form font, so the pin glyphs scale with the UI font.
        Dim fnt = New Font(fam, Font.SizeInPoints * 1.15F, FontStyle.Regular)
        ' GDI+ substitutes a missing font instead of throwing — only accept a true match.
        If String.Equals(fnt.Name, fam, StringComparison.OrdinalIgnoreCase) Then Return fnt
        fnt.Dispose()
      Catch ex As ArgumentException
      End Try
    Next
    Return Nothing
  End Function

#End Region

  Protected Overrides Sub OnShown(e As EventArgs)
    MyBase.OnShown(e)
    ' Focus goes to the list when it has rows, otherwise to the Open button.
    If _list.Items.Count > 0 Then
      _list.Focus()
      Return
    End If
    _btnOpen.Focus()
  End Sub

  Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
    ' Returning True consumes Escape, so no focused child handles it as well.
    If keyData = Keys.Escape Then
      Close()
      Return True
    End If
    Return MyBase.ProcessCmdKey(msg, keyData)
  End Function

  Private Sub FillList()
    ' The selected project is remembered by reference, so it stays selected after the rebuild even
    ' if it moves to another group or index.
    Dim keep As RecentProject = TryCast(_list.SelectedItem, Row)?.Project
    Dim q = _search.Text.Trim()
    ' Keeps an entry if the trimmed query is empty or occurs, ignoring case, in its file name or
    ' full path. A missing name or path counts as empty text.
    Dim matches = _config.RecentProjects.Where(
      Function(r) q.Length = 0 OrElse
                  If(r.FileName, "").IndexOf(q, StringComparison.CurrentCultureIgnoreCase) >= 0 OrElse
                  If(r.FullPath, "").IndexOf(q, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
    _list.BeginUpdate()
    _list.Items.Clear()
    Dim groups As New List(Of (String, List(Of RecentProject)))()
    ' Groups keep the order in which their names first appear. After Pinned, the date groups
    ' follow the order of RecentProjects, not a fixed Today, Yesterday, … order.
    Dim addTo = Sub(name As String, r As RecentProject)
                  Dim found = groups.FirstOrDefault(Function(x) x.Item1 = name)
                  ' Relies on group names never being Nothing, since a default tuple from
                  ' FirstOrDefault has a Nothing name. Item2 is a shared list reference, so adding
                  ' to it updates the copy held in groups.
                  If found.Item1 Is Nothing Then
                    found = (name, New List(Of RecentProject)())
                    groups.Add(found)
                  End If
                  found.Item2.Add(r)
                End Sub
    For Each r In matches.Where(Function(x) x.Pinned)
      addTo(Lang.GetText("Start.GroupPinned", "Pinned"), r)
    Next
    For Each r In matches.Where(Function(x) Not x.Pinned)
      addTo(GroupName(r.LastOpened), r)
    Next
    Dim sel = -1
    Dim anyPinned = matches.Any(Function(x) x.Pinned)
    For i = 0 To groups.Count - 1
      Dim grp = groups(i)
      ' Only the second group gets a divider, and only when the first group is Pinned. E.g. Pinned
      ' [A], Today [B, C] gives: 0 header, 1 A, 2 Today header with divider, 3 B, 4 C.
      _list.Items.Add(New Row() With {.Header = grp.Item1, .Divider = anyPinned AndAlso i = 1})
      For Each p In grp.Item2
        ' Items.Count before the Add is exactly the index the project row is about to take.
        If p Is keep Then sel = _list.Items.Count
        _list.Items.Add(New Row() With {.Project = p})
      Next
    Next
    _list.EndUpdate()
    _hot = -1
    _hotPin = False
    If sel >= 0 Then _list.SelectedIndex = sel
    ' The text tells an empty history apart from a query that matches nothing; the second message
    ' receives the query as its argument.
    _lblEmpty.Text = If(_config.RecentProjects.Count = 0,
                        Lang.GetText("Start.NoRecent", "No projects opened yet."),
                        Lang.GetText("Start.NoMatch", "No recent project matches ""{0}"".", q))
    _lblEmpty.Visible = _list.Items.Count = 0
    If _list.Items.Count = 0 Then
      _lblEmpty.BringToFront()
    Else
      _list.BringToFront()
    End If
  End Sub

  ''' <summary>
  ''' Checks run in order Today, Yesterday, this week, this month, Older, so a day that is both
  ''' yesterday and last week shows as Yesterday. A missing date and a future date outside the
  ''' current month both give Older.
  ''' </summary>
  Private Shared Function GroupName(d As Date?) As String
    If Not d.HasValue Then Return Lang.GetText("Start.GroupOlder", "Older")
    Dim opened = d.Value.Date
    Dim current = Date.Today
    If opened = current Then Return Lang.GetText("Start.GroupToday", "Today")
    If opened = current.AddDays(-1) Then Return Lang.GetText("Start.GroupYesterday", "Yesterday")
    Dim firstDay = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
    ' Days back to the culture's first day of week. E.g. on a Wednesday (3) with Monday (1) first,
    ' (7+3-1) mod 7 = 2 gives Monday; with Sunday (0) first, 3 days back gives Sunday.
    Dim weekStart = current.AddDays(-((7 + CInt(current.DayOfWeek) - CInt(firstDay)) Mod 7))
    If opened >= weekStart AndAlso opened <= current Then Return Lang.GetText("Start.GroupWeek", "This week")
    If opened.Year = current.Year AndAlso opened.Month = current.Month Then
      Return Lang.GetText("Start.GroupMonth", "This month")
    End If
    Return Lang.GetText("Start.GroupOlder", "Older")
  End Function

  Private ReadOnly Property DpiScale As Single
    Get
      Using g = CreateGraphics()
        ' Ratio to the 96-DPI baseline, e.g. 1.5 at 144 DPI. A new Graphics is created on every
        ' read.
        Return g.DpiX / 96.0F
      End Using
    End Get
  End Property

  Private ReadOnly Property DividerRoom As Integer
    Get
      ' Extra height above a header that carries a divider: 12 px at 96 DPI, 18 px at 144.
      Return CInt(12.0F * DpiScale)
    End Get
  End Property

  Private Sub OnMeasureItem(sender As Object, e As MeasureItemEventArgs)
    Dim item = TryCast(_list.Items(e.Index), Row)
    Dim h = Font.Height
    ' Headers get 1.9 font heights plus DividerRoom when divided; projects get 2.6 heights plus 6
    ' scaled px for two text lines. With Font.Height 15 at 96 DPI that is 28 (40 with divider) and
    ' 45.
    e.ItemHeight = If(item IsNot Nothing AndAlso item.Header IsNot Nothing,
                      CInt(h * 1.9) + If(item.Divider, DividerRoom, 0),
                      CInt(h * 2.6 + 6.0F * DpiScale))
  End Sub

  Private Sub OnDrawItem(sender As Object, e As DrawItemEventArgs)
    If e.Index < 0 OrElse e.Index >= _list.Items.Count Then Return
    Dim item = TryCast(_list.Items(e.Index), Row)
    If item Is Nothing Then Return
    Dim g = e.Graphics
    Dim rc = e.Bounds
    Dim selected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
    Dim pad = CInt(10.0F * DpiScale)
    If item.Header IsNot Nothing Then
      Using b As New SolidBrush(ListBack)
        g.FillRectangle(b, rc)
      End Using
      If item.Divider Then
        ' The divider line sits halfway down the extra room. The header text is then drawn in the
        ' remaining rectangle below it.
        Dim y = rc.Y + DividerRoom \ 2
        Using b As New SolidBrush(DividerColor)
          g.FillRectangle(b, rc.X + pad, y, rc.Width - 2 * pad, Math.Max(1, CInt(DpiScale)))
        End Using
        rc = New Rectangle(rc.X, rc.Y + DividerRoom, rc.Width, rc.Height - DividerRoom)
      End If
      Using bold As New Font(Font, FontStyle.Bold)
        TextRenderer.DrawText(g, item.Header, bold,
                              New Rectangle(rc.X + pad, rc.Y + CInt(4.0F * DpiScale), rc.Width - 2 * pad,
                                            rc.Height - CInt(4.0F * DpiScale)),
                              Color.FromArgb(40, 40, 40), TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
      End Using
    Else
      ' Selection wins over hover, and hover over the plain background.
      Dim back = If(selected, SelBack, If(e.Index = _hot, HotBack, ListBack))
      Using b As New SolidBrush(back)
        g.FillRectangle(b, rc)
      End Using
      Dim p = item.Project
      Dim exists = ProjectExists(p)
      ' Left padding, then 8 + 20 + 8 scaled px of blank margin before the text: 46 px at 96 DPI.
      Dim textX = rc.X + pad + CInt(8.0F * DpiScale) + CInt(20.0F * DpiScale) + CInt(8.0F * DpiScale)
      Dim pin = PinRect(rc)
      ' Unpinned rows show the pin only while hovered. The darker rounded box appears only when
      ' the cursor is on the pin itself.
      If p.Pinned OrElse e.Index = _hot Then
        If e.Index = _hot AndAlso _hotPin Then
          Dim oldMode = g.SmoothingMode
          g.SmoothingMode = SmoothingMode.AntiAlias
          Using b As New SolidBrush(Color.FromArgb(45, 0, 0, 0)), shape = RoundedBox(pin, 4.0F * DpiScale)
            g.FillPath(b, shape)
          End Using
          g.SmoothingMode = oldMode
        End If
        DrawPin(g, pin, p.Pinned)
      End If
      Dim stamp = If(p.LastOpened.HasValue, p.LastOpened.Value.ToString("g", CultureInfo.CurrentCulture), "")
      ' Width is measured from a fixed sample string rather than the actual stamp, so the stamp
      ' column lines up across all rows.
      Dim stampW = TextRenderer.MeasureText(g, "00/00/0000 00:00 PM", Font).Width
      Dim stampRc = New Rectangle(pin.Left - CInt(8.0F * DpiScale) - stampW, rc.Y, stampW, rc.Height)
      TextRenderer.DrawText(g, stamp, Font, stampRc, Color.FromArgb(40, 40, 40),
                            TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
      ' Name and folder share the width left of the stamp column, never narrower than 20 px.
      Dim textW = Math.Max(20, stampRc.Left - textX - pad)
      Dim half = rc.Height \ 2
      ' The file name fills the upper half, bottom-aligned, and the folder the lower half. Missing
      ' entries use red for both.
      TextRenderer.DrawText(g, p.FileName, Font,
                            New Rectangle(textX, rc.Y + CInt(3.0F * DpiScale), textW, half - CInt(1.0F * DpiScale)),
                            If(exists, Color.Black, MissingColor),
                            TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.Bottom)
      Dim folder = FolderOf(p)
      If Not exists Then folder = folder & "  " & Lang.GetText("Start.NotFound", "(not found)")
      TextRenderer.DrawText(g, folder, Font,
                            New Rectangle(textX, rc.Y + half + CInt(1.0F * DpiScale), textW, half - CInt(3.0F * DpiScale)),
                            If(exists, PathColor, MissingColor),
                            TextFormatFlags.PathEllipsis Or TextFormatFlags.NoPrefix)
      ' The focus border is drawn only when the row is both focused and selected.
      If (e.State And DrawItemState.Focus) = DrawItemState.Focus Then
        If selected Then
          Using border As New Pen(Color.FromArgb(120, 140, 170))
            g.DrawRectangle(border, rc.X, rc.Y, rc.Width - 1, rc.Height - 1)
          End Using
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Checks the file system on every paint of a row; an empty path or any exception counts as
  ''' missing.
  ''' </summary>
  Private Shared Function ProjectExists(r As RecentProject) As Boolean
    If String.IsNullOrEmpty(r.FullPath) Then Return False
    Try
      Return File.Exists(r.FullPath) OrElse Directory.Exists(r.FullPath)
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Trailing separators are trimmed so a directory path gives its parent, e.g. a path ending
  ''' "\a\b\" gives the one ending "\a". A root with no parent, or a path that throws, falls back to
  ''' the full path.
  ''' </summary>
  Private Shared Function FolderOf(r As RecentProject) As String
    If String.IsNullOrEmpty(r.FullPath) Then Return ""
    Try
      Return If(Path.GetDirectoryName(r.FullPath.TrimEnd("\"c, "/"c)), r.FullPath)
    Catch ex As Exception
      Return r.FullPath
    End Try
  End Function

  Private Shared Function RoundedBox(rc As Rectangle, r As Single) As GraphicsPath
    Dim shape As New GraphicsPath()
    ' Corner diameter is clamped to the smaller side, so a tiny box cannot get overlapping arcs. A
    ' 24 px box with r = 4 gives d = 8.
    Dim d = Math.Min(2.0F * r, CSng(Math.Min(rc.Width, rc.Height)))
    shape.AddArc(CSng(rc.X), CSng(rc.Y), d, d, 180.0F, 90.0F)
    ' The 1 px inset on the right and bottom keeps the path inside the rectangle's drawn pixels.
    shape.AddArc(rc.Right - d - 1.0F, CSng(rc.Y), d, d, 270.0F, 90.0F)
    shape.AddArc(rc.Right - d - 1.0F, rc.Bottom - d - 1.0F, d, d, 0.0F, 90.0F)
    shape.AddArc(CSng(rc.X), rc.Bottom - d - 1.0F, d, d, 90.0F, 90.0F)
    shape.CloseFigure()
    Return shape
  End Function

  ''' <summary>
  ''' A 24-scaled-px square, 10 scaled px from the row's right edge and vertically centred. Drawing
  ''' and both mouse handlers use it, so its hit area always matches the painted pin.
  ''' </summary>
  Private Function PinRect(rowBounds As Rectangle) As Rectangle
    Dim side = CInt(24.0F * DpiScale)
    Return New Rectangle(rowBounds.Right - CInt(10.0F * DpiScale) - side,
                         rowBounds.Y + (rowBounds.Height - side) \ 2, side, side)
  End Function

  Private Sub DrawPin(g As Graphics, r As Rectangle, filled As Boolean)
    Dim ink = Color.FromArgb(40, 40, 40)
    If _pinFont IsNot Nothing Then
      TextRenderer.DrawText(g, If(filled, GlyphPinned, GlyphPin), _pinFont, r, ink,
                            TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or
                            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
      Return
    End If
    ' No symbol font: draw a simple pushpin, tilted 45 degrees.
    Dim state = g.Save()
    g.SmoothingMode = SmoothingMode.AntiAlias
    g.TranslateTransform(r.X + r.Width / 2.0F, r.Y + r.Height / 2.0F)
    ' The pin is designed on a 24-unit grid centred at the origin, then scaled to the rectangle
    ' and rotated.
    g.ScaleTransform(r.Width / 24.0F, r.Height / 24.0F)
    g.RotateTransform(45.0F)
    Using stroke As New Pen(ink, 1.5F), fill As New SolidBrush(ink)
      Dim head As New RectangleF(-3.5F, -9.0F, 7.0F, 8.0F)
      If filled Then
        g.FillRectangle(fill, head)
      Else
        g.DrawRectangle(stroke, head.X, head.Y, head.Width, head.Height)
      End If
      g.DrawLine(stroke, -6, -1, 6, -1)
      g.DrawLine(stroke, 0, -1, 0, 8)
    End Using
    ' Restoring undoes the transforms and smoothing mode, so later drawing on the same Graphics is
    ' unaffected.
    g.Restore(state)
  End Sub

  Private Function RowAt(pt As Point) As Integer
    Dim i = _list.IndexFromPoint(pt)
    ' The rectangle check ensures a point in the empty area below the last row counts as no row.
    If i < 0 OrElse i >= _list.Items.Count OrElse Not _list.GetItemRectangle(i).Contains(pt) Then Return -1
    Return i
  End Function

  Private Sub SetHot(i As Integer, Optional onPin As Boolean = False)
    If i <> _hot OrElse onPin <> _hotPin Then
      ' The tooltip changes only when the cursor moves onto or off a pin, and then names the
      ' action for that row's current pin state.
      If onPin <> _hotPin Then
        _tip.SetToolTip(_list, If(onPin AndAlso i >= 0,
                                  If(DirectCast(_list.Items(i), Row).Project.Pinned,
                                     Lang.GetText("Start.MenuUnpin", "Unpin this item"),
                                     Lang.GetText("Start.MenuPin", "Pin this item")),
                                  Nothing))
      End If
      _hotPin = onPin
      Dim old = _hot
      _hot = i
      ' The old index is range-checked because the list may have shrunk since it was set. Only the
      ' two affected rows are repainted.
      If old >= 0 AndAlso old < _list.Items.Count Then _list.Invalidate(_list.GetItemRectangle(old))
      If i >= 0 Then _list.Invalidate(_list.GetItemRectangle(i))
    End If
  End Sub

  Private Sub OnListMouseMove(sender As Object, e As MouseEventArgs)
    Dim i = RowAt(e.Location)
    ' Header rows never become hot and keep the default cursor.
    Dim onRow = i >= 0 AndAlso TryCast(_list.Items(i), Row)?.Project IsNot Nothing
    Dim onPin = onRow AndAlso PinRect(_list.GetItemRectangle(i)).Contains(e.Location)
    SetHot(If(onRow, i, -1), onPin)
    _list.Cursor = If(onRow, Cursors.Hand, Cursors.Default)
  End Sub

  Private Sub OnListMouseUp(sender As Object, e As MouseEventArgs)
    Dim i = RowAt(e.Location)
    Dim item = If(i >= 0, TryCast(_list.Items(i), Row), Nothing)
    If item Is Nothing OrElse item.Project Is Nothing Then Return
    If e.Button = MouseButtons.Left Then
      ' A left click on the pin toggles it instead of opening the project.
      If PinRect(_list.GetItemRectangle(i)).Contains(e.Location) Then
        TogglePin(item)
        Return
      End If
      Pick(item.Project)
    ElseIf e.Button = MouseButtons.Right Then
      ' A right click selects the row and fills in the menu for that project. Open and Open
      ' containing folder are disabled when the path no longer exists; Copy path needs only a
      ' non-empty path.
      _list.SelectedIndex = i
      _menuRow = item
      _miPin.Text = If(item.Project.Pinned,
                       Lang.GetText("Start.MenuUnpin", "Unpin this item"),
                       Lang.GetText("Start.MenuPin", "Pin this item"))
      _miPin.Image = If(item.Project.Pinned, _imgUnpin, _imgPin)
      Dim exists = ProjectExists(item.Project)
      _miOpen.Enabled = exists
      _miFolder.Enabled = exists
      _miCopy.Enabled = Not String.IsNullOrEmpty(item.Project.FullPath)
      _menu.Show(_list, e.Location)
    End If
  End Sub

  Private Sub OnListKeyDown(sender As Object, e As KeyEventArgs)
    Dim item = TryCast(_list.SelectedItem, Row)
    Select Case e.KeyCode
      Case Keys.Enter
        If item IsNot Nothing AndAlso item.Project IsNot Nothing Then Pick(item.Project)
        e.Handled = True
      Case Keys.Delete
        If item IsNot Nothing AndAlso item.Project IsNot Nothing Then RemoveRow(item)
        e.Handled = True
      ' Moves past header rows in the pressed direction. If no project row lies beyond, the
      ' selection stays put.
      Case Keys.Up, Keys.Down
        ' Skip group headers.
        Dim stepBy = If(e.KeyCode = Keys.Down, 1, -1)
        Dim i = _list.SelectedIndex + stepBy
        While i >= 0 AndAlso i < _list.Items.Count AndAlso TryCast(_list.Items(i), Row)?.Project Is Nothing
          i += stepBy
        End While
        If i >= 0 AndAlso i < _list.Items.Count Then _list.SelectedIndex = i
        e.Handled = True
      Case Else
        ' Typing a letter or digit moves to the search box.
        If Not e.Control AndAlso Not e.Alt Then
          If (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z) OrElse
             (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) Then
            _search.Focus()
          End If
        End If
    End Select
  End Sub

  ' The character of a key that moved focus to the search box still arrives at the list; pass it on.
  Private Sub OnListKeyPress(sender As Object, e As KeyPressEventArgs)
    ' The search box is focused only if OnListKeyDown just moved focus there, so only that
    ' keystroke's character is appended.
    If _search.Focused AndAlso Not Char.IsControl(e.KeyChar) Then
      _search.AppendText(e.KeyChar.ToString())
      e.Handled = True
    End If
  End Sub

  Private Sub OnSearchKeyDown(sender As Object, e As KeyEventArgs)
    ' Down moves into the list at the first project row; Enter opens that row directly. Both do
    ' nothing when the filter left no projects.
    If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Enter Then
      ' DefaultIfEmpty gives -1, not 0, when there is no project row.
      Dim first = Enumerable.Range(0, _list.Items.Count).Where(
        Function(i) TryCast(_list.Items(i), Row)?.Project IsNot Nothing).DefaultIfEmpty(-1).First()
      If first >= 0 Then
        If e.KeyCode = Keys.Enter Then
          Pick(DirectCast(_list.Items(first), Row).Project)
        Else
          _list.SelectedIndex = first
          _list.Focus()
        End If
      End If
      e.Handled = True
      ' Suppressing the key press stops the character reaching the text box and stops the beep on
      ' Enter.
      e.SuppressKeyPress = True
    End If
  End Sub

  Private Sub Pick(r As RecentProject)
    ' A Nothing project is ignored and the window stays open.
    If r IsNot Nothing Then
      Chosen = r
      DialogResult = DialogResult.OK
      Close()
    End If
  End Sub

  Private Sub TogglePin(item As Row)
    If item IsNot Nothing AndAlso item.Project IsNot Nothing Then
      ' Changes the shared RecentProject in place and saves it. After the rebuild the entry moves
      ' between the Pinned group and its date group, and stays selected if it was.
      item.Project.Pinned = Not item.Project.Pinned
      _config.Save()
      FillList()
    End If
  End Sub

  Private Sub RemoveRow(item As Row)
    If item Is Nothing OrElse item.Project Is Nothing Then Return
    ' The index is read before the rebuild, which replaces every Row and shifts positions.
    Dim index = _list.Items.IndexOf(item)
    _config.RemoveRecent(item.Project)
    _config.Save()
    FillList()
    ' Select the nearest project row at or above the removed one.
    Dim count = _list.Items.Count
    ' Starts at the old index capped to the new count and walks upward. E.g. removing item 4 of 5
    ' leaves 4 items, so the search starts at 3. With an empty list the loop runs from -1 to 0 and
    ' does nothing.
    For i = Math.Min(Math.Max(0, index), count - 1) To 0 Step -1
      If TryCast(_list.Items(i), Row)?.Project IsNot Nothing Then
        _list.SelectedIndex = i
        Return
      End If
    Next
  End Sub

  Private Shared Sub OpenFolder(item As Row)
    If item Is Nothing OrElse item.Project Is Nothing OrElse String.IsNullOrEmpty(item.Project.FullPath) Then Return
    Try
      ' A file is shown selected in its folder and a directory is opened itself. A path that
      ' exists as neither does nothing, and any failure is logged rather than shown.
      If File.Exists(item.Project.FullPath) Then
        Process.Start("explorer.exe", "/select,""" & item.Project.FullPath & """")
      ElseIf Directory.Exists(item.Project.FullPath) Then
        Process.Start("explorer.exe", """" & item.Project.FullPath & """")
      End If
    Catch ex As Exception
      AppLog.WriteError("Start window: open folder", ex)
    End Try
  End Sub

End Class
End Namespace
