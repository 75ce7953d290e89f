Imports System.Runtime.InteropServices
Imports Reboot_To_Menu

Public Class ErrorDialogTests
    Inherits WithoutService

    <DllImport("user32.dll")>
    Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function GetMenuItemCount(ByVal hMenu As IntPtr) As Integer
    End Function

    <Fact>
    Public Sub UnhandledErrorOpensTheDialogThatOnlyOkCloses()
        If Isolated() Then Return
        ' A harmless mistake: an update check setting that isn't a boolean.
        InstallService("5.0", "", "maybe")
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Dim dialog = OpenForm(Of ErrorDialog)()
        Threading.Thread.Sleep(500)
        ' The label starts with the exception's message and ends with its code; with code 900 the
        ' report button shows, while with code 1 (OtherCodesOfferNoReport) it stays hidden.
        Assert.StartsWith("Error: Conversion from string ""maybe""", dialog.Label1.Text)
        Assert.EndsWith("Code: 900", dialog.Label1.Text)
        Assert.True(dialog.btn_send.Visible)
        ' The dialog's system menu must hold 5 items; the handle is read through Invoke on the
        ' dialog's own thread.
        Assert.Equal(5, GetMenuItemCount(GetSystemMenu(CType(dialog.Invoke(Function() dialog.Handle), IntPtr), False)))
        dialog.Invoke(Sub() dialog.Close())
        ' Close alone is refused: the dialog stays visible.
        Assert.True(dialog.Visible)
        ' Only the OK button, Button1, ends the dialog, and the wait below requires it to be
        ' disposed.
        dialog.Invoke(Sub() dialog.Button1.PerformClick())
        Assert.NotNull(WaitFor(Function() If(dialog.IsDisposed, dialog, Nothing)))
        Threading.Thread.Sleep(1000)
        ' After the error the program keeps running, with its tray icon shown.
        Assert.True(program.IsAlive)
        Assert.True(OpenForm(Of MainFRM)().NotifyIcon.Visible)
    End Sub

    <Fact>
    Public Sub OtherCodesOfferNoReport()
        If Isolated() Then Return
        Dim dialog As New ErrorDialog With {.errstr = "other", .err = 1}
        dialog.Show()
        Assert.EndsWith("Code: 1", dialog.Label1.Text)
        Assert.False(dialog.btn_send.Visible)
    End Sub

    <Fact>
    Public Sub MemoryIsCleanedWhileTheProgramRunsAndStopsWithIt()
        If Isolated() Then Return
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Dim main = OpenForm(Of MainFRM)()
        ' Reads the cleaner thread by reflection, through MainFRM's private memory field and then
        ' that object's thr field.
        Dim cleaner = CType(Field(Field(main, "memory"), "thr"), Threading.Thread)
        ' After 16.5 s the thread must still be running, so it doesn't end on its own within that
        ' time.
        Threading.Thread.Sleep(16500)
        Assert.True(cleaner.IsAlive)
        Assert.True(program.IsAlive)
        CloseForm(main, program)
        ' CloseForm has already joined the program thread, so closing the main form must also have
        ' ended the cleaner.
        Assert.False(cleaner.IsAlive)
    End Sub
End Class
