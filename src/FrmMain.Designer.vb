<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.CmdStart = New System.Windows.Forms.Button()
        Me.CmdClose = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.VersionLbl = New System.Windows.Forms.ToolStripStatusLabel()
        Me.DGKekka = New System.Windows.Forms.DataGridView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RadioVer5 = New System.Windows.Forms.RadioButton()
        Me.RadioVer5SQL = New System.Windows.Forms.RadioButton()
        Me.RadioVer6 = New System.Windows.Forms.RadioButton()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.DGKekka, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'CmdStart
        '
        Me.CmdStart.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CmdStart.Location = New System.Drawing.Point(250, 89)
        Me.CmdStart.Name = "CmdStart"
        Me.CmdStart.Size = New System.Drawing.Size(240, 56)
        Me.CmdStart.TabIndex = 0
        Me.CmdStart.Text = "予約不整合データ削除開始"
        Me.CmdStart.UseVisualStyleBackColor = True
        '
        'CmdClose
        '
        Me.CmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CmdClose.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CmdClose.Location = New System.Drawing.Point(295, 364)
        Me.CmdClose.Name = "CmdClose"
        Me.CmdClose.Size = New System.Drawing.Size(176, 32)
        Me.CmdClose.TabIndex = 2
        Me.CmdClose.Text = "閉じる"
        Me.CmdClose.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 154)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 12)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "処理結果"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VersionLbl})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 410)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(736, 22)
        Me.StatusStrip1.TabIndex = 4
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'VersionLbl
        '
        Me.VersionLbl.Name = "VersionLbl"
        Me.VersionLbl.Size = New System.Drawing.Size(25, 17)
        Me.VersionLbl.Text = "Ver."
        '
        'DGKekka
        '
        Me.DGKekka.AllowUserToAddRows = False
        Me.DGKekka.AllowUserToDeleteRows = False
        Me.DGKekka.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGKekka.BackgroundColor = System.Drawing.Color.White
        Me.DGKekka.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGKekka.Location = New System.Drawing.Point(16, 173)
        Me.DGKekka.Name = "DGKekka"
        Me.DGKekka.RowTemplate.Height = 21
        Me.DGKekka.Size = New System.Drawing.Size(699, 172)
        Me.DGKekka.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Blue
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(163, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(89, 26)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "対象バージョン"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadioVer5)
        Me.GroupBox1.Controls.Add(Me.RadioVer5SQL)
        Me.GroupBox1.Controls.Add(Me.RadioVer6)
        Me.GroupBox1.Location = New System.Drawing.Point(261, 37)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(241, 40)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "School PRO図書バージョン設定"
        '
        'RadioVer5
        '
        Me.RadioVer5.AutoSize = True
        Me.RadioVer5.Location = New System.Drawing.Point(149, 18)
        Me.RadioVer5.Name = "RadioVer5"
        Me.RadioVer5.Size = New System.Drawing.Size(83, 16)
        Me.RadioVer5.TabIndex = 2
        Me.RadioVer5.TabStop = True
        Me.RadioVer5.Text = "Ver5通常版"
        Me.RadioVer5.UseVisualStyleBackColor = True
        '
        'RadioVer5SQL
        '
        Me.RadioVer5SQL.AutoSize = True
        Me.RadioVer5SQL.Location = New System.Drawing.Point(70, 18)
        Me.RadioVer5SQL.Name = "RadioVer5SQL"
        Me.RadioVer5SQL.Size = New System.Drawing.Size(80, 16)
        Me.RadioVer5SQL.TabIndex = 1
        Me.RadioVer5SQL.TabStop = True
        Me.RadioVer5SQL.Text = "Ver5SQL版"
        Me.RadioVer5SQL.UseVisualStyleBackColor = True
        '
        'RadioVer6
        '
        Me.RadioVer6.AutoSize = True
        Me.RadioVer6.Location = New System.Drawing.Point(17, 18)
        Me.RadioVer6.Name = "RadioVer6"
        Me.RadioVer6.Size = New System.Drawing.Size(47, 16)
        Me.RadioVer6.TabIndex = 0
        Me.RadioVer6.TabStop = True
        Me.RadioVer6.Text = "Ver6"
        Me.RadioVer6.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(736, 432)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.DGKekka)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CmdClose)
        Me.Controls.Add(Me.CmdStart)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(469, 395)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "予約不整合データ削除処理-FX45"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.DGKekka, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CmdStart As System.Windows.Forms.Button
    Friend WithEvents CmdClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents VersionLbl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents DGKekka As DataGridView
    Friend WithEvents Label2 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents RadioVer5 As RadioButton
    Friend WithEvents RadioVer5SQL As RadioButton
    Friend WithEvents RadioVer6 As RadioButton
End Class
