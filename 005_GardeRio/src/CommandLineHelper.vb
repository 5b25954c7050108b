Imports System
Imports System.Windows.Forms

Module CommandLineHelper
    Function ParseCommandLineArg(ByVal arg As String, ByVal name As String) As String
        ' Ignores case, as "/name=" below; returns "", unlike Nothing, which means another switch.
        If arg.Equals("/" & name, StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If

        Dim eq = "/" & name & "="
        ' Ignores case; "/name=" alone also yields "".
        If arg.StartsWith(eq, StringComparison.OrdinalIgnoreCase) Then
            Return arg.Substring(eq.Length)
        End If

        Return Nothing
    End Function
End Module
