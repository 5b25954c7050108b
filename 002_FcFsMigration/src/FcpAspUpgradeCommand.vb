' Updates an existing IIS application from a bundled zip package using Web Deploy, after checking
' that the machine qualifies. CanExecuteAsync returns NeedNot when IIS or the application is
' absent. It returns CanNot when SQL Server is absent or no database reports a completed
' BinaryMigration. ExecuteAsync runs two steps in a fixed order: InstallWebDeployAsync makes sure
' Web Deploy and its MsDepSvc service exist and are started, and only after it returns without
' throwing does SyncFiles push the package into the application on localhost. Progress is reported
' at 10, 50 and 100 percent.
Imports System.Text
Imports System.Collections.Concurrent
Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Web.Administration
Imports Microsoft.Web.Deployment
Imports System.Threading.Tasks

Class FcpAspUpgradeCommand
    Implements IMigrationCommand

    ''' <summary>
    ''' Built from this instance during construction. The Unity.Dependency services below are used
    ''' without null checks, so they must be populated before either command method runs.
    ''' </summary>
    Friend DiContainer As Unity.IUnityContainer = UnityHelper.GetPropertyInjectionContainer(Of FcpAspUpgradeCommand)(Me)

    Const WebDeployMsiName86 As String = "WebDeploy_x86_ja-JP.msi"
    Const WebDeployMsiName64 As String = "WebDeploy_amd64_ja-JP.msi"
    Const PackageFileName As String = "fcportable_asp*.zip"
    Const FcpAspApplicationName As String = "fcportable_asp_v2"
    ''' <summary>
    ''' Base key only; InstallWebDeployAsync appends the subkey 3 and reads its Version value to
    ''' detect an existing installation.
    ''' </summary>
    Const MsDeployRegistryKeyName As String = "Software\Microsoft\IIS Extensions\MSDeploy"


    ''' <summary>
    ''' 実行完了時にコマンドが設定する、結果に関するメッセージ。
    ''' </summary>
    Property ResultMessage As String Implements IMigrationCommand.ResultMessage
    ''' <summary>
    ''' 実行完了後、OS の再起動が必要な場合は true を設定する。
    ''' </summary>
    Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    ''' <summary>
    ''' データアクセスのためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property DataAccessService As DataAccessService
    ''' <summary>
    ''' ファイル操作のためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property FileService As FileService
    ''' <summary>
    ''' 子プロセスを操作するためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property ProcessService As ProcessService
    ''' <summary>
    ''' 環境操作のためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property EnvironmentService As EnvironmentService
    ''' <summary>
    ''' IIS 管理操作のためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property IisService As IisService
    ''' <summary>
    ''' レジストリ操作のためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property RegistryService As RegistryService

    ''' <summary>
    ''' コマンドが実行可能化を検査する。
    ''' </summary>
    ''' <param name="parameter">コマンドの実行に必要な情報を含んだインスタンス。</param>
    ''' <returns>実行可能か否かの情報。</returns>
    Public Async Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync
        ' Absence of IIS or of the application means the command is not needed at all, while a
        ' missing SQL Server or unmigrated databases mean it is needed but cannot run yet.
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

        ' One migrated database is enough, and the loop stops at the first one. An empty database
        ' list leaves isMigrated False and yields CanNot.
        Dim dbNames = Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)
        Dim isMigrated As Boolean = False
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
    ''' コマンドを実行する。
    ''' </summary>
    ''' <param name="parameter">コマンドの実行に必要な情報を含んだインスタンス。</param>
    ''' <param name="progress">進捗状況を通知するインスタンス。</param>
    Public Async Function ExecuteAsync(parameter As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync
        ' The awaits stay in this order because the sync needs the Web Deploy installation and
        ' service; the Boolean returned by InstallWebDeployAsync is ignored here.
        progress.Report(New ProgressReport With {.ProcessedPercent = 10})
        Await InstallWebDeployAsync().ConfigureAwait(False)

        progress.Report(New ProgressReport With {.ProcessedPercent = 50})
        Await SyncFiles().ConfigureAwait(False)

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

    ''' <summary>
    ''' WebDeploy を導入する。
    ''' </summary>
    ''' <returns>新たにインストールを行った場合は true。</returns>
    Friend Async Function InstallWebDeployAsync() As Task(Of Boolean)
        ' A missing value leaves the string Nothing, which Version.TryParse rejects, so Web Deploy
        ' is treated as not installed.
        Dim webDeployVersionString = DirectCast(RegistryService.GetLocalMachineValue(Path.Combine(MsDeployRegistryKeyName, "3"), "Version"), String)
        Dim webDeployVersion As Version = Nothing

        Dim isAlreadyInstalled As Boolean = Version.TryParse(webDeployVersionString, webDeployVersion)
        If isAlreadyInstalled Then
            ' A registry version alone is not trusted: if the MsDepSvc service is not registered,
            ' the install path below still runs.
            Using controller = GetWebDeployServiceController()
                If controller Is Nothing Then isAlreadyInstalled = False
            End Using
        End If

        Dim isNewlyInstalled As Boolean = False
        If Not isAlreadyInstalled Then
            ' DISM runs first and throws on failure, so the MSI is never started when the
            ' management feature could not be enabled.
            EnableIisManagementService()

            Dim webDeployMsiName = If(EnvironmentService.Is64BitOperatingSystem, WebDeployMsiName64, WebDeployMsiName86)
            Dim webDeployMsiPath = FileService.GetBundleResourcePath(webDeployMsiName)
            If String.IsNullOrEmpty(webDeployMsiPath) Then Throw New Exception($"{webDeployMsiName} が見つかりません。")
            Dim webDeployLogPath = Path.ChangeExtension(webDeployMsiPath, ".log")
            ' Installs all features with no UI and no reboot, and writes a verbose log next to the
            ' MSI, for example WebDeploy_amd64_ja-JP.log in the same folder.
            Dim startInfo As New ProcessStartInfo("msiexec", $"/i ""{webDeployMsiPath}"" ADDLOCAL=ALL /qn /norestart /l*v ""{webDeployLogPath}""") With {
                .UseShellExecute = False,
                .CreateNoWindow = True
            }

            ' A nonzero exit code does not throw; it only leaves isNewlyInstalled False, and the
            ' service check below decides whether to fail.
            Dim returnCode = Await ProcessService.ExecuteAsync(startInfo).ConfigureAwait(False)
            If returnCode = 0 Then
                isNewlyInstalled = True
            End If
        End If

        ' Runs on every path, including the already-installed one. A missing service throws with
        ' instructions to uninstall and retry. A Stopped service is started, and any other state
        ' is left as it is.
        Using controller = GetWebDeployServiceController()
            If controller Is Nothing Then
                Dim sb As New StringBuilder()
                sb.AppendLine("Web Deploy のリモートエージェントサービス（Web Deployment Agent Service）がインストールされていません。")
                sb.AppendLine("Web Deploy 3.6 がすでにインストールされている場合、アンインストールしてから再実行してください。")
                Throw New Exception(sb.ToString())
            Else
                If controller.Status = ServiceControllerStatus.Stopped Then controller.Start()
            End If
        End Using
        Return isNewlyInstalled
    End Function

    ''' <summary>
    ''' IIS の管理サービスを有効にする。
    ''' </summary>
    Friend Sub EnableIisManagementService()
        Dim dismFilePath = Path.Combine(
            EnvironmentService.GetNativeSystemDirectory(), "Dism.exe")
        Dim arguments = "/Online /Enable-Feature /All /FeatureName:IIS-ManagementService"

        ' Synchronous; on a nonzero exit code the captured output is appended to the exception
        ' message.
        Dim result = ProcessService.Execute(dismFilePath, arguments)
        If result.ExitCode <> 0 Then
            Throw New Exception("IIS 管理サービスを有効にできませんでした。" & vbCrLf & result.OutputData)
        End If

    End Sub

    ''' <summary>
    ''' WebDeploy のサービスを取得する。
    ''' </summary>
    Friend Function GetWebDeployServiceController() As ServiceController

        ' Case-insensitive name match. Returns Nothing when MsDepSvc is not registered, and
        ' callers dispose the returned controller.
        Return ServiceController.GetServices().FirstOrDefault(
            Function(s) s.ServiceName.Equals("MsDepSvc", StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' クライアント用プログラムを更新する。
    ''' </summary>
    Friend Function SyncFiles() As Task

        Dim packagePath = FileService.GetBundleResourcePath(PackageFileName)
        Dim sourceOptions = New DeploymentBaseOptions()
        AddHandler sourceOptions.Trace, AddressOf Trace
        ' IncludeAcls False keeps file permissions out of the sync to the local machine.
        Dim destinationOptions = New DeploymentBaseOptions With {
            .ComputerName = "localhost",
            .IncludeAcls = False
        }
        AddHandler destinationOptions.Trace, AddressOf Trace
        ' Both arguments are regular expressions: the first skips any App_Data directory in the
        ' package, the second any path ending in packages.config.
        sourceOptions.SkipDirectory("\\App_Data")
        sourceOptions.SkipFile(".*packages\.config$")

        ' Disabling the application pool, content and certificate link extensions on both sides
        ' limits the sync to the application's files.
        For Each options In New DeploymentBaseOptions() {sourceOptions, destinationOptions}
            For Each extension As DeploymentLinkExtension In options.LinkExtensions.Where(
                Function(e) e.Name = "AppPoolExtension" OrElse e.Name = "ContentExtension" OrElse e.Name = "CertificateExtension")
                extension.Enabled = False
            Next
        Next

        Using deploymentObject = DeploymentManager.CreateObject(DeploymentWellKnownProvider.Package, packagePath, sourceOptions)
            ' DoNotDelete keeps destination files that are absent from the package, so skipped and
            ' removed entries survive.
            Dim syncOptions = New DeploymentSyncOptions With {
                .DoNotDelete = True
            }
            ' Points the package at the existing application found by name, and the Auto provider
            ' with an empty path below takes its destination from this parameter.
            deploymentObject.SyncParameters("IIS Web Application Name").Value = IisService.FindApplication(FcpAspApplicationName)
            Dim changeSummary = deploymentObject.SyncTo(DeploymentWellKnownProvider.Auto, "", destinationOptions, syncOptions)
        End Using

        ' All work above runs synchronously, so the returned task is already complete when
        ' ExecuteAsync awaits it.
        Return Task.FromResult(0)

    End Function

    Protected Overridable Function CreateBinaryMigration(
        serverInstanceName As String, databaseName As String) As ZalteRo.BinaryMigration

        Return New ZalteRo.BinaryMigration(serverInstanceName, databaseName)
    End Function

    Protected Overridable Sub Trace(sender As Object, e As DeploymentTraceEventArgs)
        Console.WriteLine(e.Message)
        LoggerHelper.Instance.WriteInfo(e.Message)
    End Sub

End Class
