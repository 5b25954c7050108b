Imports System.IO
Imports System.Windows.Forms
Imports BrameTra
Imports Xunit

Namespace BrameTraTests
    ''' <summary>
    ''' Belongs to the "BrameTra" collection, so it shares one BrameTraFixture with the database
    ''' tests and never runs beside them.
    ''' </summary>
    <Collection("BrameTra")>
    Public Class LibraryJobTests
        Inherits JapaneseCultureTest
        ''' <summary>
        ''' The shared fixture is kept for its Log list, which collects the library's messages in
        ''' place of message boxes.
        ''' </summary>
        Private ReadOnly fx As BrameTraFixture

        Public Sub New(fx As BrameTraFixture)
            Me.fx = fx
        End Sub

        ''' <summary>Job 5: settings through PropIni land in VeltaTix.Ini (Shift-JIS, case-insensitive names); color.ini is read-only.</summary>
        <Fact>
        Public Sub PropIniReadsAndWritesVeltaTixIni()
            PropIni.SetString("テスト", "キー", "値")
            Assert.Equal("値", fc.IniFc.GetString("テスト", "キー"))
            ' The file itself is read as code page 932 (Shift-JIS), so this proves the value was
            ' written in that encoding and not only cached.
            Assert.Contains("キー=値", File.ReadAllText(fc.IniFc.FilePath, Text.Encoding.GetEncoding(932)))
            PropIni.CSV出力_実績データ_ソート1_ソート順 = en.ソート順.降順
            Assert.Equal(en.ソート順.降順, PropIni.CSV出力_実績データ_ソート1_ソート順)
            PropIni.PrintOption個人情報印刷抑止 = en.印刷_セキュリティ考慮.全部墨塗り
            Assert.Equal("2", PropIni.GetString("印刷オプション", "個人情報印刷抑止"))
            PropIni.IniLoginTimeOut = 30
            ' The setter writes to section MSEE and the read uses "msee", so this passes only
            ' because section names are matched without regard to case.
            Assert.Equal(30, PropIni.GetInt("msee", "ログインタイムアウト秒数"))
            ' Put back to 0 so later tests do not inherit a 30-second login timeout.
            PropIni.IniLoginTimeOut = 0
            Assert.Equal("VELTATIX", PropIni.MSEE_DbName)
            ' A key that is missing reads as 0 rather than failing.
            Assert.Equal(0, PropIni.GetInt("テスト", "ない"))
            Assert.Equal(Drawing.Color.FromArgb(230, 230, 230), PropIni.Get他社スケジュール_表面色())
            ' The write to Color.ini is refused: the next line still reads the shipped
            ' 230,230,230, and the refusal is reported through the log.
            PropIni.SetString("V3他社スケジュール", "表面色", "1,2,3", PropIni.ColorIniName)
            Assert.Equal("230,230,230", PropIni.GetString("V3他社スケジュール", "表面色", "Color.ini"))
            Assert.Contains(fx.Log, Function(m) m.Contains("書き換え不可"))
        End Sub

        ''' <summary>Job 6: edition and mode flags.</summary>
        <Fact>
        Public Sub EditionFlags()
            ' The edition flags are process-wide, so the Finally block puts back the ones this
            ' test changes.
            Try
                fc.Is特養版 = True
                Assert.True(fc.Is施設系)
                Assert.True(fc.Isサービス提供モード)
                Assert.False(fc.Is居宅版)
                Assert.Equal("T_施設利用管理_問合せ", mV4_Ado.TBL_施設_問合せ)
                ' Setting サービス提供モード leaves the 特養版 edition in place.
                fc.Isサービス提供モード = True
                Assert.True(fc.Is特養版)
                fc.Is居住モード = True
                ' 居住モード does not take while 高齢者住宅版_認証済み is False; after it is set, the next
                ' assignment does take.
                Assert.False(fc.Is居住モード)
                fc.Is高齢者住宅版_認証済み = True
                fc.Is居住モード = False
                Assert.True(fc.Is居住モード)
                Assert.False(fc.Is製品版)
                fc.Is居宅版固定 = True
                fc.Is老健版 = True
                ' With 居宅版固定 set, turning on 老健版 has no effect.
                Assert.False(fc.Is老健版)
                fc.Is居宅支援モード = True
                Assert.Equal("続けて" & xConst.課金名称_有料サービス & "を登録", xConst.Get課金記録_ケア記録でのボタン名称())
            Finally
                fc.Is居宅版固定 = False
                fc.Is高齢者住宅版_認証済み = False
                fc.Is居宅支援モード = True
            End Try
        End Sub

        ''' <summary>Job 7: dates and Japanese eras.</summary>
        <Fact>
        Public Sub DatesAndEras()
            Dim d As Date
            Assert.Equal(#5/1/2019#, DateJp.Parse("令和元年5月1日"))
            Assert.Equal(#4/30/2019#, DateJp.CDate("平成31年4月30日"))
            Assert.True(DateJp.TryParse("R2.5.1", d))
            Assert.Equal(#5/1/2020#, d)
            Assert.False(DateJp.TryParse("令和元年13月1日", d))
            Assert.True(DateJp.IsDate("令和元年5月1日"))
            With fc.d日付関係
                Assert.Equal("令和", .Get元号(#5/1/2019#))
                Assert.Equal("H", .Get英略元号(#4/30/2019#))
                Assert.Equal("令", .Get略元号(#5/1/2019#))
                Assert.Equal("", .Get略元号(xConst.NULL_DATE))
                Assert.Equal(#5/1/2019#, .GetJapaneseEraFirstDate("令和").Value)
                Assert.Equal(#4/30/2019#, .GetJapaneseEraLastDate("平成").Value)
                Assert.Equal(1, .GetJapaneseEraYearAsNumber(#5/1/2019#))
                Assert.Equal("R01.05.01", .和暦簡略Dot表示YMD(#5/1/2019#))
                ' The argument is a yyyymm integer; 2020 is a leap year, so February has 29 days.
                Assert.Equal(29, .当月の日数(202002))
                ' One month after 1/31 is clamped to the end of February (3/1 in a leap year would
                ' be too far), then the day before it gives 2/29; from 1/15 the same rule gives
                ' 2/14.
                Assert.Equal(#2/29/2020#, .一ヶ月後の前日(#1/31/2020#))
                Assert.Equal(#2/14/2020#, .一ヶ月後の前日(#1/15/2020#))
                ' One month before 3/31 is 2/29, and the next day is 3/1.
                Assert.Equal(#3/1/2020#, .一ヶ月前の翌日(#3/31/2020#))
                ' The birthday is 5/1, so on 4/30/2020 the person is still 29, not 30.
                Assert.Equal(29, .年齢(#5/1/1990#, #4/30/2020#))
                Assert.Equal("2020-01-02 03:04:05", .西暦YMDHMS(#1/2/2020 3:04:05 AM#))
                Assert.Equal(New TimeSpan(9, 30, 0), .Parse開始時刻("9:30"))
            End With
            Assert.True(mAdo.isNullDate(""))
            Assert.True(mAdo.isNullDate("abc"))
            Assert.False(mAdo.isNullDate("2020/1/1"))
            Assert.Equal(xConst.NULL_DATE, mAdo.ToDate("abc"))
        End Sub

        ''' <summary>Job 8: string and number helpers.</summary>
        <Fact>
        Public Sub StringsAndNumbers()
            ' Pins how an input beyond the Integer range is handled: 12345678901 comes back as
            ' 345678901. The "12.9" case shows the fraction is dropped, not rounded.
            Assert.Equal(345678901, fc.ToInt("12345678901"))
            Assert.Equal(-5, fc.ToInt("-5", True))
            Assert.Equal(12, fc.ToInt("12.9"))
            ' Each byte is written as unpadded hex followed by a comma: 10 gives "A" and 255 gives
            ' "FF". The reverse conversion accepts the trailing comma.
            Assert.Equal("A,FF,", fc.To16進数文字列FromByteArray({10, 255}))
            Assert.Equal(New Byte() {10, 255, 16, 0}, fc.ToByteArrayFrom16進数文字列("A,FF,10,0,"))
            Assert.Equal(2, fc.Getよみインデックス("カ"))
            Assert.Equal(2, fc.Getよみインデックス("ｶ"))
            Assert.Equal(11, fc.Getよみインデックス("A"))
            With fc.s文字関係
                Dim s = "a,b" & vbCrLf & "x'""y" & vbCr
                ' Commas, line breaks and both quote characters must survive encoding and decoding
                ' unchanged. "R&D_1" shows that decoding leaves text that only looks encoded as it
                ' is.
                Assert.Equal(s, .DecodeChar(.EncodeChar(s)))
                Assert.Equal("R&D_1", .DecodeChar("R&D_1"))
                Assert.Equal(3, .よみIndex("ガッコウ"))
                Assert.Equal(5, .よみIndex("ッ"))
                Assert.True(.Is数値(" -12 "))
                Assert.False(.Is数値("1-2"))
                Assert.Equal("a\", .AddTail("a"))
                Assert.Equal("0", .Checkチェックディジット計算_モジュラス10方式("1231"))
                Assert.Equal("", .Checkチェックディジット計算_モジュラス10方式("1230"))
                ' 1536 bytes is 1.5 × 1024, shown with two decimals.
                Assert.Equal("1.50KB", .LongToバイト単位文字列(1536))
                Assert.Equal("かき", .To全角ひらがな("ｶｷ"))
            End With
        End Sub

        ''' <summary>Job 9: WHERE builders and constants.</summary>
        <Fact>
        Public Sub WhereBuilders()
            ' The single quote is doubled, so the value cannot end the SQL literal early.
            Assert.Equal("([更新キー] = 'a''b')", mV4_Ado.SQL_検索_更新キー("a'b"))
            Assert.Equal("([更新キー] Is Not Null)", mV4_Ado.SQL_検索_更新キー("", True))
            ' Only the year and month of the date are used, as yyyyMM; NULL_DATE becomes an Is Not
            ' Null test.
            Assert.Equal("([対象年月] = '201910')", mV4_Ado.SQL_検索_対象年月(#10/15/2019#))
            Assert.Equal("([対象年月] Is Not Null)", mV4_Ado.SQL_検索_対象年月(xConst.NULL_DATE))
            ' Operator padding is trimmed, "null" is left unquoted and "x" is quoted.
            Assert.Equal("(([a] <= null) Or ([b] = 'x'))", mV4_Ado.SQL_検索_任意のキー("a", " <= ", "null", "Or", "b", "=", "x"))
            Assert.Equal("Where [x] = 1 And", mAdo.AdoMakeSqlWhere("[x] = 1", False))
            Assert.Equal("", mAdo.AdoMakeSqlWhere("", True))
            Assert.Equal(Date.MinValue, xConst.NULL_DATE)
            Assert.Equal(xConst.SQL_DEFINE_TEXT_居宅, xConst.SQL_DEFINE_TEXT)
        End Sub

        ''' <summary>Job 12: "以降同様" replays the body of the named table.</summary>
        <Fact>
        Public Sub TableDefinitionTextIsExpandedAndWritten()
            ' The second table's body is a "--|" marker line naming K_請求基本情報; expansion swaps it
            ' for that table's body line "[a] int,", and the expanded text ends with a line break.
            Dim ddl = String.Join(vbCrLf, "CREATE TABLE [dbo].[K_請求基本情報](", "[a] int,", ") ON [PRIMARY]", "GO", "", "CREATE TABLE [dbo].[K_請求2](", "--|'K_請求基本情報','K_請求基本情報'以降同様 K_請求基本情報", ") ON [PRIMARY]")
            Dim text = fc.sqlTextからメモリに展開(ddl)
            Assert.Equal(String.Join(vbCrLf, "CREATE TABLE [dbo].[K_請求基本情報](", "[a] int,", ") ON [PRIMARY]", "GO", "", "CREATE TABLE [dbo].[K_請求2](", "[a] int,", ") ON [PRIMARY]", ""), text)
            ' Writes the expanded text to Data\ under SQL_DEFINE_TEXT and also leaves a
            ' Message.ini that holds a [Message] section.
            fc.writeSQL_Ini_Text(ddl)
            Dim dir = fc.aシステム関係.実行時のEXEパス()
            Assert.Equal(text, My.Computer.FileSystem.ReadAllText(dir & "\Data\" & xConst.SQL_DEFINE_TEXT))
            Assert.Contains("[Message]", My.Computer.FileSystem.ReadAllText(dir & "\Message.ini"))
        End Sub

        ''' <summary>Job 14: master lookups over the lists the caller assigns.</summary>
        <Fact>
        Public Sub MasterLookups()
            m保険者_初期データ.保険者_初期データリスト = {{"131016", "千代田区", "チヨダク"}, {"131024", "中央区", "チュウオウク"}}
            Assert.Equal("中央区", m保険者_初期データ.Find保険者_初期データ("131024").保険者名称)
            ' An unknown code returns a record with an empty code rather than Nothing.
            Assert.Equal("", m保険者_初期データ.Find保険者_初期データ("999999").保険者コード)
            Ver7平成30年4月度対応_サービスコード表.codeListA1 = {"A11111"}
            Ver7平成30年4月度対応_サービスコード表.codeListA1_201810 = {"A12222"}
            Dim dic = Ver7平成30年4月度対応_サービスコード表.介護保険マスタDictionary()
            ' Assert.Same shows the dictionary holds the assigned array itself, so reassigning
            ' codeListA1 changes what a freshly built dictionary returns.
            Assert.Same(Ver7平成30年4月度対応_サービスコード表.codeListA1, dic("A1"))
            Assert.True(dic.ContainsKey("2B"))
            Assert.Equal("A12222", Ver7平成30年4月度対応_サービスコード表.介護保険マスタDictionary_2018年10月()("A1")(0))
        End Sub

        ''' <summary>Job 13: combo items and the month combo, which keeps the chosen month when refilled.</summary>
        <Fact>
        Public Sub ComboHelpers()
            Dim item As New cComboData("A01", "Tokyo", 10, "k1")
            Assert.Equal("A01Tokyo", item.ToString())
            Assert.Equal("k1", item.内部キー)
            ' The combo box must be made and filled on the UI thread that runs the message loop.
            UiThread.Run(Sub() MonthCombo())
        End Sub

        Private Sub MonthCombo()
            Using combo As New ComboBox()
                fc.d日付関係.MakeCmb対象年月(combo, #6/15/2019#, #12/31/2019#)
                Assert.Equal(21, combo.Items.Count)
                ' Without a chosen month, the first selection is the first day of the start month.
                Assert.Equal("2019-06-01", CType(combo.SelectedItem, cComboData).内部キー)
                combo.SelectedIndex = 3
                fc.d日付関係.MakeCmb対象年月(combo, Nothing, #12/31/2019#)
                ' Refilling with no start date keeps the month chosen at index 3 instead of going
                ' back to the start.
                Assert.Equal("2019-09-01", CType(combo.SelectedItem, cComboData).内部キー)
            End Using
            fc.cカーソル関係.WaitCursor()
            Assert.Equal(Cursors.WaitCursor, Cursor.Current)
            ' Restored so later tests do not run under the wait cursor.
            fc.cカーソル関係.DefaultCursor()
        End Sub
    End Class
End Namespace
