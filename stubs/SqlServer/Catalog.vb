' Stands in for SQL Server: server-level statements (CREATE/DROP/ALTER DATABASE, BACKUP, RESTORE,
' sp_configure, sp_spaceused, sp_rename, PRINT) and the catalog views (sys.*, INFORMATION_SCHEMA),
' all built from the SQLite files. Each database file keeps its file and filegroup list in the
' tables __sys_files and __sys_filegroups; master keeps the server options in __sys_configurations.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' Run takes each parsed statement and returns True when it handled it, so the caller skips SQLite.
''' Fill, ObjectId, IdOf, ServerProperty and ConfigValue serve queries. The __sys_* tables are
''' created on first use by Files and EnsureConfig, so any database file can be read, even one made
''' outside this module.
''' </summary>
Friend Module Catalog
    ''' <summary>
    ''' Numbers are parsed and formatted with the invariant culture, so option values and sizes do
    ''' not depend on the host locale.
    ''' </summary>
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>A file of a database: type 0 rows, 1 log, 2 FILESTREAM.</summary>
    Private Class DbFile
        ''' <summary>
        ''' AddFile gives file_id as max + 1, starting at 1. The seeded defaults are 1 (rows) and 2
        ''' (log), which REMOVE FILE never deletes.
        ''' </summary>
        Public Id As Integer
        Public Type As Integer
        Public Name As String
        ''' <summary>
        ''' This may be Nothing when it comes from FileSpecs and the spec has no FILENAME; AddFile
        ''' then stores DataDir joined with the logical name.
        ''' </summary>
        Public Physical As String
        ''' <summary>
        ''' This is Nothing for log files, which belong to no filegroup; FileRows then reports
        ''' data_space_id 0 for them.
        ''' </summary>
        Public Group As String
    End Class

    ''' <summary>
    ''' Each array holds configuration_id, minimum, maximum and default, as used by
    ''' sys.configurations, sp_configure and EnsureConfig. Only these names can be set, and lookups
    ''' ignore case. Example: remote access starts at 1, max server memory at Integer.MaxValue, and
    ''' every other option at 0.
    ''' </summary>
    Private ReadOnly Configurable As New Dictionary(Of String, Long())(StringComparer.OrdinalIgnoreCase) From {
        {"filestream access level", {1580, 0, 2, 0}}, {"show advanced options", {518, 0, 1, 0}}, {"xp_cmdshell", {16390, 0, 1, 0}},
        {"clr enabled", {1562, 0, 1, 0}}, {"remote access", {117, 0, 1, 1}}, {"max server memory (MB)", {1544, 128, Integer.MaxValue, Integer.MaxValue}},
        {"contained database authentication", {16396, 0, 1, 0}}, {"backup compression default", {1579, 0, 1, 0}}}

    ''' <summary>Handles a server-level statement; False to let SQLite run it.</summary>
    Function Run(ex As Executor, st As List(Of Token), params As Dictionary(Of String, Object), w As TokenWriter, done As Integer) As Boolean
        Dim head = st(0).Text.ToUpperInvariant()
        ' second is empty for a one-token statement such as RECONFIGURE, so the checks below need
        ' no bounds test.
        Dim second = If(st.Count > 1, st(1).Text.ToUpperInvariant(), "")
        Select Case head
            Case "CREATE", "DROP", "ALTER"
                If head = "ALTER" AndAlso second = "TABLE" Then Return AlterTable(ex, st, w, done)
                ' The table part of the statement is dropped, because SQLite index names are
                ' unique per database. The index name is the token before ON (DROP INDEX IX_a ON
                ' dbo.t gives IX_a), else the last token. IF EXISTS makes a missing index no
                ' error.
                If head = "DROP" AndAlso second = "INDEX" Then
                    Dim onAt = st.FindIndex(Function(t) t.IsWord("ON"))
                    ex.Run("DROP INDEX IF EXISTS [" & If(onAt > 0, st(onAt - 1), st.Last()).Text & "]")
                    w.Done(done, 1, 0, 0)
                    Return True
                End If
                ' CREATE TABLE, DROP VIEW and the like fall back to SQLite; only the DATABASE
                ' forms are handled here.
                If second <> "DATABASE" Then Return False
                If head = "CREATE" Then CreateDatabase(ex, st)
                If head = "DROP" Then DropDatabase(ex, st)
                If head = "ALTER" Then AlterDatabase(ex, st)
            ' BACKUP LOG and other forms do nothing but still complete below.
            Case "BACKUP"
                If second = "DATABASE" Then BackupDatabase(ex, st)
            Case "RESTORE"
                ' Restore returns False for VERIFYONLY and for unknown kinds. Run then still sends
                ' the completion below and returns True, so SQLite never sees a RESTORE.
                If Restore(ex, st, w, done) Then Return True
            Case "EXEC", "EXECUTE"
                Exec(ex, st, params, w, done)
                Return True
            Case "PRINT"
                Using cmd = ex.Conn.CreateCommand()
                    ' The expression after PRINT is rewritten to SQLite and evaluated with SELECT.
                    ' Its single value is sent as an informational message rather than as a result
                    ' set.
                    cmd.CommandText = "SELECT " & TSql.Rewrite(st.GetRange(1, st.Count - 1), ex)
                    w.Message(False, 0, 0, System.Convert.ToString(cmd.ExecuteScalar(), Inv), ex.Srv.Name)
                End Using
                Return True
            Case "RECONFIGURE"
                ' RECONFIGURE copies every configured value into value_in_use in master. Until it
                ' runs, ConfigValue with inUse and the run_value columns keep the old value. For
                ' example, after sp_configure 'filestream access level', 2 the effective level
                ' stays 0.
                Using c = Open(ex.Srv, "master")
                    EnsureConfig(c)
                    Exec(c, "UPDATE __sys_configurations SET value_in_use = value")
                End Using
        End Select
        ' Every handled branch that sent no completion of its own ends here, so the client always
        ' gets one.
        w.Done(done, 1, 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' Callers own the returned connection and close it with Using.
    ''' </summary>
    Private Function Open(srv As Server, db As String) As SqliteConnection
        Return Server.OpenFile(srv.FilePath(db))
    End Function

    Private Sub Exec(c As SqliteConnection, sql As String, ParamArray values As Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Every row is read into object arrays before returning, so the reader is closed before
    ''' callers run further commands on the same connection.
    ''' </summary>
    Private Function Query(c As SqliteConnection, sql As String, ParamArray values As Object()) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim v(r.FieldCount - 1) As Object
                    r.GetValues(v)
                    rows.Add(v)
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>A database name as written, or the value of the @parameter that holds it.</summary>
    Private Function NameOf_(ex As Executor, t As Token) As String
        ' A variable token is replaced by its value from the current parameters, so CREATE
        ' DATABASE @db with @db = 'Shop' creates Shop. A variable that has no such parameter is
        ' used by its own text.
        If t.Kind = "V"c AndAlso ex.CurrentParams IsNot Nothing AndAlso ex.CurrentParams.ContainsKey(t.Text) Then Return CStr(ex.CurrentParams(t.Text))
        Return t.Text
    End Function

    Private Function Existing(ex As Executor, name As String) As String
        ' Returns the spelling FindDatabase gives, so later file paths and comparisons use the
        ' stored name, not the user's casing.
        Dim canonical = ex.Srv.FindDatabase(name)
        If canonical Is Nothing Then Throw New SqlError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name))
        Return canonical
    End Function

    ''' <summary>The file list of a database, created with the defaults on first use.</summary>
    Private Function Files(c As SqliteConnection, srv As Server, db As String) As List(Of DbFile)
        ' The tables are created on demand, so a database made only through CREATE TABLE, or
        ' restored from a backup without them, still gets file tables.
        Exec(c, "CREATE TABLE IF NOT EXISTS __sys_filegroups (data_space_id INTEGER, name TEXT, type TEXT)")
        Exec(c, "CREATE TABLE IF NOT EXISTS __sys_files (file_id INTEGER, type INTEGER, name TEXT, physical_name TEXT, filegroup TEXT)")
        ' An empty file list is seeded with the PRIMARY filegroup (data_space_id 1) and two files.
        ' File 1 is the rows file, named after the database, at its real SQLite path. File 2 is a
        ' log named db_log under DataDir, which exists only in this list. For Shop these are Shop
        ' and Shop_log.ldf.
        If Query(c, "SELECT 1 FROM __sys_files").Count = 0 Then
            Exec(c, "INSERT INTO __sys_filegroups VALUES (1, 'PRIMARY', 'FG')")
            Exec(c, "INSERT INTO __sys_files VALUES (1, 0, @p0, @p1, 'PRIMARY')", db, srv.FilePath(db))
            Exec(c, "INSERT INTO __sys_files VALUES (2, 1, @p0, @p1, NULL)", db & "_log", Path.Combine(srv.DataDir, db & "_log.ldf"))
        End If
        ' The list is ordered by file_id, so on a freshly seeded list defaults(0) is the rows file
        ' and defaults(1) the log, which CreateDatabase relies on.
        Return Query(c, "SELECT file_id, type, name, physical_name, filegroup FROM __sys_files ORDER BY file_id").
            Select(Function(r) New DbFile With {.Id = CInt(r(0)), .Type = CInt(r(1)), .Name = CStr(r(2)), .Physical = CStr(r(3)), .Group = If(IsDBNull(r(4)), Nothing, CStr(r(4)))}).ToList()
    End Function

    ''' <summary>NAME and FILENAME of each "( ... )" file spec from i on, with the section (ON, LOG ON, FILEGROUP x) it stands in.</summary>
    Private Function FileSpecs(st As List(Of Token), i As Integer, type As Integer, group As String) As List(Of DbFile)
        ' The walk keeps the current section: LOG switches to log files without a group, FILEGROUP
        ' x to rows files of x, and FILESTREAM to FILESTREAM files of the current group. COLLATE,
        ' WITH or FOR end the list. Example: ON (NAME=a, ...), FILEGROUP fs CONTAINS FILESTREAM
        ' (NAME=f, ...) LOG ON (NAME=l, ...) gives a in PRIMARY, f as type 2 in fs, and l as type
        ' 1.
        Dim specs As New List(Of DbFile)
        While i < st.Count
            Dim t = st(i)
            If t.IsWord("LOG") Then
                type = 1 : group = Nothing
            ElseIf t.IsWord("FILEGROUP") AndAlso i + 1 < st.Count AndAlso Not st(i - 1).IsWord("TO") Then
                group = st(i + 1).Text : type = 0 : i += 1
            ElseIf t.IsWord("FILESTREAM") Then
                type = 2
            ElseIf t.IsWord("COLLATE", "WITH", "FOR") Then
                Exit While
            ElseIf t.Is_("(") Then
                Dim close = TSql.Closing(st, i)
                Dim f As New DbFile With {.Type = type, .Group = If(type = 1, Nothing, If(group, "PRIMARY"))}
                ' j stops at close - 2, so st(j + 2) never passes the closing parenthesis. A spec
                ' without NAME is dropped.
                For j = i + 1 To close - 2
                    If st(j + 1).Is_("=") AndAlso st(j).IsWord("NAME") Then f.Name = st(j + 2).Text
                    If st(j + 1).Is_("=") AndAlso st(j).IsWord("FILENAME") Then f.Physical = st(j + 2).Text
                Next
                If f.Name IsNot Nothing Then specs.Add(f)
                ' This jumps to the closing parenthesis; the i += 1 below then steps past it.
                i = close
            End If
            i += 1
        End While
        Return specs
    End Function

    Private Sub CreateDatabase(ex As Executor, st As List(Of Token))
        Dim name = NameOf_(ex, st(2))
        ' The existence check goes through FindDatabase and its name matching, and fails with 1801
        ' before any file is opened.
        If ex.Srv.FindDatabase(name) IsNot Nothing Then Throw New SqlError(1801, String.Format("Database '{0}' already exists. Choose a different database name.", name))
        ' Specs start at token 3, right after the name. They are rows files in the PRIMARY group
        ' until a section word changes that.
        Dim specs = FileSpecs(st, 3, 0, "PRIMARY")
        Using c = Open(ex.Srv, name)
            ' This seeds the default file list first; the defaults stay when no file specs were
            ' given.
            Dim defaults = Files(c, ex.Srv, name)
            ' With explicit specs the defaults are cleared, and a missing log or rows file is
            ' taken back from them. Files are then added rows first, then log, then FILESTREAM, so
            ' ids follow that order. ON (NAME=ShopData, ...) alone gives ShopData id 1 and
            ' Shop_log id 2. The filegroup table keeps PRIMARY.
            If specs.Count > 0 Then
                Exec(c, "DELETE FROM __sys_files")
                If Not specs.Any(Function(f) f.Type = 1) Then specs.Add(defaults(1))
                If Not specs.Any(Function(f) f.Type = 0) Then specs.Insert(0, defaults(0))
                For Each f In specs.Where(Function(x) x.Type = 0).Concat(specs.Where(Function(x) x.Type = 1)).Concat(specs.Where(Function(x) x.Type = 2))
                    AddFile(c, ex.Srv, f)
                Next
            End If
        End Using
    End Sub

    Private Sub AddFile(c As SqliteConnection, srv As Server, f As DbFile)
        ' An unknown group is created with the next data_space_id. It is typed FD when the file is
        ' FILESTREAM and FG otherwise, so the first file named into a group decides its type.
        If f.Group IsNot Nothing AndAlso Query(c, "SELECT 1 FROM __sys_filegroups WHERE name = @p0 COLLATE NOCASE", f.Group).Count = 0 Then
            Exec(c, "INSERT INTO __sys_filegroups VALUES ((SELECT max(data_space_id) + 1 FROM __sys_filegroups), @p0, @p1)", f.Group, If(f.Type = 2, "FD", "FG"))
        End If
        ' Only an absolute Unix path gets a real directory for the FILESTREAM container; other
        ' paths are only recorded.
        If f.Type = 2 AndAlso f.Physical IsNot Nothing AndAlso f.Physical.StartsWith("/") Then Directory.CreateDirectory(f.Physical)
        ' file_id is max + 1, or 1 when the list is empty, as it is right after CreateDatabase
        ' clears it. A missing physical name becomes DataDir joined with the logical name.
        Exec(c, "INSERT INTO __sys_files VALUES (coalesce((SELECT max(file_id) + 1 FROM __sys_files), 1), @p0, @p1, @p2, @p3)",
             f.Type, f.Name, If(f.Physical, Path.Combine(srv.DataDir, f.Name)), f.Group)
    End Sub

    Private Sub DropDatabase(ex As Executor, st As List(Of Token))
        Dim i = 2
        ' IF EXISTS moves the start past those two words. Through i = 4 it also turns a missing
        ' database into a skip instead of error 3701.
        If st.Count > 3 AndAlso st(2).IsWord("IF") AndAlso st(3).IsWord("EXISTS") Then i = 4
        ' Each name or variable after that point is dropped in turn, so DROP DATABASE a, b drops
        ' both; commas are filtered out here.
        For Each t In st.Skip(i).Where(Function(x) x.IsName OrElse x.Kind = "V"c)
            Dim canonical = ex.Srv.FindDatabase(NameOf_(ex, t))
            If canonical Is Nothing Then
                If i = 4 Then Continue For
                Throw New SqlError(3701, String.Format("Cannot drop the database '{0}', because it does not exist or you do not have permission.", t.Text))
            End If
            ' The session's own database cannot be dropped (3702). Earlier names in the list are
            ' already deleted when this fails.
            If String.Equals(canonical, ex.Database, StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3702, String.Format("Cannot drop database ""{0}"" because it is currently in use.", canonical))
            Server.DeleteFile(ex.Srv.FilePath(canonical))
        Next
    End Sub

    ''' <summary>ADD FILEGROUP [CONTAINS FILESTREAM], ADD [LOG] FILE ... [TO FILEGROUP], REMOVE FILE, MODIFY NAME/FILE; SET and COLLATE change nothing here.</summary>
    Private Sub AlterDatabase(ex As Executor, st As List(Of Token))
        ' CURRENT means the session database; any other name must exist (911). With fewer than
        ' four tokens there is no action to run.
        Dim name = If(st(2).IsWord("CURRENT"), ex.Database, Existing(ex, NameOf_(ex, st(2))))
        If st.Count < 4 Then Return
        Using c = Open(ex.Srv, name)
            ' Makes sure the file tables exist and are seeded before they are queried below.
            Files(c, ex.Srv, name)
            Dim action = st(3).Text.ToUpperInvariant()
            Dim what = If(st.Count > 4, st(4).Text.ToUpperInvariant(), "")
            If action = "ADD" AndAlso what = "FILEGROUP" Then
                ' Groups are matched without case, and a duplicate raises 1828. FILESTREAM
                ' anywhere after the name makes the group FD.
                If Query(c, "SELECT 1 FROM __sys_filegroups WHERE name = @p0 COLLATE NOCASE", st(5).Text).Count > 0 Then
                    Throw New SqlError(1828, String.Format("The logical file name ""{0}"" is already in use. Choose a different name.", st(5).Text))
                End If
                Dim fs = st.Skip(6).Any(Function(t) t.IsWord("FILESTREAM"))
                Exec(c, "INSERT INTO __sys_filegroups VALUES ((SELECT max(data_space_id) + 1 FROM __sys_filegroups), @p0, @p1)", st(5).Text, If(fs, "FD", "FG"))
            ElseIf action = "ADD" Then
                ' The target group is the token two after TO (TO FILEGROUP x), else PRIMARY. Log
                ' files skip the group check. Other files take their type from the group, so a
                ' file added TO FILEGROUP FsGroup of type FD becomes a FILESTREAM file. Specs
                ' start at token 5.
                Dim toGroup = st.FindIndex(Function(t) t.IsWord("TO"))
                Dim group = If(toGroup > 0 AndAlso toGroup + 2 < st.Count, st(toGroup + 2).Text, "PRIMARY")
                Dim groupType = Query(c, "SELECT type FROM __sys_filegroups WHERE name = @p0 COLLATE NOCASE", group)
                If what <> "LOG" AndAlso groupType.Count = 0 Then Throw New SqlError(1827, String.Format("The filegroup ""{0}"" does not exist.", group))
                Dim type = If(what = "LOG", 1, If(CStr(groupType(0)(0)) = "FD", 2, 0))
                For Each f In FileSpecs(st, 5, type, If(type = 1, Nothing, group))
                    ' The list is read again for each spec, so a name repeated within one
                    ' statement also fails with 1828, after its first copy has been added.
                    If Files(c, ex.Srv, name).Any(Function(x) String.Equals(x.Name, f.Name, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New SqlError(1828, String.Format("The logical file name ""{0}"" is already in use. Choose a different name.", f.Name))
                    End If
                    AddFile(c, ex.Srv, f)
                Next
            ElseIf action = "REMOVE" AndAlso what = "FILE" Then
                ' file_id > 2 keeps the two seeded files; an unknown name deletes nothing and
                ' raises no error.
                Exec(c, "DELETE FROM __sys_files WHERE name = @p0 COLLATE NOCASE AND file_id > 2", st(5).Text)
            ElseIf action = "REMOVE" AndAlso what = "FILEGROUP" Then
                ' data_space_id > 1 keeps PRIMARY; only the group's own row is deleted.
                Exec(c, "DELETE FROM __sys_filegroups WHERE name = @p0 COLLATE NOCASE AND data_space_id > 1", st(5).Text)
            ElseIf action = "MODIFY" AndAlso what = "FILE" Then
                ' Only the recorded physical_name changes; nothing on disk moves, and specs
                ' without FILENAME are skipped.
                For Each f In FileSpecs(st, 5, 0, Nothing).Where(Function(x) x.Physical IsNot Nothing)
                    Exec(c, "UPDATE __sys_files SET physical_name = @p1 WHERE name = @p0 COLLATE NOCASE", f.Name, f.Physical)
                Next
            ElseIf action = "MODIFY" AndAlso what = "NAME" Then
                ' st(6) is the token after NAME =. The connection is closed first so the SQLite
                ' file and its -wal and -shm companions can be moved. The session follows the new
                ' name when it was using the old one.
                Dim newName = st(6).Text
                If ex.Srv.FindDatabase(newName) IsNot Nothing Then Throw New SqlError(1801, String.Format("Database '{0}' already exists. Choose a different database name.", newName))
                c.Close()
                For Each suffix In {"", "-wal", "-shm"}
                    If File.Exists(ex.Srv.FilePath(name) & suffix) Then File.Move(ex.Srv.FilePath(name) & suffix, ex.Srv.FilePath(newName) & suffix)
                Next
                If String.Equals(ex.Database, name, StringComparison.OrdinalIgnoreCase) Then ex.Database = newName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' ALTER TABLE: several ADD columns run one by one; ADD CONSTRAINT PRIMARY KEY/UNIQUE becomes a unique
    ''' index; ALTER COLUMN rebuilds the table with the new column definition; DROP CONSTRAINT drops such an index.
    ''' </summary>
    Private Function AlterTable(ex As Executor, st As List(Of Token), w As TokenWriter, done As Integer) As Boolean
        ' A dotted table name is skipped: at starts at the token after the first part and moves
        ' two tokens for each dot. ALTER TABLE dbo . Items ADD ... gives at = 5 and table Items.
        ' With nothing after the name, SQLite gets the statement.
        Dim at = 3
        While at < st.Count AndAlso st(at).Is_(".") : at += 2 : End While
        If at >= st.Count Then Return False
        Dim table = st(at - 1).Text
        Dim action = st(at).Text.ToUpperInvariant()
        Dim rest = st.GetRange(at + 1, st.Count - at - 1)
        Dim prefix = "ALTER TABLE [" & table & "] "
        If action = "ADD" AndAlso rest.Count > 0 AndAlso rest(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "DEFAULT") Then
            ' An unnamed PRIMARY KEY or UNIQUE constraint gets UQ_ plus the table name as its
            ' index name.
            Dim name = If(rest(0).IsWord("CONSTRAINT"), rest(1).Text, "UQ_" & table)
            Dim k = rest.FindIndex(Function(t) t.IsWord("PRIMARY", "UNIQUE"))
            Dim dflt = rest.FindIndex(Function(t) t.IsWord("DEFAULT"))
            Dim forAt = rest.FindIndex(Function(t) t.IsWord("FOR"))
            ' DEFAULT expr FOR column rebuilds the table with the tokens between DEFAULT and FOR
            ' as the default. For example, DEFAULT (0) FOR Qty passes ( 0 ) for Qty.
            If dflt >= 0 AndAlso forAt > dflt AndAlso forAt + 1 < rest.Count Then
                Rebuild(ex, table, rest(forAt + 1).Text, Nothing, rest.GetRange(dflt + 1, forAt - dflt - 1))
            ElseIf k >= 0 Then
                Dim open = rest.FindIndex(k, Function(t) t.Is_("("))
                Dim cols = rest.GetRange(open + 1, TSql.Closing(rest, open) - open - 1).Where(Function(t) t.IsName AndAlso Not t.IsWord("ASC", "DESC"))
                ex.Run(String.Format("CREATE UNIQUE INDEX [{0}] ON [{1}] ({2})", name, table, String.Join(", ", cols.Select(Function(c) "[" & c.Text & "]"))))
            End If
        ElseIf action = "ADD" Then
            ' The column list is split at commas outside parentheses, so ADD a int, b
            ' decimal(10,2) gives two parts. Each part becomes its own ALTER TABLE ... ADD,
            ' rewritten for SQLite, since SQLite adds one column per statement.
            Dim parts As New List(Of List(Of Token)) From {New List(Of Token)}
            Dim d = 0
            For Each t In rest
                If t.Is_("(") Then d += 1
                If t.Is_(")") Then d -= 1
                If d = 0 AndAlso t.Is_(",") Then parts.Add(New List(Of Token)) Else parts.Last().Add(t)
            Next
            For Each p In parts
                ex.Run(TSql.Rewrite(TSql.Tokenize(prefix & "ADD " & TSql.Join(p)), ex))
            Next
        ElseIf action = "ALTER" AndAlso rest.Count > 2 AndAlso rest(0).IsWord("COLUMN") Then
            ' rest from token 1 onward is the full new definition, column name included.
            Rebuild(ex, table, rest(1).Text, rest.GetRange(1, rest.Count - 1))
        ElseIf action = "DROP" AndAlso rest.Count > 1 AndAlso rest(0).IsWord("CONSTRAINT") Then
            ' Constraints made here are indexes, so dropping one drops the index of that name. IF
            ' EXISTS makes dropping a DEFAULT constraint, which has no index, a no-op.
            ex.Run("DROP INDEX IF EXISTS [" & rest(1).Text & "]")
        Else
            ' Other forms, such as DROP COLUMN, go to SQLite.
            Return False
        End If
        w.Done(done, 1, 0, 0)
        Return True
    End Function

    ''' <summary>Recreates a table with one column definition replaced, keeping its rows and indexes.</summary>
    Private Sub Rebuild(ex As Executor, table As String, column As String, definition As List(Of Token), Optional defaultExpr As List(Of Token) = Nothing)
        ' The stored CREATE TABLE text is the starting point. The name is then read back as
        ' stored, because the index query below compares tbl_name with case.
        Dim rows = Query(ex.Conn, "SELECT sql FROM main.sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", table)
        If rows.Count = 0 Then Throw New SqlError(4902, String.Format("Cannot find the object ""{0}"" because it does not exist or you do not have permissions.", table))
        table = CStr(Query(ex.Conn, "SELECT name FROM main.sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", table)(0)(0))
        Dim t = TSql.Tokenize(CStr(rows(0)(0)))
        Dim newDef As List(Of Token) = Nothing
        If definition IsNot Nothing Then
            ' The definition is wrapped as CREATE TABLE x ( ... ) so Rewrite translates it as a
            ' column. The four leading tokens and the closing parenthesis are then cut off again.
            newDef = TSql.Tokenize(TSql.Rewrite(TSql.Tokenize("CREATE TABLE x (" & TSql.Join(definition) & ")"), ex))
            newDef = newDef.GetRange(4, newDef.Count - 5)
        End If
        ' The walk starts at the column list's opening parenthesis. A comma at depth 1, or the
        ' final closing parenthesis, ends an entry running from start to j - 1. The entry whose
        ' first token is the column name is replaced.
        Dim open = t.FindIndex(Function(x) x.Is_("("))
        Dim d = 0, start = open + 1
        For j = open To t.Count - 1
            If t(j).Is_("(") Then d += 1
            If t(j).Is_(")") Then d -= 1
            If (d = 1 AndAlso t(j).Is_(",")) OrElse d = 0 Then
                If t(start).IsName AndAlso String.Equals(t(start).Text, column, StringComparison.OrdinalIgnoreCase) Then
                    ' For DEFAULT the old tokens stay and DEFAULT ( expr ) is appended, so Qty INT
                    ' with ( 0 ) becomes Qty INT DEFAULT ( ( 0 ) ).
                    If newDef Is Nothing Then
                        ' ADD CONSTRAINT ... DEFAULT (x) FOR column: the column keeps its definition and gets the default
                        newDef = t.GetRange(start, j - start)
                        newDef.AddRange({New Token("W"c, "DEFAULT"), New Token("P"c, "(")})
                        newDef.AddRange(defaultExpr)
                        newDef.Add(New Token("P"c, ")"))
                    End If
                    t.RemoveRange(start, j - start)
                    t.InsertRange(start, newDef)
                    Exit For
                End If
                start = j + 1
            End If
        Next
        ' The token before the first parenthesis is the table name; replacing it makes the edited
        ' text create __rebuild.
        t(open - 1) = New Token("Q"c, "__rebuild")
        ' Index SQL is read before DROP TABLE removes the indexes. A NULL sql marks SQLite's
        ' automatic indexes, which come back with the table itself.
        Dim indexes = Query(ex.Conn, "SELECT sql FROM main.sqlite_master WHERE type = 'index' AND tbl_name = @p0 AND sql IS NOT NULL", table)
        ex.Run(TSql.Join(t))
        ' SELECT * relies on column order, which the rebuild keeps because only one entry is
        ' replaced in place.
        ex.Run("INSERT INTO [__rebuild] SELECT * FROM [" & table & "]")
        ex.Run("DROP TABLE [" & table & "]")
        ex.Run("ALTER TABLE [__rebuild] RENAME TO [" & table & "]")
        For Each r In indexes
            ex.Run(CStr(r(0)))
        Next
    End Sub

    ''' <summary>The DISK = '...' path of a BACKUP or RESTORE statement.</summary>
    Private Function DiskPath(st As List(Of Token)) As String
        ' Returns Nothing when DISK = names a variable, leaving the lookup to the overload below.
        ' A statement with no DISK = at all raises 3201.
        For i = 0 To st.Count - 3
            If st(i).IsWord("DISK") AndAlso st(i + 1).Is_("=") Then
                Return If(st(i + 2).Kind = "V"c, Nothing, st(i + 2).Text)
            End If
        Next
        Throw New SqlError(3201, "Cannot open backup device. A DISK = 'file' is required.")
    End Function

    Private Function DiskPath(st As List(Of Token), params As Dictionary(Of String, Object)) As String
        Dim p = DiskPath(st)
        If p Is Nothing Then
            ' The variable is the token two after DISK, and it must be present in params.
            Dim v = st(st.FindIndex(Function(t) t.IsWord("DISK")) + 2).Text
            p = CStr(params(v))
        End If
        Return p
    End Function

    Private Sub BackupDatabase(ex As Executor, st As List(Of Token))
        Dim name = Existing(ex, NameOf_(ex, st(2)))
        Dim target = DiskPath(st, ex.CurrentParams)
        ' The target directory must exist (3201, as for OS error 3). An existing file is deleted,
        ' so a backup replaces the file instead of adding a backup set.
        Dim dir = Path.GetDirectoryName(Path.GetFullPath(target))
        If Not Directory.Exists(dir) Then
            Throw New SqlError(3201, String.Format("Cannot open backup device '{0}'. Operating system error 3(The system cannot find the path specified.).", target))
        End If
        If File.Exists(target) Then Server.DeleteFile(target)
        Using c = Open(ex.Srv, name)
            ' This seeds the file list so the backup carries it for RESTORE FILELISTONLY and WITH
            ' MOVE.
            Files(c, ex.Srv, name)
            Using dest As New SqliteConnection("Data Source=" & target & ";Pooling=False")
                dest.Open()
                ' SQLite's online backup copies the whole database into the new file.
                c.BackupDatabase(dest)
                Using cmd = dest.CreateCommand()
                    cmd.CommandText = "PRAGMA journal_mode=DELETE" ' the backup is one self-contained file
                    cmd.ExecuteScalar()
                End Using
            End Using
        End Using
    End Sub

    Private Function OpenBackup(path As String) As SqliteConnection
        If Not File.Exists(path) Then
            Throw New SqlError(3201, String.Format("Cannot open backup device '{0}'. Operating system error 2(The system cannot find the file specified.).", path))
        End If
        ' A backup is a SQLite file, recognized by its 16-byte header text. Any other file raises
        ' 3241, and a missing one raises 3201.
        Dim head(15) As Byte
        Dim n As Integer
        Using fs = File.OpenRead(path)
            n = fs.ReadAtLeast(head, 16, False)
        End Using
        If n < 16 OrElse Text.Encoding.ASCII.GetString(head) <> "SQLite format 3" & ChrW(0) Then
            Throw New SqlError(3241, String.Format("The media family on device '{0}' is incorrectly formed. SQL Server cannot process this media family.", path))
        End If
        ' The file is opened read-only and without pooling, so disposing the connection releases
        ' it.
        Dim c As New SqliteConnection("Data Source=" & path & ";Mode=ReadOnly;Pooling=False")
        c.Open()
        Return c
    End Function

    Private Function BackupFiles(c As SqliteConnection) As List(Of DbFile)
        ' A backup of a database that never passed through Files has no __sys_files. The list is
        ' then empty, so FILELISTONLY lists nothing and any WITH MOVE fails with 3234. The
        ' connection is read-only, so the table is not created here.
        If Query(c, "SELECT 1 FROM sqlite_master WHERE name = '__sys_files'").Count = 0 Then Return New List(Of DbFile)
        Return Query(c, "SELECT file_id, type, name, physical_name, filegroup FROM __sys_files ORDER BY file_id").
            Select(Function(r) New DbFile With {.Id = CInt(r(0)), .Type = CInt(r(1)), .Name = CStr(r(2)), .Physical = CStr(r(3)), .Group = If(IsDBNull(r(4)), Nothing, CStr(r(4)))}).ToList()
    End Function

    ''' <summary>RESTORE DATABASE (WITH MOVE/REPLACE), FILELISTONLY, HEADERONLY, VERIFYONLY from a BACKUP file.</summary>
    Private Function Restore(ex As Executor, st As List(Of Token), w As TokenWriter, done As Integer) As Boolean
        ' kind is the word after RESTORE: DATABASE, FILELISTONLY, HEADERONLY, VERIFYONLY or
        ' anything else.
        Dim kind = st(1).Text.ToUpperInvariant()
        Dim source = DiskPath(st, ex.CurrentParams)
        Using b = OpenBackup(source)
            Dim listed = BackupFiles(b)
            Select Case kind
                Case "FILELISTONLY"
                    ' Type is D, L or S for rows, log and FILESTREAM files. Size is the backup
                    ' file's length on every row, and MaxSize is a fixed value.
                    Dim rows = listed.Select(Function(f) New Object() {f.Name, f.Physical, If(f.Type = 0, "D", If(f.Type = 1, "L", "S")), If(f.Group, DBNull.Value),
                                                                     CDec(New FileInfo(source).Length), 35184372080640D, CLng(f.Id)}).ToList()
                    ex.WriteRows(w, done, {"LogicalName", "PhysicalName", "Type", "FileGroupName", "Size", "MaxSize", "FileId"},
                                 {"nvarchar(128)", "nvarchar(260)", "nchar(1)", "nvarchar(128)", "decimal(20,0)", "decimal(20,0)", "bigint"}, rows)
                    Return True
                Case "HEADERONLY"
                    ' DatabaseName is the logical name of the first rows file, which for seeded
                    ' lists is the database name. Both dates are the backup's last-write time.
                    Dim dbName = listed.Where(Function(f) f.Type = 0).Select(Function(f) f.Name).FirstOrDefault()
                    Dim time = File.GetLastWriteTime(source)
                    ex.WriteRows(w, done, {"BackupName", "BackupType", "Position", "DatabaseName", "ServerName", "BackupStartDate", "BackupFinishDate", "SoftwareVersionMajor", "Collation"},
                                 {"nvarchar(128)", "smallint", "smallint", "nvarchar(128)", "nvarchar(128)", "datetime", "datetime", "int", "nvarchar(128)"},
                                 {New Object() {DBNull.Value, 1L, 1L, If(dbName, CObj(DBNull.Value)), ex.Srv.Name, time, time, CLng(Server.Version.Split("."c)(0)), "Japanese_CI_AS"}}.ToList())
                    Return True
                ' This only proves that the file opens as SQLite; returning False lets Run send
                ' the completion.
                Case "VERIFYONLY"
                    w.Message(False, 3262, 0, "The backup set on file 1 is valid.", ex.Srv.Name)
                    Return False
                ' This Case is empty: DATABASE leaves the Select and goes on to the restore below,
                ' while other kinds stop here.
                Case "DATABASE"
                Case Else
                    Return False
            End Select
            ' An existing database is restored under its stored spelling, and the session's own
            ' database is refused with 3102. REPLACE is not looked at, so an existing database is
            ' overwritten either way.
            Dim name = NameOf_(ex, st(2))
            Dim existingName = ex.Srv.FindDatabase(name)
            If existingName IsNot Nothing Then
                name = existingName
                If String.Equals(name, ex.Database, StringComparison.OrdinalIgnoreCase) Then
                    Throw New SqlError(3102, String.Format("RESTORE cannot process database '{0}' because it is in use by this session. It is recommended that the master database be used when performing this operation.", name))
                End If
            End If
            ' Collects MOVE 'logical' TO 'path' pairs; a later MOVE for the same logical name
            ' wins.
            Dim moves As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To st.Count - 4
                If st(i).IsWord("MOVE") AndAlso st(i + 2).IsWord("TO") Then moves(st(i + 1).Text) = st(i + 3).Text
            Next
            ' Every moved name must be in the backup's file list (3234). This is checked before
            ' the target is touched.
            For Each m In moves.Keys
                If Not listed.Any(Function(f) String.Equals(f.Name, m, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New SqlError(3234, String.Format("Logical file '{0}' is not part of database '{1}'. Use RESTORE FILELISTONLY to list the logical file names.", m, name))
                End If
            Next
            ' The backup's pages replace the whole target file, __sys_* tables included. Files
            ' then seeds a list if the backup had none, and MOVE only rewrites physical_name.
            Using target = Open(ex.Srv, name)
                b.BackupDatabase(target)
                Files(target, ex.Srv, name)
                For Each m In moves
                    Exec(target, "UPDATE __sys_files SET physical_name = @p1 WHERE name = @p0 COLLATE NOCASE", m.Key, m.Value)
                Next
            End Using
        End Using
        w.Done(done, 1, 0, 0)
        Return True
    End Function

    Private Sub EnsureConfig(c As SqliteConnection)
        ' name is the primary key, so INSERT OR IGNORE adds only missing options, with their
        ' default in both columns, and leaves changed values alone. An option added to
        ' Configurable therefore appears in an existing master file on the next call.
        Exec(c, "CREATE TABLE IF NOT EXISTS __sys_configurations (name TEXT PRIMARY KEY, value INTEGER, value_in_use INTEGER)")
        For Each kv In Configurable
            Exec(c, "INSERT OR IGNORE INTO __sys_configurations VALUES (@p0, @p1, @p1)", kv.Key, kv.Value(3))
        Next
    End Sub

    ''' <summary>Server option value (configured or in use) from master.</summary>
    Function ConfigValue(srv As Server, name As String, inUse As Boolean) As Long
        Using c = Open(srv, "master")
            EnsureConfig(c)
            ' inUse picks value_in_use, which only RECONFIGURE changes, over the configured value.
            ' An unknown name gives 0.
            Dim r = Query(c, "SELECT value, value_in_use FROM __sys_configurations WHERE name = @p0 COLLATE NOCASE", name)
            Return If(r.Count = 0, 0L, CLng(r(0)(If(inUse, 1, 0))))
        End Using
    End Function

    Private Function ArgValue(t As Token, params As Dictionary(Of String, Object)) As Object
        ' A variable becomes its parameter value, a number token becomes a Long, and anything else
        ' becomes its text, including a variable with no parameter. EXEC sp_configure
        ' 'xp_cmdshell', 1 gives xp_cmdshell and 1.
        If t.Kind = "V"c AndAlso params IsNot Nothing AndAlso params.ContainsKey(t.Text) Then Return params(t.Text)
        If t.Kind = "N"c Then Return Long.Parse(t.Text, Inv)
        Return t.Text
    End Function

    ''' <summary>EXEC of the system procedures the project calls.</summary>
    Private Sub Exec(ex As Executor, st As List(Of Token), params As Dictionary(Of String, Object), w As TokenWriter, done As Integer)
        Dim i = 1
        Dim proc = ""
        ' EXEC ( ... ) joins only the string literal tokens, so EXEC ('SELECT ' + '1') runs SELECT
        ' 1 and any variables inside are left out.
        If i < st.Count AndAlso st(i).Is_("(") Then
            ' EXEC ('...' + '...'): the string is run as a batch
            ex.RunBatch(String.Concat(st.Skip(2).Where(Function(t) t.Kind = "S"c).Select(Function(t) t.Text)), params, w, done)
            Return
        End If
        ' In EXEC @ret = proc the variable and = are skipped; no return value is assigned.
        If i + 1 < st.Count AndAlso st(i).Kind = "V"c AndAlso st(i + 1).Is_("=") Then i += 2 ' EXEC @ret = proc
        ' The procedure is the last name of a dotted chain, so master.dbo.sp_configure gives
        ' sp_configure.
        While i < st.Count AndAlso (st(i).IsName OrElse st(i).Is_("."))
            If st(i).IsName Then proc = st(i).Text
            i += 1
        End While
        Dim args As New List(Of Object)
        Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim cur As New List(Of Token)
        ' A trailing comma is appended so the last argument is flushed too. Each argument's value
        ' comes from its last token, and @name = value is also kept in named. sp_executesql
        ' N'SELECT @a', N'@a int', @a = 5 gives three args and named @a = 5.
        For Each t In st.Skip(i).Concat({New Token("P"c, ",")})
            If t.Is_(",") Then
                If cur.Count > 0 Then args.Add(ArgValue(cur.Last(), params))
                If cur.Count > 2 AndAlso cur(0).Kind = "V"c AndAlso cur(1).Is_("=") Then named(cur(0).Text) = args.Last()
                cur.Clear()
            Else
                cur.Add(t)
            End If
        Next
        Select Case proc.ToLowerInvariant()
            Case "sp_configure"
                Using c = Open(ex.Srv, "master")
                    EnsureConfig(c)
                    ' With a name and a value only the configured value changes, and the message
                    ' reports the previous configured value. An option not in Configurable raises
                    ' 15123.
                    If args.Count >= 2 Then
                        Dim name = CStr(args(0))
                        If Not Configurable.ContainsKey(name) Then Throw New SqlError(15123, String.Format("The configuration option '{0}' does not exist, or it may be an advanced option.", name))
                        Dim old = ConfigValue(ex.Srv, name, False)
                        Dim v = System.Convert.ToInt64(args(1), Inv)
                        Exec(c, "UPDATE __sys_configurations SET value = @p1 WHERE name = @p0 COLLATE NOCASE", name, v)
                        w.Message(False, 15457, 0, String.Format("Configuration option '{0}' changed from {1} to {2}. Run the RECONFIGURE statement to install.", name, old, v), ex.Srv.Name)
                    Else
                        ' With no argument every option is listed; with one argument only that
                        ' option is listed, or 15123 is raised when it is absent. Minimum and
                        ' maximum come from Configurable.
                        Dim rows = Query(c, "SELECT name, value, value_in_use FROM __sys_configurations ORDER BY name").
                            Where(Function(r) args.Count = 0 OrElse CStr(r(0)).Equals(CStr(args(0)), StringComparison.OrdinalIgnoreCase)).
                            Select(Function(r) New Object() {r(0), Configurable(CStr(r(0)))(1), Configurable(CStr(r(0)))(2), r(1), r(2)}).ToList()
                        If args.Count = 1 AndAlso rows.Count = 0 Then Throw New SqlError(15123, String.Format("The configuration option '{0}' does not exist, or it may be an advanced option.", args(0)))
                        ex.WriteRows(w, done, {"name", "minimum", "maximum", "config_value", "run_value"}, {"nvarchar(35)", "int", "int", "int", "int"}, rows)
                    End If
                End Using
            Case "sp_spaceused"
                ' Size comes from the current database file, rounded up to whole KB: 1,500,000
                ' bytes gives 1465 KB, shown as 1.43 MB. Two result sets are sent, and unallocated
                ' and index space are always zero.
                Dim size = New FileInfo(ex.Srv.FilePath(ex.Database)).Length
                Dim kb = (size + 1023) \ 1024
                ex.WriteRows(w, done, {"database_name", "database_size", "unallocated space"}, {"nvarchar(128)", "varchar(18)", "varchar(18)"},
                             {New Object() {ex.Database, (kb / 1024.0).ToString("0.00", Inv) & " MB", "0.00 MB"}}.ToList())
                ex.WriteRows(w, done, {"reserved", "data", "index_size", "unused"}, {"varchar(18)", "varchar(18)", "varchar(18)", "varchar(18)"},
                             {New Object() {kb & " KB", kb & " KB", "0 KB", "0 KB"}}.ToList())
            ' The statement text is args(0) and the parameters are the named arguments. Return
            ' skips the completion below because RunBatch reports its own.
            Case "sp_executesql"
                ex.RunBatch(CStr(args(0)), named, w, done)
                Return
            Case "sp_rename"
                ' Brackets are removed. With COLUMN the name splits at its last dot into table and
                ' column, so 'Items.Qty', 'Quantity', 'COLUMN' renames Qty in Items. Otherwise
                ' only the part after the last dot is the table, so 'dbo.Items' renames Items.
                Dim from = CStr(args(0)).Replace("[", "").Replace("]", "")
                Dim dot = from.LastIndexOf("."c)
                If args.Count > 2 AndAlso CStr(args(2)).Equals("COLUMN", StringComparison.OrdinalIgnoreCase) Then
                    ex.Run(String.Format("ALTER TABLE [{0}] RENAME COLUMN [{1}] TO [{2}]", from.Substring(0, dot), from.Substring(dot + 1), args(1)))
                Else
                    ex.Run(String.Format("ALTER TABLE [{0}] RENAME TO [{1}]", from.Substring(dot + 1), args(1)))
                End If
            Case Else
                ' Any other procedure raises 2812.
                Throw New SqlError(2812, String.Format("Could not find stored procedure '{0}'.", proc))
        End Select
        w.Done(done, 1, 0, 0)
    End Sub

    ''' <summary>Fills the catalog views this statement reads in the in-memory schemas "sys" and "INFORMATION_SCHEMA".</summary>
    Sub Fill(ex As Executor, views As HashSet(Of String))
        ' Each requested view is rebuilt from scratch on every statement that reads it, so it
        ' reflects the current files. View names must arrive in the exact spelling of the Case
        ' labels.
        Dim srv = ex.Srv
        For Each v In views
            Select Case v
                Case "sys.databases"
                    ' database_id is the position in srv.Databases() plus one, so ids shift when a
                    ' database before it is added or dropped. Compatibility level, collation and
                    ' recovery model are fixed.
                    Load(ex, v, "name, database_id, create_date, compatibility_level, collation_name, state, state_desc, recovery_model, recovery_model_desc, is_read_only, user_access_desc",
                         srv.Databases().Select(Function(n, i) New Object() {n, i + 1, File.GetCreationTime(srv.FilePath(n)), 150, "Japanese_CI_AS", 0, "ONLINE", 3, "SIMPLE", 0, "MULTI_USER"}))
                Case "sys.master_files"
                    Dim rows As New List(Of Object())
                    For Each n In srv.Databases()
                        Using c = Open(srv, n)
                            ' Each database's file is opened in turn, which also seeds its file
                            ' list. The same position rule gives database_id.
                            rows.AddRange(FileRows(srv, c, n).Select(Function(r) New Object() {srv.Databases().IndexOf(n) + 1}.Concat(r).ToArray()))
                        End Using
                    Next
                    Load(ex, v, "database_id, file_id, type, type_desc, data_space_id, name, physical_name, state, state_desc, size, max_size, growth", rows)
                Case "sys.database_files"
                    Load(ex, v, "file_id, type, type_desc, data_space_id, name, physical_name, state, state_desc, size, max_size, growth", FileRows(srv, ex.Conn, ex.Database))
                Case "sys.filegroups", "sys.data_spaces"
                    ' This makes sure __sys_filegroups exists before it is read. Only PRIMARY
                    ' (data_space_id 1) is marked as the default.
                    Files(ex.Conn, srv, ex.Database)
                    Load(ex, v, "name, data_space_id, type, type_desc, is_default, is_system, is_read_only",
                         Query(ex.Conn, "SELECT name, data_space_id, type FROM __sys_filegroups ORDER BY data_space_id").
                            Select(Function(r) New Object() {r(0), r(1), r(2), If(CStr(r(2)) = "FD", "FILESTREAM_DATA_FILEGROUP", "ROWS_FILEGROUP"), If(CLng(r(1)) = 1, 1, 0), 0, 0}))
                Case "sys.tables", "sys.objects", "sys.views"
                    ' sys.objects keeps all rows. For sys.tables and sys.views, a row is kept when
                    ' being a table matches asking for sys.tables. object_id is IdOf of the name,
                    ' the same value ObjectId gives.
                    Load(ex, v, "name, object_id, schema_id, parent_object_id, type, type_desc, create_date, modify_date, is_ms_shipped",
                         Tables(ex).Where(Function(t) v = "sys.objects" OrElse (CStr(t(1)) = "table") = (v = "sys.tables")).
                            Select(Function(t) New Object() {t(0), IdOf(CStr(t(0))), 1, 0, If(CStr(t(1)) = "table", "U", "V"), If(CStr(t(1)) = "table", "USER_TABLE", "VIEW"), Nothing, Nothing, 0}))
                Case "sys.schemas"
                    Load(ex, v, "name, schema_id, principal_id", {New Object() {"dbo", 1, 1}, New Object() {"INFORMATION_SCHEMA", 3, 4}, New Object() {"sys", 4, 4}})
                Case "sys.types"
                    ' A collation is set only for types whose last TypeIds entry marks them as
                    ' text.
                    Load(ex, v, "name, system_type_id, user_type_id, max_length, precision, scale, collation_name, is_nullable, is_user_defined",
                         TypeIds.Select(Function(kv) New Object() {kv.Key, kv.Value(0), kv.Value(1), kv.Value(2), kv.Value(3), kv.Value(4), If(kv.Value(5) = 1, "Japanese_CI_AS", Nothing), 1, 0}))
                Case "sys.columns"
                    ' Type ids come from TypeIds under the type name Columns settles on, so every
                    ' column type there must be a key of TypeIds.
                    Load(ex, v, "object_id, name, column_id, system_type_id, user_type_id, max_length, precision, scale, collation_name, is_nullable, is_rowguidcol, is_identity, is_computed, is_filestream",
                         Columns(ex).Select(Function(c) New Object() {IdOf(c.Table), c.Name, c.Ordinal, TypeIds(c.Type)(0), TypeIds(c.Type)(1), c.MaxBytes, c.Precision, c.Scale,
                                                                      If(TypeIds(c.Type)(5) = 1, "Japanese_CI_AS", Nothing), If(c.Nullable, 1, 0), If(c.RowGuid, 1, 0), If(c.Identity, 1, 0), 0, If(c.Filestream, 1, 0)}))
                Case "sys.configurations"
                    Using c = Open(srv, "master")
                        EnsureConfig(c)
                        ' description repeats the option name. Minimum and maximum come from
                        ' Configurable, so a row whose name is not a key there cannot be shown.
                        Load(ex, v, "configuration_id, name, value, minimum, maximum, value_in_use, description, is_dynamic, is_advanced",
                             Query(c, "SELECT name, value, value_in_use FROM __sys_configurations").
                                Select(Function(r) New Object() {Configurable(CStr(r(0)))(0), r(0), r(1), Configurable(CStr(r(0)))(1), Configurable(CStr(r(0)))(2), r(2), r(0), 1, 0}))
                    End Using
                Case "information_schema.columns"
                    ' For character lengths, n types count two bytes per character and max types
                    ' give -1, so nvarchar(50) has MaxBytes 100, length 50 and octet length 100.
                    ' Precision and scale are given only for non-text types that have a precision.
                    Load(ex, v, "TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, COLUMN_DEFAULT, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, CHARACTER_OCTET_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE, COLLATION_NAME",
                         Columns(ex).Select(Function(c) New Object() {ex.Database, "dbo", c.Table, c.Name, c.Ordinal, If(c.DefaultValue Is Nothing, Nothing, "(" & c.DefaultValue & ")"), If(c.Nullable, "YES", "NO"), c.Type,
                                                                      If(TypeIds(c.Type)(5) = 1, CObj(If(c.MaxBytes < 0, -1, If(c.Type.StartsWith("n"), c.MaxBytes \ 2, c.MaxBytes))), Nothing),
                                                                      If(TypeIds(c.Type)(5) = 1, CObj(c.MaxBytes), Nothing),
                                                                      If(c.Precision > 0 AndAlso TypeIds(c.Type)(5) = 0, CObj(c.Precision), Nothing), If(c.Precision > 0 AndAlso TypeIds(c.Type)(5) = 0, CObj(c.Scale), Nothing),
                                                                      If(TypeIds(c.Type)(5) = 1, "Japanese_CI_AS", Nothing)}))
                Case "information_schema.tables"
                    Load(ex, v, "TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE",
                         Tables(ex).Select(Function(t) New Object() {ex.Database, "dbo", t(0), If(CStr(t(1)) = "table", "BASE TABLE", "VIEW")}))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' data_space_id comes from the group name, and is 0 for log files. Every rows file reports the
    ''' SQLite file's size in 8 KB pages, logs a fixed 8 and FILESTREAM files 0. For example,
    ''' 100,000 bytes gives 13 pages.
    ''' </summary>
    Private Function FileRows(srv As Server, c As SqliteConnection, db As String) As List(Of Object())
        Dim listed = Files(c, srv, db)
        Dim groups = Query(c, "SELECT name, data_space_id FROM __sys_filegroups").ToDictionary(Function(r) CStr(r(0)), Function(r) r(1), StringComparer.OrdinalIgnoreCase)
        Dim pages = (New FileInfo(srv.FilePath(db)).Length + 8191) \ 8192
        Return listed.Select(Function(f) New Object() {f.Id, f.Type, {"ROWS", "LOG", "FILESTREAM"}(f.Type), If(f.Group Is Nothing, 0, groups(f.Group)),
                                                                  f.Name, f.Physical, 0, "ONLINE", If(f.Type = 0, pages, If(f.Type = 1, 8L, 0L)), -1, 128}).ToList()
    End Function

    ''' <summary>User tables and views: name and "table"/"view".</summary>
    Private Function Tables(ex As Executor) As List(Of Object())
        ' SQLite's own sqlite_ tables and the __sys_ tables are left out. ESCAPE '!' makes the
        ' underscores literal, since _ is a LIKE wildcard.
        Return Query(ex.Conn, "SELECT name, type FROM main.sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' AND name NOT LIKE '!_!_sys!_%' ESCAPE '!' ORDER BY name")
    End Function

    Private Class ColumnInfo
        Public Table, Name, Type As String
        ''' <summary>
        ''' MaxBytes is -1 for max types. Precision and Scale follow TypeIds unless decimal
        ''' arguments override them in Columns.
        ''' </summary>
        Public Ordinal, MaxBytes, Precision, Scale As Integer
        Public Nullable, Identity, RowGuid, Filestream As Boolean
        Public DefaultValue As String
    End Class

    ''' <summary>system_type_id, user_type_id, max_length, precision, scale, is text.</summary>
    Private ReadOnly TypeIds As New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase) From {
        {"image", {34, 34, 16, 0, 0, 0}}, {"text", {35, 35, 16, 0, 0, 1}}, {"uniqueidentifier", {36, 36, 16, 0, 0, 0}},
        {"date", {40, 40, 3, 10, 0, 0}}, {"time", {41, 41, 5, 16, 7, 0}}, {"datetime2", {42, 42, 8, 27, 7, 0}},
        {"tinyint", {48, 48, 1, 3, 0, 0}}, {"smallint", {52, 52, 2, 5, 0, 0}}, {"int", {56, 56, 4, 10, 0, 0}},
        {"smalldatetime", {58, 58, 4, 16, 0, 0}}, {"real", {59, 59, 4, 24, 0, 0}}, {"money", {60, 60, 8, 19, 4, 0}},
        {"datetime", {61, 61, 8, 23, 3, 0}}, {"float", {62, 62, 8, 53, 0, 0}}, {"ntext", {99, 99, 16, 0, 0, 1}},
        {"bit", {104, 104, 1, 1, 0, 0}}, {"decimal", {106, 106, 17, 38, 38, 0}}, {"numeric", {108, 108, 17, 38, 38, 0}},
        {"bigint", {127, 127, 8, 19, 0, 0}}, {"varbinary", {165, 165, 8000, 0, 0, 0}}, {"varchar", {167, 167, 8000, 0, 0, 1}},
        {"binary", {173, 173, 8000, 0, 0, 0}}, {"char", {175, 175, 8000, 0, 0, 1}}, {"timestamp", {189, 189, 8, 0, 0, 0}},
        {"nvarchar", {231, 231, 8000, 0, 0, 1}}, {"nchar", {239, 239, 8000, 0, 0, 1}}, {"xml", {241, 241, -1, 0, 0, 1}},
        {"sysname", {231, 256, 256, 0, 0, 1}}}

    Private Function Columns(ex As Executor) As List(Of ColumnInfo)
        Dim result As New List(Of ColumnInfo)
        For Each t In Tables(ex)
            Dim table = CStr(t(0))
            ' The table's CREATE text is used only to look for AUTOINCREMENT.
            Dim sql = CStr(If(Query(ex.Conn, "SELECT sql FROM main.sqlite_master WHERE name = @p0", table)(0)(0), ""))
            For Each r In Query(ex.Conn, "SELECT cid, name, type, [notnull], dflt_value, pk FROM pragma_table_info(@p0, 'main')", table)
                Dim decl = CStr(r(2))
                ' The declared type is split at spaces and at (. The first word is the type, and
                ' the other words are flags such as rowguidcol or filestream. An empty declaration
                ' gives sql_variant.
                Dim words = decl.ToLowerInvariant().Split({" "c, "("c}, StringSplitOptions.RemoveEmptyEntries)
                Dim c As New ColumnInfo With {.Table = table, .Name = CStr(r(1)), .Ordinal = CInt(r(0)) + 1, .Type = If(words.Length = 0, "sql_variant", words(0)),
                    .Nullable = CLng(r(3)) = 0, .DefaultValue = If(IsDBNull(r(4)), Nothing, CStr(r(4))),
                    .RowGuid = words.Contains("rowguidcol"), .Filestream = words.Contains("filestream")}
                ' integer is reported as int. Such a column is an identity when it is in the
                ' primary key and the table's SQL contains AUTOINCREMENT anywhere. A primary key
                ' column of this type is never nullable.
                If c.Type = "integer" Then
                    c.Type = "int"
                    c.Identity = CLng(r(5)) > 0 AndAlso sql.ToUpperInvariant().Contains("AUTOINCREMENT")
                    If CLng(r(5)) > 0 Then c.Nullable = False
                End If
                ' Other names are resolved through TypeMap.Kind, with guid renamed to
                ' uniqueidentifier. The result must be a TypeIds key, because the lookup below
                ' throws otherwise.
                If Not TypeIds.ContainsKey(c.Type) Then c.Type = TypeMap.Kind(decl).Replace("guid", "uniqueidentifier")
                Dim id = TypeIds(c.Type)
                Dim a = TypeMap.Args(decl)
                c.MaxBytes = id(2) : c.Precision = id(3) : c.Scale = id(4)
                ' Decimal defaults to precision 18 and scale 0. Storage is 5, 9, 13 or 17 bytes by
                ' precision band, so decimal(10,2) takes 9 bytes.
                If c.Type = "decimal" OrElse c.Type = "numeric" Then
                    c.Precision = If(a.Length > 0, a(0), 18) : c.Scale = If(a.Length > 1, a(1), 0)
                    c.MaxBytes = If(c.Precision <= 9, 5, If(c.Precision <= 19, 9, If(c.Precision <= 28, 13, 17)))
                ElseIf id(2) = 8000 Then
                    Dim n = If(a.Length > 0, a(0), 1)
                    Dim unit = If(c.Type.StartsWith("n"), 2, 1)
                    c.MaxBytes = If(n < 0 OrElse n > 8000 \ unit, -1, n * unit)
                End If
                result.Add(c)
            Next
        Next
        Return result
    End Function

    ''' <summary>Recreates a catalog table and loads its rows.</summary>
    Private Sub Load(ex As Executor, table As String, columns As String, rows As IEnumerable(Of Object()))
        ' sys.tables becomes [sys].[tables]. The table is dropped and recreated with untyped
        ' columns, which SQLite allows. Each row is then inserted by its own command, with values
        ' converted by Executor.ToSqlite and Nothing stored as NULL.
        Dim dot = table.IndexOf("."c)
        Dim name = "[" & table.Substring(0, dot) & "].[" & table.Substring(dot + 1) & "]"
        ex.Run("DROP TABLE IF EXISTS " & name)
        ex.Run("CREATE TABLE " & name & " (" & columns & ")")
        For Each r In rows
            Using cmd = ex.Conn.CreateCommand()
                cmd.CommandText = "INSERT INTO " & name & " VALUES (" & String.Join(",", Enumerable.Range(0, r.Length).Select(Function(i) "@p" & i)) & ")"
                For i = 0 To r.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, Executor.ToSqlite(If(r(i), DBNull.Value)))
                Next
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>A stable id for a table of the current database (hash of its name), Nothing when absent.</summary>
    Function ObjectId(ex As Executor, name As String) As Long?
        ' Nothing gives Nothing. A #name is looked up in the temp schema and a ##name in tempdb. A
        ' tempdb. prefix is cut to its last part and dbo. is removed, and inside the tempdb
        ' database ## tables are in main. OBJECT_ID('[dbo].[Items]') looks up Items in main.
        If name Is Nothing Then Return Nothing
        Dim n = name.Replace("[", "").Replace("]", "")
        Dim schema = If(n.StartsWith("#"), If(n.StartsWith("##"), "tempdb", "temp"), "main")
        If n.StartsWith("tempdb.", StringComparison.OrdinalIgnoreCase) Then
            n = n.Substring(n.LastIndexOf("."c) + 1)
            schema = If(n.StartsWith("##"), "tempdb", "temp")
        End If
        If n.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then n = n.Substring(4)
        If schema = "tempdb" AndAlso ex.Database = "tempdb" Then schema = "main"
        Dim found = Query(ex.Conn, "SELECT name FROM [" & schema & "].sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", n)
        If found.Count = 0 Then Return Nothing
        ' The id comes from the name as stored. IdOf lowercases anyway, so the id matches
        ' sys.tables in whatever case the name was asked.
        Return IdOf(CStr(found(0)(0)))
    End Function

    Function IdOf(name As String) As Long
        ' This is FNV-1a over the lowercased name, one UTF-16 code unit at a time. The product is
        ' computed in ULong and masked to 32 bits, because VB checks integer overflow by default.
        ' The final mask to 31 bits keeps the id positive.
        Dim h As UInteger = 2166136261UI
        For Each ch In name.ToLowerInvariant()
            h = CUInt((CULng(h Xor AscW(ch)) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return CLng(h And &H7FFFFFFFUI)
    End Function

    Function ServerProperty(ex As Executor, name As String) As Object
        ' Names are matched without case. Nothing or an unknown name returns Nothing, which
        ' becomes NULL.
        Select Case If(name, "").ToLowerInvariant()
            Case "productversion" : Return Server.Version
            Case "productmajorversion" : Return Server.Version.Split("."c)(0)
            Case "productlevel" : Return "RTM"
            Case "edition" : Return "Express Edition (64-bit)"
            Case "engineedition" : Return 4L
            ' A named instance gives Name\Instance; the default instance gives just Name.
            Case "servername" : Return ex.Srv.Name & If(ex.Srv.Instance Is Nothing, "", "\" & ex.Srv.Instance)
            Case "machinename" : Return Environment.MachineName
            Case "instancename" : Return ex.Srv.Instance
            Case "collation" : Return "Japanese_CI_AS"
            Case "instancedefaultdatapath", "instancedefaultlogpath" : Return ex.Srv.DataDir & Path.DirectorySeparatorChar
            Case "isintegratedsecurityonly", "isclustered" : Return 0L
            ' The configured and effective levels differ until RECONFIGURE copies the value.
            Case "filestreamconfiguredlevel" : Return ConfigValue(ex.Srv, "filestream access level", False)
            Case "filestreameffectivelevel" : Return ConfigValue(ex.Srv, "filestream access level", True)
            ' The default instance reports MSSQLSERVER.
            Case "filestreamsharename" : Return If(ex.Srv.Instance, "MSSQLSERVER")
            Case "version" : Return "Microsoft SQL Server (RTM) - " & Server.Version & " (X64) " & vbLf & vbTab & "Express Edition (64-bit) on Linux (stand-in over SQLite)"
            Case Else : Return Nothing
        End Select
    End Function
End Module
