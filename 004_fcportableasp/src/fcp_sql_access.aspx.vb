Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceProcess
Imports System.Text

''' <summary>
''' Serves one HTTP request per load and picks its work from the "type" parameter. "read" builds a
''' SELECT from the "case" parameter and writes the rows as nested JSON. "write" decodes a JSON body
''' and updates or inserts rows inside one transaction. "sqlcud" and "sqlread" hand the body to
''' provider classes, and "system" returns the assembly version. Results and errors go back as plain
''' text in the response, with most status messages starting with "OK" or "NG".
''' </summary>
Public Class fcp_sql_access
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Service type numbers. Each day-service code has a matching prevention code: 15 to 65, 16 to
    ''' 66 and 72 to 74. The mapping functions below return the second of each pair.
    ''' </summary>
    Public Enum サービス番号
        通所介護 = 15
        予防通所介護 = 65
        通所リハビリ = 16
        予防通所リハビリ = 66
        認知症通所介護 = 72
        予防認知症通所介護 = 74
    End Enum

    Private Const SQLServer_ServerName As String = "localhost"
    ''' <summary>
    ''' Empty until IsSQLserverDatabaseName stores the request's databasename. The read and write
    ''' paths open their connections with it, so they must only run after that check has passed.
    ''' </summary>
    Private SQLServer_DatabaseName As String = ""
    Private mStrRead As String = "read"
    Private mStrWrite As String = "write"

    ''' <summary>
    ''' Set once per request in Page_Load, before any SQL is built. Every query that touches binary
    ''' data reads mBinaryTableName, which holds "T_バイナリ_FS" or "T_バイナリ" depending on this flag.
    ''' </summary>
    Private mIsMigratedToFilestream As Boolean
    Private mBinaryTableName As String

    Private Const SQL_RECORD_ISNOT_NULL As String = " M_登録情報_職員.[レコード削除情報] Is NULL "
    Private Const M_登録情報_機能訓練_訓練内容 As String = "M_登録情報_機能訓練_訓練内容" ' VeltaTix_機能訓練用マスター [M_登録情報_機能訓練_訓練内容]

    Private Const T_サービス計画_提供_機能訓練計画書01_基本 As String = "T_サービス計画_提供_機能訓練計画書01_基本" ' VeltaTix_日常業務_機能訓練計画書 At 20170522
    Private Const T_サービス計画_提供_機能訓練計画書02_詳細 As String = "T_サービス計画_提供_機能訓練計画書02_詳細" ' VeltaTix_日常業務_機能訓練計画書 At 20170522

    Private Const T_日常業務_機能訓練記録01_基本 As String = "T_日常業務_機能訓練記録01_基本" ' VeltaTix_日常業務_機能訓練記録
    Private Const T_日常業務_機能訓練記録02_詳細 As String = "T_日常業務_機能訓練記録02_詳細" ' VeltaTix_日常業務_機能訓練記録

    ' TBL_入居期間情報管理 use case
    Private Const TBL_入居期間管理_部屋予約情報 As String = "T_入居管理_入居期間管理_部屋予約情報"

    ''' <summary>
    ''' The key sent back after a write as "OK", a tab, then this value. The write dispatch seeds it
    ''' with a GUID, inserts replace it with the new row's key, and the 機能訓練記録 path stores a numeric
    ''' primary key here instead. The M_履歴 path never assigns it.
    ''' </summary>
    Private new更新キー As String
    ''' <summary>
    ''' Holds the SQL text most recently prepared for execution in the write path. FromJsonToData's
    ''' error handler echoes it, so each step sets it before it executes its command.
    ''' </summary>
    Private updateSql As String = ""

    ' 機能訓練記録 [機能訓練記録（pk）]
    Private Const PK_日常業務_機能訓練記録01_基本 As String = "PK_機能訓練記録"
    Private Const PK_日常業務_機能訓練記録02_詳細 As String = "PK_機能訓練記録_詳細"


    ''' <summary>
    ''' POST送信と、GET送信を読み込む。
    ''' また　Httpヘッダーに入っていないキーは、空文字を返す。
    ''' </summary>
    ''' <param name="query"></param>
    ''' <returns></returns>
    Private Function RequestStringByContentType(query As String) As String
        ' A "text/json" request carries its JSON in the body, so its named parameters are read
        ' from the query string; other requests read them from the posted form. A missing key
        ' yields "" rather than Nothing, so callers can compare against "" without null checks.
        If Request.ContentType = "text/json" Then
            Return If(Request.QueryString(query), "")
        Else
            Return If(Request.Form(query), "")
        End If
    End Function

    ''' <summary>
    ''' SQL文の文字列リテラルに入れる値の引用符をエスケープする。
    ''' </summary>
    Private Shared Function SqlEscape(value As Object) As String
        ' Doubles every single quote so the value fits inside a '...' literal, for example O'Neil
        ' becomes O''Neil. Convert.ToString turns Nothing into "".
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' テーブル名・カラム名を角かっこで囲んだSQL識別子にする。
    ''' </summary>
    Private Shared Function QuoteSqlIdentifier(name As String) As String
        ' Wraps a name in brackets and doubles any closing bracket inside it, for example a]b
        ' becomes [a]]b].
        Return "[" & Convert.ToString(name).Replace("]", "]]") & "]"
    End Function


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LogWriter.writeErrorLog("■■■ASPスクリプト開始■■■" & My.Application.Info.Version.ToString & "---" & Request.UserHostAddress & "：" & Request.UserAgent)
        LogWriter.writeDebuggingLog(Request.RawUrl)

        ' [2017-02-07]
        ' SQL Server修復:サービスが停止しているモード　確認
        Try

            ' When the database service is stopped, IsSQLserverサービス停止 has already written the NG
            ' message and the end-of-script log line. Returning here skips the closing log at the
            ' bottom of this method.
            If IsSQLserverサービス停止() Then
                Return
            End If

            ' Runs before the database-name check, using whatever databasename value the request
            ' carried.
            mIsMigratedToFilestream = fcpAspUtility.IsMigratedToFilestream(RequestStringByContentType("databasename"))
            mBinaryTableName = If(mIsMigratedToFilestream, "T_バイナリ_FS", "T_バイナリ")

            ' [2017-02-07]
            ' SQL Server修復サービス　使用中

            If Me.IsSQLserverDatabaseName(RequestStringByContentType("databasename")) Then
                ' The comparison is case-sensitive and runs after trimming. A missing "type"
                ' arrives as "", which falls through to the NG message at the end of this chain.
                Dim strType As String = RequestStringByContentType("type").ToString().Trim()

                If strType = mStrRead Then
                    FromDataToJson()
                ElseIf strType = mStrWrite Then
                    FromJsonToData()
                ElseIf strType = "system" Then
                    Response.Write(String.Format("OK: {0}", My.Application.Info.Version.ToString))
                ElseIf strType = "sqlcud" Then
                    Dim sc As New SqlCreateUpdateDeleteProvider(mIsMigratedToFilestream)
                    ' The provider reads the raw request body through its own readHttpBodyStream.
                    ' Whatever execute returns is written to the response unchanged; the sqlread
                    ' branch below does the same through SqlReaderProvider.
                    Response.Write(sc.execute(SQLServer_ServerName, RequestStringByContentType("databasename"), sc.readHttpBodyStream(Request.InputStream)))
                ElseIf strType = "sqlread" Then
                    Dim sc As New SqlReaderProvider(mIsMigratedToFilestream)
                    Response.Write(sc.execute(SQLServer_ServerName, RequestStringByContentType("databasename"), sc.readHttpBodyStream(Request.InputStream)))
                Else

                    Response.Write("NG:POST「type」が送られていません。")
                    LogWriter.writeDebuggingLog("POST「type」が送られていません。")
                End If

            End If

        Catch ex As Exception
            ' Catches anything thrown during dispatch, including from the service lookup, and
            ' reports it as "NG：" followed by the exception message.
            Dim m As String = String.Format("NG： {0}", ex.Message)

            ' [2017-02-07]
            ' SQL処理の例外。ロックされている場合など。

            Response.Write(m)
            LogWriter.writeDebuggingLog(m)
        End Try
        LogWriter.writeErrorLog("■■■ASPスクリプト終了■■■")
    End Sub

    ''' <summary>
    ''' Asks the Windows service controller for the status of the SQL Server service named by
    ''' fcpAspUtility.getSQLserviceName. Only the Stopped state counts as stopped; any other state,
    ''' such as a pending start, returns False and the request goes on.
    ''' </summary>
    Public Function IsSQLserverサービス停止() As Boolean

        Dim blnサービス停止 As Boolean = False

        ' [2017-02-07]
        ' SQL Server修復サービス　停止中

        Dim sqlService As New ServiceController(fcpAspUtility.getSQLserviceName(RequestStringByContentType("databasename")))
        If sqlService.Status = ServiceControllerStatus.Stopped Then
            Response.Write("NG:サーバーのデータベース" & vbTab & "サービスが停止しています。")
            LogWriter.writeDebuggingLog("NG:サーバーのデータベースサービスが停止しています。")
            LogWriter.writeDebuggingLog("■■■ASPスクリプト終了■■■")
            blnサービス停止 = True
        End If
        sqlService.Dispose()

        Return blnサービス停止
    End Function

    ''' <summary>
    ''' SQLserverのデータベース名と、Formから渡されたデータベース名（databasename）を比較する。
    ''' </summary>
    ''' <param name="databasename"></param>
    ''' <returns></returns>
    Private Function IsSQLserverDatabaseName(databasename As String) As Boolean

        ' A non-empty name is stored in SQLServer_DatabaseName for later connections. An empty
        ' name writes the NG message, and Page_Load then does nothing further.
        If databasename <> "" Then
            SQLServer_DatabaseName = databasename

            Return True
        Else
            ' [2017-02-07]
            ' データベース名が入っていない
            Response.Write("NG:databasename:データベース名が送られていません。")
            LogWriter.writeDebuggingLog("databasename:データベース名が送られていません。")

            Return False
        End If
    End Function



    Public Function GetDateDays(DateNow As DateTime) As DateTime

        ' [2017-02-07]
        ' 日数を求める。日付で

        Select Case RequestStringByContentType("days").ToString().Trim() ' [2015-12-09] trimを追加
            ' Maps the "days" parameter to a look-back start. For example, "1w" gives DateNow
            ' minus 7 days and "1m" gives the same day one month earlier. Any other value,
            ' including an empty one, falls through to the 3-day default below, the same result as
            ' "3d".
            Case "3d"
                Return DateNow.AddDays(-3)
            Case "20d"
                Return DateNow.AddDays(-20)
            Case "1w"
                Return DateNow.AddDays(-7)
            Case "1m"
                Return DateNow.AddMonths(-1)
            Case "3m"
                Return DateNow.AddMonths(-3)
            Case "today"
                Return DateNow
        End Select

        Return DateNow.AddDays(-3)
    End Function


    Private Function GetSQLcommandLeftJoin(mainTable As String, joinTable As String, mainKey As String, leftKey As String, Optional WhereString As String = "") As String

        Dim sqlCmd As String = ""
        ' For example, ("A", "B", "x", "y", "c") gives " From A left join B on A.x = B.y Where c".
        ' An empty WhereString leaves the Where clause off.
        sqlCmd = String.Format(" From {0} left join {1} on {0}.{2} = {1}.{3}", mainTable, joinTable, mainKey, leftKey)

        If WhereString <> "" Then
            sqlCmd &= String.Format(" Where {0}", WhereString)
        End If

        Return sqlCmd

    End Function
    Private Function DateToその日まで(target As DateTime) As DateTime

        ' [2017-02-07]
        ' データオブジェクトに変換する
        ' 日付を入れる。当日の23:59:59まで

        Dim returnDate As DateTime
        ' VB's string form of a midnight Date contains only the date, so appending the time and
        ' parsing it back gives the last second of that day, for example a date at 00:00:00
        ' becomes that date at 23:59:59.
        returnDate = CDate(target.Date & " 23:59:59")
        Return returnDate

    End Function

    ''' <summary>
    ''' [2017-02-07]
    ''' 居宅版のデータベースかどうか確認
    ''' </summary>
    ''' <param name="databaseName"></param>
    ''' <returns></returns>
    Private Function Is居宅版(databaseName As String) As Boolean

        Dim bln居宅 As Boolean = False

        ' A database counts as the 居宅 edition only when its name contains none of these markers.
        ' "GH" is matched without regard to case through UCase, and an empty name counts as 居宅.
        If InStr(databaseName, "特養") = 0 And _
            InStr(databaseName, "小特") = 0 And _
            InStr(databaseName, "老健") = 0 And _
            InStr(databaseName, "生活介護") = 0 And _
            InStr(UCase(databaseName), "GH") = 0 And _
            InStr(databaseName, "特定") = 0 And _
            InStr(databaseName, "地特") = 0 Then

            bln居宅 = True
        End If

        Return bln居宅
    End Function

    ''' <summary>
    ''' M_登録情報_職員の読込用スクリプトを作成する
    ''' </summary>
    ''' <returns></returns>
    Private Function makeSQLscriptログインユーザー() As String


        Dim sqlReadCmd As String = ""
        ' Returns every staff row not marked deleted, ordered by the two F name columns, surname
        ' first.
        sqlReadCmd = "Select * From M_登録情報_職員 Where  M_登録情報_職員.[レコード削除情報] Is NULL "
        sqlReadCmd &= " Order by [職員名称_姓F],[職員名称_名F]"

        Return sqlReadCmd
    End Function

    Private Function makeSQLscript部屋情報() As String

        Return "Select * From M_登録情報_部屋 Where [レコード削除情報] Is null"
    End Function

    ''' <summary>
    ''' Selects confirmed room reservations that overlap the window, meaning start &lt;= DateAddTo
    ''' and DateAddFrom &lt;= end. For example, with a window from day 1 to day 3, a reservation
    ''' from day 3 to day 10 is included. Each reservation is joined to its resident, the resident's
    ''' photo row, and the room whose code equals the first 8 characters of FK_部屋コード.
    ''' </summary>
    Private Function makeSQLscript入所者情報(DateAddTo As DateTime, DateAddFrom As DateTime) As String

        ' [2015-08-03] レコード削除日とか

        Dim sqlReadCmd As String = ""
        sqlReadCmd = "Select T_施設利用管理_部屋予約.更新キー,T_施設利用管理_部屋予約.FK_利用者, M_利用者_個人.*,M_登録情報_部屋.コード, M_登録情報_部屋.棟名, M_登録情報_部屋.部屋名称, M_登録情報_部屋.表示用通番, M_登録情報_部屋.備考 As ユニット名, T_施設利用管理_部屋予約.FK_部屋コード"
        sqlReadCmd &= ",T_施設利用管理_部屋予約.開始日,T_施設利用管理_部屋予約.終了日, T_バイナリ.キー"
        sqlReadCmd &= ",T_バイナリ.レコード削除情報, T_バイナリ.レコード更新情報,  T_バイナリ.レコード作成情報"
        sqlReadCmd &= ",T_バイナリ.更新キー as T_バイナリ更新キー"

        sqlReadCmd &=
            " from T_施設利用管理_部屋予約 left join M_利用者_個人 on T_施設利用管理_部屋予約.FK_利用者 = M_利用者_個人.PK_利用者 "
        ' The binary table is aliased as T_バイナリ, so the column references above stay valid
        ' whichever physical table mBinaryTableName names.
        sqlReadCmd &= " left join " & mBinaryTableName & " T_バイナリ on " & " M_利用者_個人.写真データKey = T_バイナリ.キー "
        sqlReadCmd &=
            "left join M_登録情報_部屋 on LEFT(T_施設利用管理_部屋予約.FK_部屋コード,8) = M_登録情報_部屋.コード Where T_施設利用管理_部屋予約.予約確定フラグ = 1 And "

        ' DateAddTo 　が一番　近いはず
        sqlReadCmd &= String.Format("T_施設利用管理_部屋予約.開始日 <= '{0}' And '{1}' <= T_施設利用管理_部屋予約.終了日", DateAddTo, DateAddFrom)
        sqlReadCmd &= " And T_施設利用管理_部屋予約.レコード削除情報 Is null And M_登録情報_部屋.レコード削除情報 Is null"

        ' The optional "key" list filters on the same first 8 characters of the room code that the
        ' room join uses.
        If RequestStringByContentType("key") <> "" Then

            sqlReadCmd &= GetAnyKeyString("LEFT(T_施設利用管理_部屋予約.FK_部屋コード,8)")

        End If

        sqlReadCmd &= " Order by M_登録情報_部屋.棟名 desc ,M_登録情報_部屋.コード,M_登録情報_部屋.部屋名称 "

        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Lists active, non-deleted users with their photo rows. When "key" is given, its
    ''' comma-separated user PKs are added to the Where condition.
    ''' </summary>
    Private Function makeSQLscript居宅利用者() As String

        ' [2017-02-07]
        ' [居宅利用者]の情報を作成して渡す

        Dim sqlReadCmd As String = ""

        Dim anyKey As String = "" ' 任意のkey

        If RequestStringByContentType("key") <> "" Then

            anyKey = GetAnyKeyString("M_利用者_個人.PK_利用者")

        End If


        ' {0} is the main table, {1} the physical binary table, {2} its alias, {3} and {4} the
        ' join columns, and {5} the whole Where condition. With the filestream table this reads "…
        ' left join T_バイナリ_FS T_バイナリ on M_利用者_個人.写真データKey = T_バイナリ.キー …".
        Const format居宅利用者 As String = "Select M_利用者_個人.*, T_バイナリ.キー, T_バイナリ.更新キー as T_バイナリ更新キー,T_バイナリ.レコード削除情報,T_バイナリ.レコード更新情報, " &
            " T_バイナリ.レコード作成情報 From {0} left join {1} {2} on {0}.{3} = {2}.{4} Where {5}"

        sqlReadCmd = String.Format(format居宅利用者, "M_利用者_個人", mBinaryTableName, "T_バイナリ", "写真データKey", "キー", "M_利用者_個人.[レコード削除情報] Is null And M_利用者_個人.有効フラグ = '1'" & anyKey)


        Return sqlReadCmd
    End Function
    ''' <summary>
    ''' T_バイナリの読込用スクリプトを作成する
    ''' </summary>
    ''' <returns></returns>
    Private Function makeSQLscriptバイナリ() As String


        ' Reads the list of binary keys from the JSON request body. An empty body adds no key
        ' filter, so every row with a non-null キー is selected. A body that decodes to an empty
        ' list throws, and FromDataToJson reports it as a read failure.
        Dim sqlReadCmd As String = ""

        sqlReadCmd = "Select データ, レコード削除情報, レコード更新情報, 更新キー, "
        sqlReadCmd &= "キー, レコード作成情報 "
        sqlReadCmd &= String.Format("from {0} ", mBinaryTableName)
        sqlReadCmd &= "Where キー is NOT null "

        Dim sr As StreamReader = New StreamReader(Request.InputStream, System.Text.Encoding.GetEncoding("utf-8"))
        Dim jsonTargetString As String = sr.ReadToEnd()  ' JSON文字列
        If jsonTargetString <> "" Then
            ' JSON文字列が渡されている

            Dim arrayRecord As New ArrayList

            arrayRecord = JSON.データデコード(jsonTargetString)

            If arrayRecord.Count > 0 Then
                ' 一件以上のデータあり
                sqlReadCmd &= " And ("
                For index As Integer = 0 To arrayRecord.Count - 1

                    ' For example, keys a and b produce " And (キー = 'a' Or キー = 'b')".
                    sqlReadCmd &= String.Format("キー = '{0}'", SqlEscape(arrayRecord(index)))

                    If index <> arrayRecord.Count - 1 Then
                        sqlReadCmd &= " Or "
                    End If
                Next

                sqlReadCmd &= ")"
            Else
                Throw New ApplicationException("バイナリデータダウンロード時、「キー」が１件も渡されていません。")
            End If

        End If

        Return sqlReadCmd
    End Function


    ''' <summary>
    ''' Counts active, non-deleted staff matching a body of the form "changeDate,staffCode" who hold
    ''' at least one of the permission flags. The value "null" in the first position matches a NULL
    ''' password-change date. A body without a comma fails on vs(1); an empty body counts all staff
    ''' rows.
    ''' </summary>
    Private Function makeSQLscriptユーザ確認() As String


        Dim sqlReadCmd As String = ""

        sqlReadCmd = "Select count(*) as CountUser From M_登録情報_職員"

        Dim sr As StreamReader = New StreamReader(Request.InputStream, System.Text.Encoding.GetEncoding("utf-8"))
        Dim jsonTargetString As String = sr.ReadToEnd()  ' JSON文字列
        If jsonTargetString <> "" Then
            ' JSON文字列が渡されている

            Dim vs() As String = Split(jsonTargetString, ",")

            If vs(0) = "null" Then
                sqlReadCmd &= " Where パスワード変更日 is null"
            Else
                sqlReadCmd &= " Where パスワード変更日 = '" & SqlEscape(vs(0)) & "'"
            End If
            sqlReadCmd &= " And 職員コード = '" & SqlEscape(vs(1)) & "'"
            sqlReadCmd &= " And 有効フラグ = '1'"

            sqlReadCmd &= " And レコード削除情報 is NULL "
            sqlReadCmd &= " And ([権限_居宅介護支援版] = '1' Or [権限_訪問介護] = '1' Or [権限_訪問入浴] = '1' Or [権限_訪問看護] = '1' Or [権限_訪問リハ] = '1' Or [権限_通所介護] = '1'"
            sqlReadCmd &= " Or [権限_通所リハ] = '1' Or [権限_福祉用具] = '1' Or [権限_夜間訪問] = '1' Or [権限_認知通所] = '1' Or [権限_小規模多] = '1' Or [権限_療養指導] = '1'"
            sqlReadCmd &= " Or [権限_認知GH] = '1' Or [権限_特定施設] = '1' Or [権限_短期生活] = '1' Or [権限_短期老健] = '1' Or [権限_保健施設] = '1'  Or [権限_福祉施設] ='1'"

            ' The 小規模特養 permission is accepted only when the database name does not count as the
            ' 居宅 edition.
            If Not Is居宅版(RequestStringByContentType("databasename")) Then
                ' [小規模特養] @20170413
                sqlReadCmd &= " Or [権限_小規模特養] ='1'"
            End If

            sqlReadCmd &= ")"
        End If

        Return sqlReadCmd
    End Function
    ''' <summary>
    ''' 自社情報：自己PK事業所（VeltaTix_自社情報）を取得する。
    ''' </summary>
    ''' <returns></returns>
    Private Function Get自社情報_自己PK事業所() As String

        ' Without "serviceno" this gives the unbracketed column for service 15. Otherwise the
        ' number goes inside brackets with any "]" doubled, for example "16" becomes
        ' [自己_PK_事業所_16].
        If RequestStringByContentType("serviceno") = "" Then
            Return String.Format("自己_PK_事業所_15")
        Else

            Return String.Format("[自己_PK_事業所_{0}]", Replace(RequestStringByContentType("serviceno"), "]", "]]"))

        End If

    End Function


    ''' <summary>
    ''' [自己_PK_事業所_65]
    ''' </summary>
    ''' <returns></returns>
    Private Function Get自社情報_自己PK事業所_予防() As String


        ' Maps 15 to the _65 column, 16 to _66 and 72 to _74. Every other value also gets _65.
        Select Case RequestStringByContentType("serviceno").ToString().Trim() ' [2015-12-09]
            Case サービス番号.通所介護
                Return String.Format("自己_PK_事業所_65")
            Case サービス番号.通所リハビリ
                Return "自己_PK_事業所_66"
            Case サービス番号.認知症通所介護
                Return "自己_PK_事業所_74"
        End Select

        Return String.Format("自己_PK_事業所_65")
    End Function

    ''' <summary>
    ''' Returns the raw "serviceno" text, or "15" when it is missing. Callers use it as a Like
    ''' prefix for 対象_サービス種類.
    ''' </summary>
    Private Function GetServiceNo() As String

        If RequestStringByContentType("serviceno") = "" Then
            Return CInt(サービス番号.通所介護).ToString
        Else

            Return RequestStringByContentType("serviceno")

        End If
    End Function
    ''' <summary>
    ''' The Integer results become strings through implicit conversion. For example, "16" gives
    ''' "66", and anything not listed, including "", gives "65".
    ''' </summary>
    Private Function GetYobouServiceNo() As String

        Select Case RequestStringByContentType("serviceno").ToString().Trim() ' [2015-12-09] trimを追加
            Case CInt(サービス番号.通所介護).ToString
                Return CInt(サービス番号.予防通所介護)
            Case CInt(サービス番号.通所リハビリ).ToString
                Return CInt(サービス番号.予防通所リハビリ)
            Case CInt(サービス番号.認知症通所介護).ToString
                Return CInt(サービス番号.予防認知症通所介護)
        End Select

        Return CInt(サービス番号.予防通所介護)

    End Function

    ''' <summary>
    ''' Selects weekly plan rows for this facility's offices, in plans marked 暫定 or 確定 for the month
    ''' of NowDate or the month before. The service type must start with the service number or its
    ''' prevention number.
    ''' </summary>
    Private Function makeSQLscript居宅プラン週間(ByVal NowDate As DateTime)

        ' AddMonths handles the year change, so a January NowDate gives December of the previous
        ' year for sYYYYMM1.
        Dim sYYYYMM As String = NowDate.Year & String.Format("{0:00}", NowDate.Month)
        Dim sYYYYMM1 As String = NowDate.AddMonths(-1).Year & String.Format("{0:00}", NowDate.AddMonths(-1).Month)
        Dim sqlReadCmd As String = String.Format("Select {0} From T_予定管理_居宅週間 left join T_予定管理_月単位情報 on T_予定管理_居宅週間.FK_プラン_メイン = T_予定管理_月単位情報.PK_プラン_メイン", fcpAspUtility.makeField居宅週間スケジュール)

        ' [レコード作成情報として一番最初に記録した(自己PK事業所）『作成・更新Fc端末番号』とする]
        ' 渡す目的は、{自己_PK_事業所_15}, {自己_PK_事業所_65}
        ' T_予定管理_居宅週間.'作成・更新Fc端末番号'が{自己_PK_事業所_15}, {自己_PK_事業所_65}であれば良い
        ' {自己_PK_事業所_15} <- [レコード削除情報]がNULLのみ
        ' {自己_PK_事業所_65} <- [レコード削除情報]がNULLのみ

        sqlReadCmd &= String.Format(" inner join M_登録情報_自社 on T_予定管理_居宅週間.FK_サービス事業所 = M_登録情報_自社.{0} Or T_予定管理_居宅週間.FK_サービス事業所 = M_登録情報_自社.{1}", Get自社情報_自己PK事業所(), Get自社情報_自己PK事業所_予防)

        ' The inner join on M_登録情報_自社 keeps only rows whose office matches either own-office
        ' column, one for the service and one for its prevention counterpart.
        sqlReadCmd &= " Where T_予定管理_月単位情報.[レコード削除情報] Is NULL"
        sqlReadCmd &= " And (T_予定管理_月単位情報.[ケアプラン_状態] = '暫定' Or T_予定管理_月単位情報.[ケアプラン_状態] = '確定')"
        sqlReadCmd &= String.Format(" And (T_予定管理_月単位情報.ケアプラン_対象年月 = '{0}' Or T_予定管理_月単位情報.ケアプラン_対象年月 = '{1}') And T_予定管理_居宅週間.[レコード削除情報] Is NULL", sYYYYMM, sYYYYMM1)
        ' For example, serviceno 15 produces Like '15%' Or Like '65%'.
        sqlReadCmd &= String.Format(" And (T_予定管理_居宅週間.対象_サービス種類 Like '{0}%' Or T_予定管理_居宅週間.対象_サービス種類 Like '{1}%')", SqlEscape(GetServiceNo()), GetYobouServiceNo())


        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Selects monthly schedule rows that lie wholly inside the window: they start at or after
    ''' FromDate and end by the last second of NowDate. Only this facility's offices count, plans in
    ''' the 試算 state are left out, and neither the schedule row nor its plan may be marked deleted.
    ''' </summary>
    Private Function makeSQLscript居宅予定(NowDate As DateTime, FromDate As DateTime) As String

        ' [2017-02-14]

        Dim sqlReadCmd As String = String.Format("Select {0} From T_予定管理_居宅月間  left join T_予定管理_月単位情報 on T_予定管理_居宅月間.FK_プラン_メイン = T_予定管理_月単位情報.PK_プラン_メイン ", fcpAspUtility.makeField居宅月間スケジュール)

        ' [レコード作成情報として一番最初に記録した(自己PK事業所）『作成・更新Fc端末番号』とする]
        ' 渡す目的は、{自己_PK_事業所_15}, {自己_PK_事業所_65}
        ' T_予定管理_居宅月間.'作成・更新Fc端末番号'が{自己_PK_事業所_15}, {自己_PK_事業所_65}であれば良い
        ' {自己_PK_事業所_15} <- [レコード削除情報]がNULLのみ
        ' {自己_PK_事業所_65} <- [レコード削除情報]がNULLのみ

        sqlReadCmd &= String.Format("inner join M_登録情報_自社 on T_予定管理_居宅月間.FK_サービス事業所 = M_登録情報_自社.{0} Or T_予定管理_居宅月間.FK_サービス事業所 = M_登録情報_自社.{1}", Get自社情報_自己PK事業所(), Get自社情報_自己PK事業所_予防)

        ' [2017-02-07]
        ' 変更：予定管理_月単位情報の対象年月の要素は削除した

        sqlReadCmd &=
            String.Format(
                " Where '{0}' <= T_予定管理_居宅月間.サービス開始日時 And T_予定管理_居宅月間.サービス終了日時 <= '{1}' And (T_予定管理_居宅月間.対象_サービス種類 Like '{2}%' Or T_予定管理_居宅月間.対象_サービス種類 Like '{3}%')",
                FromDate, DateToその日まで(NowDate), SqlEscape(GetServiceNo()), GetYobouServiceNo()
            )

        ' [2017-02-07]
        ' {居宅月間スケジュール]には、レコード作成日とレコード更新日は存在しない。
        ' そのためstart_dateで判定
        ' {start_date} <= [サービス開始日時] <= NowDate

        ' 試算の場合は、ほかの月の居宅月間スケジュールを表示する。暫定・確定のプランがあって次月の予定を試算でたてた場合
        ' 後入れの居宅月間スケジュールも表示するため、[ケアプラン状態]が試算以外のプランがある場合を優先して選択する

        sqlReadCmd &= " And T_予定管理_月単位情報.ケアプラン_状態 <> '試算' And T_予定管理_居宅月間.レコード削除情報 Is Null  And T_予定管理_月単位情報.レコード削除情報 Is Null"


        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Selects monthly result rows with the same office join, the same wholly-inside date window
    ''' and the same service-type prefixes as the schedule query, but without any plan-state
    ''' condition.
    ''' </summary>
    Private Function makeSQLscript実績管理_居宅_月間(NowDate As DateTime, FromDate As DateTime) As String

        ' [2017-02-14]

        Dim sqlReadCmd As String =
                String.Format("Select {0} From T_実績管理_居宅_月間  left join T_実績管理_月単位情報 on T_実績管理_居宅_月間.FK_実績_メイン = T_実績管理_月単位情報.PK_実績_メイン ", fcpAspUtility.makeField居宅月間実績())

        ' [レコード作成情報として一番最初に記録した(自己PK事業所）『作成・更新Fc端末番号』とする]
        ' 渡す目的は、{自己_PK_事業所_15}, {自己_PK_事業所_65}
        ' T_実績管理_居宅_月間.'作成・更新Fc端末番号'が{自己_PK_事業所_15}, {自己_PK_事業所_65}であれば良い
        ' {自己_PK_事業所_15} <- [レコード削除情報]がNULLのみ
        ' {自己_PK_事業所_65} <- [レコード削除情報]がNULLのみ

        sqlReadCmd &=
            String.Format(
                "inner join M_登録情報_自社 on T_実績管理_居宅_月間.FK_サービス事業所 = M_登録情報_自社.{0} Or T_実績管理_居宅_月間.FK_サービス事業所 = M_登録情報_自社.{1}",
                Get自社情報_自己PK事業所(), Get自社情報_自己PK事業所_予防)
        sqlReadCmd &=
            String.Format(
                " Where '{0}' <= T_実績管理_居宅_月間.サービス開始日時 And T_実績管理_居宅_月間.サービス終了日時 <= '{1}' And (T_実績管理_居宅_月間.対象_サービス種類 Like '{2}%' Or T_実績管理_居宅_月間.対象_サービス種類 Like '{3}%')",
                FromDate, DateToその日まで(NowDate), SqlEscape(GetServiceNo()), GetYobouServiceNo())
        ' Keeps only rows whose own record and parent monthly record are both not marked deleted.
        sqlReadCmd &= String.Format(" And T_実績管理_居宅_月間.レコード削除情報 Is Null And T_実績管理_月単位情報.レコード削除情報 Is Null")

        ' [2017-02-07]
        ' {居宅月間スケジュール]には、レコード作成日とレコード更新日は存在しない。
        ' そのためstart_dateで判定
        ' {start_date} <= [サービス開始日時] <= NowDate


        Return sqlReadCmd

    End Function

    ''' <summary>
    ''' Shorthand for checking the "key" parameter. The overload below checks another parameter
    ''' name, such as "fk_exercise".
    ''' </summary>
    Private Function HasKeyString() As Boolean
        Return HasKeyStringExtracted("key")
    End Function

    Private Function HasKeyString(query As String) As Boolean
        Return HasKeyStringExtracted(query)
    End Function

    ''' <summary>
    ''' When the parameter is missing, this writes an OK message and returns False. The calling
    ''' builder then returns "", so FromDataToJson stops without running any query, and the client
    ''' receives only that message.
    ''' </summary>
    Private Function HasKeyStringExtracted(query As String) As Boolean

        ' [2017-02-07]
        ' 渡すべきキーがない場合は処理中止する
        If RequestStringByContentType(query) = "" Then
            LogWriter.writeDebuggingLog("keyが渡されていません。")
            Response.Write("OK:keyが渡されていません。")

            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Needs the "key" list of user PKs. It reads progress notes between DateAddFrom and DateAddTo
    ''' on 年月日, newest date and time first, each with its photo binary row.
    ''' </summary>
    Private Function makeSQLscript経過記録(DateAddTo As DateTime, DateAddFrom As DateTime) As String


        ' 経過記録;
        ' T_サービス計画_介護支援経過01_基本　T_サービス計画_介護支援経過02_詳細
        ' あらかじめキーが必要

        Dim sqlReadCmd As String = ""
        Dim physicalName As String = ""

        If Not HasKeyString() Then
            Return sqlReadCmd
        End If

        ' 「居宅」なら
        ' 「[日常業務]経過記録（第1表）」
        If Is居宅版(RequestStringByContentType("databasename")) Then
            ' The 居宅 edition keeps these notes in T_サービス計画_介護支援経過, while other editions use
            ' T_経過記録. Both have the columns the query uses.
            physicalName = "T_サービス計画_介護支援経過"
        Else
            ' [2017-02-07]
            physicalName = "T_経過記録"
        End If

        sqlReadCmd = String.Format("Select {0}.*", physicalName) ' *だけで良い。写真バイナリキーで参照する

        sqlReadCmd &= ",T_バイナリ.キー,T_バイナリ.更新キー as T_バイナリ更新キー" ' [2015-07-09]
        sqlReadCmd &= ",T_バイナリ.レコード削除情報, T_バイナリ.レコード更新情報,  T_バイナリ.レコード作成情報" ' [2015-07-09]

        sqlReadCmd &= (String.Format(" From {0}", physicalName))
        sqlReadCmd &= (String.Format(" left join " & mBinaryTableName & " T_バイナリ on {0}.写真バイナリキー = T_バイナリ.キー", physicalName))
        sqlReadCmd &= (String.Format(" Where {0}.[レコード削除情報] Is null And ", physicalName))

        ' [2017-02-07]
        ' [日付]を使う(日付フィールド)
        ' DateAddTo 　が一番　近いはず

        sqlReadCmd &= String.Format("{0}.年月日 <= '{1}'  And {0}.年月日 >= '{2}'", physicalName, DateAddTo, DateAddFrom)

        ' Adds " And (table.FK_利用者 = 'k1' Or …)" for each key. HasKeyString above guarantees at
        ' least one.
        sqlReadCmd &= GetAnyKeyString(String.Format("{0}.FK_利用者", physicalName))

        ' [2017-02-07]
        ' 報告画面に存在する「（[第１表]経過記録)　一覧**.xlsx」の条件を基に並べる
        sqlReadCmd &= String.Format(" Order by 年月日 desc, 時刻 desc")


        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Requires "key". It returns non-deleted meal rows whose 対象年月日 lies within the window, newest
    ''' first.
    ''' </summary>
    Private Function makeSQLscript食事摂取記録(DateAddTo As DateTime, DateAddFrom As DateTime) As String


        Dim sqlReadCmd As String = ""

        If Not HasKeyString() Then
            Return sqlReadCmd
        End If

        sqlReadCmd = "Select * From T_日常業務_食事摂取記録"
        ' ※削除日の判断
        sqlReadCmd &= " Where T_日常業務_食事摂取記録.[レコード削除情報] Is null And "

        sqlReadCmd &= String.Format("T_日常業務_食事摂取記録.対象年月日 <= '{0}'  And T_日常業務_食事摂取記録.対象年月日 >= '{1}'", DateAddTo, DateAddFrom)

        sqlReadCmd &= GetAnyKeyString("T_日常業務_食事摂取記録.FK_利用者")

        sqlReadCmd &= " Order by 対象年月日 desc"

        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Requires "key" and applies the same window to 記録日時 of the vital-sign table, newest first.
    ''' </summary>
    Private Function makeSQLscriptバイタル記録(DateAddTo As DateTime, DateAddFrom As DateTime) As String


        Dim sqlReadCmd As String = ""

        If Not HasKeyString() Then
            Return sqlReadCmd
        End If

        sqlReadCmd = "Select * From T_日常業務_バイタル"

        ' ※削除日の判断
        sqlReadCmd &= " Where T_日常業務_バイタル.[レコード削除情報] Is null And "

        sqlReadCmd &= String.Format("T_日常業務_バイタル.記録日時 <= '{0}'  And T_日常業務_バイタル.記録日時 >= '{1}'", DateAddTo, DateAddFrom)

        sqlReadCmd &= GetAnyKeyString("T_日常業務_バイタル.FK_利用者")

        sqlReadCmd &= " Order by 記録日時 desc"

        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Requires "key" and applies the same window to 記録日時 of the excretion table, newest first.
    ''' </summary>
    Private Function makeSQLscript排泄記録(DateAddTo As DateTime, DateAddFrom As DateTime) As String


        Dim sqlReadCmd As String = ""

        If Not HasKeyString() Then
            Return sqlReadCmd
        End If

        sqlReadCmd = "Select * From T_日常業務_排泄記録"
        sqlReadCmd &= " Where T_日常業務_排泄記録.[レコード削除情報] Is null And "

        sqlReadCmd &= String.Format("T_日常業務_排泄記録.記録日時 <= '{0}'  And T_日常業務_排泄記録.記録日時 >= '{1}'", DateAddTo, DateAddFrom)

        sqlReadCmd &= GetAnyKeyString("T_日常業務_排泄記録.FK_利用者")

        sqlReadCmd &= " Order by 記録日時 desc"

        Return sqlReadCmd
    End Function


    ''' <summary>
    ''' [日常業務]入浴記録のSQL文を作成する
    ''' </summary>
    ''' <param name="DateAddTo"></param>
    ''' <param name="DateAddFrom"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' [2017-02-07]
    ''' </remarks>
    Private Function makeSQLscript入浴記録(DateAddTo As DateTime, DateAddFrom As DateTime) As String


        ' Requires "key" and applies the same window to 対象年月日 of the bath table, newest first.
        Dim sqlReadCmd As String = ""

        If Not HasKeyString() Then
            Return sqlReadCmd
        End If

        sqlReadCmd = "Select * From T_日常業務_入浴記録"
        sqlReadCmd &= " Where T_日常業務_入浴記録.[レコード削除情報] Is null And "

        sqlReadCmd &= String.Format("T_日常業務_入浴記録.対象年月日 <= '{0}'  And T_日常業務_入浴記録.対象年月日 >= '{1}'", DateAddTo, DateAddFrom)

        sqlReadCmd &= GetAnyKeyString("T_日常業務_入浴記録.FK_利用者")

        sqlReadCmd &= " Order by 対象年月日 desc"

        Return sqlReadCmd
    End Function


    ''' <summary>
    ''' ヒストリー用スクリプト.
    ''' </summary>
    ''' <returns></returns>
    Private Function makeSQLscriptヒストリー() As String

        Dim sqlReadCmd As String = ""

        sqlReadCmd = "Select * From M_履歴 Where [レコード削除情報] Is null"


        Return sqlReadCmd
    End Function

    Private Function makeSQLscript初期値情報() As String


        Return "Select * From M_初期値情報 Where [レコード削除情報] Is null"
    End Function

    ''' <summary>
    ''' Adds the key filter unconditionally. A missing "key" splits into one empty element, so the
    ''' filter becomes FK_利用者 = '' rather than no filter.
    ''' </summary>
    Private Function makeSQLscript外出外泊情報()


        ' [2017-02-07]


        Dim sqlReadCmd As String = ""
        sqlReadCmd = "Select * From T_日常業務_外出外泊 Where [レコード削除情報] Is null"

        sqlReadCmd &= GetAnyKeyString("FK_利用者")

        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Returns every non-deleted meal slip row joined to its master row by 約束食事箋番号. Columns from
    ''' both tables come back and are split apart later by GetJsonDictionary.
    ''' </summary>
    Private Function makeSQLscript食事管理情報()

        ' [2017-02-07]
        ' 食事箋とは別。
        '[マスター] の[M_約束食事箋]約束食事箋を紐付ける

        ' [外からは食事管理情報という名で渡している]
        ' @T_予定管理_食事箋_連絡票
        ' @M_約束食事箋

        ' 全てのレコードを取得して、それをFormにわたす意味でも　レコード削除情報の条件　だけで良い
        Return "Select T_予定管理_食事箋_連絡票.*, M_約束食事箋.* From T_予定管理_食事箋_連絡票 Left join M_約束食事箋 on T_予定管理_食事箋_連絡票.約束食事箋番号 = M_約束食事箋.約束食事箋番号 Where T_予定管理_食事箋_連絡票.[レコード削除情報] Is null"
    End Function

    ''' <summary>
    ''' Like the outing query, the key filter is always added, so without "key" only rows with an
    ''' empty FK_利用者 match.
    ''' </summary>
    Private Function makeSQLscript注意事項() As String

        ' [2017-02-07]

        Dim sqlReadCmd As String = ""

        sqlReadCmd = "Select * From T_利用者情報_注意事項 Where [レコード削除情報] Is null"

        sqlReadCmd &= GetAnyKeyString("FK_利用者")


        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Returns only groups not marked deleted and with 有効フラグ '1'.
    ''' </summary>
    Private Function makeSQLscript簡易メールグループ() As String

        ' [2017-02-13]
        ' T_日常業務_簡易メールグループメール送信先

        Return "Select * From T_日常業務_簡易メールグループ Where [レコード削除情報] Is null And [有効フラグ] = '1'"

    End Function

    ''' <summary>
    ''' 機能訓練メニュー: [マスター] 機能訓練_訓練内容
    ''' </summary>
    ''' <returns></returns>
    Private Function makeSQLscript機能訓練_訓練内容() As String
        Return String.Format("Select * From {0} Where [レコード削除情報] Is null", M_登録情報_機能訓練_訓練内容)
    End Function


    ''' <summary>
    ''' [機能訓練計画書01基本]
    ''' </summary>
    ''' <returns></returns>
    Private Function makeSQLscript機能訓練計画_基本() As String

        ' [日常業務]　機能訓練計画

        Dim strLists As String = ""

        ' Requires "key". It returns non-deleted plan header rows for those users, newest 作成日
        ' first.
        If Not HasKeyString() Then
            Return strLists
        End If

        strLists = String.Format("Select * From {0} Where {0}.[レコード削除情報] Is null", T_サービス計画_提供_機能訓練計画書01_基本)

        Dim strFoundString As String = GetAnyKeyString("FK_利用者")
        strLists &= strFoundString

        strLists &= " Order by 作成日 desc"


        Return strLists
    End Function

    ''' <summary>
    ''' Detail rows are looked up by the comma-separated plan header keys in "fk_exercise", matched
    ''' against FK_計画基準, rather than by user.
    ''' </summary>
    Private Function makeSQLscript機能訓練計画_詳細() As String

        ' [2017-02-07]
        ' [機能訓練]　計画書02（詳細） 複数渡される可能性があるため複数指定の場合の処理を入れること


        ' 計画書の詳細
        ' 基本01に必ず関連づく。関連する

        Dim strLists As String = ""

        If Not HasKeyString("fk_exercise") Then
            Return strLists

        End If

        strLists = String.Format("Select * From {0} Where {0}.[レコード削除情報] Is null ", T_サービス計画_提供_機能訓練計画書02_詳細)

        strLists &= makeRequestKeyWhereString("fk_exercise", "FK_計画基準")

        Return strLists
    End Function

    ''' <summary>
    ''' Requires "key". It returns non-deleted training record headers whose 記録日時 lies within the
    ''' window, newest first.
    ''' </summary>
    Private Function makeSQLscript機能訓練記録_基本(DateAddTo As DateTime, DateAddFrom As DateTime) As String

        ' [2017-02-07]
        ' T_日常業務_機能訓練記録01_基本
        ' 並び順:'並び順は[記録日時]desc　（終わった順）

        Dim strLists As String = ""

        If Not HasKeyString() Then
            Return strLists
        End If

        strLists = String.Format("Select * From {0} Where {0}.[レコード削除情報] Is null And {0}.記録日時 <= '{1}'  And {0}.記録日時 >= '{2}' ", T_日常業務_機能訓練記録01_基本, DateAddTo, DateAddFrom)

        strLists &= GetAnyKeyString("FK_利用者")

        strLists &= " Order by 記録日時 desc"


        Return strLists
    End Function

    Private Function makeSQLscript機能訓練記録_詳細() As String

        ' [2017-02-07]
        ' [機能訓練]　機能訓練記録（第2表）　一覧 

        Dim strLists As String = ""

        If Not HasKeyString("fk_exercise") Then
            Return strLists
        End If
        ' The detail rows are selected by the header keys in "fk_exercise", matched against
        ' FK_機能訓練記録.
        strLists = String.Format("Select * From {0} Where {0}.[レコード削除情報] Is null", T_日常業務_機能訓練記録02_詳細)

        ' [外部キー] [機能訓練記録]
        strLists &= makeRequestKeyWhereString("fk_exercise", "FK_機能訓練記録")


        Return strLists
    End Function

    ''' <summary>
    ''' Uses the same overlap test as the resident query: a confirmed reservation is returned when
    ''' it starts by DateAddTo and ends on or after DateAddFrom. It takes no key filter and is
    ''' ordered by room code.
    ''' </summary>
    Private Function makeSQLscript入居期間管理_部屋予約情報(DateAddTo As DateTime, DateAddFrom As DateTime) As String
        Dim sqlReadCmd = ""

        sqlReadCmd = String.Format("Select * from {0} ", TBL_入居期間管理_部屋予約情報)
        ' 指定した期間の範囲を含む予定
        ' 指定した期間が予定の範囲内に含まれる予定

        sqlReadCmd &= String.Format("Where 開始日 <= '{0}' And '{1}' <= 終了日", DateAddTo, DateAddFrom)
        sqlReadCmd &= " And 予約確定フラグ = 1"

        sqlReadCmd &= " And レコード削除情報 Is null"

        sqlReadCmd &= " Order by FK_部屋コード"
        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Works out the date window from the request, then chooses a builder by "case". Several "…add"
    ''' cases share the builder of their base case. An unknown case writes NG and returns "", and
    ''' FromDataToJson treats "" as nothing to run.
    ''' </summary>
    Private Function makeSQLscript() As String

        ' Formから渡された引数（nowdate, todate, fromdate, case）からSQL文を作成する

        Dim todate As DateTime = Nothing
        Dim fromdate As DateTime = Nothing

        ' dateforkey
        If RequestStringByContentType("nowdate") <> "" Then
            ' With "nowdate", todate becomes the end of that day and fromdate the start of the day
            ' GetDateDays picks. For example, nowdate D with days "1w" gives D 23:59:59 and D
            ' minus 7 at 00:00:00.
            If RequestStringByContentType("nowdate") <> "" Then
                todate = CDate(CDate(RequestStringByContentType("nowdate")).Date & " 23:59:59")
            End If

            ' [2017-02-07]
            ' 指定日から「days」分さかのぼった日の0時から
            fromdate = CDate(GetDateDays(todate).Date & " 00:00:00")

        Else

            ' [2017-02-07]
            ' 作成日　FromDateプロパティとToDateプロパティの情報から(T_日常業務_食事摂取記録)

            If RequestStringByContentType("todate") <> "" Then
                ' Without "nowdate", "todate" and "fromdate" are read independently. One that is
                ' not sent keeps its initial value, DateTime.MinValue.
                todate = CDate(CDate(RequestStringByContentType("todate")).Date & " 23:59:59")
            End If

            If RequestStringByContentType("fromdate") <> "" Then
                fromdate = CDate(CDate(RequestStringByContentType("fromdate")).Date & " 00:00:00")
            End If

        End If


        Dim sqlReadCmd As String = ""
        ' The match on "case" is exact and case-sensitive after trimming.
        Select Case RequestStringByContentType("case").ToString().Trim() ' [2015-12-09] trimを追加
            Case "login"
                sqlReadCmd = makeSQLscriptログインユーザー()
            Case "room"
                sqlReadCmd = makeSQLscript部屋情報()
            Case "tenant"
                sqlReadCmd = makeSQLscript入所者情報(todate, fromdate)
            Case "kyotakuplansyukan"
                sqlReadCmd = makeSQLscript居宅プラン週間(todate)
            Case "kyotakuyotei"
                sqlReadCmd = makeSQLscript居宅予定(todate, fromdate)
            Case "kyotakuriyosya"
                sqlReadCmd = makeSQLscript居宅利用者()
            Case "report", "reportadd"
                ' 経過記録
                sqlReadCmd = makeSQLscript経過記録(todate, fromdate)
            Case "meal", "mealadd"
                sqlReadCmd = makeSQLscript食事摂取記録(todate, fromdate)
            Case "bital", "bitaladd"
                ' [2015-02-19]
                sqlReadCmd = makeSQLscriptバイタル記録(todate, fromdate)
            Case "excretion", "excretionadd"
                sqlReadCmd = makeSQLscript排泄記録(todate, fromdate)
            Case "bath", "bathadd"
                sqlReadCmd = makeSQLscript入浴記録(todate, fromdate)
            Case "history"
                sqlReadCmd = makeSQLscriptヒストリー()
            Case "constants"
                sqlReadCmd = makeSQLscript初期値情報()
            Case "tyuuijikou"
                ' 注意事項
                sqlReadCmd = makeSQLscript注意事項()
            Case "overnight"
                ' [2015-05-13]
                sqlReadCmd = makeSQLscript外出外泊情報()
            Case "syokujikanri"
                sqlReadCmd = makeSQLscript食事管理情報()
            Case "group"
                sqlReadCmd = makeSQLscript簡易メールグループ()
            Case "binary"
                sqlReadCmd = makeSQLscriptバイナリ()
            Case "validate"
                sqlReadCmd = makeSQLscriptユーザ確認()
            Case "residenceterm"
                ' 入居期間
                sqlReadCmd = makeSQLscript入居期間管理_部屋予約情報(todate, fromdate) ' [2015-07-06]

            Case "kyotakujissekigekkan"
                ' 居宅サービス実績（月間）
                sqlReadCmd = makeSQLscript実績管理_居宅_月間(todate, fromdate) ' [2016-08-09]

            Case "kaishisyuryo", "attendadd"
                sqlReadCmd = makeSQLscript日常業務_サービス開始終了記録(todate, fromdate)
            Case "otayori", "letteradd"
                sqlReadCmd = makeSQLscript日常業務_おたより帳(todate, fromdate)

            Case "exercise_master"
                ' 機能訓練　マスター
                sqlReadCmd = makeSQLscript機能訓練_訓練内容()
            Case "exercise_plan_base"
                ' 機能訓練計画 基本
                sqlReadCmd = makeSQLscript機能訓練計画_基本()
            Case "exercise_plan_detail"
                ' 機能訓練計画 詳細　＊必ず計画 基本 に依存
                sqlReadCmd = makeSQLscript機能訓練計画_詳細()
            Case "exercise_report_base"
                ' 機能訓練記録
                sqlReadCmd = makeSQLscript機能訓練記録_基本(todate, fromdate)
            Case "exercise_report_detail"
                ' 機能訓練　記録　詳細　＊必ず記録基本に依存
                sqlReadCmd = makeSQLscript機能訓練記録_詳細()
            ' Only this branch writes a message here. Builders that return "" for a missing key
            ' have already written their own message.
            Case Else
                Response.Write(String.Format("NG:「case」が渡されていないかパラメータがありません。【{0}】", RequestStringByContentType("case")))
        End Select

        Return sqlReadCmd
    End Function

    ''' <summary>
    ''' Turns one result row into a dictionary for tableName, keyed by each column's base column
    ''' name, so select aliases such as "T_バイナリ更新キー" come back as 更新キー. DBNull values are left out.
    ''' The first column from a table not yet in addedTableName becomes one nested dictionary, built
    ''' by recursion with that table added to the list.
    ''' </summary>
    Private Function GetJsonDictionary(recordsDt As DataTable, tableNameDt As Data.DataTable, tableName As String, addedTableName As String, rowIndex As Integer) As Dictionary(Of String, Object)

        ' [2017-02-07]

        Dim returnDic As New Dictionary(Of String, Object)

        Dim baseTableName As String

        Dim addTableName As New StringBuilder(addedTableName)
        Dim addFieldName As String = ""

        Dim iCountField As Integer = 0
        Dim existTable As Boolean = False


        ' Schema row i describes result column i, which is why both tables are indexed by the same
        ' iCountField.
        For iCountField = 0 To recordsDt.Columns.Count - 1

            Dim o As Object = recordsDt.Rows(rowIndex)(iCountField)

            ' Binary values are turned into text by BinarySerializer.BytesToFcString so they can
            ' go into JSON.
            If TypeOf o Is Byte() Then
                o = BinarySerializer.BytesToFcString(CType(o, Byte()))
            End If


            If RequestStringByContentType("case") <> "validate" Then
                ' The "validate" count has no base table, so every column is assigned to M_登録情報_職員
                ' and no nesting happens.
                baseTableName = CStr(tableNameDt.Rows(iCountField)("BaseTableName"))
            Else
                baseTableName = "M_登録情報_職員"
            End If

            ' Adding the same base column name twice for one table would make Add throw. InStr is
            ' a substring test, so a table whose name is part of one already listed is treated as
            ' already added.
            If tableName = baseTableName AndAlso Not IsDBNull(o) Then
                ' 現在のテーブルであれば追加。Dic追加
                returnDic.Add(tableNameDt.Rows(iCountField)("BaseColumnName").ToString, o)
            ElseIf InStr(addTableName.ToString, baseTableName) = 0 AndAlso existTable = False Then
                ' テーブル一致しないので、まだ追加されていないテーブルを
                ' サブクエリーテーブルとして追加する。

                addTableName.Append(",")
                addTableName.Append(baseTableName)

                ' [2015-06-30]
                addFieldName = baseTableName

                ' テーブル追加済み設定
                existTable = True
            End If

        Next

        ' For example, in the resident query the reservation level nests M_利用者_個人, which nests
        ' M_登録情報_部屋, which in turn nests the binary table. Each level adds at most one further
        ' table.
        If existTable Then
            Dim tableName_TrimFsSuffix As String = SqlAccessProvider.TrimTableNameFsSuffix(addFieldName)

            ' 追加テーブルが含まれている
            ' [2015-06-30]
            returnDic.Add(tableName_TrimFsSuffix, GetJsonDictionary(recordsDt, tableNameDt, addFieldName, addTableName.ToString, rowIndex))

        End If

        Return returnDic
    End Function

    ''' <summary>
    ''' Runs the SELECT from makeSQLscript and writes {"ROOT": {tableName: [row dictionaries]}} as
    ''' JSON. It writes an OK message when there are no rows, and NG with the SQL text on failure.
    ''' </summary>
    Private Sub FromDataToJson()

        LogWriter.writeDebuggingLog("--- FromDataToJson開始 ---" & SQLServer_DatabaseName & "---" & Request.UserHostAddress & "：" & Request.UserAgent)

        ' クエリー作成と実行

        Dim sqlCmd As String = ""

        Dim con As New SqlConnection

        Try

            sqlCmd = makeSQLscript()
            ' An empty statement means the builder already wrote its reason, or the case was
            ' unknown, so no connection is opened.
            If sqlCmd = "" Then
                LogWriter.writeDebuggingLog("読込：SQL文がセットされていない" & sqlCmd)
                Return
            End If

            con = fcpAspUtility.SQLcon(SQLServer_DatabaseName)

            LogWriter.writeDebuggingLog("読込：SQL From実行直前:" & sqlCmd)

            Dim sqlAda As New SqlCommand(sqlCmd, con)

            ' 返ってきたデータをDataTableに移し替える
            Dim records As New DataTable

            Dim tableNameDt As New Data.DataTable

            Dim objrd As SqlDataReader

            ' KeyInfo makes the schema table carry BaseTableName and BaseColumnName, which
            ' GetJsonDictionary needs to group columns by table.
            objrd = sqlAda.ExecuteReader(CommandBehavior.KeyInfo)

            Dim tableName As String
            If objrd.HasRows() = True Then

                ' [2017-02-07]
                ' データは一件でもある
                tableNameDt = objrd.GetSchemaTable()

                records.Load(objrd)

                ' table name of query
                If RequestStringByContentType("case") <> "validate" Then
                    ' The table of the first result column names the top level of the JSON and is
                    ' where the nesting starts.
                    tableName = CStr(tableNameDt.Rows(0)("BaseTableName"))
                Else
                    tableName = "M_登録情報_職員"
                End If

                Dim recordsDictionary As New Dictionary(Of String, Object)

                Dim recordsRows As New ArrayList()


                Dim rowsDictionary As New Dictionary(Of String, Object)

                For rowIndex As Integer = 0 To records.Rows.Count - 1
                    recordsRows.Add(GetJsonDictionary(records, tableNameDt, tableName, tableName, rowIndex))
                Next

                recordsDictionary.Add(SqlAccessProvider.TrimTableNameFsSuffix(tableName), recordsRows)
                ' The row list sits under the table name as returned by TrimTableNameFsSuffix, and
                ' the whole result sits under "ROOT".
                rowsDictionary.Add("ROOT", recordsDictionary)

                Dim jsonString As String = ""

                jsonString = JSON.データエンコード(rowsDictionary)

                LogWriter.writeDebuggingLog("読込：成功")

                ' Reads "debug" straight from the form collection. Any non-empty value swaps the
                ' JSON for a key/value listing.
                If Request.Form("debug") = "" Then
                    Response.Write(jsonString)
                Else
                    writeDebugResponse(recordsRows)
                End If

                objrd.Close()
                records.Clear()

                ' [2017-02-07]
                ' 追記箇所の解放。
                tableNameDt.Clear()
                recordsRows.Clear()
                recordsDictionary.Clear()
                rowsDictionary.Clear()

                If jsonString <> "" Then
                    jsonString = ""
                End If
            Else
                ' An empty result is reported with an OK message, not as an error.
                Response.Write("OK:データは1件もありませんでした。")
                LogWriter.writeDebuggingLog("読込：データは1件もありませんでした。" & sqlCmd)
            End If

            If con.State <> ConnectionState.Closed Then
                con.Close()
            End If
            con.Dispose()

        Catch e As Exception

            '2015-06-12　変更　コネクション処理 str
            If con.State <> ConnectionState.Closed Then
                con.Close()
            End If
            con.Dispose()
            '2015-06-12　変更　コネクション処理 end

            Dim str As New StringBuilder()

            ' The message goes through GetErrorMessage and is followed by the SQL text, so the
            ' client sees the exact statement that failed.
            str.Append("NG：SQLsever読込に失敗：")
            str.Append(GetErrorMessage(e.Message))
            str.Append(vbCrLf)
            str.Append("SQL：" & sqlCmd)

            Response.Write(str.ToString())
            LogWriter.writeErrorLog(str.ToString(), e)

            ' [2017-02-07]
            ' catchされた例外だが一度スルーする
        End Try
    End Sub

    ''' <summary>
    ''' Writes each top-level key and value of every row followed by &lt;br&gt;. A nested table
    ''' dictionary appears only through its ToString.
    ''' </summary>
    Private Sub writeDebugResponse(recordsArray As ArrayList)

        Dim s As New StringBuilder

        For Each record In recordsArray
            For Each item As KeyValuePair(Of String, Object) In record

                s.Append(item.Key)
                s.Append("：")
                s.Append(item.Value)
                s.Append("<br>")
            Next
        Next

        Response.Write(s.ToString())
    End Sub

    ''' <summary>
    ''' A login failure naming the requested database is replaced by a short prompt to check the
    ''' database name. Every other message passes through unchanged.
    ''' </summary>
    Function GetErrorMessage(ByVal msg As String) As String

        Dim e As String = msg
        If InStr(msg, "このログインで要求されたデータベース") <> 0 Then
            e = vbTab & "データベースの名称を" & vbTab & "確認してください。"

        End If

        Return e

    End Function

    ''' <summary>
    ''' Accepts only "text/json" requests. The body must decode to a table whose "TBL" entry maps a
    ''' table name to an array of records, and every record is written on one connection and
    ''' transaction. The Update routines commit and close that connection themselves, and a failure
    ''' rolls it back.
    ''' </summary>
    Private Sub FromJsonToData()

        ' リクエストヘッダーの内容がJSONかどうか調べる。

        LogWriter.writeDebuggingLog("--- FromJsonToData開始 ---" + _
            SQLServer_DatabaseName + _
                Request.UserHostAddress + "：" + _
                Request.UserAgent)

        If Request.ContentType = "text/json" Then
            Dim cn As New SqlClient.SqlConnection()
            Dim sqlUpdate As New SqlClient.SqlCommand()
            Dim Tran As SqlClient.SqlTransaction = Nothing

            Try
                Dim enc As System.Text.Encoding
                Dim sr As System.IO.StreamReader

                enc = System.Text.Encoding.GetEncoding("utf-8")
                sr = New System.IO.StreamReader(Request.InputStream, enc)

                ' The body is read as UTF-8, regardless of any charset the request declares.
                Dim strFromJson As String = sr.ReadToEnd()

                If strFromJson <> "" Then

                    ' json取得
                    Dim updateRecord As New Hashtable()
                    updateRecord = JSON.データデコード(strFromJson)

                    LogWriter.writeDebuggingLog(String.Format("JSON取得：{0}", strFromJson))


                    Dim TBL As New Hashtable()
                    TBL = updateRecord("TBL")
                    ' Only the first key of TBL is used, so one request writes one table.
                    Dim recordsArray As ArrayList = TBL(TBL.Keys(0))


                    cn = fcpAspUtility.SQLcon(SQLServer_DatabaseName)

                    ' The transaction and the connection are attached to sqlUpdate, and every
                    ' statement that follows reuses that command.
                    Tran = cn.BeginTransaction()
                    sqlUpdate.Connection = cn
                    sqlUpdate.Transaction = Tran
                    Dim StrTableName As String = TBL.Keys(0).ToString.Trim ' [2015-12-09] trimを追加

                    If StrTableName = "" Then

                        ' [2017-02-07]
                        ' テーブル名が存在しない場合

                        Dim s As String = "NG:TBL名が指定されていない"

                        Response.Write(s)
                        LogWriter.writeDebuggingLog(s)
                        Return
                    End If


                    ' [Update処理]
                    Select Case StrTableName
                        Case "M_履歴"
                            ' [2017-02-07]
                            ' 履歴
                            Updateヒストリ情報(cn, Tran, sqlUpdate, StrTableName, recordsArray)

                        Case "T_日常業務_食事摂取記録", "T_日常業務_入浴記録"
                            ' [2017-02-07]
                            ' [日常業務]　食事摂取記録、入浴記録
                            new更新キー = System.Guid.NewGuid().ToString()
                            ' A fresh GUID is stored before dispatch. If every record only updates
                            ' an existing row, this GUID is what the client receives.
                            Update食事摂取And入浴記録(cn, Tran, sqlUpdate, StrTableName, recordsArray)

                        Case T_日常業務_機能訓練記録01_基本, T_日常業務_機能訓練記録02_詳細
                            ' [2017-02-07]
                            ' [日常業務]　機能訓練記録01(基本),002（詳細）
                            Update機能訓練記録Table(cn, Tran, sqlUpdate, StrTableName, recordsArray)

                        ' The client always names "T_バイナリ", and the write goes to whichever
                        ' physical binary table mBinaryTableName holds.
                        Case "T_バイナリ"
                            ' [2017-02-07]
                            ' バイナリの更新
                            new更新キー = System.Guid.NewGuid().ToString()
                            UpdateTable(cn, Tran, sqlUpdate, mBinaryTableName, recordsArray)

                        ' Any other table goes through the generic UpdateTable, which takes the
                        ' column list from the database.
                        Case Else
                            new更新キー = System.Guid.NewGuid().ToString()
                            UpdateTable(cn, Tran, sqlUpdate, StrTableName, recordsArray)
                    End Select

                Else

                    Response.Write("NG：JSONの内容がありません。")
                    Return
                End If


                ' Reached only when the Update routine did not throw. By then the routine has
                ' already committed.
                Dim str As String = "OK" & vbTab & new更新キー
                Response.Write(str)
                LogWriter.writeDebuggingLog(str)

            Catch ex As Exception

                ' [2017-02-07]
                sqlUpdate.Dispose()
                ' Tran stays Nothing if the failure came before BeginTransaction, for example
                ' while decoding the JSON.
                If Tran IsNot Nothing Then
                    Tran.Rollback()
                End If
                cn.Close()

                Dim str As New StringBuilder()
                str.Append("NG：SQLsever更新に失敗：")
                str.Append(ex.Message)
                str.Append(vbCrLf)
                str.Append("SQL：" & updateSql)

                Response.Write(str.ToString())
                LogWriter.writeErrorLog(str.ToString())
            End Try

        Else
            Dim s As String = "NG：POSTされたデータのヘッダーがJSON形式ではありません。"
            Response.Write(s)
            LogWriter.writeErrorLog(s)
        End If

        LogWriter.writeDebuggingLog("--- FromJSONToData終了 ---")
    End Sub

    ''' <summary>
    ''' Line feeds become vertical tabs before storage. A carriage return is kept, so "a" CR LF "b"
    ''' is stored as "a" CR VT "b".
    ''' </summary>
    Private Function Replace改行コード(StrValue As String) As String
        If InStr(StrValue, vbLf) > 0 Then

            ' [2017-02-07]
            ' 改行コード[vbLf]を[Vertical Tab]に置き換えてデータベースに入れる
            StrValue = StrValue.Replace(vbLf, vbVerticalTab)
        End If

        Return StrValue
    End Function

    ''' <summary>
    ''' [2015-08-06] 履歴情報（M_履歴）を登録する。
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <param name="Tran"></param>
    ''' <param name="sqlUpdate"></param>
    ''' <param name="StrTableName"></param>
    ''' <param name="records"></param>
    ''' <remarks></remarks>
    Private Sub Updateヒストリ情報(cn As SqlClient.SqlConnection, Tran As SqlClient.SqlTransaction, _
     sqlUpdate As SqlClient.SqlCommand, StrTableName As String,
     records As ArrayList)


        ' Uses only the 値, 項目名 and 更新ユーザー情報 fields of each record and ignores the rest. A value is
        ' inserted only if no non-deleted row already holds it for the same item name, so repeated
        ' values are never stored twice.
        Dim upn As Object '登録済みの件数

        For Each record As Hashtable In records

            ' [2017-02-07]
            ' 履歴　1件（一行）の読み込み
            Dim itemValue As String = "" ' [値]
            Dim itemName As String = "" ' 項目名
            Dim itemUsed As String = ""

            For i = 0 To record.Count - 1

                ' Fields a record lacks stay "", and an empty 値 causes that record to be skipped
                ' below.
                Select Case record.Keys(i).ToString().Trim() ' [2015-12-09]「trim」を追加
                    Case "値"
                        itemValue = record.Values(i)
                    Case "項目名"
                        itemName = record.Values(i)
                    Case "更新ユーザー情報"
                        itemUsed = record.Values(i)
                End Select

            Next



            ' [2015-05-11]
            ' 更新キーを用いるのではなく、[値]でレコード　1件を検索
            sqlUpdate.CommandText = String.Format("Select count(*) from {0} Where ([値] = '{1}' COLLATE Japanese_CS_AS_KS_WS) And ([項目名] = '{2}') And [レコード削除情報] Is NULL", StrTableName, SqlEscape(itemValue), SqlEscape(itemName))
            LogWriter.writeDebuggingLog("登録：SQL Select count実行直前:" & sqlUpdate.CommandText)

            updateSql = sqlUpdate.CommandText
            upn = sqlUpdate.ExecuteScalar()

            LogWriter.writeDebuggingLog(String.Format("登録：SQL Select count実行直後:結果'{0}'件", upn))


            ' The count uses a case-, kana- and width-sensitive collation, so values that differ
            ' only in width or kana type are stored as separate rows.
            If itemValue <> "(null)" And itemValue <> "" And upn = 0 Then

                ' 該当する【値】がない場合は登録する
                sqlUpdate.CommandText = "Select Max([登録Seq番号]) as [MaxKey] From M_履歴"
                LogWriter.writeDebuggingLog("検索：SQL Select Max  実行直前:" & sqlUpdate.CommandText)

                Dim sdr As SqlClient.SqlDataReader = sqlUpdate.ExecuteReader()

                sdr.Read()
                ' The next sequence number is one above the current maximum. An empty table gives
                ' 1, and a maximum of 41 gives 42.
                Dim MaxKey As Integer = If(IsDBNull(sdr("MaxKey")), 0, CInt(sdr("MaxKey"))) + 1

                sdr.Close()

                LogWriter.writeDebuggingLog(String.Format("検索：SQL Select Max  実行直後:結果'{0}'", MaxKey))

                If sdr.IsClosed Then

                    sqlUpdate.CommandText = "Insert Into M_履歴 (レコード更新情報, 更新キー, 項目名, 登録Seq番号, 値, 更新ユーザー情報, レコード作成情報)"

                    sqlUpdate.CommandText &= String.Format(" values ('{0}','{1}', '{2}' ,'{3}','{4}', '{5}','{6}')", fcpAspUtility.convertレコード更新_作成情報日付(Now), Guid.NewGuid.ToString, SqlEscape(itemName), MaxKey, SqlEscape(itemValue), SqlEscape(itemUsed), fcpAspUtility.convertレコード更新_作成情報日付(Now))

                    LogWriter.writeDebuggingLog(String.Format("登録：SQL Insert Into 実行直前:{0}", sqlUpdate.CommandText))
                    updateSql = sqlUpdate.CommandText
                    Dim insertedCount As Integer = sqlUpdate.ExecuteNonQuery()

                    LogWriter.writeDebuggingLog(String.Format("登録：SQL Insert Into 実行直後:{0}件のデータを更登録しました。", insertedCount))

                End If

            Else
                ' この場合はすでに登録済みなので更新はしない。
                LogWriter.writeDebuggingLog(String.Format("登録：更新しない"))

            End If

        Next

        ' Commits everything written in this request and closes the connection, so nothing can run
        ' on it afterwards.
        sqlUpdate.Dispose()
        Tran.Commit()

        cn.Close()
    End Sub

    ''' <summary>
    ''' 食事摂取And入浴記録の更新と登録をおこなう。
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <param name="Tran"></param>
    ''' <param name="sqlUpdate"></param>
    ''' <param name="StrTableName"></param>
    ''' <param name="records"></param>
    ''' <remarks></remarks>
    Private Sub Update食事摂取And入浴記録(cn As SqlClient.SqlConnection, Tran As SqlClient.SqlTransaction, _
        sqlUpdate As SqlClient.SqlCommand, StrTableName As String, _
        records As ArrayList)

        ' [2017-02-07]
        Dim upn As Integer
        ' 登録の何件目

        Dim dt As DataTable = getColumnsInTable(StrTableName, sqlUpdate)


        ' For each record, it first tries an UPDATE and inserts when no row is affected. Keys that
        ' are not columns of the table are skipped. "その他水分摂取" records are matched only by 更新キー, so
        ' they are always inserted when no key is sent. Other records are matched by 更新キー when
        ' present, or else by user, date and meal class or time slot.
        For Each record As Hashtable In records

            ' [2017-02-07]
            ' 1件（一行）の読み込み

            Dim FK_利用者 As String = ""
            Dim date_answer As String = "" ' [2015-12-26]
            Dim foodClass_answer As String = ""
            Dim 更新キー As String = "" ' [2015-12-26]

            sqlUpdate.CommandText = ""

            For i = 0 To record.Count - 1

                Dim changeKey As String = record.Keys(i).ToString().Trim() ' [2015-12-09]「trim」を追加

                ' dt holds the table's column names read from sys.columns, so unknown JSON keys
                ' never reach the SQL text.
                If existColumnName(dt, changeKey) = False Then
                    Continue For
                End If

                Select Case changeKey
                    Case "FK_利用者"
                        FK_利用者 = record.Values(i)
                    Case "対象年月日"
                        date_answer = record.Values(i)
                    ' Both column names feed one variable: the meal table uses 食事摂取_区分 and the
                    ' bath table uses 時間帯 as the third part of the natural key.
                    Case "食事摂取_区分", "時間帯"
                        foodClass_answer = record.Values(i)
                    Case "更新キー"
                        更新キー = record.Values(i)
                End Select

                ' [2015-05-11]

                Dim answerValue As String = Replace改行コード(CStr(record(changeKey)))

                ' "" and "(null)" both become SQL NULL. Every other value is quoted, with its line
                ' feeds already turned into vertical tabs.
                If answerValue = "" Or answerValue = "(null)" Then
                    sqlUpdate.CommandText &= String.Format("{0} = NULL", changeKey)
                Else
                    sqlUpdate.CommandText &= String.Format("{0} = '{1}'", changeKey, SqlEscape(answerValue))
                End If
                sqlUpdate.CommandText &= ", "

            Next


            ' The comma left after the last column is absorbed by the レコード更新情報 assignment appended
            ' next.
            sqlUpdate.CommandText = String.Format("UPDATE {0} set ", StrTableName) & sqlUpdate.CommandText
            sqlUpdate.CommandText &= String.Format("レコード更新情報 = '{0}'", fcpAspUtility.convertレコード更新_作成情報日付(Now))


            ' [2015-06-25]
            ' キーによって処理が変わる
            Dim wherecommand As String = "" ' [2015-06-24]


            ' A water-intake record without a key sets upn to 0 without running any UPDATE, so it
            ' goes straight to the insert below.
            If foodClass_answer = "その他水分摂取" Then ' [2015-12-04]

                If "" = 更新キー Then
                    upn = 0
                Else

                    wherecommand = String.Format("([更新キー] = '{0}')", SqlEscape(更新キー))

                    sqlUpdate.CommandText &= String.Format(" Where {0} And [レコード削除情報] Is NULL", wherecommand)
                    LogWriter.writeDebuggingLog(String.Format("更新：SQL Update 実行直前:{0}", sqlUpdate.CommandText))

                    updateSql = sqlUpdate.CommandText
                    upn = sqlUpdate.ExecuteNonQuery()
                End If


            Else
                ' 更新キーがカンマ区切りで[複数渡されない]という前提であれば
                ' そのまま　更新キーで探して、あれば　更新　なければ登録とする
                If "" = 更新キー Then

                    ' 更新キーも渡されていないなら
                    Select Case StrTableName
                        ' Without 更新キー, an existing row is found by user, date and class. For
                        ' example, a second lunch entry for the same user and day updates the
                        ' first one instead of adding a row.
                        Case "T_日常業務_食事摂取記録"
                            ' Where条件　一致
                            wherecommand = String.Format("([FK_利用者] = '{0}') And ([対象年月日] = '{1}') And ([食事摂取_区分] = '{2}')", SqlEscape(FK_利用者), SqlEscape(date_answer), SqlEscape(foodClass_answer))
                        Case "T_日常業務_入浴記録"
                            wherecommand = String.Format("([FK_利用者] = '{0}') And ([対象年月日] = '{1}') And ([時間帯] = '{2}')", SqlEscape(FK_利用者), SqlEscape(date_answer), SqlEscape(foodClass_answer))
                    End Select

                Else
                    ' 更新キーが渡されているならば
                    wherecommand = String.Format("([更新キー] = '{0}')", SqlEscape(更新キー))
                End If

                sqlUpdate.CommandText &= String.Format(" Where {0} And [レコード削除情報] Is NULL", wherecommand)
                LogWriter.writeDebuggingLog(String.Format("更新：SQL Update 実行直前:{0}", sqlUpdate.CommandText))

                updateSql = sqlUpdate.CommandText
                upn = sqlUpdate.ExecuteNonQuery()
            End If

            ' No affected row, whether the row is missing or the key is unknown, leads to an
            ' insert with a fresh GUID as 更新キー.
            If upn = 0 Then
                '（Update対象なし）Insertする

                sqlUpdate.CommandText = ""
                Dim invaluekey As String = ""
                Dim invalue As String = ""


                For keyIndex = 0 To record.Count - 1

                    Dim incomingKey As String = CStr(record.Keys(keyIndex))
                    Dim incomingValue As String = Replace改行コード(CStr(record(incomingKey)))

                    If existColumnName(dt, incomingKey) = False Then
                        Continue For
                    End If


                    ' The client's 更新キー and empty or "(null)" values are left out, so those
                    ' columns take their database defaults.
                    If incomingKey <> "更新キー" And incomingValue <> "(null)" And incomingValue <> "" Then

                        invaluekey = invaluekey & incomingKey & ","
                        invalue = invalue & "'" & SqlEscape(incomingValue) & "',"

                    End If


                Next

                invaluekey = invaluekey & "レコード作成情報,レコード更新情報"
                invalue = invalue & String.Format("'{0}','{1}'", fcpAspUtility.convertレコード更新_作成情報日付(Now), fcpAspUtility.convertレコード更新_作成情報日付(Now))
                new更新キー = System.Guid.NewGuid().ToString()

                ' The generated GUID replaces new更新キー, so the response names the last row
                ' inserted.
                sqlUpdate.CommandText = String.Format("Insert Into {0} (更新キー, {1} ) values ('{2}', {3} )", StrTableName, invaluekey, new更新キー, invalue)

                LogWriter.writeDebuggingLog(String.Format("登録：SQL Insert Into 実行直前:{0}", sqlUpdate.CommandText))
                updateSql = sqlUpdate.CommandText
                Dim insertedCount As Integer = sqlUpdate.ExecuteNonQuery()
                LogWriter.writeDebuggingLog(String.Format("登録：SQL Insert Into 実行直後:{0}件のデータを登録しました。", insertedCount))

            Else

                LogWriter.writeDebuggingLog(String.Format("更新：SQL Update 実行直後:{0}件のデータを更新しました。", upn))

            End If
        Next

        sqlUpdate.Dispose()
        Tran.Commit()

        cn.Close()
    End Sub

    ''' <summary>
    ''' 更新処理をおこなう
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <param name="Tran"></param>
    ''' <param name="sqlUpdate"></param>
    ''' <param name="StrTableName"></param>
    ''' <param name="records"></param>
    ''' <remarks></remarks>
    Private Sub UpdateTable(ByVal cn As SqlClient.SqlConnection,
                            ByVal Tran As SqlClient.SqlTransaction,
                            ByVal sqlUpdate As SqlClient.SqlCommand,
                            ByVal StrTableName As String,
                            ByVal records As ArrayList)

        ' [2017-02-07]
        Dim upn As Integer '登録の何件目

        ' Reads the table's column names and types once. Each record then updates by 更新キー when one
        ' is sent, and inserts otherwise. Unlike the meal path, an UPDATE that matches no row does
        ' not fall back to an insert.
        Dim columnsTable As DataTable = getColumnsInTable(StrTableName, sqlUpdate)

        For Each record As Hashtable In records

            ' [2017-02-07]
            ' 登録　1件（１レコード）として更新処理を書く。

            Dim whereCommand As String = ""
            Dim FK_利用者 As String = ""
            Dim ユーザー As String = ""

            sqlUpdate.CommandText = ""
            ' Parameters are cleared for each record because varbinary columns add named
            ' parameters, and a name left over from the previous record would clash.
            sqlUpdate.Parameters.Clear()

            For i = 0 To record.Count - 1

                Dim changeKey As String = CStr(record.Keys(i))

                Dim keyValue As Object = record(changeKey)

                ' JSON keys that are not columns of the table are skipped. An unknown table name
                ' therefore yields no columns at all.
                Dim columnInfoRow As DataRow = GetColumnInfoRow(columnsTable, changeKey)
                ' [2017-02-07]
                ' 該当するキーが存在しなければ
                If columnInfoRow Is Nothing Then
                    Continue For
                End If

                ' 改行　変換
                If InStr(CStr(keyValue), vbLf) > 0 Then

                    ' [2017-02-07]
                    ' 改行コード[vbLf]を[Vertical Tab]に置き換える
                    keyValue = keyValue.Replace(vbLf, ControlChars.VerticalTab)
                End If

                ' The key is lower-cased before matching, so keys sent in upper case still find
                ' rows whose 更新キー is stored in lower case.
                If changeKey = "更新キー" Then
                    ' where以降

                    whereCommand = String.Format("更新キー='{0}'", SqlEscape(LCase(keyValue)))

                Else
                    ' Binary columns are sent as @column parameters typed as Binary, converted by
                    ' BinarySerializer.FcStringToBytes. All other columns are written as quoted
                    ' literals, or NULL for "" and "(null)".
                    If columnInfoRow("typename") = "varbinary" Then
                        Dim byteValue As Byte() = BinarySerializer.FcStringToBytes(DirectCast(keyValue, String))
                        Dim parameter As String = "@" + changeKey
                        sqlUpdate.CommandText &= String.Format("{0} = {1}", changeKey, parameter)
                        sqlUpdate.Parameters.Add(parameter, SqlDbType.Binary).Value = byteValue
                    ElseIf keyValue = "" Or keyValue = "(null)" Then
                        sqlUpdate.CommandText &= String.Format("{0} = NULL", changeKey)
                    Else
                        sqlUpdate.CommandText &= String.Format("{0} = '{1}'", changeKey, SqlEscape(keyValue))
                    End If

                    sqlUpdate.CommandText &= ", "
                End If

                ' A Hashtable returns Nothing for a missing key, so these are Nothing when a
                ' record lacks the fields. They are used only by the progress-note follow-up
                ' below.
                FK_利用者 = record("FK_利用者")
                ユーザー = record("更新ユーザー情報")

            Next

            sqlUpdate.CommandText = String.Format("UPDATE {0} set ", QuoteSqlIdentifier(StrTableName)) & sqlUpdate.CommandText
            sqlUpdate.CommandText &= String.Format("レコード更新情報 = '{0}'", fcpAspUtility.convertレコード更新_作成情報日付(Now))

            ' No 更新キー means a new row: the UPDATE text built above is discarded and an INSERT is
            ' built from the same record.
            If whereCommand = "" Then
                'Insert into
                sqlUpdate.CommandText = ""
                sqlUpdate.Parameters.Clear()
                Dim invaluekey As String = ""
                Dim invalue As String = ""


                For keyIndex = 0 To record.Count - 1

                    Dim incomingKey As String = CStr(record.Keys(keyIndex))
                    Dim incomingValue As Object = record(incomingKey)
                    Dim columnInfoRow As DataRow

                    If InStr(CStr(incomingValue), vbLf) > 0 Then

                        ' [2017-02-07]
                        ' 改行コード[vbLf]を[Vertical Tab]に置き換える
                        incomingValue = incomingValue.Replace(vbLf, ControlChars.VerticalTab)
                    End If


                    columnInfoRow = GetColumnInfoRow(columnsTable, incomingKey)
                    If columnInfoRow Is Nothing Then
                        Continue For
                    End If

                    ' On insert, "(null)" is treated like "", so such columns are left out, except
                    ' varbinary columns, which are always included.
                    If incomingValue = "(null)" Then incomingValue = ""

                    ' A binary column is always added as a parameter, even when its value is
                    ' empty.
                    If columnInfoRow("typename") = "varbinary" Then
                        Dim byteValue As Byte() = BinarySerializer.FcStringToBytes(DirectCast(incomingValue, String))
                        Dim parameter As String = "@" + incomingKey
                        invaluekey &= incomingKey & ","
                        invalue &= parameter & ","
                        sqlUpdate.Parameters.Add(parameter, SqlDbType.Binary).Value = byteValue
                    ElseIf incomingKey <> "更新キー" And incomingValue <> "" Then
                        invaluekey = invaluekey & incomingKey & ","
                        invalue &= "'" & SqlEscape(incomingValue) & "',"
                    End If

                Next

                invaluekey = invaluekey & "レコード作成情報,レコード更新情報"
                invalue = invalue & String.Format("'{0}','{1}'", fcpAspUtility.convertレコード更新_作成情報日付(Now), fcpAspUtility.convertレコード更新_作成情報日付(Now))
                new更新キー = System.Guid.NewGuid().ToString()

                ' The table name is bracketed, and 更新キー takes a fresh GUID, which also becomes the
                ' key sent back to the client.
                sqlUpdate.CommandText = String.Format("Insert Into {0} (更新キー, {1} ) values ('{2}', {3} )", QuoteSqlIdentifier(StrTableName),
                                                      invaluekey, new更新キー, invalue)

                LogWriter.writeDebuggingLog("登録：SQL Insert Into 実行直前:" + sqlUpdate.CommandText)
                updateSql = sqlUpdate.CommandText
                upn = sqlUpdate.ExecuteNonQuery()
                LogWriter.writeDebuggingLog(String.Format("登録：SQL Insert Into 実行直後:{0}件のデータを登録しました。", upn))

            Else
                'Update

                sqlUpdate.CommandText &= String.Format(" Where {0}", whereCommand)
                LogWriter.writeDebuggingLog("更新：SQL Update 実行直前:" + sqlUpdate.CommandText)
                updateSql = sqlUpdate.CommandText
                upn = sqlUpdate.ExecuteNonQuery()
                LogWriter.writeDebuggingLog(String.Format("更新：SQL Update 実行直後:{0}件のデータを更新しました。", upn))
            End If

            ' After each written progress note, the user's note count and latest date are
            ' refreshed within the same transaction.
            If StrTableName = "T_経過記録" OrElse StrTableName = "T_サービス計画_介護支援経過" Then
                ' [2017-02-07]
                ' 経過記録
                UpdateVeltaTix経過記録リスト表示(sqlUpdate, StrTableName, FK_利用者, ユーザー)
            End If

        Next
        sqlUpdate.Dispose()
        Tran.Commit()

        cn.Close()
    End Sub

    ''' <summary>
    ''' VeltaTix - M_利用者_個人のrecordに、経過記録の件数と最終更新日を記録する
    ''' </summary>
    Private Sub UpdateVeltaTix経過記録リスト表示(ByVal sqlUpdate As SqlClient.SqlCommand,
                                   ByVal StrTableName As String,
                                   ByVal FK_Key As String, ByVal UpdateUser As String)

        ' [2017-02-07]
        Dim count As Integer = GetCount(sqlUpdate, StrTableName, FK_Key)

        ' GetCount and GetLastUpdateTime read from the note table; the results are written to the
        ' user's M_利用者_個人 row, and K_管理情報 is then stamped. All four steps reuse the transaction's
        ' command.
        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 count:{0}", count))
        Dim lastupdatetime As DateTime = GetLastUpdateTime(sqlUpdate, StrTableName, FK_Key)
        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 lastupdatetime:{0}", lastupdatetime))
        sqlUpdate利用者_個人_経過記録_最新件数And最新作成日(sqlUpdate, StrTableName, FK_Key, UpdateUser, count, lastupdatetime)
        sqlUpdateVeltaTix管理情報テーブル(sqlUpdate)

    End Sub
    ''' <summary>
    ''' FCで削除されていないレコードの件数をカウントする
    ''' </summary>
    ''' <param name="sqlUpdate "></param>
    ''' <param name="StrTableName "></param>
    ''' <param name="FK_Key "></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCount(ByRef sqlUpdate As SqlClient.SqlCommand, ByVal StrTableName As String, ByVal FK_Key As String) As Integer


        ' Counts the user's non-deleted notes.
        sqlUpdate.CommandText = String.Format("Select count(*) From {0}", StrTableName)
        sqlUpdate.CommandText &= String.Format(" Where レコード削除情報 Is Null And FK_利用者 = '{0}'", SqlEscape(FK_Key))

        ' For the 居宅 table, only notes whose サービス名称 is 提供 are counted.
        If StrTableName = "T_サービス計画_介護支援経過" Then
            ' [2017-02-07]
            ' 「提供」の経過のみ数える
            sqlUpdate.CommandText &= " And [サービス名称] = '提供'"
        End If

        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 VeltaTixのリスト更新SQL 回数：{0}", sqlUpdate.CommandText))
        updateSql = sqlUpdate.CommandText
        Return CInt(sqlUpdate.ExecuteScalar())

    End Function

    ''' <summary>
    ''' FCで削除されていないレコードの最新作成日を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLastUpdateTime(ByRef sqlUpdate As SqlClient.SqlCommand, ByVal StrTableName As String, ByVal FK_Key As String) As DateTime

        ' [2017-02-07]
        sqlUpdate.CommandText = String.Format("Select Max([年月日]) as [lastupdatetime] From {0} ", StrTableName)
        ' The latest 年月日 is taken over all of the user's non-deleted notes, without the 提供 filter
        ' that GetCount applies.
        sqlUpdate.CommandText &= String.Format("Where レコード削除情報 Is Null And FK_利用者 = '{0}'", SqlEscape(FK_Key))

        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 VeltaTixのリスト更新SQL 最新作成日：{0}", sqlUpdate.CommandText))
        updateSql = sqlUpdate.CommandText
        ' No record left (the last one was deleted) gives Nothing, which is stored as NULL.
        Dim lastupdatetime As Object = sqlUpdate.ExecuteScalar()
        Return If(IsDBNull(lastupdatetime), Nothing, CDate(lastupdatetime))

    End Function

    ''' <summary>
    ''' FCのバックアップDB内のM_利用者_個人テーブルを更新する
    ''' </summary>
    ''' <param name="sqlUpdate "></param>
    ''' <param name="StrTableName "></param>
    ''' <param name="FK_Key "></param>
    ''' <remarks></remarks>
    Private Sub sqlUpdate利用者_個人_経過記録_最新件数And最新作成日(ByVal sqlUpdate As SqlClient.SqlCommand, ByVal StrTableName As String, ByVal FK_Key As String,
                                                   ByVal UpdateUser As String, ByVal count As Integer, ByVal lastupdatetime As DateTime)

        ' Only the two note tables get column assignments here. For T_経過記録 the count and date go
        ' to the サービス計画書 columns, and for the 居宅 table to the 提供 columns.
        sqlUpdate.CommandText = String.Format("UPDATE M_利用者_個人 set ", StrTableName)
        ' DateTime.MinValue, which GetLastUpdateTime returns when no notes remain, is written as
        ' SQL NULL. Any other date is quoted in its default text form.
        Dim lastupdate As String = If(lastupdatetime = Nothing, "NULL", String.Format("'{0}'", lastupdatetime))

        If StrTableName = "T_経過記録" Then
            sqlUpdate.CommandText &= String.Format("サービス計画書_支援経過_最終更新日 = {0} ", lastupdate)
            sqlUpdate.CommandText &= " , "
            sqlUpdate.CommandText &= String.Format("サービス計画書_支援経過_回数 = '{0}' ", count)
        ElseIf StrTableName = "T_サービス計画_介護支援経過" Then
            sqlUpdate.CommandText &= String.Format("提供_支援経過_最終更新日 = {0} ", lastupdate)
            sqlUpdate.CommandText &= " , "
            sqlUpdate.CommandText &= String.Format("提供_支援経過_回数 = '{0}' ", count)
        End If

        sqlUpdate.CommandText &= String.Format(",更新ユーザー情報 = '{0}'", SqlEscape(UpdateUser))

        ' The en-US culture with an explicit pattern gives a fixed yyyy-MM-dd HH:mm:ss timestamp
        ' whatever the server's culture is.
        Dim dtFormat As New Globalization.CultureInfo("en-US")

        sqlUpdate.CommandText &= String.Format(",レコード更新情報 = '{0}'", Now.ToString("yyyy-MM-dd HH:mm:ss", dtFormat))
        sqlUpdate.CommandText &= String.Format(" Where PK_利用者 = '{0}'", SqlEscape(FK_Key))

        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 VeltaTixのリスト更新 M_利用者_個人：{0}", sqlUpdate.CommandText))
        updateSql = sqlUpdate.CommandText
        Dim updatedCount As Integer = sqlUpdate.ExecuteNonQuery()
        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 VeltaTixのリスト更新 M_利用者_個人　件数：{0}", updatedCount))

    End Sub
    ''' <summary>
    ''' FCから基本テーブルの更新日に最新の更新日（現在時刻)を設定する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub sqlUpdateVeltaTix管理情報テーブル(ByVal sqlUpdate As SqlClient.SqlCommand)
        ' Stamps 利用者_基本_更新日 on every row of K_管理情報, since the statement has no Where clause. The
        ' value used is the current time minus one second.
        Dim dtFormat As New Globalization.CultureInfo("en-US")

        '経過記録が更新された日より前のレコードを更新する必要がある為、更新時刻を1秒戻す
        Dim oldNow As Date = DateAdd(DateInterval.Second, -1, Now)
        Dim oldNowTime As String = oldNow.ToString("yyyy-MM-dd HH:mm:ss", dtFormat)

        sqlUpdate.CommandText = String.Format("UPDATE K_管理情報 set 利用者_基本_更新日 = '{0}'", oldNow)
        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 VeltaTixのリスト更新 管理情報テーブル：{0}", sqlUpdate.CommandText))

        updateSql = sqlUpdate.CommandText
        Dim updatedCount As Integer = sqlUpdate.ExecuteNonQuery()
        LogWriter.writeDebuggingLog(String.Format("更新：経過記録 VeltaTixのリスト更新 管理情報テーブル　件数：{0}", updatedCount))

    End Sub

    ''' <summary>
    ''' 文字列（16進数）から、byte配列に変換する。16進数変換
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Public Function ToByteArrayFrom16進数文字列(ByVal s As String) As Byte()

        ' [2017-02-07]
        Dim returnValue() As Byte = {}

        ' Splits hex pairs separated by "-". For example "0A-FF-" becomes "0A", "FF" once the
        ' trailing empty element is dropped.
        Dim list() As String = Split(s, "-")

        'Arrayの情報によっては最後に"-"が入っている場合があり空白を削除する
        If 1 < list.Length Then
            ' Only one trailing empty element is removed, and only when there are at least two
            ' parts.
            If "" = list(list.Length - 1) Then
                ReDim Preserve list(0 To list.Length - 1 - 1)
            End If
        End If
        ' The array is sized to the part count. Any empty part left in the middle stays as byte 0.
        ReDim returnValue(0 To list.Length - 1)
        For i As Integer = 0 To list.Length - 1
            If "" = list(i) Then
                Continue For
            End If
            returnValue(i) = ToByte(list(i), True)
        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' 文字列をByteに変換する。
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToByte(ByVal s As String, Optional ByVal is16進数 As Boolean = False) As Byte
        ' The digit list has no "0", so InStr gives 1 to 15 for "1" to "F" and 0 for "0" or any
        ' other character. For example, "0A" gives 0*16+10 = 10 and "FF" gives 15*16+15 = 255.
        If is16進数 Then
            Dim list As String = "123456789ABCDEF"
            ' Strings of any other length fall through to the decimal path below. CByte throws an
            ' overflow for results above 255.
            If 1 = Len(s) Then
                Return CByte(InStr(list, UCase(Mid(s, 1, 1))))
            ElseIf 2 = Len(s) Then
                Return CByte(InStr(list, UCase(Mid(s, 1, 1))) * 16 + InStr(list, UCase(Mid(s, 2, 1))))
            End If
        End If
        Return CByte(ToInt(s, False))
    End Function

    ''' <summary>
    ''' 文字列をIntegerに変換する。
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' 小数点があるときは小数点以下を切り捨てる。
    ''' </remarks>
    Public Function ToInt(ByVal s As String, Optional ByVal isマイナス記号_許可 As Boolean = False) As Integer
        ' Nothing gives 0.
        If s Is Nothing Then Return 0

        ' Keeps only the part before the point, padded and cut to its last 9 characters. For
        ' example, "1234.56" becomes "000001234", so the result is 1234.
        If InStr(s, ".") > 0 Then
            s = Right("000000000" & Mid(s, 1, InStr(s, ".") - 1), 9)
            Return Val(s) 'Val()関数によってキャストしている
        End If

        Dim v As Integer = 1
        If isマイナス記号_許可 Then
            If "-" = Mid(s, 1, 1) Then
                v = -1
                s = Mid(s, 2)
            End If
        End If

        ' A numeric string keeps only its last 9 digits, so "1234567890" becomes 234567890. Other
        ' text keeps its first 9 characters, and Val reads the leading number, so "12abc" gives
        ' 12.
        If Is数値(s) Then
            s = Right("000000000" & s, 9)
        Else
            s = Mid(s, 1, 9)
        End If


        Return Val(s) * v 'Val()関数によってキャストしている
    End Function


    ''' <summary>
    ''' 数値の文字列かどうかを返す。
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns>
    ''' 半角数字のみだとTrue
    ''' マイナス記号あり
    ''' 空白だとFalse
    ''' 小数点はダメ
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Is数値(ByVal s As String, Optional ByVal is空白許可 As Boolean = True, Optional ByVal isマイナス許可 As Boolean = True) As Boolean
        ' Surrounding spaces are trimmed first when allowed. A string that is empty after that
        ' returns False.
        If is空白許可 Then
            s = Trim(s)
        End If
        If "" = s Then Return False

        Dim i As Integer

        For i = 1 To Len(s)
            ' A minus sign is accepted only in the first position. Every other character must be
            ' between 0 and 9, so " -5 " is True and "1.5" is False.
            If 1 = i AndAlso isマイナス許可 Then
                If "-" = Mid(s, i, 1) Then
                    Continue For
                End If
            End If
            If "0" <= Mid(s, i, 1) AndAlso Mid(s, i, 1) <= "9" Then
                Continue For
            End If
            Return False
        Next

        Return True
    End Function

    Private Function GetAnyKeyString(FieldString As String) As String

        ' パラメータとして渡されたキー
        ' 複数のkey
        Dim keys() As String
        ' "key" is split on commas with no trimming, so "a, b" looks for " b" with a leading
        ' space.
        keys = Split(RequestStringByContentType("key"), ",")
        Return GetWhereCodeString(FieldString, keys)

    End Function

    Private Function makeRequestKeyWhereString(query As String, FieldString As String) As String

        Dim keys() As String
        ' Same as GetAnyKeyString, but reads a named request parameter instead of "key".
        keys = Split(RequestStringByContentType(query), ",")
        Return GetWhereCodeString(FieldString, keys)

    End Function

    ''' <summary>
    ''' 抽出する
    ''' </summary>
    ''' <param name="FieldString"></param>
    ''' <param name="codes"></param>
    ''' <returns></returns>
    Private Function GetWhereCodeString(FieldString As String, codes() As String) As String

        ' Produces " And (F = 'k1' Or F = 'k2')". A single empty code gives " And (F = '')".
        Dim strWhere As String = ""

        strWhere &= " And ("

        For iCount As Integer = 0 To codes.Length - 1
            strWhere &= String.Format("{0} = '{1}'", FieldString, SqlEscape(codes(iCount)))

            If iCount <> codes.Length - 1 Then
                strWhere &= " Or "
            End If
        Next

        strWhere &= ")"

        Return strWhere
    End Function
    ''' <summary>
    ''' Returns the primary-key column of the header or detail training-record table, and "" for any
    ''' other table.
    ''' </summary>
    Private Function get_機能訓練記録_pk_field(table As String) As String

        ' [2017-02-07]

        If table = T_日常業務_機能訓練記録01_基本 Then
            Return PK_日常業務_機能訓練記録01_基本

        ElseIf table = T_日常業務_機能訓練記録02_詳細 Then
            Return PK_日常業務_機能訓練記録02_詳細
        End If

        Return ""
    End Function


    ''' <summary>
    ''' Assigns new primary keys by numbering on from the table's current maximum. Records that
    ''' contain the PK column update that row, and records without it are inserted with the next
    ''' number and a fresh GUID. All JSON keys are used as column names as they are, without a check
    ''' against the table schema.
    ''' </summary>
    Private Sub Update機能訓練記録Table(cn As SqlClient.SqlConnection, Tran As SqlClient.SqlTransaction, sqlUpdate As SqlClient.SqlCommand, StrTableName As String, records As ArrayList)

        ' [2017-02-07]
        ' PKの最大値を取得する
        sqlUpdate.CommandText = String.Format("Select Max([{0}]) From [{1}]", get_機能訓練記録_pk_field(StrTableName), StrTableName)
        LogWriter.writeDebuggingLog(String.Format("更新：機能訓練記録の最大値：{0}", sqlUpdate.CommandText))
        updateSql = sqlUpdate.CommandText

        ' first select @maxkey + 1
        If IsDBNull(sqlUpdate.ExecuteScalar()) Then
            ' An empty table starts at 1. Otherwise the maximum is read again and incremented, so
            ' a maximum of 57 gives 58.
            new更新キー = 1
        Else
            new更新キー = sqlUpdate.ExecuteScalar() + 1
        End If
        Dim isInserted As Boolean = False

        For Each record As Hashtable In records

            sqlUpdate.CommandText = String.Format("UPDATE {0} set ", StrTableName)
            Dim whereCommand As String = ""
            Dim UpdateUser As String = ""
            Dim 利用者 As String = ""
            Dim pkField As String = "" ' PK

            For i = 0 To record.Count - 1

                Dim changeKey As String = record.Keys(i)

                Dim newvalue As Object = record(changeKey)


                If InStr(CStr(newvalue), vbLf) > 0 Then

                    ' [2017-02-07]
                    ' 改行コード[vbLf]を[Vertical Tab]に置き換える
                    newvalue = newvalue.Replace(vbLf, ControlChars.VerticalTab)
                End If

                ' Either table's PK name is accepted. The PK also stays in the SET list, where it
                ' is assigned its own value.
                If changeKey = PK_日常業務_機能訓練記録01_基本 OrElse changeKey = PK_日常業務_機能訓練記録02_詳細 Then
                    ' PKが渡されていれば更新
                    pkField = changeKey
                    whereCommand = String.Format("{0} = '{1}'", pkField, SqlEscape(newvalue))
                End If

                ' "" and "(null)" become NULL. Column names are bracketed here, unlike in the
                ' other update paths.
                If newvalue = "" Or newvalue = "(null)" Then
                    sqlUpdate.CommandText &= String.Format("{0} = NULL", QuoteSqlIdentifier(changeKey))
                Else
                    sqlUpdate.CommandText &= String.Format("{0} = '{1}'", QuoteSqlIdentifier(changeKey), SqlEscape(newvalue))
                End If

                sqlUpdate.CommandText &= ", "

                利用者 = record("FK_利用者")

                UpdateUser = record("更新ユーザー情報")
            Next

            sqlUpdate.CommandText &= String.Format("レコード更新情報 = '{0}'", fcpAspUtility.convertレコード更新_作成情報日付(Now))

            ' The first insert uses the number computed above, and each later insert in the same
            ' batch adds one. For example, 58, 59, 60.
            If whereCommand = "" Then
                sqlUpdate.CommandText = ""
                ' Each new record takes the next PK after the one inserted before it.
                If isInserted Then new更新キー = CInt(new更新キー) + 1
                isInserted = True

                Dim invaluekey As String = ""
                Dim invalue As String = ""


                For keyIndex = 0 To record.Count - 1

                    Dim incomingKey As String = record.Keys(keyIndex)
                    Dim incomingValue As Object = record(incomingKey)

                    If InStr(CStr(incomingValue), vbLf) > 0 Then

                        ' [2017-02-07]
                        ' 改行コード[vbLf]を[Vertical Tab]に置き換える
                        incomingValue = incomingValue.Replace(vbLf, ControlChars.VerticalTab)
                    End If


                    If incomingValue = "(null)" Then incomingValue = ""


                    ' The client's 更新キー and empty or "(null)" values are left out. The PK column
                    ' is added separately just below.
                    If incomingKey <> "更新キー" And incomingKey <> pkField And incomingValue <> "" Then
                        invaluekey = invaluekey & QuoteSqlIdentifier(incomingKey) & ","
                        invalue = invalue & "'" & SqlEscape(incomingValue) & "',"
                    End If

                Next

                invaluekey = invaluekey & "レコード作成情報,レコード更新情報"
                invalue = invalue & String.Format("'{0}','{1}'", fcpAspUtility.convertレコード更新_作成情報日付(Now), fcpAspUtility.convertレコード更新_作成情報日付(Now))

                ' The PK value is written as a quoted literal, and the number of the last record
                ' inserted is what the client receives.
                sqlUpdate.CommandText = String.Format("Insert Into {0} (更新キー, {1}, {2} ) values ('{3}', '{4}' , {5} )", StrTableName, get_機能訓練記録_pk_field(StrTableName), invaluekey, Guid.NewGuid().ToString, new更新キー, invalue)
                LogWriter.writeDebuggingLog("登録：SQL Insert Into 実行直前:" + sqlUpdate.CommandText)
                updateSql = sqlUpdate.CommandText
                Dim upn As Integer = sqlUpdate.ExecuteNonQuery()
                LogWriter.writeDebuggingLog(String.Format("登録：SQL Insert Into 実行直後:{0}件のデータを登録しました。", upn))

            Else

                sqlUpdate.CommandText &= String.Format(" Where {0}", whereCommand)
                LogWriter.writeDebuggingLog("更新：SQL Update 実行直前:" & sqlUpdate.CommandText)
                updateSql = sqlUpdate.CommandText
                Dim upn As Integer = sqlUpdate.ExecuteNonQuery()
                LogWriter.writeDebuggingLog(String.Format("更新：SQL Update 実行直後:{0}件のデータを更新しました。", upn))

            End If

        Next

        sqlUpdate.Dispose()
        Tran.Commit()

        cn.Close()
    End Sub

    ''' <summary>
    ''' テーブルのカラム情報のデータテーブル返す。
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <param name="sqlCmd"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' [2016-02-16]
    ''' </remarks>
    Private Function getColumnsInTable(tableName As String, sqlCmd As SqlCommand) As DataTable

        ' [2017-02-07]
        Dim sdr As SqlClient.SqlDataReader

        ' Reads each column's name and type name from sys.columns and sys.types for the table in
        ' the current database. The name comes first because existColumnName compares against the
        ' first column.
        Dim strSchema As New StringBuilder()
        strSchema.AppendLine("SELECT")
        strSchema.AppendLine("  syscolumn.name AS name,")
        strSchema.AppendLine("  systypes.name AS typename")
        strSchema.AppendLine("FROM")
        strSchema.AppendLine("  sys.columns syscolumn")
        strSchema.AppendLine("LEFT OUTER JOIN")
        strSchema.AppendLine("  sys.types systypes")
        strSchema.AppendLine("ON")
        strSchema.AppendLine("  syscolumn.user_type_id = systypes.user_type_id")
        strSchema.AppendLine("WHERE")
        strSchema.AppendFormat("  object_id = object_id('{0}')", SqlEscape(tableName)).AppendLine()

        ' This overwrites the caller's command text and runs inside its transaction, which is why
        ' the callers build their own statements only after this call.
        sqlCmd.CommandText = strSchema.ToString()
        sdr = sqlCmd.ExecuteReader()
        Dim returnDataTable As New DataTable()
        returnDataTable.Load(sdr)

        sdr.Close()

        Return returnDataTable
    End Function

    ''' <summary>
    ''' テーブル情報の該当カラムのDataRowを読み込む
    ''' </summary>
    ''' <param name="schemaTable"></param>
    ''' <param name="columnName"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' [2016-02-16]
    ''' </remarks>
    Private Shared Function GetColumnInfoRow(schemaTable As DataTable, columnName As String) As DataRow

        ' [2017-02-07]
        Return (From r In schemaTable Where r("name") = columnName).FirstOrDefault()
    End Function

    ''' <summary>
    ''' 該当のカラム存在するかを返す。
    ''' </summary>
    ''' <param name="schemaTable"></param>
    ''' <param name="columnName"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' [2015-03-16]
    ''' </remarks>
    Private Function existColumnName(schemaTable As DataTable, columnName As String) As Boolean

        ' [2017-02-07]
        ' 存在しているなら
        For Each column As Object In schemaTable.Rows
            ' The name comparison is exact and case-sensitive.
            If columnName = column(0) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Selects a fixed column list from non-deleted start/end records whose サービス種類 exactly equals
    ''' the trimmed "serviceno" and whose 対象年月日 lies between DateAddFrom and DateAddTo. The key
    ''' filter on users is added only when "key" is present.
    ''' </summary>
    Private Function makeSQLscript日常業務_サービス開始終了記録(DateAddTo As DateTime, DateAddFrom As DateTime) As String

        ' [2017-02-07]
        Dim anyKey As String = "" ' 任意のkey
        Dim strDocument As String

        Dim strServiceNo As String = RequestStringByContentType("serviceno").ToString().Trim

        If RequestStringByContentType("key") <> "" Then
            anyKey = GetAnyKeyString("FK_利用者")
        End If

        ' The dates go in as From then To, the reverse of the parameter order.
        strDocument = String.Format("SELECT レコード削除情報,レコード更新情報,更新キー,設定画面ID,サービス種類,FK_利用者,氏名,対象年月日,記録日時,記録区分,メモ,時間変更_開始時間,時間変更_終了時間,時間変更_日常生活上の世話,連絡事項,職員コード,職員名,更新ユーザー情報,レコード作成情報 FROM T_日常業務_サービス開始終了記録 WHERE  レコード削除情報 IS NULL AND サービス種類 = '{0}' AND 対象年月日 >= '{1}' AND 対象年月日 <= '{2}' " & anyKey, SqlEscape(strServiceNo), DateAddFrom, DateAddTo)

        Return strDocument
    End Function

    ''' <summary>
    ''' Same filter as the start/end records: exact service number, 対象年月日 within the window, and an
    ''' optional user key list. Applied to the notebook table with its own column list.
    ''' </summary>
    Private Function makeSQLscript日常業務_おたより帳(DateAddTo As DateTime, DateAddFrom As DateTime) As String

        ' [2017-02-07]
        ' おたより
        Dim anyKey As String = "" ' 任意のkey
        Dim strDocument As String

        Dim strServiceNo As String = RequestStringByContentType("serviceno").ToString().Trim

        If RequestStringByContentType("key") <> "" Then
            anyKey = GetAnyKeyString("FK_利用者")
        End If

        strDocument = String.Format("SELECT レコード削除情報,レコード更新情報,更新キー,設定画面ID,サービス種類,FK_利用者,氏名,対象年月日,内容,職員コード,職員名,更新ユーザー情報,レコード作成情報 FROM T_日常業務_おたより帳 WHERE  レコード削除情報 IS NULL AND サービス種類 = '{0}' AND 対象年月日 >= '{1}' AND 対象年月日 <= '{2}' " & anyKey, SqlEscape(strServiceNo), DateAddFrom, DateAddTo)

        Return strDocument
    End Function

End Class
