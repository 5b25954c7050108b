' Stand-in for one member of VB's run-time under Mono: Microsoft.VisualBasic.Strings.StrConv with
' VbStrConv.Wide Or VbStrConv.Hiragana. Mono's StrConv makes half-width katakana only full-width
' katakana there ("ｶｷ" gives "カキ", not "かき"), so this does the two conversions in turn through
' the real StrConv; any other conversion passes straight through. BrameTra.vbproj compiles this
' file into BrameTra, where its unqualified StrConv calls bind to it ahead of the Imports.
Friend Module VisualBasicStandIn
    Friend Function StrConv(str As String, conversion As VbStrConv, Optional localeID As Integer = 0) As String
        If (conversion And VbStrConv.Wide) <> 0 AndAlso (conversion And VbStrConv.Hiragana) <> 0 Then
            Return Microsoft.VisualBasic.Strings.StrConv(Microsoft.VisualBasic.Strings.StrConv(str, VbStrConv.Wide, localeID), conversion And Not VbStrConv.Wide, localeID)
        End If
        Return Microsoft.VisualBasic.Strings.StrConv(str, conversion, localeID)
    End Function
End Module
