Imports System.IO
Imports System.ServiceProcess
Imports System.Text

Partial Friend Class FcpAspUpgradeCommand
    ''' <summary>
    ''' WebDeploy をインストールします．
    ''' </summary>
    Private Async Function InstallWebDeployAsync() As Task(Of Boolean)
        Dim webDeployVersionString = DirectCast(RegistryService.GetLocalMachineValue(Path.Combine(MsDeployRegistryKeyName, "3"), "Version"), String)
        Dim webDeployVersion As Version = Nothing

        ' A registry version alone is not enough. If the agent service is absent, the installer
        ' still runs.
        Dim isAlreadyInstalled As Boolean = Version.TryParse(webDeployVersionString, webDeployVersion)
        If isAlreadyInstalled Then
            Using controller = GetWebDeployServiceController()
                If controller Is Nothing Then isAlreadyInstalled = False
            End Using
        End If

        Dim isNewlyInstalled As Boolean = False
        If Not isAlreadyInstalled Then
            EnableIisManagementService()

            Dim webDeployMsiName = If(EnvironmentService.Is64BitOperatingSystem, WebDeployMsiName64, WebDeployMsiName86)
            Dim webDeployMsiPath = FileService.GetBundleResourcePath(webDeployMsiName)
            If String.IsNullOrEmpty(webDeployMsiPath) Then Throw New Exception($"{webDeployMsiName} が見つかりません。")
            Dim webDeployLogPath = Path.ChangeExtension(webDeployMsiPath, ".log")
            ' The install is silent (/qn) and never reboots (/norestart). A verbose log is written
            ' beside the MSI under the same name with a .log extension.
            Dim startInfo As New ProcessStartInfo("msiexec", $"/i ""{webDeployMsiPath}"" ADDLOCAL=ALL /qn /norestart /l*v ""{webDeployLogPath}""") With {
                .UseShellExecute = False,
                .CreateNoWindow = True
            }

            Dim returnCode = Await ProcessService.ExecuteAsync(startInfo).ConfigureAwait(False)
            ' A nonzero exit code does not throw here. The service check below decides whether the
            ' method fails.
            If returnCode = 0 Then
                isNewlyInstalled = True
            End If
        End If

        ' This runs on every path, so an existing install also gets its agent started. Only a
        ' Stopped service is started.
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
        ' True only when msiexec ran in this call and returned 0.
        Return isNewlyInstalled
    End Function

End Class
