''' <summary>
''' Carries one progress update with optional total and processed counts.
''' </summary>
Public Class BackupProgressReport
	Public Property TotalCount As Integer?
	Public Property ProcessedCount As Integer?
	Public Property Text As String
End Class
