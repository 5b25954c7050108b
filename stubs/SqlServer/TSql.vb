' Stands in for SQL Server: splits T-SQL batches into statements and rewrites the T-SQL the project
' uses into SQLite's dialect with a tokenizer (N'..', TOP, ISNULL, CONVERT, CAST, +, dbo., COLLATE, DDL).
Imports System.Text

Friend Class Token
    Public Kind As Char   ' W word, Q quoted name, S string, N number, V variable, P punctuation, X hex blob
    Public Text As String

    Sub New(kind As Char, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub

    Function IsWord(ParamArray words As String()) As Boolean
        If Kind <> "W"c Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Function Is_(p As String) As Boolean
        Return Kind = "P"c AndAlso Text = p
    End Function

    ''' <summary>A name: a bare word or a quoted name.</summary>
    ReadOnly Property IsName As Boolean
        Get
            Return Kind = "W"c OrElse Kind = "Q"c
        End Get
    End Property

    Function Render() As String
        Select Case Kind
            Case "Q"c : Return "[" & Text.Replace("]", "]]") & "]"
            Case "S"c : Return "'" & Text.Replace("'", "''") & "'"
            Case "X"c : Return "X'" & Text & "'"
            Case Else : Return Text
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return Render()
    End Function
End Class

Friend Module TSql
    Private ReadOnly SetOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOCOUNT", "NO_BROWSETABLE", "FMTONLY", "ANSI_NULLS", "ANSI_PADDING", "ANSI_WARNINGS", "ANSI_NULL_DFLT_ON",
        "QUOTED_IDENTIFIER", "ARITHABORT", "CONCAT_NULL_YIELDS_NULL", "XACT_ABORT", "TRANSACTION", "LOCK_TIMEOUT",
        "DATEFORMAT", "DATEFIRST", "LANGUAGE", "IDENTITY_INSERT", "DEADLOCK_PRIORITY", "ROWCOUNT", "TEXTSIZE",
        "NUMERIC_ROUNDABORT", "IMPLICIT_TRANSACTIONS", "STATISTICS", "CURSOR_CLOSE_ON_COMMIT"}
    Private ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "USE", "BEGIN", "COMMIT", "ROLLBACK", "SAVE", "CREATE", "DROP", "ALTER", "BACKUP", "RESTORE", "TRUNCATE",
        "DECLARE", "PRINT", "EXEC", "EXECUTE", "RECONFIGURE", "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "GO", "CHECKPOINT", "DBCC",
        "IF", "ELSE", "END", "WHILE"}

    Function Tokenize(sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                ' The N prefix is dropped, so N'x' and 'x' give the same string token here, while
                ' SQL Server makes the first nvarchar and the second varchar.
                If c <> "'"c Then i += 1
                list.Add(New Token("S"c, Quoted(sql, i, "'"c, "'"c)))
            ElseIf c = "["c Then
                list.Add(New Token("Q"c, Quoted(sql, i, "["c, "]"c)))
            ElseIf c = """"c Then
                ' Double-quoted text is always a name here, as under SET QUOTED_IDENTIFIER ON; SQL
                ' Server reads it as a string literal when that option is OFF.
                list.Add(New Token("Q"c, Quoted(sql, i, """"c, """"c)))
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim s = i + 2
                i = s
                While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                list.Add(New Token("X"c, sql.Substring(s, i - s)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                list.Add(New Token("N"c, sql.Substring(s, i - s)))
            ElseIf c = "@"c OrElse IsWordChar(c) Then
                Dim s = i
                i += 1
                While i < n AndAlso (IsWordChar(sql(i)) OrElse Char.IsDigit(sql(i)) OrElse sql(i) = "@"c) : i += 1 : End While
                list.Add(New Token(If(c = "@"c, "V"c, "W"c), sql.Substring(s, i - s)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" OrElse two = "!<" OrElse two = "!>" Then
                    list.Add(New Token("P"c, two)) : i += 2
                Else
                    list.Add(New Token("P"c, c.ToString())) : i += 1
                End If
            End If
        End While
        Return list
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c > ChrW(127)
    End Function

    Private Function Quoted(sql As String, ByRef i As Integer, open As Char, close As Char) As String
        Dim sb As New StringBuilder()
        i += 1
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close) : i += 2 : Continue While
                End If
                i += 1
                Return sb.ToString()
            End If
            sb.Append(sql(i)) : i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>Splits a batch at ';' and where a new statement plainly begins.</summary>
    Function Split(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim result As New List(Of List(Of Token))
        Dim cur As New List(Of Token)
        Dim depth = 0, caseDepth = 0
        For i = 0 To tokens.Count - 1
            Dim t = tokens(i)
            If t.Is_("(") Then depth += 1
            If t.Is_(")") Then depth -= 1
            If t.IsWord("CASE") Then caseDepth += 1
            If t.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1
            If t.Is_(";") AndAlso depth = 0 Then
                If cur.Count > 0 Then result.Add(cur)
                cur = New List(Of Token)
                Continue For
            End If
            If depth = 0 AndAlso caseDepth = 0 AndAlso cur.Count > 0 AndAlso StartsStatement(cur, tokens, i) Then
                result.Add(cur)
                cur = New List(Of Token)
            End If
            cur.Add(t)
        Next
        If cur.Count > 0 Then result.Add(cur)
        Return result
    End Function

    Private Function StartsStatement(cur As List(Of Token), tokens As List(Of Token), i As Integer) As Boolean
        Dim t = tokens(i)
        If t.Kind <> "W"c OrElse Not Starters.Contains(t.Text) Then Return False
        Dim first = cur(0).Text.ToUpperInvariant()
        If tokens(i - 1).IsWord("GO") Then Return True
        If first = "WITH" AndAlso Not t.IsWord("SET", "USE", "BEGIN", "COMMIT", "ROLLBACK", "IF", "ELSE", "END") Then Return False
        Dim prev = tokens(i - 1)
        Dim nextT = If(i + 1 < tokens.Count, tokens(i + 1), Nothing)
        Select Case t.Text.ToUpperInvariant()
            Case "SET"
                If nextT IsNot Nothing AndAlso nextT.Kind = "W"c AndAlso SetOptions.Contains(nextT.Text) Then Return True
                Return first <> "UPDATE" AndAlso first <> "ALTER" AndAlso first <> "CREATE" AndAlso Not prev.IsWord("DELETE", "UPDATE")
            Case "SELECT"
                If prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "AS", "DISTINCT") OrElse prev.Is_("(") Then Return False
                If first = "INSERT" Then Return cur.Any(Function(x) x.IsWord("VALUES"))
                Return first <> "CREATE" AndAlso first <> "ALTER" AndAlso first <> "DECLARE"
            Case "INSERT", "UPDATE", "DELETE"
                Return Not prev.IsWord("ON", "FOR", "AFTER", "OF", "INSTEAD", "GRANT") AndAlso Not prev.Is_(",") AndAlso first <> "CREATE"
            Case "DROP", "ALTER", "CREATE"
                If first = "GRANT" OrElse first = "DENY" OrElse first = "REVOKE" Then Return False
                Return (first <> "ALTER" AndAlso first <> "CREATE") OrElse (nextT IsNot Nothing AndAlso nextT.IsWord(
                    "TABLE", "DATABASE", "INDEX", "VIEW", "PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "UNIQUE", "CLUSTERED", "NONCLUSTERED", "SCHEMA", "TYPE"))
            ' GO always starts a new statement here, whereas SQL Server rejects GO as a syntax
            ' error, since only client tools treat it as a batch separator.
            Case "GO", "SAVE"
                Return True
            Case "IF"
                Return Not prev.IsWord("TABLE", "DATABASE", "INDEX", "VIEW", "PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "SCHEMA", "COLUMN", "CONSTRAINT")
            Case "BEGIN", "COMMIT", "ROLLBACK", "ELSE", "END"
                Return True
            Case Else
                Return first <> "CREATE" AndAlso first <> "ALTER"
        End Select
    End Function

    Function Join(tokens As IEnumerable(Of Token)) As String
        Return String.Join(" ", tokens.Select(Function(t) t.Render()))
    End Function

    ''' <summary>Index of the ')' matching the '(' at i.</summary>
    Function Closing(tokens As List(Of Token), i As Integer) As Integer
        Dim depth = 0
        For j = i To tokens.Count - 1
            If tokens(j).Is_("(") Then depth += 1
            If tokens(j).Is_(")") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return tokens.Count - 1
    End Function

    Private ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "HOLDLOCK", "UPDLOCK", "ROWLOCK", "TABLOCK", "TABLOCKX", "READPAST", "XLOCK", "PAGLOCK",
        "READCOMMITTED", "READUNCOMMITTED", "SERIALIZABLE", "REPEATABLEREAD", "NOWAIT", "PAD_INDEX",
        "STATISTICS_NORECOMPUTE", "IGNORE_DUP_KEY", "ALLOW_ROW_LOCKS", "ALLOW_PAGE_LOCKS", "FILLFACTOR", "DATA_COMPRESSION", "OPTIMIZE_FOR_SEQUENTIAL_KEY"}
    Private ReadOnly StringTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname"}
    Private ReadOnly DateTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "datetime", "datetime2", "smalldatetime", "date"}

    ''' <summary>Rewrites one statement into SQLite's dialect.</summary>
    Function Rewrite(src As List(Of Token), ctx As Executor) As String
        Dim t As New List(Of Token)(src)
        Dim isDdl = t.Count > 1 AndAlso (t(0).IsWord("CREATE") OrElse t(0).IsWord("ALTER")) AndAlso
            t.Take(4).Any(Function(x) x.IsWord("TABLE", "INDEX"))
        ' [nvarchar](50): a bracketed type name after a column name is the type
        If isDdl Then
            For j = 1 To t.Count - 1
                If t(j).Kind = "Q"c AndAlso t(j - 1).IsName AndAlso TypeMap.IsTypeName(t(j).Text) Then t(j) = New Token("W"c, t(j).Text)
            Next
        End If
        ' #temp tables: quoted names, created TEMP; SELECT ... INTO #t FROM -> CREATE TEMP TABLE #t AS SELECT ...
        ' ##global temp tables live in the shared tempdb file that every connection attaches
        For j = t.Count - 1 To 0 Step -1
            If t(j).IsName AndAlso t(j).Text.StartsWith("#") Then
                t(j) = New Token("Q"c, t(j).Text)
                If t(j).Text.StartsWith("##") AndAlso (j = 0 OrElse Not t(j - 1).Is_(".")) AndAlso ctx.Database <> "tempdb" Then
                    t.InsertRange(j, {New Token("Q"c, "tempdb"), New Token("P"c, ".")})
                End If
            End If
        Next
        If isDdl AndAlso t(0).IsWord("CREATE") AndAlso t(1).IsWord("TABLE") AndAlso t(2).Kind = "Q"c AndAlso t(2).Text.StartsWith("#") Then t.Insert(1, New Token("W"c, "TEMP"))
        If isDdl AndAlso t(0).IsWord("CREATE") AndAlso t(1).IsWord("TABLE") AndAlso t.Count > 4 AndAlso t(2).Text = "tempdb" AndAlso t(3).Is_(".") Then ctx.CreatedGlobal(t(4).Text)
        Dim into = t.FindIndex(Function(x) x.IsWord("INTO"))
        If t(0).IsWord("SELECT") AndAlso into > 0 AndAlso into + 1 < t.Count Then
            Dim target = t(into + 1)
            t.RemoveRange(into, 2)
            t.InsertRange(0, {New Token("W"c, "CREATE"), New Token("W"c, If(target.Text.StartsWith("#"), "TEMP", "")), New Token("W"c, "TABLE"), target, New Token("W"c, "AS")})
        End If
        ' names: db.dbo.x, db..x, dbo.x
        Dim i = 0
        While i < t.Count
            If t(i).IsName AndAlso i + 3 < t.Count AndAlso t(i + 1).Is_(".") AndAlso t(i + 2).IsWord("sys", "INFORMATION_SCHEMA") AndAlso t(i + 3).Is_(".") Then
                t.RemoveRange(i, 2) ' db.sys.view: the catalog views describe the current database (server views: all)
                Continue While
            End If
            If t(i).IsName AndAlso i + 2 < t.Count AndAlso t(i + 1).Is_(".") Then
                If t(i + 2).Is_(".") OrElse (t(i + 2).IsWord("dbo") AndAlso i + 3 < t.Count AndAlso t(i + 3).Is_(".")) Then
                    Dim dbName = t(i).Text
                    t.RemoveRange(i + 1, If(t(i + 2).Is_("."), 1, 2))
                    If String.Equals(dbName, ctx.Database, StringComparison.OrdinalIgnoreCase) Then
                        t.RemoveRange(i, 2)
                    Else
                        t(i) = New Token("Q"c, ctx.Attach(dbName))
                        i += 2
                    End If
                    Continue While
                End If
                If t(i).IsWord("dbo") OrElse (t(i).Kind = "Q"c AndAlso t(i).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)) Then
                    t.RemoveRange(i, 2) : Continue While
                End If
                If t(i).IsWord("sys", "INFORMATION_SCHEMA") Then ctx.UseCatalog(t(i).Text, t(i + 2).Text)
            End If
            i += 1
        End While

        If t.Count > 1 AndAlso t(0).IsWord("INSERT") AndAlso Not t(1).IsWord("INTO") Then t.Insert(1, New Token("W"c, "INTO"))
        If t.Count > 1 AndAlso t(0).IsWord("DELETE") AndAlso Not t(1).IsWord("FROM") AndAlso Not t.Skip(2).Any(Function(x) x.IsWord("FROM")) Then t.Insert(1, New Token("W"c, "FROM"))
        SelectAliases(t, ctx)
        Dim limits As New Dictionary(Of Integer, List(Of Token))
        Dim depth = 0
        i = 0
        While i < t.Count
            Dim k = t(i)
            If k.Is_("(") Then
                depth += 1
            ElseIf k.Is_(")") Then
                If limits.ContainsKey(depth) Then
                    t.InsertRange(i, limits(depth)) : i += limits(depth).Count
                    limits.Remove(depth)
                End If
                depth -= 1
            ElseIf k.IsWord("TOP") AndAlso i > 0 AndAlso t(i - 1).IsWord("SELECT", "DISTINCT", "ALL") Then
                Dim e = i + 1
                If t(e).Is_("(") Then e = Closing(t, e)
                Dim lim As New List(Of Token) From {New Token("W"c, "LIMIT")}
                lim.AddRange(t.GetRange(i + 1, e - i))
                t.RemoveRange(i, e - i + 1)
                ' PERCENT is dropped, so TOP 10 PERCENT returns at most 10 rows here rather than
                ' 10 percent of the rows as in SQL Server.
                If i < t.Count AndAlso t(i).IsWord("PERCENT") Then t.RemoveAt(i)
                limits(depth) = lim
                Continue While
            ElseIf k.IsWord("WITH") AndAlso i + 2 < t.Count AndAlso t(i + 1).Is_("(") AndAlso t(i + 2).Kind = "W"c AndAlso Hints.Contains(t(i + 2).Text) Then
                t.RemoveRange(i, Closing(t, i + 1) - i + 1)
                Continue While
            ElseIf k.IsWord("OFFSET") AndAlso i + 2 < t.Count AndAlso t(i + 2).IsWord("ROWS", "ROW") Then
                ' OFFSET n ROWS [FETCH NEXT m ROWS ONLY] -> LIMIT m OFFSET n
                Dim n = t(i + 1)
                Dim count As Token = New Token("N"c, "-1")
                Dim e = i + 3
                If e + 2 < t.Count AndAlso t(e).IsWord("FETCH") Then
                    count = t(e + 2)
                    e += 5
                End If
                t.RemoveRange(i, e - i)
                t.InsertRange(i, {New Token("W"c, "LIMIT"), count, New Token("W"c, "OFFSET"), n})
                i += 3
            ElseIf k.IsWord("ISNULL") Then
                ' IFNULL keeps the type of whichever argument it returns, whereas SQL Server's
                ' ISNULL converts the result to the first argument's type.
                k.Text = "IFNULL"
            ElseIf k.IsWord("SCOPE_IDENTITY", "IDENT_CURRENT") AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_("(") Then
                ' The argument is discarded, so IDENT_CURRENT('t') gives the connection's last
                ' inserted row id rather than table t's current identity, and SCOPE_IDENTITY is
                ' not limited to the current scope as it is in SQL Server.
                t.RemoveRange(i + 1, Closing(t, i + 1) - i)
                t.InsertRange(i + 1, {New Token("P"c, "("), New Token("P"c, ")")})
                k.Text = "last_insert_rowid"
            ElseIf k.Kind = "V"c AndAlso k.Text.StartsWith("@@") Then
                Select Case k.Text.ToUpperInvariant()
                    Case "@@IDENTITY" : k.Kind = "W"c : k.Text = "last_insert_rowid()"
                    Case "@@ROWCOUNT" : k.Kind = "N"c : k.Text = ctx.LastRowCount.ToString()
                    Case "@@TRANCOUNT" : k.Kind = "N"c : k.Text = ctx.TranCount.ToString()
                    ' @@SPID is always 51 and @@ERROR always 0 here, whereas SQL Server gives the
                    ' session id and the error number of the previous statement.
                    Case "@@SPID" : k.Kind = "N"c : k.Text = "51"
                    Case "@@ERROR" : k.Kind = "N"c : k.Text = "0"
                    Case Else : k.Kind = "W"c : k.Text = "serverproperty('" & k.Text.Substring(2) & "')"
                End Select
            ElseIf k.IsWord("CONVERT") AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_("(") Then
                Dim e = i + 2
                While e < t.Count AndAlso Not t(e).Is_(",")
                    If t(e).Is_("(") Then e = Closing(t, e)
                    e += 1
                End While
                Dim typeName = Join(t.GetRange(i + 2, e - i - 2)).Replace(" ", "")
                t.RemoveRange(i + 2, e - i - 2)
                t.Insert(i + 2, New Token("S"c, typeName))
                k.Text = "convert_"
            ElseIf k.IsWord("CAST") AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_("(") Then
                Dim close = Closing(t, i + 1)
                Dim d = 0
                For j = i + 2 To close - 1
                    If t(j).Is_("(") Then d += 1
                    If t(j).Is_(")") Then d -= 1
                    If d = 0 AndAlso t(j).IsWord("AS") Then
                        Dim typeName = Join(t.GetRange(j + 1, close - j - 1)).Replace(" ", "")
                        t.RemoveRange(j, close - j)
                        t.InsertRange(j, {New Token("P"c, ","), New Token("S"c, typeName)})
                        k.Text = "convert_"
                        ' convert_(type, value): move the value after the type
                        Dim valueTokens = t.GetRange(i + 2, j - i - 2)
                        t.RemoveRange(i + 2, j - i - 2)
                        Dim at = i + 2
                        Dim typeTok = t(at + 1)
                        t.RemoveRange(at, 2)
                        t.Insert(at, typeTok) : t.Insert(at + 1, New Token("P"c, ","))
                        t.InsertRange(at + 2, valueTokens)
                        Exit For
                    End If
                Next
            ElseIf k.IsWord("DATEADD", "DATEDIFF", "DATEPART", "DATENAME") AndAlso i + 2 < t.Count AndAlso t(i + 1).Is_("(") AndAlso t(i + 2).Kind = "W"c Then
                t(i + 2) = New Token("S"c, t(i + 2).Text.ToLowerInvariant())
            ElseIf k.IsWord("TRUNCATE") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsWord("TABLE") Then
                ' Unlike SQL Server's TRUNCATE TABLE, which resets the identity seed, this DELETE
                ' leaves SQLite's AUTOINCREMENT counter where it was.
                k.Text = "DELETE" : t(i + 1).Text = "FROM"
            ElseIf k.IsWord("COLLATE") AndAlso i + 1 < t.Count AndAlso Not t(i + 1).IsWord("SQLDATE", "SQLSERVER", "BINARY", "NOCASE") Then
                ' Only case sensitivity is taken from the collation name (BINARY when it contains
                ' _CS, SQLSERVER otherwise); its other parts, such as accent sensitivity, are
                ' ignored here but kept by SQL Server.
                t(i + 1) = New Token("W"c, If(t(i + 1).Text.ToUpperInvariant().Contains("_CS"), "BINARY", "SQLSERVER"))
            ElseIf k.Is_("+") AndAlso i > 0 AndAlso i + 1 < t.Count AndAlso (TextOperand(t, i - 1, -1, ctx) OrElse TextOperand(t, i + 1, 1, ctx)) Then
                MarkConcat(t, i)
            ElseIf isDdl Then
                i = RewriteDdl(t, i)
            End If
            i += 1
        End While
        If limits.ContainsKey(0) Then t.AddRange(limits(0))
        Return Join(t)
    End Function

    ''' <summary>Select-list items "alias = expression" become "expression AS alias".</summary>
    Private Sub SelectAliases(t As List(Of Token), ctx As Executor)
        ctx.TypeHints = Nothing
        For s = t.Count - 1 To 0 Step -1
            If Not t(s).IsWord("SELECT") Then Continue For
            Dim outer = t.Take(s).Count(Function(x) x.Is_("(")) = t.Take(s).Count(Function(x) x.Is_(")"))
            Dim starts As New List(Of Integer) From {s + 1}
            Dim j = s + 1
            While j < t.Count
                If t(j).Is_("(") Then j = Closing(t, j) + 1 : Continue While
                If t(j).Is_(")") OrElse t(j).IsWord("FROM", "WHERE", "INTO", "UNION", "ORDER", "GROUP", "HAVING", "EXCEPT", "INTERSECT") Then Exit While
                If t(j).Is_(",") Then starts.Add(j + 1)
                j += 1
            End While
            starts.Add(j + 1)
            Dim hints(starts.Count - 2) As String
            For n = starts.Count - 2 To 0 Step -1
                Dim a = starts(n), e = starts(n + 1) - 1
                While a < e AndAlso t(a).IsWord("DISTINCT", "ALL", "TOP")
                    If t(a).IsWord("TOP") Then a = If(t(a + 1).Is_("("), Closing(t, a + 1), a + 1)
                    a += 1
                End While
                If outer Then hints(n) = CastType(t, a, e)
                If a + 2 < e AndAlso t(a).IsName AndAlso t(a + 1).Is_("=") Then
                    Dim name = t(a)
                    t.RemoveRange(a, 2)
                    t.InsertRange(e - 2, {New Token("W"c, "AS"), name})
                ElseIf e > a AndAlso Not (t(a).Kind = "V"c AndAlso a + 1 < e AndAlso t(a + 1).Is_("=")) AndAlso Not IsPlainColumn(t, a, e) AndAlso Not HasAlias(t, a, e) Then
                    ' SQL Server names an expression column ""
                    t.InsertRange(e, {New Token("W"c, "AS"), New Token("Q"c, "")})
                End If
            Next
            If outer Then ctx.TypeHints = If(t.GetRange(s, Math.Min(j, t.Count) - s).Any(Function(x) x.Is_("*")), Nothing, hints.ToList())
        Next
    End Sub

    ''' <summary>The type of an item that is a whole CAST(x AS type) or CONVERT(type, x), else Nothing.</summary>
    Private Function CastType(t As List(Of Token), a As Integer, e As Integer) As String
        If a + 2 < e AndAlso t(a).IsName AndAlso t(a + 1).Is_("=") Then a += 2
        If a + 1 >= e OrElse Not t(a).IsWord("CAST", "CONVERT") OrElse Not t(a + 1).Is_("(") Then Return Nothing
        Dim close = Closing(t, a + 1)
        If close <> e - 1 AndAlso Not (close + 1 < e AndAlso (t(close + 1).IsWord("AS") OrElse close + 2 = e)) Then Return Nothing
        Dim d = 0
        For j = a + 2 To close - 1
            If t(j).Is_("(") Then d += 1
            If t(j).Is_(")") Then d -= 1
            If d = 0 AndAlso t(a).IsWord("CAST") AndAlso t(j).IsWord("AS") Then Return Join(t.GetRange(j + 1, close - j - 1)).Replace(" ", "")
            If d = 0 AndAlso t(a).IsWord("CONVERT") AndAlso t(j).Is_(",") Then Return Join(t.GetRange(a + 2, j - a - 2)).Replace(" ", "")
        Next
        Return Nothing
    End Function

    Private Function IsPlainColumn(t As List(Of Token), a As Integer, e As Integer) As Boolean
        For j = a To e - 1
            Dim even = (j - a) Mod 2 = 0
            If even AndAlso Not (t(j).IsName OrElse t(j).Is_("*")) Then Return False
            If Not even AndAlso Not t(j).Is_(".") Then Return False
        Next
        Return (e - a) Mod 2 = 1
    End Function

    Private Function HasAlias(t As List(Of Token), a As Integer, e As Integer) As Boolean
        If e - a < 2 OrElse Not t(e - 1).IsName OrElse t(e - 1).IsWord("END", "NULL") Then Return False
        Dim p = t(e - 2)
        Return p.IsWord("AS") OrElse p.Is_(")") OrElse p.Kind = "S"c OrElse p.Kind = "N"c OrElse (p.IsName AndAlso Not p.IsWord("ELSE", "THEN", "DISTINCT", "SELECT"))
    End Function

    Private ReadOnly TextFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM", "LEFT", "RIGHT", "SUBSTRING", "REPLACE", "REPLICATE", "SPACE", "STR",
        "DB_NAME", "NCHAR", "CHAR", "CONCAT", "STUFF", "FORMAT"}

    ''' <summary>True when the operand next to a '+' is text: a string, a text column or a text function's result.</summary>
    Private Function TextOperand(t As List(Of Token), at As Integer, sgn As Integer, ctx As Executor) As Boolean
        Dim k = t(at)
        If k.Kind = "S"c OrElse ctx.IsText(k) Then Return True
        Dim fn = -1
        If sgn > 0 AndAlso k.Kind = "W"c AndAlso at + 1 < t.Count AndAlso t(at + 1).Is_("(") Then fn = at
        If sgn < 0 AndAlso k.Is_(")") Then
            Dim d = 0
            For j = at To 1 Step -1
                If t(j).Is_(")") Then d += 1
                If t(j).Is_("(") Then d -= 1
                If d = 0 Then fn = j - 1 : Exit For
            Next
        End If
        If fn < 0 OrElse t(fn).Kind <> "W"c Then Return False
        If TextFunctions.Contains(t(fn).Text) Then Return True
        ' CONVERT(varchar, ...) / CAST(x AS nvarchar(..)), before or after their rewrite
        Dim typeTok = If(t(fn).IsWord("CONVERT", "convert_") AndAlso fn + 2 < t.Count, t(fn + 2), Nothing)
        If t(fn).IsWord("CAST") Then
            Dim close = Closing(t, fn + 1)
            typeTok = t.GetRange(fn + 1, close - fn).LastOrDefault(Function(x) x.IsName)
        End If
        Return typeTok IsNot Nothing AndAlso TypeMap.Kind(typeTok.Text) = "nvarchar" AndAlso Not typeTok.IsWord("AS")
    End Function

    ''' <summary>Turns '+' into '||' along one expression once one of its operands is text.</summary>
    Private Sub MarkConcat(t As List(Of Token), at As Integer)
        For sgn = -1 To 1 Step 2
            Dim d = 0
            Dim j = at
            While j >= 0 AndAlso j < t.Count
                Dim k = t(j)
                If k.Is_("(") Then d += sgn
                If k.Is_(")") Then d -= sgn
                If d < 0 Then Exit While
                If d = 0 Then
                    If k.Is_(",") OrElse k.Is_("=") OrElse k.Is_("<") OrElse k.Is_(">") OrElse k.Is_("<>") OrElse k.Is_("<=") OrElse k.Is_(">=") OrElse k.Is_("!=") Then Exit While
                    If k.IsWord("SELECT", "FROM", "WHERE", "AND", "OR", "SET", "THEN", "ELSE", "WHEN", "END", "AS", "VALUES", "LIKE", "ON", "CASE", "IN", "IS", "NOT", "ORDER", "GROUP", "HAVING") Then Exit While
                    If k.Is_("+") Then k.Text = "||"
                End If
                j += sgn
            End While
        Next
    End Sub

    ''' <summary>CREATE/ALTER TABLE: (max), IDENTITY, FILESTREAM, CLUSTERED, ON [PRIMARY], DEFAULT f(), string collation (uniqueidentifier: by value, any letter case).</summary>
    Private Function RewriteDdl(t As List(Of Token), i As Integer) As Integer
        Dim k = t(i)
        If k.IsWord("max") AndAlso i > 0 AndAlso t(i - 1).Is_("(") Then
            t(i) = New Token("N"c, "2147483647")
        ElseIf k.IsWord("INCLUDE") AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_("(") Then
            t.RemoveRange(i, Closing(t, i + 1) - i + 1) : Return i - 1
        ElseIf k.Is_(",") AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_(")") Then
            t.RemoveAt(i) : Return i - 1 ' SQL Server allows a comma before the closing parenthesis
        ElseIf k.IsWord("CLUSTERED", "NONCLUSTERED") Then
            t.RemoveAt(i) : Return i - 1
        ElseIf k.IsWord("ON", "TEXTIMAGE_ON", "FILESTREAM_ON") AndAlso i > 0 AndAlso (t(i - 1).Is_(")") OrElse k.Text.ToUpperInvariant() <> "ON") AndAlso i + 1 < t.Count AndAlso t(i + 1).IsName AndAlso Not t(i + 1).IsWord("DELETE", "UPDATE") Then
            t.RemoveRange(i, 2) : Return i - 1
        ElseIf k.IsWord("FILESTREAM") AndAlso i > 0 AndAlso t(i - 1).Is_(")") Then
            ' varbinary(max) FILESTREAM -> type name "varbinary FILESTREAM(...)" so the catalog still sees it
            Dim open = i - 1
            While open > 0 AndAlso Not t(open).Is_("(") : open -= 1 : End While
            t.RemoveAt(i)
            t.Insert(open, New Token("W"c, "FILESTREAM"))
        ElseIf k.IsWord("DEFAULT") AndAlso i + 2 < t.Count AndAlso t(i + 1).Kind = "W"c AndAlso t(i + 2).Is_("(") Then
            Dim close = Closing(t, i + 2)
            t.Insert(close + 1, New Token("P"c, ")"))
            t.Insert(i + 1, New Token("P"c, "("))
        ElseIf k.IsWord("IDENTITY") Then
            Dim e = i
            ' The seed and increment of IDENTITY(seed, increment) are discarded, so numbering
            ' follows AUTOINCREMENT from 1 in steps of 1 here instead of the declared values as in
            ' SQL Server.
            If i + 1 < t.Count AndAlso t(i + 1).Is_("(") Then e = Closing(t, i + 1)
            t.RemoveRange(i, e - i + 1)
            ' the column type before it becomes INTEGER PRIMARY KEY AUTOINCREMENT when no other key is declared
            Dim typeAt = i - 1
            While typeAt > 0 AndAlso Not t(typeAt - 1).Is_(",") AndAlso Not t(typeAt - 1).Is_("(") : typeAt -= 1 : End While
            typeAt += 1
            If RemoveTablePrimaryKey(t, t(typeAt - 1).Text) Then
                t.RemoveRange(typeAt, i - typeAt)
                t.InsertRange(typeAt, {New Token("W"c, "INTEGER"), New Token("W"c, "PRIMARY"), New Token("W"c, "KEY"), New Token("W"c, "AUTOINCREMENT")})
                Dim j = typeAt + 4
                While j + 1 < t.Count AndAlso Not t(j).Is_(",") AndAlso Not t(j).Is_(")")
                    If t(j).IsWord("PRIMARY") AndAlso t(j + 1).IsWord("KEY") Then t.RemoveRange(j, 2) : Continue While
                    j += 1
                End While
                Return typeAt + 3
            End If
            ' When another primary key is declared, IDENTITY is only removed and the column gets
            ' no automatic numbering here, whereas SQL Server numbers identity columns with or
            ' without a key.
            Return i - 1
        ElseIf k.Kind = "W"c AndAlso (StringTypes.Contains(k.Text) OrElse DateTypes.Contains(k.Text) OrElse k.IsWord("uniqueidentifier")) AndAlso i > 0 AndAlso t(i - 1).IsName AndAlso i > 1 AndAlso (t(i - 2).Is_(",") OrElse t(i - 2).Is_("(") OrElse t(i - 2).IsWord("ADD", "COLUMN")) Then
            Dim e = i
            If i + 1 < t.Count AndAlso t(i + 1).Is_("(") Then e = Closing(t, i + 1)
            If e + 1 < t.Count AndAlso t(e + 1).IsWord("ROWGUIDCOL") Then e += 1 ' stays in the type name the catalog reads
            If e + 1 >= t.Count OrElse Not t(e + 1).IsWord("COLLATE") Then
                t.InsertRange(e + 1, {New Token("W"c, "COLLATE"), New Token("W"c, If(DateTypes.Contains(k.Text), "SQLDATE", If(k.IsWord("uniqueidentifier"), "NOCASE", "SQLSERVER")))})
            End If
        End If
        Return i
    End Function

    ''' <summary>Removes a table-level PRIMARY KEY on exactly this column; False when another key is declared.</summary>
    Private Function RemoveTablePrimaryKey(t As List(Of Token), column As String) As Boolean
        For j = 0 To t.Count - 2
            If t(j).IsWord("PRIMARY") AndAlso t(j + 1).IsWord("KEY") Then
                Dim open = j + 2
                While open < t.Count AndAlso t(open).IsWord("CLUSTERED", "NONCLUSTERED") : open += 1 : End While
                If open >= t.Count OrElse Not t(open).Is_("(") Then Return True ' column-level key
                Dim close = Closing(t, open)
                Dim cols = t.GetRange(open + 1, close - open - 1).Where(Function(x) x.IsName AndAlso Not x.IsWord("ASC", "DESC")).ToList()
                If cols.Count <> 1 OrElse Not String.Equals(cols(0).Text, column, StringComparison.OrdinalIgnoreCase) Then Return False
                Dim start = j
                If j >= 2 AndAlso t(j - 2).IsWord("CONSTRAINT") Then start = j - 2
                Dim removeComma = start > 0 AndAlso t(start - 1).Is_(",")
                t.RemoveRange(If(removeComma, start - 1, start), close - start + 1 + If(removeComma, 1, 0))
                Return True
            End If
        Next
        Return True
    End Function
End Module
