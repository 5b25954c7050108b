''' <summary>
''' A backup refused or failed; the message is shown to the user.
''' </summary>
Public Class BackupException
	Inherits Exception

	Public Sub New(message As String)
		MyBase.New(message)
	End Sub
End Class
