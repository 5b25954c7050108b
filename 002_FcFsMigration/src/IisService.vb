Imports Microsoft.Web.Administration
Imports Microsoft.Win32

''' <summary>
''' IIS on this machine: its version and its web applications.
''' </summary>
Friend Class IisService

    ''' <summary>
    ''' The major version of the installed IIS, or Nothing when IIS is not installed.
    ''' </summary>
    Public Overridable Function GetIisVersion() As Integer?
        Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\InetStp", False)
            Dim majorVersion = key?.GetValue("MajorVersion")
            If majorVersion Is Nothing Then Return Nothing
            Return CInt(majorVersion)
        End Using
    End Function

    ''' <summary>
    ''' The full name ("site/application") of the application at /applicationName in any site, or
    ''' Nothing when there is none.
    ''' </summary>
    Public Overridable Function FindApplication(applicationName As String) As String
        Using manager = New ServerManager()
            For Each site In manager.Sites
                For Each application In site.Applications
                    If application.Path.Trim("/"c).Equals(applicationName, StringComparison.OrdinalIgnoreCase) Then
                        Return site.Name & application.Path
                    End If
                Next
            Next
        End Using
        Return Nothing
    End Function

End Class
