Namespace UI
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        _menu = New MenuStrip()
        _miFile = New ToolStripMenuItem()
        _miOpen = New ToolStripMenuItem()
        _miClose = New ToolStripMenuItem()
        _miRecent = New ToolStripMenuItem()
        _sepFile1 = New ToolStripSeparator()
        _miPrint = New ToolStripMenuItem()
        _miPrintPreview = New ToolStripMenuItem()
        _sepFile2 = New ToolStripSeparator()
        _miExportPng = New ToolStripMenuItem()
        _miExportJpg = New ToolStripMenuItem()
        _miExportTif = New ToolStripMenuItem()
        _miExportDxf = New ToolStripMenuItem()
        _sepFile3 = New ToolStripSeparator()
        _miExit = New ToolStripMenuItem()
        _miView = New ToolStripMenuItem()
        _miZoomFit = New ToolStripMenuItem()
        _miBack = New ToolStripMenuItem()
        _miForward = New ToolStripMenuItem()
        _sepView1 = New ToolStripSeparator()
        _miSymbolPanel = New ToolStripMenuItem()
        _miLanguage = New ToolStripMenuItem()
        _miLangNl = New ToolStripMenuItem()
        _miLangEn = New ToolStripMenuItem()
        _miLangDe = New ToolStripMenuItem()
        _miLangFr = New ToolStripMenuItem()
        _miProgLng = New ToolStripMenuItem()
        _miProgLangEng = New ToolStripMenuItem()
        DEBUGmenu = New ToolStripMenuItem()
        _miDebugProperties = New ToolStripMenuItem()
        _miDebugDevices = New ToolStripMenuItem()
        _miDebugArticles = New ToolStripMenuItem()
        _miDebugDatabase = New ToolStripMenuItem()
        _miDebugForms = New ToolStripMenuItem()
        _sepDebug2 = New ToolStripSeparator()
        _miDebugLangKeys = New ToolStripMenuItem()
        _miPlaceholders = New ToolStripMenuItem()
        _miLayerColors = New ToolStripMenuItem()
        _miConnections = New ToolStripMenuItem()
        HelpToolStripMenuItem = New ToolStripMenuItem()
        MnuHelpUpdates = New ToolStripMenuItem()
        MnuHelpHistory = New ToolStripMenuItem()
        MnuHelpLog = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        MnuHelpAbout = New ToolStripMenuItem()
        _status = New StatusStrip()
        _lblStatus = New ToolStripStatusLabel()
        _lblPos = New ToolStripStatusLabel()
        _split = New SplitContainer()
        _navTabs = New TabControl()
        _tpPages = New TabPage()
        _tvPages = New TreeView()
        _tlpPageFilter = New TableLayoutPanel()
        _lblFilterFunction = New Label()
        _cbFilterFunction = New ComboBox()
        _lblFilterLocation = New Label()
        _cbFilterLocation = New ComboBox()
        _lblFilterDocument = New Label()
        _cbFilterDocument = New ComboBox()
        _tpLayout = New TabPage()
        _lblLayout = New Label()
        _rightSplit = New SplitContainer()
        _loading = New LoadingPanel()
        _canvasSplit = New SplitContainer()
        _canvas = New PageCanvas()
        _symbolPanel = New SymbolPanel()
        _bottomTabs = New TabControl()
        _tpProps = New TabPage()
        _lvProps = New ListView()
        _chPropName = New ColumnHeader()
        _chPropIndex = New ColumnHeader()
        _chPropValue = New ColumnHeader()
        _chPropType = New ColumnHeader()
        _tpDevices = New TabPage()
        _lvDevices = New ListView()
        _chDevDevice = New ColumnHeader()
        _chDevStructure = New ColumnHeader()
        _chDevPages = New ColumnHeader()
        _chDevPartNumbers = New ColumnHeader()
        _chDevArticle = New ColumnHeader()
        _chDevTechnical = New ColumnHeader()
        _chDevFunction = New ColumnHeader()
        _tpArticles = New TabPage()
        _lvArticles = New ListView()
        _chArticle = New ColumnHeader()
        _tpDatabase = New TabPage()
        _dbSplit = New SplitContainer()
        _lvRecords = New ListView()
        _chRecObject = New ColumnHeader()
        _chRecCompressed = New ColumnHeader()
        _chRecProperties = New ColumnHeader()
        _chRecSummary = New ColumnHeader()
        _chRecError = New ColumnHeader()
        _cbTables = New ComboBox()
        _lvRecordProps = New ListView()
        _chRpProperty = New ColumnHeader()
        _chRpHex = New ColumnHeader()
        _chRpType = New ColumnHeader()
        _chRpIndex = New ColumnHeader()
        _chRpWhere = New ColumnHeader()
        _chRpValue = New ColumnHeader()
        _tpForms = New TabPage()
        _formsPanel = New FormsPanel()
        NotifyIcon1 = New NotifyIcon(components)
        _menu.SuspendLayout()
        _status.SuspendLayout()
        CType(_split, ComponentModel.ISupportInitialize).BeginInit()
        _split.Panel1.SuspendLayout()
        _split.Panel2.SuspendLayout()
        _split.SuspendLayout()
        _navTabs.SuspendLayout()
        _tpPages.SuspendLayout()
        _tlpPageFilter.SuspendLayout()
        _tpLayout.SuspendLayout()
        CType(_rightSplit, ComponentModel.ISupportInitialize).BeginInit()
        _rightSplit.Panel1.SuspendLayout()
        _rightSplit.Panel2.SuspendLayout()
        _rightSplit.SuspendLayout()
        CType(_canvasSplit, ComponentModel.ISupportInitialize).BeginInit()
        _canvasSplit.Panel1.SuspendLayout()
        _canvasSplit.Panel2.SuspendLayout()
        _canvasSplit.SuspendLayout()
        _bottomTabs.SuspendLayout()
        _tpProps.SuspendLayout()
        _tpDevices.SuspendLayout()
        _tpArticles.SuspendLayout()
        _tpDatabase.SuspendLayout()
        CType(_dbSplit, ComponentModel.ISupportInitialize).BeginInit()
        _dbSplit.Panel1.SuspendLayout()
        _dbSplit.Panel2.SuspendLayout()
        _dbSplit.SuspendLayout()
        _tpForms.SuspendLayout()
        SuspendLayout()
        ' 
        ' _menu
        ' 
        _menu.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _menu.ImageScalingSize = New Size(20, 20)
        _menu.Items.AddRange(New ToolStripItem() {_miFile, _miView, DEBUGmenu, HelpToolStripMenuItem})
        _menu.Location = New Point(0, 0)
        _menu.Name = "_menu"
        _menu.Padding = New Padding(7, 3, 0, 3)
        _menu.Size = New Size(1582, 30)
        _menu.TabIndex = 0
        ' 
        ' _miFile
        ' 
        _miFile.DropDownItems.AddRange(New ToolStripItem() {_miOpen, _miRecent, _miClose, _sepFile1, _miPrint, _miPrintPreview, _sepFile2, _miExportPng, _miExportJpg, _miExportTif, _miExportDxf, _sepFile3, _miExit})
        _miFile.Name = "_miFile"
        _miFile.Size = New Size(46, 24)
        _miFile.Text = "&File"
        ' 
        ' _miOpen
        ' 
        _miOpen.Name = "_miOpen"
        _miOpen.ShortcutKeys = Keys.Control Or Keys.O
        _miOpen.Size = New Size(354, 26)
        _miOpen.Text = "&Open project (.zw1, .elk, .edb)..."
        ' 
        ' _miClose
        ' 
        _miClose.Name = "_miClose"
        _miClose.Size = New Size(354, 26)
        _miClose.Text = "&Close project"
        ' 
        ' _miRecent
        ' 
        _miRecent.Name = "_miRecent"
        _miRecent.Size = New Size(354, 26)
        _miRecent.Text = "&Recent projects"
        ' 
        ' _sepFile1
        ' 
        _sepFile1.Name = "_sepFile1"
        _sepFile1.Size = New Size(351, 6)
        ' 
        ' _miPrint
        ' 
        _miPrint.Name = "_miPrint"
        _miPrint.ShortcutKeys = Keys.Control Or Keys.P
        _miPrint.Size = New Size(354, 26)
        _miPrint.Text = "&Print selected pages..."
        ' 
        ' _miPrintPreview
        ' 
        _miPrintPreview.Name = "_miPrintPreview"
        _miPrintPreview.Size = New Size(354, 26)
        _miPrintPreview.Text = "Print pre&view..."
        ' 
        ' _sepFile2
        ' 
        _sepFile2.Name = "_sepFile2"
        _sepFile2.Size = New Size(351, 6)
        ' 
        ' _miExportPng
        ' 
        _miExportPng.Name = "_miExportPng"
        _miExportPng.Size = New Size(354, 26)
        _miExportPng.Text = "Export selected pages to &image (PNG)..."
        ' 
        ' _miExportJpg
        ' 
        _miExportJpg.Name = "_miExportJpg"
        _miExportJpg.Size = New Size(354, 26)
        _miExportJpg.Text = "Export selected pages to image (&JPG)..."
        ' 
        ' _miExportTif
        ' 
        _miExportTif.Name = "_miExportTif"
        _miExportTif.Size = New Size(354, 26)
        _miExportTif.Text = "Export selected pages to image (&TIF)..."
        ' 
        ' _miExportDxf
        ' 
        _miExportDxf.Name = "_miExportDxf"
        _miExportDxf.Size = New Size(354, 26)
        _miExportDxf.Text = "Export selected pages to &DXF..."
        ' 
        ' _sepFile3
        ' 
        _sepFile3.Name = "_sepFile3"
        _sepFile3.Size = New Size(351, 6)
        ' 
        ' _miExit
        ' 
        _miExit.Name = "_miExit"
        _miExit.Size = New Size(354, 26)
        _miExit.Text = "E&xit"
        ' 
        ' _miView
        ' 
        _miView.DropDownItems.AddRange(New ToolStripItem() {_miZoomFit, _miBack, _miForward, _sepView1, _miSymbolPanel, _miLanguage, _miProgLng})
        _miView.Name = "_miView"
        _miView.Size = New Size(55, 24)
        _miView.Text = "&View"
        ' 
        ' _miZoomFit
        ' 
        _miZoomFit.Name = "_miZoomFit"
        _miZoomFit.ShortcutKeys = Keys.F5
        _miZoomFit.Size = New Size(219, 26)
        _miZoomFit.Text = "Zoom &fit"
        ' 
        ' _miBack
        ' 
        _miBack.Enabled = False
        _miBack.Name = "_miBack"
        _miBack.ShortcutKeys = Keys.Alt Or Keys.Left
        _miBack.Size = New Size(219, 26)
        _miBack.Text = "&Back"
        ' 
        ' _miForward
        ' 
        _miForward.Enabled = False
        _miForward.Name = "_miForward"
        _miForward.ShortcutKeys = Keys.Alt Or Keys.Right
        _miForward.Size = New Size(219, 26)
        _miForward.Text = "F&orward"
        ' 
        ' _sepView1
        ' 
        _sepView1.Name = "_sepView1"
        _sepView1.Size = New Size(216, 6)
        ' 
        ' _miSymbolPanel
        ' 
        _miSymbolPanel.Checked = True
        _miSymbolPanel.CheckOnClick = True
        _miSymbolPanel.CheckState = CheckState.Checked
        _miSymbolPanel.Name = "_miSymbolPanel"
        _miSymbolPanel.ShortcutKeys = Keys.F4
        _miSymbolPanel.Size = New Size(219, 26)
        _miSymbolPanel.Text = "Symbol panel"
        ' 
        ' _miLanguage
        ' 
        _miLanguage.DropDownItems.AddRange(New ToolStripItem() {_miLangNl, _miLangEn, _miLangDe, _miLangFr})
        _miLanguage.Name = "_miLanguage"
        _miLanguage.Size = New Size(219, 26)
        _miLanguage.Text = "Project language"
        ' 
        ' _miLangNl
        ' 
        _miLangNl.Checked = True
        _miLangNl.CheckState = CheckState.Checked
        _miLangNl.Name = "_miLangNl"
        _miLangNl.Size = New Size(218, 26)
        _miLangNl.Tag = "nl_NL"
        _miLangNl.Text = "Nederlands (nl_NL)"
        ' 
        ' _miLangEn
        ' 
        _miLangEn.Name = "_miLangEn"
        _miLangEn.Size = New Size(218, 26)
        _miLangEn.Tag = "en_US"
        _miLangEn.Text = "English (en_US)"
        ' 
        ' _miLangDe
        ' 
        _miLangDe.Name = "_miLangDe"
        _miLangDe.Size = New Size(218, 26)
        _miLangDe.Tag = "de_DE"
        _miLangDe.Text = "Deutsch (de_DE)"
        ' 
        ' _miLangFr
        ' 
        _miLangFr.Name = "_miLangFr"
        _miLangFr.Size = New Size(218, 26)
        _miLangFr.Tag = "fr_FR"
        _miLangFr.Text = "Français (fr_FR)"
        ' 
        ' _miProgLng
        ' 
        _miProgLng.DropDownItems.AddRange(New ToolStripItem() {_miProgLangEng})
        _miProgLng.Name = "_miProgLng"
        _miProgLng.Size = New Size(219, 26)
        _miProgLng.Text = "Program language"
        ' 
        ' _miProgLangEng
        ' 
        _miProgLangEng.Checked = True
        _miProgLangEng.CheckState = CheckState.Checked
        _miProgLangEng.Name = "_miProgLangEng"
        _miProgLangEng.Size = New Size(139, 26)
        _miProgLangEng.Text = "English"
        ' 
        ' DEBUGmenu
        ' 
        DEBUGmenu.DropDownItems.AddRange(New ToolStripItem() {_miDebugProperties, _miDebugDevices, _miDebugArticles, _miDebugDatabase, _miDebugForms, _sepDebug2, _miPlaceholders, _miLayerColors, _miConnections, _miDebugLangKeys})
        DEBUGmenu.Name = "DEBUGmenu"
        DEBUGmenu.Size = New Size(71, 24)
        DEBUGmenu.Text = "&DEBUG"
        DEBUGmenu.Visible = False
        ' 
        ' _miDebugProperties
        ' 
        _miDebugProperties.CheckOnClick = True
        _miDebugProperties.Name = "_miDebugProperties"
        _miDebugProperties.Size = New Size(280, 26)
        _miDebugProperties.Text = "Properties tab"
        ' 
        ' _miDebugDevices
        ' 
        _miDebugDevices.CheckOnClick = True
        _miDebugDevices.Name = "_miDebugDevices"
        _miDebugDevices.Size = New Size(280, 26)
        _miDebugDevices.Text = "Devices tab"
        ' 
        ' _miDebugArticles
        ' 
        _miDebugArticles.CheckOnClick = True
        _miDebugArticles.Name = "_miDebugArticles"
        _miDebugArticles.Size = New Size(280, 26)
        _miDebugArticles.Text = "Articles tab"
        ' 
        ' _miDebugDatabase
        ' 
        _miDebugDatabase.CheckOnClick = True
        _miDebugDatabase.Name = "_miDebugDatabase"
        _miDebugDatabase.Size = New Size(280, 26)
        _miDebugDatabase.Text = "Database tab"
        ' 
        ' _miDebugForms
        ' 
        _miDebugForms.CheckOnClick = True
        _miDebugForms.Name = "_miDebugForms"
        _miDebugForms.Size = New Size(280, 26)
        _miDebugForms.Text = "Forms tab"
        ' 
        ' _sepDebug2
        ' 
        _sepDebug2.Name = "_sepDebug2"
        _sepDebug2.Size = New Size(277, 6)
        ' 
        ' _miDebugLangKeys
        ' 
        _miDebugLangKeys.Name = "_miDebugLangKeys"
        _miDebugLangKeys.Size = New Size(280, 26)
        _miDebugLangKeys.Text = "Write language keys (Languages\en.json)"
        ' 
        ' _miPlaceholders
        ' 
        _miPlaceholders.Checked = True
        _miPlaceholders.CheckOnClick = True
        _miPlaceholders.CheckState = CheckState.Checked
        _miPlaceholders.Name = "_miPlaceholders"
        _miPlaceholders.Size = New Size(280, 26)
        _miPlaceholders.Text = "Show placeholders on forms"
        ' 
        ' _miLayerColors
        ' 
        _miLayerColors.Checked = True
        _miLayerColors.CheckOnClick = True
        _miLayerColors.CheckState = CheckState.Checked
        _miLayerColors.Name = "_miLayerColors"
        _miLayerColors.Size = New Size(280, 26)
        _miLayerColors.Text = "Use layer colors"
        ' 
        ' _miConnections
        ' 
        _miConnections.Checked = True
        _miConnections.CheckOnClick = True
        _miConnections.CheckState = CheckState.Checked
        _miConnections.Name = "_miConnections"
        _miConnections.Size = New Size(280, 26)
        _miConnections.Text = "Show connections"
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {MnuHelpUpdates, MnuHelpHistory, MnuHelpLog, ToolStripMenuItem1, MnuHelpAbout})
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New Size(55, 24)
        HelpToolStripMenuItem.Text = "&Help"
        ' 
        ' MnuHelpUpdates
        ' 
        MnuHelpUpdates.Name = "MnuHelpUpdates"
        MnuHelpUpdates.Size = New Size(211, 26)
        MnuHelpUpdates.Text = "&Check for updates"
        ' 
        ' MnuHelpHistory
        ' 
        MnuHelpHistory.Name = "MnuHelpHistory"
        MnuHelpHistory.Size = New Size(211, 26)
        MnuHelpHistory.Text = "&History"
        ' 
        ' MnuHelpLog
        ' 
        MnuHelpLog.Name = "MnuHelpLog"
        MnuHelpLog.Size = New Size(211, 26)
        MnuHelpLog.Text = "&Log files"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(208, 6)
        ' 
        ' MnuHelpAbout
        ' 
        MnuHelpAbout.Name = "MnuHelpAbout"
        MnuHelpAbout.Size = New Size(211, 26)
        MnuHelpAbout.Text = "&About"
        ' 
        ' _status
        ' 
        _status.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _status.ImageScalingSize = New Size(20, 20)
        _status.Items.AddRange(New ToolStripItem() {_lblStatus, _lblPos})
        _status.Location = New Point(0, 1122)
        _status.Name = "_status"
        _status.Padding = New Padding(1, 0, 16, 0)
        _status.Size = New Size(1582, 26)
        _status.TabIndex = 2
        ' 
        ' _lblStatus
        ' 
        _lblStatus.Name = "_lblStatus"
        _lblStatus.Size = New Size(1405, 20)
        _lblStatus.Spring = True
        _lblStatus.Text = "Ready"
        _lblStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' _lblPos
        ' 
        _lblPos.AutoSize = False
        _lblPos.Name = "_lblPos"
        _lblPos.Size = New Size(160, 20)
        ' 
        ' _split
        ' 
        _split.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _split.Dock = DockStyle.Fill
        _split.Location = New Point(0, 30)
        _split.Margin = New Padding(3, 4, 3, 4)
        _split.Name = "_split"
        ' 
        ' _split.Panel1
        ' 
        _split.Panel1.Controls.Add(_navTabs)
        ' 
        ' _split.Panel2
        ' 
        _split.Panel2.Controls.Add(_rightSplit)
        _split.Size = New Size(1582, 1092)
        _split.SplitterDistance = 457
        _split.SplitterWidth = 5
        _split.TabIndex = 1
        ' 
        ' _navTabs
        ' 
        _navTabs.Controls.Add(_tpPages)
        _navTabs.Controls.Add(_tpLayout)
        _navTabs.Dock = DockStyle.Fill
        _navTabs.Location = New Point(0, 0)
        _navTabs.Margin = New Padding(3, 4, 3, 4)
        _navTabs.Name = "_navTabs"
        _navTabs.SelectedIndex = 0
        _navTabs.Size = New Size(457, 1092)
        _navTabs.TabIndex = 0
        ' 
        ' _tpPages
        ' 
        _tpPages.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpPages.Controls.Add(_tvPages)
        _tpPages.Controls.Add(_tlpPageFilter)
        _tpPages.Location = New Point(4, 29)
        _tpPages.Margin = New Padding(3, 4, 3, 4)
        _tpPages.Name = "_tpPages"
        _tpPages.Size = New Size(449, 1059)
        _tpPages.TabIndex = 0
        _tpPages.Text = "Pages"
        ' 
        ' _tvPages
        ' 
        _tvPages.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _tvPages.CheckBoxes = True
        _tvPages.Dock = DockStyle.Fill
        _tvPages.ForeColor = Color.Black
        _tvPages.HideSelection = False
        _tvPages.Location = New Point(0, 99)
        _tvPages.Margin = New Padding(3, 4, 3, 4)
        _tvPages.Name = "_tvPages"
        _tvPages.ShowNodeToolTips = True
        _tvPages.Size = New Size(449, 960)
        _tvPages.TabIndex = 1
        ' 
        ' _tlpPageFilter
        ' 
        _tlpPageFilter.AutoSize = True
        _tlpPageFilter.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _tlpPageFilter.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tlpPageFilter.ColumnCount = 2
        _tlpPageFilter.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        _tlpPageFilter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        _tlpPageFilter.Controls.Add(_lblFilterFunction, 0, 0)
        _tlpPageFilter.Controls.Add(_cbFilterFunction, 1, 0)
        _tlpPageFilter.Controls.Add(_lblFilterLocation, 0, 1)
        _tlpPageFilter.Controls.Add(_cbFilterLocation, 1, 1)
        _tlpPageFilter.Controls.Add(_lblFilterDocument, 0, 2)
        _tlpPageFilter.Controls.Add(_cbFilterDocument, 1, 2)
        _tlpPageFilter.Dock = DockStyle.Top
        _tlpPageFilter.Location = New Point(0, 0)
        _tlpPageFilter.Name = "_tlpPageFilter"
        _tlpPageFilter.Padding = New Padding(2)
        _tlpPageFilter.RowCount = 3
        _tlpPageFilter.RowStyles.Add(New RowStyle())
        _tlpPageFilter.RowStyles.Add(New RowStyle())
        _tlpPageFilter.RowStyles.Add(New RowStyle())
        _tlpPageFilter.Size = New Size(449, 99)
        _tlpPageFilter.TabIndex = 0
        ' 
        ' _lblFilterFunction
        ' 
        _lblFilterFunction.Anchor = AnchorStyles.Left
        _lblFilterFunction.AutoSize = True
        _lblFilterFunction.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lblFilterFunction.Name = "_lblFilterFunction"
        _lblFilterFunction.TabIndex = 0
        _lblFilterFunction.Text = "="
        ' 
        ' _cbFilterFunction
        ' 
        _cbFilterFunction.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _cbFilterFunction.Dock = DockStyle.Fill
        _cbFilterFunction.DropDownStyle = ComboBoxStyle.DropDownList
        _cbFilterFunction.FlatStyle = FlatStyle.Flat
        _cbFilterFunction.Name = "_cbFilterFunction"
        _cbFilterFunction.TabIndex = 1
        ' 
        ' _lblFilterLocation
        ' 
        _lblFilterLocation.Anchor = AnchorStyles.Left
        _lblFilterLocation.AutoSize = True
        _lblFilterLocation.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lblFilterLocation.Name = "_lblFilterLocation"
        _lblFilterLocation.TabIndex = 2
        _lblFilterLocation.Text = "+"
        ' 
        ' _cbFilterLocation
        ' 
        _cbFilterLocation.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _cbFilterLocation.Dock = DockStyle.Fill
        _cbFilterLocation.DropDownStyle = ComboBoxStyle.DropDownList
        _cbFilterLocation.FlatStyle = FlatStyle.Flat
        _cbFilterLocation.Name = "_cbFilterLocation"
        _cbFilterLocation.TabIndex = 3
        ' 
        ' _lblFilterDocument
        ' 
        _lblFilterDocument.Anchor = AnchorStyles.Left
        _lblFilterDocument.AutoSize = True
        _lblFilterDocument.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lblFilterDocument.Name = "_lblFilterDocument"
        _lblFilterDocument.TabIndex = 4
        _lblFilterDocument.Text = "&&"
        ' 
        ' _cbFilterDocument
        ' 
        _cbFilterDocument.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _cbFilterDocument.Dock = DockStyle.Fill
        _cbFilterDocument.DropDownStyle = ComboBoxStyle.DropDownList
        _cbFilterDocument.FlatStyle = FlatStyle.Flat
        _cbFilterDocument.Name = "_cbFilterDocument"
        _cbFilterDocument.TabIndex = 5
        ' 
        ' _tpLayout
        ' 
        _tpLayout.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpLayout.Controls.Add(_lblLayout)
        _tpLayout.Location = New Point(4, 29)
        _tpLayout.Margin = New Padding(3, 4, 3, 4)
        _tpLayout.Name = "_tpLayout"
        _tpLayout.Size = New Size(449, 1059)
        _tpLayout.TabIndex = 1
        _tpLayout.Text = "Layout"
        ' 
        ' _lblLayout
        ' 
        _lblLayout.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _lblLayout.Dock = DockStyle.Fill
        _lblLayout.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lblLayout.Location = New Point(0, 0)
        _lblLayout.Name = "_lblLayout"
        _lblLayout.Size = New Size(449, 1059)
        _lblLayout.TabIndex = 0
        _lblLayout.Text = "Cabinet layout (3D)" & vbCrLf & "coming later"
        _lblLayout.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' _rightSplit
        ' 
        _rightSplit.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _rightSplit.Dock = DockStyle.Fill
        _rightSplit.Location = New Point(0, 0)
        _rightSplit.Margin = New Padding(3, 4, 3, 4)
        _rightSplit.Name = "_rightSplit"
        ' 
        ' _rightSplit.Panel1
        ' 
        _rightSplit.Panel1.Controls.Add(_loading)
        _rightSplit.Panel1.Controls.Add(_canvasSplit)
        ' 
        ' _rightSplit.Panel2
        ' 
        _rightSplit.Panel2.Controls.Add(_bottomTabs)
        _rightSplit.Size = New Size(1120, 1092)
        _rightSplit.SplitterDistance = 842
        _rightSplit.SplitterWidth = 5
        _rightSplit.TabIndex = 0
        ' 
        ' _loading
        ' 
        _loading.BackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        _loading.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _loading.Location = New Point(157, 55)
        _loading.Margin = New Padding(3, 4, 3, 4)
        _loading.Name = "_loading"
        _loading.Padding = New Padding(18, 21, 18, 21)
        _loading.Size = New Size(594, 171)
        _loading.TabIndex = 3
        _loading.Visible = False
        ' 
        ' _canvasSplit
        ' 
        _canvasSplit.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _canvasSplit.Dock = DockStyle.Fill
        _canvasSplit.FixedPanel = FixedPanel.Panel2
        _canvasSplit.Location = New Point(0, 0)
        _canvasSplit.Margin = New Padding(3, 4, 3, 4)
        _canvasSplit.Name = "_canvasSplit"
        ' 
        ' _canvasSplit.Panel1
        ' 
        _canvasSplit.Panel1.Controls.Add(_canvas)
        ' 
        ' _canvasSplit.Panel2
        ' 
        _canvasSplit.Panel2.Controls.Add(_symbolPanel)
        _canvasSplit.Size = New Size(842, 1092)
        _canvasSplit.SplitterDistance = 475
        _canvasSplit.SplitterWidth = 5
        _canvasSplit.TabIndex = 0
        ' 
        ' _canvas
        ' 
        _canvas.BackColor = Color.FromArgb(CByte(60), CByte(60), CByte(60))
        _canvas.Dock = DockStyle.Fill
        _canvas.Location = New Point(0, 0)
        _canvas.Margin = New Padding(3, 4, 3, 4)
        _canvas.Name = "_canvas"
        _canvas.PaperColor = Color.White
        _canvas.Size = New Size(475, 1092)
        _canvas.TabIndex = 1
        ' 
        ' _symbolPanel
        ' 
        _symbolPanel.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _symbolPanel.Config = Nothing
        _symbolPanel.Dock = DockStyle.Fill
        _symbolPanel.Location = New Point(0, 0)
        _symbolPanel.Name = "_symbolPanel"
        _symbolPanel.Project = Nothing
        _symbolPanel.Size = New Size(362, 1092)
        _symbolPanel.TabIndex = 2
        ' 
        ' _bottomTabs
        ' 
        _bottomTabs.Controls.Add(_tpProps)
        _bottomTabs.Controls.Add(_tpDevices)
        _bottomTabs.Controls.Add(_tpArticles)
        _bottomTabs.Controls.Add(_tpDatabase)
        _bottomTabs.Controls.Add(_tpForms)
        _bottomTabs.Dock = DockStyle.Fill
        _bottomTabs.Location = New Point(0, 0)
        _bottomTabs.Margin = New Padding(3, 4, 3, 4)
        _bottomTabs.Name = "_bottomTabs"
        _bottomTabs.SelectedIndex = 0
        _bottomTabs.Size = New Size(273, 1092)
        _bottomTabs.TabIndex = 0
        ' 
        ' _tpProps
        ' 
        _tpProps.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpProps.Controls.Add(_lvProps)
        _tpProps.Location = New Point(4, 29)
        _tpProps.Margin = New Padding(3, 4, 3, 4)
        _tpProps.Name = "_tpProps"
        _tpProps.Size = New Size(265, 1059)
        _tpProps.TabIndex = 0
        _tpProps.Text = "Properties"
        ' 
        ' _lvProps
        ' 
        _lvProps.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lvProps.Columns.AddRange(New ColumnHeader() {_chPropName, _chPropIndex, _chPropValue, _chPropType})
        _lvProps.Dock = DockStyle.Fill
        _lvProps.ForeColor = Color.Black
        _lvProps.FullRowSelect = True
        _lvProps.GridLines = True
        _lvProps.Location = New Point(0, 0)
        _lvProps.Margin = New Padding(3, 4, 3, 4)
        _lvProps.Name = "_lvProps"
        _lvProps.Size = New Size(265, 1059)
        _lvProps.TabIndex = 0
        _lvProps.UseCompatibleStateImageBehavior = False
        _lvProps.View = View.Details
        ' 
        ' _chPropName
        ' 
        _chPropName.Text = "Property"
        _chPropName.Width = 90
        ' 
        ' _chPropIndex
        ' 
        _chPropIndex.Text = "Index"
        _chPropIndex.Width = 50
        ' 
        ' _chPropValue
        ' 
        _chPropValue.Text = "Value"
        _chPropValue.Width = 600
        ' 
        ' _chPropType
        ' 
        _chPropType.Text = "Type"
        _chPropType.Width = 50
        ' 
        ' _tpDevices
        ' 
        _tpDevices.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpDevices.Controls.Add(_lvDevices)
        _tpDevices.Location = New Point(4, 29)
        _tpDevices.Margin = New Padding(3, 4, 3, 4)
        _tpDevices.Name = "_tpDevices"
        _tpDevices.Size = New Size(265, 1059)
        _tpDevices.TabIndex = 1
        _tpDevices.Text = "Devices"
        ' 
        ' _lvDevices
        ' 
        _lvDevices.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lvDevices.Columns.AddRange(New ColumnHeader() {_chDevDevice, _chDevStructure, _chDevPages, _chDevPartNumbers, _chDevArticle, _chDevTechnical, _chDevFunction})
        _lvDevices.Dock = DockStyle.Fill
        _lvDevices.ForeColor = Color.Black
        _lvDevices.FullRowSelect = True
        _lvDevices.GridLines = True
        _lvDevices.Location = New Point(0, 0)
        _lvDevices.Margin = New Padding(3, 4, 3, 4)
        _lvDevices.Name = "_lvDevices"
        _lvDevices.Size = New Size(265, 1059)
        _lvDevices.TabIndex = 0
        _lvDevices.UseCompatibleStateImageBehavior = False
        _lvDevices.View = View.Details
        ' 
        ' _chDevDevice
        ' 
        _chDevDevice.Text = "Device"
        _chDevDevice.Width = 90
        ' 
        ' _chDevStructure
        ' 
        _chDevStructure.Text = "Structure"
        _chDevStructure.Width = 110
        ' 
        ' _chDevPages
        ' 
        _chDevPages.Text = "Page(s)"
        _chDevPages.Width = 70
        ' 
        ' _chDevPartNumbers
        ' 
        _chDevPartNumbers.Text = "Part number(s)"
        _chDevPartNumbers.Width = 150
        ' 
        ' _chDevArticle
        ' 
        _chDevArticle.Text = "Article description"
        _chDevArticle.Width = 330
        ' 
        ' _chDevTechnical
        ' 
        _chDevTechnical.Text = "Technical data"
        _chDevTechnical.Width = 90
        ' 
        ' _chDevFunction
        ' 
        _chDevFunction.Text = "Function text"
        _chDevFunction.Width = 200
        ' 
        ' _tpArticles
        ' 
        _tpArticles.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpArticles.Controls.Add(_lvArticles)
        _tpArticles.Location = New Point(4, 29)
        _tpArticles.Margin = New Padding(3, 4, 3, 4)
        _tpArticles.Name = "_tpArticles"
        _tpArticles.Size = New Size(265, 1059)
        _tpArticles.TabIndex = 2
        _tpArticles.Text = "Articles"
        ' 
        ' _lvArticles
        ' 
        _lvArticles.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lvArticles.Columns.AddRange(New ColumnHeader() {_chArticle})
        _lvArticles.Dock = DockStyle.Fill
        _lvArticles.ForeColor = Color.Black
        _lvArticles.FullRowSelect = True
        _lvArticles.GridLines = True
        _lvArticles.Location = New Point(0, 0)
        _lvArticles.Margin = New Padding(3, 4, 3, 4)
        _lvArticles.Name = "_lvArticles"
        _lvArticles.Size = New Size(265, 1059)
        _lvArticles.TabIndex = 0
        _lvArticles.UseCompatibleStateImageBehavior = False
        _lvArticles.View = View.Details
        ' 
        ' _chArticle
        ' 
        _chArticle.Text = "Article"
        _chArticle.Width = 120
        ' 
        ' _tpDatabase
        ' 
        _tpDatabase.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpDatabase.Controls.Add(_dbSplit)
        _tpDatabase.Location = New Point(4, 29)
        _tpDatabase.Margin = New Padding(3, 4, 3, 4)
        _tpDatabase.Name = "_tpDatabase"
        _tpDatabase.Size = New Size(265, 1059)
        _tpDatabase.TabIndex = 3
        _tpDatabase.Text = "Database"
        ' 
        ' _dbSplit
        ' 
        _dbSplit.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _dbSplit.Dock = DockStyle.Fill
        _dbSplit.Location = New Point(0, 0)
        _dbSplit.Margin = New Padding(3, 4, 3, 4)
        _dbSplit.Name = "_dbSplit"
        ' 
        ' _dbSplit.Panel1
        ' 
        _dbSplit.Panel1.Controls.Add(_lvRecords)
        _dbSplit.Panel1.Controls.Add(_cbTables)
        ' 
        ' _dbSplit.Panel2
        ' 
        _dbSplit.Panel2.Controls.Add(_lvRecordProps)
        _dbSplit.Size = New Size(265, 1059)
        _dbSplit.SplitterDistance = 130
        _dbSplit.SplitterWidth = 5
        _dbSplit.TabIndex = 0
        ' 
        ' _lvRecords
        ' 
        _lvRecords.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lvRecords.Columns.AddRange(New ColumnHeader() {_chRecObject, _chRecCompressed, _chRecProperties, _chRecSummary, _chRecError})
        _lvRecords.Dock = DockStyle.Fill
        _lvRecords.ForeColor = Color.Black
        _lvRecords.FullRowSelect = True
        _lvRecords.GridLines = True
        _lvRecords.Location = New Point(0, 28)
        _lvRecords.Margin = New Padding(3, 4, 3, 4)
        _lvRecords.MultiSelect = False
        _lvRecords.Name = "_lvRecords"
        _lvRecords.Size = New Size(130, 1031)
        _lvRecords.TabIndex = 1
        _lvRecords.UseCompatibleStateImageBehavior = False
        _lvRecords.View = View.Details
        _lvRecords.VirtualMode = True
        ' 
        ' _chRecObject
        ' 
        _chRecObject.Text = "Object"
        _chRecObject.Width = 110
        ' 
        ' _chRecCompressed
        ' 
        _chRecCompressed.Text = "Compressed"
        _chRecCompressed.Width = 75
        ' 
        ' _chRecProperties
        ' 
        _chRecProperties.Text = "Properties"
        _chRecProperties.Width = 70
        ' 
        ' _chRecSummary
        ' 
        _chRecSummary.Text = "Summary"
        _chRecSummary.Width = 450
        ' 
        ' _chRecError
        ' 
        _chRecError.Text = "Error"
        _chRecError.Width = 200
        ' 
        ' _cbTables
        ' 
        _cbTables.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _cbTables.Dock = DockStyle.Top
        _cbTables.DropDownStyle = ComboBoxStyle.DropDownList
        _cbTables.Location = New Point(0, 0)
        _cbTables.Margin = New Padding(3, 4, 3, 4)
        _cbTables.Name = "_cbTables"
        _cbTables.Size = New Size(130, 28)
        _cbTables.TabIndex = 0
        ' 
        ' _lvRecordProps
        ' 
        _lvRecordProps.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lvRecordProps.Columns.AddRange(New ColumnHeader() {_chRpProperty, _chRpHex, _chRpType, _chRpIndex, _chRpWhere, _chRpValue})
        _lvRecordProps.Dock = DockStyle.Fill
        _lvRecordProps.ForeColor = Color.Black
        _lvRecordProps.FullRowSelect = True
        _lvRecordProps.GridLines = True
        _lvRecordProps.Location = New Point(0, 0)
        _lvRecordProps.Margin = New Padding(3, 4, 3, 4)
        _lvRecordProps.Name = "_lvRecordProps"
        _lvRecordProps.Size = New Size(130, 1059)
        _lvRecordProps.TabIndex = 0
        _lvRecordProps.UseCompatibleStateImageBehavior = False
        _lvRecordProps.View = View.Details
        ' 
        ' _chRpProperty
        ' 
        _chRpProperty.Text = "Property"
        _chRpProperty.Width = 130
        ' 
        ' _chRpHex
        ' 
        _chRpHex.Text = "Hex"
        _chRpHex.Width = 50
        ' 
        ' _chRpType
        ' 
        _chRpType.Text = "Type"
        _chRpType.Width = 45
        ' 
        ' _chRpIndex
        ' 
        _chRpIndex.Text = "Index"
        _chRpIndex.Width = 45
        ' 
        ' _chRpWhere
        ' 
        _chRpWhere.Text = "Where"
        _chRpWhere.Width = 50
        ' 
        ' _chRpValue
        ' 
        _chRpValue.Text = "Value"
        _chRpValue.Width = 600
        ' 
        ' _tpForms
        ' 
        _tpForms.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _tpForms.Controls.Add(_formsPanel)
        _tpForms.Location = New Point(4, 29)
        _tpForms.Margin = New Padding(3, 4, 3, 4)
        _tpForms.Name = "_tpForms"
        _tpForms.Size = New Size(265, 1059)
        _tpForms.TabIndex = 4
        _tpForms.Text = "Forms"
        ' 
        ' _formsPanel
        ' 
        _formsPanel.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _formsPanel.Dock = DockStyle.Fill
        _formsPanel.Location = New Point(0, 0)
        _formsPanel.Name = "_formsPanel"
        _formsPanel.Size = New Size(265, 1059)
        _formsPanel.TabIndex = 0
        ' 
        ' NotifyIcon1
        ' 
        NotifyIcon1.Text = "GalriLia"
        ' 
        ' FrmMain
        ' 
        AllowDrop = True
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        ClientSize = New Size(1582, 1148)
        Controls.Add(_split)
        Controls.Add(_status)
        Controls.Add(_menu)
        KeyPreview = True
        MainMenuStrip = _menu
        Margin = New Padding(3, 4, 3, 4)
        Name = "FrmMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "GalriLia"
        _menu.ResumeLayout(False)
        _menu.PerformLayout()
        _status.ResumeLayout(False)
        _status.PerformLayout()
        _split.Panel1.ResumeLayout(False)
        _split.Panel2.ResumeLayout(False)
        CType(_split, ComponentModel.ISupportInitialize).EndInit()
        _split.ResumeLayout(False)
        _navTabs.ResumeLayout(False)
        _tlpPageFilter.ResumeLayout(False)
        _tlpPageFilter.PerformLayout()
        _tpPages.ResumeLayout(False)
        _tpPages.PerformLayout()
        _tpLayout.ResumeLayout(False)
        _rightSplit.Panel1.ResumeLayout(False)
        _rightSplit.Panel2.ResumeLayout(False)
        CType(_rightSplit, ComponentModel.ISupportInitialize).EndInit()
        _rightSplit.ResumeLayout(False)
        _canvasSplit.Panel1.ResumeLayout(False)
        _canvasSplit.Panel2.ResumeLayout(False)
        CType(_canvasSplit, ComponentModel.ISupportInitialize).EndInit()
        _canvasSplit.ResumeLayout(False)
        _bottomTabs.ResumeLayout(False)
        _tpProps.ResumeLayout(False)
        _tpDevices.ResumeLayout(False)
        _tpArticles.ResumeLayout(False)
        _tpDatabase.ResumeLayout(False)
        _dbSplit.Panel1.ResumeLayout(False)
        _dbSplit.Panel2.ResumeLayout(False)
        CType(_dbSplit, ComponentModel.ISupportInitialize).EndInit()
        _dbSplit.ResumeLayout(False)
        _tpForms.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
End Namespace
