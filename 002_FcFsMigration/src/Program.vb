Imports System.IO

''' <summary>
''' The program start: builds the command parameter from the settings, then runs the commands in
''' order, each one's progress in a ProgressDialog and its messages in a TopMostMessageDialog.
''' </summary>
Friend Module Program

    Private Const Title As String = "FcFsMigration"

    <STAThread>
    Public Function Main() As Integer
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Try
            Return RunCommands(CreateParameter(), CreateCommands())
        Catch ex As Exception
            LoggerHelper.Instance.WriteError(ex.ToString())
            ShowMessage(ex.Message)
            Return 1
        End Try
    End Function

    Friend Function CreateCommands() As IMigrationCommand()
        Return {New SqlUninstallCommand(), New SqlInstallCommand(), New BinaryMigrationCommand(), New ProgramFileStoreCommand(), New ProgramDbStoreCommand(), New FcpAspUpgradeCommand()}
    End Function

    ''' <summary>
    ''' The old data folder and TCP port are saved on the first start, while the old instance still
    ''' answers, for the start after the restart.
    ''' </summary>
    Friend Function CreateParameter() As CommandParameter
        Dim settings = My.Settings
        Dim factory As New ConnectionFactory(settings.SqlServerInstance, settings.SqlUserId, settings.SqlPassword)
        UnityHelper.Container.RegisterInstance(factory)
        Dim sqlServer As New SqlServerProperty()

        If Task.Run(Function() sqlServer.FillCurrentAsync(factory)).Result AndAlso String.IsNullOrEmpty(settings.OldInstanceDataDirectory) Then
            settings.OldInstanceDataDirectory = sqlServer.CurrentInstanceDataDirectory
            Dim instanceDirName = $"MSSQL{sqlServer.CurrentProductVersion.Major}.{factory.InstanceName}"
            Dim registryService As New RegistryService()
            Dim hasTcpKey = registryService.GetLocalMachineValueNames($"SOFTWARE\Microsoft\Microsoft SQL Server\{instanceDirName}\MSSQLServer\SuperSocketNetLib\Tcp\IPAll") IsNot Nothing
            settings.SqlTcpPort = If(hasTcpKey, registryService.GetSqlServerTcpPort(instanceDirName), 0)
            settings.Save()
        End If

        Dim gardeRioExePath = Path.Combine(Application.StartupPath, settings.GardeRioExePath)
        Task.Run(Function() sqlServer.FillNewAsync(factory, gardeRioExePath, settings.OldInstanceDataDirectory)).Wait()

        Return New CommandParameter With {
            .ConnectionFactory = factory,
            .SqlServer = sqlServer,
            .NewSqlInstanceDrive = settings.NewSqlInstanceDrive,
            .GardeRioExePath = gardeRioExePath,
            .SqlTcpPort = settings.SqlTcpPort,
            .KeepOldBinary = settings.KeepOldBinary
        }
    End Function

    ''' <summary>
    ''' CanNot stops the run with its message, NeedNot skips the command; a command that needs a
    ''' restart registers this program for the next logon and ends the run. Returns the exit code.
    ''' </summary>
    Friend Function RunCommands(parameter As CommandParameter, commands As IEnumerable(Of IMigrationCommand)) As Integer
        For Each command As IMigrationCommand In commands
            Dim name = command.GetType().Name
            Dim executability = Task.Run(Function() command.CanExecuteAsync(parameter)).Result
            LoggerHelper.Instance.WriteInfo($"{name}: {executability.Div} {executability.Message}")
            If executability.Div = ExecutabilityDiv.CanNot Then
                ShowMessage(executability.Message)
                Return 1
            ElseIf executability.Div = ExecutabilityDiv.NeedNot Then
                Continue For
            End If

            Using dialog As New ProgressDialog With {
                .Text = Title,
                .ShowExceptionMessage = False,
                .TaskFunc = Function(progress) command.ExecuteAsync(parameter, New ProgressAdapter(progress, name))
            }
                dialog.ShowDialog()
                If dialog.TaskException IsNot Nothing Then
                    LoggerHelper.Instance.WriteError($"{name}: {dialog.TaskException}")
                    ShowMessage(dialog.TaskException.Message)
                    Return 1
                End If
            End Using

            If command.NeedToRestartOs Then
                Dim registryService As New RegistryService()
                registryService.RunSelfAfterRestart()
                ShowMessage(command.ResultMessage)
                Return 0
            End If
        Next
        ShowMessage("アップグレードが完了しました。")
        Return 0
    End Function

    Private Sub ShowMessage(message As String)
        Using dialog As New TopMostMessageDialog(message, Title)
            dialog.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Hands a command's reports on to the dialog as percent of 100, its message (or the command's
    ''' name) as the text.
    ''' </summary>
    Private Class ProgressAdapter
        Implements IProgress(Of ProgressReport)

        Private ReadOnly target_ As IProgress(Of BackupProgressReport)
        Private ReadOnly name_ As String

        Public Sub New(target As IProgress(Of BackupProgressReport), name As String)
            target_ = target
            name_ = name
        End Sub

        Public Sub Report(value As ProgressReport) Implements IProgress(Of ProgressReport).Report
            target_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = value.ProcessedPercent, .Text = If(value.Message, name_)})
        End Sub
    End Class

End Module
