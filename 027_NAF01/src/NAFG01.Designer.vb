<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class NAFG01
#Region "Windows フォーム デザイナによって生成されたコード "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form reference is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify using the code editor.

	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents lstListView As System.Windows.Forms.ListView
	Public WithEvents cmdIniFile As System.Windows.Forms.Button
	Public WithEvents txtIniFile As System.Windows.Forms.TextBox
	Public WithEvents cmdExitEnd As System.Windows.Forms.Button
	Public WithEvents cmdGoRun As System.Windows.Forms.Button
	Public WithEvents _sbStatusBar_Panel1 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _sbStatusBar_Panel2 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _sbStatusBar_Panel3 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents sbStatusBar As System.Windows.Forms.StatusStrip
	Public dlgCommonDialogOpen As System.Windows.Forms.OpenFileDialog
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NAFG01))
Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
Me.lstListView = New System.Windows.Forms.ListView
Me.cmdIniFile = New System.Windows.Forms.Button
Me.txtIniFile = New System.Windows.Forms.TextBox
Me.cmdExitEnd = New System.Windows.Forms.Button
Me.cmdGoRun = New System.Windows.Forms.Button
Me.sbStatusBar = New System.Windows.Forms.StatusStrip
Me._sbStatusBar_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
Me._sbStatusBar_Panel2 = New System.Windows.Forms.ToolStripStatusLabel
Me._sbStatusBar_Panel3 = New System.Windows.Forms.ToolStripStatusLabel
Me.dlgCommonDialogOpen = New System.Windows.Forms.OpenFileDialog
Me.Label1 = New System.Windows.Forms.Label
Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
Me.sbStatusBar.SuspendLayout()
Me.SuspendLayout()
'
'lstListView
'
Me.lstListView.BackColor = System.Drawing.SystemColors.Window
Me.lstListView.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
Me.lstListView.ForeColor = System.Drawing.SystemColors.WindowText
Me.lstListView.GridLines = True
Me.lstListView.HideSelection = False
Me.lstListView.Location = New System.Drawing.Point(30, 116)
Me.lstListView.Name = "lstListView"
Me.lstListView.Size = New System.Drawing.Size(745, 305)
Me.lstListView.TabIndex = 4
Me.lstListView.UseCompatibleStateImageBehavior = False
Me.lstListView.View = System.Windows.Forms.View.Details
'
'cmdIniFile
'
Me.cmdIniFile.BackColor = System.Drawing.SystemColors.Control
Me.cmdIniFile.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdIniFile.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
Me.cmdIniFile.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdIniFile.Location = New System.Drawing.Point(126, 40)
Me.cmdIniFile.Name = "cmdIniFile"
Me.cmdIniFile.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdIniFile.Size = New System.Drawing.Size(93, 25)
Me.cmdIniFile.TabIndex = 0
Me.cmdIniFile.Text = "ﾌｧｲﾙ指定"
Me.cmdIniFile.UseVisualStyleBackColor = False
'
'txtIniFile
'
Me.txtIniFile.AcceptsReturn = True
Me.txtIniFile.BackColor = System.Drawing.SystemColors.ScrollBar
Me.txtIniFile.Cursor = System.Windows.Forms.Cursors.IBeam
Me.txtIniFile.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
Me.txtIniFile.ForeColor = System.Drawing.SystemColors.WindowText
Me.txtIniFile.Location = New System.Drawing.Point(218, 40)
Me.txtIniFile.MaxLength = 0
Me.txtIniFile.Name = "txtIniFile"
Me.txtIniFile.ReadOnly = True
Me.txtIniFile.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.txtIniFile.Size = New System.Drawing.Size(555, 25)
Me.txtIniFile.TabIndex = 5
Me.txtIniFile.TabStop = False
'
'cmdExitEnd
'
Me.cmdExitEnd.BackColor = System.Drawing.SystemColors.Control
Me.cmdExitEnd.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdExitEnd.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdExitEnd.Location = New System.Drawing.Point(640, 456)
Me.cmdExitEnd.Name = "cmdExitEnd"
Me.cmdExitEnd.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdExitEnd.Size = New System.Drawing.Size(137, 41)
Me.cmdExitEnd.TabIndex = 3
Me.cmdExitEnd.Text = "閉じる(&C)"
Me.cmdExitEnd.UseVisualStyleBackColor = False
'
'cmdGoRun
'
Me.cmdGoRun.BackColor = System.Drawing.SystemColors.Control
Me.cmdGoRun.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdGoRun.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdGoRun.Location = New System.Drawing.Point(488, 456)
Me.cmdGoRun.Name = "cmdGoRun"
Me.cmdGoRun.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdGoRun.Size = New System.Drawing.Size(137, 41)
Me.cmdGoRun.TabIndex = 1
Me.cmdGoRun.Text = "更新"
Me.cmdGoRun.UseVisualStyleBackColor = False
'
'sbStatusBar
'
Me.sbStatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._sbStatusBar_Panel1, Me._sbStatusBar_Panel2, Me._sbStatusBar_Panel3})
Me.sbStatusBar.Location = New System.Drawing.Point(0, 507)
Me.sbStatusBar.Name = "sbStatusBar"
Me.sbStatusBar.Size = New System.Drawing.Size(805, 25)
Me.sbStatusBar.TabIndex = 2
'
'_sbStatusBar_Panel1
'
Me._sbStatusBar_Panel1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._sbStatusBar_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._sbStatusBar_Panel1.Margin = New System.Windows.Forms.Padding(0)
Me._sbStatusBar_Panel1.Name = "_sbStatusBar_Panel1"
Me._sbStatusBar_Panel1.Size = New System.Drawing.Size(567, 25)
Me._sbStatusBar_Panel1.Spring = True
Me._sbStatusBar_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
'
'_sbStatusBar_Panel2
'
Me._sbStatusBar_Panel2.AutoSize = False
Me._sbStatusBar_Panel2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._sbStatusBar_Panel2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._sbStatusBar_Panel2.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
Me._sbStatusBar_Panel2.Margin = New System.Windows.Forms.Padding(0)
Me._sbStatusBar_Panel2.Name = "_sbStatusBar_Panel2"
Me._sbStatusBar_Panel2.Size = New System.Drawing.Size(96, 25)
'
'_sbStatusBar_Panel3
'
Me._sbStatusBar_Panel3.AutoSize = False
Me._sbStatusBar_Panel3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._sbStatusBar_Panel3.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._sbStatusBar_Panel3.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
Me._sbStatusBar_Panel3.Margin = New System.Windows.Forms.Padding(0)
Me._sbStatusBar_Panel3.Name = "_sbStatusBar_Panel3"
Me._sbStatusBar_Panel3.Size = New System.Drawing.Size(96, 25)
Me._sbStatusBar_Panel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
Me._sbStatusBar_Panel3.TextDirection = System.Windows.Forms.ToolStripTextDirection.Horizontal
'
'Label1
'
Me.Label1.BackColor = System.Drawing.SystemColors.Control
Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
Me.Label1.Location = New System.Drawing.Point(24, 38)
Me.Label1.Name = "Label1"
Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Label1.Size = New System.Drawing.Size(103, 35)
Me.Label1.TabIndex = 6
Me.Label1.Text = "送信連絡情報設定ファイル"
'
'Timer1
'
Me.Timer1.Enabled = True
'
'NAFG01
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.SystemColors.Control
Me.ClientSize = New System.Drawing.Size(805, 532)
Me.Controls.Add(Me.lstListView)
Me.Controls.Add(Me.cmdIniFile)
Me.Controls.Add(Me.txtIniFile)
Me.Controls.Add(Me.cmdExitEnd)
Me.Controls.Add(Me.cmdGoRun)
Me.Controls.Add(Me.sbStatusBar)
Me.Controls.Add(Me.Label1)
Me.Cursor = System.Windows.Forms.Cursors.Default
Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
Me.Location = New System.Drawing.Point(3, 22)
Me.MaximizeBox = False
Me.Name = "NAFG01"
Me.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
Me.Text = "送信連絡情報設定機能"
Me.sbStatusBar.ResumeLayout(False)
Me.sbStatusBar.PerformLayout()
Me.ResumeLayout(False)
Me.PerformLayout()

End Sub
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
#End Region 
End Class
