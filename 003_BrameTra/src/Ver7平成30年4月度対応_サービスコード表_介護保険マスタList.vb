' Declares one shared jagged string array on this partial class; it stays Nothing until some code
' assigns it.
Partial Public Class Ver7平成30年4月度対応_サービスコード表
    ''' <summary>
    ''' Each inner array is a separate row, and rows may differ in length.
    ''' </summary>
    Public Shared 介護保険マスタList As String()()





End Class
