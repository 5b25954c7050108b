''' <summary>
''' Connection data of the running session: the server, instance and database taken from
''' VeltaTix.Ini by fc.get_DsDb, and whether a login to SQL Server has succeeded (set by cAdo.OpenAdo).
''' </summary>
Public Module PropRes
    Public SQL_ServerName As String = ""
    Public SQL_Instance As String = ""
    Public SQL_DbName As String = ""
    Public IsSQL_Server_ログイン成功 As Boolean = False
End Module
