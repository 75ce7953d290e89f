Imports Microsoft.Win32
Imports Reboot_To_Menu

Public Class MenuTests
    Inherits WithoutService

    <Fact>
    Public Sub StartsHiddenWithItsTrayIconWithoutTheService()
        If Isolated() Then Return
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Dim main = OpenForm(Of MainFRM)()
        Assert.NotNull(main)
        ' A second's wait lets a late Show take effect before the form is required to be hidden.
        Threading.Thread.Sleep(1000)
        Assert.False(main.Visible)
        Assert.True(main.NotifyIcon.Visible)
        Assert.Equal("Reboot-To", main.NotifyIcon.Text)
        Assert.False(MainFRM.installed)
        ' Without the service, installed is False and no message box opens within one second.
        Assert.Null(MessageBoxForm(1))
        CloseForm(main, program)
    End Sub

    <Fact>
    Public Sub ServiceThatCannotStartIsReported()
        If Isolated() Then Return
        ' The service entry points to a program that doesn't exist while installed is forced to
        ' True, so the start must report the failure and reset installed to False.
        Registry.SetValue("HKEY_LOCAL_MACHINE\" & ServiceKey, "ImagePath", "/nonexistent/RebootToService.exe")
        MainFRM.installed = True
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Assert.Contains("could not be started", Answer(MessageBoxForm()))
        Dim main = OpenForm(Of MainFRM)()
        Assert.False(MainFRM.installed)
        CloseForm(main, program)
    End Sub

    <Fact>
    Public Sub SecondStartIsRefusedByTheRunningCopy()
        If Isolated() Then Return
        Assert.Contains("already running", SecondStartMessage(Of MainFRM)(AddressOf StartUp.Main, "RebootToMenu.exe"))
    End Sub
End Class
