''' <summary>
''' Turns an edition flag and a message of lines into display values. The first token of the first
''' line is the version: "6.2.010 notes" gives "6.2.010", and the previous version becomes
''' "6.0.000". GetMessageBody joins, with CRLF, the lines after the first line that starts with
''' "----&lt;". MessageLines needs at least one line, because First throws on an empty array.
''' </summary>
Public Class EditionInfo

    Public Property IsSisetsu As Boolean

    Public ReadOnly Property EditionText As String
        Get
            Return If(IsSisetsu, "施設版", "居宅版")
        End Get
    End Property

    Public Property MessageLines As String()

    Public ReadOnly Property MessageFirstLine As String
        Get
            Return MessageLines.First()
        End Get
    End Property

    Public ReadOnly Property VeltaTixVersion As String
        Get
            Return MessageFirstLine.Split(" "c).FirstOrDefault()
        End Get
    End Property

    Public Property ProgramCompressedPath As String

    Public ReadOnly Property PreviousVeltaTixVersion As String
        Get
            Return $"{VeltaTixVersion.Split("."c).FirstOrDefault()}.0.000"
        End Get
    End Property

    Public Function GetMessageBody() As String
        Return String.Join(vbCrLf, MessageLines.SkipWhile(Function(l) Not l.StartsWith("----<")).Skip(1).ToArray())
    End Function

End Class
