' Builds SQL column lists for the schedule and record tables, and derives connection strings and
' SQL Server service names from the application configuration. Each makeField function joins
' "table.column ," fragments from makeFieldWithTableAndComma and leaves the comma off the last
' column, so the result fits straight into a SELECT list. A database name longer than ten
' characters that starts with VELTATIXV5 (in any case) is sent to a local VELTATIXV3 instance by
' both getSQLserviceName and GetConnectionString. Other names use the FCApplicationServices
' connection string. SQLcon and IsMigratedToFilestream both open their connections through
' GetConnectionString.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Text

Public Class fcpAspUtility
    'T_予定管理_居宅週間テーブルのフィールドをすべて取得
    Public Shared Function makeField居宅週間スケジュール() As String
        ' Columns come from both the weekly table and the monthly information table, so the query
        ' that uses this list must join both tables under their full constant names.
        Dim work As New StringBuilder
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "FK_利用者"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "対象_曜日"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "サービス開始日時"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "サービス終了日時"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "FK_プラン_メイン"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "レコード更新情報"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "更新キー"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "更新ユーザー情報"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅週間, "レコード作成情報"))

        '必要な月単位情報のカラムを指定
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "PK_プラン_メイン"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "ケアプラン_対象年月"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "ケアプラン_担当者コード"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "ケアプラン_専門員番号"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "ケアプラン_担当者名"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "ケアプラン_状態"))

        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "対象_14_退院日"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "対象_16_退院日"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "対象_64_退院日"))
        ' False leaves the trailing comma off the final column, so the list ends with no
        ' separator.
        work.Append(makeFieldWithTableAndComma(tblName予定管理_月単位情報, "最終確定日時", False))

        Return work.ToString
    End Function

    '居宅月間スケジュール
    Public Shared Function makeField居宅月間スケジュール() As String
        Dim work As New StringBuilder
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "FK_利用者"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "利用者名"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "サービス開始日時"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "サービス終了日時"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "対象_個別項目01"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "対象_個別項目02"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "対象_個別項目03"))
        work.Append(makeFieldWithTableAndComma(tblName予定管理_居宅月間, "対象_個別項目04", False))

        Return work.ToString
    End Function

    '実績＿居宅月間の必要なフィールドだけ選択
    Public Shared Function makeField居宅月間実績() As String
        Dim work As New StringBuilder
        '利用者月間データのフィールド取得
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "レコード削除情報"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "レコード更新情報"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "更新キー"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "PK_実績_居宅月間"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "FK_実績_メイン"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "FK_サービス事業所"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "FK_利用者"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "サービス開始日時"))
        work.Append(makeFieldWithTableAndComma(tblName実績管理_居宅月間, "サービス終了日時", False))

        Return work.ToString
    End Function

    ''' <summary>
    ''' Each column is qualified with these exact values; note that tblName実績管理_居宅月間 holds
    ''' T_実績管理_居宅_月間, which has an underscore before 月間.
    ''' </summary>
    Public Const tblName予定管理_居宅週間 As String = "T_予定管理_居宅週間"
    Public Const tblName予定管理_月単位情報 As String = "T_予定管理_月単位情報"
    Public Const tblName予定管理_居宅月間 As String = "T_予定管理_居宅月間"
    Public Const tblName実績管理_月単位情報 As String = "T_実績管理_月単位情報"
    Public Const tblName実績管理_居宅月間 As String = "T_実績管理_居宅_月間"
    Public Const tblName登録情報_自社 As String = "M_登録情報_自社"

    Private Shared Function makeFieldWithTableAndComma(tblName As String, Field As String, Optional comma As Boolean = True) As String
        ' For table "T_A" and field "X" this returns " T_A.X , ", or " T_A.X  " when comma is
        ' False; the spaces around each fragment keep the joined pieces apart.
        Return String.Format(" {0}.{1} {2} ", tblName, Field, IIf(comma, ",", ""))
    End Function

    'SQLサービスの名前を取得
    Public Shared Function getSQLserviceName(dbName As String) As String
        ' The length test keeps Substring(0, 10) from throwing on short names. The prefix match
        ' ignores case.
        If dbName.Length > 10 AndAlso dbName.Substring(0, 10).ToUpper = "VELTATIXV5" Then
            Return "MSSQL$VELTATIXV3"
        End If
        Dim setting As ConnectionStringSettings = _
               ConfigurationManager.ConnectionStrings("FCApplicationServices")
        Dim cnBuild As New SqlConnectionStringBuilder(setting.ConnectionString)
        ' For a DataSource of "server\SQLEXPRESS", Split gives two parts and the result is
        ' "MSSQL$SQLEXPRESS".
        Dim sqlInstanceName() As String = Split(cnBuild.DataSource, "\")
        ' Resizing to two elements makes index 1 exist; with no backslash in DataSource it is
        ' Nothing, and the result is just "MSSQL$".
        ReDim Preserve sqlInstanceName(1)
        Return "MSSQL$" & sqlInstanceName(1)
    End Function

    'SQL接続用メソッド
    Public Shared Function SQLcon(databaseName As String) As SqlConnection
        'コネクションストリングを作成する
        Dim dS As String = GetConnectionString(databaseName)
        'DBへのコネクションを作成する
        Dim retCon As New SqlConnection
        ' The connection is returned already open, so the caller owns it and must close or dispose
        ' it.
        retCon.ConnectionString = dS
        retCon.Open()

        Return retCon
    End Function

    Public Shared Function GetConnectionString(databaseName As String) As String
        Dim retStr As String = ""

        ' Uses the same prefix rule as getSQLserviceName: the VELTATIXV3 instance of this computer,
        ' with the login of the FCApplicationServicesV5 connection string.
        If databaseName.Length > 10 AndAlso databaseName.Substring(0, 10).ToUpper = "VELTATIXV5" Then
            ' For "veltatixv5_abc" this gives data source localhost\VELTATIXV3 and Initial Catalog
            ' veltatixv5_abc, and the ten-second connection timeout is the same on both branches.
            retStr = ConfigurationManager.ConnectionStrings("FCApplicationServicesV5").ConnectionString & String.Format("data source={0}\{1};Initial Catalog={2};connection timeout={3}", _
                    "localhost", "VELTATIXV3", databaseName, 10)
        Else
            Dim setting As ConnectionStringSettings = _
                ConfigurationManager.ConnectionStrings("FCApplicationServices")
            ' The configured string (with its login) is appended to directly, so it must end with
            ' a semicolon for these keys to parse.
            retStr = setting.ConnectionString & String.Format("Initial Catalog={0};connection timeout={1}", _
                    databaseName, 10)
        End If
        Return retStr
    End Function

    '.NetへのSQL-DATETIME変換メソッド
    Public Shared Function convertレコード更新_作成情報日付(ByVal d As Date) As String
        ' en-US fixes the digits and separators whatever the server culture is; the pattern uses a
        ' 24-hour clock and milliseconds, a form SQL Server reads as a datetime literal.
        Dim dtFormat As New System.Globalization.CultureInfo("en-US")
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", dtFormat)
    End Function

    Public Shared Function IsMigratedToFilestream(databaseName As String) As Boolean
        ' The first query checks INFORMATION_SCHEMA for the column, so the second SELECT never
        ' runs against a database where that column does not exist.
        Dim query As New System.Text.StringBuilder()
        query.AppendLine("SELECT")
        query.AppendLine("  1")
        query.AppendLine("FROM")
        query.AppendLine("  INFORMATION_SCHEMA.COLUMNS")
        query.AppendLine("WHERE")
        query.AppendFormat("  TABLE_NAME = N'{0}' AND", "K_管理情報").AppendLine()
        query.AppendFormat("  COLUMN_NAME = N'{0}'", "データ更新情報_バイナリ_FS移行").AppendLine()

        Using cn As New SqlConnection(GetConnectionString(databaseName))
            cn.Open()

            Using cmd As New SqlCommand(query.ToString(), cn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    ' Any returned row means the column is present; the reader is disposed before
                    ' the same connection runs the next command.
                    If (Not dr.HasRows) Then
                        Return False
                    End If
                End Using
            End Using

            Using cmd As New SqlCommand(String.Format("SELECT {0} FROM {1}", "データ更新情報_バイナリ_FS移行", "K_管理情報"), cn)
                ' ExecuteScalar reads the first row's value, and it returns Nothing when K_管理情報
                ' has no rows.
                Dim objstr As Object = cmd.ExecuteScalar()
                ' DBNull becomes Nothing, so both an empty table and a NULL value lead to False
                ' below; DirectCast requires the stored value to be a string.
                Dim str As String = DirectCast(If(IsDBNull(objstr), Nothing, objstr), String)
                If (str Is Nothing) Then
                    Return False
                End If

                ' Only a value that begins with "済" counts as migrated; any other text, including
                ' an empty string, gives False.
                Return str.StartsWith("済")
            End Using
        End Using
    End Function

End Class
