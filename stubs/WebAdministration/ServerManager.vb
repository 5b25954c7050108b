' Stand-in for IIS's Microsoft.Web.Administration (IIS is a host this machine lacks): only the
' members the project calls. The sites and applications are this machine's web applications,
' read from a small settings file: the BACKEND_IIS environment variable, else iis.ini beside this
' assembly. One line an application, "<site>/<application> = <physical folder>"; lines starting
' with ; or # are comments:
'   Default Web Site/fcportable_asp_v2 = /var/www/fcportableasp
Imports System.IO
Imports System.Text

Public Class ServerManager
    Implements IDisposable

    Public ReadOnly Property Sites As New List(Of Site)

    Public Sub New()
        For Each line In ReadSettingsLines()
            Dim text = line.Trim()
            If text.Length = 0 OrElse text.StartsWith(";") OrElse text.StartsWith("#") OrElse Not text.Contains("=") Then Continue For
            Dim name = text.Substring(0, text.IndexOf("="c)).Trim().Replace("\"c, "/"c)
            Dim physicalPath = text.Substring(text.IndexOf("="c) + 1).Trim()
            Dim slash = name.IndexOf("/"c)
            Dim siteName = If(slash < 0, name, name.Substring(0, slash))
            Dim site = Sites.FirstOrDefault(Function(s) s.Name.Equals(siteName, StringComparison.OrdinalIgnoreCase))
            If site Is Nothing Then
                site = New Site With {.Name = siteName}
                Sites.Add(site)
            End If
            Dim application = New Application With {.Path = If(slash < 0, "/", name.Substring(slash))}
            application.VirtualDirectories.Add(New VirtualDirectory With {.Path = "/", .PhysicalPath = physicalPath})
            site.Applications.Add(application)
        Next
    End Sub

    Private Shared Function ReadSettingsLines() As String()
        Dim file = Environment.GetEnvironmentVariable("BACKEND_IIS")
        If String.IsNullOrEmpty(file) Then
            file = Path.Combine(Path.GetDirectoryName(New Uri(GetType(ServerManager).Assembly.CodeBase).LocalPath), "iis.ini")
        End If
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file, Encoding.UTF8), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class Site
    Public Property Name As String
    Public ReadOnly Property Applications As New List(Of Application)
End Class

Public Class Application
    Public Property Path As String
    Public ReadOnly Property VirtualDirectories As New List(Of VirtualDirectory)
End Class

Public Class VirtualDirectory
    Public Property Path As String
    Public Property PhysicalPath As String
End Class
