Option Explicit On
Option Infer Off
Option Strict On

Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs an accept loop and a per-connection request loop on thread pool threads, and reports
''' results only through its two events.
''' </summary>
Public Class HttpListener
    Public Event ExceptionThrown As EventHandler(Of ExceptionEventArgs)
    Public Event RequestReceived As EventHandler(Of HttpListenerContext)

    ''' <summary>
    ''' Start returns at once. Bind or listen failures surface later as ExceptionThrown on a pool
    ''' thread, not as exceptions from this call.
    ''' </summary>
    Public Sub Start(ByVal localEP As IPEndPoint)
        Threading.ThreadPool.UnsafeQueueUserWorkItem(New Threading.WaitCallback(AddressOf AcceptSockets), localEP)
    End Sub

    Private Sub AcceptSockets(ByVal state As Object)
        Try
            Dim listener As New TcpListener(DirectCast(state, IPEndPoint))
            listener.Start()
            ' The accept loop has no exit. Any exception, including one from the first
            ' AcceptSocket, ends accepting for good after ExceptionThrown is raised.
            Do
                ' Passing True makes the stream own the socket, so disposing the stream in
                ' ReceiveRequests also closes the connection.
                Dim stream As New NetworkStream(listener.AcceptSocket(), True)
                Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf ReceiveRequests), stream)
            Loop
        Catch ex As Exception
            RaiseEvent ExceptionThrown(Me, New ExceptionEventArgs(ex))
        End Try
    End Sub

    Private Sub ReceiveRequests(ByVal state As Object)
        Dim stream As IO.Stream = DirectCast(state, IO.Stream)

        Try
            ' Requests on one connection are parsed back to back. The loop ends only through an
            ' exception, such as the EndOfStreamException thrown when the client closes between
            ' requests, so a normal disconnect is also reported through ExceptionThrown.
            Do
                Dim context As New HttpListenerContext(stream)
                ' Handlers run synchronously on this connection's thread, and the response is
                ' disposed only after all of them return.
                RaiseEvent RequestReceived(Me, context)
                context.Response.Dispose()

                ' Make sure body is consumed, so next request can be received
                Do Until context.Request.InputStream.ReadByte() < 0
                Loop
            Loop
        Catch ex As Exception
            ' Close the stream in case of an exception
            stream.Dispose()

            RaiseEvent ExceptionThrown(Me, New ExceptionEventArgs(ex))
        End Try
    End Sub
End Class

''' <summary>
''' Constructing a context blocks until a full request header has been read from the stream. The
''' response is built second because it is given the parsed request.
''' </summary>
Public Class HttpListenerContext : Inherits EventArgs
    Private pRequest As HttpListenerRequest
    Private pResponse As HttpListenerResponse

    Public Sub New(ByVal stream As IO.Stream)
        If stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If
        If Not stream.CanWrite Then
            Throw New ArgumentException("Stream cannot be written", "stream")
        End If

        pRequest = New HttpListenerRequest(stream)
        pResponse = New HttpListenerResponse(stream, pRequest)
    End Sub

    Public ReadOnly Property Request() As HttpListenerRequest
        Get
            Return pRequest
        End Get
    End Property

    Public ReadOnly Property Response() As HttpListenerResponse
        Get
            Return pResponse
        End Get
    End Property
End Class

''' <summary>
''' Parses the request line and headers from the stream. It then exposes the body through a
''' ContentStream that stops at Content-Length, so the body cannot run into the next request.
''' </summary>
Public Class HttpListenerRequest
    Public Sub New(ByVal stream As IO.Stream)
        If stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If
        If Not stream.CanRead Then
            Throw New ArgumentException("Stream cannot be read", "stream")
        End If

        ' Read the header
        Dim reader As New LazyStreamReader(stream)

        ' Read the request URI
        Dim line As String = reader.ReadLine()
        ' Nothing here means the stream ended before any request began, which ReceiveRequests
        ' treats as the end of the connection.
        If line Is Nothing Then
            Throw New IO.EndOfStreamException("End of stream.")
        End If

        ' Splitting on single spaces turns "GET /a HTTP/1.1" into method "GET" and raw URL "/a".
        ' The protocol version is not kept.
        Dim requestStr() As String = line.Split(" "c)
        pMethod = requestStr(0)
        pRawUrl = requestStr(1)

        ' Parse the request headers
        pHeaders = New WebHeaderCollection()

        ' The header block ends at the first line without a colon, normally the empty line before
        ' the body.
        Do
            Dim name, value As String

            line = reader.ReadLine()
            If line Is Nothing Then
                Throw New IO.EndOfStreamException("End of stream.")
            End If

            ' Only the first colon separates name from value, so "Host: h:80" gives the name
            ' "Host" and the value " h:80".
            Dim sep_index As Integer = line.IndexOf(":"c)
            If sep_index < 0 Then
                Exit Do
            End If

            name = line.Substring(0, sep_index)
            value = line.Substring(sep_index + 1)

            pHeaders.Add(name, value)
        Loop

        ' Define the URL
        pUserHostName = If(pHeaders(HttpRequestHeader.Host), "0.0.0.0")
        pUrl = New Uri("http://" + pUserHostName + (If(pRawUrl.StartsWith("/"), "", "/")) + pRawUrl)

        ' Define the input stream to retrieve only the request data
        If Long.TryParse(pHeaders(HttpRequestHeader.ContentLength), pContentLength64) Then
            pInputStream = New ContentStream(stream, pContentLength64)
        Else
            pInputStream = New ContentStream(stream, 0)
            ' Set after the failed TryParse, which left 0, so that -1 marks an unknown length.
            pContentLength64 = -1
        End If

        ' Define the content type
        pContentType = pHeaders(HttpRequestHeader.ContentType)
    End Sub

    Private pContentLength64 As Long
    Public ReadOnly Property ContentLength64() As Long
        Get
            Return pContentLength64
        End Get
    End Property

    Private pContentType As String
    Public ReadOnly Property ContentType() As String
        Get
            Return pContentType
        End Get
    End Property

    Private pHeaders As WebHeaderCollection
    Public ReadOnly Property Headers() As WebHeaderCollection
        Get
            Return pHeaders
        End Get
    End Property

    Private pInputStream As ContentStream
    Public ReadOnly Property InputStream() As IO.Stream
        Get
            Return pInputStream
        End Get
    End Property

    Private pMethod As String
    Public ReadOnly Property Method() As String
        Get
            Return pMethod
        End Get
    End Property

    Private pRawUrl As String
    Public ReadOnly Property RawUrl() As String
        Get
            Return pRawUrl
        End Get
    End Property

    Private pUrl As Uri
    Public ReadOnly Property Url() As Uri
        Get
            Return pUrl
        End Get
    End Property

    Private pUserHostName As String
    Public ReadOnly Property UserHostName() As String
        Get
            Return pUserHostName
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the request line and headers, always writing HTTP/1.1. It adds no blank terminator
    ''' line and no body.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim builder As New Text.StringBuilder()

        ' Writes the request line and headers
        builder.Append(pMethod).Append(" "c).Append(pRawUrl).Append(" HTTP/1.1").Append(vbCrLf)
        For Each key As String In pHeaders
            builder.Append(key).Append(": ").Append(pHeaders(key)).Append(vbCrLf)
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Caps every read at the bytes still owed by the declared content length, leaving later bytes
    ''' on the shared stream for the next request.
    ''' </summary>
    Private Class ContentStream : Inherits ReadOnlyStream
        Public Sub New(ByVal baseStream As IO.Stream, ByVal contentLength As Long)
            MyBase.New(baseStream)

            If contentLength < 0 Then
                Throw New ArgumentOutOfRangeException("contentLength")
            Else
                bytesLeft = contentLength
            End If
        End Sub

        Private bytesLeft As Long

        ''' <summary>
        ''' With nothing left, the read completes synchronously through a local AsyncResult, which
        ''' EndRead detects by type and answers with 0.
        ''' </summary>
        Public Overrides Function BeginRead(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
            If bytesLeft = 0 Then
                Dim retVal As New AsyncResult(callback, state, Me, "Read")
                retVal.Complete(True)
                Return retVal
            Else
                ' count is capped by bytesLeft: count 4096 with 10 bytes left requests 10. The
                ' result never exceeds count, so CInt cannot overflow.
                Return BaseStream.BeginRead(buffer, offset, CInt(Math.Min(count, bytesLeft)), callback, state)
            End If
        End Function

        Public Overrides Function EndRead(ByVal asyncResult_ As System.IAsyncResult) As Integer
            If TypeOf asyncResult_ Is AsyncResult Then
                AsyncResult.Claim(Of AsyncResult)(asyncResult_, Me, "Read", Function(iar As IAsyncResult) TryCast(iar, AsyncResult))
                Return 0
            Else
                Dim bytesRead As Integer = BaseStream.EndRead(asyncResult_)
                ' Only the bytes actually read are subtracted, since a base read may return fewer
                ' than requested.
                bytesLeft -= bytesRead
                Return bytesRead
            End If
        End Function

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If bytesLeft = 0 Then
                Return 0
            Else
                Dim bytesRead As Integer = BaseStream.Read(buffer, offset, CInt(Math.Min(count, bytesLeft)))
                bytesLeft -= bytesRead
                Return bytesRead
            End If
        End Function

        ''' <summary>
        ''' Once bytesLeft reaches 0 this returns -1, which stops the drain loop in ReceiveRequests
        ''' at the body's end.
        ''' </summary>
        Public Overrides Function ReadByte() As Integer
            If bytesLeft = 0 Then
                Return -1
            Else
                bytesLeft -= 1
                Return BaseStream.ReadByte()
            End If
        End Function
    End Class
End Class
