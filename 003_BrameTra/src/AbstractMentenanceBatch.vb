' Runs a one-time maintenance batch guarded by a completion mark in the K_管理情報 table. doMentenance
' reads the field named by the subclass and skips the work when the mark is present. Otherwise it
' calls the subclass's execute and then stamps the field with "済," and the current timestamp.
' SetProgressBarProp lets execute report progress to an optional label and bar.
Imports System.Windows.Forms
Imports BrameTra.mLock

Public MustInherit Class AbstractMentenanceBatch
    Protected MustOverride Sub execute(Optional ByVal lblMsg As Label = Nothing,
                             Optional ByVal pbar As ProgressBar = Nothing)
    ''' <summary>
    ''' 各メンテナンスバッチで処理する対象レコードを示す場合に使用する。
    ''' </summary>
    Protected MustOverride ReadOnly Property 管理情報_対象フィールド名 As String

    Public Sub doMentenance(ByVal lblMsg As Label, ByVal pbar As ProgressBar)
        With fc.AdoObj_Upd
            ' Only the first character is tested, so the timestamp after the comma is ignored and
            ' any value starting with "済" counts as done.
            If is当該メンテナンス完了() Then
                Exit Sub
            End If
            execute(lblMsg, pbar)
            ' The mark is written only when execute returns normally, so a batch that throws runs
            ' again on the next call.
            setメンテナンス終了日() ''（このフィールドは当該メンテなんすバッチの実行が必要な判断用（前回の実行からa日しか経ってないorカウント数が次条件に満たない場合等））
        End With
    End Sub
    Protected Sub setメンテナンス終了日()
        With fc.AdoObj_Upd
            ' The update has no WHERE clause, so every row of K_管理情報 receives the mark.
            Dim sql = String.Format("update [{0}] Set [{1}] = '{2}'",
                                    "K_管理情報", 管理情報_対象フィールド名, "済," & fc.d日付関係.西暦YMDHMS(fc.d日付関係.当日(False)))
            .ExecCmd(sql, False)
        End With
    End Sub
    Protected Function is当該メンテナンス完了() As Boolean
        With fc.AdoObj_Seq
            Dim sql = String.Format("Select [{0}] From [{1}]", 管理情報_対象フィールド名, "K_管理情報")
            .GetRs(sql)
            Dim retStr As String = .GetString(管理情報_対象フィールド名)
            Return (Mid(retStr, 1, 1) = "済")
        End With
    End Function
    Protected Sub SetProgressBarProp(ByVal lblMsg As Label, ByVal pbar As ProgressBar, ByVal count As Integer, ByVal maximum As Integer, ByVal title As String)
        If pbar IsNot Nothing Then
            With pbar
                .Minimum = 0
                .Maximum = maximum
                ' Widens the bar so Value stays in range: count 12 with maximum 10 gives Maximum
                ' 13, while the label still shows "(12/10)".
                If count > .Maximum Then .Maximum = count + 1
                .Value = count
                .Refresh()
            End With
        End If
        If lblMsg IsNot Nothing Then
            With lblMsg
                .Text = title & "...(" & count & "/" & maximum & ")"
                .Refresh()
                _DoEvents()
            End With
        End If
    End Sub
End Class
