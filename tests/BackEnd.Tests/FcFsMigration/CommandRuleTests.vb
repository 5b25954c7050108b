Imports System.IO
Imports FcFsMigration
Imports Xunit

' The rules the SQL Server commands decide by (CanExecuteAsync), without a server.
<Collection("FcFsMigration")>
Public Class FcFsMigrationCommandRuleTests
    ' These tests block on the commands' tasks; with Mono's small pool on two cores that starved the
    ' timers of the dialog tests running beside them (ZalteRo's ProgressDialog), so the pool starts
    ' wider.
    Shared Sub New()
        ' The static constructor runs once before the class is first used, so every test in this
        ' class already sees a minimum of eight worker and eight I/O completion threads.
        Threading.ThreadPool.SetMinThreads(8, 8)
    End Sub

    ''' <summary>
    ''' Builds a parameter for rule tests only: a Nothing version string leaves that version as
    ''' Nothing instead of being parsed. The factory names an instance that no test here connects
    ''' to, so each case is decided by the two versions and the data directory passed in.
    ''' </summary>
    Private Shared Function Parameter(current As String, [new] As String, Optional oldDataDirectory As String = Nothing) As CommandParameter
        Return New CommandParameter With {
            .ConnectionFactory = New ConnectionFactory("localhost\VELTATIXV6", "sa", "x"),
            .SqlServer = New SqlServerProperty With {
                .CurrentProductVersion = If(current Is Nothing, Nothing, Version.Parse(current)),
                .NewProductVersion = If([new] Is Nothing, Nothing, Version.Parse([new])),
                .OldInstanceDataDirectory = oldDataDirectory}}
    End Function

    <Fact>
    Public Sub VersionRulesCompareMajorsOnly()
        ' 12.0.2000.8 against 12.5.1 counts as newer or equal even though 12.0 is below 12.5,
        ' because both majors are 12. Major 11 against 12 does not count.
        Assert.True(Parameter("12.0.2000.8", "12.5.1").SqlServer.CurrentProductVersionIsNewerOrEqual)
        Assert.False(Parameter("11.0.7001", "12.0.1").SqlServer.CurrentProductVersionIsNewerOrEqual)
        ' With no new version set, even a current 15.0.1 yields False.
        Assert.False(Parameter("15.0.1", Nothing).SqlServer.CurrentProductVersionIsNewerOrEqual)
        ' These two cases place the FILESTREAM line between majors 11 and 12.
        Assert.False(Parameter("11.0.7001", Nothing).SqlServer.CurrentProductVersionSupportsFilestream)
        Assert.True(Parameter("12.0.1", Nothing).SqlServer.CurrentProductVersionSupportsFilestream)
        ' The architecture is read from the version description text: "(Intel X86)" gives False
        ' and "(X64)" gives True.
        Dim sqlServer As New SqlServerProperty With {.CurrentVersionDescription = "Microsoft SQL Server 2014 - 12.0.2000.8 (Intel X86) "}
        Assert.False(sqlServer.CurrentArchitectureIs64Bit)
        sqlServer.CurrentVersionDescription = "Microsoft SQL Server 2014 - 12.0.2000.8 (X64) "
        Assert.True(sqlServer.CurrentArchitectureIs64Bit)
    End Sub

    <Fact>
    Public Sub UninstallIsNeededOnlyForAnOlderInstalledServer()
        Dim command As New SqlUninstallCommand()
        ' No current version, or equal majors, means no uninstall. Only the older current major 11
        ' against a new 12 gives Can.
        Assert.Equal(ExecutabilityDiv.NeedNot, command.CanExecuteAsync(Parameter(Nothing, "12.0.1")).Result.Div)
        Assert.Equal(ExecutabilityDiv.NeedNot, command.CanExecuteAsync(Parameter("12.0.1", "12.0.1")).Result.Div)
        Assert.Equal(ExecutabilityDiv.Can, command.CanExecuteAsync(Parameter("11.0.1", "12.0.1")).Result.Div)
    End Sub

    <Fact>
    Public Sub InstallNeedsOldDatabaseFilesUnlessTheServerIsNewEnough()
        Dim dataDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fcfs-data-" & Guid.NewGuid().ToString("N"))).FullName
        Dim command As New SqlInstallCommand()
        ' A server already at the new major needs no install, whatever the data directory holds.
        Assert.Equal(ExecutabilityDiv.NeedNot, command.CanExecuteAsync(Parameter("12.0.1", "12.0.1", dataDirectory)).Result.Div)
        ' An older server cannot be installed over while its data directory has no .mdf file. The
        ' same holds when the directory does not exist.
        Assert.Equal(ExecutabilityDiv.CanNot, command.CanExecuteAsync(Parameter("11.0.1", "12.0.1", dataDirectory)).Result.Div)
        Assert.Equal(ExecutabilityDiv.CanNot, command.CanExecuteAsync(Parameter("11.0.1", "12.0.1", dataDirectory & "-missing")).Result.Div)
        File.WriteAllText(Path.Combine(dataDirectory, "VeltaTix.mdf"), "")
        ' With one .mdf present the install can run, both for an older server and when no current
        ' version is known.
        Assert.Equal(ExecutabilityDiv.Can, command.CanExecuteAsync(Parameter("11.0.1", "12.0.1", dataDirectory)).Result.Div)
        Assert.Equal(ExecutabilityDiv.Can, command.CanExecuteAsync(Parameter(Nothing, "12.0.1", dataDirectory)).Result.Div)
    End Sub

    <Fact>
    Public Sub BinaryMigrationRefusesAServerWithoutFilestream()
        ' Major 11 is below the FILESTREAM line, so the command refuses and its message names
        ' FILESTREAM.
        Dim result = New BinaryMigrationCommand().CanExecuteAsync(Parameter("11.0.7001", "12.0.1")).Result
        Assert.Equal(ExecutabilityDiv.CanNot, result.Div)
        Assert.Contains("FILESTREAM", result.Message)
    End Sub

    ' The TCP port saved at the start is read from the key where SqlInstallCommand restores it.
    <Fact>
    Public Sub SavedTcpPortIsReadWhereItIsRestored()
        ' The process id in the instance name keeps runs on one machine from sharing registry
        ' keys.
        Dim instance = "FCFSTEST" & Process.GetCurrentProcess().Id
        Dim instanceKey = "SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL99." & instance
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(instanceKey & "\MSSQLServer\SuperSocketNetLib\Tcp\IPAll")
            ' A dynamic port of 49152 is seeded so the test can show that setting a fixed port
            ' clears it.
            key.SetValue("TcpDynamicPorts", "49152")
        End Using
        Try
            Dim registry As New RegistryService()
            ' The setter takes the major and the instance name separately, while the getter takes
            ' the joined "MSSQL99.<instance>" name. The round trip below passes only if both reach
            ' the same IPAll key.
            registry.SetSqlServerTcpPort(99, instance, 14330)
            Assert.Equal(14330, registry.GetSqlServerTcpPort("MSSQL99." & instance))
            ' After the fixed port is set, TcpDynamicPorts reads back as an empty string rather
            ' than 49152.
            Assert.Equal("", registry.GetLocalMachineValue(instanceKey & "\MSSQLServer\SuperSocketNetLib\Tcp\IPAll", "TcpDynamicPorts"))
        Finally
            ' The Finally removes the key tree even when an assertion fails; False means a tree
            ' that is already gone raises no error.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(instanceKey, False)
        End Try
    End Sub

End Class
