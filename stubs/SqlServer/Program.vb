' Stands in for SQL Server: the console program. It listens for TDS on 127.0.0.1, answers SQL Browser
' (SSRP, UDP 1434) for its instance names, keeps each database as a SQLite file and prints one ready line.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = 1433, parent = 0
        Dim data = Path.Combine(Path.GetTempPath(), "sqlserver-standin")
        Dim user As String = Nothing, password As String = Nothing
        Dim instances As New List(Of String)
        Dim registry = Path.Combine(Path.GetTempPath(), "sqlserver-standin-browser")
        For i = 0 To args.Length - 2
            Dim v = args(i + 1)
            Select Case args(i).ToLowerInvariant()
                Case "--port" : port = CInt(v)
                Case "--data" : data = v
                Case "--user" : user = v
                Case "--password" : password = v
                Case "--instance" : instances.AddRange(v.Split(","c, ";"c).Where(Function(s) s <> ""))
                Case "--browser-registry" : registry = v
                Case "--parent-pid" : parent = CInt(v)
                Case "--version" : Server.Version = v
            End Select
        Next
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Directory.CreateDirectory(data)
        Dim srv As New Server(Path.GetFullPath(data), user, password, instances.FirstOrDefault())
        srv.FindDatabase("master")
        Server.DeleteFile(srv.FilePath("tempdb")) ' tempdb starts empty, as SQL Server recreates it at start
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim ssrp As New Browser(registry, port, instances)
        ssrp.Start()
        If parent > 0 Then
            Dim watch As New Thread(Sub()
                                        Do
                                            Thread.Sleep(1000)
                                            If Not Browser.IsAlive(parent) Then ssrp.Stop() : Environment.Exit(0)
                                        Loop
                                    End Sub) With {.IsBackground = True}
            watch.Start()
        End If
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() ssrp.Stop()
        Console.WriteLine("SQL Server stand-in ready on 127.0.0.1,{0} instances={1} data={2}", port, String.Join(",", instances), srv.DataDir)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim s As New Session(srv, client)
            Dim th As New Thread(AddressOf s.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function
End Module

''' <summary>
''' SQL Browser (SSRP). Only one process can hold UDP 1434, so each stand-in writes its instances to a
''' small registry folder, and whichever holds the port answers for every live stand-in listed there.
''' </summary>
Friend Class Browser
    Private ReadOnly dir As String
    Private ReadOnly port As Integer
    Private ReadOnly instances As List(Of String)
    Private ReadOnly file As String
    Private stopped As Boolean

    Sub New(registry As String, tcpPort As Integer, names As List(Of String))
        dir = registry : port = tcpPort : instances = names
        file = Path.Combine(dir, Environment.ProcessId.ToString())
    End Sub

    Shared Function IsAlive(pid As Integer) As Boolean
        If Directory.Exists("/proc") Then Return Directory.Exists("/proc/" & pid)
        Try
            Return Not Process.GetProcessById(pid).HasExited
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Sub Start()
        If instances.Count = 0 Then Return
        Directory.CreateDirectory(dir)
        IO.File.WriteAllLines(file, instances.Select(Function(n) n & ";" & port))
        Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
        th.Start()
    End Sub

    Sub [Stop]()
        stopped = True
        Try
            IO.File.Delete(file)
        Catch ex As IOException
        End Try
    End Sub

    Private Sub Serve()
        Do Until stopped
            Dim udp As UdpClient = Nothing
            Try
                udp = New UdpClient()
                udp.ExclusiveAddressUse = True
                udp.Client.Bind(New IPEndPoint(IPAddress.Loopback, 1434))
            Catch ex As SocketException
                If udp IsNot Nothing Then udp.Dispose()
                Thread.Sleep(2000)
                Continue Do
            End Try
            Using udp
                Do Until stopped
                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                    Dim req = udp.Receive(from)
                    If req.Length = 0 Then Continue Do
                    Dim wanted As String = Nothing
                    If req(0) = 4 Then wanted = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd(ChrW(0))
                    ' Only request types 2, 3 and 4 get an answer. A dedicated admin connection
                    ' request (type 0x0F) is ignored, whereas SQL Browser answers it with the DAC
                    ' port.
                    If req(0) <> 2 AndAlso req(0) <> 3 AndAlso req(0) <> 4 Then Continue Do
                    Dim sb As New StringBuilder()
                    For Each entry In Registered()
                        If wanted Is Nothing OrElse String.Equals(entry.Key, wanted, StringComparison.OrdinalIgnoreCase) Then
                            sb.AppendFormat("ServerName;{0};InstanceName;{1};IsClustered;No;Version;{3};tcp;{2};;", Environment.MachineName, entry.Key, entry.Value, Server.Version)
                        End If
                    Next
                    If sb.Length = 0 Then Continue Do
                    Dim body = Encoding.ASCII.GetBytes(sb.ToString())
                    Dim reply(body.Length + 2) As Byte
                    reply(0) = 5 : reply(1) = CByte(body.Length And &HFF) : reply(2) = CByte(body.Length >> 8)
                    Array.Copy(body, 0, reply, 3, body.Length)
                    udp.Send(reply, reply.Length, from)
                Loop
            End Using
        Loop
    End Sub

    ''' <summary>Instance name and port of every live stand-in in the registry folder.</summary>
    Private Function Registered() As List(Of KeyValuePair(Of String, Integer))
        Dim result As New List(Of KeyValuePair(Of String, Integer))
        For Each f In Directory.GetFiles(dir)
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(f), pid) Then Continue For
            If Not IsAlive(pid) Then
                Try
                    IO.File.Delete(f)
                Catch ex As IOException
                End Try
                Continue For
            End If
            Try
                For Each line In IO.File.ReadAllLines(f)
                    Dim parts = line.Split(";"c)
                    If parts.Length = 2 Then result.Add(New KeyValuePair(Of String, Integer)(parts(0), CInt(parts(1))))
                Next
            Catch ex As IOException
            End Try
        Next
        Return result
    End Function
End Class
