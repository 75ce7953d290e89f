''' <summary>
''' Declares two attributes that accept a string argument and store nothing.
''' </summary>
Class TestedBy
    Inherits System.Attribute

    Public Sub New(ceip As String)
    End Sub

End Class

Class ProductChannel
    Inherits System.Attribute

    Public Sub New(chn As String)
    End Sub
End Class
