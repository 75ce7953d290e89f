Imports Reboot_To_Menu

''' <summary>"Send error report..." from the dialog of an unhandled error, against the report server stand-in.</summary>
Public Class ReportTests
    Inherits WithoutService

    ''' <summary>
    ''' The path is only generated here; the server gets it as its first argument, and the test
    ''' later reads the single file found in it.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private server As Process

    Public Overrides Sub Dispose()
        ' The server is killed only if it is still running, and before the base class removes the
        ' service and settings.
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
        MyBase.Dispose()
    End Sub

    Private Sub StartServer(ByVal program As String)
        server = RunProgram("ReportServer.exe", folder, program)
        Assert.NotNull(WaitFor(Function()
                                   Using client As New Net.Sockets.TcpClient()
                                       Return If(client.ConnectAsync("127.0.0.1", 80).Wait(500), client, Nothing)
                                   End Using
                               End Function))
    End Sub

    ''' <summary>Starts the tray program with a harmless mistake and sends the report from its error dialog.</summary>
    Private Function SendReport() As ErrorDialog
        InstallService("5.0", "", "maybe")
        StartInProcess(AddressOf StartUp.Main)
        Dim dialog = OpenForm(Of ErrorDialog)()
        Threading.Thread.Sleep(500)
        ' BeginInvoke returns at once, so the test thread stays free to find and answer the
        ' message box that the send leads to.
        dialog.BeginInvoke(New Action(Sub() dialog.btn_send.PerformClick()))
        Return dialog
    End Function

    <Fact>
    Public Sub ReportIsKeptByTheServerAndItsReplyShown()
        If Isolated() Then Return
        StartServer("RebootTo")
        Dim dialog = SendReport()
        Dim box = MessageBoxForm(120)
        ' The box's private alert_type tells a success (Information) from a failure (Error).
        Assert.Equal("Information", Field(box, "alert_type").ToString())
        Assert.Contains("stored", Answer(box))
        Assert.NotNull(WaitFor(Function() If(dialog.IsDisposed, dialog, Nothing)))
        ' Once the box is answered, the dialog closes itself with DialogResult.Ignore.
        Assert.Equal(DialogResult.Ignore, dialog.DialogResult)
        ' Exactly one report file must exist, holding the exception's message and stack trace and
        ' a loaded images section.
        Dim report As String = IO.File.ReadAllText(IO.Directory.GetFiles(folder).Single())
        Assert.Contains(dialog.ex.Message, report)
        Assert.Contains(dialog.ex.StackTrace, report)
        Assert.Contains("====== Loaded Images ======" & vbCrLf, report)
        Assert.Contains("libuser32.so", report)
    End Sub

    <Fact>
    Public Sub ServerThatDoesNotKnowTheProgramIsShownAsAnError()
        If Isolated() Then Return
        ' The server is started for another program name, so its reply must be an error that
        ' mentions "unknown".
        StartServer("OtherProgram")
        SendReport()
        Dim box = MessageBoxForm(120)
        Assert.Equal("Error", Field(box, "alert_type").ToString())
        Assert.Contains("unknown", Answer(box))
    End Sub

    <Fact>
    Public Sub WithoutServerTheFailureIsShownAndTheDialogCloses()
        If Isolated() Then Return
        ' With no server started nothing listens on the port, yet the dialog still closes with
        ' Ignore.
        Dim dialog = SendReport()
        Dim box = MessageBoxForm(120)
        Assert.Equal("Error", Field(box, "alert_type").ToString())
        Answer(box)
        Assert.NotNull(WaitFor(Function() If(dialog.IsDisposed, dialog, Nothing)))
        Assert.Equal(DialogResult.Ignore, dialog.DialogResult)
    End Sub
End Class
