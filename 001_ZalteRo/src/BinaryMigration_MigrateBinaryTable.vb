Imports System.Runtime.ExceptionServices

Partial Public Class BinaryMigration
	''' <summary>
	''' True when the database is stamped as migrated (K_管理情報.[データ更新情報_バイナリ_FS移行] starts with 済).
	''' </summary>
	Public Function IsMigrated() As Boolean
		Return BinaryTableDao.IsMigrated(databaseName_)
	End Function

	''' <summary>
	''' The old binary tables still to be migrated (none once the database is migrated).
	''' </summary>
	Public Function GetTablesToBeMigrated() As String()
		If IsMigrated() Then
			Return New String() {}
		End If
		Return BinaryTableDao.GetOldBinaryTableNames(databaseName_)
	End Function

	''' <summary>
	''' Runs ExecuteAsync on the migration thread (the one WaitForKilledCondition and Dispose wait
	''' for) and waits for it; the old table is truncated unless keepBinary. Errors are rethrown.
	''' </summary>
	Public Sub MigrateBinaryTable(keepBinary As Boolean)
		Dim failure As ExceptionDispatchInfo = Nothing
		filestreamThread_ = New Threading.Thread(
			Sub()
				Try
					ExecuteAsync(Not keepBinary).GetAwaiter().GetResult()
				Catch ex As Exception
					failure = ExceptionDispatchInfo.Capture(ex)
				End Try
			End Sub)
		filestreamThread_.Start()
		filestreamThread_.Join()
		failure?.Throw()
	End Sub
End Class
