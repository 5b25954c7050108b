Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports ZalteRo

Public Class ZalteRoProgressDialogTests
    ' Job 4: under Xvfb the dialog shows, runs TaskFunc, shows its reports, lets the cancel button
    ' set CancellationPending, keeps the task's error and closes itself.
    <Fact>
    Public Sub ShowsReportsKeepsTheErrorAndCloses()
        Dim dialog As ProgressDialog = Nothing
        Dim text As String = Nothing, value As Integer, maximum As Integer, cancelled As Boolean
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Try
                    ' With ShowExceptionMessage False, no message box holds the dialog open after
                    ' the task fails.
                    dialog = New ProgressDialog With {.SupportsCancel = True, .ShowExceptionMessage = False}
                    dialog.TaskFunc =
                        Async Function(progress)
                            ' ProcessedCount 40 exceeds TotalCount 10, so the bar is expected to
                            ' stop at 10.
                            progress.Report(New BackupProgressReport With {.TotalCount = 10, .ProcessedCount = 40, .Text = "処理中"})
                            ' The delay gives the reported values time to reach the label and the
                            ' bar before they are read.
                            Await Task.Delay(300)
                            text = dialog.messageLabel.Text
                            value = dialog.progressBar.Value
                            maximum = dialog.progressBar.Maximum
                            dialog.cancelBackupButton.PerformClick()
                            cancelled = dialog.CancellationPending()
                            ' This exception must end up in TaskException rather than leave
                            ' ShowDialog, which is why failure is expected to stay Nothing.
                            Throw New InvalidOperationException("失敗")
                        End Function
                    dialog.ShowDialog()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' If the dialog never closes, the join times out and the test fails instead of hanging.
        Assert.True(ui.Join(TimeSpan.FromSeconds(30)), "the dialog did not close")
        Assert.Null(failure)
        Assert.Equal("処理中", text)
        Assert.Equal(10, maximum)
        Assert.Equal(10, value) ' ProcessedCount is capped at TotalCount
        Assert.True(cancelled)
        Assert.Equal("失敗", dialog.TaskException.Message)
        Assert.False(dialog.Visible)
    End Sub
End Class
