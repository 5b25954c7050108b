Imports System.Collections.Concurrent
Imports System.IO
Imports System.ServiceProcess
Imports FcFsMigration.Contracts

Partial Friend Class FcpAspUpgradeCommand
    Implements IMigrationCommand

    ''' <summary>
    ''' Checks run in a fixed order. A missing IIS or a missing application gives NeedNot, since
    ''' there is nothing to upgrade. A missing SQL Server or unmigrated databases give CanNot.
    ''' </summary>
    Public Async Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync
        Dim iisVersion = IisService.GetIisVersion()
        If Not iisVersion.HasValue Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.NeedNot, .Message = "IIS がインストールされていません。"}
        End If

        If IisService.FindApplication(FcpAspApplicationName) Is Nothing Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.NeedNot, .Message = FcpAspApplicationName & " がインストールされていません。"}
        End If

        If parameter.SqlServer.CurrentProductVersion Is Nothing Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.CanNot, .Message = "SQL Server がインストールされていません。"}
        End If

        Dim dbNames = Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)
        Dim isMigrated As Boolean = False
        ' One migrated database is enough, so the loop stops at the first one. If no databases are
        ' found, isMigrated stays False and the result is CanNot.
        For Each dbName In dbNames
            Dim mig = CreateBinaryMigration(parameter.ConnectionFactory.ServerInstance, dbName)
            If mig.IsMigrated() Then
                isMigrated = True
                Exit For
            End If
        Next

        If Not isMigrated Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.CanNot, .Message = "データベースが FILESTREAM 対応版に移行されていません。"}
        End If

        Return New CommandExecutability With {.Div = ExecutabilityDiv.Can}
    End Function

    ''' <summary>
    ''' Progress is reported as 10, 50 and 100 percent. If either step throws, the exception
    ''' propagates and 100 is never reported.
    ''' </summary>
    Public Async Function ExecuteAsync(parameter As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync
        progress.Report(New ProgressReport With {.ProcessedPercent = 10})
        Await InstallWebDeployAsync().ConfigureAwait(False)

        progress.Report(New ProgressReport With {.ProcessedPercent = 50})
        Await SyncFiles().ConfigureAwait(False)

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

End Class
