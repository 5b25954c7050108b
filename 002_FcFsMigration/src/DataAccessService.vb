Imports System.Data.SqlClient
Imports System.ServiceProcess

''' <summary>
''' The SQL and SQL Server service work the commands share.
''' </summary>
Friend Class DataAccessService

    ''' <summary>
    ''' Only databases holding this table are returned by the enumeration. GetMaintenanceRow reads
    ''' its first row.
    ''' </summary>
    Private Const MaintenanceTableName As String = "K_管理情報"

    ''' <summary>
    ''' The configured instance, for the calls that name only a database (registered by the start).
    ''' </summary>
    <OptionalDependency>
    Public Property ConnectionFactory As ConnectionFactory

    <Dependency>
    Public Property RegistryService As RegistryService

    ''' <summary>
    ''' Used here only by EnableInstanceFilestreamIfNeededAsync, for the Windows-level FILESTREAM
    ''' setting.
    ''' </summary>
    <Dependency>
    Public Property SystemManagementService As SystemManagementService

    ''' <summary>
    ''' User databases that hold K_管理情報, by name.
    ''' </summary>
    Public Overridable Async Function EnumerateVeltaTixDatabaseNamesAsync(connectionFactory As ConnectionFactory) As Task(Of IEnumerable(Of String))
        Dim names As New List(Of String)
        ' The first pass lists candidate names on master, leaving out the four system databases by
        ' name. Its connection is closed before the second pass opens one per database.
        Using connection = connectionFactory.CreateForMaster()
            Await OpenConnectionAsync(connection).ConfigureAwait(False)
            Using command As New SqlCommand("SELECT name FROM sys.databases WHERE name NOT IN ('master', 'tempdb', 'model', 'msdb') ORDER BY name", connection)
                Using reader = Await ExecuteReaderAsync(command).ConfigureAwait(False)
                    While reader.Read()
                        names.Add(reader.GetString(0))
                    End While
                End Using
            End Using
        End Using

        Dim veltaTixNames As New List(Of String)
        ' The databases are opened one at a time. If one cannot be opened, OpenAsync throws and
        ' the enumeration ends without a result.
        For Each name In names
            Using connection = connectionFactory.Create(name)
                Await OpenConnectionAsync(connection).ConfigureAwait(False)
                Using command As New SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @name", connection)
                    command.Parameters.AddWithValue("@name", MaintenanceTableName)
                    ' The table can be in any schema. The database is kept when COUNT(*) is above
                    ' zero.
                    If CInt(Await command.ExecuteScalarAsync().ConfigureAwait(False)) > 0 Then veltaTixNames.Add(name)
                End Using
            End Using
        Next
        Return veltaTixNames
    End Function

    ''' <summary>
    ''' True unless the Kyotaku or Sisetsu version in K_管理情報 is 7 or later.
    ''' </summary>
    Public Overridable Function FcVersionIsUnder7(databaseName As String) As Boolean
        ' This reads the ConnectionFactory property, not a parameter, so the property must be set
        ' first. If it is Nothing, GetMaintenanceRow fails when it calls Create.
        Dim row = GetMaintenanceRow(ConnectionFactory, databaseName)
        ' An empty K_管理情報 counts as under 7.
        If row Is Nothing Then Return True
        For Each columnName In {"居宅版_最新バージョン番号", "施設系_最新バージョン番号"}
            Dim version As Version = Nothing
            ' A missing column, a NULL (its ToString is empty) or text that does not parse is
            ' skipped. Version.TryParse needs at least two parts. So "7" fails to parse and counts
            ' as under 7, "7.0" returns False, and "6.5.2" has Major 6, so the next column is
            ' checked.
            If row.Table.Columns.Contains(columnName) AndAlso Version.TryParse(row(columnName).ToString(), version) AndAlso version.Major >= 7 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The first row of K_管理情報, or Nothing when the table is empty.
    ''' </summary>
    Public Overridable Function GetMaintenanceRow(connectionFactory As ConnectionFactory, databaseName As String) As DataRow
        Dim table As New DataTable(MaintenanceTableName)
        Using connection = connectionFactory.Create(databaseName)
            ' Fill opens and closes the closed connection itself, which is why there is no
            ' OpenConnectionAsync here.
            Using adapter As New SqlDataAdapter("SELECT TOP 1 * FROM [K_管理情報]", connection)
                adapter.Fill(table)
            End Using
        End Using
        ' The result is Nothing when the table has no rows.
        Return table.Rows.Cast(Of DataRow)().FirstOrDefault()
    End Function

    Public Overridable Async Function GetCurrentDateTimeAsync(connectionFactory As ConnectionFactory) As Task(Of Date)
        Using connection = connectionFactory.CreateForMaster()
            Await OpenConnectionAsync(connection).ConfigureAwait(False)
            ' GETDATE() returns the server's clock, not the local machine's.
            Using command As New SqlCommand("SELECT GETDATE()", connection)
                Return CDate(Await command.ExecuteScalarAsync().ConfigureAwait(False))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' This overload opens a connection to the named database and runs the SQL with no transaction
    ''' and no parameters. It returns the rows-affected count.
    ''' </summary>
    Public Overridable Async Function ExecuteNonQueryAsync(connectionFactory As ConnectionFactory, databaseName As String, sql As String) As Task(Of Integer)
        Using connection = connectionFactory.Create(databaseName)
            Await OpenConnectionAsync(connection).ConfigureAwait(False)
            Return Await ExecuteNonQueryAsync(connection, Nothing, sql).ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>
    ''' Because of ParamArray, callers may pass no parameters. The command keeps SqlCommand's
    ''' default timeout, unlike BinaryTableDao, which sets 0.
    ''' </summary>
    Public Overridable Async Function ExecuteNonQueryAsync(connection As SqlConnection, transaction As SqlTransaction, sql As String, ParamArray parameters As SqlParameter()) As Task(Of Integer)
        Using command As New SqlCommand(sql, connection, transaction)
            command.Parameters.AddRange(parameters)
            Return Await command.ExecuteNonQueryAsync().ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>
    ''' Turns FILESTREAM on for the instance (Windows level through WMI, access level through
    ''' sp_configure) and restarts it, unless its effective level already allows T-SQL and file
    ''' access.
    ''' </summary>
    Public Overridable Async Function EnableInstanceFilestreamIfNeededAsync(connectionFactory As ConnectionFactory, sqlServer As SqlServerProperty) As Task
        Using connection = connectionFactory.CreateForMaster()
            Await OpenConnectionAsync(connection).ConfigureAwait(False)
            Using command As New SqlCommand("SELECT SERVERPROPERTY('FilestreamEffectiveLevel')", connection)
                Dim level = Await command.ExecuteScalarAsync().ConfigureAwait(False)
                ' A NULL or missing level does not return here, so enabling goes ahead. Only a
                ' level of 2 or more skips it.
                If Not IsDBNull(level) AndAlso level IsNot Nothing AndAlso CInt(level) >= 2 Then Return
            End Using
        End Using

        ' The Windows-level setting comes first. It is given the product's major version and the
        ' instance name.
        SystemManagementService.EnableInstanceFilestream(sqlServer.CurrentProductVersion.Major, connectionFactory.InstanceName)
        ' Both statements run on master in one batch, separated by a line break.
        Await ExecuteNonQueryAsync(connectionFactory, "master", "EXEC sp_configure 'filestream access level', 2" & vbCrLf & "RECONFIGURE").ConfigureAwait(False)
        ' The instance is restarted after both settings are made. RestartSqlServer throws if the
        ' service does not stop or start in time.
        RestartSqlServer(connectionFactory.InstanceName)
    End Function

    ''' <summary>
    ''' Adds a FILESTREAM filegroup with one container under the data folder to a database that has
    ''' none.
    ''' </summary>
    Public Overridable Async Function EnableDatabaseFilestreamIfNeededAsync(connectionFactory As ConnectionFactory, dataDirectory As String, databaseName As String) As Task
        Using connection = connectionFactory.Create(databaseName)
            Await OpenConnectionAsync(connection).ConfigureAwait(False)
            ' A count above zero means the database already has a FILESTREAM file, so nothing is
            ' added.
            Using command As New SqlCommand("SELECT COUNT(*) FROM sys.database_files WHERE type = 2", connection)
                If CInt(Await command.ExecuteScalarAsync().ConfigureAwait(False)) > 0 Then Return
            End Using
        End Using

        ' Names and paths of DDL cannot be parameters: they are quoted here.
        Dim database = "[" & databaseName.Replace("]", "]]") & "]"
        ' For example, data folder D:\Data and database Sample give D:\Data\Sample_FS. Single
        ' quotes are doubled because the path goes inside an N'' literal.
        Dim container = System.IO.Path.Combine(dataDirectory, databaseName & "_FS").Replace("'", "''")
        ' The filegroup is added first because the ADD FILE that follows names it. Both statements
        ' run from master.
        Await ExecuteNonQueryAsync(connectionFactory, "master", $"ALTER DATABASE {database} ADD FILEGROUP [FILESTREAM] CONTAINS FILESTREAM").ConfigureAwait(False)
        ' The logical file name is the database name plus _FS, with single quotes doubled.
        Await ExecuteNonQueryAsync(connectionFactory, "master", $"ALTER DATABASE {database} ADD FILE (NAME = N'{databaseName.Replace("'", "''")}_FS', FILENAME = N'{container}') TO FILEGROUP [FILESTREAM]").ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Starts the instance's service when it is stopped; False when it is missing or does not
    ''' start.
    ''' </summary>
    Public Overridable Function StartSqlServerServiceIfNot(instanceName As String) As Boolean
        Try
            ' If the service does not exist, reading Status throws InvalidOperationException,
            ' which the Catch turns into False.
            Using controller As New ServiceController(GetServiceName(instanceName))
                If controller.Status = ServiceControllerStatus.Running Then Return True
                ' Start only sends the request. WaitForStatus then polls until the service reports
                ' Running.
                controller.Start()
            End Using
            Return WaitForStatus(instanceName, ServiceControllerStatus.Running)
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function

    Public Overridable Sub RestartSqlServer(instanceName As String)
        Using controller As New ServiceController(GetServiceName(instanceName))
            ' Stop is sent only when the service is not already stopped. Unlike the start path,
            ' errors here are not caught.
            If controller.Status <> ServiceControllerStatus.Stopped Then controller.Stop()
        End Using
        If Not WaitForStatus(instanceName, ServiceControllerStatus.Stopped) Then Throw New Exception($"SQL Server（{instanceName}）を停止できませんでした。")
        ' The service is now Stopped, so StartSqlServerServiceIfNot sends Start and waits for it.
        If Not StartSqlServerServiceIfNot(instanceName) Then Throw New Exception($"SQL Server（{instanceName}）を開始できませんでした。")
    End Sub

    Public Overridable Function OpenConnectionAsync(connection As SqlConnection) As Task
        ' Every connection this class opens goes through this method, except the one Fill opens in
        ' GetMaintenanceRow. Overriding it changes them all.
        Return connection.OpenAsync()
    End Function

    Public Overridable Function ExecuteReaderAsync(command As SqlCommand) As Task(Of SqlDataReader)
        Return command.ExecuteReaderAsync()
    End Function

    Private Shared Function GetServiceName(instanceName As String) As String
        ' Default instance MSSQLSERVER (any letter case) keeps its name as given. For example,
        ' SQLEXPRESS becomes MSSQL$SQLEXPRESS.
        Return If(String.Equals(instanceName, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase), instanceName, "MSSQL$" & instanceName)
    End Function

    ''' <summary>
    ''' Polls the service for up to a minute.
    ''' </summary>
    Private Shared Function WaitForStatus(instanceName As String, status As ServiceControllerStatus) As Boolean
        ' 120 checks 500 ms apart wait at most 60 seconds. A new controller on each pass reads the
        ' current status, not a cached one.
        For i = 1 To 120
            Using controller As New ServiceController(GetServiceName(instanceName))
                If controller.Status = status Then Return True
            End Using
            Threading.Thread.Sleep(500)
        Next
        Return False
    End Function

End Class
