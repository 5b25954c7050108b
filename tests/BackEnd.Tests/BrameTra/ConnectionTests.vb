Imports BrameTra
Imports Xunit

Namespace BrameTraTests
<Collection("BrameTra")>
Public Class ConnectionTests
    Private ReadOnly fx As BrameTraFixture

    Public Sub New(fx As BrameTraFixture)
        Me.fx = fx
    End Sub

    ''' <summary>Job 1: the first start writes the K_管理情報 row; the getters reuse one logged-in connection each.</summary>
    <Fact>
    Public Sub FirstRunWritesManagementRowAndConnectionsAreCached()
        Assert.True(PropRes.IsSQL_Server_ログイン成功)
        Dim ds = "", db = ""
        fc.get_DsDb(ds, db)
        Assert.Equal("localhost\" & fx.Instances(0), ds)
        Assert.Equal("VELTATIX", PropRes.SQL_DbName)
        Assert.Same(fc.AdoObj_Upd, fc.AdoObj_Upd)
        With fc.AdoObj_Seq
            .GetRs("Select [登録番号], [初期インストール日時], [更新キー] From [K_管理情報]")
            Assert.False(.EOF)
            Assert.Equal(0, .GetInt("登録番号"))
            Assert.Equal(Date.Today, .GetDate("初期インストール日時").Date)
            Assert.NotEqual("", .GetString("更新キー"))
        End With
        ' A second renewal finds the row and appends none.
        fc._AdoObj_ReNew()
        fc.AdoObj_Seq.GetRs("Select Count(*) As [n] From [K_管理情報]")
        Assert.Equal(1, fc.AdoObj_Seq.GetInt("n"))
    End Sub
End Class
End Namespace
