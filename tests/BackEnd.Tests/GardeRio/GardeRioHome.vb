Imports System.IO

Namespace GardeRioTests
    ''' <summary>
    ''' A temporary GardeRio.exe folder with the installer stand-ins (stubs/Installers) laid where its
    ''' settings look, as stubs/Installers/garderio.sh lays them; release is the registry's .NET
    ''' Release value (0: none).
    ''' </summary>
    Friend NotInheritable Class GardeRioHome
        Implements IDisposable

        ''' <summary>The instance folder: drive "/" (the only one here) plus the dataFolder setting.</summary>
        Friend Const InstanceDir As String = "/VeltaTixVer6data"
        Friend ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "garderio-" & Guid.NewGuid().ToString("N"))
        Friend ReadOnly Env As New Dictionary(Of String, String)

        Sub New(Optional release As Integer = 379893)
            Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
            Directory.CreateDirectory(Path.Combine(Dir, "MS_SQL_Server_2017/NativeClient/x64"))
            Directory.CreateDirectory(Path.Combine(Dir, "system32"))
            ' The native-client start's working directory "C:\", found relative to this folder.
            Directory.CreateDirectory(Path.Combine(Dir, "C:\"))
            For Each f In {"GardeRio.exe", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll",
                           "System.Runtime.CompilerServices.Unsafe.dll", "System.Numerics.Vectors.dll"}
                File.Copy(Path.Combine(bin, f), Path.Combine(Dir, f))
            Next
            For Each f In {"MS_SQL_Server_2017/SQLEXPR_x64_JPN.exe", "NDP452-KB2901907-x86-x64-AllOS-ENU", "VeltaTixSetup.exe",
                           "system32/cmd.exe", "system32/msiexec.exe"}
                File.Copy(Path.Combine(bin, "Installers.exe"), Path.Combine(Dir, f))
            Next
            File.WriteAllText(Path.Combine(Dir, "MS_SQL_Server_2017/NativeClient/x64/sqlncli.msi"), "")
            If release > 0 Then
                Dim key As String = Path.Combine(Dir, "registry/LocalMachine/software/microsoft/net framework setup/ndp/v4/full")
                Directory.CreateDirectory(key)
                File.WriteAllText(Path.Combine(key, "values.xml"), $"<values><value name=""Release"" type=""int"">{release}</value></values>")
            End If
            Env("PROCESSOR_ARCHITECTURE") = "AMD64"
            Env("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
            Env("ComSpec") = Path.Combine(Dir, "system32/cmd.exe")
            Env("MONO_IOMAP") = "all"
            Env("INSTALLERS_LOG") = Path.Combine(Dir, "installers.log")
            If Directory.Exists(InstanceDir) Then Directory.Delete(InstanceDir, True)
        End Sub

        ''' <summary>The stand-ins' log, one line per start: role and arguments.</summary>
        Friend ReadOnly Property Log As String()
            Get
                Dim p As String = Env("INSTALLERS_LOG")
                Return If(File.Exists(p), File.ReadAllLines(p), New String() {})
            End Get
        End Property

        ''' <summary>Runs GardeRio.exe and returns what it prints.</summary>
        Friend Function Query(args As String) As String
            Dim p As Process = Start("mono", "GardeRio.exe " & args, True)
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out
        End Function

        ''' <summary>
        ''' Runs GardeRio.exe on a private X display and returns its exit code. Every second the window
        ''' named click is clicked, or else Return is pressed, which dismisses a message box.
        ''' </summary>
        Friend Function Run(args As String, Optional click As String = "") As Integer
            File.WriteAllText(Path.Combine(Dir, "drive.sh"),
                """$@"" & pid=$!" & vbLf &
                "while kill -0 $pid; do sleep 1" & vbLf &
                "  if [ -z ""$CLICK"" ]; then xdotool key Return; else for w in $(xdotool search --name .); do" & vbLf &
                "    [ ""$(xdotool getwindowname $w)"" = ""$CLICK"" ] && xdotool mousemove --window $w 5 5 click 1; done; fi" & vbLf &
                "done 2>/dev/null" & vbLf &
                "wait $pid; echo $? > rc" & vbLf)
            Env("CLICK") = click
            Dim rc As String = Path.Combine(Dir, "rc")
            File.Delete(rc)
            ' A second try when no display could be had (xvfb-run -a races with another xvfb-run).
            For attempt As Integer = 1 To 2
                Using p As Process = Start("xvfb-run", "-a sh drive.sh mono GardeRio.exe " & args, False)
                    If Not p.WaitForExit(120000) Then p.Kill()
                End Using
                If File.Exists(rc) Then Return CInt(File.ReadAllText(rc).Trim())
            Next
            Return -1
        End Function

        Private Function Start(file As String, args As String, redirect As Boolean) As Process
            Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .WorkingDirectory = Dir, .RedirectStandardOutput = redirect}
            For Each pair In Env
                info.EnvironmentVariables(pair.Key) = pair.Value
            Next
            Return Process.Start(info)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(Dir, True)
            If Directory.Exists(InstanceDir) Then Directory.Delete(InstanceDir, True)
        End Sub
    End Class
End Namespace
