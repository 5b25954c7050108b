' Looks up an insurer's code, name and kana by code in a shared string table, returning empty
' strings when no row matches.
Partial Public Module m保険者_初期データ

    ''' <summary>
    ''' Columns are code, name and kana; assign before any lookup, since UBound fails on an
    ''' unassigned array.
    ''' </summary>
    Public 保険者_初期データリスト(,) As String

    Public Function Find保険者_初期データ(ByVal i保険者番号 As String) As 保険者_初期データ
        Dim 保険者_初期データ As 保険者_初期データ
        With 保険者_初期データ
            .保険者コード = ""
            .保険者名称 = ""
            .保険者カナ = ""
        End With

        '原則一件ですが、念のため全件検索
        For i As Integer = 0 To UBound(保険者_初期データリスト)
            ' If several rows match, the last one wins.
            If 保険者_初期データリスト(i, 0) = i保険者番号 Then
                With 保険者_初期データ
                    .保険者コード = 保険者_初期データリスト(i, 0)
                    .保険者名称 = 保険者_初期データリスト(i, 1)
                    .保険者カナ = 保険者_初期データリスト(i, 2)
                End With
            End If
        Next
        Find保険者_初期データ = 保険者_初期データ
    End Function

    Public Structure 保険者_初期データ
        Public 保険者コード As String
        Public 保険者名称 As String
        Public 保険者カナ As String
    End Structure

End Module
