''' <summary>
''' Starts child processes and waits for them.
''' </summary>
Friend Class ProcessService

    ''' <summary>
    ''' Exit code and standard output of a finished process.
    ''' </summary>
    Public Class ExecutedResult
        Public Property ExitCode As Integer
        Public Property OutputData As String
    End Class

    ''' <summary>
    ''' Runs the program, reading its standard output, and waits for it to end.
    ''' </summary>
    Public Overridable Function Execute(fileName As String, arguments As String) As ExecutedResult
        Dim startInfo As New ProcessStartInfo(fileName, arguments) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True
        }
        Using process = System.Diagnostics.Process.Start(startInfo)
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return New ExecutedResult With {.ExitCode = process.ExitCode, .OutputData = output}
        End Using
    End Function

    Public Overridable Function ExecuteAsync(fileName As String, arguments As String) As Task(Of Integer)
        Return ExecuteAsync(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Runs the program without blocking the caller and gives its exit code.
    ''' </summary>
    Public Overridable Function ExecuteAsync(startInfo As ProcessStartInfo) As Task(Of Integer)
        Return Task.Run(Function()
                            Using process = System.Diagnostics.Process.Start(startInfo)
                                process.WaitForExit()
                                Return process.ExitCode
                            End Using
                        End Function)
    End Function

End Class
