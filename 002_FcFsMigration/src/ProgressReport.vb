Public Class ProgressReport

    ''' <summary>
    ''' Progress as a whole percent, reported together with Message.
    ''' </summary>
    Public Property ProcessedPercent As Integer

    Public Property Message As String

End Class
