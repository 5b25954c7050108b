' Stands in for SQL Server: the instance (data folder of SQLite files, accepted login, error numbers) and
' the T-SQL functions and collation registered on every SQLite connection.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

Friend Class Server
    Public ReadOnly DataDir As String
    Public ReadOnly Name As String = Environment.MachineName
    Private ReadOnly user As String
    Private ReadOnly password As String
    Private Shared ReadOnly Ja As CompareInfo = CultureInfo.GetCultureInfo("ja-JP").CompareInfo
    Private Const Loose As CompareOptions = CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth
    Public Shared Version As String = "15.0.2000.5" ' the product version it reports (--version)

    Public ReadOnly Instance As String

    Sub New(dir As String, acceptedUser As String, acceptedPassword As String, instanceName As String)
        DataDir = dir : user = acceptedUser : password = acceptedPassword : Instance = instanceName
    End Sub

    ''' <summary>Any login when none is configured, else that user (any case) with that password.</summary>
    Function Accepts(u As String, p As String) As Boolean
        If String.IsNullOrEmpty(user) Then Return True
        ' When a user is configured without a password, any password is accepted for that user,
        ' whereas SQL Server always checks the password of a SQL login.
        Return String.Equals(u, user, StringComparison.OrdinalIgnoreCase) AndAlso (password Is Nothing OrElse p = password)
    End Function

    Function FilePath(db As String) As String
        Return Path.Combine(DataDir, db & ".mdf")
    End Function

    ''' <summary>The database's name as created, or Nothing; master always exists.</summary>
    Function FindDatabase(db As String) As String
        For Each f In Directory.GetFiles(DataDir, "*.mdf").Where(Function(x) x.EndsWith(".mdf"))
            Dim n = Path.GetFileNameWithoutExtension(f)
            If String.Equals(n, db, StringComparison.OrdinalIgnoreCase) Then Return n
        Next
        If String.Equals(db, "master", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(db, "tempdb", StringComparison.OrdinalIgnoreCase) Then
            db = db.ToLowerInvariant()
            Using c = OpenFile(FilePath(db))
            End Using
            Return db
        End If
        Return Nothing
    End Function

    Function Databases() As List(Of String)
        Return Directory.GetFiles(DataDir, "*.mdf").Where(Function(f) f.EndsWith(".mdf")).Select(Function(f) Path.GetFileNameWithoutExtension(f)).
            OrderBy(Function(n) If(n = "master", 0, If(n = "tempdb", 1, 2))).ThenBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>Opens (or creates) a database file in WAL mode, so readers and one writer do not block each other.</summary>
    Shared Function OpenFile(path As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & path & ";Pooling=False;Default Timeout=30")
        c.Open()
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA journal_mode"
            If Not String.Equals(CStr(cmd.ExecuteScalar()), "wal", StringComparison.OrdinalIgnoreCase) Then
                cmd.CommandText = "PRAGMA journal_mode=WAL"
                cmd.ExecuteScalar()
            End If
        End Using
        Return c
    End Function

    ''' <summary>Deletes a database file with its WAL files.</summary>
    Shared Sub DeleteFile(path As String)
        For Each f In {path, path & "-wal", path & "-shm"}
            File.Delete(f)
        Next
    End Sub

    Function Connect(db As String, ex As Executor) As SqliteConnection
        Dim c = OpenFile(FilePath(db))
        c.CreateCollation("SQLSERVER", Function(a As String, b As String) Ja.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), Loose))
        c.CreateCollation("SQLDATE", AddressOf CompareDates)
        Functions.Register(c, Me, ex)
        Return c
    End Function

    ''' <summary>datetime columns compare as dates, whatever text form they were written in.</summary>
    Private Shared Function CompareDates(a As String, b As String) As Integer
        If a = b Then Return 0
        Dim x, y As Date
        If TypeMap.TryParseDate(a, x) AndAlso TypeMap.TryParseDate(b, y) Then Return x.CompareTo(y)
        Return String.CompareOrdinal(a, b)
    End Function

    ''' <summary>The number and text SQL Server would give for this failure.</summary>
    Function Describe(e As Exception) As SqlError
        If TypeOf e Is SqlError Then Return CType(e, SqlError)
        Dim m = e.Message
        If TypeOf e Is SqliteException Then
            Dim i = m.IndexOf("'"c)
            If m.StartsWith("SQLite Error") AndAlso i > 0 Then m = m.Substring(i + 1).TrimEnd("."c, "'"c)
            If m.StartsWith("no such table: ") Then Return New SqlError(208, String.Format("Invalid object name '{0}'.", m.Substring(15)))
            If m.StartsWith("no such column: ") Then Return New SqlError(207, String.Format("Invalid column name '{0}'.", m.Substring(16)))
            ' Every SQLite uniqueness failure becomes 2627 with PRIMARY KEY wording and SQLite's
            ' column list. SQL Server names the constraint and the object, and reports a duplicate
            ' in a unique index as 2601.
            If m.StartsWith("UNIQUE constraint failed") Then Return New SqlError(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" & m.Substring(25).Trim() & ").")
            If m.StartsWith("NOT NULL constraint failed: ") Then
                Dim p = m.Substring(28).Split("."c)
                ' SQL Server's text for 515 names the table as database.schema.table and ends with
                ' "INSERT fails." or "UPDATE fails."; here only SQLite's table name appears, with
                ' no trailing clause.
                Return New SqlError(515, String.Format("Cannot insert the value NULL into column '{0}', table '{1}'; column does not allow nulls.", p.Last(), p.First()))
            End If
            If m.StartsWith("table ") AndAlso m.EndsWith("already exists") Then Return New SqlError(2714, "There is already an object named '" & m.Substring(6, m.Length - 21).Trim().Trim(ChrW(34), "["c, "]"c) & "' in the database.")
            Dim near = Text.RegularExpressions.Regex.Match(m, "near ""(.*)"": syntax error")
            If near.Success Then Return New SqlError(102, String.Format("Incorrect syntax near '{0}'.", near.Groups(1).Value))
            If m.Contains("syntax error") OrElse m.Contains("incomplete input") Then Return New SqlError(102, "Incorrect syntax: " & m)
            Return New SqlError(50000, m)
        End If
        Return New SqlError(50000, m)
    End Function
End Class

''' <summary>T-SQL built-in functions SQLite lacks.</summary>
Friend Module Functions
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private Function Str(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Return System.Convert.ToString(v, Inv)
    End Function

    Private Function AsDate(v As Object) As Date
        If TypeOf v Is String Then Return TypeMap.ParseDate(CStr(v))
        Return New Date(1900, 1, 1).AddDays(System.Convert.ToDouble(v, Inv))
    End Function

    Sub Register(c As SqliteConnection, srv As Server, ex As Executor)
        c.CreateFunction("getdate", Function() TypeMap.FormatDate(Date.Now))
        c.CreateFunction("sysdatetime", Function() TypeMap.FormatDate(Date.Now))
        c.CreateFunction("getutcdate", Function() TypeMap.FormatDate(Date.UtcNow))
        c.CreateFunction("newid", Function() Guid.NewGuid().ToString().ToUpperInvariant())
        c.CreateFunction("len", Function(s As Object) If(Str(s) Is Nothing, CType(Nothing, Long?), Str(s).TrimEnd(" "c).Length))
        ' Every string is counted at two bytes per character, as if it were nvarchar, while SQL
        ' Server counts a varchar value at one byte per character.
        c.CreateFunction("datalength", Function(s As Object) If(s Is Nothing OrElse IsDBNull(s), CType(Nothing, Long?), If(TypeOf s Is Byte(), CType(s, Byte()).Length, Str(s).Length * 2)))
        c.CreateFunction("left", Function(s As Object, n As Long) If(Str(s) Is Nothing, Nothing, Str(s).Substring(0, CInt(Math.Min(n, Str(s).Length)))))
        c.CreateFunction("right", Function(s As Object, n As Long) If(Str(s) Is Nothing, Nothing, Str(s).Substring(Str(s).Length - CInt(Math.Min(n, Str(s).Length)))))
        c.CreateFunction("space", Function(n As Long) New String(" "c, CInt(n)))
        c.CreateFunction("replicate", Function(s As String, n As Long) String.Concat(Enumerable.Repeat(s, CInt(n))))
        c.CreateFunction("charindex", Function(f As String, s As String) If(s Is Nothing, 0, s.IndexOf(f, StringComparison.OrdinalIgnoreCase) + 1))
        c.CreateFunction("charindex", Function(f As String, s As String, start As Long) If(s Is Nothing, 0, s.IndexOf(f, CInt(Math.Max(0, start - 1)), StringComparison.OrdinalIgnoreCase) + 1))
        c.CreateFunction("year", Function(d As Object) AsDate(d).Year)
        c.CreateFunction("month", Function(d As Object) AsDate(d).Month)
        c.CreateFunction("day", Function(d As Object) AsDate(d).Day)
        c.CreateFunction("dateadd", Function(part As String, n As Long, d As Object) TypeMap.FormatDate(DateAdd(part, n, AsDate(d))))
        c.CreateFunction("datediff", Function(part As String, a As Object, b As Object) DateDiff(part, AsDate(a), AsDate(b)))
        c.CreateFunction("datepart", Function(part As String, d As Object) DatePart(part, AsDate(d)))
        c.CreateFunction("db_name", Function() ex.Database)
        ' Ids are positions in Databases(): master 1, tempdb 2, then the other files
        ' alphabetically from 3. So ids shift when a database is added or removed, whereas SQL
        ' Server has fixed ids 3 and 4 for model and msdb and starts user databases at 5.
        c.CreateFunction("db_id", Function() CLng(srv.Databases().IndexOf(ex.Database) + 1))
        c.CreateFunction("db_id", Function(n As String) If(srv.FindDatabase(n) Is Nothing, CType(Nothing, Long?), srv.Databases().IndexOf(srv.FindDatabase(n)) + 1))
        c.CreateFunction("object_id", Function(n As String) Catalog.ObjectId(ex, n))
        c.CreateFunction("object_id", Function(n As String, type As String) Catalog.ObjectId(ex, n))
        c.CreateFunction("col_length", Function(t As String, n As String) ColLength(ex, t, n))
        c.CreateFunction("serverproperty", Function(n As String) Catalog.ServerProperty(ex, n))
        c.CreateFunction("convert_", Function(t As String, v As Object) ConvertTo(t, v, 0))
        c.CreateFunction("convert_", Function(t As String, v As Object, style As Long) ConvertTo(t, v, style))
    End Sub

    Private Function ColLength(ex As Executor, table As String, column As String) As Long?
        Using cmd = ex.Conn.CreateCommand()
            cmd.CommandText = "SELECT type FROM pragma_table_info(@t, 'main') WHERE name = @c COLLATE NOCASE"
            cmd.Parameters.AddWithValue("@t", table.Replace("[", "").Replace("]", "").Replace("dbo.", ""))
            cmd.Parameters.AddWithValue("@c", column)
            Dim decl = TryCast(cmd.ExecuteScalar(), String)
            If decl Is Nothing Then Return Nothing
            Dim c As New Column()
            TypeMap.Apply(c, decl, New List(Of Object()), 0)
            Select Case c.Kind
                Case "int" : Return 4
                Case "bit" : Return 1
                Case "guid" : Return 16
                Case "decimal" : Return 17
                Case "nvarchar", "varbinary" : Return c.MaxLength
                Case Else : Return 8
            End Select
        End Using
    End Function

    Private Function DateAdd(part As String, n As Long, d As Date) As Date
        Select Case part.ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return d.AddYears(CInt(n))
            Case "month", "mm", "m" : Return d.AddMonths(CInt(n))
            Case "day", "dd", "d", "dayofyear", "dy", "y", "weekday", "dw" : Return d.AddDays(n)
            Case "week", "wk", "ww" : Return d.AddDays(7 * n)
            Case "hour", "hh" : Return d.AddHours(n)
            Case "minute", "mi", "n" : Return d.AddMinutes(n)
            Case "second", "ss", "s" : Return d.AddSeconds(n)
            Case Else : Return d.AddMilliseconds(n)
        End Select
    End Function

    Private Function DateDiff(part As String, a As Date, b As Date) As Long
        Select Case part.ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return b.Year - a.Year
            Case "month", "mm", "m" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
            Case "day", "dd", "d" : Return CLng((b.Date - a.Date).TotalDays)
            ' Hours, minutes and seconds are floored elapsed time, not boundaries crossed. For
            ' example, 10:59 to 11:00 gives 0 hours here but 1 in SQL Server. Days, months and
            ' years do count boundaries, as SQL Server does.
            Case "hour", "hh" : Return CLng(Math.Floor((b - a).TotalHours))
            Case "minute", "mi", "n" : Return CLng(Math.Floor((b - a).TotalMinutes))
            Case "second", "ss", "s" : Return CLng(Math.Floor((b - a).TotalSeconds))
            Case Else : Return CLng((b - a).TotalMilliseconds)
        End Select
    End Function

    Private Function DatePart(part As String, d As Date) As Long
        Select Case part.ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return d.Year
            Case "month", "mm", "m" : Return d.Month
            Case "day", "dd", "d" : Return d.Day
            Case "hour", "hh" : Return d.Hour
            Case "minute", "mi", "n" : Return d.Minute
            Case "second", "ss", "s" : Return d.Second
            Case "weekday", "dw" : Return CInt(d.DayOfWeek) + 1
            Case "dayofyear", "dy", "y" : Return d.DayOfYear
            Case Else : Return d.Millisecond
        End Select
    End Function

    ''' <summary>CONVERT/CAST: to text with the date styles the project uses, to numbers, dates and binary.</summary>
    Function ConvertTo(typeName As String, v As Object, style As Long) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Select Case TypeMap.Kind(typeName)
            Case "nvarchar"
                Dim s = Str(v)
                If TypeOf v Is Byte() Then s = Text.Encoding.Unicode.GetString(CType(v, Byte()))
                Dim d As Date
                If style <> 0 AndAlso TypeOf v Is String AndAlso TypeMap.TryParseDate(CStr(v), d) Then
                    Select Case style
                        Case 112 : s = d.ToString("yyyyMMdd", Inv)
                        Case 111 : s = d.ToString("yyyy/MM/dd", Inv)
                        Case 102 : s = d.ToString("yyyy.MM.dd", Inv)
                        Case 23 : s = d.ToString("yyyy-MM-dd", Inv)
                        Case 108, 8 : s = d.ToString("HH:mm:ss", Inv)
                        Case 120, 20 : s = d.ToString("yyyy-MM-dd HH:mm:ss", Inv)
                        Case 121, 21 : s = d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
                    End Select
                End If
                Dim a = TypeMap.Args(typeName)
                If a.Length > 0 AndAlso a(0) > 0 AndAlso s.Length > a(0) Then s = s.Substring(0, a(0))
                Return s
            ' A string such as '2.5' is parsed as a decimal and CLng rounds it half to even,
            ' giving 2, whereas SQL Server refuses to convert a string with a fraction to int
            ' (error 245).
            Case "int", "bigint" : Return If(TypeOf v Is String, CLng(Decimal.Parse(CStr(v), NumberStyles.Float, Inv)), CLng(Math.Truncate(System.Convert.ToDouble(v, Inv))))
            Case "bit" : Return If(System.Convert.ToDouble(v, Inv) <> 0, 1L, 0L)
            Case "float", "decimal"
                Dim x = If(TypeOf v Is String, Double.Parse(CStr(v), Inv), System.Convert.ToDouble(v, Inv))
                Dim a = TypeMap.Args(typeName)
                Return If(a.Length > 1, Math.Round(x, a(1)), x)
            Case "datetime" : Return TypeMap.FormatDate(AsDate(v))
            Case "varbinary" : Return If(TypeOf v Is Byte(), v, Text.Encoding.Unicode.GetBytes(Str(v)))
            Case Else : Return v
        End Select
    End Function
End Module
