Imports ZalteRo
Imports System.Data.SqlClient
Imports System.Threading.Tasks

''' <summary>
''' Stores the updated client programs in each eligible facility database, telling facility types
''' apart by database name.
''' </summary>
Class ProgramDbStoreCommand
    Implements IMigrationCommand

    '使用するパネコンのログインユーザID
    Private Shared ReadOnly updateUser_ As String = $"{My.Computer.Name.ToUpper}\Public User"

    ''' <summary>
    ''' Built in a field initializer that passes Me, so it exists before the constructor body runs.
    ''' </summary>
    Friend DiContainer As Microsoft.Practices.Unity.IUnityContainer = UnityHelper.GetPropertInjectionContainer(Of ProgramDbStoreCommand)(Me)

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
    <Microsoft.Practices.Unity.Dependency()>
    Protected Property DataAccessService As DataAccessService
    ''' <summary>
    ''' ファイル操作のためのサービス。
    ''' </summary>
    <Microsoft.Practices.Unity.Dependency()>
    Protected Property FileService As FileService
    ''' <summary>
    ''' アップデーターコンテキストのためのサービス。
    ''' </summary>
    <Microsoft.Practices.Unity.Dependency()>
    Protected Property UpdaterContextService As UpdaterContextService

    ''' <summary>
    ''' コマンドが実行可能化を検査する。
    ''' </summary>
    ''' <param name="parameter">コマンドの実行に必要な情報を含んだインスタンス。</param>
    ''' <returns>実行可能か否かの情報。</returns>
    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        '利用ファイルの存在を検査する。
        Dim hasKyotakuEx As Boolean = Not Me.FileService.GetBundleResourcePath(FileService.KyotakuExFileNamePattern) Is Nothing
        ' A Nothing path means that package is not bundled.
        Dim hasSisetsuEx As Boolean = Not Me.FileService.GetBundleResourcePath(FileService.SisetsuExFileNamePattern) Is Nothing
        ' Refuses only when neither the Kyotaku nor the Sisetsu package is bundled. One of them is
        ' enough.
        If Not hasKyotakuEx AndAlso Not hasSisetsuEx Then
            Dim result = New CommandExecutability With {
                .Div = ExecutabilityDiv.CanNot,
                .Message = "アップデート用のクライアントプログラムが配置されていません。"
            }
            ' The function is not Async, so results are returned as already completed tasks.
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


    End Function

    ''' <summary>
    ''' 処理対象となるデータベース名を列挙する。
    ''' </summary>
    ''' <param name="veltaTixDatabaseNames">既記録のデータベース名一覧。</param>
    ''' <returns>保管対象となるデータベース名一覧。</returns>
    Protected Function EnumerateDatabaseNamesToStore(veltaTixDatabaseNames As IEnumerable(Of String)) As IEnumerable(Of String)

        ' The query is lazy, so FcVersionIsUnder7 runs again on every enumeration of the result.
        ' Only databases for which it returns False are kept.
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

        ' Any one substring marks a Sisetsu database, and InStr returns 0 when the substring is
        ' absent. Only GH is upper-cased first, so "db_gh" counts as well.
        Dim isSisetsu As Boolean =
            InStr(databaseName, "生活介護") > 0 OrElse
            InStr(databaseName, "_生活") > 0 OrElse
            InStr(databaseName, "特養") > 0 OrElse
            InStr(databaseName, "老健") > 0 OrElse
            InStr(databaseName, "小特") > 0 OrElse
            InStr(UCase(databaseName), "GH") > 0 OrElse
            InStr(databaseName, "特定") > 0 OrElse
            InStr(databaseName, "地特") > 0

        ' The row must carry インストール日時, 事業所番号 and Ver{majorVersion}認証番号. A missing column throws.
        Dim maintenanceRow = Me.DataAccessService.GetMaintenanceRow(connectionFactory, databaseName)
        Dim installDateColumn = maintenanceRow.Table.Columns("インストール日時")

        ' IsTrialEdition is True when インストール日時 holds a value. A DBNull number becomes an empty
        ' string. For majorVersion 8 the column read is Ver8認証番号.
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


    End Function

    ''' <summary>
    ''' Overridable so a derived class can supply its own BinaryMigration for the given server
    ''' instance and database.
    ''' </summary>
    Protected Overridable Function CreateBinaryMigration(
        serverInstanceName As String, databaseName As String) As BinaryMigration
        Return New BinaryMigration(serverInstanceName, databaseName)
    End Function

End Class
