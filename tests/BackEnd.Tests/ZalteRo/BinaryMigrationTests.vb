Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports ZalteRo

Public Class ZalteRoBinaryMigrationTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly sql As SqlServerFixture

    Public Sub New(fixture As SqlServerFixture)
        sql = fixture
        ZalteRo.My.MySettings.Default("SqlUserId") = sql.UserId
        ZalteRo.My.MySettings.Default("SqlPassword") = sql.Password
    End Sub

    ''' <summary>A database made from the shipped script with its K_管理情報 row and T_バイナリ holding two rows, or without T_バイナリ; no marker file.</summary>
    Private Function NewDatabase(database As String, withOldTable As Boolean) As String
        sql.CreateFromScript(database)
        sql.Execute(database, "INSERT INTO [K_管理情報] ([更新キー]) VALUES (NEWID())")
        If withOldTable Then
            sql.Execute(database, "INSERT INTO [T_バイナリ] VALUES (NULL, NULL, NULL, NEWID(), N'u', N'a.jpg', N'K1', 0x010203); " &
                        "INSERT INTO [T_バイナリ] VALUES (NULL, NULL, NULL, NEWID(), N'u', N'b.jpg', N'K2', 0x0405)")
        Else
            sql.Execute(database, "DROP TABLE [T_バイナリ]")
        End If
        Dim marker = Path.Combine(Path.GetDirectoryName(GetType(BinaryMigration).Assembly.Location), "Migration", database & ".json")
        File.Delete(marker)
        Return marker
    End Function

    ' Job 3, as FcFsMigration calls it: rows move into T_バイナリ_FS, T_バイナリ is emptied, the database
    ' is stamped 済 and the marker is left; WaitForKilledCondition waits and Dispose returns.
    <Fact>
    Public Sub MigrateBinaryTableMovesTheRowsAndStamps()
        Dim marker = NewDatabase("ZmMove", True)
        Using migration As New BinaryMigration(sql.InstanceDataSourceWithPort(), "ZmMove")
            Assert.True(migration.IsHealthy())
            Assert.False(migration.IsMigrated())
            Assert.Equal({"T_バイナリ"}, migration.GetTablesToBeMigrated())

            migration.MigrateBinaryTable(keepBinary:=False)

            Assert.Equal(2, CInt(sql.Scalar("ZmMove", "SELECT COUNT(*) FROM [T_バイナリ_FS]")))
            Assert.Equal({4, 5}, DirectCast(sql.Scalar("ZmMove", "SELECT [データ] FROM [T_バイナリ_FS] WHERE [キー] = N'K2'"), Byte()).Select(Function(b) CInt(b)))
            Assert.Equal(0, CInt(sql.Scalar("ZmMove", "SELECT COUNT(*) FROM [T_バイナリ]")))
            Assert.StartsWith("済", CStr(sql.Scalar("ZmMove", "SELECT [データ更新情報_バイナリ_FS移行] FROM [K_管理情報]")))
            Assert.True(File.Exists(marker))
            Assert.True(migration.IsHealthy())
            Assert.True(migration.IsMigrated())
            Assert.Empty(migration.GetTablesToBeMigrated())

            Dim watch = Stopwatch.StartNew()
            migration.WaitForKilledCondition()
            Assert.True(watch.Elapsed >= TimeSpan.FromSeconds(4.9))
        End Using
    End Sub

    ' keepBinary keeps T_バイナリ; a second run adds no duplicate rows.
    <Fact>
    Public Async Function ExecuteAsyncKeepsTheOldTableAndCopiesOnce() As Task
        NewDatabase("ZmKeep", True)
        Using migration As New BinaryMigration(sql.InstanceDataSourceWithPort(), "ZmKeep")
            Await migration.ExecuteAsync(truncateOldTable:=False)
            Await migration.ExecuteAsync(truncateOldTable:=False)
        End Using
        Assert.Equal(2, CInt(sql.Scalar("ZmKeep", "SELECT COUNT(*) FROM [T_バイナリ]")))
        Assert.Equal(2, CInt(sql.Scalar("ZmKeep", "SELECT COUNT(*) FROM [T_バイナリ_FS]")))
    End Function

    ' A failing conversion (no T_バイナリ) is rethrown to the caller, leaves no marker and no stamp.
    <Fact>
    Public Sub MigrateBinaryTableRethrowsAndLeavesNoTrace()
        Dim marker = NewDatabase("ZmFail", False)
        Using migration As New BinaryMigration(sql.InstanceDataSourceWithPort(), "ZmFail")
            Assert.Empty(migration.GetTablesToBeMigrated())
            Assert.Throws(Of SqlException)(Sub() migration.MigrateBinaryTable(keepBinary:=True))
            Assert.False(File.Exists(marker))
            Assert.False(migration.IsMigrated())
        End Using
    End Sub
End Class
