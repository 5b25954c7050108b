Imports System.Data.SqlClient

''' <summary>
''' Creates connections to one SQL Server instance ("host\instance"). SqlServerProperty's Fill
''' methods and the commands take it under this one name.
''' </summary>
Friend Class ConnectionFactory

    Public Sub New(serverInstance As String, userId As String, password As String)
        Me.ServerInstance = serverInstance
        Me.UserId = userId
        Me.Password = password
    End Sub

    ''' <summary>
    ''' "host\instance", as the data source of the connections.
    ''' </summary>
    Public ReadOnly Property ServerInstance As String

    Public ReadOnly Property UserId As String

    Public ReadOnly Property Password As String

    ''' <summary>
    ''' The part after the backslash (the instance name); the whole name for a default instance.
    ''' </summary>
    Public ReadOnly Property InstanceName As String
        Get
            Return ServerInstance.Split("\"c).Last().Split(","c).First()
        End Get
    End Property

    Public Function Create(databaseName As String) As SqlConnection
        ' A SQL login when a user id is set, else Windows authentication.
        Dim builder As New SqlConnectionStringBuilder With {.DataSource = ServerInstance, .InitialCatalog = databaseName, .Pooling = False}
        If String.IsNullOrEmpty(UserId) Then
            builder.IntegratedSecurity = True
        Else
            builder.UserID = UserId
            builder.Password = Password
        End If
        Return New SqlConnection(builder.ConnectionString)
    End Function

    Public Function CreateForMaster() As SqlConnection
        Return Create("master")
    End Function

End Class
