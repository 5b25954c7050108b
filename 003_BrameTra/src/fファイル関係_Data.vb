Imports System.IO

''' <summary>
''' File and folder helpers (fc.fファイル関係). Paths are written Windows-style; on other systems
''' "\" becomes the separator and an existing file or folder is found regardless of case.
''' </summary>
Public Structure fファイル関係_Data

    Public Function Isフォルダが存在(path As String) As Boolean
        Return Directory.Exists(ToLocalPath(path))
    End Function

    Public Function フォルダを作成(path As String) As Boolean
        Try
            Directory.CreateDirectory(ToLocalPath(path))
            Return True
        Catch ex As Exception
            PropLog.WriteTextLog("フォルダを作成できません。- " & path & " " & ex.Message)
            Return False
        End Try
    End Function

    Friend Shared Function ToLocalPath(path As String) As String
        If path Is Nothing OrElse IO.Path.DirectorySeparatorChar = "\"c Then Return path
        Dim p As String = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
        Do While p.Contains("//")
            p = p.Replace("//", "/")
        Loop
        If File.Exists(p) OrElse Directory.Exists(p) Then Return p
        Dim dir As String = IO.Path.GetDirectoryName(p)
        If String.IsNullOrEmpty(dir) OrElse Not Directory.Exists(dir) Then Return p
        Dim name As String = IO.Path.GetFileName(p)
        For Each e As String In Directory.GetFileSystemEntries(dir)
            If String.Equals(IO.Path.GetFileName(e), name, StringComparison.OrdinalIgnoreCase) Then Return e
        Next
        Return p
    End Function
End Structure
