Imports System.IO
Imports System.Text

''' <summary>
''' Reads and writes a Windows-style ini file (Shift-JIS): a missing file, section or key gives ""
''' (or 0); section and key names are case-insensitive; writing creates the file. The file is read
''' on every call, as GetPrivateProfileString does.
''' </summary>
Public Class cIniFile
    Private Shared ReadOnly Enc As Encoding = Encoding.GetEncoding(932)
    Private ReadOnly mPath As String

    Public Sub New(path As String)
        mPath = path
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            ' The path is mapped through ToLocalPath on every access, so a file created or renamed
            ' after construction is still found by a case-insensitive match on non-Windows
            ' systems.
            Return fファイル関係_Data.ToLocalPath(mPath)
        End Get
    End Property

    Private Function ReadLines() As List(Of String)
        ' A read that throws is treated like a missing file, giving an empty list of lines.
        Try
            Dim p As String = FilePath
            If File.Exists(p) Then Return File.ReadAllLines(p, Enc).ToList()
        Catch ex As Exception
        End Try
        Return New List(Of String)
    End Function

    Private Shared Function SectionOf(line As String) As String
        Dim t As String = line.Trim()
        ' The name is the text between "[" and the first "]", trimmed, so "[ Main ] x" gives
        ' "Main".
        If t.StartsWith("[") AndAlso t.Contains("]") Then Return t.Substring(1, t.IndexOf("]"c) - 1).Trim()
        Return Nothing
    End Function

    ''' <summary>Index of the key's line within the section, or -1; sectionEnd gets the index after the section's last line (-1 when absent).</summary>
    Private Shared Function Find(lines As List(Of String), section As String, key As String, ByRef sectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        sectionEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim s As String = SectionOf(lines(i))
            If s IsNot Nothing Then
                ' The next header after the wanted section ends the search, so only the first
                ' section with that name is used.
                If inSection Then Return -1
                inSection = String.Equals(s, section, StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
                Continue For
            End If
            If Not inSection Then Continue For
            Dim t As String = lines(i).Trim()
            ' Blank lines do not move sectionEnd. With a header at 0, a key at 1, a blank line at
            ' 2 and the next header at 3, sectionEnd is 2, so an inserted key goes before the
            ' blank line.
            If "" <> t Then sectionEnd = i + 1
            ' Comment lines and lines without "=" are skipped. The key is the trimmed text before
            ' the first "=" and is compared case-insensitively.
            If t.StartsWith(";") OrElse Not t.Contains("=") Then Continue For
            If String.Equals(t.Substring(0, t.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Public Function GetString(section As String, key As String) As String
        Dim lines = ReadLines()
        Dim e As Integer
        Dim i As Integer = Find(lines, section, key, e)
        If i < 0 Then Return ""
        ' The value starts after the first "=", so "a=b=c" gives "b=c".
        Dim v As String = lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
        ' Only one matching outer pair of quotes is removed. A lone quote character is kept.
        If v.Length >= 2 AndAlso ((v.StartsWith("""") AndAlso v.EndsWith("""")) OrElse (v.StartsWith("'") AndAlso v.EndsWith("'"))) Then v = v.Substring(1, v.Length - 2)
        Return v
    End Function

    ''' <summary>The leading integer of the value, 0 when there is none.</summary>
    Public Function GetInt(section As String, key As String) As Integer
        Dim v As String = GetString(section, key)
        Dim n As Integer = 0
        Dim len As Integer = 0
        ' Only a leading "-" followed by digits counts. "-12abc" gives -12, while "abc", "-" or a
        ' number too large for Integer make TryParse fail and leave 0.
        While len < v.Length AndAlso (Char.IsDigit(v(len)) OrElse (len = 0 AndAlso v(0) = "-"c))
            len += 1
        End While
        Integer.TryParse(v.Substring(0, len), n)
        Return n
    End Function

    Public Sub PutString(section As String, key As String, value As String)
        Dim lines = ReadLines()
        Dim e As Integer
        Dim i As Integer = Find(lines, section, key, e)
        ' The new line has no spaces or quotes, and it replaces an existing line in place.
        Dim line As String = key & "=" & value
        If 0 <= i Then
            lines(i) = line
        ElseIf 0 <= e Then
            lines.Insert(e, line)
        Else
            ' If the section is missing, it is appended at the end of the file.
            lines.Add("[" & section & "]")
            lines.Add(line)
        End If
        Dim p As String = FilePath
        Dim dir As String = Path.GetDirectoryName(p)
        ' GetDirectoryName gives "" for a bare file name, and then no folder is created.
        If "" <> dir AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        ' The whole file is rewritten.
        File.WriteAllLines(p, lines, Enc)
    End Sub
End Class
