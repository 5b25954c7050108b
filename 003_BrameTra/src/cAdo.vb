Imports System.Data.SqlClient

''' <summary>
''' ADO-recordset-like wrapper over System.Data.SqlClient: one connection, one current recordset
''' (kept in memory), one edit buffer and at most one transaction.
''' </summary>
Public Class cAdo
    Implements IDisposable

    ''' <summary>True while a transaction is open (set by BeginTransaction); reads then go to the update connection.</summary>
    Public Shared Isロック中 As Boolean = False
    ''' <summary>Compact edition (unit testing): connection data come from PropRes only.</summary>
    Public Shared IsCe As Boolean = False
    ''' <summary>Suppresses the log line of CloseAll (application end).</summary>
    Public Shared IsCloseLogなし As Boolean = False

    Public Property IsReadOnly As Boolean
    Public ReadOnly Property IsUpdate As Boolean
    Public ReadOnly Property DataSource As String = ""
    Public ReadOnly Property DBName As String = ""

    Private mConnectionString As String
    Private mCn As SqlConnection
    Private mTran As SqlTransaction
    ''' <summary>
    ''' The rows of the current recordset, held in memory; GetRs and GetRs_Update replace it, and
    ''' CloseAll drops it, which makes EOF True.
    ''' </summary>
    Private mTable As DataTable
    ''' <summary>
    ''' Index of the current row in mTable; EOF is True once it reaches the row count.
    ''' </summary>
    Private mRow As Integer
    ''' <summary>
    ''' A record started by Append and not yet inserted; while it is set, every read and write goes
    ''' to it instead of mTable.Rows(mRow).
    ''' </summary>
    Private mNewRow As DataRow
    ''' <summary>
    ''' Not empty only after GetRs_Update; Append and Update refuse to run while it is empty.
    ''' </summary>
    Private mTableName As String = ""
    ''' <summary>
    ''' Primary key columns saved by GetRs_Update before the local key is removed; Update uses them
    ''' to find the row.
    ''' </summary>
    Private mKeys As DataColumn()

    Public Sub New(isUpdate As Boolean)
        Me.IsUpdate = isUpdate
    End Sub

    ''' <summary>
    ''' Credentials come from the MSEE section of the ini file. An empty uid means Windows
    ''' integrated security; otherwise the pwd value is used.
    ''' </summary>
    Public Sub OpenAdo(ds As String, db As String)
        _DataSource = ds.TrimEnd("\"c)
        _DBName = db
        Dim b As New SqlConnectionStringBuilder()
        b.DataSource = _DataSource
        If "" <> db Then b.InitialCatalog = db
        Dim uid As String = fc.IniFc.GetString("MSEE", "uid")
        If "" = uid Then
            b.IntegratedSecurity = True
        Else
            b.UserID = uid
            b.Password = fc.IniFc.GetString("MSEE", "pwd")
        End If
        ' A zero or negative IniLoginTimeOut leaves the builder's default timeout.
        If 0 < PropIni.IniLoginTimeOut Then b.ConnectTimeout = PropIni.IniLoginTimeOut
        mConnectionString = b.ConnectionString
        ' mCn is assigned before Open, so after a failed login it still holds the unopened
        ' connection, and the next NewCommand tries Open again.
        mCn = New SqlConnection(mConnectionString)
        Try
            mCn.Open()
            PropRes.IsSQL_Server_ログイン成功 = True
        Catch ex As Exception
            PropDB.IsConnectionError = True
            PropLog.SqlLogPut("接続エラー：" & _DataSource & " " & db & " " & ex.Message, True)
            Throw
        End Try
    End Sub

    Private Function NewCommand(sql As String) As SqlCommand
        ' Only OpenAdo sets the connection string, so no statement can run before it.
        If mConnectionString Is Nothing Then Throw New InvalidOperationException("OpenAdo has not been called.")
        ' After CloseAll the next command connects again.
        If mCn Is Nothing Then mCn = New SqlConnection(mConnectionString)
        ' Reopens a connection that has dropped or been closed.
        If mCn.State <> ConnectionState.Open Then mCn.Open()
        ' Every command is given mTran, so while a transaction is open, all reads and writes of
        ' this instance run inside it.
        Return New SqlCommand(sql, mCn, mTran)
    End Function

    ''' <summary>
    ''' The rows are filled into a new table and replace mTable only on success, so a failed query
    ''' leaves the previous recordset and position as they were.
    ''' </summary>
    Private Sub Fill(sql As String, withKey As Boolean)
        Dim t As New DataTable()
        Using cmd = NewCommand(sql), da As New SqlDataAdapter(cmd)
            ' AddWithKey loads the primary key schema that GetRs_Update reads into mKeys.
            If withKey Then da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            Try
                da.Fill(t)
            Catch ex As SqlException
                PropLog.SqlLogPut("SQLエラー：" & ex.Message & " - " & sql, True)
                Throw
            End Try
        End Using
        mTable = t
        mRow = 0
        ' A new read discards any pending Append.
        mNewRow = Nothing
    End Sub

    ''' <summary>Reads the rows of sql; the first row becomes current.</summary>
    Public Sub GetRs(sql As String)
        ' Clearing the table name makes the read-only rows refuse Append and Update.
        mTableName = ""
        Fill(sql, False)
    End Sub

    ''' <summary>Reads the rows of table that match where (all rows when where is empty) for editing.</summary>
    Public Sub GetRs_Update(table As String, where As String)
        Dim sql As String = "Select * From [" & table & "]"
        ' A where made only of spaces reads every row of the table.
        If "" <> Trim(where) Then sql &= " Where " & where
        Fill(sql, True)
        ' This is set only after Fill succeeds, so a failed read keeps the earlier table name.
        mTableName = table
        ' The key is kept for Update; the local copy takes rows whose defaults the server fills.
        mKeys = mTable.PrimaryKey
        mTable.PrimaryKey = Nothing
        mTable.Constraints.Clear()
        For Each c As DataColumn In mTable.Columns
            c.AllowDBNull = True
            c.ReadOnly = False
        Next
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            ' A pending appended record counts as current, so EOF is False even on an empty table
            ' after Append.
            If mNewRow IsNot Nothing Then Return False
            Return mTable Is Nothing OrElse mRow >= mTable.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' No bounds check: moving past the last row makes EOF True, and reading a value then throws.
    ''' </summary>
    Public Sub MoveNext()
        mRow += 1
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return If(mTable Is Nothing, 0, mTable.Rows.Count)
        End Get
    End Property

    ''' <summary>
    ''' Strips spaces and surrounding brackets, e.g. " [Name] " gives "Name", so callers may pass
    ''' names in SQL form.
    ''' </summary>
    Private Function Col(name As String) As String
        Return name.Trim().TrimStart("["c).TrimEnd("]"c)
    End Function

    Private Function CurrentRow() As DataRow
        If mNewRow IsNot Nothing Then Return mNewRow
        If EOF() Then Throw New InvalidOperationException("EOF: no current record.")
        Return mTable.Rows(mRow)
    End Function

    Private Function Value(name As String) As Object
        Return CurrentRow()(Col(name))
    End Function

    Public Function GetString(name As String) As String
        Dim v As Object = Value(name)
        ' GetString returns "" for NULL.
        If IsDBNull(v) Then Return ""
        Return CStr(v)
    End Function

    Public Function GetDate(name As String) As Date
        Dim v As Object = Value(name)
        ' GetDate returns Nothing for NULL, which is Date.MinValue.
        If IsDBNull(v) Then Return Nothing
        Return CDate(v)
    End Function

    Public Function GetInt(name As String) As Integer
        Dim v As Object = Value(name)
        ' GetInt returns 0 for NULL; CInt rounds non-integer values to even, e.g. 2.5 gives 2.
        If IsDBNull(v) Then Return 0
        Return CInt(v)
    End Function

    Private Sub SetValue(name As String, v As Object)
        CurrentRow()(Col(name)) = v
    End Sub

    Public Sub SetString(name As String, v As String)
        ' Only Nothing is stored as NULL; an empty string is stored as "".
        SetValue(name, If(v Is Nothing, CObj(DBNull.Value), v))
    End Sub

    Public Sub SetDate(name As String, v As Date)
        ' A date that mAdo.isNullDate accepts is stored as NULL.
        SetValue(name, If(mAdo.isNullDate(v), CObj(DBNull.Value), v))
    End Sub

    Public Sub SetInt(name As String, v As Integer)
        SetValue(name, v)
    End Sub

    ''' <summary>Starts a new record in the edit buffer; Update inserts it.</summary>
    Public Sub Append()
        If mTable Is Nothing OrElse "" = mTableName Then Throw New InvalidOperationException("Append needs GetRs_Update first.")
        ' The new row is not added to mTable here; Update adds it only after the INSERT succeeds.
        mNewRow = mTable.NewRow()
    End Sub

    ''' <summary>Writes the current record back (UPDATE) or inserts the appended one (INSERT).</summary>
    Public Sub Update()
        If "" = mTableName Then Throw New InvalidOperationException("Update needs GetRs_Update first.")
        Dim sql As New System.Text.StringBuilder()
        Using cmd = NewCommand("")
            If mNewRow IsNot Nothing Then
                Dim cols As New List(Of String)
                Dim vals As New List(Of String)
                For Each c As DataColumn In mTable.Columns
                    ' NULL and auto-increment columns are left out of the INSERT, so the server
                    ' applies its defaults and identity values to them.
                    If IsDBNull(mNewRow(c)) OrElse c.AutoIncrement Then Continue For
                    cols.Add("[" & c.ColumnName & "]")
                    vals.Add(AddParam(cmd, mNewRow(c)))
                Next
                sql.AppendFormat("INSERT INTO [{0}] ({1}) VALUES ({2})", mTableName, String.Join(", ", cols), String.Join(", ", vals))
            Else
                Dim row As DataRow = CurrentRow()
                ' A row with no edits sends nothing.
                If row.RowState <> DataRowState.Modified Then Exit Sub
                Dim sets As New List(Of String)
                For Each c As DataColumn In mTable.Columns
                    ' Only columns whose current value differs from the original go into SET.
                    If Object.Equals(row(c, DataRowVersion.Original), row(c, DataRowVersion.Current)) Then Continue For
                    sets.Add("[" & c.ColumnName & "] = " & AddParam(cmd, row(c)))
                Next
                ' Values set back to their originals leave the row Modified with nothing to write,
                ' so it is accepted locally without a statement.
                If sets.Count = 0 Then row.AcceptChanges() : Exit Sub
                ' The row is found by its key columns, or by all its original values when the table has none.
                Dim keys As DataColumn() = If(mKeys.Length > 0, mKeys, mTable.Columns.Cast(Of DataColumn)().Where(Function(c) c.DataType IsNot GetType(Byte())).ToArray())
                Dim conds As New List(Of String)
                For Each c As DataColumn In keys
                    Dim o As Object = row(c, DataRowVersion.Original)
                    ' A NULL original is matched with Is Null, because = never matches NULL in
                    ' SQL.
                    conds.Add(If(IsDBNull(o), "[" & c.ColumnName & "] Is Null", "[" & c.ColumnName & "] = " & AddParam(cmd, o)))
                Next
                sql.AppendFormat("UPDATE [{0}] SET {1} WHERE {2}", mTableName, String.Join(", ", sets), String.Join(" And ", conds))
            End If
            cmd.CommandText = sql.ToString()
            Try
                cmd.ExecuteNonQuery()
            Catch ex As SqlException
                PropLog.SqlLogPut("SQLエラー：" & ex.Message & " - " & cmd.CommandText, True)
                Throw
            End Try
        End Using
        ' These steps run only after the statement succeeds. On an error the appended buffer is
        ' kept, so Update can be called again.
        If mNewRow IsNot Nothing Then
            mTable.Rows.Add(mNewRow)
            ' The inserted record becomes the current row.
            mRow = mTable.Rows.Count - 1
            mNewRow = Nothing
        End If
        ' The values just written become the new originals, so the next Update compares against
        ' them.
        mTable.AcceptChanges()
    End Sub

    Private Function AddParam(cmd As SqlCommand, v As Object) As String
        ' Names are numbered by the count so far (@p0, @p1, …), so the SET and WHERE values of one
        ' command never clash.
        Dim name As String = "@p" & cmd.Parameters.Count
        Dim p As SqlParameter = cmd.Parameters.AddWithValue(name, v)
        If TypeOf v Is Date Then p.SqlDbType = SqlDbType.DateTime
        Return name
    End Function

    ''' <summary>
    ''' Runs a statement (a String or StringBuilder) and returns the rows affected. Errors are logged,
    ''' shown when isエラー表示 is set, and thrown when isエラー時例外 is set.
    ''' </summary>
    Public Function ExecCmd(sql As Object, isエラー表示 As Boolean, Optional isログ出力なし As Boolean = False,
                            Optional isエラー時例外 As Boolean = True, Optional parameters As SqlParameter() = Nothing) As Integer
        ' ToString lets a StringBuilder be passed as well as a String.
        Using cmd = NewCommand(sql.ToString())
            If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
            Try
                Return cmd.ExecuteNonQuery()
            Catch ex As SqlException
                If Not isログ出力なし Then PropLog.SqlLogPut("SQLエラー：" & ex.Message & " - " & cmd.CommandText, True)
                If isエラー表示 Then fc.aシステム関係._アウトプット(ex.Message, ex)
                If isエラー時例外 Then Throw
                ' -1 is returned only when the error is swallowed, which sets it apart from a row
                ' count of zero or more.
                Return -1
            End Try
        End Using
    End Function

    Public Sub BeginTransaction()
        ' A second call while a transaction is open is ignored; there is no nesting.
        If mTran IsNot Nothing Then Exit Sub
        ' The empty command makes sure mCn exists and is open, reconnecting after CloseAll, before
        ' the transaction starts.
        NewCommand("").Dispose()
        mTran = mCn.BeginTransaction()
        ' The flag is Shared, so it reflects the last call on any instance.
        Isロック中 = True
    End Sub

    Public Sub CommitTransaction()
        ' The Shared flag is cleared even when this instance had no transaction open.
        If mTran IsNot Nothing Then mTran.Commit()
        mTran = Nothing
        Isロック中 = False
    End Sub

    Public Sub RollbackTransaction()
        If mTran IsNot Nothing Then mTran.Rollback()
        mTran = Nothing
        Isロック中 = False
    End Sub

    ''' <summary>Ends the current step. Rows, edit buffer, transaction and connection stay; only CloseAll disconnects.</summary>
    Public Sub Close()
    End Sub

    ''' <summary>Rolls back an open transaction, drops the rows and disconnects (a later command connects again).</summary>
    Public Sub CloseAll()
        ' Closing the connection with a transaction still open would lose its work, so it is
        ' rolled back explicitly first.
        If mTran IsNot Nothing Then RollbackTransaction()
        mTable = Nothing
        mNewRow = Nothing
        If mCn IsNot Nothing Then
            mCn.Dispose()
            mCn = Nothing
            ' The log line is written only when a connection object existed to close.
            If Not IsCloseLogなし Then PropLog.SqlLogPut("切断：" & _DataSource & " " & _DBName, False)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose only disconnects, and the instance keeps its connection string, so a later
        ' command reconnects.
        CloseAll()
    End Sub
End Class
