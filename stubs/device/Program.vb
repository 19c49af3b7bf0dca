' Stand-in for an audio-over-IP device (a Dratarel node, or with --driver an IP-audio driver with no
' web page), for MivaNix's device engine. On a loopback address it serves the device's home page
' (with its own management pattern), system page, icon and an upload form target over HTTP, answers
' LWRP on TCP (VER, IP, SRC, DST, GPO, which also take settings kept as its state) and sends an
' advert datagram to 127.0.0.1 every 2 seconds. --password makes its pages ask for Basic login as
' "user"; --favicon gives its page a favicon link instead of an icon in its pattern; --cr ends LWRP
' lines with CR alone.
'
' StandInDevice ADDRESS [HOSTNAME] [--driver] [--password P] [--favicon] [--cr] [--advert-port N] [--http-port N] [--lwrp-port N]
Module Program
    Const DeviceType As String = "StandIn Node"
    Const KeyPattern As String = "(\w+):(""(?:[^""\\]|\\.)*""|\S*)"
    Dim Address As IPAddress
    Dim HostName As String
    Dim Driver As Boolean
    Dim Password As String = ""
    Dim Favicon As Boolean
    Dim LineEnd As String = vbCrLf
    Dim LastUpload As Byte() = {}
    ' Each port is its LWRP keys with their values as written, quotes included.
    ReadOnly Ports As New Dictionary(Of String, List(Of Dictionary(Of String, String))) From {
        {"SRC", New List(Of Dictionary(Of String, String))},
        {"DST", New List(Of Dictionary(Of String, String))},
        {"GPO", New List(Of Dictionary(Of String, String))}}
    ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub Main(args As String())
        Dim advertPort As Integer = 4001, httpPort As Integer = 80, lwrpPort As Integer = 93
        Dim names As New List(Of String)
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "--driver" : Driver = True
                Case "--password" : i += 1 : Password = args(i)
                Case "--favicon" : Favicon = True
                Case "--cr" : LineEnd = vbCr
                Case "--advert-port" : i += 1 : advertPort = CInt(args(i))
                Case "--http-port" : i += 1 : httpPort = CInt(args(i))
                Case "--lwrp-port" : i += 1 : lwrpPort = CInt(args(i))
                Case Else : names.Add(args(i))
            End Select
        Next
        If names.Count = 0 Then
            Console.WriteLine("usage: StandInDevice ADDRESS [HOSTNAME] [--driver] [--password P] [--favicon] [--cr] [--advert-port N] [--http-port N] [--lwrp-port N]")
            Environment.Exit(2)
        End If
        Address = IPAddress.Parse(names(0))
        HostName = If(names.Count > 1, names(1), "standin-" & names(0).Replace(".", "-"))

        ' Channels start at ten times the address's last byte, so stand-ins on different addresses differ.
        Dim first As Integer = Address.GetAddressBytes()(3) * 10
        For n As Integer = 1 To 2
            Ports("SRC").Add(Keys($"PSNM:""{HostName} {n}"" RTPE:1 RTPA:""{Multicast(first + n)}"" LWSE:0 LWSA:""{Multicast(first + n)}"" NCHN:2 RTPP:12"))
            Ports("DST").Add(Keys($"NAME:""Out {n}"" ADDR:""{Multicast(n)}"" NCHN:2"))
        Next
        Ports("GPO").Add(Keys($"NAME:""GPO 1"" SRCA:""{Multicast(first + 1)}"""))

        If Not Driver Then Listen(httpPort, AddressOf ServeHttp)
        Listen(lwrpPort, AddressOf ServeLwrp)
        Console.WriteLine($"{If(Driver, "driver", DeviceType)} {HostName} on {Address}: {If(Driver, "", $"HTTP {httpPort}, ")}LWRP {lwrpPort}, adverts to 127.0.0.1:{advertPort}")
        Console.WriteLine("ready")
        Using udp As New UdpClient(New IPEndPoint(Address, 0))
            Do
                Dim advert As Byte() = Encoding.ASCII.GetBytes("ADVT " & HostName)
                udp.Send(advert, advert.Length, New IPEndPoint(IPAddress.Loopback, advertPort))
                Thread.Sleep(2000)
            Loop
        End Using
    End Sub

    Function Multicast(channel As Integer) As String
        Return $"239.192.{channel >> 8}.{channel And 255}"
    End Function

    Function Keys(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each kv As Match In Regex.Matches(text, KeyPattern)
            result(kv.Groups(1).Value) = kv.Groups(2).Value
        Next
        Return result
    End Function

    Sub Listen(port As Integer, serve As Action(Of TcpClient))
        Dim listener As New TcpListener(Address, port)
        listener.Start()
        Dim accept As New Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim t As New Thread(
                        Sub()
                            Try
                                Using client
                                    serve(client)
                                End Using
                            Catch ex As Exception
                                Console.WriteLine("connection ended: " & ex.Message)
                            End Try
                        End Sub)
                    t.IsBackground = True
                    t.Start()
                Loop
            End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    ' LWRP: one reply line for each command line, or one line for each port for a query; no END line.
    Sub ServeLwrp(client As TcpClient)
        Dim reader As New StreamReader(client.GetStream())
        Dim writer As New StreamWriter(client.GetStream(), New UTF8Encoding(False)) With {.NewLine = LineEnd, .AutoFlush = True}
        Do
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Exit Do
            If line.Trim() = "" Then Continue Do
            Dim reply As String = Lwrp(line.Trim())
            Console.WriteLine("lwrp < " & line & vbLf & "lwrp > " & reply.Replace(vbCrLf, vbLf & "lwrp > "))
            writer.WriteLine(reply.Replace(vbCrLf, LineEnd))
        Loop
    End Sub

    Function Lwrp(line As String) As String
        Dim command As Match = Regex.Match(line, "^(\w+)(?: (\d+))?(.*)$")
        Dim tag As String = command.Groups(1).Value
        SyncLock Ports
            Select Case tag
                Case "VER"
                    ' The protocol and firmware versions in this reply are fixed here, whereas a
                    ' real device reports the versions it actually runs.
                    Return $"VER LWRP:1.4.6 DEVN:""{If(Driver, "lwwd", DeviceType)}"" SYSV:1.2.3 NSRC:{Ports("SRC").Count} NDST:{Ports("DST").Count} NGPI:0 NGPO:{Ports("GPO").Count}"
                Case "IP"
                    Dim setName As Match = Regex.Match(line, "\bhostname (\S+)")
                    If setName.Success Then HostName = setName.Groups(1).Value
                    ' The netmask and gateway are fixed values here rather than the device's own
                    ' network settings, and an IP command can change only the host name.
                    Return $"IP address {Address} netmask 255.0.0.0 gateway 0.0.0.0 hostname {HostName}"
                Case "SRC", "DST", "GPO"
                    Dim list As List(Of Dictionary(Of String, String)) = Ports(tag)
                    If Not command.Groups(2).Success Then
                        Return String.Join(vbCrLf, Enumerable.Range(1, list.Count).Select(Function(n) PortLine(tag, n)))
                    End If
                    Dim index As Integer = CInt(command.Groups(2).Value)
                    If index >= 1 AndAlso index <= list.Count Then
                        For Each kv As KeyValuePair(Of String, String) In Keys(command.Groups(3).Value)
                            list(index - 1)(kv.Key) = kv.Value
                        Next
                        Return PortLine(tag, index)
                    End If
            End Select
        End SyncLock
        Return "ERROR 1000 bad command"
    End Function

    Function PortLine(tag As String, n As Integer) As String
        Return tag & " " & n & String.Concat(Ports(tag)(n - 1).Select(Function(kv) " " & kv.Key & ":" & kv.Value))
    End Function

    Sub ServeHttp(client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim head As New StringBuilder
        Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Sub
            head.Append(ChrW(b))
        Loop
        Dim request As String() = head.ToString().Split(" "c)
        Dim path As String = request(1).Split("?"c)(0)
        Console.WriteLine("http " & request(0) & " " & request(1))
        Dim body(CInt(Val(Header(head.ToString(), "Content-Length"))) - 1) As Byte
        If Header(head.ToString(), "Expect") <> "" AndAlso body.Length > 0 Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim got As Integer = 0
        Do While got < body.Length
            Dim n As Integer = stream.Read(body, got, body.Length - got)
            If n = 0 Then Exit Sub
            got += n
        Loop

        If Password <> "" AndAlso (path = "/" OrElse path.EndsWith(".html")) AndAlso
           Header(head.ToString(), "Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("user:" & Password)) Then
            Send(stream, "HTTP/1.1 401 Unauthorized" & vbCrLf & "WWW-Authenticate: Basic realm=""device""" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        ElseIf request(0) = "GET" AndAlso path = "/" Then
            Reply(stream, "text/html", Encoding.UTF8.GetBytes(
                $"<html><head>{If(Favicon, vbCrLf & "<link rel=""shortcut icon"" href=""/icon.png"">" & vbCrLf, "")}<title>{DeviceType}</title></head><body><h1>{DeviceType} {HostName}</h1>" & vbCrLf &
                $"<!--AMC><dratarelDeviceManagementPattern id=""{DeviceType}"">{If(Favicon, "", "<icon>/icon.png</icon>")}<systemPageURL>/system.html</systemPageURL></dratarelDeviceManagementPattern><!AMC-->" & vbCrLf &
                "<p><a href=""/system.html"">System</a></p><form method=""post"" action=""/upload"" enctype=""multipart/form-data""><input type=""file"" name=""file""><input type=""submit""></form></body></html>"))
        ElseIf request(0) = "GET" AndAlso path = "/system.html" Then
            Reply(stream, "text/html", Encoding.UTF8.GetBytes(
                $"<html><body><form>Host name: <input name=""hostname"" value=""{HostName}""><table>" & vbCrLf &
                "<tr><td><input type=""radio"" name=""FIRMWARE_BANK"" value=""1"" checked></td><td>1.2.3</td></tr>" & vbCrLf &
                "<tr><td><input type=""radio"" name=""FIRMWARE_BANK"" value=""2""></td><td>1.2.2</td></tr>" & vbCrLf &
                "</table></form></body></html>"))
        ElseIf request(0) = "GET" AndAlso path = "/icon.png" Then
            Using icon As New Bitmap(16, 16), g As Graphics = Graphics.FromImage(icon), png As New MemoryStream
                g.Clear(Color.SteelBlue)
                g.FillEllipse(Brushes.Orange, 3, 3, 10, 10)
                icon.Save(png, Imaging.ImageFormat.Png)
                Reply(stream, "image/png", png.ToArray())
            End Using
        ElseIf request(0) = "POST" AndAlso path = "/upload" Then
            ' Keeps the part that carries a file name; the other parts are only printed.
            Dim boundary As String = Regex.Match(Header(head.ToString(), "Content-Type"), "boundary=""?([^"";]+)").Groups(1).Value
            For Each part As String In Latin1.GetString(body).Split({"--" & boundary}, StringSplitOptions.None)
                Dim split As Integer = part.IndexOf(vbCrLf & vbCrLf)
                If split < 0 Then Continue For
                Dim data As String = part.Substring(split + 4)
                If data.EndsWith(vbCrLf) Then data = data.Substring(0, data.Length - 2)
                Dim name As String = Regex.Match(part.Substring(0, split), " name=""([^""]*)""").Groups(1).Value
                Dim file As Match = Regex.Match(part.Substring(0, split), "filename=""([^""]*)""")
                Console.WriteLine($"upload {name}{If(file.Success, " file " & file.Groups(1).Value, "")}: {data.Length} bytes")
                If file.Success Then
                    LastUpload = Latin1.GetBytes(data)
                    Console.WriteLine(Encoding.UTF8.GetString(LastUpload))
                Else
                    Console.WriteLine(data)
                End If
            Next
            Reply(stream, "text/html", Encoding.UTF8.GetBytes("<html><body>Upload received</body></html>"))
        ElseIf request(0) = "GET" AndAlso path = "/upload" Then
            Reply(stream, "application/octet-stream", LastUpload)
        Else
            Send(stream, "HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        End If
    End Sub

    Function Header(head As String, name As String) As String
        Return Regex.Match(head, "^" & name & ":\s*(.*?)\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Groups(1).Value
    End Function

    Sub Reply(stream As Stream, type As String, body As Byte())
        Send(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: " & type & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(body, 0, body.Length)
    End Sub

    Sub Send(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
