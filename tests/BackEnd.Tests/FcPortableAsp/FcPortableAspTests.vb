' fcportableasp over HTTP, hosted by nginx + fastcgi-mono-server4 (FcpHostFixture): one test a job,
' then the rules the jobs rest on.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Xunit

Namespace FcPortableAsp
    Public Class FcPortableAspTests
        Implements IClassFixture(Of FcpHostFixture)

        Private Const Db As String = "databasename=" & FcpHostFixture.Db
        Private ReadOnly host As FcpHostFixture

        Public Sub New(fixture As FcpHostFixture)
            host = fixture
        End Sub

        Private Function Read(query As String, Optional body As String = "") As JObject
            Return JObject.Parse(host.Post("type=read&" & query & "&" & Db, body))
        End Function

        Private Function Write(table As String, records As String) As String
            Return host.Post("type=write&" & Db, "{""TBL"":{""" & table & """:[" & records & "]}}")
        End Function

        ' Job 1
        <Fact>
        Public Sub System_AnswersOkAndTheVersion_FromQueryOrForm_AndLogsUnderFcPortableLog()
            Dim expected = "OK: " & GetType(fcportable_asp.fcp_sql_access).Assembly.GetName().Version.ToString()
            Assert.Equal(expected, host.Post("type=system&" & Db))
            Using wc As New WebClient()
                Dim form As New NameValueCollection From {{"type", "system"}, {"databasename", FcpHostFixture.Db}}
                Assert.Equal(expected, Encoding.UTF8.GetString(wc.UploadValues(host.Url & "fcp_sql_access.aspx", form)))
            End Using
            Dim log = Path.Combine(host.RunDir, "C:", "FcPortableLog", "TraceLog" & Now.ToString("dd") & ".log")
            Assert.Contains("■■■ASPスクリプト開始■■■", File.ReadAllText(log, Encoding.GetEncoding("Shift-JIS")))
        End Sub

        ' Job 2
        <Fact>
        Public Sub Read_Tenant_NestsJoinedTablesByBaseTableName()
            Dim rows = Read("case=tenant&nowdate=2026/12/15&days=1w")("ROOT")("T_施設利用管理_部屋予約")
            Assert.Equal(1, rows.Count())
            Assert.Equal("R0000101-1", CStr(rows(0)("FK_部屋コード")))
            Dim person = rows(0)("M_利用者_個人")
            Assert.Equal("佐藤 一郎", CStr(person("氏名")))
            Assert.Equal("さくら101", CStr(person("M_登録情報_部屋")("部屋名称")))
            Assert.Equal("写真U001", CStr(person("M_登録情報_部屋")("T_バイナリ")("キー")))
        End Sub

        ' Job 3
        <Fact>
        Public Sub Write_InsertsWithANew更新キー_ThenUpdatesByIt()
            Dim answer = Write("T_日常業務_バイタル", "{""FK_利用者"":""U001"",""記録日時"":""2026-12-14 10:00:00"",""体温"":""36.5"",""更新ユーザー情報"":""山田""}")
            Assert.StartsWith("OK" & vbTab, answer)
            Dim key = answer.Substring(3)
            Dim select体温 = "SELECT 体温 FROM T_日常業務_バイタル WHERE 更新キー = '" & key & "'"
            Assert.Equal("36.5", host.Scalar(select体温))
            Assert.StartsWith("OK" & vbTab, Write("T_日常業務_バイタル", "{""更新キー"":""" & key & """,""体温"":""37.2""}"))
            Assert.Equal("37.2", host.Scalar(select体温))
            Assert.Equal(1, CInt(host.Scalar("SELECT COUNT(*) FROM T_日常業務_バイタル WHERE FK_利用者 = N'U001'")))
            ' The page lowercases the key; a key stored in upper case is the same uniqueidentifier.
            Assert.StartsWith("OK", Write("T_日常業務_バイタル", "{""更新キー"":""ABCDEF00-5555-5555-5555-555555555555"",""体温"":""36.8""}"))
            Assert.Equal("36.8", host.Scalar("SELECT 体温 FROM T_日常業務_バイタル WHERE FK_利用者 = N'U002'"))
        End Sub

        ' Job 4
        <Fact>
        Public Sub SqlCudAndSqlRead_ExecuteTheBodyAndReadItAsJson()
            Assert.Equal("OK" & vbTab & "2", host.Post("type=sqlcud&" & Db, "UPDATE M_登録情報_部屋 SET 棟名 = N'新館' WHERE 棟名 IN (N'本館', N'新館')"))
            Dim rooms = JObject.Parse(host.Post("type=sqlread&" & Db, "SELECT コード, 棟名 FROM M_登録情報_部屋 ORDER BY コード"))("ROOT")("M_登録情報_部屋")
            Assert.Equal({"新館", "新館"}, rooms.Select(Function(r) CStr(r("棟名"))))
            Assert.StartsWith("NG" & vbTab, host.Post("type=sqlcud&" & Db, "UPDATE 無いテーブル SET 棟名 = N'x'"))
        End Sub

        ' Job 5
        <Fact>
        Public Sub Errors_NoDatabaseName_NoType_UnknownCase_StoppedService()
            Assert.Equal("NG:databasename:データベース名が送られていません。", host.Post("type=system"))
            Assert.Equal("NG:POST「type」が送られていません。", host.Post(Db))
            Assert.Equal("NG：JSONの内容がありません。", host.Post("type=write&" & Db))
            Assert.Equal("NG:「case」が渡されていないかパラメータがありません。【xyz】", host.Post("type=read&case=xyz&" & Db))
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim closedPort = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            host.WriteServices(closedPort)
            Try
                Assert.Equal("NG:サーバーのデータベース" & vbTab & "サービスが停止しています。", host.Post("type=system&" & Db))
                ' A VELTATIXV5 database is served by the VELTATIXV3 instance.
                host.WriteServices(host.Port)
                File.AppendAllText(host.ServicesFile, "[MSSQL$VELTATIXV3]" & vbLf & "address = 127.0.0.1:" & closedPort & vbLf)
                Assert.Equal("NG:サーバーのデータベース" & vbTab & "サービスが停止しています。", host.Post("type=system&databasename=VELTATIXV5試験"))
            Finally
                host.WriteServices(host.Port)
            End Try
        End Sub

        ' Job 6
        <Fact>
        Public Sub ApiRoute_AnswersTheWebApiNotFound()
            Dim ex = Assert.Throws(Of WebException)(Function() host.Post("", "", "api/values"))
            Dim response = CType(ex.Response, HttpWebResponse)
            Assert.Equal(HttpStatusCode.NotFound, response.StatusCode)
            Using reader As New StreamReader(response.GetResponseStream())
                Assert.Contains("No type was found that matches the controller named 'values'", reader.ReadToEnd())
            End Using
        End Sub

        <Fact>
        Public Sub Read_NoRows_KeyMissing_Login_Validate_Binary()
            Assert.Equal("OK:データは1件もありませんでした。", host.Post("type=read&case=bital&key=U001&nowdate=2020/01/01&" & Db))
            Assert.Equal("OK:keyが渡されていません。", host.Post("type=read&case=meal&nowdate=2026/12/15&days=1w&" & Db))
            Dim staff = Read("case=login")("ROOT")("M_登録情報_職員")
            Assert.Equal({"S02", "S01"}, staff.Select(Function(r) CStr(r("職員コード"))))
            ' 小規模特養 counts only in a non-居宅 database such as this 特養 one.
            Assert.Equal(1, CInt(Read("case=validate", "20261201,S01")("ROOT")("M_登録情報_職員")(0)("CountUser")))
            Assert.Equal("00ff10", CStr(Read("case=binary", "[""写真U001""]")("ROOT")("T_バイナリ")(0)("データ")))
        End Sub

        <Fact>
        Public Sub Read_FilestreamDatabase_ReadsT_バイナリ_FS_UnderTheOldName()
            Dim body = "[""FS写真""]"
            Dim binary = JObject.Parse(host.Post("type=read&case=binary&databasename=" & FcpHostFixture.FsDb, body))
            Assert.Equal("0a0b", CStr(binary("ROOT")("T_バイナリ")(0)("データ")))
            Dim sqlread = JObject.Parse(host.Post("type=sqlread&databasename=" & FcpHostFixture.FsDb, "SELECT キー FROM T_バイナリ"))
            Assert.Equal("FS写真", CStr(sqlread("ROOT")("T_バイナリ")(0)("キー")))
        End Sub

        <Fact>
        Public Sub Write_History_Meal_TrainingRecord_Binary()
            ' 履歴: a value already there is not added again; a new one takes the next 登録Seq番号.
            Assert.StartsWith("OK", Write("M_履歴", "{""項目名"":""申し送り"",""値"":""食後に服薬""},{""項目名"":""申し送り"",""値"":""散歩"",""更新ユーザー情報"":""山田""}"))
            Assert.Equal(2, CInt(host.Scalar("SELECT COUNT(*) FROM M_履歴")))
            Assert.Equal(8, CInt(host.Scalar("SELECT 登録Seq番号 FROM M_履歴 WHERE 値 = N'散歩'")))
            ' 食事摂取: without 更新キー the row of that 利用者, day and 区分 is updated, else one is added.
            Dim meal = "{""FK_利用者"":""U001"",""対象年月日"":""2026-12-14 00:00:00"",""食事摂取_区分"":""{0}"",""主食"":""8""}"
            Assert.StartsWith("OK", Write("T_日常業務_食事摂取記録", meal.Replace("{0}", "朝食")))
            Dim answer = Write("T_日常業務_食事摂取記録", meal.Replace("{0}", "夕食") & "," & meal.Replace("{0}", "昼食"))
            Assert.Equal("8", host.Scalar("SELECT 主食 FROM T_日常業務_食事摂取記録 WHERE 更新キー = '44444444-4444-4444-4444-444444444444'"))
            Assert.Equal("昼食", host.Scalar("SELECT 食事摂取_区分 FROM T_日常業務_食事摂取記録 WHERE 更新キー = '" & answer.Substring(3) & "'"))
            Assert.Equal(2, CInt(host.Scalar("SELECT COUNT(DISTINCT 更新キー) FROM T_日常業務_食事摂取記録 WHERE 食事摂取_区分 IN (N'夕食', N'昼食')")))
            ' 機能訓練記録: a record without its PK gets the largest one plus one, which the answer gives.
            Assert.Equal("OK" & vbTab & "42", Write("T_日常業務_機能訓練記録01_基本", "{""FK_利用者"":""U002"",""内容"":""立ち上がり""}"))
            Assert.Equal("立ち上がり", host.Scalar("SELECT 内容 FROM T_日常業務_機能訓練記録01_基本 WHERE PK_機能訓練記録 = 42"))
            Assert.Equal("OK" & vbTab & "44", Write("T_日常業務_機能訓練記録01_基本", "{""FK_利用者"":""U002"",""内容"":""歩行""},{""FK_利用者"":""U002"",""内容"":""体操""}"))
            Assert.Equal("歩行", host.Scalar("SELECT 内容 FROM T_日常業務_機能訓練記録01_基本 WHERE PK_機能訓練記録 = 43"))
            ' バイナリ: the hex text goes in as bytes; each new record gets its own 更新キー.
            Assert.StartsWith("OK", Write("T_バイナリ", "{""キー"":""写真U002"",""データ"":""0a0b0c""},{""キー"":""写真U003"",""データ"":""0d""}"))
            Assert.Equal(New Byte() {10, 11, 12}, host.Scalar("SELECT データ FROM T_バイナリ WHERE キー = N'写真U002'"))
            Dim keys = {"写真U002", "写真U003"}.Select(Function(k) host.Scalar("SELECT 更新キー FROM T_バイナリ WHERE キー = N'" & k & "'").ToString()).ToArray()
            Assert.NotEqual(keys(0), keys(1))
            Assert.StartsWith("OK", Write("T_バイナリ", "{""更新キー"":""" & keys(0) & """,""データ"":""01""},{""更新キー"":""" & keys(1) & """,""データ"":""02""}"))
            Assert.Equal(New Byte() {1}, host.Scalar("SELECT データ FROM T_バイナリ WHERE キー = N'写真U002'"))
        End Sub

        <Fact>
        Public Sub Write_History_IntoAnEmptyM_履歴_StoresTheFirstValueAs1()
            Const emptyDb As String = "FcpTest履歴空"
            host.Execute(emptyDb, "CREATE TABLE M_履歴 (更新キー uniqueidentifier, 項目名 nvarchar(20), 登録Seq番号 int, 値 nvarchar(100), レコード削除情報 nvarchar(50) NULL, レコード更新情報 datetime NULL, レコード作成情報 datetime NULL, 更新ユーザー情報 nvarchar(20) NULL)", create:=True)
            Dim answer = host.Post("type=write&databasename=" & emptyDb, "{""TBL"":{""M_履歴"":[{""項目名"":""申し送り"",""値"":""散歩""}]}}")
            Assert.StartsWith("OK", answer)
            Assert.Equal(1, CInt(host.Scalar("SELECT 登録Seq番号 FROM M_履歴 WHERE 値 = N'散歩'", emptyDb)))
        End Sub

        <Fact>
        Public Sub Write_FailingRecord_RollsBackTheWholeBody_AndAnswersNG()
            Dim answer = Write("T_日常業務_バイタル", "{""FK_利用者"":""U009"",""体温"":""36.0""},{""体温"":""36.1""}")
            Assert.StartsWith("NG：SQLsever更新に失敗：", answer)
            Assert.Equal(0, CInt(host.Scalar("SELECT COUNT(*) FROM T_日常業務_バイタル WHERE FK_利用者 = N'U009'")))
        End Sub

        <Fact>
        Public Sub Write_経過記録_UpdatesTheCountAndLastDateOfThe利用者()
            Assert.StartsWith("OK", Write("T_経過記録", "{""FK_利用者"":""U001"",""年月日"":""2026-12-12 00:00:00"",""内容"":""散歩に参加"",""更新ユーザー情報"":""山田""}"))
            Assert.Equal(2, CInt(host.Scalar("SELECT サービス計画書_支援経過_回数 FROM M_利用者_個人 WHERE PK_利用者 = N'U001'")))
            Assert.Equal(New DateTime(2026, 12, 12), CDate(host.Scalar("SELECT サービス計画書_支援経過_最終更新日 FROM M_利用者_個人 WHERE PK_利用者 = N'U001'")))
            Assert.True(CDate(host.Scalar("SELECT 利用者_基本_更新日 FROM K_管理情報")) > New DateTime(2020, 1, 1))
            ' Deleting the only record of U002 leaves no count and no last date.
            Dim answer = Write("T_経過記録", "{""FK_利用者"":""U002"",""年月日"":""2026-12-12 00:00:00"",""内容"":""散歩""}")
            Assert.StartsWith("OK", Write("T_経過記録", "{""更新キー"":""" & answer.Substring(3) & """,""FK_利用者"":""U002"",""レコード削除情報"":""削除""}"))
            Assert.Equal(0, CInt(host.Scalar("SELECT サービス計画書_支援経過_回数 FROM M_利用者_個人 WHERE PK_利用者 = N'U002'")))
            Assert.IsType(Of DBNull)(host.Scalar("SELECT サービス計画書_支援経過_最終更新日 FROM M_利用者_個人 WHERE PK_利用者 = N'U002'"))
        End Sub
    End Class
End Namespace
