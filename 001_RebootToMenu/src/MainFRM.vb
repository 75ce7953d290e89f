''' <summary>
''' The tray program's main window. It stays hidden; the user sees its tray icon.
''' </summary>
Public Class MainFRM

    ''' <summary>
    ''' Set at start by ApplicationSupport: True once the Reboot-To service runs.
    ''' </summary>
    Public Shared installed As Boolean
    Private memory As MemoryManagement
    Private updateChecker As Updater

    Public Shared Function IsServiceInstalled() As Boolean
        For Each srv As ServiceProcess.ServiceController In ServiceProcess.ServiceController.GetServices()
            ' Service names are compared without regard to case, as the service manager does.
            If String.Equals(srv.ServiceName, "SF-Reboot-To", StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Sub MainFRM_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        memory = New MemoryManagement()
        ' Without the service the update check is one of the functions that are off.
        If installed Then
            updateChecker = New Updater(NotifyIcon, Me)
            updateChecker.Load()
        End If
    End Sub

    Private Sub MainFRM_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Hide()
    End Sub

    Private Sub MainFRM_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        memory.abort()
    End Sub

    Private Sub NotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon.DoubleClick
        If updateChecker IsNot Nothing Then updateChecker.DownloadToInstall()
    End Sub

End Class
