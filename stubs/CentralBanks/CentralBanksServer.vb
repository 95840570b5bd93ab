' Stand-in for the central banks' servers, which can't be reached from here: a small HTTP server on a free loopback
' port. Sent a request as a proxy, it answers with the document stored under its folder as <host>/<path> (the query
' ignored), and with 404 where there is none. Point HttpClient.DefaultProxy at Address, and the banks' URLs stay
' as the plug-in writes them. It listens with a TcpListener, as an HttpListener takes requests for other hosts
' only when it listens on every address of the machine.

Public Class CentralBanksServer
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly folder As String

    ''' <param name="folder">Where the documents are; by default the banks' documents that come with this server.</param>
    Sub New(Optional folder As String = Nothing)
        Me.folder = If(folder, AppContext.BaseDirectory)
        listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public ReadOnly Property Address As Uri
        Get
            Return New Uri("http://" & listener.LocalEndpoint.ToString())
        End Get
    End Property

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As SocketException
                Exit Do ' stopped
            End Try
            Using client
                Answer(client.GetStream())
            End Using
        Loop
    End Sub

    Private Sub Answer(stream As NetworkStream)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        ' A request to a proxy names the whole URL: GET http://host/path?query HTTP/1.1
        Dim target As New Uri(reader.ReadLine().Split(" "c)(1))
        Do While reader.ReadLine() <> "" ' the headers
        Loop
        Dim document = Path.Combine(folder, target.Host & Uri.UnescapeDataString(target.AbsolutePath))
        Dim found = File.Exists(document)
        Dim body = If(found, File.ReadAllBytes(document), Array.Empty(Of Byte)())
        stream.Write(Encoding.ASCII.GetBytes($"HTTP/1.1 {If(found, "200 OK", "404 Not Found")}{vbCrLf}" &
            $"Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}"))
        stream.Write(body)
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub
End Class
