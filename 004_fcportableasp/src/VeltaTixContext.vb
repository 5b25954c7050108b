Imports System.Data.Entity ' Entity Framework
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports System.ComponentModel.DataAnnotations.Schema


Public Class VeltaTixContext
    Inherits DbContext

    Shared Sub New()
        Database.SetInitializer(Of VeltaTixContext)(Nothing)
    End Sub
    
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ' AppScope　スコープで規定されるエンティティ（データテーブル）
    ' Add a DbSet for each entity type that you want to include in your model.
    Public Overridable Property TBinaryFs As DbSet(Of TBinaryFs)

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
    End Sub

End Class
