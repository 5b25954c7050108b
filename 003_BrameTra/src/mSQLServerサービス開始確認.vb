' Checks whether a named Windows service is running and, if it is stopped or paused, tries to
' start or resume it by running an elevated "net start" or "net continue" through the command
' interpreter. IsSQL_Serverサービス中 passes straight to isInService, which reads the status, calls
' ServiceStart, and then reads the status again with a fresh controller. Any failure ends in a
' dialog owned by parentForm, a log entry and a False result. parentForm is shared module state,
' so callers set it beforehand to give dialogs and elevation errors an owner window.
Imports System.Data.SqlClient
Imports System.ServiceProcess

Public Module mSQLServerサービス開始確認
    Private Const 開始 As String = "net start"
    Private Const 再開 As String = "net continue"
    Public parentForm As Form = Nothing
    ''' <summary>
    ''' The optional flag suppresses only the informational message boxes; the failure dialog in
    ''' isInService is still shown.
    ''' </summary>
    Public Function IsSQL_Serverサービス中(ByVal serviceName As String, _
                                           Optional ByVal is開始メッセージ抑止 As Boolean = False) As Boolean
        If isInService(serviceName, is開始メッセージ抑止) = False Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function isInService(serviceName As String, is開始メッセージ抑止 As Boolean) As Boolean
        ' ret holds the verb used in the success message. It stays "" when the status is neither
        ' Stopped nor Paused (for example a pending state), and the code then goes straight to the
        ' re-check.
        Dim ret = ""
        Dim メッセージ As String = "サービス[ " & serviceName & " ]を開始します" & vbCr & "　※ ファーストケアでは、このサービスが開始されている必要があります"
        Try
            ' If the service does not exist, reading Status throws, and control lands in the Catch
            ' block below.
            Dim service = New ServiceController(serviceName)
            Select Case service.Status
                Case ServiceControllerStatus.Running
                    Return True
                Case ServiceControllerStatus.Stopped
                    If Not is開始メッセージ抑止 Then MsgBox(メッセージ)
                    ' ServiceStart's Boolean result is ignored here; success is judged only by
                    ' re-reading the status below.
                    ServiceStart(serviceName, service.Status)
                    ret = "開始"
                Case ServiceControllerStatus.Paused
                    If Not is開始メッセージ抑止 Then MsgBox(メッセージ)
                    ServiceStart(serviceName, service.Status)
                    ret = "再開"
            End Select

            ' A new controller is created because ServiceController keeps the status it last read
            ' until refreshed.
            service = New ServiceController(serviceName)
            If service.Status = ServiceControllerStatus.Running Then
                If Not is開始メッセージ抑止 Then MsgBox("サービス[ " & serviceName & " ]を、" & ret & "しました")
                Return True
            Else
                ' Throwing sends the "still not running" case into the same Catch dialog and log
                ' path as other failures.
                Throw New Exception("サービスを開始出来ませんでした。")
            End If
        Catch ex As Exception
            Dim sb = New System.Text.StringBuilder()
            sb.AppendLine("サービス<<" & serviceName & ">>を開始できませんでした。 - ")
            If ex.InnerException IsNot Nothing Then
                sb.AppendLine(ex.InnerException.HResult & " " & ex.InnerException.Message)
            End If
            sb.AppendLine(ex.HResult & " " & ex.Message)
            Dim dlg = New dlgSqlServerサービス停止()
            ' The combined text is used as a format string, so a {0} placeholder in the dialog's
            ' preset text becomes the local computer name.
            dlg.RichTextBox1.Text = String.Format(sb.ToString & vbCr & dlg.RichTextBox1.Text, fc.nネットワーク関係.コンピュータ名())
            '対象のコンピュータにサービスの起動を促す
            dlg.ShowDialog(parentForm)
            ' ShowDialog blocks, so the log entry is written only after the user closes the
            ' dialog.
            Call PropLog.SqlLogPut("エラー詳細：" & ex.Message, True)
            '■ログ出力
            Return False
        End Try
    End Function

    ''' <summary>
    ''' status is compared as an Integer, so any value other than ServiceControllerStatus.Stopped,
    ''' such as Paused, runs net continue.
    ''' </summary>
    Private Function ServiceStart(ByVal serviceName As String, Optional status As Integer = ServiceControllerStatus.Stopped) As Boolean
        Try
            Dim startInfo = New ProcessStartInfo
            ' Starting ComSpec with UseShellExecute and the "runas" verb asks Windows for
            ' elevation, which net start/continue needs.
            startInfo.FileName = Environment.GetEnvironmentVariable("ComSpec")
            startInfo.CreateNoWindow = True
            startInfo.UseShellExecute = True
            startInfo.Verb = "runas"
            ' The name is wrapped in double quotes on the command line, so a null name or one
            ' containing a quote is rejected before anything runs.
            If serviceName Is Nothing OrElse serviceName.Contains("""") Then
                Call PropLog.SqlLogPut("エラー詳細(ServiceStart)：" & serviceName, True)
                Return False
            End If
            ' For example, a Stopped service named ABC gives the arguments /c net start "ABC".
            If status = ServiceControllerStatus.Stopped Then
                ' 停止状態
                startInfo.Arguments = "/c " & 開始 & " """ & serviceName & """"
            Else
                ' 一時停止状態
                startInfo.Arguments = "/c " & 再開 & " """ & serviceName & """"
            End If
            If parentForm IsNot Nothing Then
                startInfo.ErrorDialog = True
                startInfo.ErrorDialogParentHandle = parentForm.Handle
            End If
            ' If the user declines the elevation prompt, Process.Start throws and the Catch below
            ' returns False.
            Dim ps = Process.Start(startInfo)
            ps.WaitForExit()

            ' A nonzero exit code from the command counts as failure and is logged with the code.
            If ps.ExitCode <> 0 Then
                Call PropLog.SqlLogPut("エラー詳細(ServiceStart)：" & serviceName & ":" & ps.ExitCode, True)
                Return False
            End If
        Catch ex As Exception
            Call PropLog.SqlLogPut("エラー詳細(ServiceStart)：" & serviceName & ":" & ex.Message, True)
            Return False
        End Try

        Return True
    End Function
End Module
