Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A line-based TCP client: lines sent end in CRLF, and each line received raises ReadLine.
''' </summary>
Public Class RawClient

    Private client As TcpClient
    Private stream As NetworkStream

    Public Event Connected As EventHandler
    Public Event ReadLine As EventHandler(Of EventArgs(Of String))
    Public Event ExceptionThrown As EventHandler(Of ExceptionEventArgs)

    ''' <summary>
    ''' Connects in the background, then raises Connected and reads lines until the peer closes.
    ''' </summary>
    Public Sub Connect(ByVal remoteEP As IPEndPoint)
        Dim thread As New Threading.Thread(AddressOf Receive)
        thread.IsBackground = True
        thread.Start(remoteEP)
    End Sub

    Public Sub WriteLine(ByVal line As String)
        Dim data As Byte() = Text.Encoding.UTF8.GetBytes(line & vbCrLf)
        stream.Write(data, 0, data.Length)
    End Sub

    Private Sub Receive(ByVal state As Object)
        Try
            client = New TcpClient()
            client.Connect(DirectCast(state, IPEndPoint))
            stream = client.GetStream()
            RaiseEvent Connected(Me, EventArgs.Empty)
            Dim reader As New IO.StreamReader(stream, Text.Encoding.UTF8)
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing
                RaiseEvent ReadLine(Me, New EventArgs(Of String)(line))
                line = reader.ReadLine()
            End While
        Catch ex As Exception When (Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) <> 0
            ' This thread is being aborted, as Mono does at process exit: that is no failure of the connection.
        Catch ex As Exception
            RaiseEvent ExceptionThrown(Me, New ExceptionEventArgs(ex))
        End Try
    End Sub
End Class
