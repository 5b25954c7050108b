''' <summary>
''' Exposes the management table K_管理情報 (plus one supplier-name lookup and one column of M_初期値情報) as
''' module-level properties, so callers read and write these settings without touching the tables.
''' Reads use fc.AdoObj_Seq, switched to fc.AdoObj_Upd while cAdo.Isロック中 is set. Writes go through
''' fc.AdoObj_Upd, either by editing the row where [更新キー] is not null or by an unfiltered UPDATE
''' statement. Authentication-related values are cached in private fields: getters fill them on
''' first read, setters refresh them after a successful write, the Ver4 seeding method presets them,
''' and InitDBデータ clears them. The remaining properties, chiefly migration completion markers, query
''' the table on every access.
''' </summary>
Public Module PropDB

    'FC_RES.mdbから
    '外部からのテーブルアクセス（変更）はなしとし、プロパティ経由にする
    '　(原則)データ取得はSeqから、データ更新はUpdから行う
    '---------------------------------------------------


    '■VERUP 関連
    Public 更新履歴内容 As String

#Region "F_SEC 状態フラグ等"
    '通信エラー等で、メニューの再表示等を行う
    '　at frmUpLoadMain , ProductLib.
    Public IsConnectionError As Boolean = False
    Public IsIgnoreConnectionError As Boolean = False
    Public IsTrial As Boolean = False ' Trialで動作中 (主に制限のAPI用)
    Public IsNinsyoRenkei As Boolean = False '認証連携テーブルあり(インターネットサービス利用中用)


    ''' <summary>
    ''' Trueならば、各種Lib側で
    ''' ●バージョンアップ確認メッセージを表示しない
    ''' </summary>
    ''' <remarks></remarks>
    Public IsHelperTrial As Boolean = False

    'バージョンアップの時は、認証日付は強制取込
    '（認定のヘルパー）
    '--------------------------------
    Private mFC_プログラムアップロード日付 As DateTime
    ''' <summary>
    ''' Version string that is filled only when FC_プログラムアップロード日付 takes its product-family override
    ''' branch. FC_プログラムバージョン converts it to an integer, and InitDBデータ does not clear it.
    ''' </summary>
    Private mFC_プログラムバージョン As String
    Private mFC_初期インストール日時 As DateTime
    ''' <summary>
    ''' Set True by the FC_体験版用インストール日時 getter once a row has been read. Later reads then return the
    ''' cached field without querying, even if the stored date was null; nothing in this module sets
    ''' it back to False.
    ''' </summary>
    Public Is体験版用インストール日時_DBアクセス済み As Boolean
    Private mFC_体験版用インストール日時 As DateTime
    Private mFC_ヘルパーアサイン認証番号 As String
    Private mFC_認証期限日付 As DateTime '(Upload項目)
    ''' <summary>
    ''' Cached deadline. The getter raises it to at least FC_認証期限日付 in memory only; the table keeps
    ''' the stored value.
    ''' </summary>
    Private mFC_基準年月作成期限日付 As DateTime
    '(Old)インターネットバージョン用
    Public Const 認証番号フィールド名 As String = "Ver7認証番号"
    Public Const 認証番号フィールド名_V6 As String = "Ver6認証番号"
    ''' <summary>
    ''' Cached certificate number, either seeded by the Ver4 seeding method or loaded from the
    ''' column named by 認証番号フィールド名. An empty string means it has not been loaded yet.
    ''' </summary>
    Private mFC_認証番号 As String
    Private mFC_認証時の事業所番号 As String
    Private mFC_認証時の事業所番号によるサービス事業所名称 As String
    '■NinsyoLib、ProductLib、FCUPG、VackUpLibの各所移行
    Private Const Patch_通所系計画書_プログラムに昼食セット_fldName As String = "データ更新情報_Patch_通所系計画書_プログラムに昼食セット_修正日"

#End Region

    ''' <summary>
    ''' Records the update history only when 更新履歴内容 has been assigned; an empty string still passes,
    ''' because only Nothing is skipped. The text is passed through fc.s文字関係.EncodeChar, and the
    ''' current short version number is stored beside it as the version before the update. When no
    ''' row with a non-null [更新キー] exists, the call does nothing and raises no error.
    ''' </summary>
    Public Sub FC_更新履歴内容()
        If 更新履歴内容 Is Nothing Then
        Else
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetString("バージョンアップ更新履歴", fc.s文字関係.EncodeChar(更新履歴内容, True))
                    .SetString("更新直前バージョン番号", fc.aシステム関係.バージョン番号_簡易())
                    .Update()
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns True unconditionally; no table is read.
    ''' </summary>
    Public ReadOnly Property Isクルーさま As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Opens the management table through the update object with an empty filter and returns
    ''' DateTime.MinValue when no row comes back. The setter ignores the assigned value, so nothing
    ''' can be stored through this property.
    ''' </summary>
    Public Property HelperInstallDate As DateTime

        Get
            fc.AdoObj_Upd.GetRs_Update("K_管理情報", "")
            If fc.AdoObj_Upd.EOF Then
                Return System.DateTime.MinValue
            Else
                Return fc.AdoObj_Upd.GetDate("")
            End If
        End Get

        Set(value As DateTime)
            'nop
        End Set
    End Property


    ''' <summary>
    ''' Finds the folder in three steps: first the registry value SQLPath under the instance's Setup
    ''' key, then the same value under the Wow6432Node copy of the key, and finally a scan of fixed
    ''' drives for the data folder.
    ''' </summary>
    Public ReadOnly Property MSEE_インストールフォルダ As String
        Get
            ' Registry.GetValue returns the default "不明" when the key exists but the value does
            ' not, and Nothing when the key itself is missing. VB's = operator treats Nothing as
            ' equal to "", which is what sends a missing key on to the second lookup.
            Dim rtnStr As String = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft SQL Server\VeltaTixV6\Setup", "SQLPath", "不明"),  _
                    String)
            If "" = rtnStr Then
                rtnStr = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Microsoft SQL Server\VELTATIXV6\Setup", "SQLPath", "不明"),
                                                                  String)
            End If
            ' Either the default marker or an empty or missing result starts the drive scan.
            If "不明" = rtnStr Or "" = rtnStr Then
                Dim workInt As Integer
                Dim path As String
                Dim workStr As String
                ' Letters are tried in order from A to Z, so if both C: and D: are fixed drives
                ' holding the data folder, the C: path is returned. Only drives reported as
                ' en.DriveType.Fixed are probed, and "" comes back if none matches.
                For workInt = 1 To 26
                    workStr = Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", workInt, 1) & ":"
                    If fc.aシステム関係.GetDriveType(workStr) = en.DriveType.Fixed Then
                        path = workStr & "\VeltaTixVer6Data"
                        If fc.fファイル関係.Isフォルダが存在(path) Then
                            Return path
                        End If
                    End If
                Next
                Return ""
            Else
                Return rtnStr
            End If
        End Get
    End Property
    '●前回標準バックアップ日時
    Public Property FC_前回標準バックアップ日時() As DateTime
        Get
            ' Reading before the SQL Server login has succeeded trips fc._Assert and returns
            ' DateTime.MinValue without querying. The same guard opens the other getters below
            ' that choose their reader this way.
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If

            ' Reads normally go through the sequential-read object. While cAdo.Isロック中 is set, the
            ' update object is used instead; the same switch recurs in each guarded getter.
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                ' The WHERE clause is built by mAdo.AdoMakeSqlWhere with an empty condition, and
                ' an empty result maps to DateTime.MinValue. Nothing is cached here, so every read
                ' queries again.
                .GetRs(String.Format("Select [前回標準バックアップ日時] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    Return .GetDate("前回標準バックアップ日時")
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)

            ' Edits the row selected by [更新キー] Is Not Null; if no such row exists, the value is
            ' dropped silently. The other field-specific setters that call GetRs_Update use the
            ' same filter, except 利用者Key_最大Seq番号_設定, which passes an empty one.
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("前回標準バックアップ日時", Value)
                    .Update()
                End If
            End With
        End Set
    End Property

    '---
    '//////////////////////////////////////////////////////////////////////////////////////////////////////
    '■「LoginFromV3_From_NinsyoLib_InitV4Value()」から
    Public Sub SetVer2またはVer3から以降直後のVer4認証情報の設定(fc認証番号 As String, fcヘルパーアサイン認証番号 As String, fc初期インストール日時 As DateTime)

        '認証用のVer4情報
        mFC_認証番号 = fc認証番号
        ' Seeds the caches with values carried over from an older installation. The FC_認証番号,
        ' FC_ヘルパーアサイン認証番号 and FC_初期インストール日時 getters then return these without reading the table,
        ' as long as they are non-empty or non-null.
        mFC_ヘルパーアサイン認証番号 = fcヘルパーアサイン認証番号

        mFC_初期インストール日時 = fc初期インストール日時

        ' A non-empty certificate number clears the cached trial install date. The trial-date
        ' getter then reads the table again, unless its DB-read flag is already True, in which
        ' case it returns the cleared field.
        If "" <> mFC_認証番号 Then
            mFC_体験版用インストール日時 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clears the cached values so that the next read of each cached property queries the table
    ''' again. mFC_プログラムバージョン and Is体験版用インストール日時_DBアクセス済み are not touched here.
    ''' </summary>
    Public Sub InitDBデータ()
        mFC_プログラムアップロード日付 = Nothing
        mFC_初期インストール日時 = Nothing
        mFC_体験版用インストール日時 = Nothing
        mFC_ヘルパーアサイン認証番号 = ""
        mFC_認証期限日付 = Nothing
        mFC_基準年月作成期限日付 = Nothing
        mFC_認証番号 = ""
        mFC_認証時の事業所番号 = ""
        mFC_認証時の事業所番号によるサービス事業所名称 = ""
    End Sub

    ''' <summary>
    ''' Returns the cached date once it is non-null. On the first read it takes the base upload
    ''' date, then the latest date and version for the running product family (施設系 when fc.Is施設系,
    ''' otherwise 居宅版). A non-null family date replaces the base date and also fills mFC_プログラムバージョン.
    ''' If the resulting date is null, the cache test fails and the next read queries again.
    ''' </summary>
    Public ReadOnly Property FC_プログラムアップロード日付() As DateTime
        'DBから取込の場合
        Get
            If Not mAdo.isNullDate(mFC_プログラムアップロード日付) Then
                Return mFC_プログラムアップロード日付
            End If


            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If

            Dim adoObj As cAdo = fc.AdoObj_Seq

            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                ' All five columns are fetched in one query, so either family branch can be served
                ' from the same row.
                .GetRs(String.Format("Select [プログラムアップロード日付],[居宅版_最新バージョン番号],[居宅版_最新プログラムアップロード日付],[施設系_最新バージョン番号],[施設系_最新プログラムアップロード日付] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                End If


                '■基本のプログラムアップロード日
                mFC_プログラムアップロード日付 = .GetDate("プログラムアップロード日付")

                '■バージョン別の対応を行う
                Dim workDate As DateTime = System.DateTime.MinValue
                Dim バージョン番号 As String = ""
                If fc.Is施設系 Then
                    workDate = .GetDate("施設系_最新プログラムアップロード日付")
                    バージョン番号 = .GetString("施設系_最新バージョン番号")
                Else
                    workDate = .GetDate("居宅版_最新プログラムアップロード日付")
                    バージョン番号 = .GetString("居宅版_最新バージョン番号")
                End If

                ' When the family date is set, it and its version win over the base date. When it
                ' is null, the base date is kept and mFC_プログラムバージョン keeps whatever it held before.
                If mAdo.isNullDate(workDate) Then
                    'nop
                Else
                    mFC_プログラムバージョン = バージョン番号
                    mFC_プログラムアップロード日付 = workDate
                End If

                Return mFC_プログラムアップロード日付
            End With
        End Get
    End Property
    ''' <summary>
    ''' Integer form of the version string captured by FC_プログラムアップロード日付, converted by fc.ToInt with
    ''' False as its second argument. It reflects nothing read from the table until that getter has
    ''' taken its override branch.
    ''' </summary>
    Public ReadOnly Property FC_プログラムバージョン As Integer
        Get
            Dim rtn As Integer
            rtn = fc.ToInt(mFC_プログラムバージョン, False)
            Return rtn
        End Get
    End Property

    ''' <summary>
    ''' A stored null is kept in the field but fails the cache test, so each later call queries
    ''' again. The setter refreshes the cache only when a row was actually written.
    ''' </summary>
    Public Property FC_初期インストール日時() As DateTime
        Get
            If Not mAdo.isNullDate(mFC_初期インストール日時) Then
                Return mFC_初期インストール日時
            End If
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If

            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [初期インストール日時] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    mFC_初期インストール日時 = .GetDate("初期インストール日時")
                    Return mFC_初期インストール日時
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("初期インストール日時", Value)
                    .Update()
                    mFC_初期インストール日時 = Value
                End If
            End With
        End Set

    End Property


    ''' <summary>
    ''' Unlike the other cached getters, while cAdo.Isロック中 is set this one returns the field
    ''' directly, even if it is still null, skipping the login guard and the query. Otherwise a
    ''' non-null field is returned first; then the DB-read flag short-circuits repeat reads when the
    ''' stored date was null. Only the first read queries the インストール日時 column.
    ''' </summary>
    Public Property FC_体験版用インストール日時() As DateTime
        Get
            If cAdo.Isロック中 Then
                Return mFC_体験版用インストール日時
            Else
                If Not mAdo.isNullDate(mFC_体験版用インストール日時) Then
                    Return mFC_体験版用インストール日時
                End If
            End If

            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If


            If Is体験版用インストール日時_DBアクセス済み Then
                Return mFC_体験版用インストール日時
            End If

            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [インストール日時] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    mFC_体験版用インストール日時 = .GetDate("インストール日時")
                    ' Set only after a row was found; an empty result leaves the flag False, so
                    ' the next read tries again.
                    Is体験版用インストール日時_DBアクセス済み = True
                    Return mFC_体験版用インストール日時
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("インストール日時", Value)
                    .Update()
                    mFC_体験版用インストール日時 = Value
                End If

            End With
        End Set
    End Property


    '■「ヘルパーアサイン認証番号」は、「バージョンアップ情報」の最初で一度参照すると参照できなくなる
    '  ・認証番号の記録はバージョンアップ時に移行済みなので問題なし
    Public Property FC_ヘルパーアサイン認証番号() As String
        Get
            ' The cache test is on a non-empty string, so a stored empty value is queried again on
            ' every read.
            If "" <> mFC_ヘルパーアサイン認証番号 Then
                Return mFC_ヘルパーアサイン認証番号
            End If

            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [HA_認証番号] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    ' Underscores in the stored value become hyphens; for example, a stored
                    ' "12_34_56" is returned and cached as "12-34-56".
                    mFC_ヘルパーアサイン認証番号 = Replace(.GetString("HA_認証番号"), "_", "-")
                    Return mFC_ヘルパーアサイン認証番号
                End If
            End With
        End Get

        Set(ByVal Value As String)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")

                If .EOF Then
                Else
                    .SetString("HA_認証番号", Value)
                    .Update()
                    ' The cache receives Value exactly as assigned, without the
                    ' underscore-to-hyphen conversion the getter applies. A value containing
                    ' underscores therefore reads back in a different form once InitDBデータ has
                    ' cleared the cache.
                    mFC_ヘルパーアサイン認証番号 = Value
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' Cached in the same way as the install date. FC_基準年月作成期限日付 reads this property every time it
    ''' clamps, so that getter can trigger this query as well.
    ''' </summary>
    Public Property FC_認証期限日付() As DateTime
        Get
            If Not mAdo.isNullDate(mFC_認証期限日付) Then
                Return mFC_認証期限日付
            End If

            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [認証期限日付] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    mFC_認証期限日付 = .GetDate("認証期限日付")
                    Return mFC_認証期限日付
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("認証期限日付", Value)
                    .Update()
                    mFC_認証期限日付 = Value
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored deadline raised to at least FC_認証期限日付. If the stored deadline is one
    ''' month earlier than the certificate expiry, the expiry is returned and overwrites the cache,
    ''' while the table keeps the earlier value. A null stored deadline skips the clamp, is returned
    ''' as read, and is queried again next time.
    ''' </summary>
    Public Property FC_基準年月作成期限日付() As DateTime
        Get
            If Not mAdo.isNullDate(mFC_基準年月作成期限日付) Then
                ' The clamp is reapplied on cached reads too, so a later rise in FC_認証期限日付, for
                ' example through its setter, is picked up without re-querying this column.
                If mFC_基準年月作成期限日付 < FC_認証期限日付 Then
                    mFC_基準年月作成期限日付 = FC_認証期限日付
                End If
                Return mFC_基準年月作成期限日付
            End If
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [基準年月作成期限日付] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    mFC_基準年月作成期限日付 = .GetDate("基準年月作成期限日付")
                    If Not mAdo.isNullDate(mFC_基準年月作成期限日付) Then
                        If mFC_基準年月作成期限日付 < FC_認証期限日付 Then
                            mFC_基準年月作成期限日付 = FC_認証期限日付
                        End If
                    End If
                    Return mFC_基準年月作成期限日付
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("基準年月作成期限日付", Value)
                    .Update()
                    ' Stores Value unclamped; the next read applies the clamp.
                    mFC_基準年月作成期限日付 = Value
                End If
            End With
        End Set
    End Property


    ''' <summary>
    ''' Reads and writes the column named by 認証番号フィールド名. Like the helper-assignment number,
    ''' underscores become hyphens on read, while the setter caches the value unconverted.
    ''' </summary>
    Public Property FC_認証番号() As String
        Get
            If "" <> mFC_認証番号 Then
                Return mFC_認証番号
            End If

            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [{0}] From [{1}] {2}", 認証番号フィールド名, "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    mFC_認証番号 = Replace(.GetString(認証番号フィールド名), "_", "-")
                    Return mFC_認証番号
                End If
            End With
        End Get

        Set(ByVal Value As String)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetString(認証番号フィールド名, Value)
                    .Update()
                    mFC_認証番号 = Value
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' With is内部の値を直接参照する True and nothing cached, "" is returned at once instead of querying.
    ''' Callers can therefore read the cached office number without touching the database.
    ''' </summary>
    Public Property FC_認証時の事業所番号(
               Optional ByVal is内部の値を直接参照する As Boolean = False
                                          ) As String 'See, 福祉版.SetProductNameVal
        'サービス提供事業所(Ver3じり) ↑上は、括弧日付 ※通所時に決定されるので、ログインせず表示だけの立場なら常に空です。
        Get
            If "" <> mFC_認証時の事業所番号 Then
                Return mFC_認証時の事業所番号
            ElseIf is内部の値を直接参照する Then
                Return mFC_認証時の事業所番号
            End If

            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [事業所番号] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    ' A stored empty office number is cached as "" and is therefore queried again
                    ' on the next read.
                    mFC_認証時の事業所番号 = .GetString("事業所番号")
                    Return mFC_認証時の事業所番号
                End If
            End With
        End Get

        Set(ByVal Value As String)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetString("事業所番号", Value)
                    .Update()
                    mFC_認証時の事業所番号 = Value
                End If
            End With
        End Set
    End Property
#Region "F_SEC2 サービス書式毎の処理"
    ''' <summary>
    ''' Looks the name up in two steps. First it reads the office number from the management table,
    ''' returning "" if there is no row or the number is empty. Then it reads 名称 from the matching
    ''' row of M_登録情報_サービス事業者. It queries the number itself, so it neither uses nor fills the
    ''' FC_認証時の事業所番号 cache. Only a name that was found is cached, and because the property is
    ''' read-only, only InitDBデータ clears it.
    ''' </summary>
    Public ReadOnly Property FC_認証時の事業所番号によるサービス事業所名称() As String 'See, 福祉版.SetProductNameVal
        'サービス提供事業所(Ver3じり) ↑上は、括弧日付 ※通所時に決定されるので、ログインせず表示だけの立場なら常に空です。
        Get
            If "" <> mFC_認証時の事業所番号によるサービス事業所名称 Then
                Return mFC_認証時の事業所番号によるサービス事業所名称
            End If

            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                Dim 事業所番号 As String
                .GetRs(String.Format("Select [事業所番号] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    事業所番号 = .GetString("事業所番号")

                    If "" = 事業所番号 Then
                        Return ""
                    End If
                End If

                ' The WHERE prefix comes from AdoMakeSqlWhere with False as its second argument.
                ' The office number is appended as a literal with single quotes doubled, so O'1 is
                ' sent as 'O''1'.
                .GetRs(String.Format("Select [名称] From [{0}] {1} [事業所番号] = '{2}'", "M_登録情報_サービス事業者", mAdo.AdoMakeSqlWhere("", False), Replace(事業所番号, "'", "''")))

                If .EOF Then
                    Return ""
                Else
                    mFC_認証時の事業所番号によるサービス事業所名称 = .GetString("名称")
                    Return mFC_認証時の事業所番号によるサービス事業所名称
                End If
            End With
        End Get
    End Property
    ''' <summary>
    ''' Not cached: every read runs the guard and a fresh query, and the setter only writes the
    ''' table. The cancellation install date, restore date, backup date and the two account
    ''' properties that follow work the same way.
    ''' </summary>
    Public Property FC_解約コード() As String
        Get
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [解約コード] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    Return .GetString("解約コード")
                End If
            End With
        End Get

        Set(ByVal Value As String)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetString("解約コード", Value)
                    .Update()
                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes 解約用新規インストール日時, a column separate from both 初期インストール日時 and the trial
    ''' インストール日時.
    ''' </summary>
    Public Property FC_解約用インストール日時() As DateTime
        Get
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                .GetRs(String.Format("Select [解約用新規インストール日時] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    Return .GetDate("解約用新規インストール日時")
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("解約用新規インストール日時", Value)
                    .Update()
                End If
            End With
        End Set
    End Property


#End Region


    'データ移行関連
    '■データ復旧日時
    Public Property FC_データ復旧_日時() As DateTime
        Get
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                ' Backed by the 前回取込日時 column, whose name differs from the property's.
                .GetRs(String.Format("Select [前回取込日時] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    Return .GetDate("前回取込日時")
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("前回取込日時", Value)
                    .Update()
                End If
            End With
        End Set

    End Property


    '■データバックアップ日時
    Public Property FC_データバックアップ_日時() As DateTime
        Get
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return System.DateTime.MinValue
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                ' Reads the same 前回標準バックアップ日時 column as FC_前回標準バックアップ日時, so a write through either
                ' property is visible through the other.
                .GetRs(String.Format("Select [前回標準バックアップ日時] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return System.DateTime.MinValue
                Else
                    Return .GetDate("前回標準バックアップ日時")
                End If
            End With
        End Get

        Set(ByVal Value As DateTime)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetDate("前回標準バックアップ日時", Value)
                    .Update()
                End If
            End With
        End Set
    End Property

    'FC_SEC_FC独自関連
    Public Property FC_でんそう君_UserId() As String
        Get
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                ' The user id is read and written as plain text through the same uncached pattern.
                .GetRs(String.Format("Select [でんそう君UserId] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    Return .GetString("でんそう君UserId")
                End If
            End With
        End Get

        Set(ByVal Value As String)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetString("でんそう君UserId", Value)
                    .Update()
                End If
            End With
        End Set
    End Property

    Public Property FC_でんそう君_Password() As String
        Get
            If Not PropRes.IsSQL_Server_ログイン成功 Then
                fc._Assert(PropRes.IsSQL_Server_ログイン成功, "ログイン前に参照")
                Return ""
            End If
            Dim adoObj As cAdo = fc.AdoObj_Seq
            If cAdo.Isロック中 Then
                adoObj = fc.AdoObj_Upd
            End If
            With adoObj
                ' The password column is returned and stored exactly as held in the table; no
                ' conversion is applied in either direction.
                .GetRs(String.Format("Select [でんそう君Password] From [{0}] {1}", "K_管理情報", mAdo.AdoMakeSqlWhere("", True)))

                If .EOF Then
                    Return ""
                Else
                    Return .GetString("でんそう君Password")
                End If
            End With
        End Get

        Set(ByVal Value As String)
            With fc.AdoObj_Upd
                .GetRs_Update("K_管理情報", "[更新キー] Is Not Null")
                If .EOF Then
                Else
                    .SetString("でんそう君Password", Value)
                    .Update()
                End If
            End With
        End Set
    End Property


#Region "F_SEC "
    '////////////////////////////////////////////////////////////////////////////////////////////////////////////
    '■利用者Key_Seq　新規登録の場合　Max +1

    Public Function 利用者Key_最大Seq番号_取得(adoObj As cAdo) As Integer
        ' A Nothing argument falls back to fc.AdoObj_Upd.
        If adoObj Is Nothing Then
            adoObj = fc.AdoObj_Upd
        End If
        ' The query has no WHERE clause, so the first row's 登録番号 is used. A stored 41 returns 42,
        ' and an empty table returns 0 rather than 1.
        adoObj.GetRs("Select [登録番号] from [K_管理情報]")
        If Not adoObj.EOF Then
            Return adoObj.GetInt("登録番号") + 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Writes value into 登録番号 of the first row of an unfiltered update recordset. True is returned
    ''' whether or not a row was written.
    ''' </summary>
    Public Function 利用者Key_最大Seq番号_設定(adoObj As cAdo, value As Integer) As Boolean
        adoObj.GetRs_Update("K_管理情報", "")
        If Not adoObj.EOF Then
            adoObj.SetInt("登録番号", value)
            adoObj.Update()
        End If
        Return True
    End Function


#End Region


    Private バージョンアップ確認メッセージ出力日付 As String = "前回バージョンアップ確認日時" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Unlike the guarded getters, this reads through fc.AdoObj_Seq without a login check, lock
    ''' switch or EOF test. It takes the date from the first row of the unfiltered query.
    ''' </summary>
    Public Property Isバージョンアップ確認メッセージ出力日付() As Date
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & バージョンアップ確認メッセージ出力日付 & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetDate(バージョンアップ確認メッセージ出力日付)
        End Get

        Set(ByVal Value As Date)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            ' String.Format renders the Date in the current culture's format. The UPDATE has no
            ' WHERE clause, so every row of K_管理情報 receives the value.
            Dim sql As String = String.Format("update [{0}] Set [{1}] = '{2}'", "K_管理情報", バージョンアップ確認メッセージ出力日付, Value)

            adoObj.ExecCmd(sql, False)
        End Set
    End Property


    '■バージョン４から移行する際の「課金情報移行」の完了フラグ
    Private patch_fennezo_保険外サービス関連_fldName As String = "データ更新情報_保険外サービス移行_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Migration marker. The getter returns the stored string from the first row, and the setter
    ''' writes it to every row with an unfiltered UPDATE.
    ''' </summary>
    Public Property Patch_fennezo_課金情報移行() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_fennezo_保険外サービス関連_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_fennezo_保険外サービス関連_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            ' Single quotes in Value are doubled before embedding, so a'b is sent as 'a''b'. The
            ' column name itself is concatenated unescaped.
            Dim sql As String = "update [K_管理情報] Set [" & patch_fennezo_保険外サービス関連_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    ''' <summary>
    ''' 施設系 食事情報初期値
    ''' </summary>
    ''' <remarks></remarks>
    Private patch_fennezo_施設系_食事情報初期値設定_更新日_fldName As String = "データ更新情報_fennezo_施設系_食事情報初期値_設定_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' The generated SELECT and UPDATE name the marker column directly, so each marker property
    ''' needs its own column to exist in K_管理情報.
    ''' </summary>
    Public Property Patch_fennezo_施設系_食事情報初期値設定() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_fennezo_施設系_食事情報初期値設定_更新日_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_fennezo_施設系_食事情報初期値設定_更新日_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & patch_fennezo_施設系_食事情報初期値設定_更新日_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '■バージョン４から移行する際の「レセプト訪問日記号デフォルトセット」の完了フラグ
    Private patch_医療訪問看護_レセプト訪問日記号デフォルトセット_fldName As String = "データ更新情報_医療訪問看護初期値情報_更新日"  'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Same pattern: no login guard, no caching, and the read takes whatever the first returned row
    ''' holds.
    ''' </summary>
    Public Property Patch_医療訪問看護_レセプト訪問日記号デフォルトセット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_医療訪問看護_レセプト訪問日記号デフォルトセット_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_医療訪問看護_レセプト訪問日記号デフォルトセット_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & patch_医療訪問看護_レセプト訪問日記号デフォルトセット_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '■バージョン４から移行する際の「利用者情報サービス種類セット」の完了フラグ
    Private patch_fennezo_利用者情報サービス種類セット_更新日_fldName As String = "データ更新情報_利用者情報サービス種類セット_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' The getter uses fc.AdoObj_Seq unconditionally, without the cAdo.Isロック中 switch of the guarded
    ''' getters.
    ''' </summary>
    Public Property Patch_利用者情報サービス種類セット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_fennezo_利用者情報サービス種類セット_更新日_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_fennezo_利用者情報サービス種類セット_更新日_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & patch_fennezo_利用者情報サービス種類セット_更新日_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    '■バージョン４から移行する際の「利用者基本_被保険者証情報再セット」の完了フラグ
    Private patch_fennezo__利用者基本_被保険者証情報再セット_更新日_fldName As String = "データ更新情報_利用者基本_被保険者証情報再セット_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Assigning any string here, including an empty one, overwrites the marker in every row of
    ''' K_管理情報.
    ''' </summary>
    Public Property Patch_利用者基本_被保険者証情報再セット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_fennezo__利用者基本_被保険者証情報再セット_更新日_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_fennezo__利用者基本_被保険者証情報再セット_更新日_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & patch_fennezo__利用者基本_被保険者証情報再セット_更新日_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property


    '■日誌の基本フォーマット再セット
    Private patch_島村_日誌_基本フォーマットセット_fldName As String = "データ更新情報_島村_日誌_基本フォーマットセット_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Shares its column name string with patch_初期値設定_日誌_基本フォーマットセット further down, so both
    ''' properties read and write the same marker.
    ''' </summary>
    Public Property patch_島村_日誌_基本フォーマットセット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_島村_日誌_基本フォーマットセット_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_島村_日誌_基本フォーマットセット_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & patch_島村_日誌_基本フォーマットセット_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '年間行事項目の再セット
    Private Patch_島村_ヒストリーコンボ項目セット_fldName As String = "データ更新情報_島村_ヒストリーコンボ項目セット_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Shares its column with Patch_初期値設定_ヒストリーコンボ項目セット below, so setting either one changes what
    ''' both return.
    ''' </summary>
    Public Property Patch_島村_ヒストリーコンボ項目セット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_島村_ヒストリーコンボ項目セット_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_島村_ヒストリーコンボ項目セット_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_島村_ヒストリーコンボ項目セット_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '介護保険外の情報、特定施設入居者等生活介護の障がい者上限額の再設定
    Private Patch_施設区分_再設定_fldName As String = "データ更新情報_施設区分_再設定_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' An empty Value still issues the UPDATE and blanks this marker in every row.
    ''' </summary>
    Public Property Patch_施設区分_再設定() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_施設区分_再設定_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_施設区分_再設定_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_施設区分_再設定_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '特定施設入居者等生活介護の上限額設定　介護度別設定時に間違って上限額以外の項目にセットされてしまった
    Private Patch_特養_定員区分_再設定_fldName As String = "データ更新情報_特養_定員区分_再設定_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Uses its own column, independent of the facility-category marker just above.
    ''' </summary>
    Public Property Patch_特養_定員区分_再設定() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_特養_定員区分_再設定_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_特養_定員区分_再設定_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_特養_定員区分_再設定_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '  福祉ではなく、FCUPG共通で行即座にを処理するパッチ関連
    Private Patch_部屋スケジュール_居住の種類変更_fldName As String = "データ更新情報_部屋スケジュール_居住の種類変更_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Same first-row read and all-rows write; the value is stored as given, apart from doubled
    ''' single quotes.
    ''' </summary>
    Public Property Patch_部屋スケジュール_居住の種類変更() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_部屋スケジュール_居住の種類変更_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_部屋スケジュール_居住の種類変更_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_部屋スケジュール_居住の種類変更_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    ''' <summary>
    ''' Column name string for this marker, concatenated into both SQL statements of the property
    ''' that follows.
    ''' </summary>
    Private Patch_食費_食事一日分データ移行_fldName As String = "データ更新情報_食費_食事一日分データ移行_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    Public Property Patch_食費_食事一日分データ移行() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_食費_食事一日分データ移行_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_食費_食事一日分データ移行_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_食費_食事一日分データ移行_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    ''' <summary>
    ''' 日誌　初期値情報　プロパティ
    ''' </summary>
    ''' <remarks></remarks>
    Private patch_初期値設定_日誌_基本フォーマットセット_fldName As String = "データ更新情報_島村_日誌_基本フォーマットセット_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Its column string is identical to the earlier diary base-format marker's, so this is a
    ''' second name for the same stored value.
    ''' </summary>
    Public Property patch_初期値設定_日誌_基本フォーマットセット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & patch_初期値設定_日誌_基本フォーマットセット_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(patch_初期値設定_日誌_基本フォーマットセット_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & patch_初期値設定_日誌_基本フォーマットセット_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '初期値設定、年間行事項目の再セット
    Private Patch_初期値設定_ヒストリーコンボ項目セット_fldName As String = "データ更新情報_島村_ヒストリーコンボ項目セット_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Likewise points at the same column as the earlier history-combo marker.
    ''' </summary>
    Public Property Patch_初期値設定_ヒストリーコンボ項目セット() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_初期値設定_ヒストリーコンボ項目セット_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_初期値設定_ヒストリーコンボ項目セット_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_初期値設定_ヒストリーコンボ項目セット_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '売掛入金、未収金平成23年以前を削除
    Private Patch_売掛入金_未収金平成23年以前を削除_fldName As String = "データ更新情報_売掛入金_未収金平成23年以前を削除_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Same marker pattern; the getter does no EOF check of its own before GetString.
    ''' </summary>
    Public Property Patch_売掛入金_未収金平成23年以前を削除() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_売掛入金_未収金平成23年以前を削除_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_売掛入金_未収金平成23年以前を削除_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_売掛入金_未収金平成23年以前を削除_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '  福祉ではなく、FCUPG共通で行即座にを処理するパッチ関連
    Private Patch_GH版と特定施設版の部屋情報キー更新_fldName As String = "データ更新情報_GH版と特定施設版の部屋情報キー更新_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    'GH版と特定施設版の部屋情報キー更新
    Public Property Patch_GH版と特定施設版の部屋情報キー更新() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_GH版と特定施設版の部屋情報キー更新_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_GH版と特定施設版の部屋情報キー更新_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_GH版と特定施設版の部屋情報キー更新_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '■食事時間　初期値登録 　プロパティ
    Private Patch_食事時間_初期値登録_fldName As String = "データ更新情報_食事時間_初期値登録_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Same read-first-row, write-all-rows marker pattern on its own column.
    ''' </summary>
    Public Property Patch_食事時間_初期値登録() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_食事時間_初期値登録_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_食事時間_初期値登録_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_食事時間_初期値登録_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    ''' <summary>
    ''' Unlike most marker columns, this name ends in 登録日 rather than 更新日; the property uses it
    ''' verbatim.
    ''' </summary>
    Private Patch_排泄記録_排泄項目_初期値登録_fldName As String = "データ更新情報_排泄記録_排泄項目_初期値登録_登録日" 'SQLエラー時他を考にシングルクォートを使用しない
    Public Property Patch_排泄記録_排泄項目_初期値登録() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_排泄記録_排泄項目_初期値登録_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_排泄記録_排泄項目_初期値登録_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_排泄記録_排泄項目_初期値登録_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '居宅サービス計画、モニタリングリストに表示する更新日を修正
    Private Patch_居宅サービス計画_モニタリング_リストに表示する更新日修正_fldName As String = "データ更新情報_居宅サービス計画_モニタリング_リストに表示する更新日修正_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Same marker pattern, applied to its own long-named column.
    ''' </summary>
    Public Property Patch_居宅サービス計画_モニタリング_リストに表示する更新日修正() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_居宅サービス計画_モニタリング_リストに表示する更新日修正_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_居宅サービス計画_モニタリング_リストに表示する更新日修正_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_居宅サービス計画_モニタリング_リストに表示する更新日修正_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    ''' <summary>
    ''' The cloud id and the two cloud codes delegate to GetPropDBString and SetPropDBString, so
    ''' they share the first-row read and all-rows write of the marker properties.
    ''' </summary>
    Private クラウドID_fldName As String = "クラウドID"
    Public Property FC_クラウドID() As String
        Get
            Return GetPropDBString(クラウドID_fldName, "K_管理情報")
        End Get

        Set(ByVal Value As String)
            SetPropDBString(クラウドID_fldName, Value, "K_管理情報")
        End Set
    End Property
    Private クラウドコード1_fldName As String = "クラウドコード1"
    Public Property FC_クラウドコード1() As String
        Get
            Return GetPropDBString(クラウドコード1_fldName, "K_管理情報")
        End Get

        Set(ByVal Value As String)
            SetPropDBString(クラウドコード1_fldName, Value, "K_管理情報")
        End Set
    End Property
    Private クラウドコード2_fldName As String = "クラウドコード2"
    Public Property FC_クラウドコード2() As String
        Get
            Return GetPropDBString(クラウドコード2_fldName, "K_管理情報")
        End Get

        Set(ByVal Value As String)
            SetPropDBString(クラウドコード2_fldName, Value, "K_管理情報")
        End Set
    End Property

    Private 自動WEBバックアップサービスフラグ_fldName As String = "自動WEBバックアップサービスフラグ"
    ''' <summary>
    ''' This flag is kept in M_初期値情報 rather than K_管理情報. The helpers' table argument selects that
    ''' table, so the UPDATE touches every row of it instead.
    ''' </summary>
    Public Property 自動WEBバックアップサービスフラグ() As String
        Get
            Return GetPropDBString(自動WEBバックアップサービスフラグ_fldName, "M_初期値情報")
        End Get

        Set(ByVal Value As String)
            SetPropDBString(自動WEBバックアップサービスフラグ_fldName, Value, "M_初期値情報")
        End Set
    End Property
    ''' <summary>
    ''' Generic reader: selects one bracketed column from the given table without a filter and
    ''' returns the first row's value through fc.AdoObj_Seq. It has no login guard and no lock
    ''' switch.
    ''' </summary>
    Private Function GetPropDBString(Fld名 As String, Optional Tbl名 As String = "K_管理情報") As String
        Dim adoObj As cAdo = fc.AdoObj_Seq
        Dim sql As String = "Select [" & Fld名 & "] From [" & Tbl名 & "]"
        adoObj.GetRs(sql)
        Return adoObj.GetString(Fld名)
    End Function

    ''' <summary>
    ''' Generic writer: doubles single quotes in value and runs an unfiltered UPDATE through
    ''' fc.AdoObj_Upd, so each row of the target table receives the same string.
    ''' </summary>
    Private Sub SetPropDBString(Fld名 As String, value As String, Optional Tbl名 As String = "K_管理情報")
        Dim adoObj As cAdo = fc.AdoObj_Upd
        Dim sql As String = "update [" & Tbl名 & "] Set [" & Fld名 & "] = '" & Replace(value, "'", "''") & "'"
        adoObj.ExecCmd(sql, False)
    End Sub
    ''' <summary>
    ''' Its column name ends in 修正日 instead of 更新日.
    ''' </summary>
    Private Patch_M_履歴_Seq番号修正_fldName As String = "データ更新情報_Patch_M_履歴_Seq番号修正_修正日" 'SQLエラー時他を考にシングルクォートを使用しない

    Public Property Patch_M_履歴_Seq番号修正() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_M_履歴_Seq番号修正_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_M_履歴_Seq番号修正_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_M_履歴_Seq番号修正_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    '■通所系計画書　プログラムに昼食を追加する
    Public Property Patch_通所系計画書_プログラムに昼食セット() As String
        Get
            ' Reads the column named by the constant near the top of the module. It is the only
            ' marker whose column name is a Const rather than a private variable.
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_通所系計画書_プログラムに昼食セット_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_通所系計画書_プログラムに昼食セット_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_通所系計画書_プログラムに昼食セット_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    ''' <summary>
    ''' ケア記録　初期値情報　プロパティ
    ''' </summary>
    ''' <remarks></remarks>
    Private Patch_ケア記録_初期値登録_fldName As String = "データ更新情報_ケア記録_初期値登録_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    Public Property Patch_ケア記録_初期値登録() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_ケア記録_初期値登録_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_ケア記録_初期値登録_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_ケア記録_初期値登録_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
    ''' <summary>
    ''' 認証期限再計算　初期値情報　プロパティ
    ''' </summary>
    ''' <remarks></remarks>
    Private Patch_認証期限再計算_fldName As String = "データ更新情報_認証期限再計算_更新日" 'SQLエラー時他を考にシングルクォートを使用しない
    ''' <summary>
    ''' Same read-first-row, write-all-rows marker pattern as the other patch properties.
    ''' </summary>
    Public Property Patch_認証期限再計算() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_認証期限再計算_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_認証期限再計算_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_認証期限再計算_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    '■支払い方法の集金を現金集金へ変更するパッチ　プロパティ
    Private Patch_支払い方法の集金を現金集金へ変更_fldName As String = "データ更新情報_支払い方法の集金を現金集金へ変更_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Same pattern; the stored marker is whatever string the caller last assigned.
    ''' </summary>
    Public Property Patch_支払い方法の集金を現金集金へ変更() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_支払い方法の集金を現金集金へ変更_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_支払い方法の集金を現金集金へ変更_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_支払い方法の集金を現金集金へ変更_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property


    '■日勤夜勤　初期値登録 　プロパティ
    Private Patch_日勤夜勤_初期値登録_fldName As String = "データ更新情報_日勤夜勤_初期値登録_更新日" 'SQLエラー時他を考にシングルクォートを使用しない

    ''' <summary>
    ''' Follows the same pattern; the partial module in PropDB_Patch.vb adds further markers.
    ''' </summary>
    Public Property Patch_日勤夜勤_初期値登録() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_日勤夜勤_初期値登録_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_日勤夜勤_初期値登録_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd
            Dim sql As String = "update [K_管理情報] Set [" & Patch_日勤夜勤_初期値登録_fldName & "] = '" & Replace(Value, "'", "''") & "'"
            adoObj.ExecCmd(sql, False)
        End Set
    End Property
End Module
