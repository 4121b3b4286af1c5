' Stand-in for the vendor's download site, which can't be reached from here: a console program that
' serves a folder of files over HTTP on a loopback port (plain HTTP/1.1, one request a connection) and answers 404 for a file it lacks.
' The updater reaches it through the http_proxy environment variable, so a request's path is the
' site's own path (/DownloadFiles/DTalkerDict/...), looked up below the folder.
' Usage: Site.exe FOLDER PORT
Public Module Site

    Sub Main(ByVal args() As String)
        Serve(args(0), CInt(args(1)))
    End Sub

    ' Answers requests, one at a time, until the process ends.
    Public Sub Serve(ByVal folder As String, ByVal port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                If requestLine Is Nothing Then Continue Do
                Dim target As String = requestLine.Split(" "c)(1)
                While reader.ReadLine() <> ""
                End While
                Dim sitePath As String = New Uri(New Uri("http://site/"), target).AbsolutePath
                Dim fileName As String = Path.Combine(folder, Uri.UnescapeDataString(sitePath).TrimStart("/"c))
                Dim status As String = "404 Not Found"
                Dim content() As Byte = {}
                If File.Exists(fileName) Then
                    status = "200 OK"
                    content = File.ReadAllBytes(fileName)
                End If
                Dim header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(header, 0, header.Length)
                stream.Write(content, 0, content.Length)
            End Using
        Loop
    End Sub

End Module
