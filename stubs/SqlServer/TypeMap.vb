' Stands in for SQL Server: maps SQLite's declared column types and stored values to SQL Server's types.
Imports System.Globalization
Imports System.Text

Friend Module TypeMap
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy/MM/dd HH:mm:ss.FFFFFFF", "yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd HH:mm", "yyyy/MM/dd", "yyyy/M/d H:mm:ss", "yyyy/M/d",
        "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss"}

    Private ReadOnly OwnDate As New Text.RegularExpressions.Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$")

    Function FormatDate(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    Function ParseDate(s As String) As Date
        Return Date.ParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces)
    End Function

    Function TryParseDate(s As String, ByRef d As Date) As Boolean
        Return Date.TryParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

    ''' <summary>The stand-in's type kind for a declared type such as "nvarchar(50)" or "decimal(18,2)".</summary>
    Function Kind(decl As String) As String
        Dim name = BaseName(decl)
        Select Case name
            Case "bigint" : Return "bigint"
            Case "int", "integer" : Return "int"
            Case "smallint", "tinyint" : Return name
            Case "real" : Return "real"
            Case "bit", "boolean" : Return "bit"
            Case "float", "double" : Return "float"
            ' date, datetime2, smalldatetime and datetimeoffset all fall into the one datetime
            ' kind here, so their separate ranges, precision and time-zone offset are lost, unlike
            ' SQL Server, where each is its own type.
            Case "datetime", "datetime2", "smalldatetime", "date", "datetimeoffset" : Return "datetime"
            Case "decimal", "numeric", "money", "smallmoney" : Return "decimal"
            Case "uniqueidentifier" : Return "guid"
            Case "varbinary", "binary", "image", "blob", "rowversion", "timestamp" : Return "varbinary"
            ' Any name not listed, "time" among them, becomes nvarchar here, whereas SQL Server
            ' gives time its own type.
            Case Else : Return "nvarchar"
        End Select
    End Function

    Private ReadOnly TypeNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "int", "bigint", "smallint", "tinyint", "bit", "float", "real", "datetime", "datetime2", "smalldatetime", "date", "time",
        "decimal", "numeric", "money", "smallmoney", "uniqueidentifier", "varbinary", "binary", "image", "nvarchar", "varchar",
        "nchar", "char", "ntext", "text", "xml", "sysname", "timestamp", "rowversion"}

    Function IsTypeName(name As String) As Boolean
        Return TypeNames.Contains(name)
    End Function

    Function BaseName(decl As String) As String
        Dim s = If(decl, "").Trim().ToLowerInvariant()
        Dim cut = s.IndexOfAny(New Char() {"("c, " "c})
        Return If(cut < 0, s, s.Substring(0, cut))
    End Function

    ''' <summary>Numbers inside the parentheses of a declared type.</summary>
    Function Args(decl As String) As Integer()
        Dim open = If(decl, "").IndexOf("("c)
        If open < 0 Then Return New Integer() {}
        Dim close = decl.IndexOf(")"c, open)
        Return decl.Substring(open + 1, If(close < 0, decl.Length, close) - open - 1).Split(","c).
            Select(Function(p) If(p.Trim().Equals("max", StringComparison.OrdinalIgnoreCase), -1, CInt(Math.Min(Long.Parse(p.Trim()), Integer.MaxValue)))).ToArray()
    End Function

    ''' <summary>Chooses the column's TDS type from its declared type (or from its values) and converts the values.</summary>
    Sub Apply(c As Column, decl As String, rows As List(Of Object()), i As Integer)
        If decl Is Nothing OrElse decl = "" Then
            c.Kind = Infer(rows, i)
            c.MaxLength = If(c.Kind = "varbinary" OrElse rows.Any(Function(r) TypeOf r(i) Is String AndAlso CStr(r(i)).Length > 4000), -1, 8000)
        Else
            c.Kind = Kind(decl)
            Dim a = Args(decl)
            Dim name = BaseName(decl)
            Select Case c.Kind
                Case "decimal"
                    If name.EndsWith("money") Then
                        c.Precision = 19 : c.Scale = 4
                    Else
                        c.Precision = CByte(If(a.Length > 0, Math.Min(38, a(0)), 18)) : c.Scale = CByte(If(a.Length > 1, a(1), 0))
                    End If
                Case "nvarchar"
                    ' An nvarchar, nchar, varchar or char declared with no length is taken as 4000
                    ' characters here, unlike SQL Server, where such a column declaration means a
                    ' length of 1.
                    Dim n = If(a.Length > 0, a(0), If(name.Contains("text") OrElse name = "xml", -1, 4000))
                    c.MaxLength = If(n < 0 OrElse n > 4000, -1, n * 2)
                Case "varbinary"
                    ' A varbinary or binary with no length gets 8 bytes here, unlike SQL Server,
                    ' where a length of 1 is assumed; 8 matches SQL Server only for rowversion and
                    ' timestamp.
                    Dim n = If(a.Length > 0, a(0), If(name = "image" OrElse name = "blob", -1, 8))
                    c.MaxLength = If(n < 0 OrElse n > 8000, -1, n)
            End Select
            If c.Kind = "int" AndAlso rows.Any(Function(r) TypeOf r(i) Is Long AndAlso (CLng(r(i)) > Integer.MaxValue OrElse CLng(r(i)) < Integer.MinValue)) Then c.Kind = "bigint"
        End If
        Try
            For Each r In rows
                r(i) = Convert(c, r(i))
            Next
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            c.Kind = "nvarchar" : c.MaxLength = -1
            For Each r In rows
                r(i) = Convert(c, r(i))
            Next
        End Try
    End Sub

    Private Function Infer(rows As List(Of Object()), i As Integer) As String
        Dim kinds = rows.Select(Function(r) r(i)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).Distinct().ToList()
        If kinds.Count = 0 Then Return "int"
        If kinds.Count = 1 Then
            If kinds(0) Is GetType(Long) Then
                Return If(rows.All(Function(r) IsDBNull(r(i)) OrElse (CLng(r(i)) <= Integer.MaxValue AndAlso CLng(r(i)) >= Integer.MinValue)), "int", "bigint")
            End If
            If kinds(0) Is GetType(Double) Then Return "float"
            If kinds(0) Is GetType(Byte()) Then Return "varbinary"
        End If
        If kinds.All(Function(k) k Is GetType(Long) OrElse k Is GetType(Double)) Then Return "float"
        ' GETDATE(), DATEADD() and the like give the stand-in's own date text
        If rows.All(Function(r) IsDBNull(r(i)) OrElse (TypeOf r(i) Is String AndAlso OwnDate.IsMatch(CStr(r(i))))) Then Return "datetime"
        Return "nvarchar"
    End Function

    Function Convert(c As Column, v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Select Case c.Kind
            Case "int" : Return If(TypeOf v Is String, Integer.Parse(CStr(v), Inv), CInt(v))
            Case "bigint" : Return If(TypeOf v Is String, Long.Parse(CStr(v), Inv), CLng(v))
            Case "smallint" : Return If(TypeOf v Is String, Short.Parse(CStr(v), Inv), CShort(v))
            Case "tinyint" : Return If(TypeOf v Is String, Byte.Parse(CStr(v), Inv), CByte(v))
            Case "real" : Return If(TypeOf v Is String, Single.Parse(CStr(v), Inv), CSng(v))
            Case "float" : Return If(TypeOf v Is String, Double.Parse(CStr(v), Inv), CDbl(v))
            Case "decimal" : Return If(TypeOf v Is String, Decimal.Parse(CStr(v), NumberStyles.Float, Inv), CDec(v))
            Case "bit"
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim()
                    If s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                    If s = "0" OrElse s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
                    Throw New FormatException()
                End If
                Return CDbl(v) <> 0
            Case "datetime"
                If TypeOf v Is Date Then Return v
                If TypeOf v Is String Then Return ParseDate(CStr(v))
                If TypeOf v Is Byte() Then Throw New InvalidCastException()
                Return New Date(1900, 1, 1).AddDays(CDbl(v))
            Case "guid"
                If TypeOf v Is Byte() Then Return New Guid(CType(v, Byte()))
                Return Guid.Parse(CStr(v))
            Case "varbinary"
                If TypeOf v Is Byte() Then Return v
                If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
                Throw New InvalidCastException()
            Case Else
                If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
                Return System.Convert.ToString(v, Inv)
        End Select
    End Function
End Module
