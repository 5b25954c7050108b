' Stand-in for the framework's System.ServiceProcess.ServiceController (the Windows service
' manager), which Mono does not implement. The services are the sections of the stand-ins'
' settings file (StandInSettings.vb): one with an address (a SQL Server stand-in instance,
' MSSQL$<INSTANCE>) is Running while something answers on that TCP address and Stopped
' otherwise, and Start() runs its start command; any other one (e.g. MsDepSvc) keeps its state
' under "status" in the file, and Start() writes Running there.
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
                Dim address As String = Nothing
                If settings.TryGetValue("address", address) Then
                    Return If(Answers(address), ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
                End If
                Dim state As String = Nothing
                If Not settings.TryGetValue("status", state) Then Return ServiceControllerStatus.Stopped
                Return DirectCast([Enum].Parse(GetType(ServiceControllerStatus), state, True), ServiceControllerStatus)
            End Get
        End Property

        ''' <summary>Runs the start command and waits until the address answers.</summary>
        Public Sub Start()
            Dim settings = Find()
            Dim address As String = Nothing
            If Not settings.TryGetValue("address", address) Then
                SetValue(_name, "status", ServiceControllerStatus.Running.ToString())
                Return
            End If
            If Answers(address) Then Return
            Dim command As String = Nothing
            If Not settings.TryGetValue("start", command) OrElse command.Length = 0 Then
                Throw New InvalidOperationException("Cannot start service " & _name & ": the settings file " & SettingsPath() & " gives no start command.")
            End If
            ' The shell puts the command in the background, so the service outlives this process.
            Dim startInfo = New ProcessStartInfo("/bin/sh", "-c '(" & command.Replace("'", "'\''") & ") </dev/null >/dev/null 2>&1 &'") With {
                .UseShellExecute = False
            }
            Using shell = Process.Start(startInfo)
                shell.WaitForExit()
            End Using
            Dim deadline = Environment.TickCount + StartTimeoutMilliseconds
            Do Until Answers(address)
                If Environment.TickCount - deadline > 0 Then
                    Throw New InvalidOperationException("Cannot start service " & _name & ": nothing answers on " & address & ".")
                End If
                Thread.Sleep(200)
            Loop
        End Sub

        Private Function Find() As Dictionary(Of String, String)
            Dim settings As Dictionary(Of String, String) = Nothing
            If _name Is Nothing OrElse Not ReadSections().TryGetValue(_name, settings) Then
                Throw New InvalidOperationException("Service " & _name & " was not found on computer '.'.")
            End If
            Return settings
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
