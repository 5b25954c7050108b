Imports System.Threading.Tasks

Friend Class BinaryMigrationCommand
    Implements IMigrationCommand

    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage

    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    ''' <summary>
    ''' MigrateToFilestreamAsync builds a new migrator through this delegate on each call.
    ''' </summary>
    Private Property CreateBinaryMigration As Func(Of ConnectionFactory, Boolean, BinaryTableMigrator) = Function(connectionFactory, [readOnly]) New BinaryTableMigrator(connectionFactory, [readOnly])

    Public Async Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync
        ' An unsupported version blocks regardless of the databases, and NeedNot is returned only
        ' when databases exist but none is left to migrate.
        If Not parameter.SqlServer.CurrentProductVersionSupportsFilestream Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.CanNot,
                .Message = "SQL Server が FILESTREAM に対応していないバージョンです。"}
        End If

        Dim databaseNames = Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)
        If Not databaseNames.Any Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.CanNot,
                .Message = "ファーストケア データベースが1つもありません。"}
        End If

        If Not DataAccessService.EnumerateDatabaseNamesToMigrate(parameter.ConnectionFactory, databaseNames).Any Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.NeedNot,
                .Message = "未移行のデータベースはありません。"}
        End If

        Return New CommandExecutability With {.Div = ExecutabilityDiv.Can}
    End Function

    Public Async Function ExecuteAsync(parameter As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync

        progress.Report(New ProgressReport With {.ProcessedPercent = 5})
        ' Instance-level FILESTREAM must be on before any database can use it, so this runs before
        ' the loop.
        Await DataAccessService.EnableInstanceFilestreamIfNeededAsync(parameter.ConnectionFactory, parameter.SqlServer).ConfigureAwait(False)

        ' Names are read again, not reused from CanExecuteAsync, because databases can change
        ' between the check and the run.
        Dim databaseNames = (Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)).ToArray()

        Dim migrationPercent = 10
        progress.Report(New ProgressReport With {.ProcessedPercent = migrationPercent})
        Dim databaseNamesToMigrate = DataAccessService.EnumerateDatabaseNamesToMigrate(parameter.ConnectionFactory, databaseNames).ToArray
        ' An empty list skips the loop, so Length is never zero in the division below.
        For i = 0 To databaseNamesToMigrate.Length - 1
            Dim databaseName = databaseNamesToMigrate(i)

            progress.Report(New ProgressReport With {.ProcessedPercent = migrationPercent,
                .Message = "データベース処理開始：" & databaseName})

            Await DataAccessService.EnableDatabaseFilestreamIfNeededAsync(parameter.ConnectionFactory,
                                                                          parameter.SqlServer.CurrentInstanceDataDirectory,
                                                                          databaseName)

            Await DataAccessService.MigrateBinaryTableAsync(parameter.ConnectionFactory.ServerInstance, databaseName, parameter.KeepOldBinary).ConfigureAwait(False)

            ' Spreads 10 to 100 by index with truncation. With 4 databases: 10, 32, 55, 77; 100 is
            ' reported after the loop.
            migrationPercent = 10 + ((i * 90) \ databaseNamesToMigrate.Length)
            progress.Report(New ProgressReport With {.ProcessedPercent = migrationPercent,
                .Message = "データベース処理終了：" & databaseName})
        Next

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

    ''' <summary>
    ''' Returns False without doing any work when the tables are already migrated.
    ''' </summary>
    Friend Async Function MigrateToFilestreamAsync(factory As ConnectionFactory, batchName As String, [readOnly] As Boolean) As Task(Of Boolean)
        Dim migration = CreateBinaryMigration(factory, [readOnly])
        If migration.IsMigrated Then
            Return False
        End If

        Await migration.MigrateToFilestreamAsync(Not [readOnly]).ConfigureAwait(False)

        Return True
    End Function

End Class
