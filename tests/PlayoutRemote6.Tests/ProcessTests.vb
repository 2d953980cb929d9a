Imports System.Threading
Imports GaldeLio.MyriadPlayoutRemote6
Imports Xunit

Public Class ProcessTests

    <Fact>
    Public Sub WaitForExitAsyncCompletesWhenTheProcessExitsAndALaterCancelIsHarmless()
        ' A command that sleeps half a second, through sh on Unix and PowerShell elsewhere, gives
        ' a process that exits by itself.
        Dim shortRun = If(Environment.OSVersion.Platform = PlatformID.Unix,
                          New ProcessStartInfo("sh", "-c ""sleep 0.5"""),
                          New ProcessStartInfo("powershell", "-NoProfile -Command Start-Sleep -Milliseconds 500"))
        shortRun.UseShellExecute = False
        Using process = Diagnostics.Process.Start(shortRun), cancel As New CancellationTokenSource()
            Dim waiting = process.WaitForExitAsync(cancel.Token)

            Assert.True(waiting.Wait(TimeSpan.FromSeconds(10)))
            ' Cancelling after the wait has finished must leave the task's status at
            ' RanToCompletion rather than turning it into Canceled.
            cancel.Cancel()

            Assert.Equal(TaskStatus.RanToCompletion, waiting.Status)
        End Using
    End Sub

End Class
