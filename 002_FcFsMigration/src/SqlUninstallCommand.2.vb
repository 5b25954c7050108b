Partial Class SqlUninstallCommand
    Implements IMigrationCommand

    Public Async Function ExecuteAsync(context As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync
        progress.Report(New ProgressReport With {.ProcessedPercent = 50})

        Dim bootstrapSetupExePath = Me.GetBootstrapSetupExePath(context)

        If bootstrapSetupExePath Is Nothing Then
            Throw New Exception($"ファイルが見つかりません。{vbCrLf}（{bootstrapSetupExePath}）")
        End If

        ' /Q runs setup without UI. Only the SQL feature of this instance is removed.
        Dim arguments = $"/Q /Action=Uninstall /FEATURES=SQL /INSTANCENAME={context.ConnectionFactory.InstanceName}"

        Await Me.ProcessService.ExecuteAsync(bootstrapSetupExePath, arguments).ConfigureAwait(False)
        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function
End Class
