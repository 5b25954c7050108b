' Copies bundled client program packages into every eligible database, together with the version
' bookkeeping that marks each database as updated. CanExecuteAsync only checks that at least one
' of the two edition packages is bundled. ExecuteAsync filters the database list and builds a
' DatabaseContext for every database before writing anything. Then, for each database, it calls
' SaveProgramsAsync, and calls SaveWebToolsAsync only when that actually stored a program. Each
' save follows the same order: set the in-progress flag, empty the upload table, insert the zip in
' chunks inside one transaction, and finish through UpdateUploadFieldsAsync, which clears the flag
' and records dates and version.
Imports System.IO
Imports System.Text
Imports ZalteRo
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Class ProgramDbStoreCommand
    Implements IMigrationCommand

    '使用するパネコンのログインユーザID
    Private Shared ReadOnly updateUser_ As String = $"{My.Computer.Name.ToUpper}\Public User"

    ''' <summary>
    ''' Built from this instance during construction. The Unity.Dependency services below are used
    ''' without null checks, so they must be populated before either command method runs.
    ''' </summary>
    Friend DiContainer As Unity.IUnityContainer = UnityHelper.GetPropertyInjectionContainer(Of ProgramDbStoreCommand)(Me)

    ''' <summary>
    ''' 実行完了時にコマンドが設定する、結果に関するメッセージ。
    ''' </summary>
    Property ResultMessage As String Implements IMigrationCommand.ResultMessage
    ''' <summary>
    ''' 実行完了後、OS の再起動が必要な場合は True を設定する。
    ''' </summary>
    Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    ''' <summary>
    ''' データアクセスのためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property DataAccessService As DataAccessService
    ''' <summary>
    ''' ファイル操作のためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property FileService As FileService
    ''' <summary>
    ''' アップデーターコンテキストのためのサービス。
    ''' </summary>
    <Unity.Dependency()>
    Protected Property UpdaterContextService As UpdaterContextService

    ''' <summary>
    ''' コマンドが実行可能化を検査する。
    ''' </summary>
    ''' <param name="parameter">コマンドの実行に必要な情報を含んだインスタンス。</param>
    ''' <returns>実行可能か否かの情報。</returns>
    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        '利用ファイルの存在を検査する。
        Dim hasKyotakuEx As Boolean = Not Me.FileService.GetBundleResourcePath(FileService.KyotakuExFileNamePattern) Is Nothing
        ' A Nothing path means that package is not bundled; either edition's package alone is
        ' enough, and the parameter is not consulted.
        Dim hasSisetsuEx As Boolean = Not Me.FileService.GetBundleResourcePath(FileService.SisetsuExFileNamePattern) Is Nothing
        If Not hasKyotakuEx AndAlso Not hasSisetsuEx Then
            Dim result = New CommandExecutability With {
                .Div = ExecutabilityDiv.CanNot,
                .Message = "アップデート用のクライアントプログラムが配置されていません。"
            }
            Return Task.FromResult(result)
        End If

        Return Task.FromResult(New CommandExecutability With {
            .Div = ExecutabilityDiv.Can
        })
    End Function

    ''' <summary>
    ''' コマンドを実行する。
    ''' </summary>
    ''' <param name="parameter">コマンドの実行に必要な情報を含んだインスタンス。</param>
    ''' <param name="progress">進捗状況を通知するインスタンス。</param>
    Public Async Function ExecuteAsync(parameter As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync

        progress.Report(New ProgressReport With {.ProcessedPercent = 5})

        ' The updater context supplies the edition infos, web tools version and compressed paths
        ' used by every save below. Its major version selects which Ver-numbered column
        ' GetDatabaseContext reads.
        Dim currentUpdaterContext = Await UpdaterContextService.CreateUpdaterContextAsync().ConfigureAwait(False)
        Dim majorVersion = UpdaterContextService.GetMajorVersion(currentUpdaterContext)

        progress.Report(New ProgressReport With {.ProcessedPercent = 10})

        ' ToArray runs the filter once and fixes the count used by the progress arithmetic below.
        Dim databaseNames = EnumerateDatabaseNamesToStore(Await DataAccessService.EnumerateVeltaTixDatabaseNamesAsync(parameter.ConnectionFactory).ConfigureAwait(False)).ToArray()
        Dim databaseContexts = New List(Of DatabaseContext)
        ' Every context is built before any database is written, so an error while reading a
        ' maintenance row stops the run with no database modified.
        For Each databaseName In databaseNames
            Dim context = GetDatabaseContext(parameter.ConnectionFactory, databaseName, majorVersion)
            databaseContexts.Add(context)
        Next

        progress.Report(New ProgressReport With {.ProcessedPercent = 15})

        Dim startPercent = 20
        progress.Report(New ProgressReport With {.ProcessedPercent = startPercent})

        Dim count = 0
        For Each targetContext In databaseContexts
            count += 1
            ' Progress is reported before each database is processed. With startPercent 20 and
            ' four databases the reports are 40, 60, 80 and 100. With three, Fix truncates 26.67
            ' and gives 46, 73 and 100. With no databases the loop never runs, so no division
            ' occurs.
            progress.Report(New ProgressReport With {.ProcessedPercent = startPercent + CInt(Fix((100 - startPercent) * (count / databaseNames.Length))), .Message = targetContext.DatabaseName})

            ' SaveWebToolsAsync runs only when SaveProgramsAsync returned True, meaning the
            ' database version was older than the edition version or could not be parsed.
            Dim programSaved = Await SaveProgramsAsync(parameter.ConnectionFactory, currentUpdaterContext, targetContext).ConfigureAwait(False)
            If programSaved Then
                Await SaveWebToolsAsync(parameter.ConnectionFactory, currentUpdaterContext, targetContext).ConfigureAwait(False)
            End If
        Next

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})

    End Function

    ''' <summary>
    ''' 処理対象となるデータベース名を列挙する。
    ''' </summary>
    ''' <param name="veltaTixDatabaseNames">既記録のデータベース名一覧。</param>
    ''' <returns>保管対象となるデータベース名一覧。</returns>
    Protected Function EnumerateDatabaseNamesToStore(veltaTixDatabaseNames As IEnumerable(Of String)) As IEnumerable(Of String)

        ' Lazy filter that drops each database for which FcVersionIsUnder7 returns True.
        Return veltaTixDatabaseNames.Where(Function(d) Not Me.DataAccessService.FcVersionIsUnder7(d))

    End Function

    ''' <summary>
    ''' データベースへプログラムを保管する処理を委譲する。
    ''' </summary>
    ''' <param name="connectionFactory">接続生成器。</param>
    ''' <param name="updaterContext">更新コンテキスト。</param>
    ''' <param name="databaseContext">データベースコンテキスト。</param>
    Protected Async Function SaveProgramsAsync(
        connectionFactory As ConnectionFactory,
        updaterContext As UpdaterContext,
        databaseContext As DatabaseContext
    ) As Task(Of Boolean)

        ' The edition is chosen by IsSisetsu. A Nothing MessageLines throws before anything is
        ' written to the database.
        Dim targetEditionInfo = If(databaseContext.IsSisetsu, updaterContext.SisetsuEditionInfo, updaterContext.KyotakuEditionInfo)
        If targetEditionInfo.MessageLines Is Nothing Then Throw New Exception(String.Format("{0}のメッセージテキストが取得できません。", targetEditionInfo.EditionText))

        Dim maintenanceRow = DataAccessService.GetMaintenanceRow(connectionFactory, databaseContext.DatabaseName)

        Dim versionColumn = If(databaseContext.IsSisetsu, "施設系_最新バージョン番号", "居宅版_最新バージョン番号")

        Dim databaseVersion As Version = Nothing
        ' An empty or unparsable value leaves databaseVersion Nothing, which the check below
        ' treats as needing an update.
        databaseVersion = If(Version.TryParse(maintenanceRow.Item(versionColumn).ToString(), databaseVersion), databaseVersion, Nothing)
        Dim veltaTixVersion As Version = Nothing
        veltaTixVersion = If(Version.TryParse(targetEditionInfo.VeltaTixVersion, veltaTixVersion), veltaTixVersion, Nothing)

        ' For example, a database at 7.2.0 against an edition at 7.1.5 returns False, while 7.1.0
        ' against 7.1.5 proceeds.
        If databaseVersion IsNot Nothing AndAlso databaseVersion >= veltaTixVersion Then
            ' 対象エディションがデータベースのバージョンよりも新しくないのであればやることは何もない
            Return False
        End If

        Dim executeDate = Await DataAccessService.GetCurrentDateTimeAsync(connectionFactory).ConfigureAwait(False)

        '----------------------------------------------------------------------
        '>> プログラム反映開始時の処理
        '----------------------------------------------------------------------
        Dim maintenanceSQLBuilder = New StringBuilder
        ' The statement has no WHERE clause, so every row of the table receives the message body,
        ' previous version, timestamp and user.
        With maintenanceSQLBuilder
            .AppendLine("UPDATE")
            .AppendLine("  [K_管理情報]")
            .AppendLine("SET")
            .AppendFormat("  [バージョンアップ更新履歴] = '{0}',", EncodeChar(targetEditionInfo.GetMessageBody(), True)).AppendLine()
            .AppendFormat("  [更新直前バージョン番号] = '{0}',", targetEditionInfo.PreviousVeltaTixVersion).AppendLine()
            .AppendFormat("  [レコード更新情報] = '{0}',", 西暦YMDHMS(executeDate)).AppendLine()
            .AppendFormat("  [更新ユーザー情報] = '{0}'", updateUser_).AppendLine()
        End With
        Await DataAccessService.ExecuteNonQueryAsync(connectionFactory, databaseContext.DatabaseName, maintenanceSQLBuilder.ToString).ConfigureAwait(False)

        ' The flag is set before the truncate and switched to its finished value only by
        ' UpdateUploadFieldsAsync, so a failure in between leaves it marked as in progress.
        Await DataAccessService.ExecuteNonQueryAsync(connectionFactory, databaseContext.DatabaseName, "UPDATE [K_管理情報] SET [プログラム更新中フラグ] = '更新中'").ConfigureAwait(False)
        ' Emptying the table lets chunk sequence numbers restart at 1 without colliding with an
        ' earlier upload.
        Await DataAccessService.ExecuteNonQueryAsync(connectionFactory, databaseContext.DatabaseName, "TRUNCATE TABLE [K_アップロード]").ConfigureAwait(False)

        '>> デフォルト圧縮用DLLの読み込みと反映
        Await InsertCompressedDataAsync(connectionFactory, databaseContext.DatabaseName, "K_アップロード", targetEditionInfo.ProgramCompressedPath).ConfigureAwait(False)

        '----------------------------------------------------------------------
        '>> 管理情報更新
        '----------------------------------------------------------------------
        Dim environmentUpdateFieldName = {"プログラムアップロード日付", If(databaseContext.IsSisetsu, "施設系_最新プログラムアップロード日付", "居宅版_最新プログラムアップロード日付")}
        ' Writes the common upload date and the edition-specific one, and stores the edition
        ' version in versionColumn, so a later run compares equal at the version check and skips
        ' this database.
        Await UpdateUploadFieldsAsync(connectionFactory, databaseContext.DatabaseName, environmentUpdateFieldName, versionColumn, targetEditionInfo.VeltaTixVersion).ConfigureAwait(False)

        Return True
    End Function

    ''' <summary>
    ''' データベースへ、プログラムアップロード欄を更新する処理を委譲する。
    ''' </summary>
    ''' <param name="connectionFactory">接続生成器。</param>
    ''' <param name="databaseName">データベース名。</param>
    ''' <param name="dateColumnNames">更新対象の日付項目名列。</param>
    ''' <param name="versionColumnName">更新対象のバージョン項目名。</param>
    ''' <param name="versionString">バージョン文字列。</param>
    Protected Async Function UpdateUploadFieldsAsync(
        connectionFactory As ConnectionFactory,
        databaseName As String,
        dateColumnNames As String(),
        versionColumnName As String,
        versionString As String
    ) As Task

        Dim currentDate = Await DataAccessService.GetCurrentDateTimeAsync(connectionFactory).ConfigureAwait(False)

        With New StringBuilder
            .AppendLine("UPDATE")
            .AppendLine("  [K_管理情報]")
            .AppendLine("SET")
            ' Each date line ends with a comma and the version line comes last without one. The
            ' statement stays valid even when dateColumnNames is empty.
            .AppendLine("  [プログラム更新中フラグ] = '完',")
            ' With date columns A and B, the SET list becomes the flag, A, B and finally the
            ' version column, all timestamped with the single currentDate fetched above.
            For Each uploadDateField In dateColumnNames
                .AppendFormat("  [{0}] = '{1:yyyy-MM-dd HH:mm:ss}',", uploadDateField, currentDate).AppendLine()
            Next
            .AppendFormat("  [{0}] = '{1}'", versionColumnName, versionString).AppendLine()

            Await DataAccessService.ExecuteNonQueryAsync(connectionFactory, databaseName, .ToString()).ConfigureAwait(False)
        End With

    End Function

    ''' <summary>
    ''' データベースへウェブツールプログラムを保管する処理を委譲する。
    ''' </summary>
    ''' <param name="connectionFactory">接続生成器。</param>
    ''' <param name="updaterContext">更新コンテキスト。</param>
    ''' <param name="databaseContext">データベースコンテキスト。</param>
    Protected Async Function SaveWebToolsAsync(
        connectionFactory As ConnectionFactory,
        updaterContext As UpdaterContext,
        databaseContext As DatabaseContext
    ) As Task(Of Boolean)

        ' Nothing means the bundle carries no web tools, so the database is left untouched.
        If updaterContext.WebToolsVersion Is Nothing Then Return False

        '----------------------------------------------------------------------
        '>> 常駐バージョンアップ反映開始時の処理
        '----------------------------------------------------------------------
        Await DataAccessService.ExecuteNonQueryAsync(connectionFactory, databaseContext.DatabaseName, "UPDATE [K_管理情報] SET [プログラム更新中フラグ] = '更新中'").ConfigureAwait(False)
        ' Same flag, truncate, insert and finish sequence as SaveProgramsAsync, applied to the
        ' resident tools table; no version comparison is made here.
        Await DataAccessService.ExecuteNonQueryAsync(connectionFactory, databaseContext.DatabaseName, "TRUNCATE TABLE [K_アップロード_常駐ソフト]").ConfigureAwait(False)

        '>> デフォルト圧縮用DLLの読み込みと反映
        Await InsertCompressedDataAsync(connectionFactory, databaseContext.DatabaseName, "K_アップロード_常駐ソフト", updaterContext.ResidentToolsCompressedPath).ConfigureAwait(False)
        Await UpdateUploadFieldsAsync(connectionFactory, databaseContext.DatabaseName, {"常駐ソフト_最新プログラムアップロード日付"}, "常駐ソフト_最新バージョン番号", updaterContext.WebToolsVersion).ConfigureAwait(False)

        Return True
    End Function


    ''' <summary>
    ''' 2回め以降の処理で利用できるデータベースコンテキストを生成する。
    ''' </summary>
    ''' <param name="connectionFactory">接続生成器。</param>
    ''' <param name="databaseName">データベース名。</param>
    ''' <param name="majorVersion">メジャーバージョン番号。</param>
    ''' <returns>データベースコンテキスト。</returns>
    Protected Function GetDatabaseContext(connectionFactory As ConnectionFactory, databaseName As String, majorVersion As Integer) As DatabaseContext

        ' Classified only by substrings of the database name, and only the GH test ignores case,
        ' through UCase. A name containing 特養, for example, is treated as Sisetsu and so picks the
        ' Sisetsu edition info and version column later.
        Dim isSisetsu As Boolean =
            InStr(databaseName, "生活介護") > 0 OrElse
            InStr(databaseName, "_生活") > 0 OrElse
            InStr(databaseName, "特養") > 0 OrElse
            InStr(databaseName, "老健") > 0 OrElse
            InStr(databaseName, "小特") > 0 OrElse
            InStr(UCase(databaseName), "GH") > 0 OrElse
            InStr(databaseName, "特定") > 0 OrElse
            InStr(databaseName, "地特") > 0

        Dim maintenanceRow = Me.DataAccessService.GetMaintenanceRow(connectionFactory, databaseName)
        ' IsTrialEdition below is True exactly when this column holds a non-null value.
        Dim installDateColumn = maintenanceRow.Table.Columns("インストール日時")

        Return New DatabaseContext With {
            .DatabaseName = databaseName,
            .IsSisetsu = isSisetsu,
            .IsTrialEdition = Not maintenanceRow.IsNull(installDateColumn),
            .JigyoshoNumber = maintenanceRow("事業所番号").ToString(),
            .NinshoNumber = maintenanceRow($"Ver{majorVersion}認証番号").ToString()
        }
    End Function

    ''' <summary>
    ''' 圧縮されたデータをチャンク単位ずつ挿入する。
    ''' </summary>
    ''' <param name="connectionFactory">接続生成器。</param>
    ''' <param name="databaseName">データベース名。</param>
    ''' <param name="tableName">テーブル名。</param>
    ''' <param name="programZipPath">圧縮ファイルのパス。</param>
    Protected Overridable Async Function InsertCompressedDataAsync(connectionFactory As ConnectionFactory, databaseName As String, tableName As String, programZipPath As String) As Task

        ' One timestamp is shared by every chunk of the file.
        Dim currentDate = Await DataAccessService.GetCurrentDateTimeAsync(connectionFactory).ConfigureAwait(False)

        Using connection = connectionFactory.Create(databaseName)
            connection.Open()
            ' All chunks go into one transaction that is committed only after the whole file is
            ' inserted. If anything throws first, disposing the uncommitted transaction rolls the
            ' inserts back. The earlier truncate ran outside it and stays in effect.
            Using transaction = connection.BeginTransaction()
                Dim seq = 0
                Using stream = File.Open(programZipPath, FileMode.Open, FileAccess.Read)
                    Using reader = New BinaryReader(stream, Encoding.ASCII)
                        While reader.PeekChar() <> -1
                            ' A fresh 2048-byte buffer (indices 0 to 2047) is filled for each
                            ' block until it is full or the stream ends.
                            Dim buffer(2047) As Byte
                            Dim index = -1
                            Do While reader.PeekChar() <> -1
                                index += 1
                                buffer(index) = reader.ReadByte()
                                If index = buffer.Length - 1 Then Exit Do
                            Loop

                            ' index stays -1 only when nothing was read. ReDim Preserve trims the
                            ' final partial block, so a 5000-byte file gives blocks of 2048, 2048
                            ' and 904 bytes.
                            If index >= 0 Then
                                ReDim Preserve buffer(index)
                                Dim chunks = ConvertByte2String(buffer)
                                ' ConvertByte2String may yield several strings per block. seq
                                ' counts across all of them, so numbering runs continuously over
                                ' the whole file starting at 1.
                                For Each chunk In chunks
                                    seq += 1
                                    Await InsertCompressedDataChunkAsync(transaction, tableName, seq, chunk, currentDate).ConfigureAwait(False)
                                Next
                            End If
                        End While
                    End Using
                End Using
                transaction.Commit()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' 圧縮されたデータの１チャンクを挿入する。
    ''' </summary>
    ''' <param name="transaction">SQL トランザクション。</param>
    ''' <param name="tableName">テーブル名。</param>
    ''' <param name="seq">トランザクション内で一意となるチャンクの連番。</param>
    ''' <param name="chunkString">バイナリデータのテキスト表現。</param>
    ''' <param name="timestamp">挿入時刻(UTC)。</param>
    Protected Overridable Async Function InsertCompressedDataChunkAsync(transaction As SqlTransaction, tableName As String, seq As Integer, chunkString As String, timestamp As Date) As Task

        ' Only the chunk text is passed as a parameter. The key, timestamps, user and seq are
        ' formatted into the statement, with a new Guid as each row's key and the same timestamp
        ' for both the created and the updated column.
        Dim sqlBuilder = New StringBuilder
        With sqlBuilder
            .AppendLine("INSERT INTO")
            .AppendFormat("  [{0}]", tableName).AppendLine()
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
            .AppendFormat("  '{0}',", 西暦YMDHMS(timestamp)).AppendLine()
            .AppendFormat("  '{0}',", 西暦YMDHMS(timestamp)).AppendLine()
            .AppendFormat("  '{0}',", updateUser_).AppendLine()
            .AppendFormat("  {0},", seq).AppendLine()
            .AppendLine("  @data")
            .AppendLine(")")
        End With

        Dim parameters = New List(Of SqlParameter)
        parameters.Add(New SqlParameter("@data", SqlDbType.Text) With {.Value = chunkString})

        ' Runs on the transaction's own connection so each insert joins the transaction opened in
        ' InsertCompressedDataAsync.
        Await DataAccessService.ExecuteNonQueryAsync(transaction.Connection, transaction, sqlBuilder.ToString(), parameters.ToArray()).ConfigureAwait(False)

    End Function

    ''' <summary>
    ''' Overridable factory returning a BinaryMigration bound to the given server instance and
    ''' database.
    ''' </summary>
    Protected Overridable Function CreateBinaryMigration(
        serverInstanceName As String, databaseName As String) As BinaryMigration
        Return New BinaryMigration(serverInstanceName, databaseName)
    End Function

End Class
