' Stand-in for Windows' netsh.exe, firewall part only: "advfirewall firewall add rule name=...
' key=value..." and "advfirewall firewall del rule name=...". The rules are lines of a text file:
' NETSH_RULES_FILE, else firewall-rules.txt beside this program. Exit code 0 on success, 1 when
' nothing matches or the command is not known, as netsh does.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        Dim rulesFile = Environment.GetEnvironmentVariable("NETSH_RULES_FILE")
        If String.IsNullOrEmpty(rulesFile) Then rulesFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firewall-rules.txt")

        If args.Length < 4 OrElse Not (args(0).ToLowerInvariant() = "advfirewall" AndAlso args(1).ToLowerInvariant() = "firewall" AndAlso args(3).ToLowerInvariant() = "rule") Then
            Console.WriteLine("The following command was not found: " & String.Join(" ", args))
            Return 1
        End If

        ' key=value pairs, keys in lower case; "name" is required by add and del.
        Dim options As New List(Of KeyValuePair(Of String, String))
        For Each arg In args.Skip(4)
            Dim i = arg.IndexOf("="c)
            If i > 0 Then options.Add(New KeyValuePair(Of String, String)(arg.Substring(0, i).ToLowerInvariant(), arg.Substring(i + 1)))
        Next
        Dim name = options.Where(Function(o) o.Key = "name").Select(Function(o) o.Value).FirstOrDefault()
        If name Is Nothing Then
            Console.WriteLine("A 'name' value is required.")
            Return 1
        End If

        Dim rules = If(File.Exists(rulesFile), File.ReadAllLines(rulesFile).ToList(), New List(Of String))
        Select Case args(2).ToLowerInvariant()
            Case "add"
                rules.Add(String.Join(vbTab, options.Select(Function(o) o.Key & "=" & o.Value)))
                File.WriteAllLines(rulesFile, rules)
                Console.WriteLine("Ok.")
                Return 0
            Case "delete", "del"
                Dim kept = rules.Where(Function(r) Not r.Split(ChrW(9)).Contains("name=" & name)).ToList()
                If kept.Count = rules.Count Then
                    Console.WriteLine("No rules match the specified criteria.")
                    Return 1
                End If
                File.WriteAllLines(rulesFile, kept)
                Console.WriteLine($"Deleted {rules.Count - kept.Count} rule(s).")
                Console.WriteLine("Ok.")
                Return 0
            Case Else
                Console.WriteLine("The following command was not found: " & String.Join(" ", args))
                Return 1
        End Select
    End Function

End Module
