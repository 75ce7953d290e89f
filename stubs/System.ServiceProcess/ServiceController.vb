' Stand-in for the Windows service manager (System.ServiceProcess), for machines without one.
' A service is a key under HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services whose ImagePath
' names its program; Start runs that program and keeps its process id in the key as ProcessId.
Imports Microsoft.Win32

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"
        Private ReadOnly _name As String

        Public Sub New(ByVal name As String)
            _name = name
        End Sub

        Public ReadOnly Property ServiceName As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Every subkey of Services becomes a service here, drivers included, whereas the real
        ''' GetServices leaves out device drivers.
        ''' </summary>
        Public Shared Function GetServices() As ServiceController()
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
                If key Is Nothing Then Return New ServiceController() {}
                Return Array.ConvertAll(key.GetSubKeyNames(), Function(n) New ServiceController(n))
            End Using
        End Function

        Private Function OpenKey(ByVal writable As Boolean) As RegistryKey
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & "\" & _name, writable)
            If key Is Nothing Then Throw New InvalidOperationException("Service " & _name & " was not found on computer '.'.")
            Return key
        End Function

        ''' <summary>
        ''' This is read anew on each call; the real Status keeps its value until Refresh is called.
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Using key As RegistryKey = OpenKey(False)
                    Dim pid As Object = key.GetValue("ProcessId")
                    If pid Is Nothing Then Return ServiceControllerStatus.Stopped
                    Try
                        If Not Diagnostics.Process.GetProcessById(CInt(pid)).HasExited Then Return ServiceControllerStatus.Running
                    Catch ex As ArgumentException
                    End Try
                    Return ServiceControllerStatus.Stopped
                End Using
            End Get
        End Property

        Public Sub Start()
            Using key As RegistryKey = OpenKey(True)
                Try
                    Dim p As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(CStr(key.GetValue("ImagePath"))) With {.UseShellExecute = False})
                    key.SetValue("ProcessId", p.Id)
                Catch ex As Exception
                    Throw New InvalidOperationException("Cannot start service " & _name & " on computer '.'.", ex)
                End Try
            End Using
        End Sub
    End Class

End Namespace
