Imports System.Data.SqlClient
Imports System.IO
Imports FcFsMigration
Imports Microsoft.Win32
Imports Unity
Imports Xunit

Namespace FcFsMigration2

    ''' <summary>
    ''' ProgramFileStoreCommand, ProgramDbStoreCommand and FcpAspUpgradeCommand through their own
    ''' code. One class, so its tests run one after another: they share the bundle setting, the
    ''' environment (PATH, BACKEND_IIS) and the registry; and in the collection of the other
    ''' FcFsMigration tests, which set BACKEND_SERVICES too.
    ''' </summary>
    <Collection("FcFsMigration")>
    Public Class ClientProgramAndWebUpgradeTests
        Implements IClassFixture(Of SqlServerFixture), IDisposable

        ''' <summary>
        ''' This test bundle becomes the tool's BundleDirectory for every test. The file-store test
        ''' swaps it out briefly to check the empty case.
        ''' </summary>
        Private Shared ReadOnly Bundle As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FcFsMigration2", "TestData", "Bundle")
        ' "C:\" is a relative folder name here: the tool's C drive is that folder of the working directory.
        Private Const CDrive As String = "C:\"
        Private ReadOnly work_ As String = Path.Combine(Path.GetTempPath(), "fcfs2-" & Guid.NewGuid().ToString("N"))

        Private ReadOnly sql_ As SqlServerFixture

        Public Sub New(fixture As SqlServerFixture)
            sql_ = fixture
            Directory.CreateDirectory(work_)
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = Bundle
            UnityHelper.Container.RegisterInstance(New ConnectionFactory(sql_.DataSource, sql_.UserId, sql_.Password))
            Environment.SetEnvironmentVariable("BACKEND_IIS", Path.Combine(work_, "iis.ini"))
            Environment.SetEnvironmentVariable("BACKEND_SERVICES", Path.Combine(work_, "services.ini"))
            ' msiexec and Dism.exe stand-ins are built beside the tests.
            Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
            ' Every test starts with no IIS keys. The FcpAsp rule test relies on this, because it
            ' expects NeedNot until it writes InetStp itself.
            DeleteRegistry()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Cleanup clears BundleDirectory and the IIS keys and deletes the work folder. It also
            ' deletes each VeltaTixVer* folder under the relative C:\ folder, which the file-store
            ' test creates in the working directory.
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = ""
            DeleteRegistry()
            Directory.Delete(work_, True)
            If Directory.Exists(CDrive) Then
                For Each found As String In Directory.GetDirectories(CDrive, "VeltaTixVer*")
                    Directory.Delete(found, True)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Removes three keys: InetStp, whose MajorVersion marks IIS as present; the extensions key
        ''' under which the MSDeploy version is read back; and the optional-feature key. False skips
        ''' any key that is absent.
        ''' </summary>
        Private Shared Sub DeleteRegistry()
            For Each key In {"SOFTWARE\Microsoft\InetStp", "SOFTWARE\Microsoft\IIS Extensions", "SOFTWARE\Microsoft\Windows\CurrentVersion\OptionalFeatures\IIS-ManagementService"}
                Registry.LocalMachine.DeleteSubKeyTree(key, False)
            Next
        End Sub

        ''' <summary>
        ''' Joins the names under the work folder and creates every level. For example,
        ''' Folder("site", "App_Data") makes both folders and returns the App_Data path.
        ''' </summary>
        Private Function Folder(ParamArray names As String()) As String
            Dim path = IO.Path.Combine({work_}.Concat(names).ToArray())
            Directory.CreateDirectory(path)
            Return path
        End Function

        ''' <summary>
        ''' A Progress with no handler, so reports from the commands go nowhere.
        ''' </summary>
        Private Shared ReadOnly NoProgress As New Progress(Of ProgressReport)

        <Fact>
        Public Async Function ProgramFileStoreCopiesEachEditionIntoItsFoldersOnly() As Task
            ' Five folders: the VeltaTixV7.exe folder, the VeltaTixV7S.exe folder, a V7 folder
            ' that already holds a zip, a folder with no exe, and a Ver6 folder that nonetheless
            ' holds a V7 exe.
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

            ' An empty bundle folder gives CanNot, and the real bundle gives Can, so the check
            ' depends on the bundle's contents.
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = Folder("empty")
            Assert.Equal(ExecutabilityDiv.CanNot, (Await command.CanExecuteAsync(New CommandParameter())).Div)
            Global.FcFsMigration.My.MySettings.Default("BundleDirectory") = Bundle
            Assert.Equal(ExecutabilityDiv.Can, (Await command.CanExecuteAsync(New CommandParameter())).Div)
            Await command.ExecuteAsync(New CommandParameter(), NoProgress)

            ' Each edition receives only its own zip, byte for byte. The existing zip keeps its
            ' "kept" text, the folder without an exe stays empty, and the Ver6 folder keeps its
            ' single exe.
            Assert.Equal(File.ReadAllBytes(Path.Combine(Bundle, "VeltaTixKyotakuEx.zip")), File.ReadAllBytes(Path.Combine(kyotaku, "VeltaTixKyotakuEx.zip")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(Bundle, "VeltaTixSisetsuEx.zip")), File.ReadAllBytes(Path.Combine(sisetsu, "VeltaTixSisetsuEx.zip")))
            Assert.False(File.Exists(Path.Combine(sisetsu, "VeltaTixKyotakuEx.zip")))
            Assert.Equal("kept", File.ReadAllText(Path.Combine(kept, "VeltaTixKyotakuEx.zip")))
            Assert.Empty(Directory.GetFiles(empty))
            Assert.Single(Directory.GetFiles(older))
        End Function

        ''' <summary>
        ''' SqlDataAdapter opens and closes the connection itself when it fills the table.
        ''' </summary>
        Private Function Query(database As String, sql As String) As DataTable
            Dim table = New DataTable()
            Using adapter = New SqlDataAdapter(sql, sql_.ConnectionString(database))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Lower-case hex with no separators; for example, bytes 41 42 give "4142". Stored chunks
        ''' are compared against this form.
        ''' </summary>
        Private Shared Function Hex(path As String) As String
            Return BitConverter.ToString(File.ReadAllBytes(path)).Replace("-", "").ToLowerInvariant()
        End Function

        <Fact>
        Public Async Function ProgramDbStoreStoresTheNewerEditionInOlderDatabasesOnly() As Task
            ' The database ending in 特養 gets the 施設系 version column at 7.1.000, and the other gets
            ' the 居宅版 column at 7.2.000. Each starts with flag "-" and one upload row holding
            ' "old".
            For Each database In {"VeltaTix_特養", "VeltaTix_居宅"}
                Dim isSisetsu = database.EndsWith("特養")
                sql_.CreateFromScript(database)
                sql_.Execute(database, $"INSERT INTO [K_管理情報] ([事業所番号], [Ver7認証番号], [{If(isSisetsu, "施設系", "居宅版")}_最新バージョン番号], [プログラム更新中フラグ]) VALUES (N'1234567890', N'A1', N'{If(isSisetsu, "7.1.000", "7.2.000")}', N'-'); " &
                    "INSERT INTO [K_アップロード] ([更新キー], [Seq番号], [データ情報]) VALUES (NEWID(), 1, N'old')")
            Next
            Dim command = New ProgramDbStoreCommand()
            Dim parameter = New CommandParameter With {.ConnectionFactory = New ConnectionFactory(sql_.DataSource, sql_.UserId, sql_.Password)}
            Assert.Equal(ExecutabilityDiv.Can, (Await command.CanExecuteAsync(parameter)).Div)

            Await command.ExecuteAsync(parameter, NoProgress)

            ' Only the older facility database is rewritten: its version, flag, previous-version
            ' and resident-software columns take the values asserted here, and its history text
            ' and upload date are set.
            Dim maintenance = Query("VeltaTix_特養", "SELECT * FROM [K_管理情報]").Rows(0)
            Assert.Equal({"7.2.000", "完", "7.0.000", "1.3.0"}, {"施設系_最新バージョン番号", "プログラム更新中フラグ", "更新直前バージョン番号", "常駐ソフト_最新バージョン番号"}.Select(Function(c) maintenance(c).ToString()))
            Assert.Equal("施設の帳票を直しました。", maintenance("バージョンアップ更新履歴"))
            Assert.False(maintenance.IsNull("施設系_最新プログラムアップロード日付"))
            ' After the run there are two chunks, ordered by Seq番号, and their joined hex equals
            ' the zip's hex. So the single "old" row has been replaced, not kept.
            Dim chunks = Query("VeltaTix_特養", "SELECT [データ情報] FROM [K_アップロード] ORDER BY [Seq番号]").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToArray()
            Assert.Equal(2, chunks.Length)
            Assert.Equal(Hex(Path.Combine(Bundle, "VeltaTixSisetsuEx.zip")), String.Concat(chunks))
            Assert.Equal(Hex(Path.Combine(Bundle, "VeltaTixWebTools.zip")), Query("VeltaTix_特養", "SELECT [データ情報] FROM [K_アップロード_常駐ソフト]").Rows(0)(0).ToString())
            ' The home-care database, already at the bundle's 7.2.000, keeps both its "-" flag and
            ' its old upload.
            Assert.Equal("-", Query("VeltaTix_居宅", "SELECT [プログラム更新中フラグ] FROM [K_管理情報]").Rows(0)(0))
            Assert.Equal("old", Query("VeltaTix_居宅", "SELECT [データ情報] FROM [K_アップロード]").Rows(0)(0))
        End Function

        <Fact>
        Public Async Function FcpAspUpgradeIsNeedlessWithoutIisOrItsApplicationAndBlockedWithoutSqlServerOrAMigratedDatabase() As Task
            ' The steps run in this order: without IIS the result is NeedNot. With IIS 10 but only
            ' another application, it is NeedNot with the message shown. With the application but
            ' no server version, it is CanNot. With version 15 and an unmigrated database, it is
            ' still CanNot; only the migrated mark gives Can.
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

            ' A version-6 database (so that no other job here takes it), migrated to FILESTREAM.
            sql_.CreateFromScript("VeltaTix_移行済")
            ' A database at version 6.0.000 is used so that no other test in this class picks it
            ' up.
            sql_.Execute("VeltaTix_移行済", "INSERT INTO [K_管理情報] ([居宅版_最新バージョン番号]) VALUES (N'6.0.000')")
            ZalteRo.My.MySettings.Default("SqlUserId") = sql_.UserId
            ZalteRo.My.MySettings.Default("SqlPassword") = sql_.Password
            parameter.ConnectionFactory = New ConnectionFactory(sql_.DataSource, sql_.UserId, sql_.Password)
            parameter.SqlServer.CurrentProductVersion = New Version(15, 0)
            Assert.Equal(ExecutabilityDiv.CanNot, (Await command.CanExecuteAsync(parameter)).Div)
            ' Setting the migration column of K_管理情報 to a 済 value is the only change between the
            ' CanNot and the Can below.
            sql_.Execute("VeltaTix_移行済", "UPDATE [K_管理情報] SET [データ更新情報_バイナリ_FS移行] = N'済 2026/12/01'")
            Assert.Equal(ExecutabilityDiv.Can, (Await command.CanExecuteAsync(parameter)).Div)
        End Function

        <Fact>
        Public Async Function FcpAspUpgradeInstallsWebDeployAndSyncsThePackageKeepingSiteData() As Task
            Dim site = Folder("site", "App_Data")
            ' Folder returns the App_Data path, so its parent is the site root.
            site = Path.GetDirectoryName(site)
            File.WriteAllText(Path.Combine(site, "App_Data", "fcp.db"), "site data")
            File.WriteAllText(Path.Combine(site, "Web.config"), "old")
            File.WriteAllText(Path.Combine(site, "old.aspx"), "old")
            File.WriteAllText(Path.Combine(work_, "iis.ini"), "Default Web Site/fcportable_asp_v2 = " & site)
            Dim msiLog = Path.Combine(Bundle, "WebDeploy_amd64_ja-JP.log")
            File.Delete(msiLog)

            ' Afterwards: the MSDeploy key reads 3.6.0 and MsDepSvc is running. Web.config is
            ' replaced and the bin file is added. App_Data keeps its data, no packages.config is
            ' laid, and old.aspx stays.
            Await New FcpAspUpgradeCommand().ExecuteAsync(New CommandParameter(), NoProgress)

            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\IIS Extensions\MSDeploy\3")
                Assert.Equal("3.6.0", key.GetValue("Version"))
            End Using
            Assert.Contains("[MsDepSvc]" & vbLf & "status = Running", File.ReadAllText(Path.Combine(work_, "services.ini")))
            Assert.True(File.Exists(msiLog))
            Assert.Equal("<?xml version=""1.0""?>" & vbLf & "<configuration />" & vbLf, File.ReadAllText(Path.Combine(site, "Web.config")))
            Assert.True(File.Exists(Path.Combine(site, "bin", "fcportableasp.txt")))
            Assert.Equal("site data", File.ReadAllText(Path.Combine(site, "App_Data", "fcp.db")))
            Assert.False(File.Exists(Path.Combine(site, "packages.config")))
            Assert.True(File.Exists(Path.Combine(site, "old.aspx")))

            ' Installed now (registry and service): a second run only starts the stopped agent.
            Dim services = Path.Combine(work_, "services.ini")
            ' Marking the service Stopped and removing the log sets up the second run. It must
            ' start the service again without reinstalling, which the missing log then shows.
            File.WriteAllText(services, File.ReadAllText(services).Replace("status = Running", "status = Stopped"))
            File.Delete(msiLog)
            Await New FcpAspUpgradeCommand().ExecuteAsync(New CommandParameter(), NoProgress)
            Assert.False(File.Exists(msiLog))
            Assert.Contains("[MsDepSvc]" & vbLf & "status = Running", File.ReadAllText(services))
        End Function

    End Class

End Namespace
