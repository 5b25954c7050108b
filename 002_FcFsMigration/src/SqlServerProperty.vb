' Holds the installed SQL Server's version, data directory and version text, plus the version a
' setup executable would install, and derives comparisons from them. FillCurrentAsync starts the
' instance's service if needed, then reads SERVERPROPERTY values and @@VERSION over a master
' connection. FillNewAsync calls FillCurrentAsync, stores the old data directory and asks the
' setup executable for its version. The commands read these values in CanExecuteAsync and refresh
' them with FillCurrentAsync after installing.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports Unity

Class SqlServerProperty

    Public Property CurrentProductVersion As Version

    Public Property NewProductVersion As Version

    Public ReadOnly Property CurrentProductVersionIsNewerOrEqual As Boolean
        Get
            ' False when either version is unknown; otherwise only the major numbers are compared,
            ' so current 13.0.5026 against new 13.0.1601 counts as newer or equal.
            If CurrentProductVersion Is Nothing OrElse NewProductVersion Is Nothing Then
                Return False
            End If
            Return CurrentProductVersion.Major >= NewProductVersion.Major
        End Get
    End Property

    Public ReadOnly Property CurrentProductVersionSupportsFilestream As Boolean
        Get
            ' An unknown current version is treated as having no filestream support.
            If CurrentProductVersion Is Nothing Then
                Return False
            End If
            Return CurrentProductVersion.Major >= 12 ' このメジャーバージョン以降はファイルストリームに対応している
        End Get
    End Property

    Public Property CurrentVersionDescription As String

    Public ReadOnly Property CurrentArchitectureIs64Bit As Boolean
        Get
            ' Regex.Escape makes the parenthesis literal, so this looks for the text "X64)"
            ' anywhere in the @@VERSION string, ignoring case.
            Return Regex.IsMatch(CurrentVersionDescription, Regex.Escape("X64)"), RegexOptions.IgnoreCase)
        End Get
    End Property

    Public Property OldInstanceDataDirectory As String

    Public Property CurrentInstanceDataDirectory As String

    Friend DiContainer As IUnityContainer

    <Dependency>
    Protected Property DataAccessService As DataAccessService

    <Dependency>
    Protected Property FileService As FileService

    <Dependency>
    Protected Property ProcessService As ProcessService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertyInjectionContainer(Me)
    End Sub

    Public Async Function FillNewAsync(connectionFactory As ConnectionFactory, gardeRioExePath As String, oldInstanceDataDirectory As String) As Task
        ' The result of the current fill is not checked, and the old data directory is stored
        ' either way.
        Await Me.FillCurrentAsync(connectionFactory).ConfigureAwait(False)
        Me.OldInstanceDataDirectory = oldInstanceDataDirectory

        ' With no usable setup path NewProductVersion stays unset, which makes
        ' CurrentProductVersionIsNewerOrEqual return False.
        If String.IsNullOrEmpty(gardeRioExePath) OrElse Not Me.FileService.FileExists(gardeRioExePath) Then Return

        Dim executed = Me.ProcessService.Execute(gardeRioExePath, "/query=SqlServerVersion")

        ' Trailing whitespace, such as a final line break, is trimmed before the output is parsed.
        Dim resultProductVersion = executed.OutputData.TrimEnd()
        Dim parsedNewVersion As Version = Nothing

        ' An answer that does not parse is only logged as a warning, and NewProductVersion keeps
        ' its previous value.
        If Version.TryParse(resultProductVersion, parsedNewVersion) Then
            Me.NewProductVersion = parsedNewVersion
        Else
            Dim builder = New StringBuilder()

            builder.AppendLine("SQL Server セットアップのバージョンを正しく取得できませんでした。")
            builder.AppendFormat("不正な製品バージョン：{0}", resultProductVersion).AppendLine()
            builder.AppendFormat("FCセットアップ：{0}", gardeRioExePath).AppendLine()

            LoggerHelper.Instance.WriteWarn(builder.ToString())
        End If
    End Function

    Public Async Function FillCurrentAsync(connectionFactory As ConnectionFactory) As Task(Of Boolean)
        ' When the service cannot be started, this returns False without querying and leaves every
        ' current field unchanged.
        If Not Me.DataAccessService.StartSqlServerServiceIfNot(connectionFactory.InstanceName) Then
            Return False
        End If

        Dim sqlBuilder = New StringBuilder()

        sqlBuilder.AppendLine("SELECT")
        sqlBuilder.AppendLine("  ProductVersion = SERVERPROPERTY('productversion'),")
        sqlBuilder.AppendLine("  InstanceDefaultDataPath = SERVERPROPERTY('InstanceDefaultDataPath'),")
        sqlBuilder.AppendLine("  InstanceDefaultLogPath = SERVERPROPERTY('InstanceDefaultLogPath'),")
        sqlBuilder.AppendLine("  VersionDescription = @@VERSION")

        Using conn = connectionFactory.CreateForMaster()
            Try
                Await Me.DataAccessService.OpenConnectionAsync(conn).ConfigureAwait(False)
            Catch ex As SqlException
                Console.WriteLine(ex.ToString())
                Return False
            End Try

            Using cmd = New SqlCommand(sqlBuilder.ToString(), conn)
                Using reader = Await Me.DataAccessService.ExecuteReaderAsync(cmd).ConfigureAwait(False)
                    reader.Read()

                    Dim productVersion = reader.GetString(reader.GetOrdinal("ProductVersion"))
                    Dim parsedVersion As Version = Nothing

                    ' A version text that does not parse leaves CurrentProductVersion as it was,
                    ' while the data directory and the description are still updated.
                    If Version.TryParse(productVersion, parsedVersion) Then
                        Me.CurrentProductVersion = parsedVersion
                    End If

                    ' The install command's firewall step takes the parent of this folder to find
                    ' the server executable.
                    Me.CurrentInstanceDataDirectory = reader.GetString(reader.GetOrdinal("InstanceDefaultDataPath"))
                    Me.CurrentVersionDescription = reader.GetString(reader.GetOrdinal("VersionDescription"))
                End Using
            End Using
        End Using

        Return True
    End Function
End Class
