''' <summary>
''' Holds the application's shared state and helpers: edition flags read from and written to
''' aシステム関係_DATA.__Edition, INI readers, string and byte conversions, three database connections,
''' debug and error helpers, and a kana-row index. The edition properties all depend on Is居宅版固定,
''' which makes every facility-edition getter return False and every facility-edition setter do
''' nothing. The connection getters create their cAdo on first use from the server and database that
''' get_DsDb returns. get_DsDb stores those INI values in PropRes once so later calls skip the file.
''' _AdoObj_ReNew and _AdoObj_CloseAll rebuild or release all three connections together. The
''' Select* classes at the end only fix argument combinations for __SelectAdoObj.
''' </summary>
Public Module fc
#Region "定数"
    Public Const ファーストケアExe名_居宅版 As String = "VeltaTixV7.exe"
    Public Const ファーストケアExe名_施設版 As String = "VeltaTixV7S.exe"
#End Region

#Region "変数"

    ''' <summary>
    ''' When True, Is生活介護版, Is特養版, Is小規模特養版, Is老健版 and Is介護医療院版 return False and their setters
    ''' return without changing the edition; Isサービス提供モード then matches only 居宅_提供版, and Is居宅版 is
    ''' always True.
    ''' </summary>
    Public Property Is居宅版固定 As Boolean
    Public Isスプラッシュスクリーン消去 As Boolean

    '自動更新でセットされるパラメータ　1.2.12i User_Updaterからの自動起動 = App.exe.config.ステート
    Public User_Updaterからの自動起動 As String


    '↓メニュー画面で使われる変数たち
    Public aシステム関係 As aシステム関係_DATA
    Public cカーソル関係 As cカーソル関係_DATA

    Public s文字関係 As s文字関係_DATA
    Public d日付関係 As d日付関係_DATA
    Public fファイル関係 As fファイル関係_Data
    Public nネットワーク関係 As nネットワーク関係_Data
    Public gグラフィック関係 As gグラフィック関係_Data
    Public gグラフィック関係_印刷専用 As gグラフィック関係_Data
    '↓内部イメージの保持　通常はnull
    Public _印刷ビットマップ_データ As System.Drawing.Image


    'フォームが有効であること
    Public __IsWait_Ado As Boolean
    'IniFileは少し重い処理なので最初に読み込んだ値を保持
    Public IniFc As New BrameTra.cIniFile(aシステム関係.実行時のEXEパス & "\VeltaTix.Ini")
    Public IniMsg As New BrameTra.cIniFile(aシステム関係.実行時のEXEパス & "\Message.Ini")
    Public IniColor As New BrameTra.cIniFile(aシステム関係.実行時のEXEパス & "\Color.Ini")

    '↓コマンドライン引数
    Public コマンドライン(0) As String

#Region "内部機能"
    Private isプログラムの終了 As Boolean

#End Region

    Public _メール着信モード As en.メール着信モード = en.メール着信モード.メールなし

    Private mIs利用管理_費用設定画面 As Boolean = False
#End Region

#Region "Edition判定・設定"
    Private mIs高齢者住宅版認証済み As Boolean = False
    Private mIs小規模多機能版認証済み As Boolean = False

    ''' <summary>
    ''' Because Isサービス提供モード also counts the facility editions unless Is居宅版固定 is set, a facility
    ''' edition also makes this True.
    ''' </summary>
    Public ReadOnly Property Is製品版 As Boolean
        Get
            Return Is居宅支援モード OrElse Isサービス提供モード
        End Get
    End Property
    Public Property Is居宅支援モード As Boolean
        Get
            Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.居宅_支援版
        End Get
        Set(value As Boolean)
            ' Only True switches the edition; assigning False leaves __Edition as it was.
            If value Then aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.居宅_支援版
        End Set
    End Property
    Public Property Isサービス提供モード As Boolean
        Get
            ' With the fixed flag, each facility getter would return False anyway, so only the
            ' 居宅_提供版 comparison can decide the result.
            If Is居宅版固定 Then Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.居宅_提供版
            Return (aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.居宅_提供版) OrElse
                   Is生活介護版 OrElse
                   Is特養版 OrElse
                   Is老健版 OrElse
                   Is介護医療院版
        End Get
        Set(value As Boolean)
            ' While a facility edition is active, assignments are ignored, so this setter cannot
            ' move a facility install to 居宅_提供版.
            If Is施設系 Then Exit Property
            If value Then aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.居宅_提供版
        End Set
    End Property
    Public Property Is利用管理_費用設定画面 As Boolean
        Get
            Return mIs利用管理_費用設定画面
        End Get
        Set(value As Boolean)
            mIs利用管理_費用設定画面 = value
        End Set
    End Property

    Public Property Is高齢者住宅版_認証済み As Boolean
        Get
            Return mIs高齢者住宅版認証済み
        End Get
        Set(value As Boolean)
            mIs高齢者住宅版認証済み = value
        End Set
    End Property

    Public Property Is居住モード As Boolean
        Get
            Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.高齢者住宅版
        End Get
        Set(value As Boolean)
            ' The assigned value is not consulted; any assignment switches to 高齢者住宅版 once
            ' Is高齢者住宅版_認証済み is True, and does nothing before that.
            If Is高齢者住宅版_認証済み Then
                aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.高齢者住宅版
            End If
        End Set
    End Property

    Public Property Is小規模多機能版_認証済み As Boolean
        Get
            Return mIs小規模多機能版認証済み
        End Get
        Set(value As Boolean)
            mIs小規模多機能版認証済み = value
        End Set
    End Property
    Public Property Is生活介護版 As Boolean
        Get
            If Is居宅版固定 Then Return False
            Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.生活介護版
        End Get
        Set(value As Boolean)
            If Is居宅版固定 Then Return
            ' Any assignment, True or False, sets the edition to 生活介護版 unless the edition is
            ' fixed.
            aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.生活介護版
        End Set
    End Property
    Public ReadOnly Property Is生活介護_ワイド版 As Boolean
        Get
            Return Is生活介護版
        End Get
    End Property

    Private m特養版_サービス種類 As Integer = 51  '51:特養版 54:小規模特養版 '1.4.3A
    Public Property 特養版_サービス種類 As Integer
        Get
            Return m特養版_サービス種類
        End Get
        Set(value As Integer)
            m特養版_サービス種類 = value
        End Set
    End Property

    Public Property Is特養版 As Boolean
        Get
            If Is居宅版固定 Then Return False
            ' Both 特養版 and 小規模特養版 editions count as 特養版, so Is施設系 covers the small variant too.
            Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.特養版 OrElse aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.小規模特養版 '1.4.3A
        End Get
        Set(value As Boolean)
            If Is居宅版固定 Then Return
            aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.特養版
        End Set
    End Property

    Public Property Is小規模特養版 As Boolean
        Get
            If Is居宅版固定 Then Return False
            ' Reads 特養版_サービス種類 rather than __Edition, so the setter below changes the edition but
            ' this getter only turns True after 特養版_サービス種類 is set to 54.
            Return 54 = fc.特養版_サービス種類 '1.4.3A
        End Get
        Set(value As Boolean)
            If Is居宅版固定 Then Return
            aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.小規模特養版
        End Set
    End Property

    Public Property Is老健版 As Boolean
        Get
            If Is居宅版固定 Then Return False
            Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.老健版
        End Get
        Set(value As Boolean)
            If Is居宅版固定 Then Return
            aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.老健版
        End Set
    End Property

    Public Property Is介護医療院版 As Boolean
        Get
            If Is居宅版固定 Then Return False
            Return aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.介護医療院版
        End Get
        Set(value As Boolean)
            If Is居宅版固定 Then Return
            aシステム関係_DATA.__Edition = BrameTra.en.FC_エディション.介護医療院版
        End Set
    End Property

    Public ReadOnly Property Is施設系 As Boolean
        Get
            ' Each term already returns False under Is居宅版固定, so this is False then and Is居宅版 is
            ' True.
            Return Is生活介護版 OrElse Is特養版 OrElse Is老健版 OrElse Is介護医療院版
        End Get
    End Property

    Public ReadOnly Property Is居宅版 As Boolean
        Get
            Return Not Is施設系
        End Get
    End Property

    Public ReadOnly Property Is体験版ボタン押下による体験版モード As Boolean
        Get

            ' True as soon as PropDB holds a non-null trial install time according to
            ' mAdo.isNullDate; there is no other path to True.
            If mAdo.isNullDate(PropDB.FC_体験版用インストール日時) = False Then
                Return True
            End If

            Return False
        End Get
    End Property

#Region "UnitTest ユーティリティ"
    ''' <summary>
    ''' UnitTestか判定します
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsUnitTesting() As Boolean
        Get
            ' The same cAdo.IsCe flag makes get_DsDb take server and database from PropRes without
            ' reading VeltaTix.Ini.
            Return cAdo.IsCe
        End Get
    End Property

#End Region

    ''' <summary>
    ''' 文字列を適切な数値に変換します
    ''' </summary>
    ''' <param name="s">数値が入った文字列</param>
    ''' <param name="isマイナス記号_許可">符号を生かす場合は、Trueを指定して下さい</param>
    ''' <returns></returns>
    Public Function ToInt(s As String, Optional isマイナス記号_許可 As Boolean = False) As Integer
        ' Nothing gives 0 instead of failing in InStr or Val.
        If s Is Nothing Then Return 0

        If 0 < InStr(s, ".") Then
            '小数点以下を捨てる
            s = Microsoft.VisualBasic.Right("000000000" & Microsoft.VisualBasic.Mid(s, 1, InStr(s, ".") - 1), 9)
            Return Microsoft.VisualBasic.Val(s)
        End If

        'マイナス処理
        Dim 符号 As Integer = 1
        ' Only a single leading "-" is recognised; it is removed and remembered as 符号 so the digit
        ' handling below sees digits only.
        If isマイナス記号_許可 AndAlso "-" = Mid(s, 1, 1) Then
            符号 = -1
            s = Mid(s, 2)
        End If

        If fc.s文字関係.Is数値(s, True, True) Then
            ' Padding and taking the rightmost 9 characters drops digits beyond nine from the
            ' left: "1234567890" becomes "234567890". Nine digits (at most 999,999,999) always fit
            ' in Integer.
            s = Microsoft.VisualBasic.Right("000000000" & s, 9)
        Else
            '平成24年12月21日でオーバーフローが来ました-7桁折り返しとします
            s = Microsoft.VisualBasic.Mid(s, 1, 9)
        End If

        ' Val returns a Double, which is converted to Integer on return after the sign is applied.
        Return Microsoft.VisualBasic.Val(s) * 符号
    End Function

    ''' <summary>
    ''' byte型の配列を16進文字列にする
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    Public Function To16進数文字列FromByteArray(bytes As Byte()) As String
        Dim l As String = ""
        For Each b As Byte In bytes
            ' Hex does not pad, and every byte gets a trailing comma: {255, 10} gives "FF,A,", and
            ' an empty array gives "".
            l &= Microsoft.VisualBasic.Hex(b) & ","
        Next
        Return l
    End Function
    ''' <summary>
    ''' 16進文字列をbyte型の配列にする
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Public Function ToByteArrayFrom16進数文字列(s As String) As Byte()
        Dim ary As Byte() = New Byte() {}
        Dim strAry As String() = Strings.Split(s, ",")
        ' Split leaves an empty last element for the trailing comma written by
        ' To16進数文字列FromByteArray, so "FF,A," becomes {"FF","A"}. With the 1 < Length guard, an
        ' input of "" still yields one element, and the method returns a single 0 byte.
        If 1 < strAry.Length AndAlso "" = strAry(strAry.Length - 1) Then
            ReDim Preserve strAry(strAry.Length - 1 - 1)
        End If

        ReDim ary(strAry.Length - 1)
        For i As Integer = 0 To strAry.Length - 1
            ' An empty entry in the middle leaves that byte at 0 while keeping the positions of
            ' the others.
            If "" = strAry(i) Then Continue For
            ary(i) = BrameTra.fc.ToByte(strAry(i), True)
        Next
        Return ary
    End Function

    ''' <summary> 変換する文字列 </summary>
    ''' <param name="s"></param>
    ''' <param name="is16進数">s16進文字列の場合はTrue</param>
    ''' <returns></returns>
    Public Function ToByte(s As String, Optional is16進数 As Boolean = False) As Byte
        If is16進数 Then
            ' The table starts at "1", so the InStr position equals the digit's value ("A" is 10,
            ' "F" is 15). "0" and any non-hex character are not found and count as 0.
            Dim strHEX As String = "123456789ABCDEF"
            If 1 = Strings.Len(s) Then Return InStr(strHEX, UCase(Mid(s, 1, 1)))
            ' The high digit is multiplied by 16: "FF" gives 15 * 16 + 15 = 255, and "1A" gives
            ' 26.
            If 2 = Strings.Len(s) Then Return (InStr(strHEX, UCase(Mid(s, 1, 1))) * 16) + InStr(strHEX, UCase(Mid(s, 2, 1)))
        End If
        ' Hex strings longer than two characters, and all non-hex input, are parsed as decimal by
        ' ToInt.
        Return ToInt(s, False)
    End Function

#Region "AdoObj を返却"

    Public ReadOnly Property AdoObj_Upd() As cAdo
        Get
            Dim ds As String = ""
            Dim db As String = ""
            ' get_DsDb runs on every access, so a first access with PropRes.SQL_DbName empty also
            ' fills PropRes from the INI.
            get_DsDb(ds, db, True)
            If mAdoObj_Upd Is Nothing Then
                ' Created lazily on first access. Later accesses call Close on the same instance
                ' before returning it, so each use of AdoObj_Upd goes through that Close call.
                mAdoObj_Upd = New cAdo(True)
                mAdoObj_Upd.OpenAdo(ds, db)
            Else
                '1.4.8XA
                mAdoObj_Upd.Close()
            End If

            Return mAdoObj_Upd
        End Get
    End Property
    Public Sub _AdoObj_ReNew(Optional isテーブル作成モード As Boolean = False)
        '新規データベース作成時のみ使用する　使わないでください。
        Dim ds As String = ""
        Dim db As String = ""
        ' False makes get_DsDb read VeltaTix.Ini every time without writing PropRes. That leaves
        ' PropRes.SQL_DbName empty for the version check below on a first run.
        get_DsDb(ds, db, False)
        ' Each existing connection is closed with CloseAll before it is replaced, so rebuilding
        ' does not leave the old object open.
        If mAdoObj_Upd IsNot Nothing Then mAdoObj_Upd.CloseAll()
        mAdoObj_Upd = New cAdo(True)
        mAdoObj_Upd.OpenAdo(ds, db)
        If mAdoObj_Seq IsNot Nothing Then mAdoObj_Seq.CloseAll()
        mAdoObj_Seq = New cAdo(False)
        mAdoObj_Seq.OpenAdo(ds, db)
        ' Only the sequential-read connection is marked read-only here. The cache connection below
        ' is opened without setting this flag.
        mAdoObj_Seq.IsReadOnly = True

        If mAdoObj_Cash IsNot Nothing Then mAdoObj_Cash.CloseAll()
        mAdoObj_Cash = New cAdo(False)
        mAdoObj_Cash.OpenAdo(ds, db)
        If Not isテーブル作成モード Then
            ' From here on AdoObj_Upd is the getter, which runs get_DsDb with saving on, so
            ' PropRes.SQL_DbName is filled from the INI at this point unless cAdo.IsCe is set.
            AdoObj_Upd.GetRs_Update("K_管理情報", "")    '1.4.8XA
            ' No K_管理情報 row means a first start: a row with 登録番号 0 and the current install time is
            ' written, and the FILESTREAM flag is set when the database supports it.
            If AdoObj_Upd.EOF() Then
                '初回起動時
                AdoObj_Upd.Append()
                AdoObj_Upd.SetInt("登録番号", 0)
                AdoObj_Upd.SetDate("初期インストール日時", fc.d日付関係.当日(False))
                AdoObj_Upd.Update()
                If mAdo.DatabaseSupportsFilestream() Then mAdo.SetFilestreamMigrationFlag() '1.6.1
            End If

            'READ用
            mAdoObj_Seq.CloseAll()
            mAdoObj_Seq = New cAdo(False)
            mAdoObj_Seq.OpenAdo(ds, db)
            '読みだしテストを追加
            If "" = PropRes.SQL_DbName Then
                AdoObj_Seq.GetRs("Select @@Version")  'PC初回起動時の読みだし 1.3.5B
            End If
        End If
    End Sub

    Public ReadOnly Property AdoObj_Seq() As cAdo
        Get
            ' While cAdo.Isロック中 is set, reads share the update connection instead of using a
            ' separate one.
            If cAdo.Isロック中 Then Return AdoObj_Upd

            Dim ds As String = ""
            Dim db As String = ""
            get_DsDb(ds, db, True)
            If mAdoObj_Seq Is Nothing Then
                mAdoObj_Seq = New cAdo(False)
                mAdoObj_Seq.OpenAdo(ds, db)
            Else
                '1.4.8XA
                mAdoObj_Seq.Close()
            End If
            Return mAdoObj_Seq
        End Get
    End Property
    Public ReadOnly Property __キャッシュ読込み専用_AdoObj() As cAdo
        Get
            Dim ds As String = ""
            Dim db As String = ""
            get_DsDb(ds, db, True)
            ' Same lazy pattern as AdoObj_Upd: the first access opens the connection, and later
            ' accesses call Close on it before returning it.
            If mAdoObj_Cash Is Nothing Then
                'READ用
                mAdoObj_Cash = New cAdo(False)
                mAdoObj_Cash.OpenAdo(ds, db)
            Else
                '2.0.1E
                mAdoObj_Cash.Close()
            End If

            Return mAdoObj_Cash
        End Get
    End Property
    Public Sub _AdoObj_CloseAll()
        ' Shutdown などに使用する

        'For アプリケーション終了時[_AdoObj_CloseAll]
        cAdo.IsCloseLogなし = True
        If mAdoObj_Upd IsNot Nothing Then mAdoObj_Upd.CloseAll()
        If mAdoObj_Seq IsNot Nothing Then mAdoObj_Seq.CloseAll()
        If mAdoObj_Cash IsNot Nothing Then mAdoObj_Cash.CloseAll()
        cAdo.IsCloseLogなし = False
        ' Clearing the fields makes the next getter access create and open a new connection.
        mAdoObj_Upd = Nothing
        mAdoObj_Seq = Nothing
        mAdoObj_Cash = Nothing

    End Sub

    Public __Is管理情報レコードなし As Boolean = False
    Private mAdoObj_Upd As cAdo = Nothing
    Private mAdoObj_Seq As cAdo = Nothing
    Private mAdoObj_Cash As cAdo = Nothing

#End Region

    ''' <summary>
    ''' DefineText.Txtの書き出しを行います。
    ''' </summary>
    ''' <remarks>
    ''' バックアップからデータを書き込む時に使用
    ''' </remarks>
    Public Sub writeSQL_Ini_Text(ddl As String)
        Dim ファイル名 As String = aシステム関係.実行時のEXEパス() & "\Data"

        Try
            ' Creates the Data folder under the EXE path if it is missing, so that WriteAllText
            ' has a folder to write into.
            If Not fc.fファイル関係.Isフォルダが存在(ファイル名) Then fファイル関係.フォルダを作成(ファイル名)

            ファイル名 = ファイル名 & "\" & BrameTra.xConst.SQL_DEFINE_TEXT
            ' False overwrites any existing file with the expanded DDL.
            My.Computer.FileSystem.WriteAllText(ファイル名, sqlTextからメモリに展開(ddl), False)

            ファイル名 = aシステム関係.実行時のEXEパス() & "\Message.ini"
            My.Computer.FileSystem.WriteAllText(ファイル名, My.Resources.Message_Ini, False)

        Catch ex As Exception

            ' ファイル名 is reassigned before each write, so the message names the file that was being
            ' handled when the exception occurred.
            aシステム関係._アウトプット("ファイルの書き出しに失敗しました。- " & ファイル名, vbOKOnly, Nothing)

        End Try

    End Sub

    ''' <summary> テストデータ作成用SQLファイルを展開します </summary>
    Public Function sqlTextからメモリに展開(iリソースSQL_Text As String) As String
        ': DefineText.Txt 定義ファイル

        Dim rowsText As String() = Split(iリソースSQL_Text, vbCrLf)
        Dim ret As String = ""
        Dim create_table_dic As New Dictionary(Of String, List(Of String))
        Dim tableName As String = ""
        Dim 本体Tableの書込み As List(Of String) = New List(Of String)

        Dim i As Integer
        For Each s As String In rowsText
            If 0 < InStr(UCase(s), "CREATE TABLE") Then
                '始まり
                i = InStrRev(s, "[") + 1
                Dim 終わり As Integer = InStrRev(s, "]") - 1
                ' The name is taken between the last "[" and the last "]": "CREATE TABLE
                ' [dbo].[K_請求基本情報](" gives K_請求基本情報.
                tableName = Mid(s, i + 0, 終わり - i + 1)
                本体Tableの書込み = New List(Of String)
            ElseIf ") ON [PRIMARY]" = Mid(UCase(s), 1, 14) Then
                ' Only the first body recorded under a table name is kept; later definitions with
                ' the same name are still output but do not replace it.
                If "" <> tableName Then
                    Dim t As List(Of String) = Nothing
                    create_table_dic.TryGetValue(tableName, t)
                    If t Is Nothing Then
                        ' The list is stored by reference, and tableName is not cleared here, so
                        ' any lines that reach the body branch before the next CREATE TABLE are
                        ' also added to this stored entry.
                        create_table_dic.Add(tableName, 本体Tableの書込み)
                    Else
                        tableName = tableName
                    End If
                End If
            ElseIf 0 < InStr(UCase(s), "以降同様") Then
                '"--|'K_請求基本情報','K_請求基本情報'以降同様"
                Dim sourceTableName As String = Mid(s, InStrRev(s, " ") + 1)
                Dim ary As List(Of String) = Nothing
                create_table_dic.TryGetValue(sourceTableName, ary)
                If ary IsNot Nothing Then
                    For Each 一行 As String In ary
                        ret &= 一行 & vbCrLf
                    Next
                End If
                Continue For
            ElseIf "GO" = Mid(UCase(s), 1, 2) Then
                'ほっとく
            ElseIf 0 = s.Length Then
                'ほっとく1.3.4@
            ElseIf "" <> tableName Then
                本体Tableの書込み.Add(s)
            End If
            ' Every line except the 以降同様 marker is copied through with CRLF, so the result always
            ' ends in a line break.
            ret &= s & vbCrLf
        Next


        Return ret

    End Function

    Public Sub _DoEvents()  '2.1.5.223
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub _Sleep(miliSeconds As Integer)
        System.Threading.Thread.Sleep(miliSeconds)
    End Sub

    Public Function _Isデザインモード() As Boolean
        ' "DefaultDomain" is the application domain name checked for the designer case. Return 0
        ' below converts to False.
        If System.AppDomain.CurrentDomain.FriendlyName = "DefaultDomain" Then Return True
        Return 0
    End Function

    Public Function _IsDebug() As Boolean
        'デバッガー.
        Return (Diagnostics.Debugger.IsAttached OrElse PropIni.Is開発モード) '2.2.2
    End Function

    ''' <summary>
    ''' Does nothing outside debug. In debug, a failed condition shows the Debug.Assert dialog and
    ''' then breaks into the debugger.
    ''' </summary>
    Public Sub _Assert(i条件 As Boolean, iメッセージ As String)
        '=====================================================================
        'VB6.0と同じ動作になるようセットしています
        '=====================================================================
        If Not _IsDebug() Then Exit Sub

        System.Diagnostics.Debug.Assert(i条件, iメッセージ)
        If Not i条件 Then
            If _IsDebug() Then
                Diagnostics.Debugger.Break()
            Else
                'フォームのLoadなないところ　終了処理
                aシステム関係.終了処理()
            End If
        End If
    End Sub

    Public Sub _Exception(iMsg As String)

        ' Each log line starts with the current time in 西暦YMDHMS form.
        Dim d As String = d日付関係.西暦YMDHMS(d日付関係.当日(False))

        'ログファイル書き込み
        PropLog.WriteTextLog(d & " " & iMsg)
        aシステム関係._アウトプット(iMsg & vbCr & vbCr & _StackTrace(), vbOKOnly, Nothing)
        If _IsDebug() Then Diagnostics.Debugger.Break()

        'フォームのLoadなないところ　終了処理
        aシステム関係.終了処理()
    End Sub

    Public Function _StackTrace() As String
        Dim ret As String = ""
        ' Skipping 2 frames leaves out _StackTrace and its direct caller: when called from
        ' _Exception, the trace starts at the code that called _Exception.
        Dim trace As New Diagnostics.StackTrace(2)
        ' At most 10 frames are listed, and fewer if the stack is shorter.
        For i As Integer = 0 To Math.Min(9, trace.FrameCount - 1)
            Dim frame As Diagnostics.StackFrame = trace.GetFrame(i)
            Dim method = frame.GetMethod
            ' Adding 11 skips "VeltaTixV5" and the following dot. Example:
            ' "VeltaTixV5.Menu.Form1" gives "Menu.Form1".
            If 0 < InStr(method.DeclaringType.FullName, "VeltaTixV5") Then
                'namespace名がなげぇ
                ret &= Mid(method.DeclaringType.FullName, InStr(method.DeclaringType.FullName, "VeltaTixV5") + 11)
            Else
                ret &= method.DeclaringType.FullName
            End If
            ret &= "." & method.Name & "("
            ' File name and line are available only when debug symbols are present; otherwise they
            ' print empty and 0.
            ret &= String.Format("{0}:{1}行目 {2})", frame.GetFileName, frame.GetFileLineNumber, frame.GetFileColumnNumber)
            ret &= vbCrLf
        Next

        Return ret

    End Function

#Region "データベースの作成場所の情報"
    Sub get_DsDb(ByRef ds As String, ByRef db As String, Optional isSaveToPropRes As Boolean = True)
        '説明
        '   DataSourceはdsコンピュータ名\instance()を求める
        '書式
        '   Get_DsDb(变数, 变数, Optional Boolean)
        '履歴
        '   2.0.1E 起動時にキャッシュするようにやめた

        If cAdo.IsCe Then
            ' Under cAdo.IsCe, PropRes is used as it stands and VeltaTix.Ini is never read.
            ds = PropRes.SQL_ServerName & "\" & PropRes.SQL_Instance
            db = PropRes.SQL_DbName
            Exit Sub
        End If
        '↓コンパクト版対応終わるとき  '2.0.1E


        If "" = PropRes.SQL_DbName Or Not isSaveToPropRes Then '1.4.8XA
            '後日[2011年02月20日  1.1.8XAa]22:37:06() 指定された instance に接続できない為・・ PropRes再生処理ってどうよ（1.4.5Aで対応）
            ds = BrameTra.fc.IniFc.GetString("MSEE", "ds") '1.1.9XB
            ' A missing ds entry falls back to the local computer name, so the result is, for
            ' example, "PC01\instance".
            If "" = ds Then ds = My.Computer.Name        '1.1.9XB

            ' Saving fills PropRes.SQL_DbName. Later calls with saving on then take the Else
            ' branch and stop reading the INI.
            If isSaveToPropRes Then
                PropRes.SQL_ServerName = ds '1.4.8XA
                PropRes.SQL_Instance = BrameTra.fc.IniFc.GetString("MSEE", "instance") '1.4.8XA
                PropRes.SQL_DbName = BrameTra.fc.IniFc.GetString("MSEE", "db") '1.4.8XA
            End If

            ds = ds & "\" & BrameTra.fc.IniFc.GetString("MSEE", "instance")
            db = BrameTra.fc.IniFc.GetString("MSEE", "db")
        Else
            ds = PropRes.SQL_ServerName & "\" & PropRes.SQL_Instance
            db = PropRes.SQL_DbName
        End If
    End Sub

#End Region

    ''' <summary>
    ''' 五十音をインデキシングする
    ''' </summary>
    ''' <param name="iカナ文字"></param>
    ''' <returns></returns>
    Public ReadOnly Property Getよみインデックス(iカナ文字 As String) As Integer
        Get
            Return _よみインデックス(iカナ文字)
        End Get
    End Property
    Public ReadOnly Property _よみインデックス(iカナ文字 As String) As Integer
        Get
            ' Starts at 1 because slot 0 is an empty placeholder, so the returned index equals the
            ' row number: "か" gives 2.
            For i As Integer = 1 To mYomiList.Length - 1
                If 0 < InStr(mYomiList(i), s文字関係.To全角ひらがな(Mid(iカナ文字, 1, 1))) Then Return i
            Next
            ' A first character found in no row, such as a kanji, gives mYomiList.Length (11), one
            ' past the last row.
            Return mYomiList.Length
        End Get
    End Property
    Public mYomiList() As String = New String() {"", "あいうえお", "かきくけこがぎぐげご", "さしすせそざじずぜぞ", "たちつてとだぢづでど", "なにぬねの", "はひふへほばびぶべぼぱぴぷぺぽ", "まみむめも", "やゆよ", "らりるれろ", "わをん"}

#End Region


End Module

''' <summary>
''' Passes True as the first base argument, takes an optional sort condition, and never requests
''' append (last argument False).
''' </summary>
Public Class SelectAll : Inherits __SelectAdoObj
    Sub New(iテーブル名 As String, Optional iSQL検索条件 As String = "", Optional iSQLソート条件 As String = "", Optional i引継ぎAdoObj As cAdo = Nothing)
        MyBase.New(True, iテーブル名, iSQL検索条件, iSQLソート条件, i引継ぎAdoObj, "", False)
    End Sub
End Class

Public Class SelectUpdate : Inherits __SelectAdoObj
    ''' <summary>
    ''' Differs from SelectAll by passing False as the first base argument, with no sort condition.
    ''' </summary>
    Sub New(iテーブル名 As String, Optional iSQL検索条件 As String = "", Optional i引継ぎAdoObj As cAdo = Nothing)
        MyBase.New(False, iテーブル名, iSQL検索条件, "", i引継ぎAdoObj, "", False)
    End Sub
End Class

Public Class SelectAppend : Inherits __SelectAdoObj
    ''' <summary>
    ''' The connection is required here. This is the only wrapper that passes True as the last base
    ''' argument, and it uses no condition.
    ''' </summary>
    Sub New(iテーブル名 As String, i引継ぎAdoObj As cAdo)
        MyBase.New(False, iテーブル名, "", "", i引継ぎAdoObj, "", True)
    End Sub
End Class

Public Class SelectSQL : Inherits __SelectAdoObj

    ''' <summary>
    ''' データセットくんを纏う.Rsは読込み専用のもの
    ''' </summary>
    ''' <param name="iSQLステートメント">１行で表現する完全なSQL  読込み専用のRs</param>
    ''' <param name="i引継ぎAdoObj">キャシュもち等を引継ぐ場合にコネクションオブジェクトを指示できます</param>
    Sub New(iSQLステートメント As String, Optional i引継ぎAdoObj As cAdo = Nothing)
        ' The whole statement goes into the condition slot with Nothing as the table name, and no
        ' field definition is passed.
        MyBase.New(True, Nothing, iSQLステートメント, "", i引継ぎAdoObj, "", False)
    End Sub

    ''' <summary>
    ''' データセットくんを纏う
    ''' </summary>
    ''' <param name="iテーブル名"></param>
    ''' <param name="iSQLフィールド定義">この項目はNewを使用する際は必須です</param>
    ''' <param name="iSQL検索条件">Where以降に続く条件式 </param>
    ''' <param name="iSQLソート条件">Order by 以降に続く条件式</param>
    ''' <param name="i引継ぎAdoObj">キャシュもち等を引継ぐ場合にコネクションオブジェクトを指示できます</param>
    Sub New(iテーブル名 As String, iSQLフィールド定義 As String, Optional iSQL検索条件 As String = "", Optional iSQLソート条件 As String = "", Optional i引継ぎAdoObj As cAdo = Nothing)
        ' The field definition goes into the base constructor's sixth argument. The other
        ' arguments are passed in the same order as in SelectAll.
        MyBase.New(True, iテーブル名, iSQL検索条件, iSQLソート条件, i引継ぎAdoObj, iSQLフィールド定義, False)
    End Sub


End Class
