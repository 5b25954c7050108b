''' <summary>Network helpers (fc.nネットワーク関係).</summary>
Public Structure nネットワーク関係_Data
    Public Function コンピュータ名() As String
        ' Returns the local machine name, the same as Environment.MachineName.
        Return My.Computer.Name
    End Function
End Structure
