Imports System.IO

''' <summary>
''' Framing for the service pipe: each string is a two-byte length, high byte first, then its
''' UTF-8 bytes.
''' </summary>
Public Class StreamString
    Private ioStream As Stream

    Public Sub New(ByVal ioStream As Stream)
        Me.ioStream = ioStream
    End Sub

    Public Function ReadString() As String
        ' ReadByte gives -1 at the end of the stream, so an end at the first byte makes len
        ' negative (-256 plus at most 255). An end after a nonzero first byte is caught by the
        ' read loop instead.
        Dim len As Integer = ioStream.ReadByte() * 256
        len += ioStream.ReadByte()
        If len < 0 Then Throw New EndOfStreamException()
        Dim inBuffer(len - 1) As Byte
        Dim read As Integer = 0
        While read < len
            ' Read may return fewer bytes than asked, so the loop gathers them until len bytes are
            ' in; 0 means the stream ended.
            Dim n As Integer = ioStream.Read(inBuffer, read, len - read)
            If n = 0 Then Throw New EndOfStreamException()
            read += n
        End While
        Return Text.Encoding.UTF8.GetString(inBuffer)
    End Function

    Public Function WriteString(ByVal outString As String) As Integer
        Dim outBuffer As Byte() = Text.Encoding.UTF8.GetBytes(outString)
        ' The length must fit in two bytes, so 70000 bytes of text send only the first 65535, and
        ' the result counts those plus 2.
        Dim len As Integer = Math.Min(outBuffer.Length, UShort.MaxValue)
        ioStream.WriteByte(CByte(len \ 256))
        ioStream.WriteByte(CByte(len And 255))
        ioStream.Write(outBuffer, 0, len)
        ioStream.Flush()
        Return len + 2
    End Function
End Class
