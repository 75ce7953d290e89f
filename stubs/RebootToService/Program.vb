' Stand-in for the Reboot-To Windows service "SF-Reboot-To", for machines without it.
'   RebootToService.exe /install [version [installer|arguments]]
' installs it into the service manager (its key and ImagePath) with the version and the package
' that it offers; started without arguments, it serves the pipe "SF-Reboot-To-OSInfo", one client
' after another, until it is ended.
Imports System.IO.Pipes
Imports Microsoft.Win32

Module Program
    Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\SF-Reboot-To"
    Const PipeName As String = "SF-Reboot-To-OSInfo"

    Sub Main(ByVal args As String())
        If args.Length > 0 AndAlso args(0) = "/install" Then
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceKey)
                key.SetValue("ImagePath", Reflection.Assembly.GetExecutingAssembly().Location)
                key.SetValue("Version", If(args.Length > 1, args(1), ""))
                key.SetValue("Package", If(args.Length > 2, args(2), ""))
                key.DeleteValue("ProcessId", False)
            End Using
            Return
        End If
        While True
            Using pipe As New NamedPipeServerStream(PipeName, PipeDirection.InOut, 1)
                pipe.WaitForConnection()
                Try
                    Serve(New StreamString(pipe))
                Catch ex As IO.IOException
                    ' The client went away mid-talk; the next one is served.
                End Try
            End Using
        End While
    End Sub

    Private Sub Serve(ByVal ss As StreamString)
        ss.WriteString(PipeName)
        If ss.ReadString() <> "Welcome" Then Return
        ss.WriteString("Welcome")
        Dim request As String = ss.ReadString()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServiceKey)
            Dim answer As String = CStr(key.GetValue(If(request = "QuerySoftwareUpdate", "Version", "Package"), ""))
            ss.WriteString(If(answer = "" OrElse (request <> "QuerySoftwareUpdate" AndAlso request <> "DownloadNewerVersion"), "error", answer))
        End Using
    End Sub
End Module
