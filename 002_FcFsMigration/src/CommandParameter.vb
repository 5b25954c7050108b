''' <summary>
''' Carries the inputs the migration commands read: connection, SQL Server state, install drive,
''' setup path, TCP port and a flag.
''' </summary>
Class CommandParameter

    Public Property ConnectionFactory As ConnectionFactory

    Public Property SqlServer As SqlServerProperty

    Public Property NewSqlInstanceDrive As String

    Public Property GardeRioExePath As String

    Public Property SqlTcpPort As Integer

    Public Property KeepOldBinary As Boolean

End Class
