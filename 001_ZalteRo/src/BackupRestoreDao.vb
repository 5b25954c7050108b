Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' SQL of Backup: the database's size and files, BACKUP DATABASE, storing a file in a table.
''' </summary>
Friend Class BackupRestoreDao
	Private ReadOnly connectionString_ As String

	''' <param name="connectionString">Connection string whose Initial Catalog is the backed up database.</param>
	Public Sub New(connectionString As String)
		connectionString_ = connectionString
	End Sub

	''' <summary>
	''' Space the database's files take, in KB (size is counted in 8 KB pages).
	''' </summary>
	Public Async Function GetReservedSpaceKilobytesAsync(databaseName As String) As Task(Of Decimal)
		Using connection = DaoFactory.Open(connectionString_, databaseName),
			command As New SqlCommand("SELECT SUM(CAST([size] AS bigint)) * 8 FROM sys.database_files", connection)
			Dim value = Await command.ExecuteScalarAsync().ConfigureAwait(False)
			Return If(IsDBNull(value), 0D, CDec(value))
		End Using
	End Function

	Public Async Function BackupDatabaseAsync(databaseName As String, backupFilePath As String) As Task
		Using connection = DaoFactory.Open(connectionString_, databaseName),
			command As New SqlCommand(String.Format("BACKUP DATABASE [{0}] TO DISK = @path WITH INIT", databaseName.Replace("]", "]]")), connection)
			command.CommandTimeout = 0
			command.Parameters.AddWithValue("@path", backupFilePath)
			Await command.ExecuteNonQueryAsync().ConfigureAwait(False)
		End Using
	End Function

	Public Async Function GetDataFilePathsAsync(databaseName As String) As Task(Of String())
		Dim paths As New List(Of String)
		Using connection = DaoFactory.Open(connectionString_, databaseName),
			command As New SqlCommand("SELECT [physical_name] FROM sys.database_files", connection),
			reader = Await command.ExecuteReaderAsync().ConfigureAwait(False)
			While Await reader.ReadAsync().ConfigureAwait(False)
				paths.Add(reader.GetString(0))
			End While
		End Using
		Return paths.ToArray()
	End Function

	''' <summary>
	''' Adds a row ([ファイル名], [データ]) holding the file to the table of the backed up database.
	''' </summary>
	Public Async Function SaveFileToTableAsync(filePath As String, tableName As String) As Task
		Dim data = File.ReadAllBytes(filePath)
		Using connection = DaoFactory.Open(connectionString_, New SqlConnectionStringBuilder(connectionString_).InitialCatalog),
			command As New SqlCommand(String.Format("INSERT INTO [{0}] ([ファイル名], [データ]) VALUES (@fileName, @data)", tableName.Replace("]", "]]")), connection)
			command.Parameters.AddWithValue("@fileName", Path.GetFileName(filePath))
			command.Parameters.Add("@data", SqlDbType.VarBinary, -1).Value = data
			Await command.ExecuteNonQueryAsync().ConfigureAwait(False)
		End Using
	End Function
End Class
