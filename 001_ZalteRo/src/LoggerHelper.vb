''' <summary>
''' Writes to the application log (My.Application.Log), flushing each entry.
''' </summary>
Public Class LoggerHelper
	Public Shared ReadOnly Property Instance As New LoggerHelper()

	Public Sub WriteInfo(message As String)
		Write(message, TraceEventType.Information)
	End Sub

	Public Sub WriteWarn(message As String)
		Write(message, TraceEventType.Warning)
	End Sub

	Public Sub WriteError(message As String)
		Write(message, TraceEventType.Error)
	End Sub

	Private Sub Write(message As String, eventType As TraceEventType)
		SyncLock Instance
			My.Application.Log.WriteEntry(String.Format("{0:yyyy/MM/dd HH:mm:ss} {1}", DateTime.Now, message), eventType)
			My.Application.Log.DefaultFileLogWriter.Flush()
		End SyncLock
	End Sub
End Class
