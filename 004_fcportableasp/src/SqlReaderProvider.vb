''' <summary>
''' Runs a SQL query against a named server and database and returns the result set as JSON text.
''' execute gets the connection from the base class, rewrites the query with CorrectSql and hands
''' the command to readData. readData reads the rows with key information and builds one dictionary
''' per row through GetJsonDictionary, which nests the columns of each joined table by calling
''' itself. Failures are logged and returned as text starting with NG.
''' </summary>
Public Class SqlReaderProvider
    Inherits SqlAccessProvider
    Sub New(isFilestream As Boolean)
        MyBase.New(isFilestream)
    End Sub


    Public Overrides Function execute(serverName As String, DbName As String, sqlQuery As String) As String
        Dim returnVal As String = 0
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection = Nothing
        Try
            '指定されたSQLコマンドの実行
            'SQL接続
            sqlcon = Me.SQLcon(serverName, DbName)

            'SQLコマンドにSQL接続設定
            sqlcmd.Connection = sqlcon

            'テーブル名の語尾に"_fs"を追加
            sqlcmd.CommandText = CorrectSql(sqlQuery)
            ' On success this is the JSON from readData, or an empty string when the query returns
            ' no rows.
            returnVal = readData(sqlcmd)

            If sqlcon.State <> ConnectionState.Closed Then sqlcon.Close()
            sqlcon.Dispose()

        Catch ex As Exception
            LogWriter.writeErrorLog(
                sqlcmd.CommandText & vbCrLf _
                & ex.Message & vbCrLf _
                & ex.StackTrace, Nothing)

            sqlcmd.Dispose()
            If sqlcon IsNot Nothing Then sqlcon.Close()

            ' Callers tell failure from data by the leading NG, which is followed by a tab, the
            ' message, a line break and the stack trace.
            Return "NG" & vbTab & ex.Message & vbCrLf & ex.StackTrace
        End Try
        Return returnVal
    End Function

    Private Function readData(sqlcmd As SqlClient.SqlCommand) As String
        ' KeyInfo makes the schema table carry BaseTableName and BaseColumnName, which name the
        ' fields and select the nesting below.
        Dim sqlReader As SqlClient.SqlDataReader =
            sqlcmd.ExecuteReader(CommandBehavior.KeyInfo)

        Dim returnVal As String = ""
        If sqlReader.HasRows Then
            Dim tablename As Object
            Dim tblSchemaInfo As DataTable = sqlReader.GetSchemaTable

            Dim recordDataTable As New DataTable
            recordDataTable.Load(sqlReader)
            tablename = tblSchemaInfo.Rows(0).Item("BaseTableName")

            'JSONシリアライズ用のDictionaryを作る-----------------------------------
            '基底TBLとサブTBLのDictionary
            Dim tablesDictionary As New Dictionary(Of String, Object)
            'TBLの全レコードのDictionaryのListを作成
            Dim recordArr As New ArrayList
            'ルートのDictionary作成
            Dim rootDictionary As New Dictionary(Of String, Object)

            '全レコード分
            For i As Integer = 0 To recordDataTable.Rows.Count - 1
                'JSONのDictionary一個分を依頼
                Dim appendDictionary = GetJsonDictionary(recordDataTable, tblSchemaInfo, CStr(tablename), tablename, i)
                'Dictionaryを配列に追加
                recordArr.Add(appendDictionary)
            Next

            ' The root table is the base table of the first result column, so the output has the
            ' shape {"ROOT": {trimmed name: [one object per row]}}.
            tablesDictionary.Add(SqlAccessProvider.TrimTableNameFsSuffix(tablename), recordArr)
            rootDictionary.Add("ROOT", tablesDictionary)
            'JSONの文字列を作る
            returnVal = JSON.データエンコード(rootDictionary)

            'Clear--------------------------------------
            recordDataTable.Clear()
            tblSchemaInfo.Clear()
            recordArr.Clear()
            tablesDictionary.Clear()
            rootDictionary.Clear()
        End If

        sqlReader.Close()
        Return returnVal
    End Function

    Private Function GetJsonDictionary(
        recordDataTable As DataTable, tableNameDataTable As DataTable,
        tableName As String, addedTableName As String, rowIndex As Integer
    ) As Dictionary(Of String, Object)
        Dim jsonDic As New Dictionary(Of String, Object)
        Dim tableNameStr As New Text.StringBuilder(addedTableName)
        Dim subTableName As String = ""
        Dim cIndex As Integer = 0
        Dim hasSubTable As Boolean = False
        Dim columnRowTableName As String = ""

        For cIndex = 0 To recordDataTable.Columns.Count - 1
            '値を取得
            Dim val As Object = recordDataTable.Rows(rowIndex)(cIndex)
            'VArbinaryだったらstringに変換
            If TypeOf val Is Byte() Then val = BinarySerializer.BytesToFcString(val)
            'テーブル名を取得
            columnRowTableName = tableNameDataTable.Rows(cIndex).Item("BaseTableName")

            ' Schema row cIndex describes result column cIndex. Columns of the current table are
            ' added under their base column name, and null values are skipped. Of the other
            ' tables, only the first whose name is not yet in the comma-joined list becomes this
            ' level's child.
            If tableName = columnRowTableName And Not IsDBNull(val) Then
                '適応されたカラムと同じテーブルの場合且つ値がヌルでない場合
                jsonDic.Add(tableNameDataTable.Rows(cIndex).Item("BaseColumnName").ToString, val)
            ElseIf InStr(tableNameStr.ToString, columnRowTableName) = 0 And hasSubTable = False Then
                'まだサブテーブルを保存してない場合
                tableNameStr.Append(",")
                tableNameStr.Append(columnRowTableName)
                subTableName = columnRowTableName
                hasSubTable = True
            End If
        Next

        ' Example: the result has columns from tables A, B and C. The call for A picks B and
        ' extends the list to "A,B". The call for B picks C, giving "A,B,C". The call for C finds
        ' no new table and stops. The result is {A fields, B: {B fields, C: {C fields}}}.
        If (hasSubTable = True) Then
            '子がある時
            'DictionaryにDictionaryを追加。
            jsonDic.Add(subTableName, GetJsonDictionary(recordDataTable, tableNameDataTable, subTableName, tableNameStr.ToString, rowIndex))
        End If

        Return jsonDic
    End Function


End Class
