Imports System.Data.SqlClient

''' <summary>
''' Helpers for values read through cAdo and for the SQL text built around it.
''' </summary>
Public Module mAdo

    ''' <summary>True for the null date (#1/1/0001#, what a NULL column gives).</summary>
    Public Function isNullDate(d As Date) As Boolean
        Return d = xConst.NULL_DATE
    End Function

    ''' <summary>True for Nothing, blank text, text that is no date, and the null date.</summary>
    Public Function isNullDate(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) OrElse Not DateJp.IsDate(s) Then Return True
        Return isNullDate(DateJp.CDate(s))
    End Function

    ''' <summary>Converts text to a Date; text that is no date gives the null date.</summary>
    Public Function ToDate(s As String) As Date
        If String.IsNullOrWhiteSpace(s) OrElse Not DateJp.IsDate(s) Then Return xConst.NULL_DATE
        Return DateJp.CDate(s)
    End Function

    ''' <summary>
    ''' Builds a WHERE clause from cond. isEnd True closes it ("" when cond is empty); False leaves
    ''' it open for a condition that follows ("Where" or "Where cond And").
    ''' </summary>
    Public Function AdoMakeSqlWhere(cond As String, isEnd As Boolean) As String
        If String.IsNullOrWhiteSpace(cond) Then
            Return If(isEnd, "", "Where")
        End If
        Return If(isEnd, "Where " & cond, "Where " & cond & " And")
    End Function

    Public Function Null2Int(v As Object) As Integer
        If v Is Nothing OrElse IsDBNull(v) OrElse "" = Trim(CStr(v)) OrElse Not IsNumeric(v) Then Return 0
        Return CInt(v)
    End Function

    ''' <summary>Day of the month (so that Day(d) binds here, not to System.Windows.Forms.Day).</summary>
    Public Function Day(d As Date) As Integer
        Return Microsoft.VisualBasic.DateAndTime.Day(d)
    End Function

    ''' <summary>True when the connected database has a FILESTREAM file.</summary>
    Public Function DatabaseSupportsFilestream() As Boolean
        Try
            With fc.AdoObj_Upd
                .GetRs("Select Count(*) As [件数] From sys.database_files Where [type] = 2")
                Return Not .EOF AndAlso 0 < .GetInt("件数")
            End With
        Catch ex As Exception
            PropLog.WriteTextLog(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Marks K_管理情報 as migrated to FILESTREAM ("済," and the time, as the maintenance batches do).</summary>
    Public Sub SetFilestreamMigrationFlag()
        fc.AdoObj_Upd.ExecCmd("update [K_管理情報] Set [データ更新情報_バイナリ_FS移行] = @v", False, False, True,
                              {New SqlParameter("@v", "済," & fc.d日付関係.西暦YMDHMS(fc.d日付関係.当日(False)))})
    End Sub
End Module
