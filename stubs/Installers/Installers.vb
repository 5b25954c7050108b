' Stand-in for the installers GardeRio starts, which cannot be had here. One console program
' plays the role of the name it is started under:
'   setup.exe                   SQL Server setup (its build carries a SQL Server product version);
'                               /ACTION=Install creates <INSTANCEDIR>\MSSQL<major>.<INSTANCENAME>
'                               and its registry key ...\SuperSocketNetLib\Tcp\IPAll (dynamic port);
'                               /Action=Uninstall stops the instance's service (through the service
'                               manager, so the service stand-in must lie beside it)
'   SQLEXPR_x64_JPN.exe         the packed SQL Server setup: /x:folder lays setup.exe there
'   NDP452-KB2901907-...        the .NET Framework 4.5.2 installer: writes the Release value
'   VeltaTix*.exe               the VeltaTix installer
'   cmd.exe (%ComSpec%)         /c command args: runs the command found beside it
'   msiexec.exe                 /i package: exit code 1619 when the package is missing
'   net.exe                     net start NAME: starts the service through the service manager
'                               (the service stand-in beside it); exit code 2 when it cannot
' Each appends its role and arguments to the file INSTALLERS_LOG (default installers.log beside
' it) and exits with INSTALLERS_EXIT_<ROLE> when that is set (ROLE: SETUP, EXTRACT, DOTNET,
' VELTATIX, CMD, MSIEXEC, NET).
Imports System.IO
Imports Microsoft.Win32

Module Installers
    Function Main(args As String()) As Integer
        Dim self As String = Reflection.Assembly.GetEntryAssembly().Location
        ' Started as "dir\name.exe" without MONO_IOMAP: the name follows the last separator.
        Dim name As String = Path.GetFileName(self.Replace("\"c, "/"c)).ToLowerInvariant()
        Dim role As String =
            If(name.StartsWith("setup"), "SETUP",
            If(name.StartsWith("sqlexpr"), "EXTRACT",
            If(name.StartsWith("ndp"), "DOTNET",
            If(name.StartsWith("veltatix"), "VELTATIX",
            If(name.StartsWith("cmd"), "CMD",
            If(name.StartsWith("msiexec"), "MSIEXEC",
            If(name.StartsWith("net"), "NET", "UNKNOWN")))))))

        Dim logPath As String = Environment.GetEnvironmentVariable("INSTALLERS_LOG")
        If String.IsNullOrEmpty(logPath) Then logPath = Path.Combine(Path.GetDirectoryName(self), "installers.log")
        File.AppendAllText(logPath, role & " " & String.Join(" ", args.Select(Function(a) If(a.Contains(" "), """" & a & """", a))) & Environment.NewLine)

        Dim exitCode As Integer = 0
        Dim forced As String = Environment.GetEnvironmentVariable("INSTALLERS_EXIT_" & role)
        If Not String.IsNullOrEmpty(forced) Then exitCode = CInt(forced)

        Select Case role
            Case "SETUP"
                If exitCode = 0 AndAlso String.Equals(SwitchValue(args, "ACTION"), "Install", StringComparison.OrdinalIgnoreCase) Then
                    Dim major As String = FileVersionInfo.GetVersionInfo(self).FileMajorPart.ToString()
                    Dim instanceDirName As String = "MSSQL" & major & "." & SwitchValue(args, "INSTANCENAME").ToUpperInvariant()
                    Directory.CreateDirectory(Path.Combine(SwitchValue(args, "INSTANCEDIR"), instanceDirName))
                    Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server\" & instanceDirName & "\MSSQLServer\SuperSocketNetLib\Tcp\IPAll", "TcpDynamicPorts", "0")
                ElseIf exitCode = 0 AndAlso String.Equals(SwitchValue(args, "ACTION"), "Uninstall", StringComparison.OrdinalIgnoreCase) Then
                    StopInstance(SwitchValue(args, "INSTANCENAME"))
                End If
            Case "EXTRACT"
                Dim folder As String = SwitchValue(args, "x", ":"c)
                If exitCode = 0 AndAlso folder IsNot Nothing Then
                    Directory.CreateDirectory(folder)
                    File.Copy(self, Path.Combine(folder, "setup.exe"), True)
                End If
            Case "DOTNET"
                If exitCode = 0 Then
                    Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release", 379893, RegistryValueKind.DWord)
                End If
            Case "CMD"
                ' cmd /c "command args": the command is taken from this folder.
                Dim line As String = String.Join(" ", args.SkipWhile(Function(a) Not a.Equals("/c", StringComparison.OrdinalIgnoreCase)).Skip(1)).Trim()
                Dim space As Integer = (line & " ").IndexOf(" "c)
                Dim info As New ProcessStartInfo(Path.Combine(Path.GetDirectoryName(self), line.Substring(0, space) & ".exe"), line.Substring(Math.Min(space, line.Length)))
                info.UseShellExecute = False
                Using p As Process = Process.Start(info)
                    p.WaitForExit()
                    If String.IsNullOrEmpty(forced) Then exitCode = p.ExitCode
                End Using
            Case "MSIEXEC"
                ' ERROR_INSTALL_PACKAGE_OPEN_FAILED
                If exitCode = 0 AndAlso Not File.Exists(If(SwitchValue(args, "i", separate:=True), "")) Then exitCode = 1619
            Case "NET"
                ' Only "net start NAME" is understood; a service that cannot be started gives 2, as on Windows.
                If exitCode = 0 Then
                    Try
                        If args.Length <> 2 OrElse Not args(0).Equals("start", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("net " & String.Join(" ", args))
                        Using service As New ServiceProcess.ServiceController(args(1))
                            service.Start()
                        End Using
                    Catch ex As Exception
                        Console.Error.WriteLine(ex.Message)
                        exitCode = 2
                    End Try
                End If
        End Select
        Return exitCode
    End Function

    ''' <summary>Stops the instance's SQL Server service, as uninstalling removes it.</summary>
    Private Sub StopInstance(instanceName As String)
        Dim serviceName As String = If(String.Equals(instanceName, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase), instanceName, "MSSQL$" & instanceName)
        Using service As New ServiceProcess.ServiceController(serviceName)
            If service.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then service.Stop()
        End Using
    End Sub

    ''' <summary>The value of /name=value (or /name:value), or of "/name value" when separate.</summary>
    Private Function SwitchValue(args As String(), name As String, Optional sep As Char = "="c, Optional separate As Boolean = False) As String
        For i As Integer = 0 To args.Length - 1
            If separate Then
                If args(i).Equals("/" & name, StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < args.Length Then Return args(i + 1)
            ElseIf args(i).StartsWith("/" & name & sep, StringComparison.OrdinalIgnoreCase) Then
                Return args(i).Substring(name.Length + 2)
            End If
        Next
        Return Nothing
    End Function
End Module
