Imports System.IO

''' <summary>
''' Names and extensions of the backup file and of the entries inside it.
''' </summary>
Public NotInheritable Class BackupStorage
	Public Const BackupFileExtension As String = ".bkz"
	Public Const SqlBackupFileExtension As String = ".bak"
	Public Const MetaInfoFileName As String = "MetaInfo.xml"

	Public Shared Function ValidateFileExtension(backupFullPath As String) As Boolean
		Return String.Equals(Path.GetExtension(backupFullPath), BackupFileExtension, StringComparison.OrdinalIgnoreCase)
	End Function
End Class
