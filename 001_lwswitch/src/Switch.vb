''' <summary>
''' A session with a managed switch on its command line, over a serial port or telnet. Each
''' operation runs in the background and ends in its callback on the UI thread, with the
''' exception that stopped it or Nothing. Everything the switch prints goes to Trace.
''' </summary>
Public Class Switch
    Implements IDisposable

    Private Const IAC As Byte = 255, DONT As Byte = 254, [DO] As Byte = 253, WONT As Byte = 252, WILL As Byte = 251
    Private Const SB As Byte = 250, SE As Byte = 240, ECHO As Byte = 1, SGA As Byte = 3

    ''' <summary>
    ''' The management address and mask that Configure gives interface Vlan1.
    ''' </summary>
    Public Address As IPAddress
    Public Netmask As IPAddress
    Public ReadOnly Ports As New List(Of Port)

    Private connection As IDisposable
    Private stream As Stream
    Private telnet As Boolean
    ' How far a telnet command being received has got: 0 outside one, 1 after IAC, WILL,
    ' WONT, DO or DONT awaiting its option, SB inside a subnegotiation, SE after an IAC there.
    Private telnetState As Integer

    Public Class Port
        Public Name As String
        ''' <summary>
        ''' "access" or "trunk".
        ''' </summary>
        Public Mode As String
    End Class

    Public Sub New(portName As String, enablePassword As String, callback As EventHandler(Of ExceptionEventArgs))
        Run(Sub()
                Dim port As New SerialPort(portName, 9600, Parity.None, 8, StopBits.One)
                port.Handshake = Handshake.None
                connection = port
                port.Open()
                stream = port.BaseStream
                ' A console shows its prompt once Return is pressed; it asks for no login password.
                Send("")
                Start("", enablePassword)
            End Sub, callback)
    End Sub

    Public Sub New(host As String, port As Integer, telnetPassword As String, enablePassword As String, callback As EventHandler(Of ExceptionEventArgs))
        telnet = True
        Run(Sub()
                Dim client As New TcpClient()
                connection = client
                client.Connect(host, port)
                stream = client.GetStream()
                Start(telnetPassword, enablePassword)
            End Sub, callback)
    End Sub

    ''' <summary>
    ''' Sets the management address and mask and each port's mode, then saves the configuration.
    ''' </summary>
    Public Sub Configure(callback As EventHandler(Of ExceptionEventArgs))
        Run(Sub()
                Command("configure terminal")
                Command("interface vlan 1")
                Command("ip address " & Address.ToString() & " " & Netmask.ToString())
                For Each port In Ports
                    Command("interface " & port.Name)
                    Command("switchport mode " & port.Mode)
                Next
                Command("end")
                Command("write memory")
            End Sub, callback)
    End Sub

    ''' <summary>
    ''' Writes the running configuration to the file: the lines of show running-config from its
    ''' first "!" on, without the header before it and the prompt after it.
    ''' </summary>
    Public Sub Download(path As String, callback As EventHandler(Of ExceptionEventArgs))
        Run(Sub()
                Dim lines = Command("show running-config").Replace(vbCr, "").Split(ControlChars.Lf)
                Dim first = Array.FindIndex(lines, Function(line) line.StartsWith("!"))
                If first < 0 Then Throw New InvalidDataException("The switch printed no configuration.")
                File.WriteAllLines(path, lines.Skip(first).Take(lines.Length - 1 - first))
            End Sub, callback)
    End Sub

    ''' <summary>
    ''' Sends the file's configuration lines in configuration mode, skipping blank lines and "!"
    ''' comments, then saves the configuration.
    ''' </summary>
    Public Sub Upload(path As String, callback As EventHandler(Of ExceptionEventArgs))
        Run(Sub()
                Dim lines = File.ReadAllLines(path)
                Dim reply = Command("configure terminal")
                For Each line In lines.Select(Function(l) l.Trim())
                    If line <> "" AndAlso Not line.StartsWith("!") Then reply = Command(line)
                Next
                ' A downloaded configuration ends in "end", which has left configuration mode.
                If Regex.IsMatch(reply, "\(config[^\n]*\z") Then Command("end")
                Command("write memory")
            End Sub, callback)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If connection IsNot Nothing Then connection.Dispose()
    End Sub

    Private Sub Run(work As Action, callback As EventHandler(Of ExceptionEventArgs))
        ThreadPool.QueueUserWorkItem(
            Sub(state)
                Dim e As New ExceptionEventArgs(Nothing)
                Try
                    work()
                Catch ex As Exception
                    e = New ExceptionEventArgs(ex)
                End Try
                MainThread.BeginInvoke(callback, Me, e)
            End Sub)
    End Sub

    ''' <summary>
    ''' Logs in, enters privileged mode, turns paging off and reads the ports.
    ''' </summary>
    Private Sub Start(loginPassword As String, enablePassword As String)
        stream.ReadTimeout = 30000

        If IsPasswordPrompt(Read()) Then
            Send(loginPassword)
            If IsPasswordPrompt(Read()) Then Throw New UnauthorizedAccessException("The switch refused the telnet password.")
        End If

        Send("enable")
        Dim reply = Read()
        If IsPasswordPrompt(reply) Then
            Send(enablePassword)
            reply = Read()
        End If
        If Not reply.EndsWith("#") Then Throw New UnauthorizedAccessException("The switch refused the enable password.")

        Command("terminal length 0")
        For Each m As Match In Regex.Matches(Command("show interfaces status"), "(?m)^([A-Za-z]+\d[\d/.]*)\s")
            Ports.Add(New Port With {.Name = m.Groups(1).Value})
        Next
    End Sub

    ''' <summary>
    ''' Sends a command and returns what the switch prints up to its next prompt. A line that
    ''' starts with "% " is the switch's error message.
    ''' </summary>
    Private Function Command(line As String) As String
        Send(line)
        Dim reply = Read()
        Dim err = Regex.Match(reply, "(?m)^% .*?(?=\r?$)")
        If err.Success Then Throw New InvalidOperationException(line & ": " & err.Value)
        Return reply
    End Function

    Private Shared Function IsPasswordPrompt(reply As String) As Boolean
        Return Regex.IsMatch(reply, "Password: ?\z")
    End Function

    Private Sub Send(line As String)
        ' Telnet ends a line in CR LF; a console takes a lone CR.
        Dim bytes = Encoding.ASCII.GetBytes(line & If(telnet, vbCrLf, vbCr))
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Reads what the switch prints up to its next prompt, a command prompt such as "Switch>",
    ''' "Switch#" or "Switch(config-if)#" or a password prompt, and copies it to Trace.
    ''' </summary>
    Private Function Read() As String
        Dim text As New StringBuilder()
        Dim buffer(1023) As Byte
        Do
            Dim count = stream.Read(buffer, 0, buffer.Length)
            If count = 0 Then Throw New IOException("The switch closed the connection.")
            Dim chunk = Receive(buffer, count)
            ' Traced on the UI thread: until the output page is first shown its text box has no
            ' window, and TextBoxTraceListener would then append to it from this thread.
            MainThread.BeginInvoke(New Action(Of String)(AddressOf Trace.Write), chunk)
            text.Append(chunk)
        Loop Until Regex.IsMatch(text.ToString(), "(^|\n)([\w.-]+(\([\w-]+\))?[>#]|Password:) ?\z")
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Returns the text in what was received. Over telnet, the commands are taken out and
    ''' answered: the switch's offers to echo and to suppress go-ahead are accepted, any other
    ''' option is refused, and subnegotiations are skipped.
    ''' </summary>
    Private Function Receive(buffer As Byte(), count As Integer) As String
        Dim text As New StringBuilder()
        For i = 0 To count - 1
            Dim b = buffer(i)
            Select Case telnetState
                Case 0
                    If telnet AndAlso b = IAC Then telnetState = 1 Else text.Append(ChrW(b))
                Case 1
                    ' IAC IAC stands for a data byte 255.
                    If b = IAC Then text.Append(ChrW(b))
                    telnetState = If(b >= SB AndAlso b <= DONT, b, 0)
                Case SB
                    If b = IAC Then telnetState = SE
                Case SE
                    telnetState = If(b = SE, 0, SB)
                Case Else
                    If telnetState = WILL Then
                        stream.Write({IAC, If(b = ECHO OrElse b = SGA, [DO], DONT), b}, 0, 3)
                    ElseIf telnetState = [DO] Then
                        stream.Write({IAC, WONT, b}, 0, 3)
                    End If
                    telnetState = 0
            End Select
        Next
        Return text.ToString()
    End Function
End Class
