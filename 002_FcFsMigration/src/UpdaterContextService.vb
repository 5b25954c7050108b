Imports System.IO

''' <summary>
''' Builds the UpdaterContext from the bundle the tool ships with. Each compressed program (.zip)
''' has a text file of the same name (.txt) beside it: its first line starts with the version, and
''' the lines after the "----<" line are the update history.
''' </summary>
Friend Class UpdaterContextService

    Const ResidentToolsFileNamePattern As String = "VeltaTixWebTools*.zip"

    <Dependency>
    Protected Property FileService As FileService

    Public Async Function CreateUpdaterContextAsync() As Task(Of UpdaterContext)
        Dim residentToolsPath = FileService.GetBundleResourcePath(ResidentToolsFileNamePattern)
        Dim residentToolsLines = Await ReadMessageLinesAsync(residentToolsPath).ConfigureAwait(False)
        Return New UpdaterContext With {
            .KyotakuEditionInfo = Await CreateEditionInfoAsync(FileService.KyotakuExFileNamePattern, False).ConfigureAwait(False),
            .SisetsuEditionInfo = Await CreateEditionInfoAsync(FileService.SisetsuExFileNamePattern, True).ConfigureAwait(False),
            .ResidentToolsCompressedPath = residentToolsPath,
            .WebToolsVersion = residentToolsLines?.FirstOrDefault()?.Split(" "c).FirstOrDefault()
        }
    End Function

    ''' <summary>
    ''' The major version of the shipped client program, the Kyotaku one when both are shipped.
    ''' </summary>
    Public Function GetMajorVersion(context As UpdaterContext) As Integer
        Dim edition = If(context.KyotakuEditionInfo.MessageLines IsNot Nothing, context.KyotakuEditionInfo, context.SisetsuEditionInfo)
        Return Version.Parse(edition.VeltaTixVersion).Major
    End Function

    Private Async Function CreateEditionInfoAsync(fileNamePattern As String, isSisetsu As Boolean) As Task(Of EditionInfo)
        Dim programPath = FileService.GetBundleResourcePath(fileNamePattern)
        Return New EditionInfo With {
            .IsSisetsu = isSisetsu,
            .ProgramCompressedPath = programPath,
            .MessageLines = Await ReadMessageLinesAsync(programPath).ConfigureAwait(False)
        }
    End Function

    ''' <summary>
    ''' The lines of the text file beside the compressed file, or Nothing when either is missing.
    ''' </summary>
    Private Shared Async Function ReadMessageLinesAsync(compressedPath As String) As Task(Of String())
        If compressedPath Is Nothing Then Return Nothing
        Dim messagePath = Path.ChangeExtension(compressedPath, ".txt")
        If Not File.Exists(messagePath) Then Return Nothing
        Using reader = New StreamReader(messagePath)
            Dim text = Await reader.ReadToEndAsync().ConfigureAwait(False)
            Return text.Replace(vbCrLf, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10))
        End Using
    End Function

End Class
