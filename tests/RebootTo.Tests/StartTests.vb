''' <summary>Both programs, started as processes of their own.</summary>
Public Class StartTests
    Inherits WithoutService

    <Theory>
    <InlineData("RebootToMenu.exe")>
    <InlineData("RebootToBCDEditor.exe")>
    Public Sub UninstallCloseEndsWithCode15(ByVal exe As String)
        Dim started = RunProgram(exe, "/uninstallclose")
        Assert.True(started.WaitForExit(30000))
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
            Assert.True(running.WaitForExit(30000))
            Assert.Equal(15, running.ExitCode)
            Assert.True(second.WaitForExit(30000))
        Finally
            If Not running.HasExited Then running.Kill()
        End Try
    End Sub
End Class
