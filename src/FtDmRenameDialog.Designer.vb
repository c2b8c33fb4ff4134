<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FtDmRenameDialog
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tclFtDmTab = New System.Windows.Forms.TabControl
        Me.tbpFeat = New System.Windows.Forms.TabPage
        Me.dgvFeat = New System.Windows.Forms.DataGridView
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.tbpDim = New System.Windows.Forms.TabPage
        Me.dgvDim = New System.Windows.Forms.DataGridView
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnWriteCSV = New System.Windows.Forms.Button
        Me.btnReadCSV = New System.Windows.Forms.Button
        Me.btnRename = New System.Windows.Forms.Button
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.tclFtDmTab.SuspendLayout()
        Me.tbpFeat.SuspendLayout()
        CType(Me.dgvFeat, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbpDim.SuspendLayout()
        CType(Me.dgvDim, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tclFtDmTab
        '
        Me.tclFtDmTab.Controls.Add(Me.tbpFeat)
        Me.tclFtDmTab.Controls.Add(Me.tbpDim)
        Me.tclFtDmTab.Location = New System.Drawing.Point(12, 50)
        Me.tclFtDmTab.Name = "tclFtDmTab"
        Me.tclFtDmTab.SelectedIndex = 0
        Me.tclFtDmTab.Size = New System.Drawing.Size(344, 337)
        Me.tclFtDmTab.TabIndex = 0
        '
        'tbpFeat
        '
        Me.tbpFeat.Controls.Add(Me.dgvFeat)
        Me.tbpFeat.Location = New System.Drawing.Point(4, 22)
        Me.tbpFeat.Name = "tbpFeat"
        Me.tbpFeat.Padding = New System.Windows.Forms.Padding(3)
        Me.tbpFeat.Size = New System.Drawing.Size(336, 311)
        Me.tbpFeat.TabIndex = 0
        Me.tbpFeat.Text = "フィーチャー"
        Me.tbpFeat.UseVisualStyleBackColor = True
        '
        'dgvFeat
        '
        Me.dgvFeat.AllowUserToAddRows = False
        Me.dgvFeat.AllowUserToDeleteRows = False
        Me.dgvFeat.AllowUserToResizeRows = False
        Me.dgvFeat.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFeat.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2})
        Me.dgvFeat.Location = New System.Drawing.Point(6, 6)
        Me.dgvFeat.Name = "dgvFeat"
        Me.dgvFeat.RowHeadersVisible = False
        Me.dgvFeat.RowTemplate.Height = 21
        Me.dgvFeat.Size = New System.Drawing.Size(324, 299)
        Me.dgvFeat.TabIndex = 0
        '
        'Column1
        '
        Me.Column1.HeaderText = "変更前フィーチャー名"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 160
        '
        'Column2
        '
        Me.Column2.HeaderText = "変更後フィーチャー名"
        Me.Column2.Name = "Column2"
        Me.Column2.Width = 160
        '
        'tbpDim
        '
        Me.tbpDim.Controls.Add(Me.dgvDim)
        Me.tbpDim.Location = New System.Drawing.Point(4, 22)
        Me.tbpDim.Name = "tbpDim"
        Me.tbpDim.Padding = New System.Windows.Forms.Padding(3)
        Me.tbpDim.Size = New System.Drawing.Size(336, 311)
        Me.tbpDim.TabIndex = 1
        Me.tbpDim.Text = "寸法"
        Me.tbpDim.UseVisualStyleBackColor = True
        '
        'dgvDim
        '
        Me.dgvDim.AllowUserToAddRows = False
        Me.dgvDim.AllowUserToDeleteRows = False
        Me.dgvDim.AllowUserToResizeRows = False
        Me.dgvDim.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDim.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2})
        Me.dgvDim.Location = New System.Drawing.Point(6, 6)
        Me.dgvDim.Name = "dgvDim"
        Me.dgvDim.RowHeadersVisible = False
        Me.dgvDim.RowTemplate.Height = 21
        Me.dgvDim.Size = New System.Drawing.Size(324, 299)
        Me.dgvDim.TabIndex = 1
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(269, 393)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(87, 30)
        Me.btnClose.TabIndex = 11
        Me.btnClose.Text = "閉じる"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnWriteCSV
        '
        Me.btnWriteCSV.Location = New System.Drawing.Point(109, 12)
        Me.btnWriteCSV.Name = "btnWriteCSV"
        Me.btnWriteCSV.Size = New System.Drawing.Size(87, 30)
        Me.btnWriteCSV.TabIndex = 13
        Me.btnWriteCSV.Text = "CSV出力"
        Me.btnWriteCSV.UseVisualStyleBackColor = True
        '
        'btnReadCSV
        '
        Me.btnReadCSV.Location = New System.Drawing.Point(16, 12)
        Me.btnReadCSV.Name = "btnReadCSV"
        Me.btnReadCSV.Size = New System.Drawing.Size(87, 30)
        Me.btnReadCSV.TabIndex = 12
        Me.btnReadCSV.Text = "CSV読込"
        Me.btnReadCSV.UseVisualStyleBackColor = True
        '
        'btnRename
        '
        Me.btnRename.Location = New System.Drawing.Point(176, 393)
        Me.btnRename.Name = "btnRename"
        Me.btnRename.Size = New System.Drawing.Size(87, 30)
        Me.btnRename.TabIndex = 14
        Me.btnRename.Text = "実行"
        Me.btnRename.UseVisualStyleBackColor = True
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "変更前寸法名"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Width = 200
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "変更後寸法名"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Width = 120
        '
        'FtDmRenameDialog
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(368, 435)
        Me.Controls.Add(Me.btnRename)
        Me.Controls.Add(Me.btnWriteCSV)
        Me.Controls.Add(Me.btnReadCSV)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.tclFtDmTab)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FtDmRenameDialog"
        Me.Text = "フィーチャー名/寸法名一括変更"
        Me.tclFtDmTab.ResumeLayout(False)
        Me.tbpFeat.ResumeLayout(False)
        CType(Me.dgvFeat, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbpDim.ResumeLayout(False)
        CType(Me.dgvDim, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tclFtDmTab As System.Windows.Forms.TabControl
    Friend WithEvents tbpFeat As System.Windows.Forms.TabPage
    Friend WithEvents dgvFeat As System.Windows.Forms.DataGridView
    Friend WithEvents tbpDim As System.Windows.Forms.TabPage
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnWriteCSV As System.Windows.Forms.Button
    Friend WithEvents btnReadCSV As System.Windows.Forms.Button
    Friend WithEvents btnRename As System.Windows.Forms.Button
    Friend WithEvents dgvDim As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
