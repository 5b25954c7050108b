' Shared test fixture: starts the SQL Server stand-in (stubs/SqlServer, which stands in for SQL Server)
' built beside the tests, on a free port with a temporary data folder, and stops it at the end.
' Use it with IClassFixture(Of SqlServerFixture), or inherit it to serve other instance names or to
' accept one password only.
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class SqlServerFixture
    Implements IDisposable

    Private ReadOnly proc As Process
    Private ReadOnly ready As New ManualResetEvent(False)

    ''' <summary>The login the stand-in accepts ("sa").</summary>
    Public ReadOnly Property UserId As String = "sa"
    ''' <summary>The password used in <see cref="ConnectionString"/>; the stand-in accepts any password for sa unless a subclass fixes one.</summary>
    Public ReadOnly Property Password As String = "standin"
    Public ReadOnly Property Port As Integer
    ''' <summary>The stand-in's data folder: one SQLite file per database, named database.mdf.</summary>
    Public ReadOnly Property DataDirectory As String
    ''' <summary>The instance names it serves; the first is unique to this test run.</summary>
    Public ReadOnly Property Instances As String()

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <param name="acceptedPassword">Nothing: any password for sa.</param>
    ''' <param name="extraInstances">More instance names to answer SQL Browser requests for.</param>
    Protected Sub New(acceptedPassword As String, ParamArray extraInstances As String())
        If acceptedPassword IsNot Nothing Then Password = acceptedPassword
        Instances = {"T" & Process.GetCurrentProcess().Id}.Concat(If(extraInstances, New String() {})).ToArray()
        DataDirectory = Path.Combine(Path.GetTempPath(), "sqlstandin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DataDirectory)
        Dim args = String.Format("""{0}"" --port 0 --data ""{1}"" --instance ""{2}"" --user {3} --parent-pid {4}",
                                 StandInPath(), DataDirectory, String.Join(",", Instances), UserId, Process.GetCurrentProcess().Id)
        If acceptedPassword IsNot Nothing Then args &= " --password """ & acceptedPassword & """"
        Dim host = Environment.GetEnvironmentVariable("DOTNET_HOST_PATH")
        proc = New Process() With {.StartInfo = New ProcessStartInfo(If(String.IsNullOrEmpty(host), "dotnet", host), args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}}
        Dim readyPort = 0
        AddHandler proc.OutputDataReceived, Sub(s, e)
                                                Dim m = If(e.Data Is Nothing, Nothing, Regex.Match(e.Data, "ready on 127\.0\.0\.1,(\d+)"))
                                                If m IsNot Nothing AndAlso m.Success Then readyPort = CInt(m.Groups(1).Value) : ready.Set()
                                            End Sub
        AddHandler proc.ErrorDataReceived, Sub(s, e) Console.Error.WriteLine(e.Data)
        proc.Start()
        proc.BeginOutputReadLine()
        proc.BeginErrorReadLine()
        If Not ready.WaitOne(TimeSpan.FromSeconds(60)) Then
            Dispose()
            Throw New InvalidOperationException("The SQL Server stand-in did not start: " & StandInPath())
        End If
        Port = readyPort
    End Sub

    ''' <summary>SqlServer.dll built from stubs/SqlServer (newest build), or the SQLSERVER_STANDIN variable.</summary>
    Public Shared Function StandInPath() As String
        Dim env = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN")
        If Not String.IsNullOrEmpty(env) Then Return env
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing
            Dim bin = Path.Combine(dir.FullName, "stubs", "SqlServer", "bin")
            If Directory.Exists(bin) Then
                Dim found = Directory.GetFiles(bin, "SqlServer.dll", SearchOption.AllDirectories).
                    Where(Function(f) Not f.Contains(Path.DirectorySeparatorChar & "ref" & Path.DirectorySeparatorChar)).
                    OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).FirstOrDefault()
                If found IsNot Nothing Then Return found
            End If
            dir = dir.Parent
        End While
        Throw New FileNotFoundException("Build stubs/SqlServer first (dotnet build BackEnd.sln).")
    End Function

    ''' <summary>A TCP port on 127.0.0.1 that is free now.</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A section of the service stand-in's settings (BACKEND_SERVICES) for MSSQL$instance served on
    ''' port: its start command runs a SQL Server stand-in of this version with its data in
    ''' dataDirectory and adds its process id to the file pids; its stop command kills the last one.
    ''' </summary>
    Public Shared Function ServiceSection(instance As String, port As Integer, dataDirectory As String, pids As String, version As String) As String
        Dim host = Environment.GetEnvironmentVariable("DOTNET_HOST_PATH")
        Return $"[MSSQL${instance}]{vbLf}address = 127.0.0.1:{port}{vbLf}" &
               $"start = ""{If(String.IsNullOrEmpty(host), "dotnet", host)}"" ""{StandInPath()}"" --port {port} --data ""{dataDirectory}"" --instance {instance} --parent-pid {Process.GetCurrentProcess().Id} --version {version} & echo $! >> ""{pids}""{vbLf}" &
               $"stop = kill $(tail -1 ""{pids}""){vbLf}"
    End Function

    ''' <summary>"127.0.0.1,port": reaches the stand-in without SQL Browser.</summary>
    Public ReadOnly Property DataSource As String
        Get
            Return "127.0.0.1," & Port
        End Get
    End Property

    ''' <summary>"localhost\instance" as the code's server\instance settings hold it (found through SQL Browser).</summary>
    Public Function InstanceDataSource(Optional instance As String = Nothing) As String
        Return "localhost\" & If(instance, Instances(0))
    End Function

    ''' <summary>"localhost\instance,port": the instance form that skips SQL Browser.</summary>
    Public Function InstanceDataSourceWithPort(Optional instance As String = Nothing) As String
        Return InstanceDataSource(instance) & "," & Port
    End Function

    Public Function ConnectionString(Optional database As String = "master") As String
        Return String.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3}", DataSource, database, UserId, Password)
    End Function

    ''' <summary>Runs setup SQL (batches without parameters) against a database, creating it first when asked.</summary>
    Public Sub Execute(database As String, sql As String, Optional create As Boolean = False)
        If create Then
            Using cn As New SqlConnection(ConnectionString())
                cn.Open()
                Using cmd As New SqlCommand(String.Format("IF DB_ID(N'{0}') IS NULL CREATE DATABASE [{0}]", database.Replace("'", "''")), cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Using cn As New SqlConnection(ConnectionString(database))
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Creates the database from the shipped script 003_BrameTra/src/Data/K_管理情報.sql (copied beside the tests), in one batch with its GO lines.</summary>
    Public Sub CreateFromScript(database As String)
        Execute(database, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "K_管理情報.sql")), create:=True)
    End Sub

    ''' <summary>Reads one value from a database, as the tests check what the code wrote.</summary>
    Public Function Scalar(database As String, query As String) As Object
        Using cn As New SqlConnection(ConnectionString(database)), cmd As New SqlCommand(query, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        Try
            If Not proc.HasExited Then proc.Kill() : proc.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        Try
            Directory.Delete(DataDirectory, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
