''' <summary>Both programs, started as processes of their own.</summary>
Public Class StartTests
    Inherits WithoutService
    ' Under Mono an exit right after the single-instance listener starts may wait 40 s for the finalizer.
    Private Const ExitWait As Integer = 90000

    <Theory>
    <InlineData("RebootToMenu.exe")>
    <InlineData("RebootToBCDEditor.exe")>
    Public Sub UninstallCloseEndsWithCode15(ByVal exe As String)
        Dim started = RunProgram(exe, "/uninstallclose")
        Assert.True(started.WaitForExit(ExitWait))
        Assert.Equal(15, started.ExitCode)
    End Sub

    <Theory>
    <InlineData("RebootToMenu.exe")>
    <InlineData("RebootToBCDEditor.exe")>
    Public Sub RunningCopyEndsWithCode15OnASecondUninstallClose(ByVal exe As String)
        Dim running = RunProgram(exe)
        Try
            Threading.Thread.Sleep(6000)
            Dim second = RunProgram(exe, "/uninstallclose")
            Assert.True(running.WaitForExit(ExitWait))
            Assert.Equal(15, running.ExitCode)
            Assert.True(second.WaitForExit(ExitWait))
        Finally
            If Not running.HasExited Then running.Kill()
        End Try
    End Sub
End Class
