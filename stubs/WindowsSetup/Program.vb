' Stand-in for Windows' msiexec.exe and Dism.exe, which this machine lacks; it plays the one whose
' name it is built under (msiexec/ and Dism/ build it as msiexec.exe and Dism.exe; FcFsMigration
' copies both beside itself: put that folder on PATH, where the tool looks for them).
' msiexec /i <package> ... /l*v <log>: the package is a text file of what installing it does:
'   registry = <HKLM key> | <value name> | <value>    (written to Mono's registry)
'   service = <name>                                   (added, Stopped, to the service-manager
'                                                       stand-in's settings file)
' Dism /Online /Enable-Feature [/All] /FeatureName:<name>: records the feature as enabled under
' HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\OptionalFeatures\<name>, value Enabled = 1.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32

Module Program

    Function Main(args As String()) As Integer
        Dim role = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location)
        Return If(role.Equals("Dism", StringComparison.OrdinalIgnoreCase), Dism(args), Msiexec(args))
    End Function

    Private Function Dism(args As String()) As Integer
        Dim feature = args.FirstOrDefault(Function(a) a.StartsWith("/FeatureName:", StringComparison.OrdinalIgnoreCase))
        If Not args.Contains("/Online", StringComparer.OrdinalIgnoreCase) OrElse Not args.Contains("/Enable-Feature", StringComparer.OrdinalIgnoreCase) OrElse feature Is Nothing Then
            Console.WriteLine("Error: 87" & vbLf & "The option is unknown.")
            Return 87
        End If
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\OptionalFeatures\" & feature.Substring("/FeatureName:".Length))
            key.SetValue("Enabled", 1)
        End Using
        Console.WriteLine("The operation completed successfully.")
        Return 0
    End Function

    Private Function Msiexec(args As String()) As Integer
        Dim at = Array.FindIndex(args, Function(a) a.Equals("/i", StringComparison.OrdinalIgnoreCase))
        Dim logAt = Array.FindIndex(args, Function(a) a.StartsWith("/l", StringComparison.OrdinalIgnoreCase))
        Dim log = New StringBuilder("msiexec " & String.Join(" ", args) & vbLf)
        Dim exitCode = 0
        If at < 0 OrElse at + 1 >= args.Length OrElse Not File.Exists(args(at + 1)) Then
            ' ERROR_INSTALL_PACKAGE_OPEN_FAILED
            exitCode = 1619
        Else
            For Each line In File.ReadAllLines(args(at + 1))
                Dim text = line.Trim()
                If text.StartsWith(";") OrElse Not text.Contains("=") Then Continue For
                Dim name = text.Substring(0, text.IndexOf("="c)).Trim()
                Dim value = text.Substring(text.IndexOf("="c) + 1).Trim()
                If name = "registry" Then
                    Dim parts = value.Split("|"c).Select(Function(p) p.Trim()).ToArray()
                    Using key = Registry.LocalMachine.CreateSubKey(parts(0))
                        key.SetValue(parts(1), parts(2))
                    End Using
                    log.AppendLine($"WriteRegistryValues: HKLM\{parts(0)} {parts(1)} = {parts(2)}")
                ElseIf name = "service" Then
                    AddService(value)
                    log.AppendLine($"InstallServices: {value}")
                End If
            Next
        End If
        log.AppendLine($"Installation completed with exit code {exitCode}.")
        If logAt >= 0 AndAlso logAt + 1 < args.Length Then File.WriteAllText(args(logAt + 1), log.ToString())
        Return exitCode
    End Function

    ''' <summary>Adds the service, Stopped, to the service-manager stand-in's settings file:
    ''' BACKEND_SERVICES, else services.ini beside this program.</summary>
    Private Sub AddService(name As String)
        Dim settingsPath = Environment.GetEnvironmentVariable("BACKEND_SERVICES")
        If String.IsNullOrEmpty(settingsPath) Then settingsPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "services.ini")
        Dim lines = If(File.Exists(settingsPath), File.ReadAllLines(settingsPath, Encoding.UTF8), New String() {})
        If lines.Any(Function(l) l.Trim().Equals($"[{name}]", StringComparison.OrdinalIgnoreCase)) Then Return
        File.AppendAllText(settingsPath, $"{vbLf}[{name}]{vbLf}status = Stopped{vbLf}", New UTF8Encoding(False))
    End Sub

End Module
