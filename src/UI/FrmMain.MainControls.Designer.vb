Namespace UI
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents _menu As MenuStrip
    Friend WithEvents _miFile As ToolStripMenuItem
    Friend WithEvents _miOpen As ToolStripMenuItem
    Friend WithEvents _miClose As ToolStripMenuItem
    Friend WithEvents _miRecent As ToolStripMenuItem
    Friend WithEvents _sepFile1 As ToolStripSeparator
    Friend WithEvents _miPrint As ToolStripMenuItem
    Friend WithEvents _miPrintPreview As ToolStripMenuItem
    Friend WithEvents _sepFile2 As ToolStripSeparator
    Friend WithEvents _miExportPng As ToolStripMenuItem
    Friend WithEvents _miExportJpg As ToolStripMenuItem
    Friend WithEvents _miExportTif As ToolStripMenuItem
    Friend WithEvents _miExportDxf As ToolStripMenuItem
    Friend WithEvents _sepFile3 As ToolStripSeparator
    Friend WithEvents _miExit As ToolStripMenuItem
    Friend WithEvents _miView As ToolStripMenuItem
    Friend WithEvents _miZoomFit As ToolStripMenuItem
    Friend WithEvents _miBack As ToolStripMenuItem
    Friend WithEvents _miForward As ToolStripMenuItem
    Friend WithEvents _sepView1 As ToolStripSeparator
    Friend WithEvents _miPlaceholders As ToolStripMenuItem
    Friend WithEvents _miLayerColors As ToolStripMenuItem
    Friend WithEvents _miConnections As ToolStripMenuItem
    Friend WithEvents _miLanguage As ToolStripMenuItem
    Friend WithEvents _miLangNl As ToolStripMenuItem
    Friend WithEvents _miLangEn As ToolStripMenuItem
    Friend WithEvents _miLangDe As ToolStripMenuItem
    Friend WithEvents _miLangFr As ToolStripMenuItem
    Friend WithEvents _status As StatusStrip
    Friend WithEvents _lblStatus As ToolStripStatusLabel
    Friend WithEvents _lblPos As ToolStripStatusLabel
    Friend WithEvents _split As SplitContainer
    Friend WithEvents _navTabs As TabControl
    Friend WithEvents _tpPages As TabPage
    Friend WithEvents _tvPages As TreeView
    Friend WithEvents _tlpPageFilter As TableLayoutPanel
    Friend WithEvents _lblFilterFunction As Label
    Friend WithEvents _cbFilterFunction As ComboBox
    Friend WithEvents _lblFilterLocation As Label
    Friend WithEvents _cbFilterLocation As ComboBox
    Friend WithEvents _lblFilterDocument As Label
    Friend WithEvents _cbFilterDocument As ComboBox
    Friend WithEvents _tpLayout As TabPage
    Friend WithEvents _lblLayout As Label
    Friend WithEvents _rightSplit As SplitContainer
    Friend WithEvents _canvas As PageCanvas
    Friend WithEvents _canvasSplit As SplitContainer
    Friend WithEvents _symbolPanel As SymbolPanel
    Friend WithEvents _miSymbolPanel As ToolStripMenuItem
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents _bottomTabs As TabControl
    Friend WithEvents _tpProps As TabPage
    Friend WithEvents _lvProps As ListView
End Class
End Namespace
