Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema


''' <summary>
''' Maps to the _FS table that CorrectSql redirects to. FS_ID is the key and its value is generated
''' by the database on insert.
''' </summary>
<Table("T_バイナリ_FS")>
Public Class TBinaryFs

    Public Property レコード作成情報 As String

    Public Property レコード更新情報 As String

    Public Property レコード削除情報 As String

    Public Property 更新キー As Guid

    Public Property 更新ユーザー情報 As String

    <DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    <Required>
    <Key>
    Public Property FS_ID As Guid

    Public Property ファイル名 As String

    Public Property キー As String

    Public Property データ As Byte()

End Class
