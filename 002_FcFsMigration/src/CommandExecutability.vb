''' <summary>
''' Holds a command's executability verdict and the message explaining it.
''' </summary>
Public Class CommandExecutability

    Public Property Div As ExecutabilityDiv

    Public Property Message As String

End Class
