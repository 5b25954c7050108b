Imports System.Runtime.Serialization

''' <summary>
''' Written as MetaInfo.xml beside the database backup inside the backup file.
''' </summary>
<DataContract>
Public Class BackupMetaInfo
	<DataMember> Public Property Version As String
	<DataMember> Public Property DatabaseName As String
	<DataMember> Public Property BackupDateTime As DateTime
	<DataMember> Public Property DataFilePaths As String()
End Class
