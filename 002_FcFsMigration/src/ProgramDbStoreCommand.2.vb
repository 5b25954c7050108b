Imports System.IO
Imports System.Text
Imports System.Data.SqlClient

Partial Class ProgramDbStoreCommand
    Implements IMigrationCommand

    Public Async Function ExecuteAsync(ByVal Parameter As CommandParameter, ByVal Progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync

        Progress.Report(New ProgressReport With {.ProcessedPercent = 5})

        Dim currentUpdaterContext = Await UpdaterContextService.CreateUpdaterContextAsync().ConfigureAwait(False)
        Dim majorVersion = UpdaterContextService.GetMajorVersion(currentUpdaterContext)

        Progress.Report(New ProgressReport With {.ProcessedPercent = 10})

        Dim databaseNames = EnumerateDatabaseNamesToStore(Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(Parameter.ConnectionFactory).ConfigureAwait(False)).ToArray()
        Dim databaseContexts = New List(Of DatabaseContext)
        For Each databaseName In databaseNames
            Dim context = GetDatabaseContext(Parameter.ConnectionFactory, databaseName, majorVersion)
            databaseContexts.Add(context)
        Next

        Progress.Report(New ProgressReport With {.ProcessedPercent = 15})

        Dim startPercent = 20
        Progress.Report(New ProgressReport With {.ProcessedPercent = startPercent})

        Dim count = 0
        For Each targetContext In databaseContexts
            count += 1
            ' Progress is reported before each database is processed. For example, with 4
            ' databases the reports are 40, 60, 80 and 100.
            Progress.Report(New ProgressReport With {.ProcessedPercent = startPercent + CInt(Fix((100 - startPercent) * (count / databaseNames.Length))), .Message = targetContext.DatabaseName})

            Dim programSaved = Await SaveProgramsAsync(Parameter.ConnectionFactory, currentUpdaterContext, targetContext).ConfigureAwait(False)
            ' Resident tools are stored only when the program itself was stored in this run. A
            ' database already at or above the edition version gets neither.
            If programSaved Then
                Await SaveWebToolsAsync(Parameter.ConnectionFactory, currentUpdaterContext, targetContext).ConfigureAwait(False)
            End If
        Next

        Progress.Report(New ProgressReport With {.ProcessedPercent = 100})

    End Function

    Private Async Function SaveProgramsAsync(ByVal ConnectionFactory As ConnectionFactory, ByVal UpdaterContext As UpdaterContext, ByVal DatabaseContext As DatabaseContext) As Task(Of Boolean)

        Dim targetEditionInfo = If(DatabaseContext.IsSisetsu, UpdaterContext.SisetsuEditionInfo, UpdaterContext.KyotakuEditionInfo)
        ' The update history text written below is built from these message lines.
        If targetEditionInfo.MessageLines Is Nothing Then Throw New Exception(String.Format("{0}のメッセージテキストが取得できません。", targetEditionInfo.EditionText))

        Dim maintenanceRow = DataAccessService.GetMaintenanceRow(ConnectionFactory, DatabaseContext.DatabaseName)

        Dim versionColumn = If(DatabaseContext.IsSisetsu, "施設系_最新バージョン番号", "居宅版_最新バージョン番号")

        Dim databaseVersion As Version = Nothing
        databaseVersion = If(Version.TryParse(maintenanceRow.Item(versionColumn).ToString(), databaseVersion), databaseVersion, Nothing)
        Dim veltaTixVersion As Version = Nothing
        veltaTixVersion = If(Version.TryParse(targetEditionInfo.VeltaTixVersion, veltaTixVersion), veltaTixVersion, Nothing)

        ' A missing or unparseable database version counts as older, so the program is stored.
        If databaseVersion IsNot Nothing AndAlso databaseVersion >= veltaTixVersion Then
            ' 対象エディションがデータベースのバージョンよりも新しくないのであればやることは何もない
            Return False
        End If

        Dim executeDate = Await DataAccessService.GetCurrentDateTimeAsync(ConnectionFactory).ConfigureAwait(False)

        '----------------------------------------------------------------------
        '>> プログラム反映開始時の処理
        '----------------------------------------------------------------------
        Dim maintenanceSQLBuilder = New StringBuilder
        With maintenanceSQLBuilder
            ' This UPDATE has no WHERE clause, so it applies to every row of K_管理情報.
            .AppendLine("UPDATE")
            .AppendLine("  [K_管理情報]")
            .AppendLine("SET")
            .AppendFormat("  [バージョンアップ更新履歴] = '{0}',", EncodeChar(targetEditionInfo.GetMessageBody(), True)).AppendLine()
            .AppendFormat("  [更新直前バージョン番号] = '{0}',", targetEditionInfo.PreviousVeltaTixVersion).AppendLine()
            .AppendFormat("  [レコード更新情報] = '{0}',", 西暦YMDHMS(executeDate)).AppendLine()
            .AppendFormat("  [更新ユーザー情報] = '{0}'", updateUser_).AppendLine()
        End With
        Await DataAccessService.ExecuteNonQueryAsync(ConnectionFactory, DatabaseContext.DatabaseName, maintenanceSQLBuilder.ToString).ConfigureAwait(False)

        ' The flag is set to '更新中' before the table is emptied. It only goes back to '完' in
        ' UpdateUploadFieldsAsync, together with the new version. An interrupted run therefore
        ' leaves the old version number, and the next run stores the program again.
        Await DataAccessService.ExecuteNonQueryAsync(ConnectionFactory, DatabaseContext.DatabaseName, "UPDATE [K_管理情報] SET [プログラム更新中フラグ] = '更新中'").ConfigureAwait(False)
        Await DataAccessService.ExecuteNonQueryAsync(ConnectionFactory, DatabaseContext.DatabaseName, "TRUNCATE TABLE [K_アップロード]").ConfigureAwait(False)

        '>> デフォルト圧縮用DLLの読み込みと反映
        Await InsertCompressedDataAsync(ConnectionFactory, DatabaseContext.DatabaseName, "K_アップロード", targetEditionInfo.ProgramCompressedPath).ConfigureAwait(False)

        '----------------------------------------------------------------------
        '>> 管理情報更新
        '----------------------------------------------------------------------
        Dim environmentUpdateFieldName = {"プログラムアップロード日付", If(DatabaseContext.IsSisetsu, "施設系_最新プログラムアップロード日付", "居宅版_最新プログラムアップロード日付")}
        ' This runs only after every chunk is committed, so the version column never claims a
        ' package that was not fully stored.
        Await UpdateUploadFieldsAsync(ConnectionFactory, DatabaseContext.DatabaseName, environmentUpdateFieldName, versionColumn, targetEditionInfo.VeltaTixVersion).ConfigureAwait(False)

        Return True
    End Function

    Private Async Function SaveWebToolsAsync(ByVal ConnectionFactory As ConnectionFactory, ByVal UpdaterContext As UpdaterContext, ByVal DatabaseContext As DatabaseContext) As Task(Of Boolean)

        ' Without a resident tool version there is nothing to record, so the flag and the table
        ' stay untouched.
        If UpdaterContext.WebToolsVersion Is Nothing Then Return False

        '----------------------------------------------------------------------
        '>> 常駐バージョンアップ反映開始時の処理
        '----------------------------------------------------------------------
        Await DataAccessService.ExecuteNonQueryAsync(ConnectionFactory, DatabaseContext.DatabaseName, "UPDATE [K_管理情報] SET [プログラム更新中フラグ] = '更新中'").ConfigureAwait(False)
        Await DataAccessService.ExecuteNonQueryAsync(ConnectionFactory, DatabaseContext.DatabaseName, "TRUNCATE TABLE [K_アップロード_常駐ソフト]").ConfigureAwait(False)

        '>> デフォルト圧縮用DLLの読み込みと反映
        Await InsertCompressedDataAsync(ConnectionFactory, DatabaseContext.DatabaseName, "K_アップロード_常駐ソフト", UpdaterContext.ResidentToolsCompressedPath).ConfigureAwait(False)
        Await UpdateUploadFieldsAsync(ConnectionFactory, DatabaseContext.DatabaseName, {"常駐ソフト_最新プログラムアップロード日付"}, "常駐ソフト_最新バージョン番号", UpdaterContext.WebToolsVersion).ConfigureAwait(False)

        Return True
    End Function

    Private Async Function UpdateUploadFieldsAsync(ByVal ConnectionFactory As ConnectionFactory, ByVal DatabaseName As String, ByVal UploadDateFields As String(), ByVal VersionField As String, ByVal VersionValue As String) As Task

        Dim currentDate = Await DataAccessService.GetCurrentDateTimeAsync(ConnectionFactory).ConfigureAwait(False)

        With New StringBuilder
            .AppendLine("UPDATE")
            .AppendLine("  [K_管理情報]")
            .AppendLine("SET")
            ' Each date line ends with a comma and the version line comes last without one. The
            ' statement stays valid even when UploadDateFields is empty.
            .AppendLine("  [プログラム更新中フラグ] = '完',")
            For Each uploadDateField In UploadDateFields
                .AppendFormat("  [{0}] = '{1:yyyy-MM-dd HH:mm:ss}',", uploadDateField, currentDate).AppendLine()
            Next
            .AppendFormat("  [{0}] = '{1}'", VersionField, VersionValue).AppendLine()

            Await DataAccessService.ExecuteNonQueryAsync(ConnectionFactory, DatabaseName, .ToString()).ConfigureAwait(False)
        End With

    End Function

    Private Async Function InsertCompressedDataAsync(ByVal ConnectionFactory As ConnectionFactory, ByVal DatabaseName As String, ByVal TableName As String, ByVal CompressedPath As String) As Task

        ' All chunks of one file share this single timestamp.
        Dim currentDate = Await DataAccessService.GetCurrentDateTimeAsync(ConnectionFactory).ConfigureAwait(False)

        Using connection = ConnectionFactory.Create(DatabaseName)
            connection.Open()
            Using transaction = connection.BeginTransaction()
                Dim seq = 0
                Using stream = File.Open(CompressedPath, FileMode.Open, FileAccess.Read)
                    Using reader = New BinaryReader(stream, Encoding.ASCII)
                        ' The outer loop reads the file in blocks of up to 2048 bytes, and the
                        ' inner loop stops when the buffer is full. For example, a 5000-byte file
                        ' gives blocks of 2048, 2048 and 904 bytes.
                        While reader.PeekChar() <> -1
                            Dim buffer(2047) As Byte
                            Dim index = -1
                            Do While reader.PeekChar() <> -1
                                index += 1
                                buffer(index) = reader.ReadByte()
                                If index = buffer.Length - 1 Then Exit Do
                            Loop

                            If index >= 0 Then
                                ' This trims the last, partial block so that the unused zero bytes
                                ' are not stored.
                                ReDim Preserve buffer(index)
                                Dim chunks = ConvertByte2String(buffer)
                                For Each chunk In chunks
                                    ' Seq keeps counting across all blocks and all strings from
                                    ' ConvertByte2String, so Seq番号 runs 1..N in file order for the
                                    ' whole file.
                                    seq += 1
                                    Await InsertCompressedDataChunkAsync(transaction, TableName, seq, chunk, currentDate).ConfigureAwait(False)
                                Next
                            End If
                        End While
                    End Using
                End Using
                ' All chunk inserts commit together. If any insert throws, the transaction is
                ' disposed without Commit and no chunks of this file remain.
                transaction.Commit()
            End Using
        End Using

    End Function

    Private Async Function InsertCompressedDataChunkAsync(ByVal Transaction As SqlTransaction, ByVal TableName As String, ByVal Seq As Integer, ByVal Data As String, ByVal CurrentDate As DateTime) As Task

        Dim sqlBuilder = New StringBuilder
        With sqlBuilder
            .AppendLine("INSERT INTO")
            .AppendFormat("  [{0}]", TableName).AppendLine()
            .AppendLine("(")
            .AppendLine("  [更新キー],")
            .AppendLine("  [レコード作成情報],")
            .AppendLine("  [レコード更新情報],")
            .AppendLine("  [更新ユーザー情報],")
            .AppendLine("  [Seq番号],")
            .AppendLine("  [データ情報]")
            .AppendLine(")")
            .AppendLine("VALUES")
            .AppendLine("(")
            .AppendFormat("  '{0}',", Guid.NewGuid().ToString()).AppendLine()
            .AppendFormat("  '{0}',", 西暦YMDHMS(CurrentDate)).AppendLine()
            .AppendFormat("  '{0}',", 西暦YMDHMS(CurrentDate)).AppendLine()
            .AppendFormat("  '{0}',", updateUser_).AppendLine()
            .AppendFormat("  {0},", Seq).AppendLine()
            .AppendLine("  @data")
            .AppendLine(")")
        End With

        Dim parameters = New List(Of SqlParameter)
        ' The chunk text is passed as a Text parameter, while the other values are formatted into
        ' the statement.
        parameters.Add(New SqlParameter("@data", SqlDbType.Text) With {.Value = Data})

        Await DataAccessService.ExecuteNonQueryAsync(Transaction.Connection, Transaction, sqlBuilder.ToString(), parameters.ToArray()).ConfigureAwait(False)

    End Function

End Class
