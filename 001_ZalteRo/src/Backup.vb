' Backs up a database into one encrypted archive and reports fixed progress steps along the way.
' The work starts with checking the target extension and the drive's free space, then filling
' metaInfo_ with the version stamp, management fields and data file paths. Next comes a native
' backup to a temporary file, which CompressFile zips together with the serialized metaInfo_ and
' then encrypts to BackupFullPath. The final step records the backup time. Both temporary files
' are deleted whether or not later steps throw.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization
Imports BrameTra
Partial Class Backup

	#Region "バックアップ実行"

	Public Async Function ExecuteAsync() As Task
		'バックアップ指定ファイル名の拡張子チェック
		If Not BackupStorage.ValidateFileExtension(backupParameter_.BackupFullPath) Then
			Dim errMessage = String.Format("バックアップファイルの拡張子が不正です。（{0}）", backupParameter_.BackupFullPath)
			LoggerHelper.WriteError(errMessage)
			Throw New BackupException(errMessage)
		End If

		'バックアップ先ファイルのドライブの空き容量を呼び出し元から受け取る
		Dim benchmarkDrive As String = backupParameter_.BackupDirectory.Substring(0, 1)
		Dim diskFreeMegabytes As Decimal = FileService.GetDriveAvailableFreeMegabytes(benchmarkDrive)

		'DBサイズ（MB単位）
		Dim dBMegabytes As Decimal = Await BackupRestoreDao.GetReservedSpaceKilobytesAsync(backupParameter_.DatabaseName).ConfigureAwait(False) / 1024

		' Reserved space arrives in kilobytes and is divided by 1024, so 2048000 KB becomes 2000
		' MB. The backup stops when free megabytes are fewer than that.
		If diskFreeMegabytes < dBMegabytes Then
			Throw New BackupException(String.Format("保存先ディスク（{0}ドライブ）に十分な空き容量がありません。", benchmarkDrive))
		End If

		LoggerHelper.WriteInfo("バックアップを開始します。")

		progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 10, .Text = "バージョンを登録しています..."})
		Me.ExecuteVersionStamp()

		progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 20, .Text = "管理情報を取得しています..."})
		' These calls fill metaInfo_ and must finish before CompressFile serializes it into the
		' archive.
		Me.GetKanriFields()

		progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 30, .Text = "データベースのメタ情報を取得しています..."})
		Await Me.GetDatabaseMetaInfo().ConfigureAwait(False)

		progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 50, .Text = "データをバックアップしています..."})
		' ChangeExtension turns "C:\b\x.bak" into "C:\b\x.tmp", a sibling file for the raw backup.
		Dim tempBackupFilePath = Path.ChangeExtension(backupParameter_.BackupFullPath, "tmp")
		Await Me.BackupRestoreDao.BackupDatabaseAsync(Me.backupParameter_.DatabaseName, tempBackupFilePath).ConfigureAwait(False)
		Try
			progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 80, .Text = "バックアップファイルを圧縮しています..."})
			Await CompressFile(tempBackupFilePath).ConfigureAwait(False)
		Finally
			' The temporary backup is removed even if compression or encryption throws, and the
			' exception still propagates.
			File.Delete(tempBackupFilePath)
		End Try

		progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 90, .Text = "バックアップ日時を更新しています..."})
		' The returned time is stored only in the in-memory metaInfo_, because the archive copy
		' was serialized earlier.
		metaInfo_.BackupDateTime = KKanriDao.UpdateBackupDateTime(backupParameter_.DatabaseName)

		LoggerHelper.WriteInfo("バックアップが終了しました。")
		progress_.Report(New BackupProgressReport With {.TotalCount = 100, .ProcessedCount = 100, .Text = "バックアップが終了しました。"})
	End Function

	#End Region

	#Region "バックアップファイルをテーブルに保存"

	''' <summary>
	''' バックアップファイルをテーブルに保存します。
	''' </summary>
	Public Async Function SaveFileToTableAsync(tableName As String) As Task
		Await BackupRestoreDao.SaveFileToTableAsync(backupParameter_.BackupFullPath, tableName).ConfigureAwait(False)
	End Function

	#End Region

	#Region "バックアップファイルを圧縮"

	''' <summary>
	''' バックアップファイルを圧縮します。
	''' </summary>
	Private Async Function CompressFile(backupFilePath As String) As Task
		' The zip sits beside the temp file, so "x.tmp" becomes "x.zip".
		Dim zipFilePath = Path.ChangeExtension(backupFilePath, ".zip")

		Try
			' CreateNew throws if a zip with that name already exists.
			Using zipFileStream As New FileStream(zipFilePath, FileMode.CreateNew)
				' leaveOpen True keeps zipFileStream usable after the archive is disposed, which
				' writes the zip directory. The encryption below needs that stream.
				Using Archive As New ZipArchive(zipFileStream, ZipArchiveMode.Create, True)
					' The entry is named after the final backup file with the SQL backup
					' extension, not after the temp file.
					Dim entry As ZipArchiveEntry = Archive.CreateEntry(IO.Path.GetFileName(IO.Path.ChangeExtension(backupParameter_.BackupFullPath, BackupStorage.SqlBackupFileExtension)))
					Using entryStream As Stream = entry.Open()
						Using readFileStream As New FileStream(backupFilePath, FileMode.Open, FileAccess.Read)
							readFileStream.Position = 0
							Await readFileStream.CopyToAsync(entryStream).ConfigureAwait(False)
						End Using
					End Using

					Dim metaInfoEntry As ZipArchiveEntry = Archive.CreateEntry(BackupStorage.MetaInfoFileName)
					Dim serializer As New DataContractSerializer(GetType(BackupMetaInfo))
					Dim writerSettings As New Xml.XmlWriterSettings With {
						.Encoding = New Text.UTF8Encoding(True)
					}
					' Metadata XML is written as UTF-8 with a byte-order mark.
					Using xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(metaInfoEntry.Open(), writerSettings)
						serializer.WriteObject(xmlWriter, metaInfo_)
					End Using
				End Using

				' The stream is rewound so encryption reads the complete zip from its start.
				zipFileStream.Position = 0
				Await Encryption.EncryptToFileAsync(zipFileStream, backupParameter_.BackupFullPath, backupParameter_.EncryptPassword).ConfigureAwait(False)
			End Using
		Finally
			' Only the encrypted file at BackupFullPath remains; the plain zip is always deleted.
			File.Delete(zipFilePath)
		End Try
	End Function

	#End Region
End Class
