Option Explicit On
Option Infer Off
Option Strict On

Imports System.Net
''' <summary>
''' Keeps a RawClient connection to the LWRP port, sends "VER" on connect, and parses each received
''' line into key/value pairs.
''' </summary>
Public Class LwrpClient
    Dim address As IPAddress
    Dim client As RawClient
    Dim devn As String
    Dim nsrc As Int32

    ''' <summary>
    ''' The address argument is not stored; Connect sets it.
    ''' </summary>
    Public Sub New(ByVal address As IPAddress)
    End Sub

    Public Sub Connect(ByVal address As IPAddress)
        Me.address = address
        client = New RawClient()
        AddHandler client.Connected, AddressOf client_Connected
        AddHandler client.ExceptionThrown, AddressOf client_ExceptionThrown
        AddHandler client.ReadLine, AddressOf client_ReadLine
        client.Connect(New IPEndPoint(address, amcScriptInterface.LWRP_TCPPORT))
    End Sub

    Private Sub client_Connected(ByVal sender As Object, ByVal e As System.EventArgs)
        client.WriteLine("VER")
    End Sub

    ''' <summary>
    ''' Any exception starts a new connection to the same address with a fresh RawClient.
    ''' </summary>
    Private Sub client_ExceptionThrown(ByVal sender As Object, ByVal e As ExceptionEventArgs)
        Connect(address)
    End Sub

    Private Sub client_ReadLine(ByVal sender As Object, ByVal e As EventArgs(Of String))
        ' Store LWRP data in the dictionary
        Dim data As New Dictionary(Of String, String)

        ' Extract LWRP keys and values
        For Each kv As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(e.Value, "\b(\w+):(?:""(.*?)(?<=[^\\])""|([^\s]*))")
            ' A key repeated in one line makes Add throw.
            data.Add(kv.Groups(1).Value, kv.Groups(2).Value + kv.Groups(3).Value)
        Next

        ' Version command
        If e.Value.StartsWith("VER ") Then
        End If
    End Sub
End Class
