''' <summary>
''' Writes to the application log (My.Application.Log, taken once: My.Application is one per
''' thread, and two logs cannot share the log file), flushing each entry.
''' </summary>
Public Class LoggerHelper
	Private Shared ReadOnly log As Logging.Log = My.Application.Log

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
		SyncLock log
			log.WriteEntry(String.Format("{0:yyyy/MM/dd HH:mm:ss} {1}", DateTime.Now, message), eventType)
			log.DefaultFileLogWriter.Flush()
		End SyncLock
	End Sub
End Class
