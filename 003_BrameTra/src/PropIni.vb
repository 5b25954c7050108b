' Wraps the program's ini settings as typed module-level properties and functions, so callers read
' and write options without handling keys or files. Every read funnels into GetString or GetInt,
' which pick a reader by file name (IniFc for the main file, IniMsg and IniColor for the message
' and color files) and yield an empty string or zero for any other name. Every write funnels into
' SetString, which refuses protected file names, skips unchanged values and persists through
' IniFc.PutString for the main file alone. Most options are stored as marker strings such as "1",
' "はい" or "0" and decoded by a comparison in the getter, so that comparison decides what a missing
' key means. A few members keep process state instead of ini state, and many debug flags are fixed
' constants or depend on the edition, the keyboard or the computer name.
Imports System.Drawing
Imports System.Net

Public Module PropIni

    ''' <summary>
    ''' Default file for nearly every accessor below. It is the sole name SetString writes through
    ''' and the sole name GetInt and GetLong read. GetString compares it with plain =, whereas the
    ''' message and color names are lowercased before comparison.
    ''' </summary>
    Public Const IniFileName As String = "veltaTix.ini"
    ''' <summary>
    ''' These three names are the files SetString refuses to write. The check lowercases both sides,
    ''' so any casing of these names is rejected. color.ini can still be read through GetString,
    ''' which routes it to IniColor.
    ''' </summary>
    Public Const ColorIniName As String = "color.ini"
    Public Const PropertyIniName As String = "property.ini"
    Public Const RenrakuIniName As String = "renrakuhyo.ini"
    Public Const サイドボタン_実績管理_居住利用 As String = "居住利用"
    ''' <summary>
    ''' Keyword shared by the getter and setter of PrintOption医療保険請求_様式四_Is公費の負担金額を記載_0円でも記載, so
    ''' both always address the same entry in the 印刷オプション section.
    ''' </summary>
    Private Const OptionName医療保険請求_様式四_Is公費の負担金額を記載_0円でも記載 As String = "医療保険請求_様式四_Is公費の負担金額を記載_0円でも記載"

    Public WriteRemovable As Boolean = False
    Private mDataSource As String = ""
    Private mDataBase As String = ""
    Private mIniTimeOut As Integer = 0
    Private mIsSetIniTimeOut As Boolean = False
    Private mIniPrintTextOnlyFile As Boolean = False
    Private mIsPrintTextOnlyFile As Boolean = False
    Public PrintTextFileName As String = ""

#Region "Sub設定"
    ''' <summary>
    ''' Central writer behind every setter in this module. It rejects protected file names, compares
    ''' the new value with the one currently stored, and writes to the main file through
    ''' IniFc.PutString only when the value changed. Callers that omit iniPath target IniFileName.
    ''' </summary>
    Public Sub SetString(section As String, keyword As String, value As String, Optional ByVal iniPath As String = IniFileName)
        Dim iniFullPath As String = fc.s文字関係.AddTail(fc.aシステム関係.実行時のEXEパス(), "\") & iniPath
        ' Protected names are compared after LCase on both sides. On a match, the attempt is
        ' reported through the output helper and logged with category "E", and the method returns
        ' before any read or write.
        If LCase(iniPath) = LCase(ColorIniName) Or LCase(iniPath) = LCase(PropertyIniName) Or LCase(iniPath) = LCase(RenrakuIniName) Then
            Dim msg As String = "書き換え不可のファイルに対し、書き換えようとしました。 - " & iniPath
            fc.aシステム関係._アウトプット(msg)
            ' Breaks into the debugger when fc._IsDebug is set, so an illegal write is noticed
            ' during development. Otherwise execution continues straight to the log entry.
            If fc._IsDebug Then Stop
            PutLog("E", "共通Ini SetString()", msg)
            Exit Sub
        End If

        ' Reading first lets the method skip a write whose value already matches. Repeated setter
        ' calls with the same value therefore leave the file untouched.
        Dim bf As String = GetString(section, keyword, iniPath)
        If bf = value Then
            'したがって書き換え無し
        Else
            ' Writes happen for the main file alone. Any other name that passed the protected-name
            ' guard reaches no writer and the call ends silently. Example: SetString("X", "k",
            ' "v", "Message.ini") reads the old value through IniMsg but stores nothing.
            If iniPath = IniFileName Then
                IniFc.PutString(section, keyword, value)
            End If
        End If
    End Sub
#End Region

#Region "Function取得"
    ''' <summary>
    ''' Reader behind almost every getter. It dispatches on the file name to one of three reader
    ''' objects and returns their text unchanged. An empty string is the common not-set signal that
    ''' the property getters below test against.
    ''' </summary>
    Public Function GetString(section As String, keyword As String, Optional ByVal iniPath As String = IniFileName) As String
        Dim iniFullPath As String = fc.s文字関係.AddTail(fc.aシステム関係.実行時のEXEパス(), "\") & iniPath
        Dim ret As String = ""
        ' The main file name is matched with plain =. The message and color file names are
        ' lowercased on both sides, so "COLOR.INI" and "color.ini" both reach IniColor.
        If iniPath = IniFileName Then
            ' Until the main reader object exists, the method answers with an empty string.
            ' Getters called that early therefore see their not-set default instead of failing.
            If IniFc Is Nothing Then Return ""
            ret = IniFc.GetString(section, keyword)
        ElseIf LCase(iniPath) = LCase("Message.ini") Then
            ret = IniMsg.GetString(section, keyword)
        ElseIf LCase(iniPath) = LCase("Color.ini") Then
            ret = IniColor.GetString(section, keyword)
        End If
        ' Any file name other than the three handled above falls through with ret still empty, so
        ' an unknown file reads exactly like an unset key.
        Return ret
    End Function
    ''' <summary>
    ''' Integer reader for the main file. Any other file name returns 0 without consulting a reader,
    ''' so integer options in other files cannot be read through this method.
    ''' </summary>
    Public Function GetInt(section As String, keyword As String, Optional ByVal iniPath As String = IniFileName) As Integer
        Dim iniFullPath As String = fc.s文字関係.AddTail(fc.aシステム関係.実行時のEXEパス(), "\") & iniPath
        If iniPath = IniFileName Then
            ' Unlike GetString, this branch has no IniFc Is Nothing check. It relies on the main
            ' reader having been created before the first integer read.
            Return IniFc.GetInt(section, keyword)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Long variant that still reads through IniFc.GetInt. The stored value is therefore limited to
    ''' the Integer range and then widened to Long. Other files give 0.
    ''' </summary>
    Public Function GetLong(section As String, keyword As String, Optional ByVal iniPath As String = IniFileName) As Long
        Dim iniFullPath As String = fc.s文字関係.AddTail(fc.aシステム関係.実行時のEXEパス(), "\") & iniPath
        If iniPath = IniFileName Then
            Return IniFc.GetInt(section, keyword)
        Else
            Return 0
        End If
    End Function
#End Region

#Region "IniFileごとの個別のProp"


#Region "MSEE"
    ''' <summary>データベースのサーバー名を取得する</summary>
    Public Property MSEE_ServerName() As String
        Get
            ' An empty ds key means the database server is this computer, and the getter
            ' substitutes the current computer name. One ini file copied between machines thus
            ' keeps pointing at whichever machine runs it.
            If "" = GetString("MSEE", "ds", IniFileName) Then
                Return UCase(fc.nネットワーク関係.コンピュータ名)
            Else
                ' The stored name is returned upper-cased. GetString runs a second time here
                ' instead of reusing the first result.
                Return UCase(GetString("MSEE", "ds", IniFileName))
            End If

        End Get
        Set(value As String)
            ' Setting the current computer name stores an empty string, which the getter maps back
            ' to the computer name. Example: on a machine named PC1, setting "pc1" clears ds, and
            ' a later read returns "PC1".
            If UCase(fc.nネットワーク関係.コンピュータ名) = UCase(value) Then '今使っているのと同じなら入れない
                SetString("MSEE", "ds", "", IniFileName)
            Else
                SetString("MSEE", "ds", value, IniFileName)
            End If
        End Set
    End Property

    ''' <summary>
    ''' MSEE_ServerNameがローカルサーバーかどうかを取得する
    ''' </summary>
    Public ReadOnly Property MSEE_ServerIsLocal() As Boolean
        Get
            ' Each use of MSEE_ServerName re-runs its getter and re-reads the ini. Because an
            ' unset key already resolves to the computer name, this whitespace test succeeds when
            ' the stored value is only blanks or the computer name itself is blank.
            If String.IsNullOrWhiteSpace(MSEE_ServerName) Then
                '空白の場合や、ヌルの場合はローカルとみなす
                Return True
            End If

            ' Common aliases for the local machine are accepted: "." exactly, and the other two
            ' without regard to case. The getter has already upper-cased the value, so "localhost"
            ' arrives as "LOCALHOST".
            If MSEE_ServerName = "." OrElse _
                    String.Equals(MSEE_ServerName, "(local)", StringComparison.OrdinalIgnoreCase) OrElse _
                    String.Equals(MSEE_ServerName, "localhost", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            'サーバー名とコンピュータ名の比較
            If String.Equals(MSEE_ServerName, fc.nネットワーク関係.コンピュータ名(), StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            ' Past the name checks, which also catch an unset key because the getter turned it
            ' into the computer name, only a literal IP address can still count as local. A host
            ' name other than this computer's is not resolved and ends as False.
            Dim serverIP As IPAddress = Nothing
            ' TryParse accepts IPv4 and IPv6 text. A value that is not an address fails here and
            ' falls through to the final False.
            If IPAddress.TryParse(MSEE_ServerName, serverIP) Then
                '127.0.0.1などのループバックIPアドレスの場合
                If IPAddress.IsLoopback(serverIP) Then
                    Return True
                End If

                '自分のIPアドレスとサーバー設定のIPアドレスが一致すればローカルとみなす
                Dim selfIPs As IPAddress() = Dns.GetHostAddresses(Dns.GetHostName())
                For Each selfIP As IPAddress In selfIPs
                    If serverIP.Equals(selfIP) Then
                        Return True
                    End If
                Next
            End If
            ' Anything that passed none of the checks, including another machine's name, is
            ' treated as a remote server.
            Return False
        End Get
    End Property

    ''' <summary>データベース名を取得する</summary>
    Public Property MSEE_DbName() As String
        Get
            ' The database name is upper-cased on read but written as given. The file may hold
            ' mixed case while callers always see capitals.
            Return UCase(GetString("MSEE", "db", IniFileName))
        End Get
        Set(value As String)
            SetString("MSEE", "db", value, IniFileName)
        End Set
    End Property
    ''' <summary>インスタンス名を取得する</summary>
    Public ReadOnly Property MSEE_InstanceName() As String
        Get
            ' Read-only with no setter, so the instance name changes only by editing the ini
            ' itself. Like the server and database names, it is returned upper-cased.
            Return UCase(GetString("MSEE", "instance", IniFileName))
        End Get
    End Property

    ''' <summary>遠隔会社時のログインでユーザー名を記憶は、はいかどうか</summary>
    Public Property IniLoginUserOption() As String
        Get
            ' Stored and returned as raw text. The getter applies no marker comparison, so callers
            ' interpret the value themselves.
            Return GetString("MSEE", "ユーザー名を記憶", IniFileName)
        End Get
        Set(value As String)
            SetString("MSEE", "ユーザー名を記憶", value, IniFileName)
        End Set
    End Property
    ''' <summary>遠隔会社時のユーザー名を取得する</summary>
    Public Property IniLoginUserSimei() As String
        Get
            ' Raw text in the MSEE section, written back through SetString, which skips the write
            ' when the name is unchanged.
            Return GetString("MSEE", "ユーザー氏名", IniFileName)
        End Get
        Set(value As String)
            SetString("MSEE", "ユーザー氏名", value, IniFileName)
        End Set
    End Property
    ''' <summary>遠隔会社時のユーザー名を取得する</summary>
    Public Property IniLoginUserName() As String
        Get
            ' Same raw-text pattern as the full name above, under its own key in the MSEE section.
            Return GetString("MSEE", "ユーザー名", IniFileName)
        End Get
        Set(value As String)
            SetString("MSEE", "ユーザー名", value, IniFileName)
        End Set
    End Property
    ''' <summary>遠隔会社時のログイン時のタイムアウトまでの秒数を取得する</summary>
    Public Property IniLoginTimeOut() As Integer
        Get
            ' Seconds before a login attempt times out, read as an integer from the main file
            ' through GetInt.
            Return GetInt("MSEE", "ログインタイムアウト秒数", IniFileName)
        End Get
        Set(value As Integer)
            ' A zero timeout is stored as an empty value rather than "0", so clearing the option
            ' empties the entry. Any other number reaches SetString through an implicit
            ' Integer-to-String conversion.
            If value = 0 Then
                SetString("MSEE", "ログインタイムアウト秒数", "", IniFileName)
            Else
                SetString("MSEE", "ログインタイムアウト秒数", value, IniFileName)
            End If
        End Set
    End Property
#End Region

#Region "起動時の座標"
    ''' <summary>
    ''' 起動時の座標を取得する
    ''' </summary>
    Public Property 起動時の座標() As System.Drawing.Point
        Get
            ' Both coordinates are read separately through GetInt and combined into a Point. Each
            ' axis comes from its own key in the 画面 section.
            Dim ret As New System.Drawing.Point(GetInt("画面", "X座標", IniFileName), GetInt("画面", "Y座標", IniFileName))
            Return ret
        End Get
        Set(value As System.Drawing.Point)
            ' The pair is rewritten only when either coordinate differs, and then both are written
            ' so X and Y come from the same save. Example: stored (100,50) and value (100,80) call
            ' SetString for both, and SetString itself skips the unchanged X.
            If GetInt("画面", "X座標", IniFileName) <> value.X OrElse _
                GetInt("画面", "Y座標", IniFileName) <> value.Y Then
                SetString("画面", "X座標", CStr(value.X), IniFileName)
                SetString("画面", "Y座標", CStr(value.Y), IniFileName)
            End If
        End Set
    End Property
#End Region

#Region "事業所連携"


#Region "国保連請求"

    ''' <summary>
    ''' Any non-empty value in the key counts as checked. The matching write-only property below
    ''' stores "1" or an empty string, so the two stay in step.
    ''' </summary>
    Public Function IsJigyosyoRenkeiJissekiDefaultCheck() As Boolean
        Dim ret As Boolean = False
        Dim bf As String = GetString("FC_CENTER", "実績受信時自動チェック", IniFileName)
        If "" <> bf Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Write-only counterpart of IsJigyosyoRenkeiJissekiDefaultCheck. Reading goes through that
    ''' function, not this property.
    ''' </summary>
    Public WriteOnly Property JigyosyoRenkeiJissekiDefaultCheck() As Boolean
        Set(value As Boolean)
            Dim bf As String
            If value Then
                bf = "1"
            Else
                bf = ""
            End If
            SetString("FC_CENTER", "実績受信時自動チェック", bf, IniFileName)
        End Set
    End Property

    ''' <summary>
    ''' Same presence test as the function above, for the 提供票 transmission default: text present
    ''' gives True, an empty entry gives False.
    ''' </summary>
    Public Function IsJigyosyoRenkeiDefaultSosinTeikyohyo() As Boolean
        Dim ret As Boolean
        Dim bf As String = GetString("FC_CENTER", "自動_提供票送信対象", IniFileName)
        ret = False
        If "" <> bf Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Stores "1" for True and clears the key for False, matching the presence test in
    ''' IsJigyosyoRenkeiDefaultSosinTeikyohyo.
    ''' </summary>
    Public WriteOnly Property JigyosyoRenkeiDefaultSosinTeikyohyo() As Boolean
        Set(value As Boolean)
            Dim bf As String
            If value Then
                bf = "1"
            Else
                bf = ""
            End If
            SetString("FC_CENTER", "自動_提供票送信対象", bf, IniFileName)
        End Set
    End Property

    ''' <summary>
    ''' Presence test for the 実績報告 transmission default, paired with the write-only property that
    ''' follows.
    ''' </summary>
    Public Function IsJigyosyoRenkeiDefaultSosinJisseki() As Boolean
        Dim ret As Boolean
        Dim bf As String = GetString("FC_CENTER", "自動_実績報告送信対象", IniFileName)
        ret = False
        If "" <> bf Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Clearing rather than writing "0" matters here: the paired reader treats any text, "0"
    ''' included, as True.
    ''' </summary>
    Public WriteOnly Property JigyosyoRenkeiDefaultSosinJisseki() As Boolean
        Set(value As Boolean)
            Dim bf As String
            If value Then
                bf = "1"
            Else
                bf = ""
            End If
            SetString("FC_CENTER", "自動_実績報告送信対象", bf, IniFileName)
        End Set
    End Property

#End Region

#Region "デバッグ"
    ''' <summary>
    ''' Reads the section spelled DEBUG in upper case, while most debug flags below use "Debug". Any
    ''' non-empty value enables it.
    ''' </summary>
    Public Function IsJigyosyoRenkeiDebug() As Boolean
        Dim ret As Boolean = False
        Dim bf As String = GetString("DEBUG", "事業所連携DEBUG", IniFileName)
        If "" <> bf Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' 国保連請求関係の印刷関係のオプションをデバッグで更に追加
    ''' 2009/2/10
    ''' </summary>
    Public ReadOnly Property IsDebug_請求画面の選択先へ出力ボタンを有効にする() As Boolean
        Get
            Dim ret As Boolean = False
            ' Looks in section "Debug", where any text in the key turns the flag on. There is no
            ' setter, so it is switched by editing the file.
            Dim bf As String = GetString("Debug", "請求画面の選択先へ出力ボタンを有効にする", IniFileName)
            If "" <> bf Then
                ret = True
            End If
            Return ret
        End Get
    End Property

#End Region

#Region "請求関連"
#Region "印刷"

    ''' <summary>
    ''' 請求オプション = でんそう君へ引継ぎで入力してください。
    ''' </summary>
    Public Property 請求オプション_でんそう君へ引継ぎ() As Boolean
        Get
            ' Stored as the word はい. The getter compares exactly, so "1" or any other text reads
            ' as False.
            Return "はい" = GetString("請求情報", "でんそう君へ引継ぎ", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                ' Writes はい for True and clears the key for False, the only two states the getter
                ' distinguishes.
                SetString("請求情報", "でんそう君へ引継ぎ", "はい", IniFileName)
            Else
                SetString("請求情報", "でんそう君へ引継ぎ", "", IniFileName)
            End If
        End Set
    End Property
    ''' <summary>
    ''' 請求オプション = TMSへ引継ぎで入力してください。
    ''' </summary>
    Public Property 請求オプション_TMSへ引継ぎ() As Boolean
        Get
            Return "はい" = GetString("請求情報", "TMSへ引継ぎ", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("請求情報", "TMSへ引継ぎ", "はい", IniFileName)
            Else
                SetString("請求情報", "TMSへ引継ぎ", "", IniFileName)
            End If
        End Set
    End Property
    ''' <summary>
    ''' 請求オプション = ファーストケア伝送へ引継ぎで入力してください。
    ''' </summary>
    Public Property 請求オプション_ファーストケア伝送へ引継ぎ() As Boolean
        Get
            ' Same はい convention as the two transfer options above, under its own key in 請求情報.
            Return "はい" = GetString("請求情報", "ファーストケア伝送へ引継ぎ", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("請求情報", "ファーストケア伝送へ引継ぎ", "はい", IniFileName)
            Else
                SetString("請求情報", "ファーストケア伝送へ引継ぎ", "", IniFileName)
            End If
        End Set
    End Property

    ''' <summary>
    ''' 伝送による請求について
    ''' </summary>
    Public Property 請求オプション_伝送による請求() As Boolean
        Get
            Return "はい" = GetString("請求情報", "伝送による請求", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("請求情報", "伝送による請求", "はい", IniFileName)
            Else
                SetString("請求情報", "伝送による請求", "", IniFileName)
            End If
        End Set
    End Property
    Public Property 請求オプション_インターネット請求() As Boolean
        Get
            ' Same はい convention, so a hand-edited "1" in this entry reads as False.
            Return "はい" = GetString("請求情報", "インターネット請求", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("請求情報", "インターネット請求", "はい", IniFileName)
            Else
                SetString("請求情報", "インターネット請求", "", IniFileName)
            End If
        End Set
    End Property
    Public Property 請求オプション_FDまたはMO() As String
        Get
            ' Drive text for floppy or MO output is stored and returned unchanged, with no
            ' validation here.
            Return GetString("請求情報", "FDまたはMO時のドライブ", IniFileName)
        End Get
        Set(value As String)
            SetString("請求情報", "FDまたはMO時のドライブ", value, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 請求オプション = MOに出力で入力してください。
    ''' </summary>
    Public Property 請求オプション_MOに出力() As Boolean
        Get
            ' Uses "1" as its marker, unlike the はい options above. Any value other than "1" reads
            ' as False.
            Return "1" = GetString("請求情報", "MOに出力", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("請求情報", "MOに出力", bf, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 請求オプション = CD-Rに出力で入力してください。
    ''' </summary>
    Public Property 請求オプション_CD_Rに出力() As Boolean
        Get
            Return "1" = GetString("請求情報", "CD-Rに出力", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("請求情報", "CD-Rに出力", bf, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 請求オプション = CD-R出力フォルダで入力してください。
    ''' </summary>
    Public Property 請求オプション_CD_R出力フォルダ() As String
        Get
            ' Output folder path for CD-R is kept verbatim. Its on/off switch is the separate
            ' "1"-marked CD-Rに出力 entry.
            Return GetString("請求情報", "CD-R出力フォルダ", IniFileName)
        End Get
        Set(value As String)
            SetString("請求情報", "CD-R出力フォルダ", value, IniFileName)
        End Set
    End Property
    Public Property 請求オプション_包括支援センター_FDまたはMO() As String
        Get
            ' Separate drive setting for 包括支援センター output, stored independently of 請求オプション_FDまたはMO
            ' under its own key.
            Return GetString("請求情報", "包括支援センター用FDまたはMO時のドライブ", IniFileName)
        End Get
        Set(value As String)
            SetString("請求情報", "包括支援センター用FDまたはMO時のドライブ", value, IniFileName)
        End Set
    End Property

    ''' <summary>国保連請求時にファイル分割するか確認するチェックボックスをデフォルトチェックに</summary>
    Public Property 請求オプション_ファイル分割() As Boolean
        Get
            ' Default for the file-splitting checkbox. It uses the はい marker like the transfer
            ' options, not the "1" marker of its neighbours.
            Return "はい" = GetString("請求情報", "FDまたはMO時のファイル分割", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("請求情報", "FDまたはMO時のファイル分割", "はい", IniFileName)
            Else
                SetString("請求情報", "FDまたはMO時のファイル分割", "", IniFileName)
            End If
        End Set
    End Property


    Public Property 請求オプション_委託先専門員番号の省略方法は空文字列() As Boolean
        Get
            Return "1" = GetString("請求情報", "委託先専門員番号の省略方法は空文字列", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("請求情報", "委託先専門員番号の省略方法は空文字列", bf, IniFileName)
        End Set

    End Property

    Public Property 請求オプション_小規模多機能版_医療系サービスと併用の時のみ医療費控除対象額を印刷() As Boolean
        Get
            Return "1" = GetString("請求情報", "小規模多機能版_医療系サービスと併用の時のみ医療費控除対象額を印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("請求情報", "小規模多機能版_医療系サービスと併用の時のみ医療費控除対象額を印刷", bf, IniFileName)
        End Set
    End Property
#End Region

#End Region
#End Region

#Region "FC_ACCESS_DEBUGの時のみにしか効かない"
    ''' <summary>
    ''' 時間調整 = 10:00　のレコードがあればその差分を全てのローカルサーバーの時間に加算する
    ''' </summary>
    Public Function 時間調整_分数() As Double
        ' The result starts at zero, so an empty or unparsable key leaves the adjustment at zero
        ' minutes.
        Dim defaultRet As Double = 0
        Dim bfTime As String = GetString("Debug", "当日の時間調整", IniFileName)
        If "" <> bfTime Then
            If IsDate(bfTime) Then
                ' Converts a clock time to minutes since midnight: "10:00" gives DateDiff(Minute,
                ' 0:00, 10:00) = 600, and "1:30" gives 90.
                defaultRet = DateDiff(DateInterval.Minute, CDate("0:00"), CDate(bfTime))
            End If
        End If
        Return defaultRet
    End Function
#End Region


#Region "居宅介護支援・実績"

    ''' <summary>
    ''' 加減算・表示順 = X を取得します。
    ''' </summary>
    Public Property 居宅介護支援_加減算_表示順() As Integer
        Get
            ' ToInt converts the stored text, so the value for an empty key is whatever ToInt
            ' yields. The setter writes the number back through CStr.
            Return ToInt(GetString("居宅介護支援", "加減算_表示順", IniFileName))
        End Get
        Set(value As Integer)
            SetString("居宅介護支援", "加減算_表示順", CStr(value), IniFileName)
        End Set
    End Property
#End Region

#Region "Color"
    ''' <summary>
    ''' Parses "R,G,B" text into a Color with the given alpha. Example: "200,110,160" with 255 gives
    ''' an opaque color with R=200, G=110, B=160. The text must have at least three comma-separated
    ''' parts because ary(1) and ary(2) are indexed directly; any extra parts are ignored.
    ''' </summary>
    Public Function ToRGB(s As String, 透明度 As Integer) As System.Drawing.Color
        Dim ary As String() = Split(s, ",")
        Dim ret As Color = Color.FromArgb(透明度, ToInt(ary(0)), ToInt(ary(1)), ToInt(ary(2)))
        Return ret
    End Function

    Public Function Get介護予防_文字色() As System.Drawing.Color
        ' No fallback here, so the color.ini entry must hold an R,G,B value for ToRGB to find
        ' three parts.
        Dim s As String = GetString("V3介護予防", "表示文字色", ColorIniName)

        Return ToRGB(s, 255)
    End Function

    Public Function Get他事業所_背景色() As System.Drawing.Color
        Dim s As String = GetString("V3他支援事業所", "背景色", ColorIniName)

        Return ToRGB(s, 255)
    End Function

    Public Function Get請求_選択不可色() As System.Drawing.Color
        Dim s As String = GetString("V3請求画面", "選択不可色", ColorIniName)

        Return ToRGB(s, 255)
    End Function
    Public Function Get請求_選択色() As System.Drawing.Color
        Dim s As String = GetString("V3請求画面", "選択色", ColorIniName)

        Return ToRGB(s, 255)
    End Function


    Public Function Get他社スケジュール_表面色() As System.Drawing.Color
        Dim s As String = GetString("V3他社スケジュール", "表面色", ColorIniName)
        ' Unlike the colors above, these schedule colors fall back to fixed RGB values when the
        ' color.ini entry is empty, so the file may omit them.
        If "" <> s Then
            Return ToRGB(s, 255)
        Else
            ' The three-argument FromArgb yields an opaque color with alpha 255, matching the
            ' alpha passed to ToRGB on the other branch.
            Return Color.FromArgb(230, 230, 230)
        End If
    End Function
    Public Function Get他社スケジュール_暗影色() As System.Drawing.Color
        Dim s As String = GetString("V3他社スケジュール", "暗影色", ColorIniName)
        If "" <> s Then
            Return ToRGB(s, 255)
        Else
            Return Color.FromArgb(200, 110, 160)
        End If
    End Function
    Public Function Get他社スケジュール_明影色() As System.Drawing.Color
        Dim s As String = GetString("V3他社スケジュール", "明影色", ColorIniName)
        If "" <> s Then
            Return ToRGB(s, 255)
        Else
            Return Color.FromArgb(223, 174, 202)
        End If
    End Function
    Public Function Get他社スケジュール_文字色() As System.Drawing.Color
        Dim s As String = GetString("V3他社スケジュール", "文字色", ColorIniName)
        If "" <> s Then
            Return ToRGB(s, 255)
        Else
            Return Color.FromArgb(200, 186, 200)
        End If
    End Function

    ''' <summary>
    ''' Same rule as the other colors without a fallback: the サービス計画 entry in color.ini must exist
    ''' with three parts.
    ''' </summary>
    Public Function Getサービス計画_基本情報未作成_文字色() As System.Drawing.Color
        Dim s As String = GetString("サービス計画", "基本情報未作成_表示文字色", ColorIniName)

        Return ToRGB(s, 255)
    End Function
    Public Function Getサービス計画_指示書未作成_マーク表示色() As System.Drawing.Color
        Dim s As String = GetString("サービス計画", "指示書未作成_マーク表示色", ColorIniName)

        Return ToRGB(s, 255)
    End Function
#End Region

#Region "サイドバー"
    ''' <summary>
    ''' Shared helpers for the sidebar slots: slot n is the key "n" in section サイドバー, so GetSideBar3
    ''' reads key "3".
    ''' </summary>
    Private Function getSideBar_Sub(op As String) As String
        Dim ret As String
        ret = GetString("サイドバー", op, IniFileName)
        Return ret
    End Function
    Private Sub setSideBar_Sub(op As String, value As String)
        SetString("サイドバー", op, value, IniFileName)
    End Sub
    ''' <summary>
    ''' Slots 1 to 6 each have a getter and setter pair that forwards its slot number to the helpers
    ''' above.
    ''' </summary>
    Public Function GetSideBar1() As String
        Dim ret As String
        ret = getSideBar_Sub("1")
        Return ret
    End Function
    Public Sub SetSideBar1(value As String)
        setSideBar_Sub("1", value)
    End Sub

    Public Function GetSideBar2() As String
        Dim ret As String
        ret = getSideBar_Sub("2")
        Return ret
    End Function
    Public Sub SetSideBar2(value As String)
        setSideBar_Sub("2", value)
    End Sub

    Public Function GetSideBar3() As String
        Dim ret As String
        ret = getSideBar_Sub("3")
        Return ret
    End Function
    Public Sub SetSideBar3(value As String)
        setSideBar_Sub("3", value)
    End Sub

    Public Function GetSideBar4() As String
        Dim ret As String
        ret = getSideBar_Sub("4")
        Return ret
    End Function
    Public Sub SetSideBar4(value As String)
        setSideBar_Sub("4", value)
    End Sub

    Public Function GetSideBar5() As String
        Dim ret As String
        ret = getSideBar_Sub("5")
        Return ret
    End Function
    Public Sub SetSideBar5(value As String)
        setSideBar_Sub("5", value)
    End Sub
    Public Function GetSideBar6() As String
        Dim ret As String
        ret = getSideBar_Sub("6")
        Return ret
    End Function
    Public Sub SetSideBar6(value As String)
        setSideBar_Sub("6", value)
    End Sub
#End Region


    ''' <summary>
    ''' Most print options from here on use "1" as the marker. The getter requires exactly "1", so a
    ''' hand-edited "yes" reads as False.
    ''' </summary>
    Public Property PrintOptionCalendar() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "カレンダー印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "カレンダー印刷", s, IniFileName)
        End Set
    End Property
    Public Property PrintOptionStamp() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者確認欄", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者確認欄", s, IniFileName)
        End Set
    End Property

    Public Property PrintOptionJigyosyaSuCopies() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "事業者数分印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "事業者数分印刷", s, IniFileName)
        End Set
    End Property

    Public Property PrintOptionJigyosyaSuSitei() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "事業者数分印刷指定", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "事業者数分印刷指定", s, IniFileName)
        End Set
    End Property
    Public Property PrintOptionKohi() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "公費情報", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "公費情報", s, IniFileName)
        End Set
    End Property
    Public Property PrintOptionJigyosyaOrderSitei() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "事業者順印刷指定", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "事業者順印刷指定", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' GetInt's result passes through mAdo.Null2Int before returning. The setter stores the number
    ''' as text through CStr.
    ''' </summary>
    Public Property PrintOptionAmikake() As Integer
        Get
            Return mAdo.Null2Int(GetInt("印刷オプション", "提供票網掛け指定", IniFileName))
        End Get
        Set(value As Integer)
            SetString("印刷オプション", "提供票網掛け指定", CStr(value), IniFileName)
        End Set
    End Property
    Public Property PrintOptionNotSyurui99() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "保険外サービスを印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "保険外サービスを印刷しない", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 作成日を印刷するかどうか True=印刷する False＝印刷しない
    ''' </summary>
    Public Property PrintSakuseibi() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "作成日を印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "作成日を印刷する", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 利用票・提供票では枠外作成年月日を印刷しない True=印刷しない　False=印刷する
    ''' </summary>
    Public Property PrintWakugaiSakuseibi() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用票・提供票では枠外作成年月日を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用票・提供票では枠外作成年月日を印刷しない", s, IniFileName)
        End Set
    End Property

    ''' <summary>
    ''' 担当者専門員番号を印刷しないかどうか True=印刷しない False=印刷する
    ''' </summary>
    Public Property PrintOptionSenmon() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "担当者専門員番号を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "担当者専門員番号を印刷しない", s, IniFileName)
        End Set
    End Property

    Public Property Print月一サービス_実回数印刷() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "予防実回数印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防実回数印刷", s, IniFileName)
        End Set
    End Property

    Public Property Printカレンダ_認知症印刷抑止() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "カレンダ内に認知症を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "カレンダ内に認知症を印刷しない", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 性別を印刷しないかを取得します。
    ''' </summary>
    Public Property Print性別表示しない() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "性別表示しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "性別表示しない", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 訪問・通い・宿泊を印刷する　を取得します。
    ''' </summary>
    Public Property Print小多機能サービス種別表示() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用／提供票に訪問・通い・宿泊を表示", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用／提供票に訪問・通い・宿泊を表示", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' Shares the key Program/自動バージョンアップ確認しない with Is自動バージョンアップ確認しない further down. This getter
    ''' needs exactly "1", while that one accepts any text, so a value like "yes" reads True there
    ''' and False here.
    ''' </summary>
    Public Property IsFTPによる自動バージョンアップを行わない() As Boolean
        Get
            Return "1" = GetString("Program", "自動バージョンアップ確認しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("Program", "自動バージョンアップ確認しない", s, IniFileName)
        End Set
    End Property

#Region "CSV出力"

    ''' <summary>ユーザーに尋ねてもらう。</summary>
    Public Property CSV出力_実績データ_サービス種類() As String
        Get
            ' Free-text selection of service kinds for the 実績 CSV export, stored and returned
            ' verbatim.
            Return GetString("CSVオプション", "サービス種類選択", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "サービス種類選択", value, IniFileName)
        End Set
    End Property

    ''' <summary>ユーザーに尋ねない。</summary>
    Public Property CSV出力_実績データ_利用者タイプ() As Integer
        Get
            ' An empty key returns 2 instead of going through ToInt, so the unset case has a
            ' defined value. Otherwise the stored text is converted.
            If "" = GetString("CSVオプション", "居宅・予防", IniFileName) Then
                Return 2 'すべて
            Else
                Return ToInt(GetString("CSVオプション", "居宅・予防", IniFileName))
            End If
        End Get
        Set(value As Integer)
            SetString("CSVオプション", "居宅・予防", CStr(value), IniFileName)
        End Set
    End Property
    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_期間指定() As Boolean
        Get
            ' The CSV filter switches from here on are presence flags: any text means on, and the
            ' setters write "1" or clear the key.
            Return "" <> GetString("CSVオプション", "期間指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "期間指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "期間指定", "", IniFileName)
            End If
        End Set
    End Property

    ''' <summary>ユーザーに尋ねない。</summary>
    Public Property CSV出力_実績データ_指定年月() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "年月指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "年月指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "年月指定", "", IniFileName)
            End If
        End Set
    End Property
    Public Property CSV出力_実績データ_年月() As String
        Get
            ' Year-month text is returned as stored, with no format check.
            Return GetString("CSVオプション", "年月", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "年月", value, IniFileName)
        End Set
    End Property

    Public Property CSV出力_実績データ_期間数() As Integer
        Get
            ' Number of periods, converted from text with ToInt and stored back through CStr.
            Return ToInt(GetString("CSVオプション", "期間数", IniFileName))
        End Get
        Set(value As Integer)
            SetString("CSVオプション", "期間数", CStr(value), IniFileName)
        End Set
    End Property


    ''' <summary>ユーザーに尋ねない</summary>
    Public Property CSV出力_実績データ_指定期日() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "期日指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "期日指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "期日指定", "", IniFileName)
            End If
        End Set
    End Property

    Public Property CSV出力_実績データ_指定期日_開始年月日() As Date
        Get
            ' isNullDate screens the stored text first. When it reports no date, the property
            ' returns Nothing, which for a Date is its default value of 0001-01-01 midnight.
            If Not isNullDate(GetString("CSVオプション", "開始日", IniFileName)) Then
                Return DateJp.CDate(GetString("CSVオプション", "開始日", IniFileName))
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date)
            ' Written in the form produced by fc.d日付関係.和暦YMD, which the getter reads back with
            ' DateJp.CDate.
            SetString("CSVオプション", "開始日", fc.d日付関係.和暦YMD(value), IniFileName)
        End Set
    End Property
    Public Property CSV出力_実績データ_指定期日_終了年月日() As Date
        Get
            If Not isNullDate(GetString("CSVオプション", "終了日", IniFileName)) Then
                Return DateJp.CDate(GetString("CSVオプション", "終了日", IniFileName))
            Else
                Return Nothing
            End If
        End Get
        Set(value As Date)
            SetString("CSVオプション", "終了日", fc.d日付関係.和暦YMD(value), IniFileName)
        End Set
    End Property

    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_利用者有効性_有無() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "有効・無効指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "有効・無効指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "有効・無効指定", "", IniFileName)
            End If
        End Set
    End Property

    ''' <summary>指定していない場合、「すべて」と返します。</summary>
    Public Property CSV出力_実績データ_利用者有効性_文字() As String
        Get
            ' Returns the stored text as it is, without substituting any default. The same holds
            ' for the other _文字 filter properties in this region.
            Return GetString("CSVオプション", "有効・無効", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "有効・無効", value, IniFileName)
        End Set
    End Property

    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_要介護度_有無() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "要介護度指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "要介護度指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "要介護度指定", "", IniFileName)
            End If
        End Set
    End Property


    ''' <summary>指定していない場合、「すべて」と返します。</summary>
    Public Property CSV出力_実績データ_要介護度_文字() As String
        Get
            Return GetString("CSVオプション", "要介護度", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "要介護度", value, IniFileName)
        End Set
    End Property

    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_保険者_有無() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "保険者指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "保険者指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "保険者指定", "", IniFileName)
            End If
        End Set
    End Property
    ''' <summary>指定していない場合、「すべて」と返します。</summary>
    Public Property CSV出力_実績データ_保険者_文字() As String
        Get
            Return GetString("CSVオプション", "保険者", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "保険者", value, IniFileName)
        End Set
    End Property

    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_利用者_有無() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "利用者指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "利用者指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "利用者指定", "", IniFileName)
            End If
        End Set
    End Property
    ''' <summary>指定していない場合、「すべて」と返します。</summary>
    Public Property CSV出力_実績データ_利用者_文字() As String
        Get
            Return GetString("CSVオプション", "利用者", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "利用者", value, IniFileName)
        End Set
    End Property

    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_性別_有無() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "性別指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "性別指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "性別指定", "", IniFileName)
            End If
        End Set
    End Property
    ''' <summary>指定していない場合、「すべて」と返します。</summary>
    Public Property CSV出力_実績データ_性別_文字() As String
        Get
            Return GetString("CSVオプション", "性別", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "性別", value, IniFileName)
        End Set
    End Property


    ''' <summary>指定している場合はTrue　していない場合はFalseを返す。</summary>
    Public Property CSV出力_実績データ_事業所_有無() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "事業所指定", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("CSVオプション", "事業所指定", "1", IniFileName)
            Else
                SetString("CSVオプション", "事業所指定", "", IniFileName)
            End If
        End Set
    End Property
    ''' <summary>指定していない場合、「すべて」と返します。</summary>
    Public Property CSV出力_実績データ_事業所_文字() As String
        Get
            Return GetString("CSVオプション", "事業所", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "事業所", value, IniFileName)
        End Set
    End Property

    Public Property CSV出力_実績データ_ソート1_フィールド名() As String
        Get
            ' Field name for the first CSV sort level, stored verbatim. Each of the three levels
            ' has a name property and an order property.
            Return GetString("CSVオプション", "ソート１", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "ソート１", value, IniFileName)
        End Set
    End Property

    Public Property CSV出力_実績データ_ソート1_ソート順() As en.ソート順
        Get
            ' Direction is stored as presence: any text means descending and an empty key means
            ' ascending, so ascending is the default.
            If "" <> GetString("CSVオプション", "ソート１昇順・降順", IniFileName) Then
                Return en.ソート順.降順
            Else
                Return en.ソート順.昇順
            End If
        End Get
        Set(value As en.ソート順)
            ' Only 降順 writes "1". Every other enum value, 昇順 included, clears the key.
            If value = en.ソート順.降順 Then
                SetString("CSVオプション", "ソート１昇順・降順", "1", IniFileName)
            Else
                SetString("CSVオプション", "ソート１昇順・降順", "", IniFileName)
            End If
        End Set
    End Property

    Public Property CSV出力_実績データ_ソート2_フィールド名() As String
        Get
            Return GetString("CSVオプション", "ソート２", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "ソート２", value, IniFileName)
        End Set
    End Property

    Public Property CSV出力_実績データ_ソート2_ソート順() As en.ソート順
        Get
            If "" <> GetString("CSVオプション", "ソート２昇順・降順", IniFileName) Then
                Return en.ソート順.降順
            Else
                Return en.ソート順.昇順
            End If
        End Get
        Set(value As en.ソート順)
            If value = en.ソート順.降順 Then
                SetString("CSVオプション", "ソート２昇順・降順", "1", IniFileName)
            Else
                SetString("CSVオプション", "ソート２昇順・降順", "", IniFileName)
            End If
        End Set
    End Property

    Public Property CSV出力_実績データ_ソート3_フィールド名() As String
        Get
            Return GetString("CSVオプション", "ソート３", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "ソート３", value, IniFileName)
        End Set
    End Property
    Public Property CSV出力_実績データ_ソート3_ソート順() As en.ソート順
        Get
            If "" <> GetString("CSVオプション", "ソート３昇順・降順", IniFileName) Then
                Return en.ソート順.降順
            Else
                Return en.ソート順.昇順
            End If
        End Get
        Set(value As en.ソート順)
            If value = en.ソート順.降順 Then
                SetString("CSVオプション", "ソート３昇順・降順", "1", IniFileName)
            Else
                SetString("CSVオプション", "ソート３昇順・降順", "", IniFileName)
            End If
        End Set
    End Property
#End Region

    Public Property Is特定集中減算_申請中を含む() As Boolean
        Get
            ' Presence flag in 印刷オプション: any non-empty text reads True, and the setter writes "1"
            ' or clears the key.
            Return "" <> GetString("印刷オプション", "運営減算印刷申請中", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("印刷オプション", "運営減算印刷申請中", "1", IniFileName)
            Else
                SetString("印刷オプション", "運営減算印刷申請中", "", IniFileName)
            End If
        End Set
    End Property
    Public Property Is自動バージョンアップ確認しない() As Boolean
        Get
            ' Presence test on the same key that IsFTPによる自動バージョンアップを行わない reads with an exact "1";
            ' writes through either property affect both.
            Return "" <> GetString("Program", "自動バージョンアップ確認しない", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("Program", "自動バージョンアップ確認しない", "1", IniFileName)
            Else
                SetString("Program", "自動バージョンアップ確認しない", "", IniFileName)
            End If
        End Set
    End Property

    ''' <summary>
    ''' FAXの送付先
    ''' </summary>
    Public ReadOnly Property FAX連絡票_送付先() As String
        Get
            ' The FAX sheet recipient, address and phone are literal constants rather than ini
            ' entries, so changing them means changing code.
            Return "株式会社　見本商会"
        End Get
    End Property
    ''' <summary>
    ''' FAXの送付先住所
    ''' </summary>
    Public ReadOnly Property FAX連絡票_住所() As String
        Get
            Return "〒000-0000 東京都架空区見本町１－１－１ 見本ビル１階"
        End Get
    End Property
    ''' <summary>
    ''' FAXの送付先電話番号
    ''' </summary>
    Public ReadOnly Property FAX連絡票_TEL() As String
        Get
            Return "000-000-0000"
        End Get
    End Property

    ''' <summary>保存確認メッセージ非表示の場合にTrue</summary>
    Public Property Is保存確認メッセージなし() As Boolean
        Get
            ' Presence flag: any text in 画面/保存確認メッセージなし reads True, and the setter writes "1" or
            ' clears the key.
            Return "" <> GetString("画面", "保存確認メッセージなし", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("画面", "保存確認メッセージなし", s, IniFileName)
        End Set
    End Property

    ''' <summary>タブボタンで移動する場合にデフォルトで一覧表示ページに行くのはTrue</summary>
    Public Property Isタブボタンのデフォルト移動先は一覧表示() As Boolean
        Get
            Return "" <> GetString("画面", "タブボタンのデフォルト移動先は一覧表示", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("画面", "タブボタンのデフォルト移動先は一覧表示", s, IniFileName)
        End Set
    End Property

    ''' <summary>印刷画面で実績報告記入欄を印刷する場合True</summary>
    Public Property Is印刷_実績報告記入欄あり() As Boolean
        Get
            ' Presence flag unlike the "1"-exact print options above: any text in the key reads
            ' True.
            Return "" <> GetString("印刷オプション", "実績報告記入欄あり", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "実績報告記入欄あり", s, IniFileName)
        End Set
    End Property

    ''' <summary>印刷画面で提供票を時間順で印刷する場合True</summary>
    Public Property Is印刷_提供票_事業所_時間順() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "提供票_事業所_時間順", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "提供票_事業所_時間順", s, IniFileName)
        End Set
    End Property

    Public Property 画面_日常業務_デイスケジュール_表示順() As String
        Get
            ' Display order for the day schedule screen is stored and returned verbatim, with no
            ' fallback.
            Dim ret As String = GetString("画面", "デイスケジュール_表示順", IniFileName)
            Return ret
        End Get
        Set(value As String)
            SetString("画面", "デイスケジュール_表示順", value, IniFileName)
        End Set
    End Property

    Public Property PrintOption日常業務_デイスケジュール_タイトル() As String
        Get
            Dim bf As String = GetString("印刷オプション", "日常業務_デイスケジュール", IniFileName)
            ' An empty entry falls back to the built-in title. The setter writes whatever it
            ' receives, and an empty string therefore restores the fallback.
            If "" = bf Then bf = "利用者日別サービス予定表"
            Return bf
        End Get
        Set(value As String)
            SetString("印刷オプション", "日常業務_デイスケジュール", value, IniFileName)
        End Set
    End Property

    Public Property PrintOption日常業務_デイスケジュール_印刷開始時間() As String
        Get
            Dim bf As String = GetString("印刷オプション", "日常業務_デイスケジュール_印刷開始時間", IniFileName)
            ' The default start time text "8 時" is used when the entry is empty. The value is
            ' text, not a number.
            If "" = bf Then bf = "8 時"
            Return bf
        End Get
        Set(value As String)
            SetString("印刷オプション", "日常業務_デイスケジュール_印刷開始時間", value, IniFileName)
        End Set
    End Property
    Public Property PrintOption利用提供票別表_印刷部数() As Integer
        Get
            ' Copies are clamped to at least one on both read and write. Example: a stored 0 or a
            ' negative number reads as 1, and setting 0 stores "1".
            Return System.Math.Max(1, GetInt("印刷オプション", "利用提供票別表_印刷部数", IniFileName))
        End Get
        Set(value As Integer)
            SetString("印刷オプション", "利用提供票別表_印刷部数", CStr(System.Math.Max(1, value)), IniFileName)
        End Set
    End Property

    Public Property PrintOption利用者請求書_支払い方法() As String
        Get
            Return GetString("印刷オプション", "利用者請求書_支払い方法", IniFileName)
        End Get
        Set(value As String)
            SetString("印刷オプション", "利用者請求書_支払い方法", value, IniFileName)
        End Set
    End Property
    Public Property PrintOption利用者請求書_Is請求金額0円でも印刷() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者請求書_請求金額0円でも印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者請求書_請求金額0円でも印刷", s, IniFileName)
        End Set
    End Property
    ''' <summary>ご利用日カレンダーを印刷するか否か</summary>
    Public Property PrintOption利用者請求書_ご利用日カレンダーを印刷する() As Boolean
        Get
            ' This option defaults to on: only an explicit "0" turns it off, so a missing key
            ' reads True.
            Return "0" <> GetString("印刷オプション", "ご利用日カレンダーを印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            ' False is written as "0" rather than cleared, because an empty key would read back as
            ' True.
            Dim s As String = "1"
            If Not value Then s = "0"
            SetString("印刷オプション", "ご利用日カレンダーを印刷する", s, IniFileName)
        End Set
    End Property
    ''' <summary>保険外のご利用日を印刷するか否か</summary>
    Public Property PrintOption利用者請求書_保険外のご利用日を印刷する() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "保険外のご利用日を印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "保険外のご利用日を印刷する", s, IniFileName)
        End Set
    End Property
    ''' <summary>ご利用日カレンダーを領収書に印刷するか否か</summary>
    Public Property PrintOption利用者請求書_ご利用日カレンダーを領収書にも印刷する() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "ご利用日カレンダーを領収書にも印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            ' Writes "0" for False, but the getter checks for "1", so both "0" and a missing key
            ' read False and the option defaults to off.
            SetString("印刷オプション", "ご利用日カレンダーを領収書にも印刷する", If(value, "1", "0"), IniFileName)
        End Set
    End Property
    Public Property PrintOption利用者請求書_領収日空欄元号印字() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者請求書_領収日空欄元号印字", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者請求書_領収日空欄元号印字", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption利用者請求書_税区分を印刷しない() As Boolean
        Get
            ' Written as "1" or an empty string through If(); only "1" reads True.
            Return GetString("印刷オプション", "利用者請求_税区分を印刷しない", IniFileName) = "1"
        End Get
        Set(value As Boolean)
            SetString("印刷オプション", "利用者請求_税区分を印刷しない", If(value, "1", ""), IniFileName)
        End Set
    End Property

    Public Property PrintOption医療保険請求_様式四_Is公費の負担金額を記載() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is公費の負担金額を記載", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is公費の負担金額を記載", s, IniFileName)
        End Set
    End Property
    ''' <summary>0円でも記載</summary>
    Public Property PrintOption医療保険請求_様式四_Is公費の負担金額を記載_0円でも記載() As Boolean
        Get
            ' Uses the keyword constant declared at the top of the module instead of a literal, so
            ' getter and setter cannot drift apart.
            Return "1" = GetString("印刷オプション", OptionName医療保険請求_様式四_Is公費の負担金額を記載_0円でも記載, IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", OptionName医療保険請求_様式四_Is公費の負担金額を記載_0円でも記載, s, IniFileName)
        End Set
    End Property
    ''' <summary>公費の実日数を強制記載</summary>
    Public Property PrintOption医療保険請求_様式四_Is公費の実日数を強制記載() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is公費の実日数を強制記載", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is公費の実日数を強制記載", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 訪問日に特殊記号を使用
    ''' </summary>
    Public Property PrintOption医療保険請求_様式四_Is訪問日に特殊記号を使用() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is訪問日に特殊記号を使用", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is訪問日に特殊記号を使用", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式四_Is公費単独で10割給付() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is公費単独で10割給付", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is公費単独で10割給付", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式四_Is自県分の給付割合を省略() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is自県分の給付割合を省略", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is自県分の給付割合を省略", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式二_Is保険者コードで請求() As Boolean
        Get
            ' Default-on option: an explicit "0" is the only value that reads False, and the
            ' setter writes "0" for False so that it is not read back as True.
            Return "0" <> GetString("印刷オプション", "医療保険請求_様式二_Is保険者コードで請求", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = "1"
            If Not value Then s = "0"
            SetString("印刷オプション", "医療保険請求_様式二_Is保険者コードで請求", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式二_Is保険者名で請求() As Boolean
        Get
            ' Counterpart to the code-based option above, but default-off, since it needs an
            ' explicit "1". The two keys are stored independently, so both can read True at once.
            Return "1" = GetString("印刷オプション", "医療保険請求_様式二_Is保険者名で請求", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式二_Is保険者名で請求", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式三_Is保険者名で請求() As Boolean
        Get
            ' For 様式三 the defaults are reversed relative to 様式二: requesting by insurer name is
            ' default-on here, and the code option below is default-off.
            Return "0" <> GetString("印刷オプション", "医療保険請求_様式三_Is保険者名で請求", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = "1"
            If Not value Then s = "0"
            SetString("印刷オプション", "医療保険請求_様式三_Is保険者名で請求", s, IniFileName)
        End Set
    End Property

    Public Property PrintOption医療保険請求_様式三_Is保険者コードで請求() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式三_Is保険者コードで請求", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式三_Is保険者コードで請求", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式三_Is保険者番号単位で集計() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式三_Is保険者番号単位で集計", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式三_Is保険者番号単位で集計", s, IniFileName)
        End Set
    End Property

    Public Property PrintOption医療保険請求_様式四_Is訪問日の記号を記載しない() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is訪問日の記号を記載しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is訪問日の記号を記載しない", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式四_Is保険種別が同じでも訪問開始年月日を区別する() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "医療保険請求_様式四_Is保険種別が同じでも訪問開始年月日を区別する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "医療保険請求_様式四_Is保険種別が同じでも訪問開始年月日を区別する", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption医療保険請求_様式四_Is訪問開始年月日変更時は変更後の訪問初日を記載する() As Boolean
        Get
            ' Default-on: a missing key reads True, and False is stored as "0".
            Return "0" <> GetString("印刷オプション", "医療保険請求_様式四_Is訪問開始年月日変更時は変更後の訪問初日を記載する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = "1"
            If Not value Then s = "0"
            SetString("印刷オプション", "医療保険請求_様式四_Is訪問開始年月日変更時は変更後の訪問初日を記載する", s, IniFileName)
        End Set
    End Property
    Public Property Is印刷_被保険者証_無効利用者を印刷しない() As Boolean
        Get
            ' Presence flag: any text in the key reads True, and the setter writes "1" or clears
            ' it.
            Return "" <> GetString("印刷オプション", "被保険者証_無効利用者を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "被保険者証_無効利用者を印刷しない", s, IniFileName)
        End Set
    End Property
    Public Property Is印刷_被保険者証_死亡した利用者を印刷しない() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "被保険者証_死亡した利用者を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "被保険者証_死亡した利用者を印刷しない", s, IniFileName)
        End Set
    End Property

    Public ReadOnly Property IsIniDebug() As Boolean
        Get
            ' Presence flag in Debug/Debug. There is no setter, so it is changed only by editing
            ' the ini.
            Return "" <> GetString("Debug", "Debug", IniFileName)
        End Get
    End Property

#Region "DEBUG"


#Region "問合せ処理"
#Region "サービス提供モード"
    ''' <summary>
    ''' ShiftキーとCtrlキーを押しながら起動するか、開発用PC限定
    ''' </summary>
    Public ReadOnly Property IsDebug_サービス提供モード() As Boolean
        Get
            ' For 施設系 editions, the result is True when Shift and Ctrl are both held at the moment
            ' of reading, or when the computer name matches one of the two listed names; the empty
            ' branches mean allowed and fall through to Return True. Other editions get True. The
            ' keyboard state is read each time, so the answer can change between calls.
            If fc.Is施設系 Then
                '施設系の場合、開発中には処理
                If My.Computer.Keyboard.ShiftKeyDown AndAlso My.Computer.Keyboard.CtrlKeyDown Then

                ElseIf "devhost-a.example" = LCase(fc.nネットワーク関係.コンピュータ名) Then

                ElseIf "second" = LCase(fc.nネットワーク関係.コンピュータ名) Then

                Else
                    Return False
                End If
                Return True
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' ShiftキーとCtrlキーを押しながら起動するか、開発用PC限定
    ''' </summary>
    Public ReadOnly Property IsDebug付帯サービスコンボ表示() As Boolean
        Get
            ' Same test as above without the edition check: Shift+Ctrl held during the read, or a
            ' listed computer name, gives True, and anything else returns False.
            If My.Computer.Keyboard.ShiftKeyDown AndAlso My.Computer.Keyboard.CtrlKeyDown Then

            ElseIf "devhost-a.example" = LCase(fc.nネットワーク関係.コンピュータ名) Then

            ElseIf "second" = LCase(fc.nネットワーク関係.コンピュータ名) Then

            Else
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' ShiftキーとCtrlキーを押しながら起動するか、開発用PC限定
    ''' </summary>
    Public ReadOnly Property IsDebug担当職員コンボ表示() As Boolean
        Get
            ' Identical rule to IsDebug付帯サービスコンボ表示, evaluated afresh on each read.
            If My.Computer.Keyboard.ShiftKeyDown AndAlso My.Computer.Keyboard.CtrlKeyDown Then

            ElseIf "devhost-a.example" = LCase(fc.nネットワーク関係.コンピュータ名) Then

            ElseIf "second" = LCase(fc.nネットワーク関係.コンピュータ名) Then

            Else
                Return False
            End If
            Return True
        End Get
    End Property
#End Region

    Public ReadOnly Property IsDebug保存直前に他のユーザ更新チェック() As Boolean
        Get
            ' Fixed True with no ini entry consulted, so this check cannot be disabled from the
            ' file.
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug利用者請求書CSV出力ボタン表示() As Boolean
        Get
            ' IsDebug利用者請求書一覧CSV出力 returns True, so OrElse short-circuits and the DEBUG key is not
            ' read. IsDebug利用者請求書CSV出力ボタン表示_個別 below exposes that key on its own.
            Return IsDebug利用者請求書一覧CSV出力 OrElse "" <> GetString("DEBUG", "利用者請求書CSV出力", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug利用者請求書CSV出力ボタン表示_個別() As Boolean
        Get
            Return "" <> GetString("DEBUG", "利用者請求書CSV出力", IniFileName)
        End Get
    End Property
#End Region

#Region "定数()"
#Region "ファーストケア最新公費判断"

    Public ReadOnly Property Is公費_中国残留邦人() As Boolean
        Get
            Return True '2008/04/01より 中国公費 26 終了
        End Get
    End Property
#End Region

#Region "平成20年5月のサービスコードから有効"
    Public ReadOnly Property Isサービスコード_平成20年5月以降() As Boolean
        Get
            ' Constant True like the other members in this region. None of them performs an ini
            ' lookup.
            Return True
        End Get
    End Property
#End Region

#Region "居宅支援計画プランの確定機能が完成している場合Trueを返します"
    Public ReadOnly Property Isプランの確定_完全版() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region
#End Region

#Region "実績にデータが有る場合にプランにデータを入れる処理キャンセル"
    Public ReadOnly Property IsDebug_実績からプラン() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "週間プランから週間計画時に前回週間計画からコピーする処理は無し"
    Public ReadOnly Property IsDebug_週間プランから週間計画() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region
#End Region

#Region "通常Iniファイル読込み"

    ''' <summary>VER・日付 起動ログを出力する場合に「1」の値を返す。</summary>
    Public ReadOnly Property IsLog出力あり() As Boolean
        Get
            ' Any non-empty text enables it, "1" included, since the getter tests presence rather
            ' than an exact value.
            Return "" <> GetString("LOG", "ログ出力", IniFileName)
        End Get
    End Property
#End Region

#Region "Propは作らない設定項目・特殊なもの"

#Region "付帯サービスコンボ項目"
    Public Function Get付帯サービス_コンボ項目(syurui As String, idx As Integer) As String
        ' Keys combine the kind and the index: syurui "11" and idx 3 give key 項目_11_3 in section
        ' 付帯サービス. No range check is made on idx.
        Return GetString("付帯サービス", "項目_" & syurui & "_" & CStr(idx), IniFileName)
    End Function
    Public Sub Set付帯サービス_コンボ項目(syurui As String, idx As Integer, value As String)
        SetString("付帯サービス", "項目_" & syurui & "_" & CStr(idx), value, IniFileName)
    End Sub
#End Region

#Region "担当職員管理コンボ項目"
    ''' <param name="idx">1～5を指定します。</param>
    Public Function Get担当職員管理_コンボ項目(idx As Integer) As String
        ' The key is 項目 plus the index, so idx 2 reads 項目2. The method itself accepts any integer.
        Return GetString("担当職員管理", "項目" & CStr(idx), IniFileName)
    End Function
    Public Sub Set担当職員管理_コンボ項目(idx As Integer, value As String)
        SetString("担当職員管理", "項目" & CStr(idx), value, IniFileName)
    End Sub
#End Region

#Region "日常業務"

    Public Property 支援経過記録_表示順() As String
        Get
            Return GetString("支援経過記録", "表示順", IniFileName)
        End Get
        Set(value As String)
            SetString("支援経過記録", "表示順", value, IniFileName)
        End Set
    End Property

    ''' <summary>2009/2</summary>
    Public Property 提供経過記録_表示順() As String
        Get
            Return GetString("提供経過記録", "表示順", IniFileName)
        End Get
        Set(value As String)
            SetString("提供経過記録", "表示順", value, IniFileName)
        End Set
    End Property

    Public Property 日常業務_報告連絡_表示順() As String
        Get
            Return GetString("日常業務_報告連絡", "表示順", IniFileName)
        End Get
        Set(value As String)
            SetString("日常業務_報告連絡", "表示順", value, IniFileName)
        End Set
    End Property

    Public Property 日常業務_FAX連絡票_都道府県出力() As String
        Get
            Return GetString("日常業務_FAX連絡票", "都道府県出力", IniFileName)
        End Get
        Set(value As String)
            SetString("日常業務_FAX連絡票", "都道府県出力", value, IniFileName)
        End Set
    End Property

    Public Property 日常業務_食事予定_抽出モード() As String
        Get
            Return GetString("日常業務_食事予定", "抽出モード", IniFileName)
        End Get
        Set(value As String)
            SetString("日常業務_食事予定", "抽出モード", value, IniFileName)
        End Set
    End Property

    Public Property 日常業務_食事予定_抽出リスト() As List(Of String)
        Get
            Dim ret As New List(Of String)
            ' The entry holds items joined by "<>", so "朝<>昼<>夕" becomes a three-item list. An
            ' empty entry still yields a list with one empty string, because Split on an empty
            ' string returns a single empty element.
            ret.AddRange(Split(GetString("日常業務_食事予定", "抽出リスト", IniFileName), "<>"))
            Return ret
        End Get
        Set(value As List(Of String))
            ' String.Join reverses the getter's Split. An empty list is stored as an empty string
            ' and comes back as one empty item, and an item containing "<>" splits into two on the
            ' next read.
            Dim s As String = String.Join("<>", value)
            SetString("日常業務_食事予定", "抽出リスト", s, IniFileName)
        End Set
    End Property

    Public Property 日常業務_食事予定_表示順() As String
        Get
            Return GetString("日常業務_食事予定", "表示順", IniFileName)
        End Get
        Set(value As String)
            SetString("日常業務_食事予定", "表示順", value, IniFileName)
        End Set
    End Property

    Public Property 日常業務_食事予定_表示項目リスト() As List(Of String)
        Get
            Dim ret As New List(Of String)
            ' Same "<>" list encoding as 抽出リスト, under the key 表示項目リスト.
            ret.AddRange(Split(GetString("日常業務_食事予定", "表示項目リスト", IniFileName), "<>"))
            Return ret
        End Get
        Set(value As List(Of String))
            Dim s As String = String.Join("<>", value)
            SetString("日常業務_食事予定", "表示項目リスト", s, IniFileName)
        End Set
    End Property

    Public Property 日常業務_食事予定_食事時間() As List(Of String)
        Get
            Dim ret As New List(Of String)
            ret.AddRange(Split(GetString("日常業務_食事予定", "食事時間", IniFileName), "<>"))
            Return ret
        End Get
        Set(value As List(Of String))
            Dim s As String = String.Join("<>", value)
            SetString("日常業務_食事予定", "食事時間", s, IniFileName)
        End Set
    End Property

#End Region


#End Region

#Region "計画書"
    Public Property 計画書_療養管理指導_控印刷() As String
        Get
            ' Raw text, not a Boolean, for the 療養管理指導 copy printing option; it is stored verbatim.
            Return GetString("計画書_療養管理指導", "控印刷", IniFileName)
        End Get
        Set(value As String)
            SetString("計画書_療養管理指導", "控印刷", value, IniFileName)
        End Set
    End Property

    Public Property 計画書_予防_利用者同意欄印刷() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "予防計画書_利用者同意欄印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防計画書_利用者同意欄印刷", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' True なら当日、Falseなら同月の月末にします。
    ''' </summary>
    Public Property 計画書_予防_週間計画表の作成日は当日() As Boolean
        Get
            ' Any non-empty text reads True, and the setter writes "1" or clears the key.
            Return "" <> GetString("印刷オプション", "予防計画書_週間計画表の作成日は当日", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防計画書_週間計画表の作成日は当日", s, IniFileName)
        End Set
    End Property


    Public Property 計画書_居宅_署名欄() As Integer
        Get
            ' Integer choice for the signature column, read through GetInt and written back
            ' through CStr.
            Return GetInt("印刷オプション", "計画書_居宅_署名欄", IniFileName)
        End Get
        Set(value As Integer)
            SetString("印刷オプション", "計画書_居宅_署名欄", CStr(value), IniFileName)
        End Set
    End Property
    Public Property 計画書_居宅_事業所用() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "計画書_居宅_事業所用", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "計画書_居宅_事業所用", s, IniFileName)
        End Set
    End Property
    ''' <summary>True＝記録者欄を設ける。False＝設けない</summary>
    Public Property 計画書_居宅_モニタリング記録者() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "計画書_居宅_モニタリング記録者", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "計画書_居宅_モニタリング記録者", s, IniFileName)
        End Set
    End Property
    Public Property 計画書_居宅_担当者会議出席者捺印() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "計画書_居宅_担当者会議出席者捺印", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "計画書_居宅_担当者会議出席者捺印", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 計画書2行中改ページしない
    ''' </summary>
    Public Property 計画書_計画書2行中改ページしない() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "計画書2行中改ページしない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "計画書2行中改ページしない", s, IniFileName)
        End Set
    End Property
    Public Property 計画書_居宅_署名欄計画書1のみ() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "計画書_居宅_署名欄計画書1のみ", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "計画書_居宅_署名欄計画書1のみ", s, IniFileName)
        End Set
    End Property

    Public Property 計画書_代筆者名_続柄欄を設ける() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "計画書_代筆者名_続柄欄を設ける", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "計画書_代筆者名_続柄欄を設ける", s, IniFileName)
        End Set
    End Property

    Public Property 計画書_予防_支援計画フォント大() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "予防_支援計画フォント大", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防_支援計画フォント大", s, IniFileName)
        End Set
    End Property

    Public Property 画面_居宅療養管理計画書_初期表示() As String
        Get
            Return GetString("画面", "居宅療養管理計画書", IniFileName)
        End Get
        Set(value As String)
            SetString("画面", "居宅療養管理計画書", value, IniFileName)
        End Set
    End Property
#End Region

#Region "訪問看護・・・計画書と計画報告書"
    ''' <summary>計画書に利用者宛</summary>
    Public Property 訪問看護計画書_利用者宛() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看計画書_利用者宛", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看計画書_利用者宛", s, IniFileName)
        End Set
    End Property
    ''' <summary>計画書に医師宛</summary>
    Public Property 訪問看護計画書_医師宛() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看計画書_医師宛", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看計画書_医師宛", s, IniFileName)
        End Set
    End Property
    ''' <summary>計画書にケアマネ宛</summary>
    Public Property 訪問看護計画書_ケアマネ宛() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看計画書_ケアマネ宛", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看計画書_ケアマネ宛", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 旧形式で計画報告書を印刷する場合にTrue
    ''' </summary>
    Public Property 訪問看護計画報告_国書式印刷() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看護計画報告_国書式印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看護計画報告_国書式印刷", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' ヘッダーを印刷しない時に　True
    ''' </summary>
    Public Property 訪問看護帳票_ヘッダーなし() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看護帳票_ヘッダーなし", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看護帳票_ヘッダーなし", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 計画書に事業所控え印刷　があるならＴｒｕｅ　無ければ False
    ''' </summary>
    Public Property 訪問看護計画報告_事業所控え印刷() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看護計画報告_事業所控え印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看護計画報告_事業所控え印刷", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' Backing field held only in memory. The 報告日 property below reads and writes this field and
    ''' never touches an ini file, so the value starts at the Date default in each process.
    ''' </summary>
    Private m訪問看護_報告書_報告日 As Date
    ''' <summary>
    ''' 初期表示　medical.ini
    ''' </summary>
    Public Property 訪問看護計画報告_報告日() As Date
        Get
            Return m訪問看護_報告書_報告日

        End Get
        Set(value As Date)
            m訪問看護_報告書_報告日 = value
        End Set
    End Property
    Public Property 訪問看護計画報告_計画書に何月分かを印刷する() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看護計画報告_計画書に何月分かを印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看護計画報告_計画書に何月分かを印刷する", s, IniFileName)
        End Set
    End Property

    Public Property 訪問看護計画報告_利用者の同意日署名捺印欄を設ける() As Boolean
        Get
            ' Inverted storage: the key records the opposite setting (印刷しない). An empty key means
            ' the signature section is printed, so the default is True, and any text in the key
            ' turns it off.
            Return "" = GetString("印刷オプション", "訪問看護計画報告_同意署名欄を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = "1"
            ' True clears the key and False writes "1", mirroring the inverted getter.
            If value Then s = ""
            SetString("印刷オプション", "訪問看護計画報告_同意署名欄を印刷しない", s, IniFileName)
        End Set
    End Property
    Public Property 訪問看護計画報告_代筆者名続柄代筆理由を設ける() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "代筆者名続柄代筆理由を設ける", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "代筆者名続柄代筆理由を設ける", s, IniFileName)
        End Set
    End Property
    Public Property 訪問看護計画報告_代筆者の続柄() As String
        Get
            Return GetString("印刷オプション", "訪問看護計画報告_代筆者の続柄", IniFileName)
        End Get
        Set(value As String)
            SetString("印刷オプション", "訪問看護計画報告_代筆者の続柄", value, IniFileName)
        End Set
    End Property
    Public Property 訪問看護計画報告_代筆理由() As String
        Get
            Return GetString("印刷オプション", "訪問看護計画報告_代筆理由", IniFileName)
        End Get
        Set(value As String)
            SetString("印刷オプション", "訪問看護計画報告_代筆理由", value, IniFileName)
        End Set
    End Property
    Public Property 訪問看護計画報告_指示書の発行元医師情報は印刷しない() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "訪問看護計画報告_指示書の発行元医師情報は印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "訪問看護計画報告_指示書の発行元医師情報は印刷しない", s, IniFileName)
        End Set
    End Property
    ''' <summary>
    ''' 通常宛となっている所を任意の値にします
    ''' </summary>
    Public Property 訪問看護計画報告_窓付き封筒_主治医宛敬称() As String
        Get
            ' An empty entry falls back to 様 as the honorific.
            Dim bf As String = GetString("印刷オプション", "訪問看護計画報告_窓付き封筒_主治医宛敬称", IniFileName)
            If "" <> bf Then
                Return bf
            Else
                Return "様"
            End If
        End Get
        Set(value As String)
            ' Setting an empty string stores 様 rather than clearing the key, so after a save the
            ' file holds an explicit honorific.
            Dim bf As String = "様"
            If "" <> value Then bf = value
            SetString("印刷オプション", "訪問看護計画報告_窓付き封筒_主治医宛敬称", bf, IniFileName)
        End Set
    End Property
#End Region

#Region "予防支援計画"
    Public Property 予防支援計画表_確認印印刷しない() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "予防支援計画表_確認印印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防支援計画表_確認印印刷しない", s, IniFileName)
        End Set
    End Property

    Public Property 予防支援計画表_A3印刷() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "予防支援計画表_A3印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防支援計画表_A3印刷", s, IniFileName)
        End Set
    End Property

    Public Property 予防支援計画表_A3行整列() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "予防支援計画表_A3行整列", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "予防支援計画表_A3行整列", s, IniFileName)
        End Set
    End Property
#End Region

#Region "バックアップ"
    ''' <summary>バックアップファイルのフォルダ名を取得する。</summary>
    Public Property バックアップファイル_フォルダ名() As String
        Get
            ' Both backup keys live in the section spelled Propgram, which is a different section
            ' from Program used by other members; entries must use that spelling to be found.
            Return GetString("Propgram", "バックアップファイルフォルダ", IniFileName)
        End Get
        Set(value As String)
            SetString("Propgram", "バックアップファイルフォルダ", value, IniFileName)
        End Set
    End Property
    ''' <summary>サーバーバックアップをするプログラムがあればそのパスを返します「FCserverBackup.exe」</summary>
    Public Property サーバーバックアッププログラムパス() As String
        Get
            Return GetString("Propgram", "サーバーバックアッププログラム", IniFileName)
        End Get
        Set(value As String)
            SetString("Propgram", "サーバーバックアッププログラム", value, IniFileName)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' In-memory flag for debug logging with no ini backing. It starts False in each process and is
    ''' changed by callers through the property below.
    ''' </summary>
    Private mIsDebug_ログ出力 As Boolean = False
    Public Property IsDebug_ログ出力() As Boolean
        Get
            Return mIsDebug_ログ出力
        End Get
        Set(value As Boolean)
            mIsDebug_ログ出力 = value
        End Set
    End Property

    Public ReadOnly Property IsDebug提供モード_プラン別表あり() As Boolean
        Get
            Return "" <> GetString("Debug", "提供モード_プラン別表あり", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug提供モード_他社スケジュール表示() As Boolean
        Get
            Return "" <> GetString("Debug", "提供モード_他社スケジュール表示", IniFileName)
        End Get
    End Property

    Public ReadOnly Property GetDebug特定集中減算一覧表_報告書_期間数() As Integer
        Get
            ' An empty key gives 6 periods. Any text is passed to ToInt, so the stored value
            ' decides the count directly.
            Dim bf As String = GetString("Debug", "特定集中減算一覧表_報告書_期間数", IniFileName)
            If "" <> bf Then
                Return ToInt(bf)
            End If
            Return 6
        End Get
    End Property


    Public ReadOnly Property IsDebugサービスコード_22_テキスト出力あり() As Boolean
        Get
            Return "" <> GetString("Debug", "サービスコード_22_テキスト出力あり", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' True＝通常通り　False＝施設系のみ実績集計票印刷ボタンを押す必要がある。 [2009/03/25 15:40:16] 
    ''' </summary>
    Public ReadOnly Property IsDebug実績集計票印刷ボタン() As Boolean
        Get
            ' For 施設系 editions the feature is enabled by any text in the Debug key. Other editions
            ' return True without reading the ini.
            If fc.Is施設系 Then
                Return "" <> GetString("Debug", "実績集計票印刷ボタン", IniFileName)
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 実績＞加算と減算で、施設系モードに入った場合に加算減算記録と加算減算一覧表の表示でなく、加算と表示　Trueで加算と減算　False 加算減算記録と加算減算一覧表
    ''' </summary>
    Public ReadOnly Property IsDebug実績_加算と表示() As Boolean
        Get
            ' Same edition rule as the member above: controlled by the ini for 施設系 editions, and
            ' True elsewhere. The two members after this one follow it too.
            If fc.Is施設系 Then
                Return "" <> GetString("Debug", "実績_加算と表示", IniFileName)
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebugサービス提供_療養指導タブ() As Boolean
        Get
            If fc.Is施設系 Then
                Return "" <> GetString("Debug", "サービス提供_療養指導タブ", IniFileName)
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug提供票印刷_サービス事業所_時間順() As Boolean
        Get
            If fc.Is施設系 Then
                Return "" <> GetString("Debug", "提供票印刷_サービス事業所_時間順", IniFileName)
            End If
            Return True
        End Get
    End Property


    Public Property Is提供票画面の実績回数の表示() As Boolean
        Get
            Return "" <> GetString("画面", "提供票画面の実績回数の表示", IniFileName)
        End Get
        Set(value As Boolean)
            ' IIf yields an Object holding "1" or "", which is converted implicitly to the String
            ' parameter.
            SetString("画面", "提供票画面の実績回数の表示", IIf(value, "1", ""), IniFileName)
        End Set
    End Property

#Region "利用者台帳・一覧"
    Public Property PrintOption利用者台帳_被保険者情報を印刷しない() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者台帳_被保険者情報を印刷しない", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者台帳_被保険者情報を印刷しない", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption利用者台帳_備考を画面の1行に合わせて印刷する() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者台帳_備考を画面の1行に合わせて印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者台帳_備考を画面の1行に合わせて印刷する", s, IniFileName)
        End Set
    End Property

    Public Property PrintOption利用者台帳_自社サービス提供なし() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者台帳_自社サービス提供なし", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者台帳_自社サービス提供なし", s, IniFileName)
        End Set
    End Property


    Public Property PrintOption利用者一覧_フリガナのかわりに独居などを印刷する() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "利用者一覧_フリガナのかわりに独居などを印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者一覧_フリガナのかわりに独居などを印刷する", s, IniFileName)
        End Set
    End Property

    Public Property PrintOption利用者一覧_対象月が誕生月の利用者のみ印刷する() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "利用者一覧_対象月が誕生月の利用者のみ印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用者一覧_対象月が誕生月の利用者のみ印刷する", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption利用者一覧_対象年月() As Integer
        Get
            ' Year-month kept as an integer through GetInt and CStr; the layout of the number is
            ' left to callers.
            Return GetInt("印刷オプション", "利用者一覧_対象年月", IniFileName)
        End Get
        Set(value As Integer)
            Dim s As String = CStr(value)
            SetString("印刷オプション", "利用者一覧_対象年月", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption利用者一覧_サービス種類() As Integer
        Get
            Return GetInt("印刷オプション", "利用者一覧_サービス種類", IniFileName)
        End Get
        Set(value As Integer)
            Dim s As String = CStr(value)
            SetString("印刷オプション", "利用者一覧_サービス種類", s, IniFileName)
        End Set
    End Property
    ''' <summary>週間計画書でサービス事業所名を印刷しない場合 True</summary>
    Public Property Is印刷_週間計画書_サービス事業所名なし() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "週間計画書_サービス事業所名なし", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "週間計画書_サービス事業所名なし", s, IniFileName)
        End Set
    End Property
    ''' <summary>週間計画書で、サービス提供時間　Trueで印刷する</summary>
    Public Property Is印刷_週間計画書_サービス提供時間あり() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "週間計画書_サービス提供時間あり", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "週間計画書_サービス提供時間あり", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption通所日付別_お便りノート_タイトル() As String
        Get
            Dim bf As String = GetString("印刷オプション", "通所日付別_お便りノート_タイトル", IniFileName)
            If "" = bf Then
                ' An empty entry falls back to the title お便りノート. The setter stores whatever it
                ' receives.
                bf = "お便りノート"
            End If
            Return bf
        End Get
        Set(value As String)
            SetString("印刷オプション", "通所日付別_お便りノート_タイトル", value, IniFileName)
        End Set
    End Property

    ''' <summary>通所日付別用で 右側にお便りノートを印刷したい場合にTrueを返します。</summary>
    Public Property Is印刷_通所日付別_右側にお便りノートを印刷() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "通所日付別_右側にお便りノートを印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "通所日付別_右側にお便りノートを印刷", s, IniFileName)
        End Set
    End Property
    ''' <summary>通所日付別用で 機能訓練記録の達成度を印刷したい場合にTrueを返します。</summary>
    Public Property Is印刷_通所日付別_機能訓練記録の達成度を印刷() As Boolean
        Get
            ' The key omits the 通所日付別_ prefix used by the neighbouring option, so this flag lives
            ' under 機能訓練記録の達成度を印刷.
            Return "1" = GetString("印刷オプション", "機能訓練記録の達成度を印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "機能訓練記録の達成度を印刷", s, IniFileName)
        End Set
    End Property

#End Region

#Region "連絡メール"
    ''' <summary>30日以前の送信メールを表示しないに設定されている場合にTrue</summary>
    Public Property Is連絡メール_30日以前の送信メールを表示しない() As Boolean
        Get
            Return "1" = GetString("連絡メール", "30日以前の送信メールを表示しない", IniFileName)

        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("連絡メール", "30日以前の送信メールを表示しない", s, IniFileName)
        End Set
    End Property
    Public Property Is連絡メール_30日以前の受信メールを表示しない() As Boolean
        Get
            Return "1" = GetString("連絡メール", "30日以前の受信メールを表示しない", IniFileName)

        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("連絡メール", "30日以前の受信メールを表示しない", s, IniFileName)
        End Set
    End Property
#End Region
    Public Property 印刷倍率() As String
        Get
            ' Print scale kept as text; no parsing happens here.
            Return GetString("印刷オプション", "印刷倍率", IniFileName)
        End Get
        Set(value As String)
            SetString("印刷オプション", "印刷倍率", value, IniFileName)
        End Set
    End Property

    Public Property PrintOption月間予定表印刷() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "月間予定表印刷", IniFileName)
        End Get
        Set(value As Boolean)
            If value Then
                SetString("印刷オプション", "月間予定表印刷", "1", IniFileName)
            Else
                SetString("印刷オプション", "月間予定表印刷", "", IniFileName)
            End If
        End Set
    End Property

#Region "利用者情報CSVに追加（2013/06/03）"
    Public Property Is利用者情報CSV出力_無効の利用者も出力する() As Boolean
        Get
            Return "1" = GetString("CSVオプション", "利用者情報CSV出力_無効の利用者も出力する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("CSVオプション", "利用者情報CSV出力_無効の利用者も出力する", bf, IniFileName)
        End Set
    End Property
    Public Property Is利用者情報CSV出力_UTF8() As Boolean
        Get
            Return "1" = GetString("CSVオプション", "利用者情報CSV出力_UTF8", IniFileName)

        End Get
        Set(value As Boolean)
            SetString("CSVオプション", "利用者情報CSV出力_UTF8", If(value, "1", ""), IniFileName)
        End Set
    End Property
#End Region
    Public ReadOnly Property IsDebug_利用者CSVデータ出力_キー付加() As Boolean
        Get
            ' The key name begins with an underscore, _利用者CSVデータ出力_キー付加, and must be written that
            ' way in the ini.
            Return "1" = GetString("Debug", "_利用者CSVデータ出力_キー付加", IniFileName)
        End Get
    End Property

    Public Property サーバーからのEXE最新更新日() As Date
        Get
            ' Read as free text. IsDate decides whether DateJp.CDate is attempted, and anything
            ' unparsable returns Nothing, the default Date value.
            Dim s As String = GetString("Program", "サーバーからのEXE最新更新日", IniFileName)
            If IsDate(s) Then
                Return DateJp.CDate(s)
            End If
            Return Nothing
        End Get
        Set(value As Date)
            ' Written through fc.d日付関係.西暦YMDHMS, so the stored text is Western-calendar with a
            ' time part, as the trailing note shows.
            Dim s As String = fc.d日付関係.西暦YMDHMS(value)    '2013/07/09で記録
            SetString("Program", "サーバーからのEXE最新更新日", s, IniFileName)
        End Set
    End Property

#End Region


#Region "利用提供票"

#Region "印刷"

    Public Property PrintOption利用提供票_福祉用具で商品名を印刷 As Boolean
        Get
            ' IsDebug_その他情報タブ表示 returns True, so AndAlso moves on and the result rests on the key
            ' holding exactly "1".
            Return IsDebug_その他情報タブ表示 AndAlso "1" = GetString("印刷オプション", "利用提供票_福祉用具で商品名を印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "利用提供票_福祉用具で商品名を印刷", s, IniFileName)

        End Set
    End Property

#End Region
#End Region

#Region "売掛入金管理"
#Region "請求"
    Public Property PrintOption売掛入金管理印刷_一覧表を連続印刷() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "売掛入金管理印刷_一覧表を連続印刷", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "売掛入金管理印刷_一覧表を連続印刷", s, IniFileName)
        End Set
    End Property
    Public Property PrintOption売掛入金管理印刷_一覧表で0円は印刷する() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "売掛入金管理印刷_一覧表で0円は印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then s = "1"
            SetString("印刷オプション", "売掛入金管理印刷_一覧表で0円は印刷する", s, IniFileName)
        End Set
    End Property

#End Region

#End Region


#Region "デバッグ"
    ''' <summary>
    ''' TMS対応版ではDEBUG=1の場合に多重起動を許可する通常は許可しない
    ''' </summary>
    Public ReadOnly Property IsDebug多重起動許可() As Boolean
        Get
            Return "1" = GetString("Debug", "多重起動許可", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' メール画面に行く時の警告メッセージを抑止するか
    ''' </summary>
    Public ReadOnly Property IsDebugメール警告メッセージ抑止() As Boolean
        Get
            Return "1" = GetString("Debug", "メール画面警告メッセージ抑止", IniFileName)
        End Get
    End Property
    ''' <summary>
    ''' でんそう君フォルダー情報を取得しない
    ''' </summary>
    Public ReadOnly Property IsDebugでんそう君フォルダ情報を取得しない() As Boolean
        Get
            Return "1" = GetString("Debug", "でんそう君フォルダ情報を取得しない", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_サーバーの時刻を参照しない() As Boolean
        Get
            Return "1" = GetString("Debug", "サーバーの時刻を参照しない", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_各種年月コンボ延長月数() As Integer
        Get
            ' ToInt converts the key and the result is capped at 99 months: "120" gives 99 and "6"
            ' gives 6. No lower bound is applied.
            Dim ret As Integer = ToInt(GetString("Debug", "各種年月コンボ延長月数", IniFileName))
            If 99 < ret Then
                ret = 99
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property IsDebugVer4請求対象年月6月分() As Boolean
        Get
            Return "1" = GetString("Debug", "請求対象年月6月分", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug中によるサービス提供モード移行不可() As Boolean
        Get
            ' Constant False, like the two restriction flags after it, so these flags cannot be
            ' turned on from the ini.
            Return False
        End Get
    End Property
    Public ReadOnly Property IsDebugVer4請求画面制限中() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsDebug認定調査_中間評価項目() As Boolean
        Get
            Return "" <> GetString("Debug", "認定調査_中間評価項目", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebugVer4初期値画面制限中() As Boolean
        Get
            Return False 'VER4.0 最初のアルテマニューボタンが不可の場合True
        End Get
    End Property
    Public ReadOnly Property IsDebug短期老健_新吹き出し() As Boolean
        Get
            Return True 'VER4.0　短期入所は在所しか対応してないが、吹き出しの使い分けで対応可能
        End Get
    End Property
    ''' <summary>
    ''' 新表コードに対応していない場合上記フラグがTrueだと職員削除は無し　初期値のフラグと異なった場合と思われる
    ''' </summary>
    Public ReadOnly Property IsDebugVer4アピックスさま職員削除() As Boolean
        Get
            Return "1" = GetString("Debug", "アピックスさま職員削除", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' システム日付のシンタックスチェックの抑止
    ''' </summary>
    Public ReadOnly Property IsDebug_システム日付形式チェックなし() As Boolean
        Get
            Return "1" = GetString("Debug", "システム日付形式チェックなし", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' デイスケジュール　サービス種類吹き出し
    ''' </summary>
    Public ReadOnly Property IsDebug_デイスケジュール_サービス種類吹き出し As Boolean
        Get
            Return "1" = GetString("Debug", "デイスケジュール_サービス種類吹き出し", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' Constant True with no ini lookup; many members below follow the same fixed pattern and
    ''' change only in code.
    ''' </summary>
    Public ReadOnly Property IsDebug_月間予定表印刷() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_New支援モード加減算設定画面() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_保険外随時単価設定可能() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_連絡票タブ表示() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_New利用者請求書一覧印刷() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_新版ガイドライン表示() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsProgram_バックアップ旧形式() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_実績一覧完全印刷対応() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_中山間利用者加算設定ダイアログ表示() As Boolean
        Get
            ' 施設系 editions get False regardless of the ini. Other editions need the Debug key to
            ' be exactly "1".
            If fc.Is施設系 Then
                Return False
            End If

            Return "1" = GetString("Debug", "中山間利用者加算設定ダイアログ表示", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_新報告連絡画面() As Boolean
        Get
            ' Reverse of the pattern above: only 施設系 editions can enable this through the ini, and
            ' other editions get False.
            If fc.Is施設系 Then
                Return "" <> GetString("Debug", "新報告連絡画面", IniFileName)
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property IsDebug_高齢者専用住宅版_認証済み() As Boolean
        Get
            ' An exact "1" in the Debug key forces True ahead of the real check. Otherwise
            ' fc.Is高齢者住宅版_認証済み decides.
            If "1" = GetString("Debug", "高齢者専用住宅版_仮認証", IniFileName) Then
                Return True
            End If
            Return fc.Is高齢者住宅版_認証済み
        End Get
    End Property
    Public ReadOnly Property IsDebug_食事管理情報印刷() As Boolean
        Get
            ' 施設系 editions print meal information unconditionally. Other editions need an exact
            ' "1".
            If fc.Is施設系 Then
                Return True
            End If
            Return "1" = GetString("Debug", "食事管理情報印刷", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_バイタル印刷ボタン表示() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_食事摂取_完食一括設定() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_被保険者証_印刷対応() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_保険外サービス事業所名_入力あり() As Boolean
        Get
            ' Same edition rule as 中山間利用者加算設定ダイアログ表示: False for 施設系, otherwise an exact "1"; the
            ' next member repeats it.
            If fc.Is施設系 Then
                Return False
            End If
            Return "1" = GetString("Debug", "保険外サービス事業所名_入力あり", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_訪問介護_初回加算_新対応() As Boolean
        Get
            If fc.Is施設系 Then
                Return False
            End If
            Return "1" = GetString("Debug", "訪問介護_初回加算_新対応", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_利用者請求書_医療費控除対象者チェック As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_利用者請求書_訪問介護初回加算対象者チェック() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Property IsDebug利用者請求書_計算しましたメッセージなし() As Boolean
        Get
            ' Presence flag with a setter, unlike most Debug members, so the program itself can
            ' switch the message off.
            Return "" <> GetString("Debug", "利用者請求書_計算しましたメッセージなし", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("Debug", "利用者請求書_計算しましたメッセージなし", bf, IniFileName)
        End Set
    End Property
    Public Property IsDebug利用者請求書_印刷しますかメッセージなし() As Boolean
        Get
            Return "" <> GetString("Debug", "利用者請求書_印刷しますかメッセージなし", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("Debug", "利用者請求書_印刷しますかメッセージなし", bf, IniFileName)
        End Set
    End Property

    Public ReadOnly Property IsDebug_利用者請求書_負担額減額内訳印刷() As Boolean
        Get
            Return "1" = GetString("Debug", "利用者請求書_負担額減額内訳印刷", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug_利用者請求書_医療費控除内訳印刷() As Boolean
        Get
            Return "1" = GetString("Debug", "利用者請求書_医療費控除内訳印刷", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug_利用者請求書_医療費控除対象者チェック_最終対象年月() As Date
        Get
            ' The key holds a year and month without a day, and "1日" is appended so DateJp parses
            ' it as the first of that month. Empty or unparsable text returns Nothing.
            Dim bf As String = GetString("Debug", "利用者請求書_医療費控除対象者チェック_最終対象年月", IniFileName)
            If "" <> bf AndAlso DateJp.IsDate(bf & "1日") Then
                Return DateJp.CDate(bf & "1日")
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property IsDebug_保険外サービス_居住モード専用画面() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_利用管理_居住利用画面印刷() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_モード切替ボタンPicパターン() As Integer
        Get
            '利用管理1/複写2/加算と減算3/社会資源4/計画書5/構成・申送り6/実績7/実績集計8/請求9/報告連絡10/日常業務11/売掛入金管理12/
            Dim ret As Integer = GetInt("Debug", "モード切替ボタンPicパターン", IniFileName)
            ' Returns GetInt's value with no range check on the pattern number.
            Return ret
        End Get
    End Property

#Region "請求"
    Public ReadOnly Property IsDebug請求_摘要理由エラーメッセージ抑止() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug請求_再計算あり() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug請求_伝送データチェックあり() As Boolean
        Get
            Return "1" = GetString("Debug", "請求_伝送データチェックあり", IniFileName)
        End Get
    End Property

#End Region

    Public ReadOnly Property IsDebug提供票画面_指定事業所優先表示() As Boolean
        Get
            Dim ret As Boolean = True
            If Not ret AndAlso "1470200179" = FC_認証時の事業所番号(True) Then
                ret = True
            End If
            Return ret
        End Get
    End Property
#End Region
    Public ReadOnly Property IsSQLServer起動確認なし() As Boolean
        Get
            Return "1" = GetString("MSEE", "SQLServer起動確認なし", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_サービス提供証明書_利用者全額負担で計算() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property サービス提供証明書印刷_利用者負担10割() As Boolean
        Get
            Return "1" = GetString("印刷オプション", "サービス提供証明書_利用者負担10割", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("印刷オプション", "サービス提供証明書_利用者負担10割", bf, IniFileName)
        End Set
    End Property
    Public Property FAX連絡票_表示順() As String
        Get
            Return GetString("FAX連絡票", "表示順", IniFileName)
        End Get
        Set(value As String)
            SetString("FAX連絡票", "表示順", value, IniFileName)
        End Set
    End Property
    Public ReadOnly Property IsDebug_経過記録_全表示() As Boolean
        Get
            Return "1" = GetString("Debug", "経過記録_全表示", IniFileName)
        End Get
    End Property

#Region "個人情報印刷抑止と利用者同意欄印刷を追加."
    Public Property PrintOption個人情報印刷抑止() As en.印刷_セキュリティ考慮
        Get
            ' Both security print options share the decoding helpers below, passing their keyword
            ' within the 印刷オプション section.
            Return Read印刷オプション_個人情報印刷抑止("個人情報印刷抑止")
        End Get
        Set(value As en.印刷_セキュリティ考慮)
            Write印刷オプション_個人情報印刷抑止(value, "個人情報印刷抑止")
        End Set

    End Property

    Public Property PrintOption個人情報印刷抑止_計画書_アセスメント等() As en.印刷_セキュリティ考慮
        Get
            Return Read印刷オプション_個人情報印刷抑止("個人情報印刷抑止_計画書_アセスメント等")
        End Get
        Set(value As en.印刷_セキュリティ考慮)
            Write印刷オプション_個人情報印刷抑止(value, "個人情報印刷抑止_計画書_アセスメント等")
        End Set

    End Property

    Private Function Read印刷オプション_個人情報印刷抑止(argセクション名 As String) As en.印刷_セキュリティ考慮
        ' Decodes "1" to 一部虫食い and "2" to 全部墨塗り, and anything else, empty included, to 考慮しない. The
        ' entry is read up to twice, once per comparison.
        If "1" = GetString("印刷オプション", argセクション名, IniFileName) Then
            Return en.印刷_セキュリティ考慮.一部虫食い
        ElseIf "2" = GetString("印刷オプション", argセクション名, IniFileName) Then
            Return en.印刷_セキュリティ考慮.全部墨塗り
        Else
            Return en.印刷_セキュリティ考慮.考慮しない
        End If
    End Function

    Private Sub Write印刷オプション_個人情報印刷抑止(value As en.印刷_セキュリティ考慮, argセクション名 As String)
        ' Inverse of the reader: 考慮しない and any other enum value clear the key, so a write leaves
        ' "1", "2" or an empty entry.
        If value = en.印刷_セキュリティ考慮.一部虫食い Then
            SetString("印刷オプション", argセクション名, "1", IniFileName)
        ElseIf value = en.印刷_セキュリティ考慮.全部墨塗り Then
            SetString("印刷オプション", argセクション名, "2", IniFileName)
        Else
            SetString("印刷オプション", argセクション名, "", IniFileName)
        End If
    End Sub


#End Region

#Region "福祉用具個別援助計画"
    Public Property PrintOption福祉用具個別援助計画_管理番号印刷() As Boolean
        Get
            ' Both 福祉用具 options use the generic "1"-or-empty helpers below, each with its own
            ' keyword.
            Return Read印刷オプション_する_しない("福祉用具個別援助計画_管理番号印刷")
        End Get
        Set(value As Boolean)
            Write印刷オプション_する_しない(value, "福祉用具個別援助計画_管理番号印刷")
        End Set
    End Property
    Public Property PrintOption福祉用具個別援助計画_自社情報印刷() As Boolean
        Get
            Return Read印刷オプション_する_しない("福祉用具個別援助計画_自社情報印刷")
        End Get
        Set(value As Boolean)
            Write印刷オプション_する_しない(value, "福祉用具個別援助計画_自社情報印刷")
        End Set
    End Property

    Private Function Read印刷オプション_する_しない(argセクション名 As String) As Boolean
        ' Exact "1" test, the same convention as the inline print options above.
        Return "1" = GetString("印刷オプション", argセクション名, IniFileName)
    End Function

    Private Sub Write印刷オプション_する_しない(value As Boolean, argセクション名 As String)
        ' IIf returns an Object holding "1" or "", which is implicitly converted to String for the
        ' assignment.
        Dim bf As String = IIf(value, "1", "")
        SetString("印刷オプション", argセクション名, bf, IniFileName)
    End Sub
#End Region

    Public ReadOnly Property IsDebug_ActiveReports変換() As Boolean
        Get
            Return "1" = GetString("Debug", "ActiveReport変換", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug_New居住サービス仕様() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_DB共有あり() As Boolean
        Get
            ' Always False for the 生活介護版 edition. Otherwise it is enabled by an exact "1" in the
            ' Debug key, or when PropRes.SQL_DbName contains 共有, since InStr returns a position of
            ' 1 or more when the text is found and 0 when it is not.
            Return Not fc.Is生活介護版 AndAlso _
                ("1" = GetString("Debug", "DB共有あり", IniFileName) OrElse _
                0 < InStr(PropRes.SQL_DbName, "共有"))
        End Get
    End Property

#Region "売掛入金管理  2013/07/09"

    Public Property 売掛入金管理_自動引落しText書出しフォルダ名() As String
        Get
            Return GetString("請求情報", "自動引落しText書出しフォルダ名", IniFileName)
        End Get
        Set(value As String)
            SetString("請求情報", "自動引落しText書出しフォルダ名", value, IniFileName)
        End Set
    End Property
    Public Property 売掛入金管理_年額レポート_開始年月1日() As Date
        Get
            ' Reads the key 売掛入金管理_年額レポート_開始年月日. Unparsable or empty text returns Nothing, the
            ' default Date.
            Dim bf As String = GetString("請求情報", "売掛入金管理_年額レポート_開始年月日", IniFileName)
            If IsDate(bf) Then
                Return DateJp.CDate(bf)
            End If
            Return Nothing
        End Get
        Set(value As Date)
            ' Stored through fc.d日付関係.西暦YMD as a date without time, as the trailing note shows.
            Dim bf As String = fc.d日付関係.西暦YMD(value)    '2013/06/28で記録
            SetString("請求情報", "売掛入金管理_年額レポート_開始年月日", bf, IniFileName)
        End Set
    End Property

#End Region

    Public ReadOnly Property IsDebug_部屋情報_家賃を常に印刷する() As Boolean
        Get
            Return "1" = GetString("Debug", "部屋情報_家賃を常に印刷する", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_小規模多機能版で毎月繰り返しの居住サービスに対応済み() As Boolean
        Get
            If fc.Is小規模多機能版_認証済み Then
                Return True
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_複数公費で利用者負担1円を公費請求する() As Integer
        Get
            Return 2 '1番優先公費に全額請求
        End Get
    End Property

    ''' <summary>
    ''' Trueが月間予定表
    ''' </summary>
    Public ReadOnly Property IsDebug_日常業務_TOP画面は予定表() As Boolean
        Get
            ' An exact "1" in the Debug key enables it. Failing that, the result is also True when
            ' FC_認証時の事業所番号(True) equals the literal in the code.
            Dim ret As Boolean = "1" = GetString("Debug", "日常業務_TOP画面は予定表", IniFileName)
            If Not ret AndAlso "1470200179" = FC_認証時の事業所番号(True) Then
                ret = True
            End If
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Trueはソートモード
    ''' </summary>
    Public ReadOnly Property IsDebug_請求データ保存_ソート() As Boolean
        Get
            Dim ret As Boolean = "1" = GetString("Debug", "請求データ保存_ソート", IniFileName)
            Return ret
        End Get
    End Property

    Public Property 画面_予定表_前回表示していたページ番号() As Integer
        Get
            ' Last page number shown, stored as text and read back through ToInt.
            Dim ret As Integer = ToInt(GetString("画面", "予定表_前回表示していたページ番号", IniFileName))
            Return ret
        End Get
        Set(value As Integer)
            SetString("画面", "予定表_前回表示していたページ番号", CStr(value), IniFileName)
        End Set
    End Property

    Public Property 予定表_グループ名() As String
        Get
            Return GetString("予定表", "グループ名", IniFileName)
        End Get
        Set(value As String)
            SetString("予定表", "グループ名", value, IniFileName)
        End Set
    End Property

    Public ReadOnly Property IsDebug_タイトル文字列() As String
        Get
            Return GetString("Debug", "タイトル文字列", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug_売掛入金管理_新印刷対応() As Boolean
        Get
            If fc.Is施設系 Then
                ' For 施設系 editions both conditions must hold: the key must have text, and the
                ' computer name must equal one of the two listed upper-case names, compared as
                ' returned without UCase. Other editions need an exact "1".
                If "" = GetString("Debug", "_売掛入金管理_新印刷対応", IniFileName) OrElse _
                        ("DEVHOST-B.EXAMPLE" <> fc.nネットワーク関係.コンピュータ名() AndAlso _
                        "SECOND" <> fc.nネットワーク関係.コンピュータ名()) Then
                    Return False
                End If
                Return True
            End If
            Return "1" = GetString("Debug", "_売掛入金管理_新印刷対応", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug_医療_情報提供療養費_時間なし() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_医療_ターミナルケア療養費_時間なし() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_医療_精神科療養費表示() As Boolean
        Get
            Return "1" = GetString("Debug", "訪問看護医療_精神科療養費表示", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_医療_負担金額不掲載() As Boolean
        Get
            Return "1" = GetString("Debug", "訪問看護医療_負担金額不掲載", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_経過記録重複作成チェック() As Boolean
        Get
            Return "1" = GetString("Debug", "経過記録重複作成チェック", IniFileName)
        End Get
    End Property
    ''' <summary>
    ''' システムバックグランドキー　FC_でんそう君_UserId
    ''' </summary>
    Public Property でんそう君_LoginID() As String
        Get
            ' The ini value wins when present. An empty entry falls back to the shared ID variable
            ' that the setter also updates.
            Dim ret As String = GetString("請求情報", "でんそう君ID", IniFileName)
            If "" = ret Then
                ret = FC_でんそう君_UserId
            End If
            Return ret
        End Get
        Set(value As String)
            ' The setter updates both the ini entry and the shared variable, so they agree after a
            ' save. Setting an empty string clears both, and the getter then returns an empty
            ' string.
            SetString("請求情報", "でんそう君ID", value, IniFileName)
            FC_でんそう君_UserId = value
        End Set
    End Property
    ''' <summary>
    ''' システムバックグランドキー　でんそう君_Password
    ''' </summary>
    Public Property でんそう君_LoginPwd() As String
        Get
            ' Same two-level lookup as the login ID: the ini entry first, then the shared variable
            ' that the setter also updates.
            Dim ret As String = GetString("請求情報", "でんそう君Pwd", IniFileName)
            If "" = ret Then
                ret = FC_でんそう君_Password
            End If
            Return ret
        End Get
        Set(value As String)
            SetString("請求情報", "でんそう君Pwd", value, IniFileName)
            FC_でんそう君_Password = value
        End Set
    End Property

    Public Property MSEE_Restor() As String
        Get
            ' Raw text of MSEE/restor, returned as stored.
            Dim ret As String = GetString("MSEE", "restor", IniFileName)
            Return ret

        End Get
        Set(value As String)
            SetString("MSEE", "restor", value, IniFileName)
        End Set
    End Property

    Public Property Is予定一覧_前月からの一括月展開() As Boolean
        Get
            Dim bf As String = GetString("スケジュール一括月展開", "実績にも反映", IniFileName)
            If "" <> bf Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then
                bf = "1"
            Else
                bf = ""
            End If
            SetString("スケジュール一括月展開", "実績にも反映", bf, IniFileName)
        End Set
    End Property


    Public ReadOnly Property IsDebug_提供_加減算設定画面を保留() As Boolean
        Get
            ' Decided by the edition with no ini lookup: 施設系 gives True and every other edition
            ' False.
            If fc.Is施設系 Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property IsDebug_平成24年1月から表示() As Boolean
        Get
            Dim bf As String = GetString("Debug", "平成24年1月から表示", IniFileName)
            Return "" <> bf
        End Get
    End Property

    ''' <summary>
    ''' FCの吹き出しで自社の事業所体制を無効にする。
    ''' </summary>
    Public ReadOnly Property IsDebug_吹き出しで自社の事業所体制を無効にする() As Boolean
        Get
            Dim bf As String = GetString("Debug", "吹き出しで自社の事業所体制を無効にする", IniFileName)
            Return "" <> bf
        End Get
    End Property
    Public ReadOnly Property Is訪問看護_退院時共同指導加算2回() As Boolean
        Get
            Dim bf As String = GetString("訪問看護", "退院時共同指導加算2回", IniFileName)
            Return "" <> bf
        End Get
    End Property
    ''' <summary>
    ''' Module field initializer: the Debug key is read once, when the module's fields are
    ''' initialized on first use, and never again. If the main reader is not yet set up at that
    ''' moment, GetString returns an empty string and the flag stays False for the whole run. Later
    ''' edits to the ini are not seen.
    ''' </summary>
    Private ReadOnly mIs開発モード As Boolean = ("" <> GetString("Debug", "開発モード", IniFileName))
    Public ReadOnly Property Is開発モード() As Boolean
        Get
            Return mIs開発モード
        End Get
    End Property
    Public ReadOnly Property Is開発中EXE() As Boolean
        Get
            Return "" <> GetString("Debug", "開発中EXE", IniFileName)
        End Get
    End Property

    Public ReadOnly Property Is居宅サービス計画書_AR印刷() As Boolean
        Get
            ' Any text in the AR key forces True; otherwise the result is True unless the 通常印刷 key
            ' has text. With both keys empty this reads True and Is居宅サービス計画書_通常印刷 reads False, and
            ' setting only 通常印刷 flips both.
            If "" <> GetString("Debug", "居宅サービス計画書_AR印刷", IniFileName) Then
                Return True
            End If

            Return "" = GetString("Debug", "居宅サービス計画書_通常印刷", IniFileName)
        End Get
    End Property
    Public ReadOnly Property Is居宅サービス計画書_通常印刷() As Boolean
        Get
            Return "" <> GetString("Debug", "居宅サービス計画書_通常印刷", IniFileName)
        End Get
    End Property

    Public Property ケア記録サービス種類() As String
        Get
            ' Fixed answers override the ini: 居宅支援モード returns "43" and 居住モード returns "5". Other
            ' modes read the stored text.
            If fc.Is居宅支援モード Then
                Return "43"
            ElseIf fc.Is居住モード Then
                Return "5"
            End If
            Dim ret As String = GetString("画面", "ケア記録サービス種類", IniFileName)
            Return ret
        End Get
        Set(value As String)
            ' In those two modes the setter writes nothing, so the fixed codes never overwrite the
            ' value stored for other modes.
            If fc.Is居宅支援モード Then

            ElseIf fc.Is居住モード Then

            Else
                SetString("画面", "ケア記録サービス種類", value, IniFileName)
            End If
        End Set
    End Property


    ''' <summary>実績報告書FAX送信票を使用するか。1で True</summary>
    Public ReadOnly Property isDebug実績報告FAX送信票利用可能() As Boolean
        Get
            Return "1" = GetString("Debug", "実績報告FAX送信", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' TMSアップロードを行う
    ''' </summary>
    Public ReadOnly Property IsDebugTMS_アップロード() As Boolean
        Get
            ' A debug build (fc._IsDebug) enables upload regardless of the file. Otherwise the
            ' Debug key must be exactly "1".
            If fc._IsDebug Then
                Return True
            End If
            Return "1" = GetString("Debug", "TMS_アップロード", IniFileName)
        End Get
    End Property

#Region "医療利用者請求書"
    ''' <summary>
    ''' 保険請求額を印刷する　をTrueで返します。
    ''' </summary>
    Public Property PrintOption医療利用者請求書_保険請求額を印刷する As Boolean
        Get
            ' This option uses section 印刷 rather than 印刷オプション like the other print options, so it
            ' must be edited under that section.
            Return "1" = GetString("印刷", "医療利用者請求書_保険請求額を印刷する", IniFileName)
        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then
                s = "1"
            End If
            SetString("印刷", "医療利用者請求書_保険請求額を印刷する", s, IniFileName)
        End Set
    End Property
#End Region

#Region "サービス種類"
    ''' <summary>
    ''' サービス種類ソート順取得メソッドです。
    ''' </summary>
    Public Property CSV出力_保険外サービス_ソート順 As String
        Get
            Return GetString("CSVオプション", "保険外サービス_ソート順", IniFileName)
        End Get
        Set(value As String)
            SetString("CSVオプション", "保険外サービス_ソート順", value, IniFileName)
        End Set
    End Property
#End Region

#Region "訪問看護 医療 定期巡回"

    Public ReadOnly Property IsDebug_訪問看護_定期巡回() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    Public ReadOnly Property Is予定実績画面で退院時共同指導加算チェックなし() As Boolean
        Get
            Return "" <> GetString("予定実績画面", "退院時共同指導加算チェックなし", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug週間計画書Log() As Boolean
        Get
            If fc.Is施設系 Then
                ' For 施設系 editions, the last three characters of fc.aシステム関係.バージョン番号_簡易 are parsed
                ' with ToInt and compared with 195, so a version text ending in "197" gives True;
                ' the Debug key can also enable it. Mid needs a start of 1 or more, so the version
                ' text is expected to have at least three characters. Other editions get True.
                If 195 <= ToInt(Mid(fc.aシステム関係.バージョン番号_簡易, Len(fc.aシステム関係.バージョン番号_簡易) - 2)) OrElse _
                    "" <> GetString("Debug", "週間計画書Log", IniFileName) Then
                    Return True
                End If
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property GetNavigateUrl() As String
        Get
            ' URL text returned as stored, with no validation and no setter.
            Return GetString("NAV", "URL", IniFileName)
        End Get
    End Property

    Public ReadOnly Property Is印刷_提供モード_カレンダー事業所名印刷() As Boolean
        Get
            Return "" <> GetString("印刷オプション", "提供モード_カレンダー事業所名印刷", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsCSV出力_利用者情報CSV出力_連絡先3は最後に追加() As Boolean
        Get
            Return "" <> GetString("CSVオプション", "利用者情報CSV出力_連絡先3は最後に追加", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug枠内文字列自動調整印刷時の赤枠表示() As Boolean
        Get
            Return "" <> GetString("Debug", "枠内文字列自動調整印刷時の赤枠表示", IniFileName)
        End Get
    End Property
    Public Property IsFree版はログインダイアログでリモート保守ボタンを隠す() As Boolean
        Get
            Return "" <> GetString("login", "free", IniFileName)
        End Get
        Set(value As Boolean)
            Dim bf As String = ""
            If value Then bf = "1"
            SetString("login", "free", bf, IniFileName)
        End Set
    End Property

    Public ReadOnly Property IsDebugFcDenso未送信アラート日付制限解除() As Boolean
        Get
            Dim bf As String = GetString("Debug", "FcDenso未送信アラート日付制限解除", IniFileName)
            Return "" <> bf
        End Get
    End Property


#Region "利用者CSV"
    ''' <summary>
    ''' Constant True; this is the member that makes IsDebug利用者請求書CSV出力ボタン表示 short-circuit before
    ''' reading its key.
    ''' </summary>
    Public ReadOnly Property IsDebug利用者請求書一覧CSV出力() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug利用者請求書一覧CSV列出力方法() As String
        Get
            Return GetString("DEBUG", "利用者請求書一覧CSV列出力方法", IniFileName)
        End Get
    End Property

    Public Property 計画書_栄養ケア() As Integer
        Get
            Return GetInt("印刷オプション", "計画書_栄養ケア", IniFileName)
        End Get
        Set(value As Integer)
            ' The Integer value is converted implicitly to the String parameter of SetString.
            SetString("印刷オプション", "計画書_栄養ケア", value, IniFileName)
        End Set
    End Property

#End Region


    Public Property 実績一括CSV出力_一行にまとめる() As Boolean
        Get
            Return "" <> GetString("実績一括CSV出力", "一行にまとめる", IniFileName)

        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then
                s = "1"
            End If
            SetString("実績一括CSV出力", "一行にまとめる", s, IniFileName)

        End Set
    End Property

    Public ReadOnly Property IsDebug生活介護版() As Boolean
        Get
            ' True when the edition is 生活介護版 and the test key has text; both must hold.
            Return fc.Is生活介護版 AndAlso "" <> GetString("Debug", "テスト生活介護版", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebug平成21年4月制度改正対応() As Boolean
        Get
            Return "" <> GetString("Debug", "平成21年4月制度改正対応", IniFileName)
        End Get
    End Property

    ''' <summary>
    ''' 当日共有フォルダとして使うフォルダ名を取得する。
    ''' </summary>
    Public ReadOnly Property 共有フォルダPath() As String
        Get
            Return GetString("共有フォルダ", "フォルダ名", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsDebugVer4実績対象年月6月分() As Boolean
        Get
            Return "" <> GetString("Debug", "実績対象年月6月分", IniFileName)
        End Get
    End Property


    Public ReadOnly Property IsDebugあさひ荘専用_利用者請求書() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug部屋の予約_新方式() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug施設サービス計画_療養指導タブ表示() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_スケジュール食事や外泊情報不一致表示() As Boolean
        Get
            ' Decided by edition alone: 老健版, 特養版 or 生活介護_ワイド版 give True, and every other edition
            ' gives False.
            If fc.Is老健版 OrElse fc.Is特養版 OrElse fc.Is生活介護_ワイド版 Then
                Return True
            End If
            Return False

        End Get
    End Property
    Public ReadOnly Property スケジュール食事や外泊情報不一致表示色() As System.Drawing.Color
        Get
            ' Fixed opaque highlight color, not read from color.ini.
            Return System.Drawing.Color.FromArgb(255, 163, 177)
        End Get
    End Property

    Public ReadOnly Property IsDebug_その他情報タブ表示() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsProgram_バックアップ新形式() As Boolean
        Get
            Return "" <> GetString("Program", "バックアップ新形式", IniFileName)
        End Get
    End Property
    ''' <summary>
    ''' Returns fc.Is老健版 directly with no ini key; the 待機者状況一覧 and 自立利用者 members below follow the
    ''' same pattern.
    ''' </summary>
    Public ReadOnly Property IsDebug_あさひ荘利用者請求書_利用日カレンダー印刷() As Boolean
        Get
            Return fc.Is老健版
        End Get
    End Property
    Public ReadOnly Property IsDebug_老健版_緊急時治療管理_摘要() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsDebug_施設利用管理_待機者状況一覧印刷() As Boolean
        Get
            Return fc.Is特養版
        End Get
    End Property
    Public ReadOnly Property IsDebug_日常業務_改善管理タブ表示() As Boolean
        Get
            Return "" <> GetString("Debug", "改善管理タブ表示", IniFileName)
        End Get
    End Property

    Public Property PrintOption利用提供票_通所系サービスを印刷する() As Boolean
        Get
            ' Reads and writes the key named 利用提供票_通所系サービスを印刷しない. The property returns True when
            ' that key holds any text, and the setter writes "1" for True, so the stored text
            ' follows the property value, not the key name.
            Return "" <> GetString("印刷オプション", "利用提供票_通所系サービスを印刷しない", IniFileName)

        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then
                s = "1"
            End If
            SetString("印刷オプション", "利用提供票_通所系サービスを印刷しない", s, IniFileName)

        End Set
    End Property
    Public Property PrintOption利用提供票_短期系サービスを印刷する() As Boolean
        Get
            ' Same arrangement as above, for the 短期系 key ending in を印刷しない.
            Return "" <> GetString("印刷オプション", "利用提供票_短期系サービスを印刷しない", IniFileName)

        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then
                s = "1"
            End If
            SetString("印刷オプション", "利用提供票_短期系サービスを印刷しない", s, IniFileName)

        End Set
    End Property
    Public Property PrintOption利用提供票_入所系サービスを印刷する() As Boolean
        Get
            ' This one uses a key whose name matches the property, ending in を印刷する.
            Return "" <> GetString("印刷オプション", "利用提供票_入所系サービスを印刷する", IniFileName)

        End Get
        Set(value As Boolean)
            Dim s As String = ""
            If value Then
                s = "1"
            End If
            SetString("印刷オプション", "利用提供票_入所系サービスを印刷する", s, IniFileName)

        End Set
    End Property

    Public Property IsDebug_TOP画面_新パターン() As Boolean
        Get
            ' The 生活介護版 edition returns False first. For other editions the expression ends with
            ' OrElse True, so the result is True whatever the computer name is. The setter has an
            ' empty body and stores nothing.
            If fc.Is生活介護版 Then
                Return False
            End If


            Return "DEVHOST-C.EXAMPLE" = UCase(fc.nネットワーク関係.コンピュータ名) OrElse "DEVHOST-B.EXAMPLE" = UCase(fc.nネットワーク関係.コンピュータ名) OrElse _
                "SECOND" = UCase(fc.nネットワーク関係.コンピュータ名) OrElse _
                True

        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public ReadOnly Property IsDebug_診療情報提供書ボタン表示() As Boolean
        Get
            ' A match between the authenticated office number and the literal in the code enables
            ' the button; otherwise any text in the Debug key does.
            If "1252780096" = FC_認証時の事業所番号(True) Then
                Return True
            End If
            Return "" <> GetString("Debug", "診療情報提供書ボタン表示", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_アイコン指定() As String
        Get
            ' Icon choice as raw text despite the Is prefix; an empty entry is returned as it is.
            Return GetString("Debug", "アイコン指定", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_新問合せ画面() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsDebug_請求_月内被保切替え対応() As Boolean
        Get
            Return True
        End Get
    End Property


    Public ReadOnly Property IsDebug_食事記入リスト食事選択() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsDebug_特定施設_自立利用者対応() As Boolean
        Get
            Return fc.Is生活介護版
        End Get
    End Property

    ''' <summary>
    ''' サービス種類を小規模特養に設定する
    ''' </summary>
    Public ReadOnly Property IsDebug_小規模特養_認証済み() As Boolean
        Get
            ' This getter changes state: for 小規模特養版, and for 特養版 unless the next branch returns
            ' first, it sets fc.特養版_サービス種類 to 54 before returning True. A 特養版 with an empty Debug
            ' key and a kind other than 54 returns False without changes. Any other edition
            ' returns False.
            If fc.Is小規模特養版 Then
                fc.特養版_サービス種類 = 54
                Return True
            ElseIf fc.Is特養版 AndAlso ("" = GetString("Debug", "_小規模特養_認証済み", IniFileName) AndAlso 54 <> fc.特養版_サービス種類) Then
                Return False
            End If
            Dim ret As Boolean = fc.Is特養版
            If ret Then
                fc.特養版_サービス種類 = 54
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property IsDebug_サービス提供証明書_印刷() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' 新ターミナルケア加算対応
    ''' </summary>
    Public ReadOnly Property IsDebug_新ターミナルケア加算対応() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property 施設利用管理_事業所日報_保存フォルダ() As String
        Get
            ' Folder path stored verbatim in 印刷オプション, with no check that it exists.
            Return GetString("印刷オプション", "施設利用管理_事業所日報_保存フォルダ", IniFileName)

        End Get
        Set(value As String)
            SetString("印刷オプション", "施設利用管理_事業所日報_保存フォルダ", value, IniFileName)

        End Set
    End Property

    Public Property 日常業務_レポート_保存フォルダ() As String
        Get
            Return GetString("印刷オプション", "日常業務_レポート_保存フォルダ", IniFileName)

        End Get
        Set(value As String)
            SetString("印刷オプション", "日常業務_レポート_保存フォルダ", value, IniFileName)

        End Set
    End Property

    Public ReadOnly Property Is食事箋_連絡票_全画面表示() As Boolean
        Get
            Return "" <> GetString("画面", "食事箋連絡票_全画面表示", IniFileName)
        End Get
    End Property

    ''' <summary>指定年月日にコードが入っていない場合サービスコードの再計算をするものに関してはTrueを返します　servecode　Debug</summary>
    Public ReadOnly Property IsDebug_提供票データ読込み時にサービスコード再計算をしない() As Boolean
        Get
            ' Presence flag under the shorter key サービスコード再計算をしない; any text reads True.
            Return "" <> GetString("Debug", "サービスコード再計算をしない", IniFileName)
        End Get
    End Property

    Public ReadOnly Property IsCSV出力_実績データCSV出力_追加項目は最後() As Boolean
        Get
            Return "" <> GetString("実績一括CSV出力", "実績データCSV出力_追加項目は最後", IniFileName)
        End Get
    End Property
    Public ReadOnly Property IsDebug_国保連伝送CSVデータチェック() As Boolean
        Get
            Return "" <> GetString("Debug", "国保連伝送CSVデータチェック", IniFileName)
        End Get
    End Property

    ''' <summary>利用者情報を最初に表示する画面にする</summary>
    Public ReadOnly Property IsDebug_ログイン後_利用者情報TOPを表示() As Boolean
        Get
            Return "" <> GetString("Debug", "ログイン後_利用者情報TOPを表示", IniFileName)
        End Get
    End Property


#Region "通所介護サービス計画_帳票種類"

    Public Property 通所介護サービス計画_帳票種類_通所介護() As String
        Get
            ' Each service kind in section 通所介護サービス計画_帳票種類 has its own text entry naming the form
            ' type. The five properties share the section and differ only by key.
            Return GetString("通所介護サービス計画_帳票種類", "通所介護", IniFileName)
        End Get
        Set(value As String)
            SetString("通所介護サービス計画_帳票種類", "通所介護", value, IniFileName)
        End Set
    End Property

    Public Property 通所介護サービス計画_帳票種類_地域通所() As String
        Get
            Return GetString("通所介護サービス計画_帳票種類", "地域通所", IniFileName)
        End Get
        Set(value As String)
            SetString("通所介護サービス計画_帳票種類", "地域通所", value, IniFileName)
        End Set
    End Property

    Public Property 通所介護サービス計画_帳票種類_第一号通所事業() As String
        Get
            Return GetString("通所介護サービス計画_帳票種類", "第一号通所事業", IniFileName)
        End Get
        Set(value As String)
            SetString("通所介護サービス計画_帳票種類", "第一号通所事業", value, IniFileName)
        End Set
    End Property

    Public Property 通所介護サービス計画_帳票種類_機能訓練() As String
        Get
            Return GetString("通所介護サービス計画_帳票種類", "機能訓練", IniFileName)
        End Get
        Set(value As String)
            SetString("通所介護サービス計画_帳票種類", "機能訓練", value, IniFileName)
        End Set
    End Property
    Public Property 通所介護サービス計画_帳票種類_機能訓練その他() As String
        Get
            Return GetString("通所介護サービス計画_帳票種類", "機能訓練その他", IniFileName)
        End Get
        Set(value As String)
            SetString("通所介護サービス計画_帳票種類", "機能訓練その他", value, IniFileName)
        End Set
    End Property

#End Region

End Module
