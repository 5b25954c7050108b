''' <summary>
''' Shows a message with a title and closes when the OK button is clicked.
''' </summary>
Public Class TopMostMessageDialog

    Public Sub New(message As String, title As String)
        InitializeComponent()
        Me.Text = title
        Me.messageLabel.Text = message
    End Sub

    Private Sub Button_Click(sender As Object, e As EventArgs) Handles okButton.Click
        Me.Close()
    End Sub

End Class
