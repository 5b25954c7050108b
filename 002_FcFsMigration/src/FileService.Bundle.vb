Imports System.IO

''' <summary>
''' The files the tool ships with lie in its bundle folder, "Bundle" beside the program unless set.
''' </summary>
Partial Friend Class FileService

    ''' <summary>
    ''' The compressed Kyotaku client program.
    ''' </summary>
    Public Const KyotakuExFileNamePattern As String = "VeltaTixKyotakuEx*.zip"

    ''' <summary>
    ''' The compressed Sisetsu client program.
    ''' </summary>
    Public Const SisetsuExFileNamePattern As String = "VeltaTixSisetsuEx*.zip"

    Public Property BundleDirectory As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Bundle")

    ''' <summary>
    ''' The path of the bundle file matching the pattern, or Nothing when none is shipped.
    ''' </summary>
    Public Overridable Function GetBundleResourcePath(fileNamePattern As String) As String
        If Not Directory.Exists(BundleDirectory) Then Return Nothing
        Return Directory.GetFiles(BundleDirectory, fileNamePattern).OrderBy(Function(f) f).FirstOrDefault()
    End Function

End Class
