' Runs an installer front end that chains several setup programs and reports the outcome through
' the process exit code. On load it fills comboDrives from the ready fixed drives, then reads
' command-line switches that can preselect the edition, drive and SQL instance name, skip the
' final install, or press OK automatically. The OK handler runs the .NET 4.5.2 installer if
' needed, then either a full SQL Server install (server edition) or the SQL native client, then
' the newest matching application installer, waiting for each process. driveList and comboDrives
' share indexes, which getDbInstallPath depends on. Failures set the Error exit code, and
' OnFormClosed turns any other close except OK into Cancel.
Imports System.Reflection
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Public Class FormStart
    ''' <summary>
    ''' Values written to Environment.ExitCode, so whatever launched this program can tell success,
    ''' failure and cancellation apart.
    ''' </summary>
    Private Enum GardeRioExitCode As Integer
        Success = 0
        [Error] = 1
        Cancel = 2
    End Enum

    ''' <summary>
    ''' Passed to SQL Server setup as /SAPWD, the sa login password, because setup uses
    ''' /SECURITYMODE=SQL.
    ''' </summary>
    Private Const dbPassword As String = "<SA_PASSWORD>"
    ''' <summary>
    ''' Holds the same drives in the same order as the comboDrives items, so a combo index is also
    ''' an index into this list.
    ''' </summary>
    Private driveList As List(Of DriveInfo)
    Private skipFcInstall As Boolean = False
    ''' <summary>
    ''' Starts from the settings value and is replaced only by a non-empty db_instance_name switch.
    ''' </summary>
    Private sqlInstanceName As String = My.Settings.instance
    ''' <summary>
    ''' Set by auto_start. It makes the Load handler click OK and suppresses the prompt about setup
    ''' duration.
    ''' </summary>
    Private autoStart As Boolean

    Private Sub FormStart_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            My.Application.Log.WriteEntry(DateTime.Now.ToString() & " プログラム起動：" & Environment.CommandLine)
            My.Application.Log.WriteEntry("FormStart_Load：開始")

            driveList = New List(Of DriveInfo)()

            Dim allDrives As DriveInfo() = DriveInfo.GetDrives()
            For Each d As DriveInfo In allDrives
                ' Removable, network and not-ready drives are left out, so only drives that can
                ' host the database folder are offered.
                If d.IsReady And d.DriveType = DriveType.Fixed Then
                    driveList.Add(d)
                End If
            Next

            For Each drive In driveList
                ' For example, a ready fixed drive labelled System appears as "C:\[System]
                ' [Fixed]".
                comboDrives.Items.Add(drive.Name + String.Format("[{0}] [{1}]", drive.VolumeLabel, drive.DriveType.ToString()))
            Next

            If comboDrives.Items.Count > 0 Then
                comboDrives.SelectedIndex = 0
            End If

            ' Must follow the filling of driveList, because db_instance_drive is matched against
            ' that list and overrides the default selection.
            ParseCommandLineArgs()

            ' Checked after every switch has been parsed, so auto_start works in any position.
            ' PerformClick runs the whole install inside Load, before the form is first shown.
            If autoStart Then
                btnOk.PerformClick()
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex)

            MsgBox(ex.Message & vbCr & ex.StackTrace)
        Finally
            My.Application.Log.WriteEntry("FormStart_Load：終了")
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)

        ' A successful OK keeps Success, and a failed OK keeps Error. Every other close, such as
        ' the Cancel button or the window's close box, reports Cancel.
        If Not (DialogResult = DialogResult.OK OrElse Environment.ExitCode = GardeRioExitCode.[Error]) Then
            'キャンセル
            Environment.ExitCode = GardeRioExitCode.Cancel
        End If
    End Sub

    Private Sub ParseCommandLineArgs()
        Dim args As String() = Environment.GetCommandLineArgs()

        ' Index 0 is the program path. Each argument is tried against the switches in turn, and
        ' Continue For stops at the first one that matches.
        For i As Integer = 1 To args.Length - 1
            Dim arg As String = args(i)

            'サーバー・クライアントの選択
            Dim edition As String = CommandLineHelper.ParseCommandLineArg(arg, "edition")
            If Not String.IsNullOrEmpty(edition) Then
                ' The edition named on the command line is fixed by disabling the other radio
                ' button. An unrecognised value changes nothing but still consumes the argument.
                If edition.Equals("server", StringComparison.OrdinalIgnoreCase) Then
                    rbServer.Checked = True
                    rbClient.Enabled = False
                ElseIf edition.Equals("client", StringComparison.OrdinalIgnoreCase) Then
                    rbClient.Checked = True
                    rbServer.Enabled = False
                End If

                Continue For
            End If

            'DBinstanceドライブの指定
            Dim instanceDrive As String = CommandLineHelper.ParseCommandLineArg(arg, "db_instance_drive")
            If Not String.IsNullOrEmpty(instanceDrive) Then
                For index As Integer = 0 To driveList.Count - 1
                    Dim drive As DriveInfo = driveList(index)
                    ' The value is a bare drive letter, so "D" matches "D:\". A letter with no
                    ' matching drive leaves the default selection and the combo box enabled.
                    If drive.Name.Equals(instanceDrive + ":\", StringComparison.OrdinalIgnoreCase) Then
                        comboDrives.SelectedIndex = index
                        comboDrives.Enabled = False
                    End If
                Next

                Continue For
            End If

            'FCのインストールをスキップする
            If Not (CommandLineHelper.ParseCommandLineArg(arg, "skip_fc_install") Is Nothing) Then
                skipFcInstall = True

                Continue For
            End If

            'SQLサーバーのインスタンス名を指定する
            Dim instanceName As String = CommandLineHelper.ParseCommandLineArg(arg, "db_instance_name")
            If Not String.IsNullOrEmpty(instanceName) Then
                sqlInstanceName = instanceName

                Continue For
            End If

            'プロンプト表示せずにインストールを開始する
            If Not (CommandLineHelper.ParseCommandLineArg(arg, "auto_start") Is Nothing) Then
                autoStart = True

                Continue For
            End If

        Next
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        My.Application.Log.WriteEntry("btnCancel_Click")

        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Try
            My.Application.Log.WriteEntry("btnOk_Click：開始")

            Dim fwExitCode As Integer = 0
            Dim FcExitCode As Integer = 0
            Dim sqlExitCode As Integer = 0

            ' The installer's exit code is not checked here. It is judged later together with the
            ' SQL result.
            If Not (WindowsVersions.win10 OrElse Library.installedDotNetFramework452()) Then
                MsgBox("ファーストケアには『.NET Framework 4.5.2』が必要となります。" & vbCr & "インストーラーを起動します。")
                fwExitCode = executeDotNetFwInstall()
            End If

            If rbServer.Checked Then
                If Not Library.isRunning64bit() Then
                    MsgBox("サーバー版のインストールには64ビットのWindowsが必要です。")
                    ' Returning from inside the Try still runs the Finally block but skips
                    ' Me.Close, so the form stays open with the exit code unchanged.
                    Return
                End If

                ' An existing data folder on the selected drive counts as a previous install. SQL
                ' setup is skipped and sqlExitCode stays 0.
                If Not Directory.Exists(Path.Combine(getDbInstallPath(), My.Settings.dataSubFolder)) Then
                    If Not autoStart Then
                        MsgBox("データベースのセットアップを開始します。所要時間は５分～１０分です")
                    End If

                    sqlExitCode = executeInstallSQLserver(False)
                Else
                    MsgBox("当ＰＣにファーストケアのデータが見つかりました。" & vbCr & "データのセットアップをスキップします。")
                End If
            Else
                sqlExitCode = executeInstallSQLserver(True)
            End If

            ' Both results are checked before the application install, and a non-zero code from
            ' either aborts with a message that lists both codes. 3010 and 1641 are the Windows
            ' installer codes for a required or started reboot.
            If Not fwExitCode = 0 Or Not sqlExitCode = 0 Then
                Dim errorMessage As New StringBuilder
                If Not fwExitCode = 0 Then
                    If Not fwExitCode = 3010 And Not fwExitCode = 1641 Then
                        errorMessage.AppendLine("『.NET Framework 4.5.2』のインストールに失敗しました。")
                    Else
                        errorMessage.AppendLine("ＰＣを再起動してもう一度インストールをしてください。")
                    End If
                    errorMessage.AppendLine("")
                End If
                If Not sqlExitCode = 0 Then
                    errorMessage.AppendLine("データベースのインストールに失敗しました。")
                    If Not fwExitCode = 3010 And Not fwExitCode = 1641 Then
                        errorMessage.AppendLine("ＰＣを再起動してもう一度インストールをしてください。")
                    End If
                    errorMessage.AppendLine("")
                End If
                errorMessage.AppendLine(String.Format(".NET Frameworkのインストール終了コード：{0}", fwExitCode))
                errorMessage.AppendLine(String.Format("SQLserverのインストール終了コード：{0}", sqlExitCode))

                Throw New ApplicationException(errorMessage.ToString())
            End If

            ' With skip_fc_install set, the run still ends as Success without any final message.
            If Not skipFcInstall Then
                'ファーストケアのインストール
                FcExitCode = executeFcInstall()
                If Not FcExitCode = 0 Then
                    Dim errorMessage As New StringBuilder
                    If Not FcExitCode = 0 Then
                        errorMessage.AppendLine("ファーストケアのインストールに失敗しました。")
                        errorMessage.AppendLine("")
                    End If
                    errorMessage.AppendLine(String.Format("ファーストケアのインストール終了コード：{0}", FcExitCode))

                    Throw New ApplicationException(errorMessage.ToString())
                End If

                MsgBox("ファーストケアのインストールが完了しました。")
            End If

            Environment.ExitCode = GardeRioExitCode.Success
            DialogResult = DialogResult.OK
        Catch ex As Exception
            Environment.ExitCode = GardeRioExitCode.[Error]
            My.Application.Log.WriteException(ex)

            MsgBox(ex.Message & vbCr & ex.StackTrace)
        Finally
            My.Application.Log.WriteEntry("btnOk_Click：終了")
        End Try

        ' Reached after success or after a caught failure, so OnFormClosed sees the exit code set
        ' above.
        Me.Close()
    End Sub

    <FileIOPermission(SecurityAction.LinkDemand)>
    Private Function executeDotNetFwInstall() As Integer
        Dim startInfo = New ProcessStartInfo()
        ' The installer path in settings is relative to the folder of this program.
        startInfo.FileName = Path.Combine(My.Application.Info.DirectoryPath(), My.Settings.dotNet452InstallerPath)
        startInfo.CreateNoWindow = True
        startInfo.UseShellExecute = True
        startInfo.ErrorDialog = True
        startInfo.ErrorDialogParentHandle = Me.Handle
        ' /norestart makes a required reboot come back as exit code 3010 or 1641 instead of
        ' restarting the PC while this program waits.
        startInfo.Arguments = " /norestart /ChainingPackage setup"

        Dim p As Process = Process.Start(startInfo)
        p.WaitForExit()

        Return p.ExitCode
    End Function

    Private Function executeFcInstall() As Integer
        ' If no matching file is found the path is empty, and Process.Start then throws.
        ' btnOk_Click catches that and reports it as an error.
        Dim p As Process = Process.Start(getVeltaTixExe())
        p.WaitForExit()

        Return p.ExitCode
    End Function

    <FileIOPermission(SecurityAction.LinkDemand)>
    Private Function getVeltaTixExe() As String
        'Return e.g. C:\My Program\your.exe
        Dim toReturn As String = ""

        Dim currentDir As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)

        'Step through all VeltaTix* files in starting directory
        Dim sFile As String = Dir(Path.Combine(currentDir, "VeltaTix*.*"))
        Dim exeName As String = ""

        Do Until sFile = ""
            ' The test is case-insensitive and matches "exe" anywhere in the name, not only in the
            ' extension.
            If InStr(LCase(sFile), "exe") > 0 Then
                If "" <> sFile Then
                    'Is this our first file? 
                    If "" = exeName Then
                        exeName = sFile
                        toReturn = currentDir & "\" & sFile
                    Else
                        'Is this more recent than the first one we found?
                        If exeName < sFile Then
                            exeName = sFile
                            toReturn = currentDir & "\" & sFile
                        End If
                    End If
                End If
            End If
            sFile = Dir()
        Loop

        Return toReturn
    End Function

    Private Function executeInstallSQLserver(isClient As Boolean) As Integer
        My.Application.Log.WriteEntry("executeInstallSQLserver：開始")

        Try
            If isClient Then
                ' The client edition installs only the native client and never touches the drive
                ' selection or the instance name.
                Return installSqlNativeClient()
            End If

            Dim sqlServerSetupDir As String = Library.GetSqlServerSetupDir()
            Dim sqlSetupExe As String = Path.Combine(sqlServerSetupDir, "setup.exe")

            ' When setup.exe has not been extracted yet, a self-extracting package named after the
            ' folder plus ".exe" is run with /u /x to unpack into that folder.
            If Not File.Exists(sqlSetupExe) Then
                Dim startInfo = New ProcessStartInfo()
                startInfo.FileName = sqlServerSetupDir & ".exe"
                startInfo.Arguments = String.Format("/u /x:""{0}""", sqlServerSetupDir)
                startInfo.UseShellExecute = False
                startInfo.WindowStyle = ProcessWindowStyle.Hidden

                My.Application.Log.WriteEntry("セットアップファイルを解凍します。（" & startInfo.FileName & "）")
                Using p As Process = Process.Start(startInfo)
                    p.WaitForExit()
                    If p.ExitCode <> 0 Then
                        My.Application.Log.WriteException(New Exception("セットアップファイルの解凍時にエラーが発生しました。"))
                        ' An extraction failure is returned as the SQL exit code, so the caller
                        ' reports it as a database install failure.
                        Return p.ExitCode
                    End If
                End Using
            End If

            Dim setupStartInfo = New ProcessStartInfo()
            setupStartInfo.FileName = sqlSetupExe
            setupStartInfo.CreateNoWindow = True
            setupStartInfo.UseShellExecute = True
            setupStartInfo.ErrorDialog = True
            setupStartInfo.ErrorDialogParentHandle = Me.Handle
            ' /QS runs setup unattended while still showing progress. The instance directory comes
            ' from the selected drive, and mixed-mode authentication is enabled together with the
            ' sa password.
            setupStartInfo.Arguments = String.Format(" /QS /IACCEPTSQLSERVERLICENSETERMS /SkipRules=FusionRebootCheck /ACTION=Install /FEATURES={0} /INSTANCENAME={1} /AGTSVCACCOUNT=""NT AUTHORITY\Network Service"" /SQLSVCACCOUNT=""NT AUTHORITY\Network Service"" /SQLSYSADMINACCOUNTS=""BUILTIN\ADMINISTRATORS"" /SECURITYMODE=SQL /SAPWD={2}  /INSTANCEDIR=""{3}"" /NPENABLED=1 /TCPENABLED=1 /FILESTREAMLEVEL=3 /FILESTREAMSHARENAME=""SQLFS_VELTATIXV6"" ", "SQL", sqlInstanceName, dbPassword, getDbInstallPath())
            My.Application.Log.WriteEntry("SQL Server をインストールします。（" & setupStartInfo.FileName & "）")
            Using setupProcess As Process = Process.Start(setupStartInfo)
                setupProcess.WaitForExit()
                ' The exit code is returned either way. A non-zero code is only logged here and is
                ' turned into an error by btnOk_Click.
                If setupProcess.ExitCode <> 0 Then
                    My.Application.Log.WriteException(New Exception("SQL Server のインストール時にエラーが発生しました。"))
                End If
                Return setupProcess.ExitCode
            End Using
        Finally
            My.Application.Log.WriteEntry("executeInstallSQLserver：終了")
        End Try
    End Function

    Private Function getDbInstallPath() As String
        Dim drive As DriveInfo = driveList(comboDrives.SelectedIndex)
        ' Drive names include the root separator, so "D:\" gives "D:\" followed by the data folder
        ' from settings. "C" is used only if a name comes back empty.
        Return Path.Combine(CType(IIf(drive.Name <> "", drive.Name, "C"), String), My.Settings.dataFolder)
    End Function

    Private Function installSqlNativeClient() As Integer
        Dim sqlMsiPath As String = Path.Combine(Library.GetSqlNativeClientSetupDir(), "sqlncli.msi")
        Dim startInfo = New ProcessStartInfo()

        startInfo.FileName = Environment.GetEnvironmentVariable("ComSpec")
        startInfo.CreateNoWindow = True
        startInfo.UseShellExecute = False
        ' msiexec is run through cmd /c. The outer pair of quotes wraps the whole command, because
        ' cmd strips the first and last quote.
        startInfo.Arguments = String.Format("/c ""msiexec /i ""{0}"" /passive IACCEPTSQLNCLILICENSETERMS=YES """, sqlMsiPath)
        startInfo.WorkingDirectory = "C:\"
        startInfo.ErrorDialog = True
        Using p As Process = Process.Start(startInfo)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Sub FormStart_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Switching TopMost on and straight off brings the window to the front without leaving it
        ' pinned above other windows.
        TopMost = True
        TopMost = False
    End Sub
End Class
