Imports System.IO
Imports FcFsMigration
Imports Microsoft.Win32
Imports Unity
Imports Xunit

Namespace FcFsMigration2

    ''' <summary>
    ''' ProgramFileStoreCommand, ProgramDbStoreCommand and FcpAspUpgradeCommand through their own
    ''' code. One class, so its tests run one after another: they share the bundle setting, the
    ''' environment (PATH, BACKEND_IIS, BACKEND_SERVICES) and the registry.
    ''' </summary>
    Public Class ClientProgramAndWebUpgradeTests
        Implements IDisposable

        Private Shared ReadOnly Bundle As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FcFsMigration2", "TestData", "Bundle")
        ' "C:\" is a relative folder name here: the tool's C drive is that folder of the working directory.
        Private Const CDrive As String = "C:\"
        Private ReadOnly work_ As String = Path.Combine(Path.GetTempPath(), "fcfs2-" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(work_)
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = Bundle
            UnityHelper.Container.RegisterInstance(Of ConnectionFactory)(New ConnectionFactory("127.0.0.1,1", "sa", ""))
            Environment.SetEnvironmentVariable("BACKEND_IIS", Path.Combine(work_, "iis.ini"))
            Environment.SetEnvironmentVariable("BACKEND_SERVICES", Path.Combine(work_, "services.ini"))
            ' msiexec and Dism.exe stand-ins are built beside the tests.
            Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
            DeleteRegistry()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = ""
            DeleteRegistry()
            Directory.Delete(work_, True)
            If Directory.Exists(CDrive) Then Directory.Delete(CDrive, True)
        End Sub

        Private Shared Sub DeleteRegistry()
            For Each key In {"SOFTWARE\Microsoft\InetStp", "SOFTWARE\Microsoft\IIS Extensions", "SOFTWARE\Microsoft\Windows\CurrentVersion\OptionalFeatures\IIS-ManagementService"}
                Registry.LocalMachine.DeleteSubKeyTree(key, False)
            Next
        End Sub

        Private Function Folder(ParamArray names As String()) As String
            Dim path = IO.Path.Combine({work_}.Concat(names).ToArray())
            Directory.CreateDirectory(path)
            Return path
        End Function

        Private Shared ReadOnly NoProgress As New Progress(Of ProgressReport)

        <Fact>
        Public Async Function ProgramFileStoreCopiesEachEditionIntoItsFoldersOnly() As Task
            Dim kyotaku = Path.Combine(CDrive, "VeltaTixVer7"), sisetsu = Path.Combine(CDrive, "VeltaTixVer7_施設"),
                kept = Path.Combine(CDrive, "VeltaTixVer7_2"), empty = Path.Combine(CDrive, "VeltaTixVer7_空"), older = Path.Combine(CDrive, "VeltaTixVer6")
            For Each folder As String In {kyotaku, sisetsu, kept, empty, older}
                Directory.CreateDirectory(folder)
            Next
            File.WriteAllText(Path.Combine(kyotaku, "VeltaTixV7.exe"), "")
            File.WriteAllText(Path.Combine(sisetsu, "VeltaTixV7S.exe"), "")
            File.WriteAllText(Path.Combine(kept, "VeltaTixV7.exe"), "")
            File.WriteAllText(Path.Combine(kept, "VeltaTixKyotakuEx.zip"), "kept")
            File.WriteAllText(Path.Combine(older, "VeltaTixV7.exe"), "")
            Dim command = New ProgramFileStoreCommand()

            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = Folder("empty")
            Assert.Equal(ExecutabilityDiv.CanNot, (Await command.CanExecuteAsync(New CommandParameter())).Div)
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = Bundle
            Assert.Equal(ExecutabilityDiv.Can, (Await command.CanExecuteAsync(New CommandParameter())).Div)
            Await command.ExecuteAsync(New CommandParameter(), NoProgress)

            Assert.Equal(File.ReadAllBytes(Path.Combine(Bundle, "VeltaTixKyotakuEx.zip")), File.ReadAllBytes(Path.Combine(kyotaku, "VeltaTixKyotakuEx.zip")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(Bundle, "VeltaTixSisetsuEx.zip")), File.ReadAllBytes(Path.Combine(sisetsu, "VeltaTixSisetsuEx.zip")))
            Assert.False(File.Exists(Path.Combine(sisetsu, "VeltaTixKyotakuEx.zip")))
            Assert.Equal("kept", File.ReadAllText(Path.Combine(kept, "VeltaTixKyotakuEx.zip")))
            Assert.Empty(Directory.GetFiles(empty))
            Assert.Single(Directory.GetFiles(older))
        End Function

        <Fact>
        Public Async Function FcpAspUpgradeIsNeedlessWithoutIisOrItsApplicationAndBlockedWithoutSqlServer() As Task
            Dim command = New FcpAspUpgradeCommand()
            Dim parameter = New CommandParameter With {.SqlServer = New SqlServerProperty()}
            Assert.Equal(ExecutabilityDiv.NeedNot, (Await command.CanExecuteAsync(parameter)).Div)

            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\InetStp")
                key.SetValue("MajorVersion", 10)
            End Using
            File.WriteAllText(Path.Combine(work_, "iis.ini"), "Default Web Site/other = " & Folder("other"))
            Dim result = Await command.CanExecuteAsync(parameter)
            Assert.Equal({"NeedNot", "fcportable_asp_v2 がインストールされていません。"}, {result.Div.ToString(), result.Message})

            File.AppendAllText(Path.Combine(work_, "iis.ini"), vbLf & "Default Web Site/fcportable_asp_v2 = " & Folder("site"))
            Assert.Equal(ExecutabilityDiv.CanNot, (Await command.CanExecuteAsync(parameter)).Div)
        End Function

        <Fact>
        Public Async Function FcpAspUpgradeInstallsWebDeployAndSyncsThePackageKeepingSiteData() As Task
            Dim site = Folder("site", "App_Data")
            site = Path.GetDirectoryName(site)
            File.WriteAllText(Path.Combine(site, "App_Data", "fcp.db"), "site data")
            File.WriteAllText(Path.Combine(site, "Web.config"), "old")
            File.WriteAllText(Path.Combine(site, "old.aspx"), "old")
            File.WriteAllText(Path.Combine(work_, "iis.ini"), "Default Web Site/fcportable_asp_v2 = " & site)

            Await New FcpAspUpgradeCommand().ExecuteAsync(New CommandParameter(), NoProgress)

            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\IIS Extensions\MSDeploy\3")
                Assert.Equal("3.6.0", key.GetValue("Version"))
            End Using
            Assert.Contains("[MsDepSvc]" & vbLf & "status = Running", File.ReadAllText(Path.Combine(work_, "services.ini")))
            Assert.Equal("<?xml version=""1.0""?>" & vbLf & "<configuration />" & vbLf, File.ReadAllText(Path.Combine(site, "Web.config")))
            Assert.True(File.Exists(Path.Combine(site, "bin", "fcportableasp.txt")))
            Assert.Equal("site data", File.ReadAllText(Path.Combine(site, "App_Data", "fcp.db")))
            Assert.False(File.Exists(Path.Combine(site, "packages.config")))
            Assert.True(File.Exists(Path.Combine(site, "old.aspx")))
        End Function

    End Class

End Namespace
