Imports Reboot_To_BCDEditor

Public Class EditorTests
    <Fact>
    Public Sub StartsAndShowsItsWindow()
        ' In the test runner, Isolated reruns this test in a child process and returns True once
        ' it passed; the body below runs only in that child.
        If Isolated() Then Return
        Dim program = StartInProcess(AddressOf StartUp.Main)
        ' Only a visible Main counts, so the wait lasts until the form is actually shown.
        Dim main = WaitFor(Function() Application.OpenForms.OfType(Of Main)().FirstOrDefault(Function(x) x.Visible))
        Assert.NotNull(main)
        Assert.Equal("Reboot-To BCD Edit Lite", main.Text)
        CloseForm(main, program)
    End Sub

    <Fact>
    Public Sub SecondStartIsRefusedByTheRunningCopy()
        If Isolated() Then Return
        Assert.Contains("BCD Edit Lite is already running", SecondStartMessage(Of Main)(AddressOf StartUp.Main, "RebootToBCDEditor.exe"))
    End Sub
End Class
