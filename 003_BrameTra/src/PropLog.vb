''' <summary>
''' Text log of the application: one line a message in VeltaTix.log beside the executable.
''' </summary>
Public Module PropLog
    Public Const LogFileName As String = "VeltaTix.log"
    Private ReadOnly mLock As New Object

    Public Sub WriteTextLog(msg As String)
        Try
            Dim p As String = fファイル関係_Data.ToLocalPath(fc.aシステム関係.実行時のEXEパスを追加した完全パスを作成(LogFileName))
            SyncLock mLock
                IO.File.AppendAllText(p, msg & vbCrLf, New System.Text.UTF8Encoding(False))
            End SyncLock
        Catch ex As Exception
            Debug.Print(msg)
        End Try
    End Sub

    ''' <summary>SQL Server messages; isError marks errors with "E".</summary>
    Public Sub SqlLogPut(msg As String, isError As Boolean)
        PutLog(If(isError, "E", "I"), "SQL", msg)
    End Sub

    Public Sub PutLog(kind As String, where As String, msg As String)
        WriteTextLog(fc.d日付関係.西暦YMDHMS(Now) & " " & kind & " " & where & " " & msg)
    End Sub
End Module
