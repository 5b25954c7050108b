Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Autofac

Partial Public Class TBinaryFsRepository
    Inherits RepositoryBase(Of VeltaTixContext, TBinaryFs)

End Class
