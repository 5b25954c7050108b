Imports System.IO

''' <summary>
''' Facts about the running operating system.
''' </summary>
Friend Class EnvironmentService

    Public Overridable ReadOnly Property Is64BitOperatingSystem As Boolean
        Get
            Return Environment.Is64BitOperatingSystem
        End Get
    End Property

    ''' <summary>
    ''' The 64-bit system folder even from a 32-bit process (Sysnative skips the WOW64 redirection).
    ''' </summary>
    Public Overridable Function GetNativeSystemDirectory() As String
        If Environment.Is64BitOperatingSystem AndAlso Not Environment.Is64BitProcess Then
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Sysnative")
        End If
        Return Environment.SystemDirectory
    End Function

End Class
