' Silently uninstalls the old SQL Server instance when its version is older than the one setup
' would install. CanExecuteAsync returns NeedNot when no server version was read or when the
' current one is already new enough. ExecuteAsync finds a setup.exe under the version's Setup
' Bootstrap folder and runs it with quiet uninstall switches for the configured instance name. On
' a 64-bit OS running a 32-bit server, it looks in the x86 Program Files folder.
Imports System.IO
Imports Unity

Class SqlUninstallCommand

    Implements IMigrationCommand

    Friend Property DiContainer As IUnityContainer

    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage

    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    <Dependency>
    Protected Property FileService As FileService

    <Dependency>
    Protected Property ProcessService As ProcessService

    <Dependency>
    Protected Property EnvironmentService As EnvironmentService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertyInjectionContainer(Me)
    End Sub

    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        ' A version that was never read from the server is treated as nothing installed.
        If parameter.SqlServer.CurrentProductVersion Is Nothing Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.NeedNot,
                .Message = "SQL Server がインストールされていません。"
            })
        End If
        If parameter.SqlServer.CurrentProductVersionIsNewerOrEqual Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.NeedNot,
                .Message = "同じか、より新しいバージョンの SQL Server がインストールされています。"
            })
        End If

        Return Task.FromResult(New CommandExecutability() With {
            .Div = ExecutabilityDiv.Can
        })

    End Function

    ''' <summary>
    ''' Returns Nothing when the bootstrap folder has no SQLServer* subfolder, or when that
    ''' subfolder holds no setup.exe.
    ''' </summary>
    Private Function GetBootstrapSetupExePath(parameter As CommandParameter) As String

        ' 署名の被り回避を目的としたランチャーが補装されていることがある。
        ' ランチャーの方は常に "setup.exe" でファイル名が固定されているので、誤ったファイルを参照しないように注意する。

        Dim programFiles = If(
            Me.EnvironmentService.Is64BitOperatingSystem AndAlso Not parameter.SqlServer.CurrentArchitectureIs64Bit,
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86),
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Replace(" (x86)", ""))
        ' The x86 folder is used only for a 32-bit server on a 64-bit OS; otherwise " (x86)" is
        ' stripped, so a 32-bit process still gets the native Program Files path.
        Dim v = parameter.SqlServer.CurrentProductVersion
        ' The folder name joins major and minor without a dot, so version 13.0 gives Microsoft SQL
        ' Server\130\Setup Bootstrap.
        Dim bootstrapDir = Path.Combine(programFiles, $"Microsoft SQL Server\{v.Major}{v.Minor}\Setup Bootstrap")

        ' 署名の被り回避を目的としたランチャーが格納されている場合サブフォルダが存在する。

        Dim undocumentedBootstrapSubDirs As String() = Me.FileService.EnumerateDirectories(bootstrapDir, "SQLServer*").ToArray()
        If Not undocumentedBootstrapSubDirs.Any() Then
            Return Nothing
        Else
            ' Only the first matching subfolder is searched for setup.exe.
            Return Me.FileService.EnumerateFiles(undocumentedBootstrapSubDirs.First(), "setup.exe").FirstOrDefault()
        End If

    End Function

    Public Async Function ExecuteAsync(context As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync
        progress.Report(New ProgressReport With {.ProcessedPercent = 50})

        Dim bootstrapSetupExePath = Me.GetBootstrapSetupExePath(context)

        ' A missing launcher stops the command before any uninstall is attempted.
        If bootstrapSetupExePath Is Nothing Then
            Throw New Exception($"ファイルが見つかりません。{vbCrLf}（{bootstrapSetupExePath}）")
        End If

        ' /Q runs setup with no user interface, and /FEATURES=SQL removes the database engine
        ' features of the named instance only.
        Dim arguments = $"/Q /Action=Uninstall /FEATURES=SQL /INSTANCENAME={context.ConnectionFactory.InstanceName}"

        Await Me.ProcessService.ExecuteAsync(bootstrapSetupExePath, arguments).ConfigureAwait(False)
        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

End Class
