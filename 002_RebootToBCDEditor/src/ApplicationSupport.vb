' Runs the Windows Forms app as one elevated instance. The constructor blocks in Run, which raises
' Startup. A launch without administrator rights relaunches itself through the elevation prompt
' and ends. Later launches are routed to StartupNextInstance in the running process, where
' /uninstallclose closes it with exit code 15.
Imports System.Management
Public Class ApplicationSupport
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
    Public Shared UHE As Long = 0
    Public Sub New(ByVal mainFrm As System.Windows.Forms.Form, ByVal args() As String)

        ' The form is hidden so nothing appears before Startup decides whether this process must
        ' relaunch elevated.
        MainForm = mainFrm
        MainForm.Visible = False
        MainForm.Hide()
        ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        IsSingleInstance = True
        EnableVisualStyles = True

        ' Run returns only at shutdown, so all later work happens in the event handlers.
        MyBase.Run(args)

    End Sub
    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        If e.CommandLine.Contains("/uninstallclose") Then
            Try
                Dim frm As Main = MainForm
            Finally
                Environment.Exit(15)
            End Try
        End If
        If Not IsAdmin() Then
            Dim p As New Process()
            With p.StartInfo
                .FileName = AppImage
                .Verb = "runas"
                Dim args As String = String.Empty
                For Each cli As String In e.CommandLine
                    ' Each original argument is wrapped in quotes, so /a and b c become  "/a" "b
                    ' c".
                    args &= " """ & cli & """"
                Next
                .Arguments = args
            End With
            Try
                ' This process ends whether or not the elevated copy started, including when the
                ' user declines the prompt.
                p.Start()
                End
            Catch ex As Exception
                End
            End Try
        End If
    End Sub
    Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        ' These arguments come from the new launch, so this exit closes the instance that was
        ' already running.
        If e.CommandLine.Contains("/uninstallclose") Then
            Try
                Dim frm As Main = MainForm
            Finally
                Environment.Exit(15)
            End Try
        Else
            MsgBox("Reboot-To BCD Edit Lite is already running. Please close all other instances of Reboot-To to continue.", MsgBoxStyle.Critical, "Reboot-To")
        End If
    End Sub
    Friend Shared Function IsAdmin() As Boolean

        Dim wi As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()
        Dim wp As New Security.Principal.WindowsPrincipal(wi)

        Return wp.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)

    End Function

    Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        ' The app keeps running after the message instead of shutting down.
        e.ExitApplication = False
        MsgBox(e.Exception.Message, MsgBoxStyle.Critical, "Reboot-To")
    End Sub
End Class
