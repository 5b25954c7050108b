Imports Microsoft.Practices.Unity

Partial Friend Class BinaryMigrationCommand
    Implements IMigrationCommand

    Friend DiContainer As IUnityContainer
    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage
    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    <Dependency>
    Protected Property DataAccessService As DataAccessService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertInjectionContainer(Me)
    End Sub

    Public Async Function ExecuteAsync(parameter As CommandParameter, progress As IProgress(Of ProgressReport)) As Task _
        Implements IMigrationCommand.ExecuteAsync

        For Each serverInstance In parameter.ServerInstances
            For Each databaseName In EnumerateDatabaseNamesToMigrate(serverInstance, parameter.DatabaseNames)
                ' NeedToCancel only goes into the report. The loop goes on with the next database
                ' whatever the migration returned.
                Dim progressReport As New ProgressReport() With
                {
                   .TargetServerInstance = serverInstance.ServerInstance,
                   .TargetDatabaseName = databaseName,
                   .ProgressText = ResultMessages.Migration,
                   .NeedToCancel = Await MigrateBinaryTableAsync(serverInstance.ServerInstance, databaseName,
                                                                 parameter.KeepBinary)
                }
                ' A Nothing progress is allowed; reports are then dropped.
                progress?.Report(progressReport)
            Next
        Next
    End Function

    Protected Function EnumerateDatabaseNamesToMigrate(connectionFactory As ConnectionFactory,
                                                       veltaTixDatabaseNames As IEnumerable(Of String)) _
                                                      As IEnumerable(Of String)

        ' Where is lazy, so each database is checked just before its own migration, after the
        ' earlier ones have finished.
        Return veltaTixDatabaseNames.Where(Function(d) NeedToMigrated(connectionFactory, d))
    End Function

    Protected Async Function MigrateBinaryTableAsync(serverInstance As String, databaseName As String, keepBinary As Boolean) As Task(Of Boolean)
        Dim needToAbort As Boolean
        Dim binaryMigration As ZalteRo.BinaryMigration = CreateBinaryMigration(serverInstance, databaseName)
        Dim tableNamesToBeMigrated = binaryMigration.GetTablesToBeMigrated()

        ' needToAbort is set inside the lambda and read only after the Await, so the value
        ' returned is the one set by the migration.
        Await Task.Run(Sub()
                           Try
                               binaryMigration.MigrateBinaryTable(keepBinary)
                           Catch ex As Exception
                               needToAbort = True
                               ' The exception is logged and swallowed, so one failing database
                               ' never stops the loop; the returned flag is its only trace.
                               DirectCast(DiContainer.Resolve(Of ILogger), ILogger).Exception($".. {databaseName}: Failed to migrate. Next Database", ex)
                           End Try
                       End Sub)

        Return needToAbort
    End Function

    Protected Overridable Function CreateBinaryMigration(serverInstanceName As String, databaseName As String) As ZalteRo.BinaryMigration
        Return New ZalteRo.BinaryMigration(serverInstanceName, databaseName)
    End Function

    Private Function NeedToMigrated(connectionFactory As ConnectionFactory, databaseName As String) As Boolean
        ' 1. should be version 7 or later
        If DataAccessService.FcVersionIsUnder7(databaseName) Then Return False

        ' 2. should not be migrated yet
        Dim binaryMigration = CreateBinaryMigration(connectionFactory.ServerInstance, databaseName)
        If binaryMigration.IsMigrated() Then Return False

        Return True
    End Function
End Class
