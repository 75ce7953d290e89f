' Hosts the hidden main form as a single-instance Windows Forms application and decides at startup
' whether this process keeps running. An /uninstallclose argument, on first or later launch, tears
' down the main form and exits. A process without administrator rights relaunches itself elevated
' and ends. An elevated one makes sure the Reboot-To service is running and records the outcome in
' MainFRM.installed. Unhandled exceptions are counted and shown in an ErrorDialog instead of
' ending the application.
Imports System.Security.Principal
Public Class ApplicationSupport
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Friend Sub New(ByVal mainFrm As Form, ByVal args As String())
        MyBase.MainForm = mainFrm
        MyBase.MainForm.Visible = False
        MyBase.MainForm.Hide()
        MyBase.ShutDownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        MyBase.IsSingleInstance = True
        MyBase.EnableVisualStyles = True
        ' Run blocks here: it raises Startup before the form appears and returns only after the
        ' main form closes, so every property above must be set first.
        MyBase.Run(args)
    End Sub

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        ' The notify icon is hidden and disposed before exiting so its tray icon is removed;
        ' Finally exits with code 15 even if this cleanup throws.
        If e.CommandLine.Contains("/uninstallclose") Then
            Try
                Dim aInstance As MainFRM = CType(Me.MainForm, MainFRM)
                aInstance.NotifyIcon.Visible = False
                aInstance.NotifyIcon.Dispose()
                aInstance.Close()
                aInstance.Dispose()
            Finally
                Environment.Exit(15)
            End Try
        End If
        ' Under UAC a non-elevated token fails this check, so AppImage is started with the runas
        ' verb, which asks for elevation. This instance ends either way, including when the prompt
        ' is declined and Start throws.
        If Not IsAdmin() Then
            Dim elevated As New Process()
            With elevated.StartInfo
                .FileName = AppImage
                .Verb = "runas"
                Dim args As String = String.Empty
                For Each cli As String In e.CommandLine
                    ' Each argument is quoted after a leading space, e.g. /a and /b give " "/a" "/b"".
                    args &= " """ & cli & """"
                Next
                .Arguments = args
            End With
            Try
                elevated.Start()
                End
            Catch ex As Exception
                End
            End Try
        Else
            If MainFRM.IsServiceInstalled() Then
                Try
                    Dim srv As New ServiceProcess.ServiceController("SF-Reboot-To")
                    ' Only a stopped service is started. Any failure, including a missing service,
                    ' leaves installed False, and the app loads with some functions disabled.
                    If srv.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        srv.Start()
                    End If
                    MainFRM.installed = True
                Catch ex2 As Exception
                    MainFRM.installed = False
                    MsgBox("The Reboot-To Service could not be started. Please re-install Reboot-To for all the features." & vbCrLf & "If you are still having difficulties please contact Northwind Tools @ support@northwind.example" & vbCrLf & vbCrLf & "Reboot-To is going to load without the service but some functions have been disabled.", MsgBoxStyle.Critical, "Reboot-To")
                End Try
            Else
                MainFRM.installed = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Because IsSingleInstance is set, a later launch passes its arguments here to the running
    ''' instance instead of starting another.
    ''' </summary>
    Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        If e.CommandLine.Contains("/uninstallclose") Then
            Try
                Dim aInstance As MainFRM = CType(Me.MainForm, MainFRM)
                aInstance.NotifyIcon.Visible = False
                aInstance.NotifyIcon.Dispose()
                aInstance.Close()
                aInstance.Dispose()
            Finally
                Environment.Exit(15)
            End Try
        Else
            MsgBox("Reboot-To is already running. Please close all other instances of Reboot-To to continue.", MsgBoxStyle.Critical, "Reboot-To")
        End If
    End Sub

    Friend Shared Function IsAdmin() As Boolean
        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent
        Dim p As New WindowsPrincipal(id)
        Return p.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Shared UHE As Long = 0

    Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        UHE += 1
        Dim x As New ErrorDialog()
        x.errstr = e.Exception.Message & vbCrLf & "This error is unknown and may cause the application to be unstable."
        x.err = 900
        x.ex = e.Exception
        x.TopMost = True
        x.ShowDialog()
        x.Close()
        x.Dispose()
        GC.Collect()
        ' Keeps the application running after the dialog closes; UHE counts how many unhandled
        ' exceptions have reached this handler.
        e.ExitApplication = False
    End Sub
End Class
