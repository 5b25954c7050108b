' Provides a cross-client lock on the update connection. LockDB begins a transaction and creates a
' global temporary table named after the database, holding this computer's name and time. It also
' keeps a shared lock on K_管理情報 until the transaction ends. UnLockDB drops the table and commits,
' while CancelLockDB rolls back.
Imports System.Runtime.CompilerServices

Imports System.Data.SqlClient

Public Module mLock
    Private ReadOnly Property LockTableName As String
        Get
            ' The ## prefix makes the table visible to every session on the server, so a second
            ' client creating the same name fails while the first holds it.
            Return String.Format("##排他情報_{0}", _
                        fc.AdoObj_Upd.DBName _
                        )
        End Get
    End Property
    Public Function LockDB(ByVal pLockType As en.LOCK_TYPE) As cAdo
        ' When a lock is already active, the connection is returned without starting another
        ' transaction or creating the table.
        If cAdo.Isロック中 Then '正直必要ないかも
            Return fc.AdoObj_Upd
        End If

        If cAdo.IsCe Then
            ' DB接続1セッション目から自動でチェックアウトされていないため
            fc.AdoObj_Upd.CloseAll()
        End If

        fc.AdoObj_Upd.BeginTransaction()
        CreateLockTable()
        Call HoldKanriSharedLock()

        Return fc.AdoObj_Upd
    End Function

    ''' <remarks>パブリッククライアントのWin版ではない形態の場合に使用すること</remarks>
    Public Sub UnLockDB(ByVal adoObj As cAdo, Optional ByVal updateKanriFldName As String = "", Optional ByVal updateKanriDate As DateTime = Nothing)
        ' A failed drop is only logged and its False result is ignored, so the commit still runs.
        DropLockTable()

        fc.AdoObj_Upd.CommitTransaction()
    End Sub

    Public Sub CancelLockDB(ByVal adoObj As cAdo)
        ' Rollback also undoes the table creation done inside the transaction, so no separate drop
        ' is needed here.
        fc.AdoObj_Upd.RollbackTransaction()
    End Sub
    Private Sub HoldKanriSharedLock()
        ' HOLDLOCK keeps the shared lock until commit or rollback, blocking other sessions from
        ' writing K_管理情報 meanwhile.
        Dim cmd As String = _
        "SELECT * FROM [K_管理情報] WITH (HOLDLOCK);"

        fc.AdoObj_Upd.ExecCmd(cmd, False)
    End Sub

    Private Sub CreateLockTable()
        Dim sb As New System.Text.StringBuilder()

        sb.AppendLine("CREATE TABLE")
        sb.AppendFormat("  [{0}]", LockTableName).AppendLine()
        sb.AppendLine("(")
        sb.AppendLine("  [コンピュータ名] varchar(50),")
        sb.AppendLine("  [排他取得日時] datetime")
        sb.AppendLine("" _
                    & "" _
                    & "")
        sb.AppendLine(");")
        sb.AppendLine()
        sb.AppendLine("INSERT INTO")
        sb.AppendFormat("  [{0}]", LockTableName).AppendLine()
        ' Single quotes in the computer name are doubled to keep the SQL literal valid.
        sb.AppendFormat("SELECT '{0}', GETDATE();", fc.nネットワーク関係.コンピュータ名().Replace("'", "''"))
        sb.AppendLine()

        fc.AdoObj_Upd.ExecCmd(sb, False)
    End Sub

    Private Function DropLockTable() As Boolean
        Dim sql As String = _
        String.Format( _
            "DROP TABLE [{0}];", _
            LockTableName _
        )

        Try
            fc.AdoObj_Upd.ExecCmd(sql, False, False, True, Nothing)
        Catch ex As Exception
            PropLog.WriteTextLog(ex.ToString())

            Return False
        End Try

        Return True
    End Function
End Module
