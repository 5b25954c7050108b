Imports System.IO
Imports Xunit

Namespace GardeRioTests
    ''' <summary>GardeRio's four jobs, each through GardeRio.exe started with the installer stand-ins.</summary>
    Public Class GardeRioJobsTests
        Private Const Version As String = "14.0.1000.169"

        <Fact>
        Public Sub QueryPrintsTheSqlServerSetupVersionOrNothing()
            Using home As New GardeRioHome()
                ' Only the packed SQLEXPR_x64_JPN.exe is there; unknown items are skipped.
                Assert.Equal(Version & "," & Version, home.Query("/query=SqlServerVersion,Other,SqlServerVersion"))
                File.Delete(Path.Combine(home.Dir, "MS_SQL_Server_2017/SQLEXPR_x64_JPN.exe"))
                Assert.Equal("", home.Query("/query=SqlServerVersion"))
            End Using
        End Sub

        <Fact>
        Public Sub ServerInstallRunsDotNetUnpacksRunsSqlSetupThenVeltaTix()
            Using home As New GardeRioHome(release:=0)
                Assert.Equal(0, home.Run("/edition=server /auto_start /db_instance_name=FcTest"))

                Dim log As String() = home.Log
                Assert.Equal(4, log.Length)
                Assert.Equal("DOTNET /norestart /ChainingPackage setup", log(0))
                Assert.Equal("EXTRACT /u /x:" & Path.Combine(home.Dir, "MS_SQL_Server_2017/SQLEXPR_x64_JPN"), log(1))
                Assert.StartsWith("SETUP /QS /IACCEPTSQLSERVERLICENSETERMS /SkipRules=FusionRebootCheck /ACTION=Install /FEATURES=SQL /INSTANCENAME=FcTest ", log(2))
                Assert.Contains(" /INSTANCEDIR=" & GardeRioHome.InstanceDir & " ", log(2))
                Assert.Equal("VELTATIX ", log(3))
                Assert.True(Directory.Exists(Path.Combine(GardeRioHome.InstanceDir, "MSSQL14.FCTEST")))
                ' The .NET stand-in wrote Release 379893, and the setup is unpacked now: only setup runs,
                ' for the settings' instance.
                Assert.Equal(0, home.Run("/edition=server /auto_start /skip_fc_install"))
                Assert.Equal(5, home.Log.Length)
                Assert.Contains(" /INSTANCENAME=VeltaTixV6 ", home.Log(4))
                ' Its data folder (MSSQL14.VELTATIXV6) is there now: the database install is skipped.
                Assert.Equal(0, home.Run("/edition=server /auto_start /skip_fc_install"))
                Assert.Equal(5, home.Log.Length)
            End Using
        End Sub

        <Fact>
        Public Sub ClientInstallRunsNativeClientThroughComSpecThenVeltaTix()
            Using home As New GardeRioHome()
                Assert.Equal(0, home.Run("/edition=client /auto_start"))

                Dim msi As String = Path.Combine(home.Dir, "MS_SQL_Server_2017/NativeClient/x64/sqlncli.msi")
                Assert.Equal({"CMD /c ""msiexec /i " & msi & " /passive IACCEPTSQLNCLILICENSETERMS=YES """,
                              "MSIEXEC /i " & msi & " /passive IACCEPTSQLNCLILICENSETERMS=YES",
                              "VELTATIX "}, home.Log)
            End Using
        End Sub

        <Fact>
        Public Sub CancelExitsWithCode2()
            Using home As New GardeRioHome()
                Assert.Equal(2, home.Run("", click:="キャンセル"))
                Assert.Empty(home.Log)
            End Using
        End Sub

        <Fact>
        Public Sub FailingStepExitsWithCode1AndStopsWhereTheCodeStops()
            ' Release just below 4.5.2's runs the .NET installer; its failure still lets SQL setup run.
            Using home As New GardeRioHome(release:=379892)
                home.Env("INSTALLERS_EXIT_DOTNET") = "5"
                Assert.Equal(1, home.Run("/edition=server /auto_start"))
                Assert.Equal({"DOTNET", "EXTRACT", "SETUP"}, home.Log.Select(Function(l) l.Split(" "c)(0)))
            End Using
            ' A failing extractor: SQL setup is not run.
            Using home As New GardeRioHome()
                home.Env("INSTALLERS_EXIT_EXTRACT") = "3"
                Assert.Equal(1, home.Run("/edition=server /auto_start"))
                Assert.Equal({"EXTRACT"}, home.Log.Select(Function(l) l.Split(" "c)(0)))
            End Using
            Using home As New GardeRioHome()
                ' A failing VeltaTix installer.
                home.Env("INSTALLERS_EXIT_VELTATIX") = "1"
                Assert.Equal(1, home.Run("/edition=client /auto_start"))
                ' A missing native-client package (msiexec 1619): VeltaTix is not run.
                File.Delete(Path.Combine(home.Dir, "MS_SQL_Server_2017/NativeClient/x64/sqlncli.msi"))
                Assert.Equal(1, home.Run("/edition=client /auto_start"))
                Assert.Equal({"CMD", "MSIEXEC", "VELTATIX", "CMD", "MSIEXEC"}, home.Log.Select(Function(l) l.Split(" "c)(0)))
            End Using
        End Sub
    End Class
End Namespace
