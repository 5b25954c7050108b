Partial Public Class TBinaryFsRepository

    ''' <summary>
    ''' VeltaTixContext の上に作る（同時実行制御なし）
    ''' </summary>
    Public Sub New(ByVal context As VeltaTixContext)
        ' The factory hands back this same context instance on every call.
        MyBase.New(Function() context, Nothing)
    End Sub

End Class
