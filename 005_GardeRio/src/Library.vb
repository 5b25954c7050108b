' Works out where installer files live and checks the host before installing. The setup folder
' comes from settings. A relative value is resolved against the running assembly's directory, and
' that folder is the base for both the SQL Server and the native client setup directories. The
' architecture check picks the native client subfolder, and a registry release number is compared
' against a fixed minimum.
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection

Public Class Library

    Public Shared Function isRunning64bit() As Boolean
        Dim env_processor_arch As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        ' A 32-bit process on 64-bit Windows sees "x86" here. The second variable then holds the
        ' host's real architecture, so both are checked before answering False.
        If env_processor_arch IsNot Nothing AndAlso env_processor_arch <> "x86" Then
            Return True
        End If

        Dim env_6432 As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432")
        If env_6432 IsNot Nothing AndAlso env_6432 <> "x86" Then
            Return True
        End If

        Return False
    End Function

    Public Shared Function installedDotNetFramework452() As Boolean
        Dim regValue As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release", "default")
        ' A missing value yields the supplied "default" string, and a missing key yields Nothing.
        ' Neither is an Integer, so both count as 0 and the check returns False.
        Dim installedVer As Integer = If(TypeOf regValue Is Integer, CType(regValue, Integer), 0)
        ' Any release value of at least 379893 passes, so newer installs also return True.
        Return installedVer >= 379893
    End Function

    Public Shared Function GetSqlServerSetupDir() As String
        Dim setupBase As String = GetSetupFolder()
        ' If setup.exe sits directly in the base folder, that folder is used. Otherwise the fixed
        ' subfolder under it is assumed, whether or not that subfolder exists.
        If (IO.File.Exists(Path.Combine(setupBase, "setup.exe"))) Then
            Return setupBase
        Else
            Return Path.Combine(setupBase, "SQLEXPR_x64_JPN")
        End If
    End Function

    Public Shared Function GetSqlNativeClientSetupDir() As String
        Dim dir As String = GetSetupFolder()
        dir = Path.Combine(dir, "NativeClient")
        If (isRunning64bit()) Then
            Return Path.Combine(dir, "x64")
        Else
            Return Path.Combine(dir, "x86")
        End If
    End Function

    Private Shared Function GetSetupFolder() As String
        Dim setupBase As String = My.Settings.SetupFolder
        If (Not IO.Path.IsPathRooted(setupBase)) Then
            ' A relative setting is resolved against the assembly's own folder rather than the
            ' current working directory, so launching from another directory still finds the
            ' files.
            setupBase = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), setupBase)
        End If
        Return setupBase
    End Function

    Private Sub test()
        installedDotNetFramework452()

    End Sub

End Class
