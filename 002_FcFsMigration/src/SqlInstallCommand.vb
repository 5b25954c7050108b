Imports Microsoft.Practices.Unity

Partial Class SqlInstallCommand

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
        DiContainer = UnityHelper.GetPropertInjectionContainer(Me)
    End Sub

    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        ' Only the major version is compared, so a server with the same major and a lower minor
        ' counts as up to date. This is False when either version is unknown.
        If parameter.SqlServer.CurrentProductVersionIsNewerOrEqual Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.NeedNot,
                .Message = "同じか、より新しいバージョンの SQL Server がインストールされています。"
            })
        End If

        ' Install is refused when the old data directory holds no .mdf file, since there would be
        ' nothing to upgrade from.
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

End Class
