''' <summary>
''' Holds table-name constants and functions that build SQL WHERE-clause fragments as plain strings,
''' most of them wrapped in parentheses so callers can join them with And/Or. String values become
''' quoted literals with any embedded single quote doubled, while field names are placed inside
''' square brackets without escaping. An empty string, zero or null date selects an Is Null / Is Not
''' Null test in place of a comparison, and isNot条件 switches = to &lt;&gt;. Which null test each
''' function picks differs from function to function. Date arguments are converted to text through
''' the fc.d日付関係 helpers.
''' </summary>
Public Module mV4_Ado

    Public Const TBL_提供票_月間 As String = "T_予定管理_提供票_月間"
    Public Const TBL_メイン_予定 As String = "T_予定管理_月間個人予定_月単位"
    Public Const TBL_メイン_実績 As String = "T_実績管理_月間個人実績_月単位"
    Public Const TBL_単位数管理_予定 As String = "T_予定管理_単位数管理"
    Public Const TBL_単位数管理_実績 As String = "T_実績管理_単位数管理"
    '<<　2017-02-20　>>　メールテーブル名実装
    Public Const TBL_簡易メール情報 As String = "T_日常業務_簡易メール情報"
    Public Const TBL_簡易メールグループ As String = "T_日常業務_簡易メールグループ"

    Public Const TBL_部屋情報 As String = "登録_部屋情報TBL"
    Public Const TBL_NewType_部屋情報 As String = "M_登録情報_部屋"
    Public Const TBL_予約情報 As String = "T_入居管理_入居期間管理_部屋予約情報"
    '<　2017-02-22　>　施設テーブル名実装
    Public Const TBL_部屋予約情報 As String = "T_施設利用管理_部屋予約"
    Public Const TBL_施設_外出外泊情報 As String = "T_日常業務_外出外泊"
    Public Const TBL_施設_利用申込み As String = "T_施設利用管理_利用申込み"
    Public Const TBL_施設_判定会前_職務別意見 As String = "T_施設利用管理_判定会前_職務別意見"
    Public Const TBL_施設_判定会議事録 As String = "T_施設利用管理_判定会議事録"
    Public Const TBL_T_予定管理_食事箋_連絡票 As String = "T_予定管理_食事箋_連絡票"
    Public Const TBL_施設_食事摂取 As String = "T_日常業務_食事摂取記録"
    Public Const TBL_施設_バイタル記録 As String = "T_日常業務_バイタル"
    Public Const TBL_施設_苦情処理 As String = "Z_日常業務_苦情処理"

    ' 2017-10-25 --->
    Public Const TBL_福祉用具貸与マスター As String = "M_登録情報_福祉用具"
    ' <---
    ' 2018-08-23 --->
    Public Const TBL_有料サービス情報 As String = "M_登録情報_居住サービス"
    Public Const TBL_有料サービス情報_201910 As String = "M_登録情報_居住サービス_201910"
    Public Const TBL_有料サービス_割当て As String = "T_実績管理_居住サービス割当"
    ' 2019-06-14　追加 --->
    Public Const TBL_施設_送迎情報 As String = "T_施設利用管理_送迎情報"
    ' <--- 2019-06-14　追加
    Public TBL_施設_時間割 As String = "T_サービス計画_施設サービス計画_時間割"
    ''' <summary>
    ''' Evaluated on every access, so the returned table name follows the current value of fc.Is施設系.
    ''' </summary>
    Public ReadOnly Property TBL_施設_問合せ As String
        Get
            If fc.Is施設系 Then
                Return "T_施設利用管理_問合せ"
            Else
                Return "T_入居管理_問合せ"
            End If
        End Get
    End Property

    ' <--- 2018-08-23
    Public Function SQL_検索_更新キー(ByVal iKeyVal As String, Optional ByVal isNot条件 As Boolean = False) As String
        ' With an empty key and isNot条件 False this yields "([更新キー] Is Null)"; the FK_メイン version
        ' below uses the same mapping.
        If “” = iKeyVal Then
            Return If(isNot条件, "([更新キー] Is Not Null)", "([更新キー] Is Null)")
        Else
            ' For example, iKeyVal "A'1" with isNot条件 False gives "([更新キー] = 'A''1')".
            Return String.Format("([更新キー] {1} '{0}')", Replace(iKeyVal, "'", "''"), IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_FK_メイン(ByVal iKeyVal As String, Optional ByVal isNot条件 As Boolean = False) As String
        If “” = iKeyVal Then
            Return If(isNot条件, "([FK_メイン] Is Not Null)", "([FK_メイン] Is Null)")
        Else
            Return String.Format("([FK_メイン] {1} '{0}')", Replace(iKeyVal, "'", "''"), IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_FK_利用者(ByVal iKeyVal As String, Optional ByVal isNot条件 As Boolean = False) As String
        If “” = iKeyVal Then
            ' Here an empty key with isNot条件 False yields Is Not Null, the opposite mapping to
            ' 更新キー and FK_メイン. FK_事業所, サービス種類 and 対象年月 follow this same mapping.
            Return If(isNot条件, "([FK_利用者] Is Null)", "([FK_利用者] Is Not Null)")
        Else
            Return String.Format("([FK_利用者] {1} '{0}')", Replace(iKeyVal, "'", "''"), IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_FK_事業所(ByVal iKeyVal As String, Optional ByVal isNot条件 As Boolean = False) As String
        If “” = iKeyVal Then
            Return If(isNot条件, "([FK_事業所] Is Null)", "([FK_事業所] Is Not Null)")
        Else
            Return String.Format("([FK_事業所] {1} '{0}')", Replace(iKeyVal, "'", "''"), IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_サービス種類コード(ByVal iKeyVal As Integer, Optional ByVal isNot条件 As Boolean = False) As String
        If 0 = iKeyVal Then
            Return If(isNot条件, "([サービス種類] Is Null)", "([サービス種類] Is Not Null)")
        Else
            ' Only the first two characters of [サービス種類] are compared. For example, iKeyVal 15
            ' gives "(SubString([サービス種類], 1, 2) = '15')".
            Return String.Format("(SubString([サービス種類], 1, 2) {1} '{0}')", iKeyVal, IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_対象年月(ByVal iIntVal As Integer, Optional ByVal isNot条件 As Boolean = False) As String
        If 0 = iIntVal Then
            Return If(isNot条件, "([対象年月] Is Null)", "([対象年月] Is Not Null)")
        Else
            ' The integer is written as a quoted literal and is left to the database to compare
            ' against the column.
            Return String.Format("([対象年月] {1} '{0}')", iIntVal, IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_対象年月(ByVal iDateVal As Date, Optional ByVal isNot条件 As Boolean = False) As String
        If isNullDate(iDateVal) Then
            Return If(isNot条件, "([対象年月] Is Null)", "([対象年月] Is Not Null)")
        Else
            ' A non-null date is first reduced to a year-month integer by 西暦YM_Int and then
            ' quoted, matching the Integer overload's output.
            Return String.Format("([対象年月] {1} '{0}')", fc.d日付関係.西暦YM_Int(iDateVal), IIf(isNot条件, "<>", "="))
        End If
    End Function

    Public Function SQL_検索_任意のキー(ByVal iフィールド名 As String, ByVal iKey As String, Optional ByVal isNot条件 As Boolean = False) As String
        ' Only the key is escaped; an empty key produces a comparison with '' rather than a null
        ' test.
        Return String.Format("([{0}] {2} '{1}')", iフィールド名, Replace(iKey, "'", "''"), IIf(isNot条件, "<>", "="))
    End Function

    Public Function SQL_検索_任意のキー(ByVal iフィールド名1 As String, ByVal i等号1 As String, ByVal i値1 As String, _
                                         Optional ByVal i結合条件 As String = "", _
                                         Optional ByVal iフィールド名2 As String = "", _
                                         Optional ByVal i等号2 As String = "", _
                                         Optional ByVal i値2 As String = "") As String
        '2015-09-09 時刻を認識するようにカスタマイズ
        '2016-01-19 NULLを認識するようにカスタマイズ
        Dim nkey1 As String = i値1
        Dim nkey2 As String = i値2

        ' A value of "NULL" in any letter case is left unquoted, so passing "Is" as the operator
        ' yields, for example, "([x] Is NULL)".
        If "NULL" <> UCase(nkey1) Then
            nkey1 = "'" & Replace(nkey1, "'", "''") & "'"
        End If
        If "NULL" <> UCase(nkey2) Then
            nkey2 = "'" & Replace(nkey2, "'", "''") & "'"
        End If

        ' Without a joining word the second field's arguments are ignored. Otherwise
        ' ("A","=","1","Or","B","<>","x") gives "(([A] = '1') Or ([B] <> 'x'))".
        If “” = i結合条件 Then
            Return String.Format("([{0}] {1} {2})", iフィールド名1, Trim(i等号1), nkey1)
        Else
            Return String.Format("(([{0}] {1} {2}) {3} ([{4}] {5} {6}))", _
                                 iフィールド名1, Trim(i等号1), nkey1, Trim(i結合条件), iフィールド名2, Trim(i等号2), nkey2)
        End If
    End Function
    Public Function SQL_検索_任意のキー_Between(ByVal iフィールド名 As String, ByVal iKey1 As String, ByVal iKey2 As String) As String
        ' A field name beginning with an apostrophe is emitted as-is without brackets, so a quoted
        ' literal can be tested against the range.
        If "'" = Mid(iフィールド名, 1, 1) Then
            Return String.Format("({0} Between '{1}' And '{2}')", iフィールド名, Replace(iKey1, "'", "''"), Replace(iKey2, "'", "''"))
        Else
            Return String.Format("([{0}] Between '{1}' And '{2}')", iフィールド名, Replace(iKey1, "'", "''"), Replace(iKey2, "'", "''"))
        End If
    End Function
    Public Function SQL_検索_任意のキー_And結合(ByVal iフィールド名1 As String, ByVal iKey1 As String, ByVal iフィールド名2 As String, ByVal iKey2 As String) As String
        ' Both terms are equality tests combined with And inside a single pair of parentheses.
        Return String.Format("([{0}] = '{1}' And [{2}] = '{3}')", iフィールド名1, Replace(iKey1, "'", "''"), iフィールド名2, Replace(iKey2, "'", "''"))
    End Function

    Public Function SQL_検索_任意のキー_両方の範囲内(ByVal iフィールド名_開始日時 As String, ByVal iフィールド名_終了日時 As String, _
                                          ByVal i開始日時 As Date, ByVal i終了日時 As Date,
                                          Optional ByVal is日付のみ指定 As Boolean = True) As String
        Dim salkey = fc.d日付関係.西暦YMD(i開始日時)
        ' The end bound is extended to 23:59:59 of that day, with the string converted to a Date,
        ' so date-only searches include the whole final day.
        Dim saekey As Date = fc.d日付関係.西暦YMD(i終了日時) & " 23:59:59"
        ' When times matter, both bounds use minute precision, and the end loses the 23:59:59
        ' extension.
        If is日付のみ指定 = False Then
            salkey = fc.d日付関係.西暦YMDHM(i開始日時)
            saekey = fc.d日付関係.西暦YMDHM(i終了日時)
        End If
        ' Matches rows whose start or end lies in the range, or whose span contains the range
        ' start, which together cover every overlap with the range.
        Return String.Format("(([{0}] Between '{2}' And '{3}') Or ([{1}] Between '{2}' And '{3}') Or ('{2}' Between [{0}] And [{1}]))", iフィールド名_開始日時, iフィールド名_終了日時, salkey, fc.d日付関係.西暦YMDHMS(saekey))
    End Function
    ''' <summary>
    ''' 指定されているフィールドの日時部分を、指定されている年月日のデータを検索する
    ''' </summary>
    ''' <param name="iフィールド名">検索する対象のテーブル内のフィールドネーム</param>
    ''' <param name="i年月日">検索する年月日</param>
    Public Function SQL_検索_日時を年月日で絞込み(ByVal iフィールド名 As String, ByVal i年月日 As Date) As String
        ' CONVERT style 112 renders the value as yyyymmdd, so the first 8 characters are compared
        ' with the requested day's yyyymmdd text.
        Return String.Format("SUBSTRING(CONVERT(varchar, [{0}], 112), 1, 8) = '{1}'", iフィールド名, fc.d日付関係.__西暦YYYYMMDD_内部用(i年月日))
    End Function
    ''' <summary>
    ''' 指定されているフィールドの日時部分を年月にし、指定されている年月のデータを検索する
    ''' </summary>
    ''' <param name="iフィールド名">検索する対象のテーブル内のフィールドネーム</param>
    ''' <param name="i年月YYYYMM_Int">検索する年月</param>
    ''' <remarks>引数I年月YYYYMM_Intでも通る様に　データ型：Integer</remarks>
    Public Function SQL_検索_日時を年月YYYYMMで絞込み(ByVal iフィールド名 As String, ByVal i年月YYYYMM_Int As Integer) As String
        ' The first 6 characters of the style-112 text (yyyymm) are compared with the integer
        ' written as a quoted literal.
        Return String.Format("SUBSTRING(CONVERT(varchar, [{0}], 112), 1, 6) = '{1}'", iフィールド名, i年月YYYYMM_Int)
    End Function

End Module
