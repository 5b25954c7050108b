''' <summary>
''' Base of SelectAll / SelectUpdate / SelectAppend / SelectSQL: opens a recordset on a cAdo (the one
''' handed in, else the read or the update connection of fc) and exposes it as Rs.
''' </summary>
Public MustInherit Class __SelectAdoObj

    Public ReadOnly Property Rs As cAdo
    Public ReadOnly Property SQL As String = ""

    ''' <param name="isReadOnly">True: a read-only recordset from a Select; False: an editable one of the table.</param>
    ''' <param name="iテーブル名">Nothing when iSQL検索条件 holds a whole statement.</param>
    ''' <param name="isAppend">Starts a new record for Rs.Update to insert.</param>
    Protected Sub New(isReadOnly As Boolean, iテーブル名 As String, iSQL検索条件 As String, iSQLソート条件 As String,
                      i引継ぎAdoObj As cAdo, iSQLフィールド定義 As String, isAppend As Boolean)
        _Rs = If(i引継ぎAdoObj, If(isReadOnly, fc.AdoObj_Seq, fc.AdoObj_Upd))
        If isReadOnly Then
            If iテーブル名 Is Nothing Then
                _SQL = iSQL検索条件
            Else
                _SQL = "Select " & If(String.IsNullOrEmpty(iSQLフィールド定義), "*", iSQLフィールド定義) & " From [" & iテーブル名 & "]"
                If "" <> iSQL検索条件 Then _SQL &= " Where " & iSQL検索条件
                If "" <> iSQLソート条件 Then _SQL &= " Order By " & iSQLソート条件
            End If
            _Rs.GetRs(_SQL)
        Else
            ' An append needs the table's columns only.
            _Rs.GetRs_Update(iテーブル名, If(isAppend, "1 = 0", iSQL検索条件))
            If isAppend Then _Rs.Append()
        End If
    End Sub
End Class
