' Runs either as a console query or as the windowed application. If the first argument carries a
' "query" value, the named items are written to the console, separated by commas, and the form
' never opens. Only "SqlServerVersion" is recognised; any other name adds nothing to the output.
Imports System.IO
Imports System.Linq


Module Program

    ''' <summary>
    ''' アプリケーションのメイン エントリ ポイントです。
    ''' </summary>
    <STAThread()>
    Sub Main(ByVal args As String())
        ' A handled query returns before visual styles are set up or any window is created.
        If (WriteQueryResult(args)) Then
            Return
        End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New FormStart)
    End Sub

    Private Function WriteQueryResult(ByVal args As String()) As Boolean
        If args.Length < 1 Then
            Return False
        End If
        Dim query As String = CommandLineHelper.ParseCommandLineArg(args(0), "query")
        If String.IsNullOrEmpty(query) Then
            Return False
        End If
        Dim resultList As New List(Of String)
        ' For example, "SqlServerVersion,Other,SqlServerVersion" writes the version twice,
        ' separated by a comma, and skips "Other".
        For Each item In query.Split(","c)
            If String.Equals(item, "SqlServerVersion") Then
                resultList.Add(GetSqlServerProductVersion())
            End If
        Next

        Console.Write(String.Join(",", resultList.ToArray))
        Return True
    End Function

    Private Function GetSqlServerProductVersion() As String
        Dim setupDir As String = Library.GetSqlServerSetupDir
        Dim setupFilePath As String = Path.Combine(setupDir, "setup.exe")
        If (Not File.Exists(setupFilePath)) Then
            ' Trimming the trailing backslash first turns "...\SQLEXPR_x64_JPN\" into
            ' "...\SQLEXPR_x64_JPN.exe" rather than a name ending in "\.exe".
            setupFilePath = setupDir.TrimEnd("\"c) & ".exe"
        End If
        If Not File.Exists(setupFilePath) Then
            ' A Nothing result is joined as an empty entry in the console output.
            Return Nothing
        End If
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(setupFilePath)
        If (info Is Nothing) Then
            Return Nothing
        End If

        Return info.ProductVersion
    End Function

End Module
