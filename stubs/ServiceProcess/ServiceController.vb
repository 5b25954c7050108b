' Stand-in for the framework's System.ServiceProcess.ServiceController (the Windows service
' manager), which Mono does not implement. The services are the sections of the stand-ins'
' settings file (StandInSettings.vb): one with an address is Running while something answers on
' that TCP address and Stopped otherwise; Start() runs its start command and Stop() its stop command.
' MSSQL$<INSTANCE>
' without an address is found through SQL Browser (UDP 1434 on 127.0.0.1), which the SQL Server
' stand-in serving that instance answers, so a running stand-in's instance is Running even when
' the file does not name it. Any other service (e.g. MsDepSvc) keeps its state under "status" in
' the file, and Start() writes Running there, Stop() Stopped.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Linq
Imports System.Net.Sockets
Imports System.Threading
Imports StandIns

Namespace System.ServiceProcess
    Public Class ServiceController
        Inherits Component

        Private Const StartTimeoutMilliseconds As Integer = 30000
        Private ReadOnly _name As String

        Public Sub New(name As String)
            _name = name
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Return ReadSections().Keys.Select(Function(name) New ServiceController(name)).ToArray()
        End Function

        Public ReadOnly Property ServiceName As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Dim settings = Find()
                Dim address = TcpAddress(settings)
                If address IsNot Nothing Then
                    Return If(address.Length > 0 AndAlso Answers(address), ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
                End If
                Dim state As String = Nothing
                If Not settings.TryGetValue("status", state) Then Return ServiceControllerStatus.Stopped
                Return DirectCast([Enum].Parse(GetType(ServiceControllerStatus), state, True), ServiceControllerStatus)
            End Get
        End Property

        ''' <summary>Runs the start command and waits until the service answers.</summary>
        Public Sub Start()
            Dim settings = Find()
            If TcpAddress(settings) Is Nothing Then
                SetValue(_name, "status", ServiceControllerStatus.Running.ToString())
                Return
            End If
            If Status = ServiceControllerStatus.Running Then Return
            RunCommand(settings, "start", ServiceControllerStatus.Running)
        End Sub

        ''' <summary>Runs the stop command and waits until the service no longer answers.</summary>
        Public Sub [Stop]()
            Dim settings = Find()
            If TcpAddress(settings) Is Nothing Then
                SetValue(_name, "status", ServiceControllerStatus.Stopped.ToString())
                Return
            End If
            If Status = ServiceControllerStatus.Stopped Then Return
            RunCommand(settings, "stop", ServiceControllerStatus.Stopped)
        End Sub

        ''' <summary>Runs the settings' start or stop command, then waits for the status it leads to.</summary>
        Private Sub RunCommand(settings As Dictionary(Of String, String), key As String, wanted As ServiceControllerStatus)
            Dim command As String = Nothing
            If Not settings.TryGetValue(key, command) OrElse command.Length = 0 Then
                Throw New InvalidOperationException("Cannot " & key & " service " & _name & ": the settings file " & SettingsPath() & " gives no " & key & " command.")
            End If
            ' The shell puts the command in the background, so the service outlives this process.
            Dim startInfo = New ProcessStartInfo("/bin/sh", "-c '(" & command.Replace("'", "'\''") & ") </dev/null >/dev/null 2>&1 &'") With {
                .UseShellExecute = False
            }
            Using shell = Process.Start(startInfo)
                shell.WaitForExit()
            End Using
            Dim deadline = Environment.TickCount + StartTimeoutMilliseconds
            Do Until Status = wanted
                If Environment.TickCount - deadline > 0 Then
                    Throw New InvalidOperationException("Cannot " & key & " service " & _name & ": its status is not " & wanted.ToString() & " after its " & key & " command.")
                End If
                Thread.Sleep(200)
            Loop
        End Sub

        Private Function Find() As Dictionary(Of String, String)
            Dim settings As Dictionary(Of String, String) = Nothing
            If _name IsNot Nothing AndAlso ReadSections().TryGetValue(_name, settings) Then Return settings
            ' An instance that a running SQL Server stand-in serves counts as installed.
            If IsSqlInstance() AndAlso BrowserPort(_name.Substring(6)) > 0 Then Return New Dictionary(Of String, String)()
            Throw New InvalidOperationException("Service " & _name & " was not found on computer '.'.")
        End Function

        ''' <summary>
        ''' The TCP address the service answers on: the settings' address, else for MSSQL$INSTANCE
        ''' the port SQL Browser gives ("" when none does); Nothing for a service with a kept state.
        ''' </summary>
        Private Function TcpAddress(settings As Dictionary(Of String, String)) As String
            Dim address As String = Nothing
            If settings.TryGetValue("address", address) Then Return address
            If Not IsSqlInstance() Then Return Nothing
            Dim port = BrowserPort(_name.Substring(6))
            Return If(port > 0, "127.0.0.1:" & port, "")
        End Function

        Private Function IsSqlInstance() As Boolean
            Return _name IsNot Nothing AndAlso _name.Length > 6 AndAlso _name.StartsWith("MSSQL$", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>True when a TCP connection to host:port (or host,port) is accepted.</summary>
        Private Shared Function Answers(address As String) As Boolean
            Dim at = address.LastIndexOfAny({":"c, ","c})
            Try
                Using client = New TcpClient()
                    Return client.ConnectAsync(address.Substring(0, at).Trim(), Integer.Parse(address.Substring(at + 1).Trim())).Wait(1000) AndAlso client.Connected
                End Using
            Catch ex As AggregateException
                Return False
            Catch ex As SocketException
                Return False
            End Try
        End Function
    End Class
End Namespace
