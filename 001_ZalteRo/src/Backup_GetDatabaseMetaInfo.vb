' Sets the backup meta information's data file paths from the DAO's asynchronous lookup for the
' configured database.
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports BrameTra
Partial Class Backup
	#Region "データベースのメタ情報"

	''' <summary>
	''' データファイルのパスの一覧をメタ情報に設定します。
	''' </summary>
	Private Async Function GetDatabaseMetaInfo() As Task
		metaInfo_.DataFilePaths = Await BackupRestoreDao.GetDataFilePathsAsync(backupParameter_.DatabaseName).ConfigureAwait(False)
	End Function

	#End Region
End Class
