''' <summary>
''' What the tool ships to store: the client program of each edition, and the resident tools.
''' </summary>
Friend Class UpdaterContext

    Public Property KyotakuEditionInfo As EditionInfo

    Public Property SisetsuEditionInfo As EditionInfo

    ''' <summary>
    ''' Nothing when no resident tools are shipped.
    ''' </summary>
    Public Property WebToolsVersion As String

    Public Property ResidentToolsCompressedPath As String

End Class
