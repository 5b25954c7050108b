' Stand-in for the Web Deploy API Microsoft.Web.Deployment (Web Deploy is a host this machine
' lacks): only the members the project calls. A package is a zip whose entries are the web
' application's files, beside an optional parameters.xml at its root
' (<parameters><parameter name="IIS Web Application Name" defaultValue="Default Web Site/app" /></parameters>).
' SyncTo with the Auto provider writes the files into the folder of the IIS application named by
' "IIS Web Application Name", as the IIS stand-in (Microsoft.Web.Administration) knows it, on this
' machine only. Skip rules are regular expressions matched against "\"-separated paths from the
' application root (e.g. "\App_Data\x.mdf"), and Trace is raised for each file.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports Microsoft.Web.Administration

''' <summary>
''' Only these two providers exist in this stub, unlike Web Deploy's enumeration, which names many
''' more.
''' </summary>
Public Enum DeploymentWellKnownProvider
    Auto
    Package
End Enum

Public Class DeploymentTraceEventArgs
    Inherits EventArgs
    Public Property Message As String
End Class

Public Class DeploymentLinkExtension
    Public Property Name As String
    Public Property Enabled As Boolean = True
End Class

Public Class DeploymentBaseOptions
    Public Event Trace As EventHandler(Of DeploymentTraceEventArgs)
    Public Property ComputerName As String
    ''' <summary>
    ''' IncludeAcls is kept but never read, so no access-control lists are applied, unlike Web
    ''' Deploy, which includes them in the sync when it is true.
    ''' </summary>
    Public Property IncludeAcls As Boolean = True
    ' This stand-in follows no links; the list only lets callers turn them off.
    Public ReadOnly Property LinkExtensions As New List(Of DeploymentLinkExtension) From {
        New DeploymentLinkExtension With {.Name = "AppPoolExtension"},
        New DeploymentLinkExtension With {.Name = "ContentExtension"},
        New DeploymentLinkExtension With {.Name = "CertificateExtension"}
    }
    Friend ReadOnly SkippedDirectories As New List(Of Regex)
    Friend ReadOnly SkippedFiles As New List(Of Regex)

    Public Sub SkipDirectory(absolutePath As String)
        SkippedDirectories.Add(New Regex(absolutePath, RegexOptions.IgnoreCase))
    End Sub

    Public Sub SkipFile(absolutePath As String)
        SkippedFiles.Add(New Regex(absolutePath, RegexOptions.IgnoreCase))
    End Sub

    Friend Function Skips(relativePath As String) As Boolean
        Dim at = relativePath.LastIndexOf("\"c)
        Do While at > 0
            Dim directory = relativePath.Substring(0, at)
            If SkippedDirectories.Any(Function(r) r.IsMatch(directory)) Then Return True
            at = directory.LastIndexOf("\"c)
        Loop
        Return SkippedFiles.Any(Function(r) r.IsMatch(relativePath))
    End Function

    Friend Sub RaiseTrace(message As String)
        RaiseEvent Trace(Me, New DeploymentTraceEventArgs With {.Message = message})
    End Sub
End Class

Public Class DeploymentSyncOptions
    Public Property DoNotDelete As Boolean
End Class

Public Class DeploymentSyncParameter
    Public Property Name As String
    Public Property Value As String
End Class

' The caller keeps the summary but reads nothing from it.
Public Class DeploymentChangeSummary
End Class

Public NotInheritable Class DeploymentManager
    Private Sub New()
    End Sub

    Public Shared Function CreateObject(provider As DeploymentWellKnownProvider, path As String, baseOptions As DeploymentBaseOptions) As DeploymentObject
        ' Web Deploy can create source objects from many providers; this stub throws for anything
        ' but Package.
        If provider <> DeploymentWellKnownProvider.Package Then Throw New NotSupportedException($"The stand-in reads only packages, not {provider}.")
        Return New DeploymentObject(path, baseOptions)
    End Function
End Class

Public Class DeploymentObject
    Implements IDisposable

    Private ReadOnly _archive As ZipArchive
    Private ReadOnly _options As DeploymentBaseOptions
    Private ReadOnly _parameters As New Dictionary(Of String, DeploymentSyncParameter)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(packagePath As String, options As DeploymentBaseOptions)
        If String.IsNullOrEmpty(packagePath) OrElse Not File.Exists(packagePath) Then Throw New FileNotFoundException("The package was not found.", packagePath)
        _archive = ZipFile.OpenRead(packagePath)
        _options = options
        Dim declaration = _archive.GetEntry("parameters.xml")
        If declaration Is Nothing Then Return
        Using stream = declaration.Open()
            For Each parameter In XDocument.Load(stream).Root.Elements("parameter")
                Dim name = CStr(parameter.Attribute("name"))
                _parameters(name) = New DeploymentSyncParameter With {.Name = name, .Value = CStr(parameter.Attribute("defaultValue"))}
            Next
        End Using
    End Sub

    Public ReadOnly Property SyncParameters(name As String) As DeploymentSyncParameter
        Get
            Dim parameter As DeploymentSyncParameter = Nothing
            If Not _parameters.TryGetValue(name, parameter) Then Throw New KeyNotFoundException($"The package declares no parameter '{name}'.")
            Return parameter
        End Get
    End Property

    Public Function SyncTo(provider As DeploymentWellKnownProvider, path As String, destinationBaseOptions As DeploymentBaseOptions, syncOptions As DeploymentSyncOptions) As DeploymentChangeSummary
        If provider <> DeploymentWellKnownProvider.Auto Then Throw New NotSupportedException($"The stand-in syncs only to Auto, not {provider}.")
        If Not {"", "localhost", "127.0.0.1", Environment.MachineName}.Contains(If(destinationBaseOptions.ComputerName, ""), StringComparer.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("The stand-in deploys only to this machine.")
        End If
        Dim applicationName = SyncParameters("IIS Web Application Name").Value
        Dim root = FindPhysicalPath(applicationName)
        Dim packaged = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each entry In _archive.Entries.Where(Function(e) e.Name.Length > 0 AndAlso e.FullName <> "parameters.xml")
            Dim relativePath = "\" & entry.FullName.Replace("/"c, "\"c)
            packaged.Add(relativePath)
            If _options.Skips(relativePath) OrElse destinationBaseOptions.Skips(relativePath) Then
                _options.RaiseTrace($"Skipping file ({applicationName}{relativePath}) due to a skip rule.")
                Continue For
            End If
            Dim target = IO.Path.Combine(root, entry.FullName)
            Dim content As Byte()
            Using stream = entry.Open(), buffer = New MemoryStream()
                stream.CopyTo(buffer)
                content = buffer.ToArray()
            End Using
            Dim exists = File.Exists(target)
            If exists AndAlso File.ReadAllBytes(target).SequenceEqual(content) Then Continue For
            Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            File.WriteAllBytes(target, content)
            destinationBaseOptions.RaiseTrace($"{If(exists, "Updating", "Adding")} file ({applicationName}{relativePath}).")
        Next

        If Not syncOptions.DoNotDelete Then
            For Each target In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
                Dim relativePath = "\" & target.Substring(root.Length).TrimStart(IO.Path.DirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "\"c)
                If packaged.Contains(relativePath) OrElse _options.Skips(relativePath) OrElse destinationBaseOptions.Skips(relativePath) Then Continue For
                File.Delete(target)
                destinationBaseOptions.RaiseTrace($"Deleting file ({applicationName}{relativePath}).")
            Next
        End If
        ' The summary returned here is empty, unlike Web Deploy's, which reports counts of objects
        ' added, updated and deleted.
        Return New DeploymentChangeSummary()
    End Function

    Private Shared Function FindPhysicalPath(applicationName As String) As String
        Dim slash = applicationName.Replace("\"c, "/"c).IndexOf("/"c)
        Dim siteName = If(slash < 0, applicationName, applicationName.Substring(0, slash))
        Dim applicationPath = If(slash < 0, "/", applicationName.Substring(slash).Replace("\"c, "/"c))
        Using manager = New ServerManager()
            Dim application = manager.Sites.Where(Function(s) s.Name.Equals(siteName, StringComparison.OrdinalIgnoreCase)).
                SelectMany(Function(s) s.Applications).
                FirstOrDefault(Function(a) a.Path.Equals(applicationPath, StringComparison.OrdinalIgnoreCase))
            If application Is Nothing Then Throw New InvalidOperationException($"The IIS application '{applicationName}' does not exist.")
            Return application.VirtualDirectories.First(Function(v) v.Path = "/").PhysicalPath
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _archive.Dispose()
    End Sub

End Class
