' Stand-in for the error report web server, for machines without it.
'   ReportServer.exe folder program
' serves /ErrorReports/ReportUploader.php on port 80 until it is ended: the form
' field "report" of each POST for that program is kept as a file in the folder, and the reply
' says what was stored; a report for another program is answered as unknown.
Imports System.Net

Module Program
    Sub Main(ByVal args As String())
        Dim folder As String = args(0)
        Dim program As String = args(1)
        IO.Directory.CreateDirectory(folder)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:80/ErrorReports/")
        listener.Start()
        Dim count As Integer = 0
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim reply As String
            If context.Request.Url.AbsolutePath <> "/ErrorReports/ReportUploader.php" Then
                context.Response.StatusCode = 404
                reply = "Not found."
            ElseIf context.Request.QueryString("program") <> program Then
                reply = "The program " & context.Request.QueryString("program") & " is unknown to this server."
            Else
                Dim body As String
                Using reader As New IO.StreamReader(context.Request.InputStream)
                    body = reader.ReadToEnd()
                End Using
                Dim report As String = ""
                For Each field As String In body.Split("&"c)
                    If field.StartsWith("report=") Then report = Uri.UnescapeDataString(field.Substring(7).Replace("+", " "))
                Next
                count += 1
                Dim file As String = IO.Path.Combine(folder, String.Format("report-{0:yyyyMMddHHmmss}-{1}.txt", DateTime.Now, count))
                IO.File.WriteAllText(file, report)
                reply = "Thank you: your error report was stored as " & IO.Path.GetFileName(file) & "."
            End If
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(reply)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub
End Module
