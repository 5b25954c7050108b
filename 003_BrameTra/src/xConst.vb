' Holds constants and a few computed values shared across the program: cutoff dates, year-month
' keys for fee revisions, button captions, alignment and state codes, control type names, file
' name parts, database type names and connection settings. Most members are compile-time
' constants. The exceptions are read-only properties and functions that read flags on fc on each
' call, so their results follow the current mode and are never cached. Get居住サービス_名称 and the
' caption built from it use the 課金名称 constants declared further down, which is allowed because
' module members can be referenced before their declaration.
Imports System.Drawing

Public Module xConst

    Public Const Const制度改正_開始日 As Date = #4/1/2018#

    Public Const Const制度改正_最終期限日 As Date = #4/30/2023#

    Public Const Const平成30年度4月報酬改定版_最終期限日 As Date = #3/31/2021#

    Public Const MAX_DATE As Date = #12/31/2099#

    ''' <summary>
    ''' Same value as Date.MinValue, which is also what an unassigned Date holds, so a Date that was
    ''' never set compares equal to this.
    ''' </summary>
    Public Const NULL_DATE As Date = #1/1/0001#

    Public Const Const制度改正_３級ヘルパーなど廃止_開始日 As Date = #4/1/2010#

    ''' <summary>
    ''' Each key is year times 100 plus month, so keys sort in time order as plain integers. Months
    ''' stay below 100, so any month of a later year is larger, and month 10 of a year exceeds month
    ''' 4 of that year by 6. A value built the same way can be compared with these using &lt; and
    ''' &gt;=.
    ''' </summary>
    Public Const Const平成26年度4月報酬改定_年月 As Integer = (2014 * 100) + 4
    Public Const Const平成27年度8月報酬改定_年月 As Integer = (2015 * 100) + 8
    Public Const Const平成28年度4月報酬改定_年月 As Integer = (2016 * 100) + 4
    Public Const Const平成28年度10月報酬改定_年月 As Integer = (2016 * 100) + 10
    Public Const Const平成29年度4月報酬改定_年月 As Integer = (2017 * 100) + 4
    Public Const Const平成30年度10月報酬改定_年月 As Integer = (2018 * 100) + 10

    Public Const Const平成31年度4月報酬改定_年月 As Integer = (2019 * 100) + 4
    Public Const Const令和元年度10月報酬改定_年月 As Integer = (2019 * 100) + 10

    Public Const Const令和02年度4月診療報酬改定_年月 As Integer = (2020 * 100) + 4

    Public Const Const令和03年度4月報酬改定_年月 As Integer = (2021 * 100) + 4

    Public Const WEEK_DUMMY_YMD As String = "2099-01-01"

    ''' <summary>
    ''' サービスプルダワ n:01 事業所名直接入力
    ''' </summary>
    Public Const FK_サービス事業所_事業所名直接入力専用 As String = "000000000000_0"

    ''' <summary>
    ''' 画面デフォルト情報：
    ''' </summary>
    Public Const NOT_KAKUTEI As String = " -- "

    ''' <summary>
    ''' 画面デフォルト情報：
    ''' </summary>
    Public Const NOP_JOTAI As String = ""

    ''' <summary>
    ''' FCーHelpDesk
    ''' </summary>
    Public Const URL_HELP_DESK As String = "http://rsup.net/crew/"
    Public Const URL_FC_HOME_居宅 As String = "http://www.support-center.example/support/1522.html"
    Public Const URL_FC_HOME_施設 As String = "http://www.support-center.example/support/1523.html"
    Public Const URL_FC_RENKEI_HOME As String = "http://www.support-center.example/"
    Public Const URL_DEVELOPER As String = "http://www.support-center.example/support/toremote.html"
    Public Const URL_RSUPPORT_V5 As String = "http://rc50.jp/example"

    ''' <summary>
    ''' テンプレート：帳票連携用ファイルの接頭辞定義
    ''' </summary>
    Public Const TEIKYOHYO_LINK_PREFIX As String = "pl_"
    Public Const TEIKYOHYO_SOTATU_FILE_PREFIX As String = "rp_"

    Public Const JISSEKI_LINK_PREFIX As String = "do_"
    Public Const JISSEKI_SOTATU_FILE_PREFIX As String = "rd_"

    ''' <summary>
    ''' テンプレート：帳票連携用ファイルの接尾辞
    ''' </summary>
    Public Const LINK_CTL_SUFFIX As String = "_ctl.txt"
    Public Const LINK_DAT_SUFFIX As String = ".dat"
    Public Const TEMPORARY_ENTRY_PREFIX As String = "temp_" '共有地管理に一意文字列を付与しておかないと、
    '管理ファイルの読み込み制御キーがぶつかる場合がある

    Public Const ENTRY_SUFFIX As String = "_entry.txt"
    Public Const OWNER_ENTRY_SUFFIX As String = "_owner_entry.txt"


    Public Const CSV_JISSEKI_FILE_NAME As String = "実績データ出力.CSV"

    'ボタン定数値定義====================================================================================
    Public Const 付帯サービス_ボタン_未設定 As String = "---"
    Public Const 付帯サービス_ボタン_該当 As String = "該当"

    ''' <summary>
    ''' "なし" is the caption in many groups below, so a caption alone does not tell which group it
    ''' belongs to; code that checks one also needs the group.
    ''' </summary>
    Public Const 加算_ボタン_欠員と超過_なし As String = "なし"
    Public Const 加算_ボタン_欠員と超過_定超 As String = "定員超過"
    Public Const 加算_ボタン_欠員と超過_人欠 As String = "職員欠員"
    ' ↓DBには値は出力されない定数値↓
    Public ReadOnly Property 加算_ボタン_欠員と超過_内部名称 As String
        Get '加算_ボタン_欠員と超過_内部名称
            ' Evaluated on every access, so the name follows the current Is施設系 flag. The two names
            ' share no common text, so code matching on this value should read the property rather
            ' than repeat one literal.
            If fc.Is施設系 Then
                Return "加減算M_人欠_定超"
            Else
                Return "対象_XX_減算指定"
            End If
        End Get
    End Property

    Public Const 加算_ボタン_療養食_経口など_内部名称 As String = "療養食・経口など"

    Public Const 加算_ボタン_療養食_経口など_なし As String = "なし"
    Public Const 加算_ボタン_療養食_経口など_療養食 As String = "療養食"
    Public Const 加算_ボタン_療養食_経口など_経口移行 As String = "経口移行"
    Public Const 加算_ボタン_療養食_経口など_経口維持Ⅰ As String = "経口維持Ⅰ"
    Public Const 加算_ボタン_療養食_経口など_経口維持Ⅱ As String = "経口維持Ⅱ"

    ''' <summary>
    ''' _サービス提供体制加算 010 特定事業所加算Ⅰ
    ''' </summary>
    Public Const 加算_ボタン_サービス提供体制強化_内部名称 As String = "対象_XX_サービス提供体制強化加算"


    Public Const 加算_ボタン_11特定事業所加算_なし As String = "なし"
    ''' <summary>
    ''' Ⅰ, Ⅱ and Ⅲ here are single Roman numeral characters, not ASCII letters, so a comparison with
    ''' "I" or "II" typed in ASCII does not match.
    ''' </summary>
    Public Const 加算_ボタン_11特定事業所加算_Ⅰ As String = "Ⅰ"
    Public Const 加算_ボタン_11特定事業所加算_Ⅱ As String = "Ⅱ"
    Public Const 加算_ボタン_11特定事業所加算_Ⅲ As String = "Ⅲ"


    ' 101 短期集中リハ加算(Ⅰ)
    Public Const 加算_ボタン_14短期集中リハ加算_なし As String = "なし"
    ''' <summary>
    ''' The １ and ３ are full-width digits, so the same caption typed with ASCII digits would not
    ''' compare equal.
    ''' </summary>
    Public Const 加算_ボタン_14短期集中リハ加算_1月以内 As String = "１月以内"
    Public Const 加算_ボタン_14短期集中リハ加算_3月以内 As String = "３月以内"


    Public Const 加算_ボタン_15個別機能訓練加算_なし As String = "なし"
    Public Const 加算_ボタン_15個別機能訓練加算_加算1 As String = "加算Ⅰ"
    Public Const 加算_ボタン_15個別機能訓練加算_加算2 As String = "加算Ⅱ"

    Public Const 加算_ボタン_16短期集中リハ加算_なし As String = "なし"
    Public Const 加算_ボタン_16短期集中リハ加算_1月以内 As String = "１月以内"
    Public Const 加算_ボタン_16短期集中リハ加算_3月以内 As String = "３月以内"
    ''' <summary>
    ''' Group 16 has a third non-empty caption that groups 14 and 64 lack; group 64 has only なし and
    ''' ３月以内.
    ''' </summary>
    Public Const 加算_ボタン_16短期集中リハ加算_3月超 As String = "３月超"

    Public Const 加算_ボタン_64短期集中リハ加算_なし As String = "なし"
    Public Const 加算_ボタン_64短期集中リハ加算_3月以内 As String = "３月以内"

    Public Const 加算_ボタン_訪問看護資格者区分_正看護師 As String = "正看護師"
    Public Const 加算_ボタン_訪問看護資格者区分_准看護師 As String = "准看護師"
    Public Const 加算_ボタン_訪問看護資格者区分_理学療法士 As String = "理学療法士"

    Public Const 加算_ボタン_サービス提供体制強化加算_なし As String = "なし"
    Public Const 加算_ボタン_サービス提供体制強化加算_Ⅰ As String = "Ⅰ"
    Public Const 加算_ボタン_サービス提供体制強化加算_Ⅱ As String = "Ⅱ"
    Public Const 加算_ボタン_サービス提供体制強化加算_Ⅲ As String = "Ⅲ"


    Public Const 加算_ボタン_認知症専門ケア_なし As String = "なし"
    Public Const 加算_ボタン_認知症専門ケア_Ⅰ As String = "Ⅰ"
    Public Const 加算_ボタン_認知症専門ケア_Ⅱ As String = "Ⅱ"

    Public Const 加算_ボタン_通所個別機能訓練_なし As String = "なし"
    Public Const 加算_ボタン_通所個別機能訓練_Ⅰ As String = "Ⅰ"
    Public Const 加算_ボタン_通所個別機能訓練_Ⅱ As String = "Ⅱ"

    'ボタン定数値定義====================================================================================

    Public Const BTN_TA_CENTER_CENTER As Integer = 0
    ''' <summary>
    ''' Nine alignment codes from 0 to 8 with CENTER_CENTER at 0, the default of an Integer, so an
    ''' alignment field never assigned reads as centered.
    ''' </summary>
    Public Const BTN_TA_LEFT_TOP As Integer = 1
    Public Const BTN_TA_LEFT_CENTER As Integer = 2
    Public Const BTN_TA_LEFT_BOTTOM As Integer = 3
    Public Const BTN_TA_CENTER_TOP As Integer = 4
    Public Const BTN_TA_CENTER_BOTTOM As Integer = 5
    Public Const BTN_TA_RIGHT_TOP As Integer = 6
    Public Const BTN_TA_RIGHT_CENTER As Integer = 7
    Public Const BTN_TA_RIGHT_BOTTOM As Integer = 8

    ''' <summary>
    ''' Four state codes from 0 to 3; an unassigned Integer field reads as BTN_BC_POP_UP.
    ''' </summary>
    Public Const BTN_BC_POP_UP As Integer = 0
    Public Const BTN_BC_PUSH_DOWN As Integer = 1
    Public Const BTN_BC_ON_FOCUS As Integer = 2
    Public Const BTN_BC_DISABLE As Integer = 3

    ''' <summary>
    ''' Each receive code is the matching send code plus 10, so value Mod 10 gives the same step (1,
    ''' 2 or 3) for both groups, and any value of 11 or more belongs to the receive group.
    ''' </summary>
    Public Const BTN_SOSIN_SYOKAI As Integer = 1
    Public Const BTN_SOSIN_JIKAI As Integer = 2
    Public Const BTN_SOSIN_SAIDO As Integer = 3
    Public Const BTN_JUSIN_SYOKAI As Integer = 11
    Public Const BTN_JUSIN_JIKAI As Integer = 12
    Public Const BTN_JUSIN_SAIDO As Integer = 13

    Public Const MYBUTTON_TYPE_PANEL As Integer = 0
    Public Const MYBUTTON_TYPE_BUTTON As Integer = 1
    Public Const MYBUTTON_TYPE_TOGGLE As Integer = 2

    ''' <summary>
    ''' Only three horizontal values, numbered differently from the BTN_TA set (RIGHT is 2 here, but
    ''' 6 to 8 there), so codes from the two sets cannot be swapped.
    ''' </summary>
    Public Const TEXT_ALIGNMENT_CENTER As Integer = 0
    Public Const TEXT_ALIGNMENT_LEFT As Integer = 1
    Public Const TEXT_ALIGNMENT_RIGHT As Integer = 2

    ''' <summary>
    ''' A4 and portrait are both False and A3 and landscape both True, so one Boolean holds paper
    ''' size and another holds orientation; these constants have no As clause, so their type comes
    ''' from the literal.
    ''' </summary>
    Public Const PRINTER_A4 = False
    Public Const PRINTER_A3 = True

    Public Const PRINTER_TATE = False
    Public Const PRINTER_YOKO = True

    '更新情報の保存
    Public Const DB_更新キー名 As String = "更新キー"
    Public Const DB_ログ更新情報 As String = "ログ更新情報"
    ''' <summary>
    ''' Measured in bytes, not characters.
    ''' </summary>
    Public Const DB_ログ情報_フィールドバイト長 As Integer = 1000

    ''' <summary>
    ''' Each value is a SQL Server data type name.
    ''' </summary>
    Public Const DB_属性_文字 As String = "varchar"
    Public Const DB_属性_数値 As String = "int"
    Public Const DB_属性_日付 As String = "datetime"
    Public Const DB_属性_FILESTREAM As String = "varbinary"
    Public Const DB_属性_更新キー As String = "uniqueidentifier"

    'コントロール種別---------------------------------------ここから----------------------

    Public Const CTL_Label As String = "Label"
    Public Const CTL_CheckBox As String = "CheckBox"
    Public Const CTL_RadioButton As String = "RadioButton"
    Public Const CTL_TextBox As String = "TextBox"
    Public Const CTL_MaskedTextBox As String = "MaskedTextBox"
    Public Const CTL_ComboBox As String = "ComboBox"
    Public Const CTL_Combo職員情報 As String = "Combo職員情報"    '文字入力式原紙を利用して作成
    Public Const CTL_Combo利用者情報 As String = "Combo利用者情報"    '文字入力式原紙を利用して作成
    Public Const CTL_Combo事業所情報 As String = "Combo事業所情報"    '文字入力式原紙を利用して作成
    Public Const CTL_Combo保険者情報 As String = "Combo保険者情報"    '文字入力式原紙を利用して作成
    Public Const CTL_Combo保険外サービス As String = "Combo保険外サービス"
    '  上記利用者情報を優先で、上記を利用したMyHistoryComboBoxは優先度を下げる
    Public Const CTL_MyHistoryCombo As String = "MyHistoryCombo"
    Public Const CTL_MyDate As String = "MyDate"
    Public Const CTL_MyTime As String = "MyTime"
    Public Const CTL_MyCalendar As String = "MyCalendar"
    Public Const CTL_MyTel As String = "MyTel"
    Public Const CTL_MyYubin As String = "MyYubin"
    '－－－－－－－－－－－－－－－ここから下は、未完成分
    Public Const CTL_Button As String = "Button"
    Public Const CTL_MyButton As String = "MyButton"
    Public Const CTL_TransTextBox As String = "TransTextBox"
    Public Const CTL_MyToggleList As String = "MyToggleList"
    Public Const CTL_My家族図_画面用 As String = "My家族図_画面用"
    Public Const CTL_MyNumeric As String = "MyNumeric"
    Public Const CTL_TrackBar As String = "TrackBar"
    'コントロール種別---------------------------------------ここまで----------------------

    Public Const 請求CSV_フォルダ名 As String = "請求temp"
    Public Const 請求CSV_給付管理票Prefix As String = "K"
    Public Const 請求CSV_明細書Prefix As String = "H"

    ''' <summary>
    ''' The folder part has no leading backslash and the drive part no trailing one, so joining them
    ''' needs a separator.
    ''' </summary>
    Public Const 請求CSV_伝送ドライブ As String = "C:\kaigo"
    Public Const 請求CSV_伝送フォルダ As String = "Kaigo_d\DataSend"
    Public Const 請求CSV_伝送フォルダPrefix_ISDN伝送 As String = "J"
    Public Const 請求CSV_伝送フォルダPrefix_インターネット伝送 As String = "KJ"

    Public Const 請求viewerExe名 As String = "請求viewer.exe"
    '@@@@＊＊＊＊＃＃＃＃％％％％＠＠＠＠
    '============================================================
    '----------------------ＤＢテーブル連関-----------------------
    '============================================================
    '----------------------ＤＢテーブル連関-----------------------
    ' テーブル５・２４ Ｃ５トリプレット定数値定義
    '2014/11/17  ＣＴＲＬより移行
    Public Const サービス種類_居住者 As Integer = 9
    Public Const 外出外泊_外泊中 As String = "[外泊中]："

    ''' <summary>
    ''' Returns 有料サービス only when Is居宅版固定 is set and either Is居宅支援モード or Isサービス提供モード is also set;
    ''' every other combination gives 居住サービス. The two middle branches return the same value, so
    ''' their order does not change the result.
    ''' </summary>
    Public Function Get居住サービス_名称() As String
        If fc.Is居宅版固定 Then
            If fc.Is居宅支援モード Then
                Return 課金名称_有料サービス
            ElseIf fc.Isサービス提供モード Then
                Return 課金名称_有料サービス
            Else
                Return 課金名称_居住サービス
            End If
        Else
            Return 課金名称_居住サービス
        End If
    End Function

    Public Function Get課金記録_ケア記録でのボタン名称() As String
        ' Wraps the current name, so in the 有料サービス case the caption is "続けて有料サービスを登録".
        Return "続けて" & Get居住サービス_名称() & "を登録"
    End Function

    Public Function 外出外泊_外泊中_文字色() As Color
        ' The three-argument FromArgb sets alpha to 255, so the color is fully opaque.
        Return Color.FromArgb(85, 85, 192)
    End Function

    Public Const 課金名称_有料サービス As String = "有料サービス"
    Public Const 課金名称_居住サービス As String = "居住サービス"

    '検索ウィンドウタイトルにて使用
    Public Const 課金名称_ケア記録検索用 As String = "居住・有料サービス"


    ''' <summary>
    ''' Integer.MinValue serves as the "no value" marker, so a real value equal to it cannot be told
    ''' apart from an empty one.
    ''' </summary>
    Public Const NULL_INT As Integer = Integer.MinValue
    ''' <summary>
    ''' Uses Integer.MinValue widened to Long, not Long.MinValue, so it equals NULL_INT when the two
    ''' are compared.
    ''' </summary>
    Public Const NULL_LONG As Long = Integer.MinValue
    Public Const NULL_DATE_YEAR As Integer = 1899

    ''' <summary>
    ''' SQLからDB定義を呼び出す
    ''' </summary>
    Public ReadOnly Property SQL_DEFINE_TEXT As String
        Get
            ' Chooses between the two names declared just below by Is施設系, read on every access.
            Return If(fc.Is施設系, SQL_DEFINE_TEXT_施設, SQL_DEFINE_TEXT_居宅)
        End Get
    End Property

    Public Const SQL_DEFINE_TEXT_居宅 As String = "CreateTable.SQL.V6_居宅版"
    Public Const SQL_DEFINE_TEXT_施設 As String = "CreateTable.SQL.V6_施設版"

    Public DB_PASSWORD As String = "<DB_PASSWORD>"
    ''' <summary>
    ''' A separate section name and password pair from DB_SECTION_NAME and DB_PASSWORD.
    ''' </summary>
    Public Const DB_SECTION_NAME_FCV2 As String = "MSDE"
    Public Const DB_PASSWORD_FCV2 As String = "<DB_PASSWORD_V2>"

    Public Const DB_SECTION_NAME As String = "MSEE"


    ''' <summary>
    ''' No As clause, so its type comes from the string literal.
    ''' </summary>
    Public Const BACKUP_FOLDER_NAME = "Backup"
    Public Const AzuketeBackupTaskBaseName As String = "BackupToAzuketeNet"

    ''' <summary>
    ''' A string, so it has to be compared with string IDs, not numbers.
    ''' </summary>
    Public Const 設定画面ID_取込_80 = "80"

End Module
