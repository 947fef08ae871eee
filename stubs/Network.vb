'Stand-in for one member, My.Computer.Network.DownloadFile, compiled into the program by its .vbproj.
'Mono's own does not create the destination folder, and with showUI True it throws in its progress
'dialog. This one creates the folder and downloads with the same address, file, credentials, timeout
'and overwrite, without a progress dialog.
Namespace My
    Partial Friend Class MyComputer
        Private ReadOnly m_Network As New Network

        Public Shadows ReadOnly Property Network() As Network
            Get
                Return m_Network
            End Get
        End Property
    End Class

    Friend Class Network
        Public Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean)
            Dim fileName As String = destinationFileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim request As Net.WebRequest = Net.WebRequest.Create(address)
            request.Timeout = connectionTimeout
            If Not String.IsNullOrEmpty(userName) Then request.Credentials = New Net.NetworkCredential(userName, password)
            Using response As Net.WebResponse = request.GetResponse(), source As IO.Stream = response.GetResponseStream()
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
                Using target As New IO.FileStream(fileName, If(overwrite, IO.FileMode.Create, IO.FileMode.CreateNew))
                    source.CopyTo(target)
                End Using
            End Using
        End Sub
    End Class
End Namespace
