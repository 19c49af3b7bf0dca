Imports System.Net

''' <summary>
''' The answer to one request of <see cref="HttpListener"/>. A RequestReceived handler sets its
''' status, content type, headers and body; the listener sends it when it disposes the response,
''' and the connection stays open for the next request.
''' </summary>
Public Class HttpListenerResponse
    Implements IDisposable

    Private stream As IO.Stream
    Private sent As Boolean

    Public Sub New(ByVal stream As IO.Stream, ByVal request As HttpListenerRequest)
        If stream Is Nothing Then Throw New ArgumentNullException("stream")
        Me.stream = stream
    End Sub

    Public Property StatusCode As Integer = 200
    Public Property StatusDescription As String = "OK"
    Public Property ContentType As String
    Public ReadOnly Property Headers As New WebHeaderCollection
    Public ReadOnly Property OutputStream As New IO.MemoryStream

    Public Sub Dispose() Implements IDisposable.Dispose
        If sent Then Exit Sub
        sent = True
        Dim head As New Text.StringBuilder()
        head.Append("HTTP/1.1 ").Append(StatusCode).Append(" "c).Append(StatusDescription).Append(vbCrLf)
        If ContentType IsNot Nothing Then head.Append("Content-Type: ").Append(ContentType).Append(vbCrLf)
        head.Append("Content-Length: ").Append(OutputStream.Length).Append(vbCrLf)
        For Each key As String In Headers
            head.Append(key).Append(": ").Append(Headers(key)).Append(vbCrLf)
        Next
        head.Append(vbCrLf)
        Dim data As Byte() = Text.Encoding.ASCII.GetBytes(head.ToString)
        stream.Write(data, 0, data.Length)
        OutputStream.WriteTo(stream)
        stream.Flush()
    End Sub
End Class
