Namespace UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormsPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me._filter = New System.Windows.Forms.TextBox()
        Me._tree = New System.Windows.Forms.TreeView()
        Me._info = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        '_filter
        '
        Me._filter.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me._filter.Dock = System.Windows.Forms.DockStyle.Top
        Me._filter.ForeColor = System.Drawing.Color.Black
        Me._filter.Location = New System.Drawing.Point(0, 0)
        Me._filter.Name = "_filter"
        CueBanner.Set(Me._filter, "Filter (name or description)")
        Me._filter.Size = New System.Drawing.Size(265, 27)
        Me._filter.TabIndex = 0
        '
        '_tree
        '
        Me._tree.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me._tree.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me._tree.Dock = System.Windows.Forms.DockStyle.Fill
        Me._tree.ForeColor = System.Drawing.Color.Black
        Me._tree.HideSelection = False
        Me._tree.Location = New System.Drawing.Point(0, 27)
        Me._tree.Name = "_tree"
        Me._tree.ShowNodeToolTips = True
        Me._tree.ShowRootLines = False
        Me._tree.Size = New System.Drawing.Size(265, 609)
        Me._tree.TabIndex = 1
        '
        '_info
        '
        Me._info.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me._info.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._info.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me._info.Location = New System.Drawing.Point(0, 636)
        Me._info.Name = "_info"
        Me._info.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me._info.Size = New System.Drawing.Size(265, 24)
        Me._info.TabIndex = 2
        Me._info.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormsPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Controls.Add(Me._tree)
        Me.Controls.Add(Me._filter)
        Me.Controls.Add(Me._info)
        Me.Name = "FormsPanel"
        Me.Size = New System.Drawing.Size(265, 660)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents _filter As TextBox
    Friend WithEvents _tree As TreeView
    Friend WithEvents _info As Label
End Class
End Namespace
