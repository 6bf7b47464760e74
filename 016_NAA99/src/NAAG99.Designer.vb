<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NAAG99
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.StartBtn = New System.Windows.Forms.Button()
        Me.StopBtn = New System.Windows.Forms.Button()
        Me.CloseBtn = New System.Windows.Forms.Button()
        Me.LabelStatus1 = New System.Windows.Forms.Label()
        Me.LabelStatus2 = New System.Windows.Forms.Label()
        Me.ProcessCount = New System.Windows.Forms.Label()
        Me.AllFileCount_LABEL = New System.Windows.Forms.Label()
        Me.ProcessCount_LABEL = New System.Windows.Forms.Label()
        Me.AllFileCount = New System.Windows.Forms.Label()
        Me.AllFileCount_LABEl2 = New System.Windows.Forms.Label()
        Me.ProcessCount_LABEL2 = New System.Windows.Forms.Label()
        Me.ProgressShinchoku = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'StartBtn
        '
        Me.StartBtn.Location = New System.Drawing.Point(108, 258)
        Me.StartBtn.Name = "StartBtn"
        Me.StartBtn.Size = New System.Drawing.Size(85, 38)
        Me.StartBtn.TabIndex = 0
        Me.StartBtn.Text = "開始"
        Me.StartBtn.UseVisualStyleBackColor = True
        '
        'StopBtn
        '
        Me.StopBtn.Location = New System.Drawing.Point(218, 258)
        Me.StopBtn.Name = "StopBtn"
        Me.StopBtn.Size = New System.Drawing.Size(79, 38)
        Me.StopBtn.TabIndex = 1
        Me.StopBtn.Text = "一時停止"
        Me.StopBtn.UseVisualStyleBackColor = True
        '
        'CloseBtn
        '
        Me.CloseBtn.Location = New System.Drawing.Point(321, 258)
        Me.CloseBtn.Name = "CloseBtn"
        Me.CloseBtn.Size = New System.Drawing.Size(73, 38)
        Me.CloseBtn.TabIndex = 2
        Me.CloseBtn.Text = "閉じる"
        Me.CloseBtn.UseVisualStyleBackColor = True
        '
        'LabelStatus1
        '
        Me.LabelStatus1.AutoSize = True
        Me.LabelStatus1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelStatus1.Location = New System.Drawing.Point(35, 38)
        Me.LabelStatus1.Name = "LabelStatus1"
        Me.LabelStatus1.Size = New System.Drawing.Size(97, 16)
        Me.LabelStatus1.TabIndex = 3
        Me.LabelStatus1.Text = "LabelStatus1"
        '
        'LabelStatus2
        '
        Me.LabelStatus2.AutoSize = True
        Me.LabelStatus2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelStatus2.Location = New System.Drawing.Point(35, 66)
        Me.LabelStatus2.Name = "LabelStatus2"
        Me.LabelStatus2.Size = New System.Drawing.Size(97, 16)
        Me.LabelStatus2.TabIndex = 4
        Me.LabelStatus2.Text = "LabelStatus2"
        '
        'ProcessCount
        '
        Me.ProcessCount.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ProcessCount.Location = New System.Drawing.Point(271, 163)
        Me.ProcessCount.Name = "ProcessCount"
        Me.ProcessCount.Size = New System.Drawing.Size(63, 20)
        Me.ProcessCount.TabIndex = 5
        Me.ProcessCount.Text = "###,##0"
        Me.ProcessCount.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'AllFileCount_LABEL
        '
        Me.AllFileCount_LABEL.AutoSize = True
        Me.AllFileCount_LABEL.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.AllFileCount_LABEL.Location = New System.Drawing.Point(66, 116)
        Me.AllFileCount_LABEL.Name = "AllFileCount_LABEL"
        Me.AllFileCount_LABEL.Size = New System.Drawing.Size(101, 16)
        Me.AllFileCount_LABEL.TabIndex = 6
        Me.AllFileCount_LABEL.Text = "総ファイル件数"
        '
        'ProcessCount_LABEL
        '
        Me.ProcessCount_LABEL.AutoSize = True
        Me.ProcessCount_LABEL.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ProcessCount_LABEL.Location = New System.Drawing.Point(66, 163)
        Me.ProcessCount_LABEL.Name = "ProcessCount_LABEL"
        Me.ProcessCount_LABEL.Size = New System.Drawing.Size(102, 16)
        Me.ProcessCount_LABEL.TabIndex = 7
        Me.ProcessCount_LABEL.Text = "処理済み件数"
        '
        'AllFileCount
        '
        Me.AllFileCount.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.AllFileCount.Location = New System.Drawing.Point(274, 116)
        Me.AllFileCount.Name = "AllFileCount"
        Me.AllFileCount.Size = New System.Drawing.Size(60, 20)
        Me.AllFileCount.TabIndex = 8
        Me.AllFileCount.Text = "###,##0"
        Me.AllFileCount.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'AllFileCount_LABEl2
        '
        Me.AllFileCount_LABEl2.AutoSize = True
        Me.AllFileCount_LABEl2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.AllFileCount_LABEl2.Location = New System.Drawing.Point(334, 116)
        Me.AllFileCount_LABEl2.Name = "AllFileCount_LABEl2"
        Me.AllFileCount_LABEl2.Size = New System.Drawing.Size(24, 16)
        Me.AllFileCount_LABEl2.TabIndex = 9
        Me.AllFileCount_LABEl2.Text = "件"
        '
        'ProcessCount_LABEL2
        '
        Me.ProcessCount_LABEL2.AutoSize = True
        Me.ProcessCount_LABEL2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ProcessCount_LABEL2.Location = New System.Drawing.Point(334, 163)
        Me.ProcessCount_LABEL2.Name = "ProcessCount_LABEL2"
        Me.ProcessCount_LABEL2.Size = New System.Drawing.Size(24, 16)
        Me.ProcessCount_LABEL2.TabIndex = 10
        Me.ProcessCount_LABEL2.Text = "件"
        '
        'ProgressShinchoku
        '
        Me.ProgressShinchoku.Location = New System.Drawing.Point(69, 205)
        Me.ProgressShinchoku.Name = "ProgressShinchoku"
        Me.ProgressShinchoku.Size = New System.Drawing.Size(289, 26)
        Me.ProgressShinchoku.TabIndex = 11
        '
        'NAAG99
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(430, 329)
        Me.Controls.Add(Me.ProgressShinchoku)
        Me.Controls.Add(Me.ProcessCount_LABEL2)
        Me.Controls.Add(Me.AllFileCount_LABEl2)
        Me.Controls.Add(Me.AllFileCount)
        Me.Controls.Add(Me.ProcessCount_LABEL)
        Me.Controls.Add(Me.AllFileCount_LABEL)
        Me.Controls.Add(Me.ProcessCount)
        Me.Controls.Add(Me.LabelStatus2)
        Me.Controls.Add(Me.LabelStatus1)
        Me.Controls.Add(Me.CloseBtn)
        Me.Controls.Add(Me.StopBtn)
        Me.Controls.Add(Me.StartBtn)
        Me.MaximizeBox = False
        Me.Name = "NAAG99"
        Me.Text = "圧縮ファイル変換ツール"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StartBtn As System.Windows.Forms.Button
    Friend WithEvents StopBtn As System.Windows.Forms.Button
    Friend WithEvents CloseBtn As System.Windows.Forms.Button
    Friend WithEvents LabelStatus1 As Label
    Friend WithEvents LabelStatus2 As Label
    Friend WithEvents ProcessCount As Label
    Friend WithEvents AllFileCount_LABEL As Label
    Friend WithEvents ProcessCount_LABEL As Label
    Friend WithEvents AllFileCount As Label
    Friend WithEvents AllFileCount_LABEl2 As Label
    Friend WithEvents ProcessCount_LABEL2 As Label
    Friend WithEvents ProgressShinchoku As ProgressBar
End Class
