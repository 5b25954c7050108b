' Decides whether any database still needs its binary tables moved to SQL Server FILESTREAM
' storage, and migrates those databases one at a time while reporting progress. CanExecuteAsync
' runs the checks in order: FILESTREAM support, at least one database, then at least one database
' not yet migrated. ExecuteAsync enables FILESTREAM for the instance, then for each database, then
' runs the table migration. The constructor gets a container through UnityHelper, passing the
' instance itself, and every check and step calls the injected DataAccessService.
Imports Unity
Imports System.Threading.Tasks

Friend Class BinaryMigrationCommand
    Implements IMigrationCommand

    ''' <summary>
    ''' The only use is resolving the logger when a database's table migration throws.
    ''' </summary>
    Friend DiContainer As IUnityContainer
    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage
    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    <Dependency>
    Protected Property DataAccessService As DataAccessService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertyInjectionContainer(Me)
    End Sub

    ''' <summary>
    ''' The first failing check decides the result, and an empty database list gives CanNot rather
    ''' than NeedNot.
    ''' </summary>
    Public Async Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync
        If Not parameter.SqlServer.CurrentProductVersionSupportsFilestream Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.CanNot,
                .Message = "SQL Server が FILESTREAM に対応していないバージョンです。"}
        End If

        Dim databaseNames = Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)
        If Not databaseNames.Any Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.CanNot,
                .Message = "ファーストケア データベースが1つもありません。"}
        End If

        ' The sequence is deferred, so Any stops at the first database that needs migration
        ' instead of checking all of them.
        If Not EnumerateDatabaseNamesToMigrate(parameter.ConnectionFactory, databaseNames).Any Then
            Return New CommandExecutability With {.Div = ExecutabilityDiv.NeedNot,
                .Message = "未移行のデータベースはありません。"}
        End If

        Return New CommandExecutability With {.Div = ExecutabilityDiv.Can}
    End Function

    Public Async Function ExecuteAsync(parameter As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync

        progress.Report(New ProgressReport With {.ProcessedPercent = 5})
        Await DataAccessService.EnableInstanceFilestreamIfNeededAsync(parameter.ConnectionFactory, parameter.SqlServer).ConfigureAwait(False)

        ' Materialized once, so the filter at the next step runs NeedToMigrate exactly once per
        ' database.
        Dim databaseNames = (Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)).ToArray()

        Dim migrationPercent = 10
        progress.Report(New ProgressReport With {.ProcessedPercent = migrationPercent})
        Dim databaseNamesToMigrate = EnumerateDatabaseNamesToMigrate(parameter.ConnectionFactory, databaseNames).ToArray
        For i = 0 To databaseNamesToMigrate.Length - 1
            Dim databaseName = databaseNamesToMigrate(i)

            progress.Report(New ProgressReport With {.ProcessedPercent = migrationPercent,
                .Message = "データベース処理開始：" & databaseName})

            Await DataAccessService.EnableDatabaseFilestreamIfNeededAsync(parameter.ConnectionFactory,
                                                                          parameter.SqlServer.CurrentInstanceDataDirectory,
                                                                          databaseName)

            ' The returned abort flag is ignored, so a failed database is only logged and the loop
            ' moves on to the next one.
            Await MigrateBinaryTableAsync(parameter.ConnectionFactory.ServerInstance, databaseName, parameter.KeepOldBinary).ConfigureAwait(False)

            ' The value uses i, not i+1, so the first end report repeats 10. With 4 databases the
            ' end reports are 10, 32 (90\4=22), 55 and 77, and 100 is reported only after the
            ' loop.
            migrationPercent = 10 + ((i * 90) \ databaseNamesToMigrate.Length)
            progress.Report(New ProgressReport With {.ProcessedPercent = migrationPercent,
                .Message = "データベース処理終了：" & databaseName})
        Next

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

    Protected Function EnumerateDatabaseNamesToMigrate(connectionFactory As ConnectionFactory,
                                                       veltaTixDatabaseNames As IEnumerable(Of String)) _
                                                      As IEnumerable(Of String)

        Return veltaTixDatabaseNames.Where(Function(d) NeedToMigrate(connectionFactory, d))
    End Function

    ''' <summary>
    ''' Runs the synchronous migration on the thread pool. Any exception is caught and logged, and
    ''' the method returns True. It returns False when the migration completes.
    ''' </summary>
    Protected Async Function MigrateBinaryTableAsync(serverInstance As String, databaseName As String, keepBinary As Boolean) As Task(Of Boolean)
        Dim needToAbort As Boolean
        Dim binaryMigration As ZalteRo.BinaryMigration = CreateBinaryMigration(serverInstance, databaseName)
        Dim tableNamesToBeMigrated = binaryMigration.GetTablesToBeMigrated()

        Await Task.Run(Sub()
                           Try
                               binaryMigration.MigrateBinaryTable(keepBinary)
                           Catch ex As Exception
                               needToAbort = True
                               DiContainer.Resolve(Of ILogger)().Exception($".. {databaseName}: Failed to migrate. Next Database", ex)
                           End Try
                       End Sub)

        Return needToAbort
    End Function

    ''' <summary>
    ''' Every migration object in this class comes from here, and it is Overridable, so a derived
    ''' class can return a different BinaryMigration.
    ''' </summary>
    Protected Overridable Function CreateBinaryMigration(serverInstanceName As String, databaseName As String) As ZalteRo.BinaryMigration
        Return New ZalteRo.BinaryMigration(serverInstanceName, databaseName)
    End Function

    ''' <summary>
    ''' The version check runs first, so no migration object is created for databases under version
    ''' 7. Returns True only when neither check excludes the database.
    ''' </summary>
    Private Function NeedToMigrate(connectionFactory As ConnectionFactory, databaseName As String) As Boolean
        ' 1. should be version 7 or later
        If DataAccessService.FcVersionIsUnder7(databaseName) Then Return False

        ' 2. should not be migrated yet
        Dim binaryMigration = CreateBinaryMigration(connectionFactory.ServerInstance, databaseName)
        If binaryMigration.IsMigrated() Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Unlike NeedToMigrate, there is no version check. Returns False without doing work if the
    ''' database is already migrated. Otherwise it passes the inverse of readOnly to ExecuteAsync
    ''' and returns True.
    ''' </summary>
    Friend Async Function MigrateToFilestreamAsync(factory As ConnectionFactory, databaseName As String, [readOnly] As Boolean) As Task(Of Boolean)
        Dim migration = CreateBinaryMigration(factory.ServerInstance, databaseName)
        If migration.IsMigrated Then
            Return False
        End If

        Await migration.ExecuteAsync(Not [readOnly]).ConfigureAwait(False)

        Return True
    End Function
End Class
