<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormStart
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormStart))
        Me.rbServer = New System.Windows.Forms.RadioButton()
        Me.rbClient = New System.Windows.Forms.RadioButton()
        Me.grpEdition = New System.Windows.Forms.GroupBox()
        Me.grpDbInstanceDrive = New System.Windows.Forms.GroupBox()
        Me.comboDrives = New System.Windows.Forms.ComboBox()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpEdition.SuspendLayout()
        Me.grpDbInstanceDrive.SuspendLayout()
        Me.SuspendLayout()
        '
        'rbServer
        '
        Me.rbServer.AutoSize = True
        Me.rbServer.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.rbServer.Location = New System.Drawing.Point(17, 28)
        Me.rbServer.Name = "rbServer"
        Me.rbServer.Size = New System.Drawing.Size(191, 16)
        Me.rbServer.TabIndex = 0
        Me.rbServer.TabStop = True
        Me.rbServer.Text = "サーバー版をインストールする"
        Me.rbServer.UseVisualStyleBackColor = True
        '
        'rbClient
        '
        Me.rbClient.AutoSize = True
        Me.rbClient.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.rbClient.Location = New System.Drawing.Point(17, 51)
        Me.rbClient.Name = "rbClient"
        Me.rbClient.Size = New System.Drawing.Size(215, 16)
        Me.rbClient.TabIndex = 1
        Me.rbClient.TabStop = True
        Me.rbClient.Text = "クライアント版をインストールする"
        Me.rbClient.UseVisualStyleBackColor = True
        '
        'grpEdition
        '
        Me.grpEdition.Controls.Add(Me.rbServer)
        Me.grpEdition.Controls.Add(Me.rbClient)
        Me.grpEdition.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpEdition.Location = New System.Drawing.Point(12, 12)
        Me.grpEdition.Name = "grpEdition"
        Me.grpEdition.Size = New System.Drawing.Size(237, 83)
        Me.grpEdition.TabIndex = 2
        Me.grpEdition.TabStop = False
        Me.grpEdition.Text = "サーバー版・クライアント版の選択"
        '
        'grpDbInstanceDrive
        '
        Me.grpDbInstanceDrive.Controls.Add(Me.comboDrives)
        Me.grpDbInstanceDrive.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.grpDbInstanceDrive.Location = New System.Drawing.Point(12, 101)
        Me.grpDbInstanceDrive.Name = "grpDbInstanceDrive"
        Me.grpDbInstanceDrive.Size = New System.Drawing.Size(237, 63)
        Me.grpDbInstanceDrive.TabIndex = 3
        Me.grpDbInstanceDrive.TabStop = False
        Me.grpDbInstanceDrive.Text = "インストール先のドライブの選択"
        '
        'comboDrives
        '
        Me.comboDrives.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboDrives.FormattingEnabled = True
        Me.comboDrives.Location = New System.Drawing.Point(17, 26)
        Me.comboDrives.Name = "comboDrives"
        Me.comboDrives.Size = New System.Drawing.Size(203, 20)
        Me.comboDrives.TabIndex = 0
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(95, 180)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(176, 180)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "キャンセル"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'FormStart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(265, 222)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.grpDbInstanceDrive)
        Me.Controls.Add(Me.grpEdition)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormStart"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VeltaTixインストーラー"
        Me.grpEdition.ResumeLayout(False)
        Me.grpEdition.PerformLayout()
        Me.grpDbInstanceDrive.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rbServer As System.Windows.Forms.RadioButton
    Friend WithEvents rbClient As System.Windows.Forms.RadioButton
    Friend WithEvents grpEdition As System.Windows.Forms.GroupBox
    Friend WithEvents grpDbInstanceDrive As System.Windows.Forms.GroupBox
    Friend WithEvents comboDrives As System.Windows.Forms.ComboBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

End Class
