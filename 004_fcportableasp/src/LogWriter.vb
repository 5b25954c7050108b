Imports System.Text
Imports System.IO

''' <summary>
''' デバッグログ出力用
''' </summary>
''' <remarks>デバッグログは web.config の debug フラグが設定されている場合のみ出力する。</remarks>
''' 
Public Class LogWriter
    Shared Sub writeErrorLog(msg As String, Optional ex As Exception = Nothing)
        writeLog(msg, ex)

    End Sub
    Shared Sub writeDebuggingLog(msg As String, Optional ex As Exception = Nothing)

        ' In Visual Basic a missing "debug" key compares equal to "", so the debug log is skipped
        ' both when the setting is absent and when it is empty.
        If System.Configuration.ConfigurationManager.AppSettings("debug") = "" Then Return
        writeLog(msg, ex)

    End Sub

    Private Shared Sub writeLog(msg As String, Optional argException As Exception = Nothing)

        ' The outer Try swallows every failure, including directory creation and deletion, so
        ' logging never throws back into the caller.
        Try


            Dim dateTimeNow As Date = Now()
            Dim dirPath As String = "C:\FcPortableLog"
            Dim logFilePath As String

            Dim logFilePathTomorrow As String

            System.IO.Directory.CreateDirectory(dirPath)

            ' Files are named by day of month only, so each file is reused monthly. Deleting
            ' tomorrow's file first clears last month's entries, e.g. on the 31st TraceLog01.log
            ' is removed.
            logFilePath = dirPath & "\" & "TraceLog" & dateTimeNow.ToString("dd") & ".log"
            logFilePathTomorrow = dirPath & "\" & "TraceLog" & dateTimeNow.AddDays(1).ToString("dd") & ".log"

            File.Delete(logFilePathTomorrow)

            Dim insText As String


            insText = dateTimeNow.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & msg
            If argException IsNot Nothing Then
                insText = insText & vbCrLf & argException.ToString
            End If

            '書き込みに失敗してもシレッと処理継続
            Dim writer As StreamWriter = Nothing

            Try

                ' The True flag opens the file in append mode and writes Shift-JIS text.
                writer = New StreamWriter(logFilePath, True, Encoding.GetEncoding("Shift-JIS"))
                writer.WriteLine(insText)

            Catch ex As Exception
            Finally
                If writer IsNot Nothing Then writer.Close()
            End Try

        Catch ex As Exception

        End Try
    End Sub

End Class
