<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NACG41
#Region "Windows フォーム デザイナ生成コード "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'この呼び出しは、Windows フォーム デザイナで必要です。
		InitializeComponent()
	End Sub
	'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows フォーム デザイナで必要です。
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdCsvFile As System.Windows.Forms.Button
	Public WithEvents cmbPrinter As System.Windows.Forms.ComboBox
	Public WithEvents _optPrint_1 As System.Windows.Forms.RadioButton
	Public WithEvents _optPrint_0 As System.Windows.Forms.RadioButton
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents lstListView As System.Windows.Forms.ListView
	Public WithEvents txtCsvFolder As System.Windows.Forms.TextBox
	Public WithEvents cmdExitEnd As System.Windows.Forms.Button
	Public WithEvents cmdGoRun As System.Windows.Forms.Button
	Public WithEvents _sbStatusBar_Panel1 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _sbStatusBar_Panel2 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _sbStatusBar_Panel3 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents sbStatusBar As System.Windows.Forms.StatusStrip
	Public WithEvents Label1 As System.Windows.Forms.Label
	'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
	'変更するには、Windows フォーム デザイナを使用します。  
	'コード エディタを使って変更しないで下さい。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NACG41))
		Me.cmdCsvFile = New System.Windows.Forms.Button
		Me.cmbPrinter = New System.Windows.Forms.ComboBox
		Me.Frame1 = New System.Windows.Forms.GroupBox
		Me._optPrint_1 = New System.Windows.Forms.RadioButton
		Me._optPrint_0 = New System.Windows.Forms.RadioButton
		Me.lstListView = New System.Windows.Forms.ListView
		Me.txtCsvFolder = New System.Windows.Forms.TextBox
		Me.cmdExitEnd = New System.Windows.Forms.Button
		Me.cmdGoRun = New System.Windows.Forms.Button
		Me.sbStatusBar = New System.Windows.Forms.StatusStrip
		Me._sbStatusBar_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
		Me._sbStatusBar_Panel2 = New System.Windows.Forms.ToolStripStatusLabel
		Me._sbStatusBar_Panel3 = New System.Windows.Forms.ToolStripStatusLabel
		Me.Label1 = New System.Windows.Forms.Label
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.Frame2 = New System.Windows.Forms.GroupBox
		Me.fraSort2 = New System.Windows.Forms.GroupBox
		Me.rdoDown2 = New System.Windows.Forms.RadioButton
		Me.rdoUp2 = New System.Windows.Forms.RadioButton
		Me.fraSort3 = New System.Windows.Forms.GroupBox
		Me.rdoDown3 = New System.Windows.Forms.RadioButton
		Me.rdoUp3 = New System.Windows.Forms.RadioButton
		Me.ｆraSort1 = New System.Windows.Forms.GroupBox
		Me.rdoDown1 = New System.Windows.Forms.RadioButton
		Me.rdoUp1 = New System.Windows.Forms.RadioButton
		Me.cmbKey3 = New System.Windows.Forms.ComboBox
		Me.cmbKey2 = New System.Windows.Forms.ComboBox
		Me.cmbKey1 = New System.Windows.Forms.ComboBox
		Me.labKey3 = New System.Windows.Forms.Label
		Me.labKey2 = New System.Windows.Forms.Label
		Me.labKey1 = New System.Windows.Forms.Label
		Me._optSort_1 = New System.Windows.Forms.RadioButton
		Me._optSort_0 = New System.Windows.Forms.RadioButton
		Me.Frame1.SuspendLayout()
		Me.sbStatusBar.SuspendLayout()
		Me.Frame2.SuspendLayout()
		Me.fraSort2.SuspendLayout()
		Me.fraSort3.SuspendLayout()
		Me.ｆraSort1.SuspendLayout()
		Me.SuspendLayout()
		'
		'cmdCsvFile
		'
		Me.cmdCsvFile.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCsvFile.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCsvFile.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
		Me.cmdCsvFile.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCsvFile.Location = New System.Drawing.Point(136, 56)
		Me.cmdCsvFile.Name = "cmdCsvFile"
		Me.cmdCsvFile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCsvFile.Size = New System.Drawing.Size(113, 25)
		Me.cmdCsvFile.TabIndex = 1
		Me.cmdCsvFile.Text = "ﾌｫﾙﾀﾞ指定"
		Me.cmdCsvFile.UseVisualStyleBackColor = False
		'
		'cmbPrinter
		'
		Me.cmbPrinter.BackColor = System.Drawing.SystemColors.Window
		Me.cmbPrinter.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbPrinter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbPrinter.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbPrinter.Location = New System.Drawing.Point(224, 120)
		Me.cmbPrinter.Name = "cmbPrinter"
		Me.cmbPrinter.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbPrinter.Size = New System.Drawing.Size(489, 23)
		Me.cmbPrinter.TabIndex = 5
		'
		'Frame1
		'
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me._optPrint_1)
		Me.Frame1.Controls.Add(Me._optPrint_0)
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(32, 80)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(745, 81)
		Me.Frame1.TabIndex = 2
		Me.Frame1.TabStop = False
		'
		'_optPrint_1
		'
		Me._optPrint_1.BackColor = System.Drawing.SystemColors.Control
		Me._optPrint_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._optPrint_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optPrint_1.Location = New System.Drawing.Point(16, 42)
		Me._optPrint_1.Name = "_optPrint_1"
		Me._optPrint_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optPrint_1.Size = New System.Drawing.Size(161, 27)
		Me._optPrint_1.TabIndex = 4
		Me._optPrint_1.TabStop = True
		Me._optPrint_1.Text = "プリンタ出力"
		Me._optPrint_1.UseVisualStyleBackColor = False
		'
		'_optPrint_0
		'
		Me._optPrint_0.BackColor = System.Drawing.SystemColors.Control
		Me._optPrint_0.Checked = True
		Me._optPrint_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._optPrint_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optPrint_0.Location = New System.Drawing.Point(16, 21)
		Me._optPrint_0.Name = "_optPrint_0"
		Me._optPrint_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optPrint_0.Size = New System.Drawing.Size(161, 20)
		Me._optPrint_0.TabIndex = 3
		Me._optPrint_0.TabStop = True
		Me._optPrint_0.Text = "印刷プレビュー"
		Me._optPrint_0.UseVisualStyleBackColor = False
		'
		'lstListView
		'
		Me.lstListView.BackColor = System.Drawing.SystemColors.Window
		Me.lstListView.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
		Me.lstListView.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lstListView.FullRowSelect = True
		Me.lstListView.GridLines = True
		Me.lstListView.HideSelection = False
		Me.lstListView.Location = New System.Drawing.Point(32, 321)
		Me.lstListView.MultiSelect = False
		Me.lstListView.Name = "lstListView"
		Me.lstListView.Size = New System.Drawing.Size(745, 120)
		Me.lstListView.TabIndex = 21
		Me.lstListView.UseCompatibleStateImageBehavior = False
		Me.lstListView.View = System.Windows.Forms.View.Details
		'
		'txtCsvFolder
		'
		Me.txtCsvFolder.AcceptsReturn = True
		Me.txtCsvFolder.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.txtCsvFolder.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtCsvFolder.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
		Me.txtCsvFolder.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtCsvFolder.Location = New System.Drawing.Point(136, 24)
		Me.txtCsvFolder.MaxLength = 0
		Me.txtCsvFolder.Name = "txtCsvFolder"
		Me.txtCsvFolder.ReadOnly = True
		Me.txtCsvFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtCsvFolder.Size = New System.Drawing.Size(641, 23)
		Me.txtCsvFolder.TabIndex = 5
		Me.txtCsvFolder.TabStop = False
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
		Me.cmdExitEnd.TabIndex = 23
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
		Me.cmdGoRun.TabIndex = 22
		Me.cmdGoRun.Text = "印刷(&P)"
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
		Me._sbStatusBar_Panel1.AutoSize = False
		Me._sbStatusBar_Panel1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
		Me._sbStatusBar_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
		Me._sbStatusBar_Panel1.Margin = New System.Windows.Forms.Padding(0)
		Me._sbStatusBar_Panel1.Name = "_sbStatusBar_Panel1"
		Me._sbStatusBar_Panel1.Size = New System.Drawing.Size(611, 25)
		Me._sbStatusBar_Panel1.Spring = True
		Me._sbStatusBar_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'_sbStatusBar_Panel2
		'
		Me._sbStatusBar_Panel2.AutoSize = False
		Me._sbStatusBar_Panel2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
		Me._sbStatusBar_Panel2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
		Me._sbStatusBar_Panel2.Margin = New System.Windows.Forms.Padding(0)
		Me._sbStatusBar_Panel2.Name = "_sbStatusBar_Panel2"
		Me._sbStatusBar_Panel2.Size = New System.Drawing.Size(94, 25)
		'
		'_sbStatusBar_Panel3
		'
		Me._sbStatusBar_Panel3.AutoSize = False
		Me._sbStatusBar_Panel3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
		Me._sbStatusBar_Panel3.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
		Me._sbStatusBar_Panel3.Margin = New System.Windows.Forms.Padding(0)
		Me._sbStatusBar_Panel3.Name = "_sbStatusBar_Panel3"
		Me._sbStatusBar_Panel3.Size = New System.Drawing.Size(85, 25)
		Me._sbStatusBar_Panel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(12, 24)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(117, 25)
		Me.Label1.TabIndex = 6
		Me.Label1.Text = "印刷対象ﾌｫﾙﾀﾞ"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Timer1
		'
		Me.Timer1.Enabled = True
		Me.Timer1.Interval = 1
		'
		'Frame2
		'
		Me.Frame2.BackColor = System.Drawing.SystemColors.Control
		Me.Frame2.Controls.Add(Me.fraSort2)
		Me.Frame2.Controls.Add(Me.fraSort3)
		Me.Frame2.Controls.Add(Me.ｆraSort1)
		Me.Frame2.Controls.Add(Me.cmbKey3)
		Me.Frame2.Controls.Add(Me.cmbKey2)
		Me.Frame2.Controls.Add(Me.cmbKey1)
		Me.Frame2.Controls.Add(Me.labKey3)
		Me.Frame2.Controls.Add(Me.labKey2)
		Me.Frame2.Controls.Add(Me.labKey1)
		Me.Frame2.Controls.Add(Me._optSort_1)
		Me.Frame2.Controls.Add(Me._optSort_0)
		Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame2.Location = New System.Drawing.Point(32, 163)
		Me.Frame2.Name = "Frame2"
		Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame2.Size = New System.Drawing.Size(745, 148)
		Me.Frame2.TabIndex = 6
		Me.Frame2.TabStop = False
		'
		'fraSort2
		'
		Me.fraSort2.Controls.Add(Me.rdoDown2)
		Me.fraSort2.Controls.Add(Me.rdoUp2)
		Me.fraSort2.Location = New System.Drawing.Point(474, 71)
		Me.fraSort2.Name = "fraSort2"
		Me.fraSort2.Size = New System.Drawing.Size(200, 33)
		Me.fraSort2.TabIndex = 14
		Me.fraSort2.TabStop = False
		'
		'rdoDown2
		'
		Me.rdoDown2.AutoSize = True
		Me.rdoDown2.Enabled = False
		Me.rdoDown2.Location = New System.Drawing.Point(122, 9)
		Me.rdoDown2.Name = "rdoDown2"
		Me.rdoDown2.Size = New System.Drawing.Size(57, 19)
		Me.rdoDown2.TabIndex = 16
		Me.rdoDown2.Text = "降順"
		Me.rdoDown2.UseVisualStyleBackColor = True
		'
		'rdoUp2
		'
		Me.rdoUp2.AutoSize = True
		Me.rdoUp2.Checked = True
		Me.rdoUp2.Enabled = False
		Me.rdoUp2.Location = New System.Drawing.Point(30, 10)
		Me.rdoUp2.Name = "rdoUp2"
		Me.rdoUp2.Size = New System.Drawing.Size(57, 19)
		Me.rdoUp2.TabIndex = 15
		Me.rdoUp2.TabStop = True
		Me.rdoUp2.Text = "昇順"
		Me.rdoUp2.UseVisualStyleBackColor = True
		'
		'fraSort3
		'
		Me.fraSort3.Controls.Add(Me.rdoDown3)
		Me.fraSort3.Controls.Add(Me.rdoUp3)
		Me.fraSort3.Location = New System.Drawing.Point(474, 105)
		Me.fraSort3.Name = "fraSort3"
		Me.fraSort3.Size = New System.Drawing.Size(200, 33)
		Me.fraSort3.TabIndex = 18
		Me.fraSort3.TabStop = False
		'
		'rdoDown3
		'
		Me.rdoDown3.AutoSize = True
		Me.rdoDown3.Enabled = False
		Me.rdoDown3.Location = New System.Drawing.Point(122, 10)
		Me.rdoDown3.Name = "rdoDown3"
		Me.rdoDown3.Size = New System.Drawing.Size(57, 19)
		Me.rdoDown3.TabIndex = 20
		Me.rdoDown3.Text = "降順"
		Me.rdoDown3.UseVisualStyleBackColor = True
		'
		'rdoUp3
		'
		Me.rdoUp3.AutoSize = True
		Me.rdoUp3.Checked = True
		Me.rdoUp3.Enabled = False
		Me.rdoUp3.Location = New System.Drawing.Point(30, 9)
		Me.rdoUp3.Name = "rdoUp3"
		Me.rdoUp3.Size = New System.Drawing.Size(57, 19)
		Me.rdoUp3.TabIndex = 19
		Me.rdoUp3.TabStop = True
		Me.rdoUp3.Text = "昇順"
		Me.rdoUp3.UseVisualStyleBackColor = True
		'
		'ｆraSort1
		'
		Me.ｆraSort1.Controls.Add(Me.rdoDown1)
		Me.ｆraSort1.Controls.Add(Me.rdoUp1)
		Me.ｆraSort1.Location = New System.Drawing.Point(474, 37)
		Me.ｆraSort1.Name = "ｆraSort1"
		Me.ｆraSort1.Size = New System.Drawing.Size(200, 33)
		Me.ｆraSort1.TabIndex = 10
		Me.ｆraSort1.TabStop = False
		'
		'rdoDown1
		'
		Me.rdoDown1.AutoSize = True
		Me.rdoDown1.Enabled = False
		Me.rdoDown1.Location = New System.Drawing.Point(122, 10)
		Me.rdoDown1.Name = "rdoDown1"
		Me.rdoDown1.Size = New System.Drawing.Size(57, 19)
		Me.rdoDown1.TabIndex = 12
		Me.rdoDown1.Text = "降順"
		Me.rdoDown1.UseVisualStyleBackColor = True
		'
		'rdoUp1
		'
		Me.rdoUp1.AutoSize = True
		Me.rdoUp1.Checked = True
		Me.rdoUp1.Enabled = False
		Me.rdoUp1.Location = New System.Drawing.Point(30, 10)
		Me.rdoUp1.Name = "rdoUp1"
		Me.rdoUp1.Size = New System.Drawing.Size(57, 19)
		Me.rdoUp1.TabIndex = 11
		Me.rdoUp1.TabStop = True
		Me.rdoUp1.Text = "昇順"
		Me.rdoUp1.UseVisualStyleBackColor = True
		'
		'cmbKey3
		'
		Me.cmbKey3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbKey3.Enabled = False
		Me.cmbKey3.FormattingEnabled = True
		Me.cmbKey3.Items.AddRange(New Object() {"", "サービス提供年月", "事業所番号", "受給者証番号", "様式"})
		Me.cmbKey3.Location = New System.Drawing.Point(275, 114)
		Me.cmbKey3.Name = "cmbKey3"
		Me.cmbKey3.Size = New System.Drawing.Size(175, 23)
		Me.cmbKey3.TabIndex = 17
		'
		'cmbKey2
		'
		Me.cmbKey2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbKey2.Enabled = False
		Me.cmbKey2.FormattingEnabled = True
		Me.cmbKey2.Items.AddRange(New Object() {"", "サービス提供年月", "事業所番号", "受給者証番号", "様式"})
		Me.cmbKey2.Location = New System.Drawing.Point(275, 79)
		Me.cmbKey2.Name = "cmbKey2"
		Me.cmbKey2.Size = New System.Drawing.Size(175, 23)
		Me.cmbKey2.TabIndex = 13
		'
		'cmbKey1
		'
		Me.cmbKey1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbKey1.Enabled = False
		Me.cmbKey1.Items.AddRange(New Object() {"", "サービス提供年月", "事業所番号", "受給者証番号", "様式"})
		Me.cmbKey1.Location = New System.Drawing.Point(275, 45)
		Me.cmbKey1.Name = "cmbKey1"
		Me.cmbKey1.Size = New System.Drawing.Size(175, 23)
		Me.cmbKey1.TabIndex = 9
		'
		'labKey3
		'
		Me.labKey3.BackColor = System.Drawing.SystemColors.Control
		Me.labKey3.Cursor = System.Windows.Forms.Cursors.Default
		Me.labKey3.Enabled = False
		Me.labKey3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labKey3.Location = New System.Drawing.Point(189, 117)
		Me.labKey3.Name = "labKey3"
		Me.labKey3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labKey3.Size = New System.Drawing.Size(79, 25)
		Me.labKey3.TabIndex = 12
		Me.labKey3.Text = "第３キー"
		Me.labKey3.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labKey2
		'
		Me.labKey2.BackColor = System.Drawing.SystemColors.Control
		Me.labKey2.Cursor = System.Windows.Forms.Cursors.Default
		Me.labKey2.Enabled = False
		Me.labKey2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labKey2.Location = New System.Drawing.Point(189, 82)
		Me.labKey2.Name = "labKey2"
		Me.labKey2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labKey2.Size = New System.Drawing.Size(79, 25)
		Me.labKey2.TabIndex = 11
		Me.labKey2.Text = "第２キー"
		Me.labKey2.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labKey1
		'
		Me.labKey1.BackColor = System.Drawing.SystemColors.Control
		Me.labKey1.Cursor = System.Windows.Forms.Cursors.Default
		Me.labKey1.Enabled = False
		Me.labKey1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labKey1.Location = New System.Drawing.Point(189, 48)
		Me.labKey1.Name = "labKey1"
		Me.labKey1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labKey1.Size = New System.Drawing.Size(79, 25)
		Me.labKey1.TabIndex = 10
		Me.labKey1.Text = "第１キー"
		Me.labKey1.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'_optSort_1
		'
		Me._optSort_1.BackColor = System.Drawing.SystemColors.Control
		Me._optSort_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._optSort_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optSort_1.Location = New System.Drawing.Point(16, 42)
		Me._optSort_1.Name = "_optSort_1"
		Me._optSort_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optSort_1.Size = New System.Drawing.Size(161, 27)
		Me._optSort_1.TabIndex = 8
		Me._optSort_1.TabStop = True
		Me._optSort_1.Text = "ソートする"
		Me._optSort_1.UseVisualStyleBackColor = False
		'
		'_optSort_0
		'
		Me._optSort_0.BackColor = System.Drawing.SystemColors.Control
		Me._optSort_0.Checked = True
		Me._optSort_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._optSort_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optSort_0.Location = New System.Drawing.Point(16, 21)
		Me._optSort_0.Name = "_optSort_0"
		Me._optSort_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optSort_0.Size = New System.Drawing.Size(161, 20)
		Me._optSort_0.TabIndex = 7
		Me._optSort_0.TabStop = True
		Me._optSort_0.Text = "ソートしない"
		Me._optSort_0.UseVisualStyleBackColor = False
		'
		'NACG41
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(805, 532)
		Me.Controls.Add(Me.Frame2)
		Me.Controls.Add(Me.cmdCsvFile)
		Me.Controls.Add(Me.cmbPrinter)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.lstListView)
		Me.Controls.Add(Me.txtCsvFolder)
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
		Me.Name = "NACG41"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.Text = "障害者総合支援版　帳票印刷機能"
		Me.Frame1.ResumeLayout(False)
		Me.sbStatusBar.ResumeLayout(False)
		Me.sbStatusBar.PerformLayout()
		Me.Frame2.ResumeLayout(False)
		Me.fraSort2.ResumeLayout(False)
		Me.fraSort2.PerformLayout()
		Me.fraSort3.ResumeLayout(False)
		Me.fraSort3.PerformLayout()
		Me.ｆraSort1.ResumeLayout(False)
		Me.ｆraSort1.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public WithEvents _optSort_1 As System.Windows.Forms.RadioButton
	Public WithEvents _optSort_0 As System.Windows.Forms.RadioButton
	Friend WithEvents cmbKey3 As System.Windows.Forms.ComboBox
	Friend WithEvents cmbKey2 As System.Windows.Forms.ComboBox
	Friend WithEvents cmbKey1 As System.Windows.Forms.ComboBox
	Public WithEvents labKey3 As System.Windows.Forms.Label
	Public WithEvents labKey2 As System.Windows.Forms.Label
	Public WithEvents labKey1 As System.Windows.Forms.Label
    Friend WithEvents fraSort2 As System.Windows.Forms.GroupBox
    Friend WithEvents fraSort3 As System.Windows.Forms.GroupBox
    Friend WithEvents ｆraSort1 As System.Windows.Forms.GroupBox
    Friend WithEvents rdoDown2 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoUp2 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoDown3 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoUp3 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoDown1 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoUp1 As System.Windows.Forms.RadioButton
#End Region
End Class
