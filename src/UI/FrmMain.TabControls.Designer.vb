Namespace UI
    Partial Class FrmMain
        Inherits System.Windows.Forms.Form

        Friend WithEvents _chPropName As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chPropIndex As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chPropValue As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chPropType As System.Windows.Forms.ColumnHeader
        Friend WithEvents _tpDevices As System.Windows.Forms.TabPage
        Friend WithEvents _lvDevices As System.Windows.Forms.ListView
        Friend WithEvents _chDevDevice As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chDevStructure As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chDevPages As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chDevPartNumbers As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chDevArticle As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chDevTechnical As System.Windows.Forms.ColumnHeader
        Friend WithEvents _chDevFunction As System.Windows.Forms.ColumnHeader
        Friend WithEvents _tpArticles As System.Windows.Forms.TabPage
        Friend WithEvents _lvArticles As System.Windows.Forms.ListView
        Friend WithEvents _chArticle As System.Windows.Forms.ColumnHeader
        Friend WithEvents _tpDatabase As System.Windows.Forms.TabPage
        Friend WithEvents _tpForms As System.Windows.Forms.TabPage
        Friend WithEvents _formsPanel As FormsPanel
        Friend WithEvents _miDebugForms As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _dbSplit As SplitContainer
        Friend WithEvents _lvRecords As ListView
        Friend WithEvents _chRecObject As ColumnHeader
        Friend WithEvents _chRecCompressed As ColumnHeader
        Friend WithEvents _chRecProperties As ColumnHeader
        Friend WithEvents _chRecSummary As ColumnHeader
        Friend WithEvents _chRecError As ColumnHeader
        Friend WithEvents _cbTables As ComboBox
        Friend WithEvents _lvRecordProps As ListView
        Friend WithEvents _chRpProperty As ColumnHeader
        Friend WithEvents _chRpHex As ColumnHeader
        Friend WithEvents _chRpType As ColumnHeader
        Friend WithEvents _chRpIndex As ColumnHeader
        Friend WithEvents _chRpWhere As ColumnHeader
        Friend WithEvents _chRpValue As ColumnHeader
        Friend WithEvents _loading As LoadingPanel
        Friend WithEvents DEBUGmenu As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _miDebugDevices As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _miDebugArticles As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _miDebugDatabase As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _sepDebug2 As System.Windows.Forms.ToolStripSeparator
        Friend WithEvents _miDebugLangKeys As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _miDebugProperties As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _miProgLng As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents _miProgLangEng As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
        Friend WithEvents MnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents MnuHelpUpdates As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents MnuHelpHistory As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents MnuHelpLog As System.Windows.Forms.ToolStripMenuItem
        Private WithEvents _layoutPanel As LayoutPanel
        Private WithEvents _view3D As View3D
    End Class
End Namespace
