' Tests the project's Http client helpers and HttpListener against each other over loopback. The
' constructor runs for every test instance, but under a lock only the first one starts the
' listener: it finds a free port, starts listening, waits until connections are accepted, and
' stores baseUrl. Every request goes to the shared handler field, which each test sets before
' sending its requests.
Imports System.IO
Imports System.Net
Imports System.Text

' Http against MivaNix's HttpListener on loopback; each test sets the handler that answers.
Public Class HttpTests
    ''' <summary>
    ''' Stays Nothing until the listener accepts connections, and is shared by all instances.
    ''' </summary>
    Private Shared baseUrl As String
    ''' <summary>
    ''' Read anew at each request, so a test's assignment takes effect without re-registering.
    ''' </summary>
    Private Shared handler As Action(Of HttpListenerContext)

    Public Sub New()
        SyncLock GetType(HttpTests)
            ' Later instances find baseUrl set and return at once.
            If baseUrl IsNot Nothing Then Return
            ' Binding port 0 lets the OS pick a free port. The probe is stopped so the listener
            ' can take that port.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Dim listener As New HttpListener
            AddHandler listener.RequestReceived, Sub(sender, context) handler(context)
            listener.Start(New IPEndPoint(IPAddress.Loopback, port))
            ' Start listens on a pool thread: wait until it accepts.
            Assert.True(UiThread.WaitFor(
                Function()
                    Using client As New Sockets.TcpClient
                        ' A connect attempt counts as success when its task is not faulted.
                        ' WaitFor retries until then.
                        Return client.ConnectAsync("127.0.0.1", port).ContinueWith(Function(t) Not t.IsFaulted).Result
                    End Using
                End Function))
            ' This is set last, so if the wait fails, baseUrl stays Nothing and the next instance
            ' tries again.
            baseUrl = "http://127.0.0.1:" & port
        End SyncLock
    End Sub

    <Fact>
    Public Sub RequestGetsHandlersResponse()
        Dim seen As String = Nothing
        handler = Sub(context)
                      ' Records the method, the raw URL with its query, the path without it, and
                      ' the user agent. The second request overwrites the first.
                      seen = context.Request.Method & " " & context.Request.RawUrl & " " & context.Request.Url.AbsolutePath & " " & context.Request.Headers("User-Agent")
                      context.Response.ContentType = "text/plain"
                      context.Response.Headers("X-Answer") = "42"
                      ' The body echoes the query, so each response can be matched to its request.
                      Dim data As Byte() = Encoding.UTF8.GetBytes("hello " & context.Request.Url.Query)
                      context.Response.OutputStream.Write(data, 0, data.Length)
                  End Sub
        ' Two requests in a row, as keep-alive sends them on one connection.
        For Each query As String In {"?a=1", "?b=2"}
            Using response As HttpWebResponse = Http.GetResponse(baseUrl & "/status" & query), reader As New StreamReader(response.GetResponseStream())
                Assert.Equal("text/plain 42", response.ContentType & " " & response.Headers("X-Answer"))
                Assert.Equal("hello " & query, reader.ReadToEnd())
            End Using
        Next
        ' The user agent must contain a slash.
        Assert.Matches("^GET /status\?b=2 /status .+/.+$", seen)
    End Sub

    <Fact>
    Public Sub RequestRules()
        handler = Sub(context)
                      context.Response.StatusCode = 404
                      context.Response.StatusDescription = "Not Found"
                  End Sub
        ' An error status is a protocol error, which clsWrkScript takes for "no script here".
        Dim ex = Assert.Throws(Of WebException)(Function() Http.GetResponse(baseUrl & "/missing"))
        Assert.Equal(WebExceptionStatus.ProtocolError, ex.Status)
        Assert.Equal(HttpStatusCode.NotFound, DirectCast(ex.Response, HttpWebResponse).StatusCode)
        ' Create accepts only the http and https schemes.
        Assert.Throws(Of ArgumentException)(Function() Http.Create("ftp://127.0.0.1/x"))
        ' Credentials can go over HTTPS.
        Assert.Equal("https", Http.Create("https://127.0.0.1/x").RequestUri.Scheme)
        ' When the client ends its side of the connection, the listener closes the connection too.
        Using client As New Sockets.TcpClient("127.0.0.1", New Uri(baseUrl).Port)
            Dim request As Byte() = Encoding.ASCII.GetBytes("GET /x HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf)
            client.GetStream().Write(request, 0, request.Length)
            ' After Shutdown(Send), ReadToEnd can finish only when the server closes its side. The
            ' 404 comes from this test's handler, which is still set.
            client.Client.Shutdown(Sockets.SocketShutdown.Send)
            client.ReceiveTimeout = 10000
            Assert.StartsWith("HTTP/1.1 404", New StreamReader(client.GetStream()).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub UploadFormDataSendsMultipartForm()
        Dim file As String = Path.Combine(TempFolder(), "up.bin")
        IO.File.WriteAllText(file, "file content")
        Dim contentType As String = Nothing, received As String = Nothing, length As Long
        handler = Sub(context)
                      contentType = context.Request.ContentType
                      length = context.Request.ContentLength64
                      received = New StreamReader(context.Request.InputStream).ReadToEnd()
                  End Sub
        ' The arguments are name/value pairs: a string, a FileInfo sent with its file name, a byte
        ' array, and a stream.
        Http.UploadFormData(New Uri(baseUrl & "/upload"), "name", "value", "file", New FileInfo(file), "raw", New Byte() {65, 66}, "stream", New MemoryStream(Encoding.ASCII.GetBytes("CD"))).Close()
        Directory.Delete(Path.GetDirectoryName(file), True)
        Assert.StartsWith("multipart/form-data; boundary=", contentType)
        ' Content-Length equals the characters read because this body is all ASCII.
        Assert.Equal(length, received.Length)
        ' "multipart/form-data; boundary=" is 30 characters long, so Substring(30) is the boundary
        ' itself.
        Dim parts As String() = received.Split({"--" & contentType.Substring(30)}, StringSplitOptions.None)
        ' With the part headers stripped and the blank line turned into a space, each part reads
        ' as name and content. The first piece is empty and the last is the closing "--".
        Assert.Equal({"", "name"" value", "file""; filename=""up.bin"" file content", "raw"" AB", "stream"" CD", "--"},
                     parts.Select(Function(p) p.Replace(vbCrLf & "Content-Disposition: form-data; name=""", "").Replace(vbCrLf & "Content-Type: application/octet-stream", "").Replace(vbCrLf & vbCrLf, " ").TrimEnd).ToArray)
    End Sub

    <Fact>
    Public Sub UploadFormDataRules()
        Dim uri As New Uri(baseUrl & "/upload")
        ' Rejected inputs are an odd argument count, a name that is not a string, and an Integer
        ' value.
        Assert.Throws(Of ArgumentException)(Function() Http.UploadFormData(uri, "odd"))
        Assert.Throws(Of ArgumentException)(Function() Http.UploadFormData(uri, 1, "not a name"))
        Assert.Throws(Of NotSupportedException)(Function() Http.UploadFormData(uri, "n", 5))
        ' A body the handler leaves unread is skipped, so the next request on the connection works.
        Dim names As New List(Of String)
        handler = Sub(context) names.Add(context.Request.RawUrl)
        Http.UploadFormData(uri, "a", "unread").Close()
        Http.UploadFormData(New Uri(baseUrl & "/second"), "b", "1").Close()
        ' The second request is seen even though the first body was never read.
        Assert.Equal({"/upload", "/second"}, names.ToArray)
        ' Names are sent in UTF-8 and must be counted so in the content length.
        Dim file As String = Path.Combine(TempFolder(), "Übersicht.txt")
        IO.File.WriteAllText(file, "x")
        Try
            ' "größe" and "Übersicht.txt" take more bytes than characters in UTF-8, which
            ' exercises the byte-counted length.
            Http.UploadFormData(New Uri(baseUrl & "/third"), "größe", "1", "file", New FileInfo(file)).Close()
        Finally
            Directory.Delete(Path.GetDirectoryName(file), True)
        End Try
        Assert.Equal("/third", names.Last)
    End Sub
End Class
