Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports BrameTra
Imports Xunit

Namespace BrameTraTests
    <Collection("BrameTra")>
    Public Class DatabaseJobTests
        Inherits JapaneseCultureTest
        Private ReadOnly fx As BrameTraFixture

        Public Sub New(fx As BrameTraFixture)
            Me.fx = fx
        End Sub

        Private Function ReadDirect(sql As String) As Object
            Return fx.Scalar(BrameTraFixture.Db, sql)
        End Function

        ''' <summary>Job 1: the first start writes the K_管理情報 row; the getters reuse one logged-in connection each.</summary>
        <Fact>
        Public Sub FirstRunWritesManagementRowAndConnectionsAreCached()
            Assert.True(PropRes.IsSQL_Server_ログイン成功)
            Dim ds = "", db = ""
            fc.get_DsDb(ds, db)
            Assert.Equal("localhost\" & fx.Instances(0), ds)
            Assert.Equal("VELTATIX", PropRes.SQL_DbName)
            Assert.Same(fc.AdoObj_Upd, fc.AdoObj_Upd)
            With fc.AdoObj_Seq
                .GetRs("Select [登録番号], [初期インストール日時], [更新キー] From [K_管理情報]")
                Assert.False(.EOF)
                Assert.Equal(Date.Today, .GetDate("初期インストール日時").Date)
                Assert.NotEqual("", .GetString("更新キー"))
            End With
            ' A second renewal finds the row and appends none; CloseAll then reconnects on use.
            fc._AdoObj_ReNew()
            fc._AdoObj_CloseAll()
            fc.AdoObj_Seq.GetRs("Select Count(*) As [n] From [K_管理情報]")
            Assert.Equal(1, fc.AdoObj_Seq.GetInt("n"))
        End Sub

        ''' <summary>Job 1, first start on a database with a FILESTREAM file: the row is marked as migrated.</summary>
        <Fact>
        Public Sub FirstRunOnFilestreamDatabaseSetsMigrationFlag()
            Const fsDb = "VELTATIXFS"
            fx.Execute(fsDb, "ALTER DATABASE [VELTATIXFS] ADD FILEGROUP [FS] CONTAINS FILESTREAM", True)
            fx.Execute(fsDb, "ALTER DATABASE [VELTATIXFS] ADD FILE (NAME = N'fs', FILENAME = N'" & IO.Path.Combine(fx.DataDirectory, "fs") & "') TO FILEGROUP [FS]")
            For Each batch In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(IO.Path.Combine(fc.aシステム関係.実行時のEXEパス(), "Data", "K_管理情報.sql")), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
                If batch.Trim() <> "" Then fx.Execute(fsDb, batch)
            Next
            PropIni.MSEE_DbName = fsDb
            Try
                fc._AdoObj_ReNew()
            Finally
                PropIni.MSEE_DbName = BrameTraFixture.Db
            End Try
            Using cn As New SqlConnection(fx.ConnectionString(fsDb)), cmd As New SqlCommand("Select [データ更新情報_バイナリ_FS移行] From [K_管理情報]", cn)
                cn.Open()
                Assert.StartsWith("済,", CStr(cmd.ExecuteScalar()))
            End Using
            fc._AdoObj_ReNew()
            Assert.False(mAdo.DatabaseSupportsFilestream())
        End Sub

        ''' <summary>Job 2: K_管理情報 fields through PropDB.</summary>
        <Fact>
        Public Sub PropDBFieldsRoundTrip()
            PropDB.FC_認証期限日付 = #6/30/2020#
            PropDB.FC_基準年月作成期限日付 = #3/31/2020#
            PropDB.InitDBデータ()
            ' The read raises the deadline to the auth expiry but leaves the table as stored.
            Assert.Equal(#6/30/2020#, PropDB.FC_基準年月作成期限日付)
            Assert.Equal(#3/31/2020#, CDate(ReadDirect("Select [基準年月作成期限日付] From [K_管理情報]")))
            PropDB.FC_前回標準バックアップ日時 = #1/2/2021 3:04:05 AM#
            Assert.Equal(#1/2/2021 3:04:05 AM#, PropDB.FC_前回標準バックアップ日時)
            PropDB.Patch_記録設定_選択項目 = "済,O'Neil"
            Assert.Equal("済,O'Neil", PropDB.Patch_記録設定_選択項目)
            ' This one lives in M_初期値情報, whose one row the script gives.
            Assert.Equal("", PropDB.自動WEBバックアップサービスフラグ)
            PropDB.自動WEBバックアップサービスフラグ = "1"
            Assert.Equal("1", PropDB.自動WEBバックアップサービスフラグ)
            Assert.True(PropDB.利用者Key_最大Seq番号_設定(fc.AdoObj_Upd, 41))
            Assert.Equal(42, PropDB.利用者Key_最大Seq番号_取得(Nothing))
            PropDB.更新履歴内容 = "a,b" & vbCrLf
            PropDB.FC_更新履歴内容()
            Assert.Equal("a&c_b" & Chr(11), ReadDirect("Select [バージョンアップ更新履歴] From [K_管理情報]"))
            Assert.Equal(fc.aシステム関係.バージョン番号_簡易(), ReadDirect("Select [更新直前バージョン番号] From [K_管理情報]"))
            fx.Execute(BrameTraFixture.Db, "Delete From [M_登録情報_職員]; Insert Into [M_登録情報_職員] ([職員コード]) Values ('A01')")
            Assert.True(PropDB.IsExists_職員コード("a01"))
            ' SQL matches despite the trailing space; the code's own comparison rejects it.
            Assert.False(PropDB.IsExists_職員コード("A01 "))
            Assert.False(PropDB.IsExists_職員コード("B'02"))
            Assert.False(PropDB.IsExists_職員コード(""))
        End Sub

        ''' <summary>Job 3: the lock table makes a second lock fail until the holder commits or cancels.</summary>
        <Fact>
        Public Sub LockDBIsExclusiveUntilUnlockOrCancel()
            Dim lockSql = "CREATE TABLE [##排他情報_VELTATIX] ([x] int)"
            Dim ado = mLock.LockDB(en.LOCK_TYPE.データベース)
            Try
                Assert.True(cAdo.Isロック中)
                Assert.Same(ado, fc.AdoObj_Seq)
                ' Another session's attempt fails; its own transaction, ended with the session, undoes a late success.
                Using cn As New SqlConnection(fx.ConnectionString(BrameTraFixture.Db) & ";Pooling=False")
                    cn.Open()
                    Dim cmd As New SqlCommand(lockSql, cn, cn.BeginTransaction()) With {.CommandTimeout = 2}
                    Assert.ThrowsAny(Of Exception)(Sub() cmd.ExecuteNonQuery())
                End Using
            Finally
                mLock.CancelLockDB(ado)
            End Try
            Assert.False(cAdo.Isロック中)
            ' Each further lock succeeds only if the previous cancel or unlock released the table.
            ado = mLock.LockDB(en.LOCK_TYPE.データベース)
            mLock.UnLockDB(ado)
            Assert.False(cAdo.Isロック中)
            mLock.CancelLockDB(mLock.LockDB(en.LOCK_TYPE.データベース))
        End Sub

        Private Class CountingBatch
            Inherits AbstractMentenanceBatch
            Public Runs As Integer
            Public Fail As Boolean
            Protected Overrides Sub execute(Optional lblMsg As Label = Nothing, Optional pbar As ProgressBar = Nothing)
                If Fail Then Throw New InvalidOperationException("batch failed")
                Runs += 1
                SetProgressBarProp(lblMsg, pbar, 120, 100, "移行")
            End Sub
            Protected Overrides ReadOnly Property 管理情報_対象フィールド名 As String = "データ更新情報_計画書2_キー附番"
        End Class

        ''' <summary>Job 4: a maintenance batch runs once, is stamped 済, and runs again after a failure.</summary>
        <Fact>
        Public Sub MaintenanceBatchRunsOnce()
            fx.Execute(BrameTraFixture.Db, "Update [K_管理情報] Set [データ更新情報_計画書2_キー附番] = Null")
            Dim b As New CountingBatch With {.Fail = True}
            Assert.Throws(Of InvalidOperationException)(Sub() b.doMentenance(Nothing, Nothing))
            b.Fail = False
            UiThread.Run(Sub()
                             Dim lbl As New Label(), bar As New ProgressBar()
                             b.doMentenance(lbl, bar)
                             b.doMentenance(lbl, bar)
                             Assert.Equal("移行...(120/100)", lbl.Text)
                             Assert.Equal(121, bar.Maximum)
                         End Sub)
            Assert.Equal(1, b.Runs)
            Assert.StartsWith("済,", PropDB.Patch_計画書2_キー附番)
        End Sub

        ''' <summary>Job 13: the Select* wrappers append, update and read records.</summary>
        <Fact>
        Public Sub SelectWrappersAppendUpdateAndRead()
            fx.Execute(BrameTraFixture.Db, "Delete From [M_登録情報_サービス事業者]")
            With New SelectAppend("M_登録情報_サービス事業者", fc.AdoObj_Upd).Rs
                .SetString("事業所番号", "1234567890")
                .SetString("名称", "東")
                .Update()
            End With
            With New SelectUpdate("M_登録情報_サービス事業者", "[事業所番号] = '1234567890'").Rs
                .SetString("名称", "西")
                .Update()
            End With
            Dim rs = New SelectSQL("M_登録情報_サービス事業者", "[名称]", "[事業所番号] = '1234567890'").Rs
            Assert.Equal("西", rs.GetString("[名称]"))
            rs = New SelectAll("M_登録情報_サービス事業者", "[事業所番号] = '0'").Rs
            Assert.True(rs.EOF)
        End Sub
    End Class
End Namespace
