Imports System.IO
Imports Xunit
Imports GardeRio

Namespace GardeRioTests
    ''' <summary>The rules GardeRio's jobs rest on, called in this process.</summary>
    Public Class GardeRioRulesTests
        ''' <summary>
        ''' ParseCommandLineArg returns "" for a bare switch, the text after "=" for a value switch,
        ''' and Nothing when there is no match; the switch name is compared without regard to case.
        ''' </summary>
        <Fact>
        Public Sub ParseCommandLineArgMatchesBareAndValueSwitchesIgnoringCase()
            Assert.Equal("", CommandLineHelper.ParseCommandLineArg("/auto_start", "auto_start"))
            Assert.Equal("", CommandLineHelper.ParseCommandLineArg("/AUTO_START", "auto_start"))
            Assert.Equal("Server", CommandLineHelper.ParseCommandLineArg("/EDITION=Server", "edition"))
            ' "/edition=" gives "", the same result as a bare "/edition", so a caller cannot tell
            ' the two apart by the return value.
            Assert.Equal("", CommandLineHelper.ParseCommandLineArg("/edition=", "edition"))
            ' A name that only begins with the wanted one does not match: "/editions=server" gives
            ' Nothing for "edition". A switch without its leading slash does not match either.
            Assert.Null(CommandLineHelper.ParseCommandLineArg("/editions=server", "edition"))
            Assert.Null(CommandLineHelper.ParseCommandLineArg("edition=server", "edition"))
        End Sub

        <Fact>
        Public Sub SetupDirIsTheSetupFolderHoldingSetupExeElseItsPackedSubfolder()
            ' These are the process-wide default settings, so the test puts SetupFolder back in
            ' the Finally block and other tests see it unchanged.
            Dim settings = Global.GardeRio.My.MySettings.Default
            Dim saved As String = settings.SetupFolder
            Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
            Try
                settings.SetupFolder = dir
                ' With no setup.exe in the folder, the result is its SQLEXPR_x64_JPN subfolder.
                Assert.Equal(Path.Combine(dir, "SQLEXPR_x64_JPN"), Library.GetSqlServerSetupDir())
                ' An empty file is enough, because only the presence of setup.exe is checked here.
                File.WriteAllText(Path.Combine(dir, "setup.exe"), "")
                Assert.Equal(dir, Library.GetSqlServerSetupDir())
                ' A relative folder lies beside GardeRio.exe, whatever the working directory.
                settings.SetupFolder = "MS_SQL_Server_2017"
                Dim exeDir As String = Path.GetDirectoryName(GetType(Library).Assembly.Location)
                Assert.Equal(Path.Combine(exeDir, "MS_SQL_Server_2017", "SQLEXPR_x64_JPN"), Library.GetSqlServerSetupDir())
            Finally
                settings.SetupFolder = saved
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub Running64BitReadsTheRealArchitectureBehindX86()
            ' Both variables are saved because environment variables are shared by every test in
            ' this process; setting one to Nothing removes it.
            Dim saved = {Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"), Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432")}
            Try
                Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", "x86")
                Environment.SetEnvironmentVariable("PROCESSOR_ARCHITEW6432", Nothing)
                ' "x86" with no PROCESSOR_ARCHITEW6432 counts as a 32-bit system.
                Assert.False(Library.isRunning64bit())
                ' Windows sets PROCESSOR_ARCHITEW6432 for a 32-bit process on a 64-bit system, so
                ' "AMD64" here must outweigh "x86".
                Environment.SetEnvironmentVariable("PROCESSOR_ARCHITEW6432", "AMD64")
                Assert.True(Library.isRunning64bit())
            Finally
                Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", saved(0))
                Environment.SetEnvironmentVariable("PROCESSOR_ARCHITEW6432", saved(1))
            End Try
        End Sub
    End Class
End Namespace
