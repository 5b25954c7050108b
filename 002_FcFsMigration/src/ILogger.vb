''' <summary>
''' The log the commands resolve from their container.
''' </summary>
Friend Interface ILogger
    Sub Exception(message As String, ex As Exception)
End Interface

''' <summary>
''' Writes to the application log through ZalteRo's LoggerHelper.
''' </summary>
Friend Class Logger
    Implements ILogger

    Public Sub Exception(message As String, ex As Exception) Implements ILogger.Exception
        LoggerHelper.Instance.WriteError(message & vbCrLf & ex.ToString())
    End Sub
End Class
