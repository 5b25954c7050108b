' Adds four more migration markers to PropDB, each reading one column of K_管理情報 from the first row
' and writing it to every row with an unfiltered UPDATE. It also adds an existence check for staff
' codes against M_登録情報_職員.
Partial Public Module PropDB

    'FC媒体事業向け
    Private Patch_平成26年度4月報酬改定_介護保険分_請求再計算_fldName As String = "データ更新情報_平成26年度4月報酬改定_介護保険分_請求再計算_更新日"

    Public Property Patch_平成26年度4月報酬改定_介護保険分_請求再計算() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_平成26年度4月報酬改定_介護保険分_請求再計算_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_平成26年度4月報酬改定_介護保険分_請求再計算_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            ' Value is embedded with single quotes doubled, so a'b is sent as 'a''b'; the column
            ' name is inserted as is.
            Dim sql As String = "update [K_管理情報] Set [" & Patch_平成26年度4月報酬改定_介護保険分_請求再計算_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    ''' <summary>
    ''' Column names in this part drop the 更新日 suffix used by most markers in the main module; the
    ''' properties use them verbatim.
    ''' </summary>
    Private Patch_記録設定_選択項目_fldName As String = "データ更新情報_選択項目_データ移行"

    Public Property Patch_記録設定_選択項目() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_記録設定_選択項目_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_記録設定_選択項目_fldName)
        End Get

        Set(ByVal Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & Patch_記録設定_選択項目_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    Private Patch_計画書2_キー附番_fldName As String = "データ更新情報_計画書2_キー附番"

    Public Property Patch_計画書2_キー附番() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_計画書2_キー附番_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_計画書2_キー附番_fldName)
        End Get
        Set(Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & Patch_計画書2_キー附番_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property

    Private Patch_食事_水分摂取_初期値登録_fldName As String = "データ更新情報_食事_水分摂取_初期値登録"

    Public Property Patch_食事_水分摂取_初期値登録() As String
        Get
            Dim adoObj As cAdo = fc.AdoObj_Seq

            Dim sql As String = "Select [" & Patch_食事_水分摂取_初期値登録_fldName & "] From [K_管理情報]"

            adoObj.GetRs(sql)

            Return adoObj.GetString(Patch_食事_水分摂取_初期値登録_fldName)
        End Get
        Set(Value As String)
            Dim adoObj As cAdo = fc.AdoObj_Upd

            Dim sql As String = "update [K_管理情報] Set [" & Patch_食事_水分摂取_初期値登録_fldName & "] = '" & Replace(Value, "'", "''") & "'"

            adoObj.ExecCmd(sql, False)
        End Set
    End Property


    ''' <summary>
    ''' Returns False for a null or empty code without querying. Otherwise it looks the code up with
    ''' single quotes doubled, and returns True only when a row comes back whose code matches the
    ''' input regardless of case.
    ''' </summary>
    Public Function IsExists_職員コード(input職員コード As String) As Boolean
        If String.IsNullOrEmpty(input職員コード) Then Return False

        Dim adoObj As cAdo = fc.AdoObj_Seq
        adoObj.GetRs("Select [職員コード] From [M_登録情報_職員] Where [職員コード] = '" & Replace(input職員コード, "'", "''") & "'")

        If adoObj.EOF Then Return False
        Dim ds職員コード As String = adoObj.GetString("[職員コード]")

        ' ToUpper makes the comparison case-insensitive, so input "ab01" against a stored "AB01"
        ' returns True once the query has found that row.
        If ds職員コード.ToUpper = input職員コード.ToUpper Then
            Return True
        End If

        Return False
    End Function
End Module
