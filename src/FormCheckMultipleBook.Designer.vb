<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCheckMultipleBook
#Region "Windows Form デザイナで生成されたコード "
	<System.Diagnostics.DebuggerNonUserCode()> Friend Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form は dispose をオーバーライドしてコンポーネント一覧をクリーンアップします。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows フォーム デザイナーで必要です。
	Private components As System.ComponentModel.IContainer
	Private WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Private WithEvents cmdOK As System.Windows.Forms.Button
	Private WithEvents cmdOpenXlsViewer As System.Windows.Forms.Button
	Private WithEvents gridLower As C1.Win.C1FlexGrid.C1FlexGrid
	Private WithEvents gridHead As C1.Win.C1FlexGrid.C1FlexGrid
	Private WithEvents _lbl_2 As System.Windows.Forms.Label
	Private WithEvents _lbl_0 As System.Windows.Forms.Label
	Private WithEvents _lbl_1 As System.Windows.Forms.Label
	Private WithEvents lblHead As System.Windows.Forms.Label
	'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
	'Windows フォーム デザイナーを使用して変更できます。  
	'コード エディタを使って変更しないでください。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdOpenXlsViewer = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.gridLower = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.gridHead = New C1.Win.C1FlexGrid.C1FlexGrid
        Me._lbl_2 = New System.Windows.Forms.Label
        Me._lbl_0 = New System.Windows.Forms.Label
        Me._lbl_1 = New System.Windows.Forms.Label
        Me.lblHead = New System.Windows.Forms.Label
        CType(Me.gridLower, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridHead, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdOpenXlsViewer
        '
        Me.cmdOpenXlsViewer.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOpenXlsViewer.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOpenXlsViewer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOpenXlsViewer.Location = New System.Drawing.Point(12, 518)
        Me.cmdOpenXlsViewer.Name = "cmdOpenXlsViewer"
        Me.cmdOpenXlsViewer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOpenXlsViewer.Size = New System.Drawing.Size(210, 29)
        Me.cmdOpenXlsViewer.TabIndex = 2
        Me.cmdOpenXlsViewer.Text = "専用ビューアで文書を表示する"
        Me.ToolTip1.SetToolTip(Me.cmdOpenXlsViewer, "AcrobatReaderなどのXls文書表示ソフトで表示します。")
        Me.cmdOpenXlsViewer.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(543, 518)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(96, 29)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'gridLower
        '
        Me.gridLower.AllowEditing = False
        Me.gridLower.ColumnInfo = "4,0,0,0,0,90,Columns:"
        Me.gridLower.ExtendLastCol = True
        Me.gridLower.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.gridLower.Location = New System.Drawing.Point(14, 189)
        Me.gridLower.Name = "gridLower"
        Me.gridLower.Rows.Count = 1
        Me.gridLower.Rows.DefaultSize = 18
        Me.gridLower.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.gridLower.Size = New System.Drawing.Size(627, 294)
        Me.gridLower.TabIndex = 0
        '
        'gridHead
        '
        Me.gridHead.AllowEditing = False
        Me.gridHead.ColumnInfo = "4,0,0,0,0,90,Columns:"
        Me.gridHead.ExtendLastCol = True
        Me.gridHead.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.gridHead.Location = New System.Drawing.Point(14, 64)
        Me.gridHead.Name = "gridHead"
        Me.gridHead.Rows.Count = 1
        Me.gridHead.Rows.DefaultSize = 18
        Me.gridHead.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.gridHead.Size = New System.Drawing.Size(627, 92)
        Me.gridHead.TabIndex = 5
        '
        '_lbl_2
        '
        Me._lbl_2.AutoSize = True
        Me._lbl_2.BackColor = System.Drawing.SystemColors.Control
        Me._lbl_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._lbl_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._lbl_2.Location = New System.Drawing.Point(18, 490)
        Me._lbl_2.Name = "_lbl_2"
        Me._lbl_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lbl_2.Size = New System.Drawing.Size(471, 12)
        Me._lbl_2.TabIndex = 7
        Me._lbl_2.Text = "（※赤字で表示されている書類は書類番号が重複しているため、片方の内容しか解析できません。）"
        '
        '_lbl_0
        '
        Me._lbl_0.AutoSize = True
        Me._lbl_0.BackColor = System.Drawing.SystemColors.Control
        Me._lbl_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._lbl_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._lbl_0.Location = New System.Drawing.Point(14, 48)
        Me._lbl_0.Name = "_lbl_0"
        Me._lbl_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lbl_0.Size = New System.Drawing.Size(123, 12)
        Me._lbl_0.TabIndex = 6
        Me._lbl_0.Text = "取り込む内訳書の選択："
        '
        '_lbl_1
        '
        Me._lbl_1.AutoSize = True
        Me._lbl_1.BackColor = System.Drawing.SystemColors.Control
        Me._lbl_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._lbl_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._lbl_1.Location = New System.Drawing.Point(14, 172)
        Me._lbl_1.Name = "_lbl_1"
        Me._lbl_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lbl_1.Size = New System.Drawing.Size(553, 12)
        Me._lbl_1.TabIndex = 4
        Me._lbl_1.Text = "上表で選択した内訳書で使用している下位書類の選択： (赤字がなければ、すべて選択しても正常に取り込めます。)"
        '
        'lblHead
        '
        Me.lblHead.AutoSize = True
        Me.lblHead.BackColor = System.Drawing.SystemColors.Control
        Me.lblHead.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHead.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHead.Location = New System.Drawing.Point(14, 12)
        Me.lblHead.Name = "lblHead"
        Me.lblHead.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHead.Size = New System.Drawing.Size(421, 24)
        Me.lblHead.TabIndex = 1
        Me.lblHead.Text = "解析した結果、複数の設計書が１つの PDF ファイルに記載されていることが分かりました。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "ページ番号と書類名を参考にして、取り込む書類を選択してください。"
        '
        'frmCheckMultipleBook
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(654, 555)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdOpenXlsViewer)
        Me.Controls.Add(Me.gridLower)
        Me.Controls.Add(Me.gridHead)
        Me.Controls.Add(Me._lbl_2)
        Me.Controls.Add(Me._lbl_0)
        Me.Controls.Add(Me._lbl_1)
        Me.Controls.Add(Me.lblHead)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Location = New System.Drawing.Point(13, 19)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCheckMultipleBook"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "解析する設計書の選択"
        CType(Me.gridLower, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridHead, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
