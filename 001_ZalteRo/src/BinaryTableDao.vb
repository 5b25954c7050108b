Imports System.Data.SqlClient

''' <summary>
''' The old binary table T_バイナリ and its FILESTREAM successor T_バイナリ_FS (as 004_fcportableasp's
''' TBinaryFs declares it). A database counts as migrated when K_管理情報.[データ更新情報_バイナリ_FS移行]
''' starts with 済.
''' </summary>
Friend Class BinaryTableDao
	''' <summary>
	''' The SQL strings below spell these table and column names out themselves, so changing a
	''' constant alone leaves those strings unchanged.
	''' </summary>
	Public Const OldTableName As String = "T_バイナリ"
	Public Const FilestreamTableName As String = "T_バイナリ_FS"
	''' <summary>
	''' CreateFilestreamTablesIfNotExists adds this column. IsMigrated checks that it exists before
	''' reading it.
	''' </summary>
	Public Const MigratedFieldName As String = "データ更新情報_バイナリ_FS移行"

	''' <summary>
	''' FS_ID is the ROWGUIDCOL primary key that a FILESTREAM column needs. The CREATE also needs
	''' the database to have a FILESTREAM filegroup. 更新キー and FS_ID both default to NEWID().
	''' </summary>
	Private Const CreateFilestreamTableSql As String =
		"CREATE TABLE [T_バイナリ_FS] (" &
		"[レコード作成情報] nvarchar(255) NULL, [レコード更新情報] nvarchar(255) NULL, [レコード削除情報] nvarchar(255) NULL, " &
		"[更新キー] uniqueidentifier NOT NULL DEFAULT (NEWID()), [更新ユーザー情報] nvarchar(255) NULL, " &
		"[FS_ID] uniqueidentifier ROWGUIDCOL NOT NULL DEFAULT (NEWID()) PRIMARY KEY, " &
		"[ファイル名] nvarchar(255) NULL, [キー] nvarchar(255) NULL, [データ] varbinary(max) FILESTREAM NULL)"

	''' <summary>
	''' The same list is used for the INSERT and the SELECT, so the columns line up by position.
	''' FS_ID is left out, so each copied row gets a fresh NEWID().
	''' </summary>
	Private Const Columns As String = "[レコード作成情報], [レコード更新情報], [レコード削除情報], [更新キー], [更新ユーザー情報], [ファイル名], [キー], [データ]"

	Private ReadOnly connectionString_ As String

	Public Property DatabaseName As String

	Public Sub New(connectionString As String)
		connectionString_ = connectionString
	End Sub

	Public Sub CreateFilestreamTablesIfNotExists(databaseName As String)
		Using connection = DaoFactory.Open(connectionString_, databaseName)
			' Each step checks before it acts, so calling the method again does nothing more.
			' INFORMATION_SCHEMA matches the table by name alone, in any schema.
			If Count(connection, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @name", FilestreamTableName) = 0 Then
				Execute(connection, Nothing, CreateFilestreamTableSql)
			End If
			If Count(connection, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'K_管理情報' AND COLUMN_NAME = @name", MigratedFieldName) = 0 Then
				' The new column is NULL in every row, so IsMigrated returns False until
				' ConvertToFilestreamRowsAsync stamps it.
				Execute(connection, Nothing, "ALTER TABLE [K_管理情報] ADD [データ更新情報_バイナリ_FS移行] nvarchar(50) NULL")
			End If
		End Using
	End Sub

	''' <summary>
	''' Copies the rows of T_バイナリ not yet in T_バイナリ_FS (by キー) and stamps K_管理情報, in one
	''' transaction.
	''' </summary>
	Public Async Function ConvertToFilestreamRowsAsync(databaseName As String) As Task
		' The copy and the stamp share one transaction. If either fails, Commit is never reached
		' and the Using disposes the transaction, so both roll back and the stamp never exists
		' without the rows.
		Using connection = DaoFactory.Open(connectionString_, databaseName),
			transaction = connection.BeginTransaction()
			' Keys already in T_バイナリ_FS are skipped, so a rerun copies only new keys. The inner
			' WHERE keeps NULL out of the NOT IN list, because a NULL there would make NOT IN
			' match nothing. A row whose own キー is NULL never passes NOT IN, so it is not copied.
			Await ExecuteAsync(connection, transaction, String.Format(
				"INSERT INTO [T_バイナリ_FS] ({0}) SELECT {0} FROM [T_バイナリ] WHERE [キー] NOT IN (SELECT [キー] FROM [T_バイナリ_FS] WHERE [キー] IS NOT NULL)", Columns)).ConfigureAwait(False)
			' The UPDATE has no WHERE, so every row of K_管理情報 gets the stamp: 済, a space, then
			' local time in yyyy/MM/dd HH:mm:ss. IsMigrated tests only the leading 済.
			Await ExecuteAsync(connection, transaction, "UPDATE [K_管理情報] SET [データ更新情報_バイナリ_FS移行] = @stamp",
				"済 " & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")).ConfigureAwait(False)
			transaction.Commit()
		End Using
	End Function

	Public Sub TruncateOldBinaryTables(databaseName As String)
		Using connection = DaoFactory.Open(connectionString_, databaseName)
			' TRUNCATE removes every row but keeps the table, so GetOldBinaryTableNames still
			' returns T_バイナリ afterwards.
			Execute(connection, Nothing, "TRUNCATE TABLE [T_バイナリ]")
		End Using
	End Sub

	''' <summary>
	''' True when K_管理情報.[データ更新情報_バイナリ_FS移行] exists and starts with 済.
	''' </summary>
	Public Function IsMigrated(databaseName As String) As Boolean
		Using connection = DaoFactory.Open(connectionString_, databaseName)
			' The column is checked first because selecting a missing column raises an error
			' rather than returning no value.
			If Count(connection, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'K_管理情報' AND COLUMN_NAME = @name", MigratedFieldName) = 0 Then
				Return False
			End If
			Using command As New SqlCommand("SELECT [データ更新情報_バイナリ_FS移行] FROM [K_管理情報]", connection)
				' ExecuteScalar gives the first row's value. An empty table gives Nothing and a
				' NULL gives DBNull, and both fail the TypeOf test, so the result is False.
				Dim value = command.ExecuteScalar()
				Return TypeOf value Is String AndAlso DirectCast(value, String).StartsWith("済")
			End Using
		End Using
	End Function

	''' <summary>
	''' The old binary tables that exist in the database.
	''' </summary>
	Public Function GetOldBinaryTableNames(databaseName As String) As String()
		Using connection = DaoFactory.Open(connectionString_, databaseName)
			If Count(connection, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @name", OldTableName) = 0 Then
				Return New String() {}
			End If
			' The result holds at most one name. It is empty when T_バイナリ does not exist.
			Return {OldTableName}
		End Using
	End Function

	Private Shared Function Count(connection As SqlConnection, sql As String, name As String) As Integer
		Using command As New SqlCommand(sql, connection)
			command.Parameters.AddWithValue("@name", name)
			Return CInt(command.ExecuteScalar())
		End Using
	End Function

	Private Shared Sub Execute(connection As SqlConnection, transaction As SqlTransaction, sql As String)
		Using command As New SqlCommand(sql, connection, transaction)
			' A timeout of 0 means no limit, so a long CREATE, ALTER or TRUNCATE is not cut off.
			command.CommandTimeout = 0
			command.ExecuteNonQuery()
		End Using
	End Sub

	Private Shared Async Function ExecuteAsync(connection As SqlConnection, transaction As SqlTransaction, sql As String, Optional stamp As String = Nothing) As Task
		Using command As New SqlCommand(sql, connection, transaction)
			command.CommandTimeout = 0
			' Only the stamp UPDATE passes a value. The INSERT passes none, and its SQL has no
			' @stamp.
			If stamp IsNot Nothing Then command.Parameters.AddWithValue("@stamp", stamp)
			Await command.ExecuteNonQueryAsync().ConfigureAwait(False)
		End Using
	End Function
End Class
