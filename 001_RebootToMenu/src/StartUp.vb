''' <summary>
''' The program's start: ApplicationSupport runs the tray program from its constructor.
''' </summary>
Public Module StartUp

    ''' <summary>
    ''' The path of the running program, which ApplicationSupport starts again elevated.
    ''' </summary>
    Friend ReadOnly Property AppImage As String
        Get
            Return Application.ExecutablePath
        End Get
    End Property

    <STAThread()> _
    Public Sub Main(ByVal args As String())
        Dim app As New ApplicationSupport(New MainFRM(), args)
    End Sub

End Module
