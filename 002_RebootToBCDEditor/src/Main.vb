''' <summary>
''' The BCD editor's main window.
''' </summary>
Public Class Main
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Text = "Reboot-To BCD Edit Lite"
    End Sub

End Class
