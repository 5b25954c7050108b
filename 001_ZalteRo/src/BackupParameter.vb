''' <summary>
''' What Backup (and Restore) work on. BackupDirectory must start with a drive letter.
''' </summary>
Public Class BackupParameter
	Public Property BackupFullPath As String
	Public Property BackupDirectory As String
	Public Property DatabaseName As String
	Public Property EncryptPassword As String
	''' <summary>SQL Server instance, e.g. "localhost\INSTANCE".</summary>
	Public Property SQLServer As String
End Class
