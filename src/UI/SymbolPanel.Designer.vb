Namespace UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SymbolPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        _lblHeader = New Label()
        _split = New SplitContainer()
        _lvArticles = New ListView()
        _chArtNumber = New ColumnHeader()
        _chArtCount = New ColumnHeader()
        _chArtDescription = New ColumnHeader()
        _tvDetails = New TreeView()
        _lblArticle = New Label()
        CType(_split, ComponentModel.ISupportInitialize).BeginInit()
        _split.Panel1.SuspendLayout()
        _split.Panel2.SuspendLayout()
        _split.SuspendLayout()
        SuspendLayout()
        ' 
        ' _lblHeader
        ' 
        _lblHeader.AutoEllipsis = True
        _lblHeader.BackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        _lblHeader.Dock = DockStyle.Top
        _lblHeader.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lblHeader.Location = New Point(0, 0)
        _lblHeader.Name = "_lblHeader"
        _lblHeader.Padding = New Padding(6, 4, 6, 4)
        _lblHeader.Size = New Size(360, 52)
        _lblHeader.TabIndex = 0
        _lblHeader.Text = "Click a symbol on the page"
        ' 
        ' _split
        ' 
        _split.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        _split.Dock = DockStyle.Fill
        _split.Location = New Point(0, 52)
        _split.Name = "_split"
        _split.Orientation = Orientation.Horizontal
        ' 
        ' _split.Panel1
        ' 
        _split.Panel1.Controls.Add(_lvArticles)
        ' 
        ' _split.Panel2
        ' 
        _split.Panel2.Controls.Add(_tvDetails)
        _split.Panel2.Controls.Add(_lblArticle)
        _split.Size = New Size(360, 648)
        _split.SplitterDistance = 160
        _split.SplitterWidth = 5
        _split.TabIndex = 1
        ' 
        ' _lvArticles
        ' 
        _lvArticles.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lvArticles.Columns.AddRange(New ColumnHeader() {_chArtNumber, _chArtCount, _chArtDescription})
        _lvArticles.Dock = DockStyle.Fill
        _lvArticles.ForeColor = Color.Black
        _lvArticles.FullRowSelect = True
        _lvArticles.GridLines = True
        _lvArticles.HideSelection = False
        _lvArticles.Location = New Point(0, 0)
        _lvArticles.MultiSelect = False
        _lvArticles.Name = "_lvSymbolArticles"
        _lvArticles.Size = New Size(360, 160)
        _lvArticles.TabIndex = 0
        _lvArticles.UseCompatibleStateImageBehavior = False
        _lvArticles.View = View.Details
        ' 
        ' _chArtNumber
        ' 
        _chArtNumber.Text = "Article"
        _chArtNumber.Width = 170
        ' 
        ' _chArtCount
        ' 
        _chArtCount.Text = "Qty"
        _chArtCount.TextAlign = HorizontalAlignment.Right
        _chArtCount.Width = 45
        ' 
        ' _chArtDescription
        ' 
        _chArtDescription.Text = "Description"
        _chArtDescription.Width = 220
        ' 
        ' _tvDetails
        ' 
        _tvDetails.BackColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _tvDetails.Dock = DockStyle.Fill
        _tvDetails.DrawMode = TreeViewDrawMode.OwnerDrawText
        _tvDetails.ForeColor = Color.Black
        _tvDetails.FullRowSelect = True
        _tvDetails.HideSelection = False
        _tvDetails.Location = New Point(0, 28)
        _tvDetails.Name = "_tvDetails"
        _tvDetails.ShowLines = False
        _tvDetails.ShowNodeToolTips = True
        _tvDetails.Size = New Size(360, 455)
        _tvDetails.TabIndex = 1
        ' 
        ' _lblArticle
        ' 
        _lblArticle.AutoEllipsis = True
        _lblArticle.BackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        _lblArticle.Dock = DockStyle.Top
        _lblArticle.ForeColor = Color.FromArgb(CByte(192), CByte(192), CByte(192))
        _lblArticle.Location = New Point(0, 0)
        _lblArticle.Name = "_lblArticle"
        _lblArticle.Padding = New Padding(6, 4, 6, 4)
        _lblArticle.Size = New Size(360, 28)
        _lblArticle.TabIndex = 0
        _lblArticle.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' SymbolPanel
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Controls.Add(_split)
        Controls.Add(_lblHeader)
        Name = "SymbolPanel"
        Size = New Size(360, 700)
        _split.Panel1.ResumeLayout(False)
        _split.Panel2.ResumeLayout(False)
        CType(_split, ComponentModel.ISupportInitialize).EndInit()
        _split.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents _lblHeader As Label
    Friend WithEvents _split As SplitContainer
    Friend WithEvents _lvArticles As ListView
    Friend WithEvents _chArtNumber As ColumnHeader
    Friend WithEvents _chArtCount As ColumnHeader
    Friend WithEvents _chArtDescription As ColumnHeader
    Friend WithEvents _tvDetails As TreeView
    Friend WithEvents _lblArticle As Label
End Class
End Namespace
