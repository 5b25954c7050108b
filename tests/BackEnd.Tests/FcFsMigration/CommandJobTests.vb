Imports System.Data.SqlClient
Imports System.IO
Imports FcFsMigration
Imports Unity
Imports Xunit

' The SQL Server commands run through their own code against the SQL Server stand-in, whose
' service the service-manager stand-in reports (BACKEND_SERVICES).
<Collection("FcFsMigration")>
Public Class FcFsMigrationCommandJobTests
    Implements IClassFixture(Of SqlServerFixture), IDisposable

    Private ReadOnly sql As SqlServerFixture
    Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fcfs-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub New(fixture As SqlServerFixture)
        sql = fixture
        File.WriteAllText(Path.Combine(work, "services.ini"), $"[MSSQL${sql.Instances(0)}]{vbLf}address = 127.0.0.1:{sql.Port}{vbLf}")
        Environment.SetEnvironmentVariable("BACKEND_SERVICES", Path.Combine(work, "services.ini"))
        ZalteRo.My.MySettings.Default("SqlUserId") = sql.UserId
        ZalteRo.My.MySettings.Default("SqlPassword") = sql.Password
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    Friend Class Recorder
        Implements IProgress(Of ProgressReport)
        Public ReadOnly Reports As New List(Of String)
        Public Sub Report(value As ProgressReport) Implements IProgress(Of ProgressReport).Report
            Reports.Add($"{value.ProcessedPercent} {value.Message}".Trim())
        End Sub
    End Class

    ''' <summary>As the program start builds it: the instance's factory and the filled server properties.</summary>
    Private Function CreateParameter() As CommandParameter
        Dim factory As New ConnectionFactory(sql.InstanceDataSourceWithPort(), sql.UserId, sql.Password)
        UnityHelper.Container.RegisterInstance(factory)
        Dim sqlServer As New SqlServerProperty()
        Assert.True(sqlServer.FillCurrentAsync(factory).Result)
        Return New CommandParameter With {.ConnectionFactory = factory, .SqlServer = sqlServer, .KeepOldBinary = True}
    End Function

    ''' <summary>A database made from the shipped script, with a K_管理情報 row at the version and two rows in T_バイナリ.</summary>
    Private Sub CreateVeltaTixDatabase(name As String, version As String)
        sql.CreateFromScript(name)
        sql.Execute(name, $"INSERT INTO [K_管理情報] ([居宅版_最新バージョン番号]) VALUES (N'{version}'); " &
                    "INSERT INTO [T_バイナリ] ([更新キー], [ファイル名], [キー], [データ]) VALUES (NEWID(), N'a.txt', N'1', 0x4142), (NEWID(), N'b.txt', N'2', 0x43)")
    End Sub

    ' Job 4: FILESTREAM goes on for the instance and each database of version 7 or later that is
    ' not migrated yet, whose T_バイナリ moves to T_バイナリ_FS; the older one is left alone.
    <Fact>
    Public Sub BinaryMigrationMovesEachVersion7DatabaseToFilestream()
        Dim current = "居宅" & Guid.NewGuid().ToString("N").Substring(0, 6), old = "旧版" & Guid.NewGuid().ToString("N").Substring(0, 6)
        CreateVeltaTixDatabase(current, "7.1.000")
        CreateVeltaTixDatabase(old, "6.5.000")
        sql.Execute("master", "EXEC sp_configure 'filestream access level', 2; RECONFIGURE")
        Dim parameter = CreateParameter()
        Dim command As New BinaryMigrationCommand()
        Assert.Equal(ExecutabilityDiv.Can, command.CanExecuteAsync(parameter).Result.Div)

        Dim recorder As New Recorder()
        command.ExecuteAsync(parameter, recorder).Wait()

        Assert.Equal({"5", "10", "10 データベース処理開始：" & current, "10 データベース処理終了：" & current, "100"}, recorder.Reports)
        Assert.Equal(2, CInt(sql.Scalar(current, "SELECT COUNT(*) FROM [T_バイナリ_FS]")))
        Assert.Equal(1, CInt(sql.Scalar(current, "SELECT COUNT(*) FROM sys.database_files WHERE type = 2")))
        Assert.Equal(0, CInt(sql.Scalar(old, "SELECT COUNT(*) FROM sys.database_files WHERE type = 2")))
        Assert.Equal(ExecutabilityDiv.NeedNot, command.CanExecuteAsync(parameter).Result.Div)
    End Sub

    ''' <summary>Runs the action with these environment variables and working directory, then puts them back.</summary>
    Private Shared Sub WithEnvironment(env As IDictionary(Of String, String), directory As String, action As Action)
        Dim saved = env.Keys.ToDictionary(Function(k) k, Function(k) Environment.GetEnvironmentVariable(k))
        Dim cwd = Environment.CurrentDirectory
        Try
            For Each pair In env
                Environment.SetEnvironmentVariable(pair.Key, pair.Value)
            Next
            Environment.CurrentDirectory = directory
            action()
        Finally
            Environment.CurrentDirectory = cwd
            For Each pair In saved
                Environment.SetEnvironmentVariable(pair.Key, pair.Value)
            Next
        End Try
    End Sub

    ' Job 2: the bootstrap setup.exe of the installed version (Program Files is "" under Mono, so
    ' its folder is found from the working directory) uninstalls the instance.
    <Fact>
    Public Sub UninstallRunsTheBootstrapSetupForTheInstance()
        Dim parameter = CreateParameter()
        parameter.SqlServer.NewProductVersion = New Version(16, 0)
        Dim command As New SqlUninstallCommand()
        Assert.Equal(ExecutabilityDiv.Can, command.CanExecuteAsync(parameter).Result.Div)
        ' Without MONO_IOMAP the folder name holds the backslashes, while Process.Start reads them as
        ' separators (a link gives that path too) and wants the exec bit.
        Dim bootstrap = Path.Combine(work, "Microsoft SQL Server\150\Setup Bootstrap", "SQLServer2019")
        Directory.CreateDirectory(bootstrap)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Installers.exe"), Path.Combine(bootstrap, "setup.exe"))
        Process.Start("chmod", "+x """ & Path.Combine(bootstrap, "setup.exe") & """").WaitForExit()
        Directory.CreateDirectory(Path.Combine(work, "Microsoft SQL Server", "150"))
        Process.Start("ln", $"-s ""{Path.GetDirectoryName(bootstrap)}"" ""{Path.Combine(work, "Microsoft SQL Server", "150", "Setup Bootstrap")}""").WaitForExit()
        Dim log = Path.Combine(work, "installers.log")

        WithEnvironment(New Dictionary(Of String, String) From {{"INSTALLERS_LOG", log}}, work,
                        Sub() command.ExecuteAsync(parameter, New Recorder()).Wait())

        Assert.Equal({$"SETUP /Q /Action=Uninstall /FEATURES=SQL /INSTANCENAME={sql.Instances(0)}"}, File.ReadAllLines(log))
    End Sub

    ' Job 3: GardeRio.exe installs the server (its setup stand-in is version 14; the service starts
    ' a stand-in of version 14, so the re-check finds the new server), the saved port is restored
    ' and the instance restarts through the service manager (stop, then start), and the firewall
    ' rules of both instances are replaced through netsh.
    <Fact>
    Public Sub InstallRunsGardeRioThenRestartsTheServerAndUpdatesTheFirewall()
        Dim instance = "R" & Process.GetCurrentProcess().Id, data = Path.Combine(work, "data"), pids = Path.Combine(work, "pids")
        Dim port = SqlServerFixture.FreePort()
        File.AppendAllText(Path.Combine(work, "services.ini"), SqlServerFixture.ServiceSection(instance, port, data, pids, "14.0.1000.169"))
        Dim ipAll = $"SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL14.{instance}\MSSQLServer\SuperSocketNetLib\Tcp\IPAll"
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ipAll).Dispose() ' as the setup creates it
        Using home As New GardeRioTests.GardeRioHome()
            Dim factory As New ConnectionFactory($"localhost\{instance},{port}", sql.UserId, sql.Password)
            UnityHelper.Container.RegisterInstance(factory)
            Dim parameter As New CommandParameter With {.ConnectionFactory = factory, .SqlServer = New SqlServerProperty(), .SqlTcpPort = port,
                                                         .GardeRioExePath = Path.Combine(home.Dir, "GardeRio.exe"), .NewSqlInstanceDrive = "C"}
            Dim netsh = Directory.CreateDirectory(Path.Combine(work, "bin")).FullName
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "netsh.exe"), Path.Combine(netsh, "netsh"))
            Process.Start("chmod", "+x """ & Path.Combine(netsh, "netsh") & """").WaitForExit()
            Dim rules = Path.Combine(work, "rules.txt")
            File.WriteAllLines(rules, {"name=SQL Server(VeltaTixV6)" & vbTab & "program=old"})
            home.Env("PATH") = netsh & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
            home.Env("NETSH_RULES_FILE") = rules
            Dim command As New SqlInstallCommand()

            Try
                WithEnvironment(home.Env, home.Dir,
                                Sub()
                                    parameter.SqlServer.FillNewAsync(parameter.ConnectionFactory, parameter.GardeRioExePath, data).Wait()
                                    command.ExecuteAsync(parameter, New Recorder()).Wait()
                                End Sub)

                Assert.Equal(New Version(14, 0, 1000, 169), parameter.SqlServer.NewProductVersion)
                Assert.Contains($"/INSTANCENAME={instance} ", home.Log.Single(Function(l) l.StartsWith("SETUP")) & " ")
                Assert.Equal(port.ToString(), Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ipAll).GetValue("TcpPort"))
                Assert.Equal(2, File.ReadAllLines(pids).Length) ' started by the first check, then again by the restart
                Dim program = Path.Combine(work, "Binn\Sqlservr.exe")
                Assert.Equal({$"name=SQL Server(VeltaTixV6){vbTab}dir=in{vbTab}action=allow{vbTab}program={program}{vbTab}enable=yes{vbTab}profile=private,domain",
                              $"name=SQL Server(VeltaTixV6S){vbTab}dir=in{vbTab}action=allow{vbTab}program={program}{vbTab}enable=yes{vbTab}profile=private,domain"}, File.ReadAllLines(rules))
                Assert.False(command.NeedToRestartOs)
            Finally
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree($"SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL14.{instance}", False)
                If File.Exists(pids) Then Process.GetProcessById(CInt(File.ReadAllLines(pids).Last())).Kill()
            End Try
        End Using
    End Sub

    ' Job 3's failures: exit code 2 cancels; another code asks for a restart, and while the server
    ' is still the old one the port and firewall steps wait (no netsh is on PATH here).
    <Fact>
    Public Sub InstallCancelsOnExitCode2AndWaitsForTheRestartOnOtherFailures()
        Dim parameter = CreateParameter()
        parameter.SqlServer.NewProductVersion = New Version(16, 0)
        parameter.SqlServer.OldInstanceDataDirectory = sql.DataDirectory
        parameter.GardeRioExePath = Path.Combine(work, "gardeRio-result.exe")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Installers.exe"), parameter.GardeRioExePath)
        Dim env As New Dictionary(Of String, String) From {{"INSTALLERS_LOG", Path.Combine(work, "installers.log")}, {"INSTALLERS_EXIT_UNKNOWN", "2"}}
        Dim command As New SqlInstallCommand()

        WithEnvironment(env, work, Sub() Assert.Contains("キャンセル", Assert.ThrowsAny(Of Exception)(Sub() command.ExecuteAsync(parameter, New Recorder()).Wait()).InnerException.Message))
        Assert.False(command.NeedToRestartOs)

        env("INSTALLERS_EXIT_UNKNOWN") = "1"
        WithEnvironment(env, work, Sub() command.ExecuteAsync(parameter, New Recorder()).Wait())
        Assert.True(command.NeedToRestartOs)
        Assert.Contains("再起動後にこのアップグレードプログラムが再度実行されます。", command.ResultMessage)
    End Sub

    ''' <summary>
    ''' Starts the tool as stubs/Netsh/fcfsmigration.sh lays it (beside GardeRio.exe and the
    ''' stand-ins) in home, pointed at the fixture's instance, on a private X display where every
    ''' second each window's name is noted and OK is clicked. HOME is home too (the RunOnce key, user
    ''' settings and log stay there). Returns the exit code and the window names seen.
    ''' </summary>
    Private Async Function RunStartScript(home As String, env As IDictionary(Of String, String), Optional instance As String = Nothing) As Task(Of (ExitCode As String, Seen As String()))
        Dim config = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FcFsMigration.exe.config"))
        For Each setting In config.Descendants("setting")
            Select Case setting.@name
                Case "SqlServerInstance" : setting.<value>.Single().Value = If(instance, sql.InstanceDataSourceWithPort())
                Case "SqlPassword" : setting.<value>.Single().Value = sql.Password
            End Select
        Next
        config.Save(Path.Combine(home, "FcFsMigration.exe.config"))
        File.WriteAllText(Path.Combine(home, "drive.sh"),
            """$@"" & pid=$!" & vbLf &
            "while kill -0 $pid; do sleep 1" & vbLf &
            "  for w in $(xdotool search --onlyvisible --name .); do xdotool getwindowname $w; done >> seen.txt" & vbLf &
            "  for w in $(xdotool search --onlyvisible --name '^OK$'); do xdotool mousemove --window $w 5 5 click 1; done" & vbLf &
            "done 2>/dev/null" & vbLf &
            "wait $pid; echo $? > rc" & vbLf)
        Dim script = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(script, "stubs/Netsh/fcfsmigration.sh"))
            script = Path.GetDirectoryName(script)
        End While
        Dim info As New ProcessStartInfo("xvfb-run", $"-a sh drive.sh sh ""{Path.Combine(script, "stubs/Netsh/fcfsmigration.sh")}""") With {.UseShellExecute = False, .WorkingDirectory = home}
        info.EnvironmentVariables("FCFS_HOME") = home
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("BACKEND_SERVICES") = Path.Combine(work, "services.ini")
        For Each pair In env
            info.EnvironmentVariables(pair.Key) = pair.Value
        Next
        ' Awaited, not waited for: the test holds no pool thread while the program runs.
        Dim exited As New TaskCompletionSource(Of Boolean)
        Using p As New Process With {.StartInfo = info, .EnableRaisingEvents = True}
            AddHandler p.Exited, Sub() exited.TrySetResult(True)
            p.Start()
            If Await Task.WhenAny(exited.Task, Task.Delay(120000)) IsNot exited.Task Then p.Kill()
        End Using
        Return (File.ReadAllText(Path.Combine(home, "rc")).Trim(), File.ReadAllLines(Path.Combine(home, "seen.txt")))
    End Function

    ' Job 1: the program, started by its script, finds both SQL Server commands not needed (the
    ' running stand-in is 15, GardeRio's setup 14), migrates the version 7 database in its progress
    ' dialog, and stops at the first command that cannot run (no bundle), showing its message
    ' until the user clicks OK.
    <Fact>
    Public Async Function ProgramStartRunsTheCommandsInOrderAndShowsTheirMessages() As Task
        Dim database = "起動" & Guid.NewGuid().ToString("N").Substring(0, 6)
        CreateVeltaTixDatabase(database, "7.2.000")
        sql.Execute("master", "EXEC sp_configure 'filestream access level', 2; RECONFIGURE")
        Dim home = Directory.CreateDirectory(Path.Combine(work, "home")).FullName

        Dim run = Await RunStartScript(home, New Dictionary(Of String, String))

        Assert.Equal("1", run.ExitCode)
        Assert.Contains("アップデート用のクライアントプログラムが配置されていません。", run.Seen)
        Assert.Equal(2, CInt(sql.Scalar(database, "SELECT COUNT(*) FROM [T_バイナリ_FS]")))
        Assert.False(File.Exists(Path.Combine(home, "installers.log")))
    End Function

    ' Job 1 to its end: with a bundle, a client folder in "C:\" and IIS laid as the README says, the
    ' script's run goes through all six commands: the client zip is copied and stored, the web
    ' application synced, and the tool ends with its completion message.
    <Fact>
    Public Async Function StartScriptRunsAllSixCommandsToTheEnd() As Task
        Dim database = "全件" & Guid.NewGuid().ToString("N").Substring(0, 6)
        CreateVeltaTixDatabase(database, "7.1.000")
        sql.Execute("master", "EXEC sp_configure 'filestream access level', 2; RECONFIGURE")
        Dim home = Directory.CreateDirectory(Path.Combine(work, "home")).FullName
        Dim client = Directory.CreateDirectory(Path.Combine(home, "C:\", "VeltaTixVer7_A")).FullName, site = Directory.CreateDirectory(Path.Combine(work, "site")).FullName
        File.WriteAllText(Path.Combine(client, "VeltaTixV7.exe"), "")
        Dim bundle = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FcFsMigration2", "TestData", "Bundle")
        Directory.CreateDirectory(Path.Combine(home, "Bundle"))
        For Each f In Directory.GetFiles(bundle)
            File.Copy(f, Path.Combine(home, "Bundle", Path.GetFileName(f)))
        Next
        Dim inetStp = Directory.CreateDirectory(Path.Combine(home, "registry/LocalMachine/software/microsoft/inetstp")).FullName
        File.WriteAllText(Path.Combine(inetStp, "values.xml"), "<values><value name=""MajorVersion"" type=""int"">10</value></values>")
        File.WriteAllText(Path.Combine(work, "iis.ini"), "Default Web Site/fcportable_asp_v2 = " & site)

        Dim run = Await RunStartScript(home, New Dictionary(Of String, String) From {{"BACKEND_IIS", Path.Combine(work, "iis.ini")}})

        Assert.Equal("0", run.ExitCode)
        Assert.Contains("アップグレードが完了しました。", run.Seen)
        Assert.True(File.Exists(Path.Combine(client, "VeltaTixKyotakuEx.zip")))
        Assert.Equal("7.2.000", sql.Scalar(database, "SELECT [居宅版_最新バージョン番号] FROM [K_管理情報]"))
        Assert.True(File.Exists(Path.Combine(site, "Web.config")))
    End Function

    ' Job 1's restart path: against an old server (12.0, uninstalled first) GardeRio fails (its
    ' extractor), so the tool registers itself under RunOnce, in the key the script lays as Windows
    ' has it, and ends with the restart message.
    <Fact>
    Public Async Function StartScriptRegistersARestartWhenGardeRioFails() As Task
        Dim instance = "O" & Process.GetCurrentProcess().Id, data = Path.Combine(work, "data"), pids = Path.Combine(work, "pids"), port = SqlServerFixture.FreePort()
        File.AppendAllText(Path.Combine(work, "services.ini"), SqlServerFixture.ServiceSection(instance, port, data, pids, "12.0.2000.8"))
        Dim home = Directory.CreateDirectory(Path.Combine(work, "home")).FullName
        ' The old server's database file (an empty SQLite file to the stand-in); the tool starts the service itself.
        File.WriteAllBytes(Path.Combine(Directory.CreateDirectory(data).FullName, "旧.mdf"), {})
        Try
            Dim run = Await RunStartScript(home, New Dictionary(Of String, String) From {{"FCFS_SQL_VERSION", "12.0"}, {"INSTALLERS_EXIT_EXTRACT", "1"}}, $"localhost\{instance},{port}")

            Assert.Equal("0", run.ExitCode)
            Assert.Contains("SQL Server のインストールが完了していません。", run.Seen)
            Assert.Contains(Path.Combine(home, "FcFsMigration.exe"), File.ReadAllText(Path.Combine(home, ".mono/registry/CurrentUser/software/microsoft/windows/currentversion/runonce/values.xml")))
        Finally
            If File.Exists(pids) Then Process.GetProcessById(CInt(File.ReadAllLines(pids).Last())).Kill()
        End Try
    End Function

End Class
