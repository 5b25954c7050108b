' Settings file of the service manager and WMI stand-ins (stubs/ServiceProcess and
' stubs/Management; this file is compiled into both). Its path is the BACKEND_SERVICES
' environment variable, else services.ini beside the stand-in assembly. One [section] a service,
' named as the service; lines starting with ; or # are comments:
'   [MSSQL$VELTATIXV6]
'   address = 127.0.0.1:14330          (Running while something answers on this TCP address)
'   start = <shell command>            (what ServiceController.Start() runs)
'   stop = <shell command>             (what ServiceController.Stop() runs)
'   filestream_access_level = 3        (written by WMI FileStreamSettings.EnableFileStream)
'   filestream_share_name = SQLFS_VELTATIXV6
'   [MsDepSvc]
'   status = Stopped                   (a service without address keeps its state here)
' MSSQL$<INSTANCE> without an address answers on the port SQL Browser gives for it (BrowserPort).
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace StandIns
    Friend Module StandInSettings
        Private ReadOnly Gate As New Object()

        Friend Function SettingsPath() As String
            Dim configured = Environment.GetEnvironmentVariable("BACKEND_SERVICES")
            If Not String.IsNullOrEmpty(configured) Then Return configured
            ' CodeBase, not Location: ASP.NET loads bin/ assemblies from a shadow copy.
            Dim assemblyPath = New Uri(GetType(StandInSettings).Assembly.CodeBase).LocalPath
            Return Path.Combine(Path.GetDirectoryName(assemblyPath), "services.ini")
        End Function

        ''' <summary>Sections in file order, each a case-insensitive key/value map.</summary>
        Friend Function ReadSections() As Dictionary(Of String, Dictionary(Of String, String))
            Dim sections = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim current As Dictionary(Of String, String) = Nothing
            For Each line In ReadLines()
                Dim text = line.Trim()
                If text.Length = 0 OrElse text.StartsWith(";") OrElse text.StartsWith("#") Then Continue For
                If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                    current = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    sections(text.Substring(1, text.Length - 2).Trim()) = current
                ElseIf current IsNot Nothing AndAlso text.Contains("=") Then
                    Dim at = text.IndexOf("="c)
                    current(text.Substring(0, at).Trim()) = text.Substring(at + 1).Trim()
                End If
            Next
            Return sections
        End Function

        ''' <summary>Writes key = value into the section, adding the key or section when absent.</summary>
        Friend Sub SetValue(section As String, key As String, value As String)
            SyncLock Gate
                Dim lines = ReadLines()
                Dim inSection = False
                Dim insertAt = -1
                For i = 0 To lines.Count - 1
                    Dim text = lines(i).Trim()
                    If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                        inSection = String.Equals(text.Substring(1, text.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                        If inSection Then insertAt = i + 1
                    ElseIf inSection AndAlso text.Contains("=") AndAlso Not text.StartsWith(";") AndAlso Not text.StartsWith("#") Then
                        If String.Equals(text.Substring(0, text.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                            lines(i) = key & " = " & value
                            WriteLines(lines)
                            Return
                        End If
                        insertAt = i + 1
                    End If
                Next
                If insertAt < 0 Then
                    lines.Add("[" & section & "]")
                    insertAt = lines.Count
                End If
                lines.Insert(insertAt, key & " = " & value)
                WriteLines(lines)
            End SyncLock
        End Sub

        ''' <summary>The TCP port SQL Browser on 127.0.0.1 gives for the instance, 0 when none answers.</summary>
        Friend Function BrowserPort(instance As String) As Integer
            Try
                Using udp = New UdpClient()
                    udp.Client.ReceiveTimeout = 1000
                    Dim request = New List(Of Byte) From {4}
                    request.AddRange(Encoding.ASCII.GetBytes(instance))
                    request.Add(0)
                    ' Connected, so a closed port fails at once instead of after the timeout.
                    udp.Connect(IPAddress.Loopback, 1434)
                    udp.Send(request.ToArray(), request.Count)
                    Dim from As IPEndPoint = Nothing
                    Dim reply = udp.Receive(from)
                    If reply.Length < 3 OrElse reply(0) <> 5 Then Return 0
                    ' ServerName;..;InstanceName;..;IsClustered;..;Version;..;tcp;PORT;;
                    Dim fields = Encoding.ASCII.GetString(reply, 3, reply.Length - 3).Split(";"c)
                    For i = 0 To fields.Length - 2 Step 2
                        If fields(i) = "InstanceName" AndAlso Not String.Equals(fields(i + 1), instance, StringComparison.OrdinalIgnoreCase) Then Return 0
                        If fields(i) = "tcp" Then Return Integer.Parse(fields(i + 1))
                    Next
                End Using
            Catch ex As SocketException
            End Try
            Return 0
        End Function

        Private Function ReadLines() As List(Of String)
            Dim file = SettingsPath()
            If Not IO.File.Exists(file) Then Return New List(Of String)()
            Return New List(Of String)(IO.File.ReadAllLines(file, Encoding.UTF8))
        End Function

        Private Sub WriteLines(lines As List(Of String))
            IO.File.WriteAllLines(SettingsPath(), lines, New UTF8Encoding(False))
        End Sub
    End Module
End Namespace
