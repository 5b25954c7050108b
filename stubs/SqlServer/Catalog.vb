' Stands in for SQL Server: server-level statements (CREATE/DROP/ALTER DATABASE, BACKUP, RESTORE,
' sp_configure) and the catalog views (sys.*, INFORMATION_SCHEMA), all built from the SQLite files.
Imports System.IO
Imports Microsoft.Data.Sqlite

Friend Module Catalog

    ''' <summary>Handles a server-level statement; False to let SQLite run it.</summary>
    Function Run(ex As Executor, st As List(Of Token), params As Dictionary(Of String, Object), w As TokenWriter, done As Integer) As Boolean
        Dim head = st(0).Text.ToUpperInvariant()
        Dim second = If(st.Count > 1, st(1).Text.ToUpperInvariant(), "")
        If second = "DATABASE" AndAlso st.Count > 2 Then
            Dim name = st(2).Text
            Select Case head
                Case "CREATE"
                    If ex.Srv.FindDatabase(name) IsNot Nothing Then Throw New SqlError(1801, String.Format("Database '{0}' already exists. Choose a different database name.", name))
                    Using c As New SqliteConnection("Data Source=" & ex.Srv.FilePath(name) & ";Pooling=False")
                        c.Open()
                    End Using
                Case "DROP"
                    Dim canonical = ex.Srv.FindDatabase(name)
                    If canonical Is Nothing Then Throw New SqlError(3701, String.Format("Cannot drop the database '{0}', because it does not exist or you do not have permission.", name))
                    If String.Equals(canonical, ex.Database, StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3702, String.Format("Cannot drop database ""{0}"" because it is currently in use.", canonical))
                    File.Delete(ex.Srv.FilePath(canonical))
                Case Else
                    Return False
            End Select
            w.Done(done, 1, 0, 0)
            Return True
        End If
        Select Case head
            Case "RECONFIGURE", "CHECKPOINT", "GO", "DBCC"
                w.Done(done, 1, 0, 0)
                Return True
        End Select
        Return False
    End Function

    ''' <summary>Fills the catalog views this statement reads, in attached in-memory schemas "sys" and "INFORMATION_SCHEMA".</summary>
    Sub Fill(ex As Executor, views As HashSet(Of String))
        For Each v In views
            Dim dot = v.IndexOf("."c)
            Dim schema = v.Substring(0, dot), view = v.Substring(dot + 1)
            Using cmd = ex.Conn.CreateCommand()
                cmd.CommandText = "SELECT count(*) FROM pragma_database_list WHERE name = @s"
                cmd.Parameters.AddWithValue("@s", schema)
                If CLng(cmd.ExecuteScalar()) = 0 Then ex.Run("ATTACH DATABASE ':memory:' AS [" & schema & "]")
            End Using
            Select Case v
                Case "sys.databases"
                    Load(ex, "sys.databases", "name nvarchar(128), database_id int, state int, state_desc nvarchar(60), collation_name nvarchar(128), compatibility_level int, recovery_model_desc nvarchar(60)",
                         ex.Srv.Databases().Select(Function(n, i) New Object() {n, i + 1, 0, "ONLINE", "Japanese_CI_AS", 150, "SIMPLE"}))
            End Select
        Next
    End Sub

    ''' <summary>Recreates a catalog table and loads its rows.</summary>
    Sub Load(ex As Executor, table As String, columns As String, rows As IEnumerable(Of Object()))
        Dim parts = table.Split("."c)
        Dim name = "[" & parts(0) & "].[" & parts(1) & "]"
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
        If name Is Nothing Then Return Nothing
        Dim n = name.Replace("[", "").Replace("]", "")
        If n.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then n = n.Substring(4)
        Using cmd = ex.Conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE"
            cmd.Parameters.AddWithValue("@n", n)
            Dim found = TryCast(cmd.ExecuteScalar(), String)
            If found Is Nothing Then Return Nothing
            Return IdOf(found)
        End Using
    End Function

    Function IdOf(name As String) As Long
        Dim h As UInteger = 2166136261UI
        For Each ch In name.ToLowerInvariant()
            h = CUInt((CULng(h Xor AscW(ch)) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return CLng(h And &H7FFFFFFFUI)
    End Function

    Function ServerProperty(ex As Executor, name As String) As Object
        Select Case If(name, "").ToLowerInvariant()
            Case "productversion" : Return Server.Version
            Case "productlevel" : Return "RTM"
            Case "edition" : Return "Express Edition (64-bit)"
            Case "engineedition" : Return 4L
            Case "servername" : Return ex.Srv.Name
            Case "machinename" : Return Environment.MachineName
            Case "instancename" : Return Nothing
            Case "collation" : Return "Japanese_CI_AS"
            Case "instancedefaultdatapath", "instancedefaultlogpath" : Return ex.Srv.DataDir & Path.DirectorySeparatorChar
            Case "isintegratedsecurityonly" : Return 0L
            Case "filestreamconfiguredlevel", "filestreameffectivelevel" : Return 0L
            Case "version" : Return "Microsoft SQL Server 2019 (RTM) - " & Server.Version & " (X64) (SQLite stand-in)"
            Case Else : Return Nothing
        End Select
    End Function
End Module
