Imports System.IO
Imports System.Windows.Forms
Imports BrameTra
Imports Xunit

Namespace VeltaTixV5.Menu
    ''' <summary>
    ''' The namespace and the two-level call give _StackTrace a known call chain; the test expects
    ''' the text to begin at "Menu.Form1.Outer(".
    ''' </summary>
    Public Class Form1
        Public Shared Function Outer() As String
            Return Inner()
        End Function
        Private Shared Function Inner() As String
            Return fc._StackTrace()
        End Function
    End Class
End Namespace

Namespace BrameTraTests
    <Collection("BrameTra")>
    Public Class SystemJobTests
        Inherits JapaneseCultureTest
        ''' <summary>
        ''' Only the Log list of the shared fixture is read here.
        ''' </summary>
        Private ReadOnly fx As BrameTraFixture

        Public Sub New(fx As BrameTraFixture)
            Me.fx = fx
        End Sub

        ''' <summary>Job 10: version strings, paths, drive type, stack trace and the exception report.</summary>
        <Fact>
        Public Sub SystemHelpersAndDiagnostics()
            With fc.aシステム関係
                Dim v = .バージョン番号_簡易()
                Assert.Matches("^\d+\.\d+\.\d{3}$", v)
                ' Each part is weighted by 1,000,000, 1,000 and 1: 2.1.005 gives 2,000,000 + 1,000
                ' + 5 = 2001005. 7.10.000 gives 7010000, which is below 8001000.
                Assert.Equal(2001005, .GetIntegerVersionNumber("2.1.005"))
                Assert.True(.GetIntegerVersionNumber("7.10.000") < .GetIntegerVersionNumber("8.1.000"))
                ' A relative path is joined with one backslash, and a leading backslash is not
                ' doubled.
                Assert.Equal(.実行時のEXEパス() & "\data\a.txt", .実行時のEXEパスを追加した完全パスを作成("data\a.txt"))
                Assert.Equal(.実行時のEXEパス() & "\a.txt", .実行時のEXEパスを追加した完全パスを作成("\a.txt"))
                Assert.Equal(en.DriveType.Fixed, .GetDriveType("/"))
                Assert.Equal(en.DriveType.DRIVE_NOT_READY, .GetDriveType("Q:"))
                ' Only the line with an "in" location is kept; it is cut to the file name and line
                ' and given a leading ■. "at Y" has no location and is dropped.
                Assert.Equal("■a.vb:line 3" & vbCrLf, .Editスタックトレース("at X in C:\src\a.vb:line 3" & vbCrLf & "at Y"))
            End With
            Assert.StartsWith("Menu.Form1.Outer(", VeltaTixV5.Menu.Form1.Outer())
            Dim ended = False
            ' The handler records that _Exception raises the end event; it is removed in Finally
            ' so later tests do not trip it.
            Dim onEnd As aシステム関係_DATA._evEndEventHandler = Sub() ended = True
            AddHandler aシステム関係_DATA._evEnd, onEnd
            Try
                fc._Exception("想定外のエラー")
            Finally
                RemoveHandler aシステム関係_DATA._evEnd, onEnd
            End Try
            Assert.True(ended)
            ' The logged report starts with the message and two carriage returns and includes the
            ' calling test's stack.
            Assert.Contains(fx.Log, Function(m) m.StartsWith("想定外のエラー" & vbCr & vbCr) AndAlso m.Contains("SystemJobTests"))
            Assert.Contains(" 想定外のエラー", File.ReadAllText(fファイル関係_Data_Path(PropLog.LogFileName)))
            ' The report closed the update connection; the next use connects again.
            fc.AdoObj_Upd.GetRs("Select Count(*) As [n] From [K_管理情報]")
            ' The report closed the update connection, so this read succeeding shows that the next
            ' use reconnects.
            Assert.Equal(1, fc.AdoObj_Upd.GetInt("n"))
        End Sub

        Private Shared Function fファイル関係_Data_Path(name As String) As String
            Return Path.Combine(fc.aシステム関係.実行時のEXEパス(), name)
        End Function
    End Class

    ''' <summary>Sets BACKEND_SERVICES, so it runs with the other tests that do (FcFsMigration's).</summary>
    <Collection("BACKEND_SERVICES")>
    Public Class ServiceCheckTests
        Inherits JapaneseCultureTest
        ''' <summary>Job 11: a running SQL Server service passes; an unknown one shows the stop dialog with the computer name and logs.</summary>
        <Fact>
        Public Sub SqlServerServiceCheck()
            ' A listener stands for the running instance: the service stand-in reports Running while its address answers.
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            ' Port 0 lets the system pick a free port, and the settings file then names it as the
            ' service's address.
            listener.Start()
            Dim settings = Path.GetTempFileName()
            File.WriteAllText(settings, "[MSSQL$BRAMETRA]" & vbLf & "address = 127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & vbLf)
            Environment.SetEnvironmentVariable("BACKEND_SERVICES", settings)
            Try
                Assert.True(mSQLServerサービス開始確認.IsSQL_Serverサービス中("MSSQL$BRAMETRA"))
                Dim shown As String = Nothing
                Dim timer As Timer = Nothing
                ' Polls the open forms for the stop dialog, copies its text and closes it, so the
                ' modal call below can return.
                Dim onTick As EventHandler = Sub()
                                           For Each f As Form In Application.OpenForms
                                               If TypeOf f Is dlgSqlServerサービス停止 Then
                                                   shown = f.Controls("RichTextBox1").Text
                                                   f.Close()
                                                   timer.Stop()
                                                   Exit For
                                               End If
                                           Next
                                       End Sub
                ' Starts as True, so the False asserted later must come from the check itself.
                Dim result As Boolean = True
                ' The timer must tick on the same thread whose modal dialog loop is running, which
                ' is the UI thread.
                UiThread.Run(Sub()
                                 timer = New Timer With {.Interval = 200}
                                 AddHandler timer.Tick, onTick
                                 timer.Start()
                                 result = mSQLServerサービス開始確認.IsSQL_Serverサービス中("MSSQL$NONE")
                                 timer.Dispose()
                             End Sub)
                Assert.False(result)
                Assert.Contains("MSSQL$NONE", shown)
                Assert.Contains("「" & My.Computer.Name & "」", shown)
                Assert.Contains("エラー詳細：", File.ReadAllText(Path.Combine(fc.aシステム関係.実行時のEXEパス(), PropLog.LogFileName)))
            Finally
                ' Cleared first so other BACKEND_SERVICES tests do not see this settings file.
                Environment.SetEnvironmentVariable("BACKEND_SERVICES", Nothing)
                listener.Stop()
                File.Delete(settings)
            End Try
        End Sub

        ''' <summary>Job 11's start branch: a stopped SQL Server service is started through %ComSpec% /c net start (stubs/Installers, the service stand-in beside it), and the check passes.</summary>
        <Fact>
        Public Sub StoppedSqlServerServiceIsStartedThroughNetStart()
            ' A fresh folder per run keeps the stub executables and the pid file apart from other
            ' runs.
            Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "netstart-" & Guid.NewGuid().ToString("N"))).FullName
            Dim bin = AppDomain.CurrentDomain.BaseDirectory, instance = "N" & Process.GetCurrentProcess().Id
            ' The same stub stands in for both cmd.exe and net.exe; ComSpec below makes "%ComSpec%
            ' /c net start" run it, and each stub writes a line to installers.log.
            File.Copy(Path.Combine(bin, "Installers.exe"), Path.Combine(dir, "cmd.exe"))
            File.Copy(Path.Combine(bin, "Installers.exe"), Path.Combine(dir, "net.exe"))
            File.Copy(Path.Combine(bin, "System.ServiceProcess.dll"), Path.Combine(dir, "System.ServiceProcess.dll"))
            Dim pids = Path.Combine(dir, "pids")
            File.WriteAllText(Path.Combine(dir, "services.ini"), SqlServerFixture.ServiceSection(instance, SqlServerFixture.FreePort(), dir, pids, "15.0.2000.5"))
            Environment.SetEnvironmentVariable("BACKEND_SERVICES", Path.Combine(dir, "services.ini"))
            Environment.SetEnvironmentVariable("ComSpec", Path.Combine(dir, "cmd.exe"))
            Try
                Dim result = False, boxes = 0
                ' The message boxes before and after the start wait for OK: each is closed as it shows.
                Dim check = Sub(suppress As Boolean)
                                ' Any open form is closed on each 200 ms tick, counting it, so the
                                ' message boxes around the start do not block the modal check.
                                UiThread.Run(Sub()
                                                 Using timer As New Timer With {.Interval = 200}
                                                     AddHandler timer.Tick, Sub()
                                                                                ' ToArray takes a copy because closing a form
                                                                                ' changes Application.OpenForms while it is being
                                                                                ' walked.
                                                                                For Each f In Application.OpenForms.Cast(Of Form)().ToArray()
                                                                                    f.Close()
                                                                                    boxes += 1
                                                                                Next
                                                                            End Sub
                                                     timer.Start()
                                                     result = mSQLServerサービス開始確認.IsSQL_Serverサービス中("MSSQL$" & instance, suppress)
                                                 End Using
                                             End Sub)
                            End Sub
                check(False)
                Assert.True(result)
                ' One start gives two log lines: the command shell call and the net call it passes
                ' on.
                Assert.Equal({$"CMD /c net start MSSQL${instance}", $"NET start MSSQL${instance}"}, File.ReadAllLines(Path.Combine(dir, "installers.log")))
                ' Stopped again, it is started with no message box when they are suppressed.
                Process.GetProcessById(CInt(File.ReadAllLines(pids).Last())).Kill()
                ' Waits for the killed service process to be gone before checking again, so the
                ' check finds it stopped.
                Threading.Thread.Sleep(1000)
                boxes = 0
                check(True)
                Assert.True(result)
                Assert.Equal(0, boxes)
                ' The second start adds two more lines to the first two, and with suppress set no
                ' form was closed.
                Assert.Equal(4, File.ReadAllLines(Path.Combine(dir, "installers.log")).Length)
            Finally
                Environment.SetEnvironmentVariable("BACKEND_SERVICES", Nothing)
                Environment.SetEnvironmentVariable("ComSpec", Nothing)
                ' Stops the service process left by the last start, if one was started, before the
                ' folder is deleted.
                If File.Exists(pids) Then Process.GetProcessById(CInt(File.ReadAllLines(pids).Last())).Kill()
                Directory.Delete(dir, True)
            End Try
        End Sub
    End Class
End Namespace
