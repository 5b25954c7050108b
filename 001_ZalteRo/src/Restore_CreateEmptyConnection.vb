' Builds a connection string to the master database on the backup parameters' SQL Server, using
' Windows integrated authentication with pooling turned off.
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports BrameTra

Partial Class Restore
	#Region "空の接続を生成します"

	Private sqlConnection As SqlConnection

	Private ReadOnly Property SQLConnectionString As String
		Get
			Dim builder = New SqlConnectionStringBuilder With {
				.DataSource = backupParameter_.SQLServer,
				.InitialCatalog = "master",
				.IntegratedSecurity = True,
				.Pooling = False,
				.MaxPoolSize = 512
			}

			Return builder.ConnectionString
		End Get
	End Property

	#End Region
End Class
