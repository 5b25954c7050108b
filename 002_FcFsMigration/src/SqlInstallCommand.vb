' Upgrades SQL Server by running the setup executable at GardeRioExePath, then restores the TCP
' port and the firewall rules. CanExecuteAsync gives NeedNot when the running server's major
' version already reaches the setup's, and CanNot when the old data directory holds no .mdf file.
' ExecuteAsync runs setup, refreshes the SqlServer state, and reuses CanExecuteAsync to see
' whether the upgrade took; only then does it apply the port and replace the firewall rules. A
' nonzero setup result other than cancellation comes back through ResultMessage and
' NeedToRestartOs instead of an exception.
Imports System.Text
Imports Unity

Class SqlInstallCommand

    Implements IMigrationCommand

    Friend DiContainer As IUnityContainer

    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage

    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    <Dependency>
    Protected Property FileService As FileService

    <Dependency>
    Protected Property ProcessService As ProcessService

    <Dependency>
    Protected Property RegistryService As RegistryService

    <Dependency>
    Protected Property DataAccessService As DataAccessService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertyInjectionContainer(Me)
    End Sub

    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        ' This is checked first, so an already upgraded server is NeedNot even if its old data
        ' files are gone.
        If parameter.SqlServer.CurrentProductVersionIsNewerOrEqual Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.NeedNot,
                .Message = "同じか、より新しいバージョンの SQL Server がインストールされています。"
            })
        End If

        ' Only the presence of at least one .mdf file directly in the old instance data directory
        ' is tested.
        If Not FileService.GetFiles(parameter.SqlServer.OldInstanceDataDirectory, "*.mdf").Any() Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.CanNot,
                .Message = "アップグレード元のデータベースファイルがありません。"
            })
        End If

        Return Task.FromResult(New CommandExecutability() With {
            .Div = ExecutabilityDiv.Can
        })

    End Function

    Public Async Function ExecuteAsync(context As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync
        ' Progress starts at 50 because the setup run is a single step with no finer reports.
        progress.Report(New ProgressReport With {.ProcessedPercent = 50})

        ' The new instance gets the same name the connection factory uses, on the drive given by
        ' NewSqlInstanceDrive.
        Dim arguments = $"/auto_start /edition=server /db_instance_drive={context.NewSqlInstanceDrive} /skip_fc_install /db_instance_name={context.ConnectionFactory.InstanceName}"

        LoggerHelper.Instance.WriteInfo($"GardeRio を起動します。{vbCrLf}""{context.GardeRioExePath}"" {arguments}")

        Dim executed = Me.ProcessService.Execute(context.GardeRioExePath, arguments)

        ' Exit code 2 is treated as cancellation and ends the command with an exception, skipping
        ' every later step.
        If executed.ExitCode = 2 Then
            Throw New Exception("SQL Server のインストールがキャンセルされました。")
        End If

        ' Any other nonzero code does not throw; the message and the restart flag go back to the
        ' caller, and execution goes on to the version check.
        If executed.ExitCode <> 0 Then
            Dim builder = New StringBuilder()

            builder.AppendLine("SQL Server のインストールが完了していません。")
            builder.AppendLine()
            builder.AppendLine("SQL Server のインストール中に再起動を求められた場合、")
            builder.AppendLine("再起動後にこのアップグレードプログラムが再度実行されます。")

            Me.ResultMessage = builder.ToString()
            Me.NeedToRestartOs = True
        End If

        ' Version and data path are read again from the server, so the check below and the
        ' firewall step see the state after setup, not the one read before it.
        Await context.SqlServer.FillCurrentAsync(context.ConnectionFactory).ConfigureAwait(False)

        ' Reusing CanExecuteAsync compares the refreshed CurrentProductVersion with
        ' NewProductVersion by major number.
        Dim executability = Await Me.CanExecuteAsync(context).ConfigureAwait(False)

        ' Only a server that is now new enough (NeedNot) has been installed; otherwise setup did not
        ' finish and the port and firewall steps wait for the run after the restart.
        If executability.Div <> ExecutabilityDiv.NeedNot Then
            Return
        End If

        ' A port of 0 or less means there is no port to restore. Otherwise the registry value is
        ' written under the new major version, and the instance is restarted afterwards.
        If context.SqlTcpPort > 0 Then
            Me.RegistryService.SetSqlServerTcpPort(context.SqlServer.CurrentProductVersion.Major, context.ConnectionFactory.InstanceName, context.SqlTcpPort)
            Me.DataAccessService.RestartSqlServer(context.ConnectionFactory.InstanceName)

            LoggerHelper.Instance.WriteInfo($"ポート設定復元：{context.SqlTcpPort}")
        End If

        Await UpdateFirewallAsync(context).ConfigureAwait(False)

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

    Private Async Function UpdateFirewallAsync(context As CommandParameter) As Task
        ' The rule's program path comes from the parent of the default data directory:
        ' C:\X\MSSQL\DATA gives C:\X\MSSQL, and Binn\Sqlservr.exe is appended to that.
        Dim instanceDir = New System.IO.DirectoryInfo(context.SqlServer.CurrentInstanceDataDirectory).Parent.FullName

        ' Two rules are written, one for each name, and both point at the same server executable.
        Await Me.UpdateFirewallAsync(instanceDir, "VeltaTixV6").ConfigureAwait(False)
        Await Me.UpdateFirewallAsync(instanceDir, "VeltaTixV6S").ConfigureAwait(False)
    End Function

    Private Async Function UpdateFirewallAsync(applicationDir As String, instanceName As String) As Task
        ' The old rule is deleted first so the add does not create a duplicate; the delete result
        ' is not checked, so a missing rule does not stop the add.
        Dim deleteArguments = $"advfirewall firewall del rule name=""SQL Server({instanceName})"""
        Dim deleteStartInfo = New ProcessStartInfo("netsh", deleteArguments) With {.UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Hidden}

        Await Me.ProcessService.ExecuteAsync(deleteStartInfo).ConfigureAwait(False)

        Dim builder = New StringBuilder()

        builder.AppendFormat("advfirewall firewall add rule name=""SQL Server({0})"" dir=in action=allow ", instanceName)
        ' The rule allows inbound traffic for that program on the private and domain profiles
        ' only.
        builder.AppendFormat("program=""{0}"" enable=yes profile=private,domain", System.IO.Path.Combine(applicationDir, "Binn\Sqlservr.exe"))

        Dim addStartInfo = New ProcessStartInfo("netsh", builder.ToString()) With {.UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Hidden}

        Dim executed = Await Me.ProcessService.ExecuteAsync(addStartInfo).ConfigureAwait(False)

        ' Only a failed add throws, and the netsh arguments are included in the message.
        If executed <> 0 Then
            Throw New Exception("Windows ファイアウォール設定の更新に失敗しました。" & vbCrLf & builder.ToString())
        End If
    End Function

End Class
