Imports System.IO

''' <summary>
''' File system work of the commands; a folder that does not exist holds nothing.
''' </summary>
Friend Class FileService

    ''' <summary>
    ''' Bundle file names (patterns) of the client program updates, Kyotaku and Sisetsu editions.
    ''' </summary>
    Public Const KyotakuExFileNamePattern As String = "VeltaTixKyotakuEx*.zip"
    Public Const SisetsuExFileNamePattern As String = "VeltaTixSisetsuEx*.zip"

    ''' <summary>
    ''' Folder of the files the tool ships with: the BundleDirectory setting, else "Bundle" beside
    ''' the program.
    ''' </summary>
    Public Overridable ReadOnly Property BundleDirectory As String
        Get
            Return If(String.IsNullOrEmpty(My.Settings.BundleDirectory), Path.Combine(Application.StartupPath, "Bundle"), My.Settings.BundleDirectory)
        End Get
    End Property

    Public Overridable Function FileExists(path As String) As Boolean
        Return File.Exists(path)
    End Function

    Public Overridable Function GetFiles(directory As String, searchPattern As String) As String()
        Return EnumerateFiles(directory, searchPattern).ToArray()
    End Function

    Public Overridable Function EnumerateFiles(directory As String, searchPattern As String) As IEnumerable(Of String)
        If Not IO.Directory.Exists(directory) Then Return Enumerable.Empty(Of String)()
        Return IO.Directory.EnumerateFiles(directory, searchPattern)
    End Function

    Public Overridable Function EnumerateDirectories(directory As String, searchPattern As String) As IEnumerable(Of String)
        If Not IO.Directory.Exists(directory) Then Return Enumerable.Empty(Of String)()
        Return IO.Directory.EnumerateDirectories(directory, searchPattern)
    End Function

    ''' <summary>
    ''' The first bundle file matching the pattern, by name; Nothing when none is shipped.
    ''' </summary>
    Public Overridable Function GetBundleResourcePath(fileNamePattern As String) As String
        Return EnumerateFiles(BundleDirectory, fileNamePattern).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Copies the file unless the destination exists; True when it copied.
    ''' </summary>
    Public Overridable Function CopyIfNotExists(sourcePath As String, destinationPath As String) As Boolean
        If File.Exists(destinationPath) Then Return False
        File.Copy(sourcePath, destinationPath)
        Return True
    End Function

End Class
