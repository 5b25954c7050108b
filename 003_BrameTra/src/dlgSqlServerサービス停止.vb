''' <summary>
''' Dialog whose OK button closes it with an OK result and whose link label opens its own text
''' through Process.Start.
''' </summary>
Public Class dlgSqlServerサービス停止

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' The label's visible text goes straight to Process.Start, so it must be something the
        ' shell can open, such as a URL.
        Process.Start(LinkLabel1.Text)
    End Sub
End Class
