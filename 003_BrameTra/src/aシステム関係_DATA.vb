''' <summary>
''' Collects application-wide helpers for machine information, version strings, launching programs,
''' user messages and shutdown. Messages are routed by the shared _アウトプット_出力形式 setting, which starts
''' as a message box and can be switched to raising _evLog. Shutdown is handed to an _evEnd
''' subscriber when one is attached. Apart from the three Int32 fields, every field and both events
''' are shared, so all copies of the structure see the same output mode, handlers and edition.
''' </summary>
Public Structure aシステム関係_DATA
    Public MajorNo As Int32
    Public MinorNo As Int32
    Public PageNo As Int32

    ''' <summary>
    ''' WaitForSingleObject returns this value when the wait times out and the process is still
    ''' running; the launch loop keeps polling only while it sees this value.
    ''' </summary>
    Private Const WAIT_TIMEOUT As Integer = 258

    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Public Function GetDriveType(ByVal drive As String) As en.DriveType
        Try
            ' Any exception, including one from the cast, is reported as DRIVE_NOT_READY.
            Return CType(Win32API.GetDriveType(drive), en.DriveType)
        Catch ex As Exception
            Return en.DriveType.DRIVE_NOT_READY
        End Try
    End Function

    Public Function GetOS_VersionInfo() As String
        Try
            Dim OSName As String = My.Computer.Info.OSFullName
            Return OSName
        Catch
            Return "不明"
        End Try
    End Function

    Public Function GetCPU種別() As String
        Try
            Dim str As String
            ' If the value is absent, the default 不明 is returned; an exception also ends in 不明
            ' below.
            str = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", "不明")
            Return str
        Catch
        End Try
        Return "不明"
    End Function

    Public Function Get物理メモリサイズ_MB単位() As Integer
        ' The / operator divides in floating point and CInt rounds the result, so 8,589,934,592
        ' bytes gives 8192.
        Return CInt(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024)
    End Function

    Public Function Get通常使うプリンター名() As String
        Try
            Dim doc As New Printing.PrintDocument
            ' A new PrintDocument starts with the default printer's settings, so PrinterName names
            ' the default printer; any failure yields 不明.
            Return doc.PrinterSettings.PrinterName
        Catch
        End Try
        Return "不明"
    End Function
    Public Shared Event _evLog(ByVal msg As String, ByVal ex As System.Exception)
    Public Shared ReadOnly Property HasLogHandler As Boolean
        Get
            ' _evLogEvent is the delegate field that Visual Basic generates for the event, and it
            ' stays Nothing while no handler is attached.
            Return _evLogEvent IsNot Nothing
        End Get
    End Property
    Public Sub _アウトプット(ByVal msg As String, ByVal ex As System.Exception)
        ' With evLog, the message and exception go to the _evLog subscribers, and nothing happens
        ' if none are attached; with evMsg, only the message is shown, in a box titled with the
        ' assembly name.
        Select Case _アウトプット_出力形式
            Case _アウトプット_出力形式_enum.evLog
                RaiseEvent _evLog(msg, ex)
            Case _アウトプット_出力形式_enum.evMsg
                MsgBox(msg, , 実行時のEXE名())
        End Select
    End Sub
    Public Sub _アウトプット(ByVal msg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = Nothing)
        Select Case _アウトプット_出力形式
            Case _アウトプット_出力形式_enum.evLog
                RaiseEvent _evLog(msg, Nothing)
            Case _アウトプット_出力形式_enum.evMsg
                ' This overload sends no exception to the log event and lets the caller choose the
                ' box style and title, which defaults to the assembly name.
                MsgBox(msg, style, If(title Is Nothing, 実行時のEXE名(), title))
        End Select
    End Sub

    Public Shared Event _evEnd()

    Public Sub 終了処理()
        ' AdoObj_Upd is disposed before either exit path, so it is released whether the process
        ' exits here or a subscriber handles shutdown.
        AdoObj_Upd.Dispose()
        If _evEndEvent Is Nothing Then
            Application.Exit()
            ' Environment.Exit follows Application.Exit so that the process ends even if other
            ' threads remain.
            Environment.Exit(0)
        Else
            RaiseEvent _evEnd()
        End If
    End Sub

    Public Sub 強制終了()
        ' Unlike 終了処理, this skips disposing AdoObj_Upd and skips Application.Exit.
        If _evEndEvent Is Nothing Then
            Environment.Exit(0)
        Else
            RaiseEvent _evEnd()
        End If
    End Sub

    Public Function バージョン番号() As String
        Return バージョン番号_簡易()
    End Function

    Public Function バージョン番号_簡易() As String
        Dim version As Version
        version = My.Application.Info.Version
        ' The build number is padded to three digits, so version 2.1.5 gives "2.1.005", the form
        ' that GetIntegerVersionNumber expects.
        Return version.Major & "." & version.Minor & "." & Format(version.Build, "000")
    End Function
    ''' <summary>
    ''' ダウンロードフォルダのEXEからファイルバージョンを取得します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function downloadフォルダ内のexe_バージョン番号() As String

        Debug.Print("downloadフォルダ内のexeパス：" & downloadフォルダ内のexePath())

        Dim FileVer As String
        With FileVersionInfo.GetVersionInfo(downloadフォルダ内のexePath())
            ' This uses the product version parts in the same padded form as バージョン番号_簡易 so the two
            ' results can be compared; a missing file throws to the caller.
            FileVer = .ProductMajorPart & "." & .ProductMinorPart & "." & Format(.ProductBuildPart, "000")
        End With
        Debug.Print("downloadフォルダ内のexe_バージョン番号：" & FileVer)
        Return FileVer
    End Function

    ''' <summary>
    ''' ダウンロードフォルダ内のEXEのパス
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function downloadフォルダ内のexePath() As String

        Return String.Format("{0}\{1}\{2}", aシステム関係.実行時のEXEパス(), "download", My.Application.Info.AssemblyName & ".exe")

    End Function

#Region "サーバーバージョン番号の取得：ファイル版"
    Public Function GetIntegerVersionNumber(ByVal serverVersion As String) As Integer
        If serverVersion = "" Then Return 0
        ' Major, minor and build take three digits each: "2.1.005" gives 2001005, so "7.10.000"
        ' orders before "8.1.000"; text that is not a version throws.
        Dim ver As New Version(serverVersion)
        Dim intVer As Integer = ver.Major * 1000000 + ver.Minor * 1000 + ver.Build
        Return intVer
    End Function

#End Region

    Public Function プログラムの起動(ByVal プログラム名_フルパス As String, Optional ByVal is終了するまで待つ As Boolean = True, Optional ByVal 起動後のウィンドウスタイル As AppWinStyle = AppWinStyle.NormalFocus) As Boolean
        Try
            If is終了するまで待つ Then
                Const SYNCHRONIZE As Integer = &H100000
                Dim retCode As Integer, handle As Integer, hProcess As Integer
                ' Shell関数でプログラムを実行し、プロセスIDを得る
                retCode = Shell(プログラム名_フルパス, 起動後のウィンドウスタイル, False)
                ' プロセスIDからプロセスのハンドルを得る
                hProcess = OpenProcess(SYNCHRONIZE, -1, retCode)
                ' プロセスが終了するまで待機する
                Do
                    ' Each wait lasts at most 500 ms, with window messages pumped between waits;
                    ' any result other than WAIT_TIMEOUT, including a failed wait, ends the loop.
                    handle = WaitForSingleObject(hProcess, 500)
                    _DoEvents()
                Loop While handle = WAIT_TIMEOUT
                CloseHandle(hProcess)

            Else
                Shell(プログラム名_フルパス, 起動後のウィンドウスタイル, False)
            End If
        Catch ex As Exception
            ' A failure to start the program, or to wait for it, lands here, and the caller gets
            ' False after the message.
            MsgBox("プログラムを起動できません。- " & プログラム名_フルパス)
            Return False
        End Try
        Return True
    End Function
    Public Sub URLまたはMailで開く(ByVal url As String)
        Diagnostics.Process.Start(url)
    End Sub

    Public Sub ブラウザをIE限定で開く(ByVal url As String)
        ' This delegates to URLまたはMailで開く, so the URL opens with whatever handler the system
        ' associates with it.
        URLまたはMailで開く(url)
    End Sub


    ''' <summary>
    ''' このアプリケーションのInstall場所のパスを返します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared ReadOnly ApplicationDir As String = My.Application.Info.DirectoryPath

    Public Function 実行時のEXEパス() As String
        Return ApplicationDir
    End Function

    Public Function 実行時のEXEパスを追加した完全パスを作成(ByVal inPath As String) As String
        Dim path As String = 実行時のEXEパス()
        ' A separator is added only when inPath lacks a leading backslash, so "data\a.txt" becomes
        ' the install directory followed by "\data\a.txt".
        If "\" <> Mid(inPath, 1, 1) Then path &= "\"
        Return path & inPath
    End Function

    Public Function 実行時のEXE名() As String
        Return My.Application.Info.AssemblyName
    End Function


    Public Function Editスタックトレース(ByRef stackMessage As String) As String
        Dim sct As String() = Split(stackMessage, vbCrLf)

        Dim sb As New Text.StringBuilder
        Dim loopcount As Integer = 0
        For i As Integer = 0 To sct.Length - 1
            If 0 = InStr(sct(i), "\") Then
                loopcount += 1
                If loopcount > 5 Then Exit For
            Else
                loopcount = 0
                sb.Append("■")
                sb.Append(Mid(sct(i), InStrRev(sct(i), "\") + 1))
                sb.Append(vbCrLf)
            End If
        Next
        Return sb.ToString
    End Function


    ''' <summary>
    ''' 出力方法
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared _アウトプット_出力形式 As _アウトプット_出力形式_enum = _アウトプット_出力形式_enum.evMsg

    Public Enum _アウトプット_出力形式_enum
        evLog
        evMsg
    End Enum
    Public Shared __Edition As en.FC_エディション = en.FC_エディション.居宅_支援版
End Structure
