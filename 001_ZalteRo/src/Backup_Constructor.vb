Imports System.Data.SqlClient

''' <summary>
''' Backs a database up into an encrypted file (see ExecuteAsync).
''' </summary>
Public Class Backup
	Private backupParameter_ As BackupParameter
	Private progress_ As IProgress(Of BackupProgressReport)
	''' <summary>
	''' ExecuteVersionStamp and GetKanriFields each fill a different part of this one meta info
	''' object, so it holds whatever has been filled so far.
	''' </summary>
	Private metaInfo_ As New BackupMetaInfo()

	''' <summary>
	''' These DAOs and services are Friend and settable, so code in the same assembly can replace
	''' them after the constructor has set them.
	''' </summary>
	Friend Property BackupRestoreDao As BackupRestoreDao
	Friend Property KKanriDao As KKanriDao
	Friend Property LoggerHelper As LoggerHelper = LoggerHelper.Instance
	Friend Property FileService As New FileService()

	Public Sub New(parameter As BackupParameter, progress As IProgress(Of BackupProgressReport))
		backupParameter_ = parameter
		progress_ = progress
		' Both DAOs get the same connection string, whose Initial Catalog is the database being
		' backed up.
		Dim connectionString = DaoFactory.CreateConnectionString(parameter.SQLServer, parameter.DatabaseName)
		BackupRestoreDao = New BackupRestoreDao(connectionString)
		KKanriDao = New KKanriDao(connectionString)
	End Sub

	''' <summary>
	''' バージョンを登録します（このライブラリのバージョンをメタ情報に記録）。
	''' </summary>
	Private Sub ExecuteVersionStamp()
		metaInfo_.Version = GetType(Backup).Assembly.GetName().Version.ToString()
	End Sub

	''' <summary>
	''' K_管理情報の管理項目をメタ情報に読み込みます。
	''' </summary>
	Private Sub GetKanriFields()
		metaInfo_.DatabaseName = backupParameter_.DatabaseName
		' When the column is NULL or K_管理情報 has no matching row, the meta info gets
		' DateTime.MinValue, not an error.
		metaInfo_.BackupDateTime = KKanriDao.GetBackupDateTime(backupParameter_.DatabaseName)
	End Sub
End Class
