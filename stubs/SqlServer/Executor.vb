' Stands in for SQL Server: runs one connection's statements on the SQLite file of its current database
' and turns SQLite's answers (Int64/Double/String/byte[]) into typed TDS result sets.
Imports System.Data
Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>An error that reaches the client as an ERROR token with this number.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Friend Class Executor
    Implements IDisposable

    Friend ReadOnly Srv As Server
    Private ReadOnly loginDb As String
    Public Database As String
    Friend Conn As SqliteConnection
    Public TranCount As Integer
    Public LastRowCount As Long
    Private tranId As Long
    Private noCount, browse, fmtOnly As Boolean
    Private ReadOnly savepoints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly attached As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly catalogs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private textColumns As HashSet(Of String)
    Private ReadOnly tableInfo As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    Sub New(server As Server, db As String)
        Srv = server : loginDb = db
        Open(db)
    End Sub

    Friend Sub Open(name As String)
        If Conn IsNot Nothing Then Conn.Dispose()
        Conn = Srv.Connect(name, Me)
        Database = name
        Run("ATTACH DATABASE ':memory:' AS [sys]")
        Run("ATTACH DATABASE ':memory:' AS [INFORMATION_SCHEMA]")
        attached.Clear()
        If name <> "tempdb" Then
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @f AS [tempdb]"
                cmd.Parameters.AddWithValue("@f", Srv.FilePath(Srv.FindDatabase("tempdb")))
                cmd.ExecuteNonQuery()
            End Using
            attached("tempdb") = "tempdb"
        End If : textColumns = Nothing : savepoints.Clear()
    End Sub

    ''' <summary>Pooled connection reuse: roll back, drop #temp tables, go back to the login database, default options.</summary>
    Sub Reset()
        If TranCount > 0 Then EndTransaction("ROLLBACK") : TranCount = 0
        If Not String.Equals(Database, loginDb, StringComparison.OrdinalIgnoreCase) Then
            Open(loginDb)
        Else
            Dim temps As New List(Of String)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "SELECT name FROM temp.sqlite_master WHERE type = 'table'"
                Using r = cmd.ExecuteReader()
                    While r.Read() : temps.Add(r.GetString(0)) : End While
                End Using
            End Using
            For Each t In temps
                Run("DROP TABLE temp.[" & t & "]")
            Next
        End If
        noCount = False : browse = False : fmtOnly = False
    End Sub

    Sub Interrupt()
        Dim c = Conn
        If c IsNot Nothing Then SQLitePCL.raw.sqlite3_interrupt(c.Handle)
    End Sub

    Private ReadOnly globals As New HashSet(Of String)

    ''' <summary>A ##table this session created: SQL Server drops it when the session ends.</summary>
    Sub CreatedGlobal(name As String)
        globals.Add(name)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Conn IsNot Nothing Then
            Try
                If TranCount > 0 Then EndTransaction("ROLLBACK")
                ' Each ## table is dropped as soon as the session that created it closes, even
                ' while another session still uses it. SQL Server keeps such a table until every
                ' other task has stopped referencing it.
                For Each g In globals
                    Run("DROP TABLE IF EXISTS " & If(Database = "tempdb", "", "[tempdb].") & "[" & g & "]")
                Next
            Catch ex As SqliteException
            End Try
            Conn.Dispose()
            Conn = Nothing
        End If
    End Sub

    Friend Sub Run(sql As String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a batch; False after an error (the ERROR token is written).</summary>
    Public CurrentParams As Dictionary(Of String, Object)
    ''' <summary>Types of the outer SELECT's CAST/CONVERT items, by column.</summary>
    Public TypeHints As List(Of String)
    Friend Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_TRACE") = "1"

    Function Execute(text As String, params As Dictionary(Of String, Object), w As TokenWriter, done As Integer) As Boolean
        CurrentParams = params
        tableInfo.Clear() : textColumns = Nothing ' other connections may have changed the schema
        Try
            RunBatch(text, params, w, done)
        Catch ex As SqliteException When ex.SqliteErrorCode = 9
            If done = &HFD Then w.Done(&HFD, 3, 0, 0)
            Return False ' interrupted by an attention, which the session acknowledges
        Catch ex As Exception
            Dim e = Srv.Describe(ex)
            w.Message(True, e.Number, 16, e.Message, Srv.Name)
            If done = &HFD Then w.Done(&HFD, 3, 0, 0)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>Runs a batch; errors are thrown (EXEC('...') and sp_executesql run through here too).</summary>
    Friend Sub RunBatch(text As String, params As Dictionary(Of String, Object), w As TokenWriter, done As Integer)
        Dim stmts = TSql.Split(TSql.Tokenize(text))
        Dim i = 0
        While i < stmts.Count
            Unit(stmts, i, params, w, done, True)
        End While
    End Sub

    Private Shared Function IsBlock(st As List(Of Token)) As Boolean
        Return st(0).IsWord("BEGIN") AndAlso (st.Count = 1 OrElse Not st(1).IsWord("TRAN", "TRANSACTION", "DISTRIBUTED"))
    End Function

    ''' <summary>Runs (or skips) one statement, BEGIN ... END block or IF ... [ELSE ...] at stmts(i).</summary>
    Private Sub Unit(stmts As List(Of List(Of Token)), ByRef i As Integer, params As Dictionary(Of String, Object), w As TokenWriter, done As Integer, run As Boolean)
        Dim st = stmts(i)
        i += 1
        If IsBlock(st) Then
            If st.Count > 1 Then stmts.Insert(i, st.GetRange(1, st.Count - 1))
            While i < stmts.Count AndAlso Not stmts(i)(0).IsWord("END")
                Unit(stmts, i, params, w, done, run)
            End While
            If i < stmts.Count Then i += 1
        ElseIf st(0).IsWord("IF") Then
            Dim cond = False
            If run Then
                catalogs.Clear()
                Dim sql = "SELECT CASE WHEN " & TSql.Rewrite(st.GetRange(1, st.Count - 1), Me) & " THEN 1 ELSE 0 END"
                If catalogs.Count > 0 Then Catalog.Fill(Me, catalogs)
                Using cmd = Conn.CreateCommand()
                    cmd.CommandText = sql
                    Bind(cmd, params)
                    cond = CLng(cmd.ExecuteScalar()) = 1
                End Using
            End If
            If i < stmts.Count Then Unit(stmts, i, params, w, done, run AndAlso cond)
            If i < stmts.Count AndAlso stmts(i)(0).IsWord("ELSE") Then
                Dim e = stmts(i)
                If e.Count > 1 Then stmts(i) = e.GetRange(1, e.Count - 1) Else i += 1
                If i < stmts.Count Then Unit(stmts, i, params, w, done, run AndAlso Not cond)
            End If
        ElseIf run Then
            Statement(st, params, w, done)
        End If
    End Sub

    Private Shared Sub Bind(cmd As SqliteCommand, params As Dictionary(Of String, Object))
        If params Is Nothing Then Return
        For Each p In params
            cmd.Parameters.AddWithValue(If(p.Key.StartsWith("@"), p.Key, "@" & p.Key), ToSqlite(p.Value))
        Next
    End Sub

    Private Sub Statement(st As List(Of Token), params As Dictionary(Of String, Object), w As TokenWriter, done As Integer)
        Dim head = If(st(0).Kind = "W"c, st(0).Text.ToUpperInvariant(), "")
        Dim second = If(st.Count > 1, st(1).Text.ToUpperInvariant(), "")
        Select Case head
            Case "USE"
                Dim name = Srv.FindDatabase(st(1).Text)
                If name Is Nothing Then Throw New SqlError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", st(1).Text))
                Dim old = Database
                Open(name)
                w.EnvString(1, name, old)
                w.Done(done, 1, 0, 0)
            Case "BEGIN"
                ' BEGIN DISTRIBUTED TRANSACTION also arrives here and opens only an ordinary local
                ' SQLite transaction, with no distributed transaction coordinator as in SQL
                ' Server.
                Begin(w) : w.Done(done, 1, 0, 0)
            Case "COMMIT"
                Commit(w, False) : w.Done(done, 1, 0, 0)
            Case "ROLLBACK"
                Dim name = If(st.Count > 2, st(2).Text, If(st.Count = 2 AndAlso Not st(1).IsWord("TRAN", "TRANSACTION", "WORK"), st(1).Text, Nothing))
                Rollback(w, name) : w.Done(done, 1, 0, 0)
            Case "SAVE"
                SavePoint(st(2).Text) : w.Done(done, 1, 0, 0)
            Case "SET"
                ' Only these three options are kept. Any other SET option, such as XACT_ABORT,
                ' DATEFORMAT or ANSI_NULLS, is accepted and has no effect here, whereas SQL Server
                ' applies it to the session.
                Dim isOn = st.Count > 2 AndAlso st(2).IsWord("ON")
                Select Case second
                    Case "NOCOUNT" : noCount = isOn
                    Case "NO_BROWSETABLE" : browse = isOn
                    Case "FMTONLY" : fmtOnly = isOn
                End Select
            Case "CREATE", "DROP", "ALTER", "BACKUP", "RESTORE", "EXEC", "EXECUTE", "RECONFIGURE", "CHECKPOINT", "DBCC", "PRINT", "GO"
                If Not Catalog.Run(Me, st, params, w, done) Then Sqlite(st, params, w, done)
                If head <> "EXEC" AndAlso head <> "EXECUTE" Then textColumns = Nothing : tableInfo.Clear()
            Case Else
                Sqlite(st, params, w, done)
        End Select
    End Sub

    ''' <summary>COMMIT or ROLLBACK, unless SQLite has already ended the transaction (an error, or USE in between).</summary>
    Private Sub EndTransaction(sql As String)
        If SQLitePCL.raw.sqlite3_get_autocommit(Conn.Handle) = 0 Then Run(sql)
    End Sub

    Friend Sub Begin(w As TokenWriter)
        If TranCount = 0 Then
            Run("BEGIN")
            tranId += 1
            w.EnvBytes(8, BitConverter.GetBytes(tranId), New Byte() {})
        End If
        TranCount += 1
    End Sub

    Friend Sub Commit(w As TokenWriter, all As Boolean)
        If TranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TranCount = If(all, 0, TranCount - 1)
        If TranCount = 0 Then
            EndTransaction("COMMIT")
            savepoints.Clear()
            w.EnvBytes(9, New Byte() {}, BitConverter.GetBytes(tranId))
        End If
    End Sub

    Friend Sub Rollback(w As TokenWriter, name As String)
        If TranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        ' A name that is not a known savepoint rolls back the whole transaction here. SQL Server
        ' instead rejects a name that matches neither a savepoint nor the outermost transaction,
        ' with error 6401.
        If name IsNot Nothing AndAlso savepoints.Contains(name) Then
            Run("ROLLBACK TO [" & name & "]")
            Return
        End If
        EndTransaction("ROLLBACK")
        TranCount = 0
        savepoints.Clear()
        w.EnvBytes(10, New Byte() {}, BitConverter.GetBytes(tranId))
    End Sub

    Friend Sub SavePoint(name As String)
        Run("SAVEPOINT [" & name & "]")
        savepoints.Add(name)
    End Sub

    ''' <summary>Attaches another database for a three-part name and returns its schema alias.</summary>
    Function Attach(name As String) As String
        Dim canonical = Srv.FindDatabase(name)
        If canonical Is Nothing Then Throw New SqlError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name))
        If Not attached.ContainsKey(canonical) Then
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @f AS [" & canonical & "]"
                cmd.Parameters.AddWithValue("@f", Srv.FilePath(canonical))
                cmd.ExecuteNonQuery()
            End Using
            attached(canonical) = canonical
        End If
        Return canonical
    End Function

    Sub UseCatalog(schema As String, view As String)
        catalogs.Add(schema.ToLowerInvariant() & "." & view.ToLowerInvariant())
    End Sub

    ''' <summary>True when the token names a string-typed column of some table of this database.</summary>
    Function IsText(t As Token) As Boolean
        If Not t.IsName Then Return False
        If textColumns Is Nothing Then
            textColumns = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = "SELECT p.name, p.type FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        If TypeMap.Kind(r.GetString(1)) = "nvarchar" Then textColumns.Add(r.GetString(0))
                    End While
                End Using
            End Using
        End If
        Return textColumns.Contains(t.Text)
    End Function

    Friend Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Date Then Return TypeMap.FormatDate(CDate(v))
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Byte OrElse TypeOf v Is Short Then Return CLng(v)
        Return v
    End Function

    Private Sub Sqlite(st As List(Of Token), params As Dictionary(Of String, Object), w As TokenWriter, done As Integer)
        catalogs.Clear()
        hiddenCount = If(browse, AddHiddenKeys(st), 0)
        Dim sql = TSql.Rewrite(st, Me)
        If Trace Then Console.Error.WriteLine("{2} [{0}] {1}", Database, sql, Date.Now.ToString("HH:mm:ss.fff"))
        If catalogs.Count > 0 Then Catalog.Fill(Me, catalogs)
        Dim head = If(st(0).Kind = "W"c, st(0).Text.ToUpperInvariant(), "")
        ' With FMTONLY ON, statements other than SELECT are skipped, but a SELECT still runs in
        ' full and WriteResult only drops its rows afterwards. SQL Server returns just the column
        ' metadata without running the query.
        If fmtOnly AndAlso head <> "SELECT" Then Return
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            Bind(cmd, params)
            Using r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    WriteResult(r, w, done)
                    Return
                End If
                Dim n = Math.Max(r.RecordsAffected, 0)
                LastRowCount = n
                Dim code = If(head = "INSERT", &HC3, If(head = "UPDATE", &HC5, If(head = "DELETE", &HC4, 0)))
                If code = 0 Then
                    w.Done(done, 1, 0, 0)
                Else
                    w.Done(done, 1 Or If(noCount, 0, &H10), code, n)
                End If
            End Using
        End Using
    End Sub

    Private hiddenCount As Integer

    ''' <summary>Browse mode (KeyInfo): a single-table SELECT gets the primary key columns it leaves out, sent hidden.</summary>
    Private Function AddHiddenKeys(st As List(Of Token)) As Integer
        If Not st(0).IsWord("SELECT") OrElse st.Any(Function(t) t.IsWord("DISTINCT", "GROUP", "UNION", "JOIN", "INTO")) Then Return 0
        Dim d = 0, from = -1
        For i = 0 To st.Count - 1
            If st(i).Is_("(") Then d += 1
            If st(i).Is_(")") Then d -= 1
            If d = 0 AndAlso st(i).IsWord("FROM") Then from = i : Exit For
        Next
        If from < 0 OrElse from + 1 >= st.Count OrElse Not st(from + 1).IsName Then Return 0
        Dim at = from + 1
        While at + 2 < st.Count AndAlso st(at + 1).Is_(".") : at += 2 : End While
        Dim table = st(at).Text, tableAlias = table
        Dim nxt = at + 1
        If nxt < st.Count AndAlso st(nxt).IsWord("AS") Then nxt += 1
        If nxt < st.Count AndAlso st(nxt).IsName AndAlso Not st(nxt).IsWord("WHERE", "ORDER", "WITH", "OPTION", "FOR", "HAVING") Then tableAlias = st(nxt).Text : nxt += 1
        If nxt < st.Count AndAlso st(nxt).Is_(",") Then Return 0
        Dim listed = st.GetRange(1, from - 1)
        If listed.Any(Function(t) t.Is_("*")) Then Return 0
        Dim keys As New List(Of String)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM pragma_table_info(@t, 'main') WHERE pk > 0 ORDER BY pk"
            cmd.Parameters.AddWithValue("@t", table)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim k = r.GetString(0)
                    If Not listed.Any(Function(t) t.IsName AndAlso String.Equals(t.Text, k, StringComparison.OrdinalIgnoreCase)) Then keys.Add(k)
                End While
            End Using
        End Using
        For Each k In keys
            st.InsertRange(from, {New Token("P"c, ","), New Token("Q"c, tableAlias), New Token("P"c, "."), New Token("Q"c, k)})
            from += 4
        Next
        Return keys.Count
    End Function

    Private Function Info(catalogName As String, table As String) As DataTable
        Dim key = catalogName & "." & table
        Dim dt As DataTable = Nothing
        If tableInfo.TryGetValue(key, dt) Then Return dt
        dt = New DataTable()
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = "SELECT name, type, [notnull], pk, (SELECT sql FROM [" & catalogName & "].sqlite_master WHERE name = @t) FROM pragma_table_info(@t, @s)"
            cmd.Parameters.AddWithValue("@t", table)
            cmd.Parameters.AddWithValue("@s", catalogName)
            Using r = cmd.ExecuteReader()
                dt.Load(r)
            End Using
        End Using
        tableInfo(key) = dt
        Return dt
    End Function

    ''' <summary>Writes a result set built here (procedures, RESTORE ... ONLY) with declared column types.</summary>
    Friend Sub WriteRows(w As TokenWriter, done As Integer, names As String(), decls As String(), rows As List(Of Object()))
        Dim cols As New List(Of Column)
        For i = 0 To names.Length - 1
            Dim c As New Column With {.Name = names(i)}
            TypeMap.Apply(c, decls(i), rows, i)
            cols.Add(c)
        Next
        w.ColMetadata(cols)
        For Each r In rows
            w.Row(cols, r)
        Next
        w.Done(done, 1 Or If(noCount, 0, &H10), &HC1, rows.Count)
    End Sub

    Private Sub WriteResult(r As SqliteDataReader, w As TokenWriter, done As Integer)
        Dim schema = r.GetSchemaTable()
        Dim rows As New List(Of Object())
        While r.Read()
            Dim vals(r.FieldCount - 1) As Object
            r.GetValues(vals)
            rows.Add(vals)
        End While
        If fmtOnly Then rows.Clear()
        Dim cols As New List(Of Column)
        For i = 0 To r.FieldCount - 1
            Dim c As New Column With {.Name = r.GetName(i)}
            Dim sr = schema.Rows(i)
            Dim decl As String = Nothing
            Dim notNull = False
            Dim table = TryCast(sr("BaseTableName"), String)
            Dim colName = TryCast(sr("BaseColumnName"), String)
            Dim cat = If(TryCast(sr("BaseCatalogName"), String), "main")
            If Not String.IsNullOrEmpty(table) AndAlso Not String.IsNullOrEmpty(colName) Then
                For Each row As DataRow In Info(cat, table).Rows
                    If String.Equals(CStr(row(0)), colName, StringComparison.OrdinalIgnoreCase) Then
                        decl = CStr(row(1))
                        Dim isRowId = CLng(row(3)) > 0 AndAlso decl.Equals("INTEGER", StringComparison.OrdinalIgnoreCase)
                        notNull = CLng(row(2)) <> 0 OrElse isRowId
                        c.IsKey = CLng(row(3)) > 0
                        c.IsIdentity = isRowId AndAlso Not IsDBNull(row(4)) AndAlso CStr(row(4)).ToUpperInvariant().Contains("AUTOINCREMENT")
                    End If
                Next
                If cat = "main" OrElse attached.ContainsKey(cat) Then c.BaseTable = table : c.BaseColumn = colName
            End If
            If decl Is Nothing AndAlso TypeHints IsNot Nothing AndAlso i < TypeHints.Count Then decl = TypeHints(i)
            TypeMap.Apply(c, decl, rows, i)
            c.Hidden = i >= r.FieldCount - hiddenCount
            Dim ord = i
            c.Nullable = Not notNull OrElse rows.Any(Function(v) IsDBNull(v(ord)))
            cols.Add(c)
        Next
        w.ColMetadata(cols)
        If browse Then w.BrowseInfo(cols)
        For Each v In rows
            w.Row(cols, v)
        Next
        LastRowCount = rows.Count
        w.Done(done, 1 Or If(noCount, 0, &H10), &HC1, rows.Count)
    End Sub
End Class
