<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProgressDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProgressDialog))
        Me.pnlWhole = New System.Windows.Forms.Panel()
        Me.messageLabel = New System.Windows.Forms.Label()
        Me.noteLabel = New System.Windows.Forms.Label()
        Me.progressBar = New System.Windows.Forms.ProgressBar()
        Me.cancelBackupButton = New System.Windows.Forms.Button()
        Me.pnlWhole.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlWhole
        '
        Me.pnlWhole.BackColor = System.Drawing.Color.Transparent
        Me.pnlWhole.BackgroundImage = My.Resources.Resources.ProgressDialogBackgroundImage
        Me.pnlWhole.Controls.Add(Me.messageLabel)
        Me.pnlWhole.Controls.Add(Me.noteLabel)
        Me.pnlWhole.Controls.Add(Me.progressBar)
        Me.pnlWhole.Controls.Add(Me.cancelBackupButton)
        Me.pnlWhole.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWhole.Location = New System.Drawing.Point(0, 0)
        Me.pnlWhole.Name = "pnlWhole"
        Me.pnlWhole.Size = New System.Drawing.Size(398, 77)
        Me.pnlWhole.TabIndex = 12
        '
        'messageLabel
        '
        Me.messageLabel.AutoSize = True
        Me.messageLabel.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.messageLabel.Location = New System.Drawing.Point(42, 10)
        Me.messageLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.messageLabel.MinimumSize = New System.Drawing.Size(30, 0)
        Me.messageLabel.Name = "messageLabel"
        Me.messageLabel.Size = New System.Drawing.Size(30, 11)
        Me.messageLabel.TabIndex = 0
        '
        'noteLabel
        '
        Me.noteLabel.AutoSize = True
        Me.noteLabel.Location = New System.Drawing.Point(9, 54)
        Me.noteLabel.Name = "noteLabel"
        Me.noteLabel.Size = New System.Drawing.Size(332, 12)
        Me.noteLabel.TabIndex = 9
        Me.noteLabel.Text = "中止後は、パソコンを再起動するまで自動バックアップは行われません。"
        Me.noteLabel.Visible = False
        '
        'progressBar
        '
        Me.progressBar.Location = New System.Drawing.Point(42, 31)
        Me.progressBar.Name = "progressBar"
        Me.progressBar.Size = New System.Drawing.Size(299, 16)
        Me.progressBar.TabIndex = 1
        '
        'cancelBackupButton
        '
        Me.cancelBackupButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelBackupButton.Location = New System.Drawing.Point(349, 28)
        Me.cancelBackupButton.Name = "cancelBackupButton"
        Me.cancelBackupButton.Size = New System.Drawing.Size(43, 22)
        Me.cancelBackupButton.TabIndex = 8
        Me.cancelBackupButton.Text = "中止"
        Me.cancelBackupButton.UseVisualStyleBackColor = False
        Me.cancelBackupButton.Visible = False
        '
        'ProgressDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Green
        Me.ClientSize = New System.Drawing.Size(398, 77)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlWhole)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProgressDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "バックアップ・復旧"
        Me.TransparencyKey = System.Drawing.Color.Green
        Me.pnlWhole.ResumeLayout(False)
        Me.pnlWhole.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlWhole As Panel
    Friend WithEvents messageLabel As Label
    Friend WithEvents noteLabel As Label
    Friend WithEvents progressBar As ProgressBar
    Friend WithEvents cancelBackupButton As Button
End Class
