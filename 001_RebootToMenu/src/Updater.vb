Imports System.IO.Pipes

''' <summary>
''' Polls a local named-pipe service for software update status and reports the result through a
''' tray icon. Pipe calls run on worker threads, and their results are marshalled back to the owning
''' form.
''' </summary>
Public Class Updater
    Public Delegate Sub UpdateMenuCallback(ByVal status As Boolean, ByVal status_string As String)
    ''' <summary>
    ''' Set only by the tray constructor, from the registry. When False, check_now returns without
    ''' contacting the service.
    ''' </summary>
    Private _update As Boolean
    Private _Calling_Form As Form
    Public regKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\System Functions\Reboot-To"


    Private notifyicon As NotifyIcon
    Sub New(ByVal notify_icon As NotifyIcon, ByVal frm As Form)
        notifyicon = notify_icon
        _Calling_Form = frm
        ' If the named value is absent, the default False is returned. If the whole key is absent,
        ' Nothing is returned, which converts to False. Either way no watcher thread starts.
        _update = My.Computer.Registry.GetValue(regKey, "UpdateChecker", False)
        If _update = True Then LoadThread()
    End Sub
    ''' <summary>
    ''' This form-only constructor leaves _update False and notifyicon unset.
    ''' </summary>
    Sub New(ByVal frm As Form)
        _Calling_Form = frm
    End Sub
    Public Sub check_now()
        If _update = True Then

            Dim status_checker As String = ConnectServer()
            Dim is_error As Boolean = False
            Dim isCurrent As Boolean = False
            ' Error replies start with "Error:", and an equal version is reported as "current".
            ' "current" means nothing is shown, an error shows an error balloon, and anything else
            ' shows an info balloon.
            If status_checker.Contains("Error") Then is_error = True
            If status_checker.Contains("current") Then isCurrent = True
            If isCurrent = False Then
                If is_error = True Then
                    ' Invoke runs UpdateMenu on the form's UI thread and blocks until it returns,
                    ' because the tray icon belongs to that thread.
                    _Calling_Form.Invoke(New UpdateMenuCallback(AddressOf UpdateMenu), New Object() {True, status_checker})
                Else
                    _Calling_Form.Invoke(New UpdateMenuCallback(AddressOf UpdateMenu), New Object() {False, status_checker})
                End If
            End If
        End If
    End Sub
    Public Sub DownloadToInstall()
        Try
            Dim received_package As String = ConnectDownloadPackage()
            ' The service reply is expected as "installerPath|arguments". A reply without "|",
            ' such as an error message, makes index 1 throw, and the catch below reports it.
            Dim package_parts = received_package.Split("|")
            Dim installer = package_parts(0)
            Dim arguments = package_parts(1)

            Dim start As New Process()
            With start.StartInfo
                .FileName = installer
                .Arguments = arguments
                .UseShellExecute = True
                ' With UseShellExecute True, the "runas" verb requests elevation before the
                ' installer starts.
                .Verb = "runas"
            End With
            start.Start()
        Catch ex As Exception
            MsgBox("The update package could not be started." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Reboot-To")
        End Try
    End Sub
    Public upthr As Threading.Thread
    Public Sub Load()
        upthr = New Threading.Thread(AddressOf main_updater)
        upthr.Name = "Updater-Thread"
        ' A foreground thread keeps the process alive until the single check finishes.
        upthr.IsBackground = False
        upthr.SetApartmentState(Threading.ApartmentState.MTA)
        upthr.Start()
    End Sub
    Public Sub main_updater()
        Call check_now()
        upthr.Abort()
    End Sub
    Public thr As Threading.Thread
    Public Sub LoadThread()
        ' main_loop keeps cycling only while i is 0, so setting i to any other value stops it
        ' after the current wait.
        i = 0
        thr = New Threading.Thread(AddressOf main_loop)
        thr.Name = "Watcher-Updates"
        ' As a background thread, it does not keep the process alive on exit.
        thr.IsBackground = True
        thr.SetApartmentState(Threading.ApartmentState.STA)
        thr.Start()
    End Sub
    Public i As Integer

    ''' <summary>
    ''' Returns the Hours component of date1 minus date2, not total hours. A date1 still at its
    ''' default midnight value gives "0". For example, 10:00 to 15:00:02 gives 5, and a 29-hour gap
    ''' also gives 5.
    ''' </summary>
    Private Function get_time_taken() As String
        Dim time_taken As String = String.Empty
        Dim elapsed As System.TimeSpan = date1 - date2
        If date1 = #12:00:00 AM# Then
            time_taken = "0"
        Else
            time_taken = elapsed.Hours
        End If
        Return (time_taken)
    End Function

    Private Sub main_loop()

        While i = 0

            If i = 1 Then
                Exit Sub

            End If


            ' Each cycle restarts the interval from now. A date1 left over from the previous cycle
            ' is earlier than this, so the first difference is not positive and the wait
            ' continues.
            date2 = DateAndTime.Now
            Dim hours_taken As Integer = CInt(get_time_taken())
            ' Polls every 2.5 seconds until the hour component reaches 5, then runs one update
            ' check.
            While hours_taken < 5

                ' Passing True makes GetTotalMemory wait for a garbage collection before it
                ' returns.
                tot += GC.GetTotalMemory(True)
                date1 = DateAndTime.Now
                hours_taken = CInt(get_time_taken())
                Threading.Thread.Sleep(2500)
            End While
            'my process callback is here
            LoadUpdater()
        End While
    End Sub
    Public date1 As Date
    Public date2 As Date
    Public tot As Long
    ''' <summary>
    ''' status True means an error text. Error text is shown with the error icon and is not given
    ''' the download hint.
    ''' </summary>
    Public Sub UpdateMenu(ByVal status As Boolean, ByVal status_string As String)
        If status = True Then
            notifyicon.BalloonTipText = status_string
            notifyicon.ShowBalloonTip(50000, "Reboot-To Update.", status_string, ToolTipIcon.Error)
        Else
            ' The beta/higher-version message contains "beta", so it is shown as plain
            ' information. Only other non-error texts add the download line to the icon tooltip,
            ' once, and add the double-click hint.
            If status_string.ToLower.Contains("beta") = False Then
                If Not notifyicon.Text.Contains("There is a package ready to be downloaded.") Then notifyicon.Text = notifyicon.Text & vbCrLf & "There is a package ready to be downloaded."
                status_string = status_string & vbCrLf & "Double click the icon to update now."
                notifyicon.ShowBalloonTip(50000, "Reboot-To Update.", status_string, ToolTipIcon.Info)
            Else
                notifyicon.ShowBalloonTip(50000, "Reboot-To Update.", status_string, ToolTipIcon.Info)
            End If
            notifyicon.BalloonTipText = status_string

        End If
    End Sub

    ''' <summary>
    ''' Same classification as check_now, but without the _update gate, because it is reached only
    ''' from the watcher loop.
    ''' </summary>
    Private Sub LoadUpdater()
        Dim status_checker As String = ConnectServer()
        Dim is_error As Boolean = False
        Dim isCurrent As Boolean = False
        If status_checker.Contains("Error") Then is_error = True
        If status_checker.Contains("current") Then isCurrent = True
        If isCurrent = False Then
            If is_error = True Then
                _Calling_Form.Invoke(New UpdateMenuCallback(AddressOf UpdateMenu), New Object() {True, status_checker})
            Else
                _Calling_Form.Invoke(New UpdateMenuCallback(AddressOf UpdateMenu), New Object() {False, status_checker})
            End If
        End If

    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function ConnectServer() As String
        ' Connects to the pipe on the local machine. Impersonation level lets the server act with
        ' the client's identity.
        Dim pipeClient As New NamedPipeClientStream(".", _
                                                    "SF-Reboot-To-OSInfo", _
                                                    PipeDirection.InOut, _
                                                    PipeOptions.None, _
                                                    System.Security.Principal.TokenImpersonationLevel.Impersonation)

        Dim return_msg As String = "Error: The Reboot-To service is not ready for this request."
        Try
            ' Waits at most 500 ms. If no server is listening, an exception is thrown, and the
            ' catch turns it into the not-ready message.
            pipeClient.Connect(500)
            Dim ss As StreamString = New StreamString(pipeClient)
            ' Validate the server's signature string. 
            If (ss.ReadString() = "SF-Reboot-To-OSInfo") Then

                ' Handshake order matters: the server's signature is read first, then "Welcome" is
                ' sent and one reply is read and discarded, and only then is the command sent.
                ss.WriteString("Welcome")
                ss.ReadString()

                ss.WriteString("QuerySoftwareUpdate")
                Dim newestVersion As String = ss.ReadString()
                Dim myVersion As New Version(My.Application.Info.Version.Build, My.Application.Info.Version.Revision)
                If newestVersion = "error" Then
                    return_msg = "Error: There was a problem connecting to the System Functions Update Server. Please try again later."
                ElseIf myVersion < New Version(newestVersion) Then
                    return_msg = "There is an update package ready to download."
                ElseIf myVersion > New Version(newestVersion) Then
                    return_msg = "You do not need to update your software because you are using a beta\ higher version than what is offered on the System Functions Update Server."
                ElseIf myVersion = New Version(newestVersion) Then
                    return_msg = "current"
                End If

                pipeClient.Close()
                Return return_msg

            End If
            pipeClient.Close()
            Return "Error: The Reboot-To service is not ready for this request."
        Catch ex As Exception
            pipeClient.Close()
            Return "Error: The Reboot-To service is not ready for this request."
        End Try
        Return return_msg


    End Function
    Public Function ConnectDownloadPackage() As String
        Dim pipeClient As New NamedPipeClientStream(".", _
                                                    "SF-Reboot-To-OSInfo", _
                                                    PipeDirection.InOut, _
                                                    PipeOptions.None, _
                                                    System.Security.Principal.TokenImpersonationLevel.Impersonation)

        Dim return_msg As String = "Error: The Reboot-To service is not ready for this request."
        Try
            pipeClient.Connect(500)
            Dim ss As StreamString = New StreamString(pipeClient)
            ' Validate the server's signature string. 
            If (ss.ReadString() = "SF-Reboot-To-OSInfo") Then

                ss.WriteString("Welcome")
                ss.ReadString()

                ' Uses the same handshake as ConnectServer, then returns the service's raw reply
                ' unchanged for DownloadToInstall to split.
                ss.WriteString("DownloadNewerVersion")
                Dim newestVersion As String = ss.ReadString()


                pipeClient.Close()
                Return newestVersion

            End If
            pipeClient.Close()
            Return "Error: The Reboot-To service is not ready for this request."
        Catch ex As Exception
            pipeClient.Close()
            Return "Error: The Reboot-To service is not ready for this request."
        End Try
        Return return_msg
    End Function
End Class
