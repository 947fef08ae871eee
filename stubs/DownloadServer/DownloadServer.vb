'Stand-in for the mod's download server (downloads.example), which can't be had here: a small HTTP
'server on 127.0.0.1 that serves the files of the folder it is given, by the path of the requested
'URL, and 404 for what is not there. The program reaches it through its proxy setting (http_proxy).
Public Module DownloadServer
    'DownloadServer.exe FOLDER PORT
    Sub Main(ByVal args As String())
        Start(args(0), CInt(args(1)))
        Console.WriteLine("Serving " & args(0) & " on 127.0.0.1:" & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal folder As String, ByVal port As Integer) As Net.Sockets.TcpListener
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                        Try
                            Serve(client, folder)
                        Catch ex As Exception
                            'A broken request ends its own connection only.
                        End Try
                    Loop
                Catch ex As Net.Sockets.SocketException
                    'The listener was stopped.
                End Try
            End Sub)
        accept.IsBackground = True
        accept.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal client As Net.Sockets.TcpClient, ByVal folder As String)
        Using client
            Dim stream As IO.Stream = client.GetStream()
            Dim reader As New IO.StreamReader(stream)
            'A proxy request names the whole URL ("GET http://host/path HTTP/1.1"), a plain one its path.
            Dim target As String = reader.ReadLine().Split(" "c)(1)
            Do While reader.ReadLine() <> ""
            Loop
            Dim path As String = Uri.UnescapeDataString(New Uri(New Uri("http://127.0.0.1/"), target).AbsolutePath)
            Dim fileName As String = IO.Path.Combine(folder, path.TrimStart("/"c))
            Dim body As Byte() = {}
            Dim status As String = "404 Not Found"
            If IO.File.Exists(fileName) Then
                body = IO.File.ReadAllBytes(fileName)
                status = "200 OK"
            End If
            Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub
End Module
