Imports ZalteRo
Imports Microsoft.Practices.Unity

Partial Class ProgramFileStoreCommand

    Implements IMigrationCommand

    Friend DiContainer As IUnityContainer

    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage

    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    <Dependency>
    Protected Property FileService As FileService

    <Dependency>
    Protected Property UpdaterContextService As UpdaterContextService

    Public Sub New()
        ' The <Dependency> properties come from this container. CanExecuteAsync reads FileService
        ' without a null check.
        DiContainer = UnityHelper.GetPropertInjectionContainer(Me)
    End Sub

    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        ' Blocked only when neither the Kyotaku nor the Sisetsu client bundle is found; either one
        ' is enough.
        If FileService.GetBundleResourcePath(FileService.KyotakuExFileNamePattern) Is Nothing AndAlso FileService.GetBundleResourcePath(FileService.SisetsuExFileNamePattern) Is Nothing Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.CanNot,
                .Message = "アップデート用のクライアントプログラムが配置されていません。"
            })
        End If

        Return Task.FromResult(New CommandExecutability() With {
            .Div = ExecutabilityDiv.Can
        })

    End Function

    ''' <summary>
    ''' Overridable so a subclass can supply its own BinaryMigration for the given instance and
    ''' database.
    ''' </summary>
    Protected Overridable Function CreateBinaryMigration(serverInstanceName As String, databaseName As String) As BinaryMigration
        Return New BinaryMigration(serverInstanceName, databaseName)
    End Function

End Class
