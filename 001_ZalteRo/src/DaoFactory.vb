Imports System.Data.SqlClient

Friend NotInheritable Class DaoFactory
	Public Shared Function CreateBinaryTableDao(connectionString As String) As BinaryTableDao
		Return New BinaryTableDao(connectionString)
	End Function

	''' <summary>
	''' Connection string to a SQL Server instance: a SQL login when the settings SqlUserId and
	''' SqlPassword hold one, else Windows authentication.
	''' </summary>
	Public Shared Function CreateConnectionString(serverInstanceName As String, Optional databaseName As String = "master") As String
		Dim builder As New SqlConnectionStringBuilder With {
			.DataSource = serverInstanceName,
			.InitialCatalog = databaseName,
			.Pooling = False
		}
		If String.IsNullOrEmpty(My.Settings.SqlUserId) Then
			builder.IntegratedSecurity = True
		Else
			builder.UserID = My.Settings.SqlUserId
			builder.Password = My.Settings.SqlPassword
		End If
		Return builder.ConnectionString
	End Function

	''' <summary>
	''' Opens a connection to the given database of the connection string's server.
	''' </summary>
	Public Shared Function Open(connectionString As String, databaseName As String) As SqlConnection
		Dim builder As New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = databaseName}
		Dim connection As New SqlConnection(builder.ConnectionString)
		connection.Open()
		Return connection
	End Function
End Class
