' Moves a database's binary data into filestream tables and records completion as a marker file
' named after the database in the migration directory. ExecuteAsync creates the tables, converts
' rows, writes the marker and optionally truncates the old tables. IsHealthy reads the marker.
' WaitForKilledCondition and Dispose both join filestreamThread_ when it is set.
Imports System.IO
Imports BrameTra

Public Class BinaryMigration
	Implements IDisposable

	Private databaseName_ As String
	Private connectionString_ As String
	Private di_ As DirectoryInfo
	Private filestreamThread_ As Threading.Thread

	Private BinaryTableDao As BinaryTableDao
	Private LoggerHelper As LoggerHelper

	Private migrationTargetFile_ As String

	Public Sub New(serverInstanceName As String, databaseName As String)
		databaseName_ = databaseName
		' The DAO is built from this connection string and then given the database name before any
		' migration call.
		connectionString_ = DaoFactory.CreateConnectionString(serverInstanceName)

		BinaryTableDao = DaoFactory.CreateBinaryTableDao(connectionString_)
		LoggerHelper = New LoggerHelper()
		' For database "Sales" the marker path becomes "<migration dir>\Sales.json".
		migrationTargetFile_ = Path.Combine(Constants.GetMigrationDir(), databaseName_ & ".json")

		BinaryTableDao.DatabaseName = databaseName_

		di_ = New IO.DirectoryInfo(Constants.GetMigrationDir())
	End Sub

	''' <summary>
	''' マイグレーションに失敗している場合falseを返します。
	''' </summary>
	''' <returns></returns>
	Public Function IsHealthy() As Boolean
		' Returns True when no marker exists; once one exists, GetDoneFlag tells whether it is set.
		If Not File.Exists(migrationTargetFile_) Then
			Return True
		End If

		Return GetDoneFlag()
	End Function

	''' <summary>
	''' これ以上スタックした状態のまま起動させておくことに耐えられないタイミングを待ちます。
	''' </summary>
	Public Sub WaitForKilledCondition()
		'バイナリマイグレーションの進行状況を確認する
		If filestreamThread_ IsNot Nothing Then
			filestreamThread_.Join()
		End If

		' The five-second sleep happens even when there is no thread to join.
		Threading.Thread.Sleep(TimeSpan.FromSeconds(5))
	End Sub

	''' <summary>
	''' <para>バイナリマイグレーションを実行します</para>
	''' <para>DBが肥大化している時などはメモリを消費します。</para>
	''' </summary>
	''' <returns></returns>
	Public Async Function ExecuteAsync(truncateOldTable As Boolean) As Task
		' The tables must exist before rows are converted. A failure in either step skips
		' SetDoneFlag and leaves the marker as it was.
		BinaryTableDao.CreateFilestreamTablesIfNotExists(databaseName_)

		Await BinaryTableDao.ConvertToFilestreamRowsAsync(databaseName_).ConfigureAwait(False)

		SetDoneFlag()

		' Truncation runs after the marker is written, so the marker exists even if truncation
		' fails.
		If truncateOldTable Then
			BinaryTableDao.TruncateOldBinaryTables(databaseName_)
		End If
	End Function

	#Region "Dispose"

	Private isDisposed As Boolean

	Protected Overridable Sub Dispose(isDisposing As Boolean)
		' Repeated Dispose calls return here and do nothing.
		If isDisposed Then
			Return
		End If

		If isDisposing Then
			If filestreamThread_ IsNot Nothing Then
				filestreamThread_.Join()
			End If
		End If

		isDisposed = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	#End Region

	#Region "マイグレーションの状態を記録"

	Private Sub SetDoneFlag()
		' The marker is recreated with a minimal JSON object, and GetDoneFlag checks only that the
		' file exists.
		If File.Exists(migrationTargetFile_) Then
			File.Delete(migrationTargetFile_)
		End If
		'ファイルを作成する
		File.WriteAllText(migrationTargetFile_, "{}")
	End Sub

	Private Function GetDoneFlag() As Boolean
		Return File.Exists(migrationTargetFile_)
	End Function

	#End Region
End Class
