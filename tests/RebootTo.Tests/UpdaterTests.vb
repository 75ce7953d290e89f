Imports Reboot_To_Menu

''' <summary>The Reboot-To service and the update check through it, from the tray program's start.</summary>
Public Class UpdaterTests
    Inherits WithoutService

    <Fact>
    Public Sub StoppedServiceIsStartedAndAnswers()
        If Isolated() Then Return
        ' The start must bring the installed service to Running and set installed to True;
        ' ConnectServer then answers "current" for version 5.0.
        InstallService("5.0", "", False)
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Dim main = OpenForm(Of MainFRM)()
        Assert.True(MainFRM.installed)
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, New ServiceProcess.ServiceController("SF-Reboot-To").Status)
        Assert.Equal("current", New Updater(main).ConnectServer())
    End Sub

    <Theory>
    <InlineData("5.6", "There is an update package ready to download." & vbCrLf & "Double click the icon to update now.")>
    <InlineData("10.0", "There is an update package ready to download.")>
    <InlineData("5.0", "")>
    <InlineData("4.9", "You do not need to update your software because you are using a beta")>
    <InlineData("", "Error: There was a problem connecting to the System Functions Update Server.")>
    <InlineData("silent", "Error: The Reboot-To service is not ready for this request.")>
    Public Sub CheckShowsWhatTheServiceOffers(ByVal version As String, ByVal balloon As String)
        ' In the child, Harness.Main picks the InlineData row whose first value follows the test
        ' name, so the version is appended in quotes.
        If Isolated(test:=NameOf(CheckShowsWhatTheServiceOffers) & " """ & version & """") Then Return
        InstallService(version, "", True)
        ' A service whose program runs but doesn't answer.
        If version = "silent" Then Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\" & ServiceKey, "ImagePath", "/bin/true")
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Dim main = OpenForm(Of MainFRM)()
        ' Four seconds for the check at start to set the balloon; for "5.0" the expected text is
        ' empty, so StartsWith passes on any balloon.
        Threading.Thread.Sleep(4000)
        Assert.StartsWith(balloon, main.NotifyIcon.BalloonTipText)
        ' The watcher's check, five hours on, finds the same; the tray text says it once.
        GetType(Updater).GetMethod("LoadUpdater", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Field(main, "updateChecker"), Nothing)
        ' Only the rows whose balloon starts with "There is" (5.6 and 10.0) add the package line,
        ' and after the second check it must appear once.
        Assert.Equal(If(balloon.StartsWith("There is"), "Reboot-To" & vbCrLf & "There is a package ready to be downloaded.", "Reboot-To"), main.NotifyIcon.Text)
    End Sub

    <Fact>
    Public Sub DoubleClickRunsTheInstallerWithItsArguments()
        If Isolated() Then Return
        Dim installer As String = IO.Path.GetFullPath("installer.sh")
        Dim ran As String = IO.Path.GetFullPath("installer.ran")
        ' The old marker is deleted so that an earlier run can't satisfy the wait below.
        IO.File.Delete(ran)
        IO.File.WriteAllText(installer, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & ran & """" & vbLf)
        Process.Start("chmod", "+x """ & installer & """").WaitForExit()
        ' The package is given as path|arguments, and only the part after the bar must reach the
        ' script as its arguments.
        InstallService("5.6", installer & "|/quiet /norestart", True)
        Dim program = StartInProcess(AddressOf StartUp.Main)
        Dim main = OpenForm(Of MainFRM)()
        ' The wait lasts until the balloon offers the double click, which means the package is
        ' known.
        Assert.NotNull(WaitFor(Function() If(main.NotifyIcon.BalloonTipText.Contains("Double click"), main, Nothing)))
        ' OnDoubleClick is not public, so it is invoked by reflection on the form's thread to
        ' raise the tray icon's double click.
        main.Invoke(Sub() GetType(NotifyIcon).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main.NotifyIcon, {EventArgs.Empty}))
        Assert.NotNull(WaitFor(Function() If(IO.File.Exists(ran), ran, Nothing)))
        ' The file can exist before echo has finished writing it; half a second lets the write
        ' complete.
        Threading.Thread.Sleep(500)
        Assert.Equal("/quiet /norestart", IO.File.ReadAllText(ran).Trim())
    End Sub
End Class
