' Stand-in for a managed Ethernet switch, so that lwswitch can be tried and tested without one.
' It answers the switch's command line (login and enable passwords, the >, # and
' configuration prompts, show interfaces status, configure terminal, interface, ip address,
' switchport mode, write memory, show running-config) on a telnet listener on a loopback port
' and on standard input and output, which stand for the switch's console. Every session works
' on the same running configuration, which lives only as long as the program.
'
' Usage: SwitchStub TCPPORT PORTS TELNETPASSWORD ENABLEPASSWORD
Module Program
    Public Const nl As String = vbCrLf

    Public TelnetPassword As String
    Public EnablePassword As String

    ' The running configuration: the host name, each port's switchport mode ("" until one is
    ' set) and the address and mask of interface Vlan1 (Nothing until one is set).
    Public ReadOnly Configuration As New Object()
    Public Hostname As String = "Switch"
    Public Modes As String()
    Public VlanAddress As String

    Sub Main(args() As String)
        If args.Length <> 4 Then
            Console.Error.WriteLine("Usage: SwitchStub TCPPORT PORTS TELNETPASSWORD ENABLEPASSWORD")
            Environment.Exit(2)
        End If

        Modes = Enumerable.Repeat("", Integer.Parse(args(1))).ToArray()
        TelnetPassword = args(2)
        EnablePassword = args(3)

        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        ' The listener thread is a foreground thread, so the program keeps serving telnet after
        ' standard input has ended.
        Call New Thread(Sub() Accept(listener)).Start()

        Call New Session(Console.OpenStandardInput(), Console.OpenStandardOutput(), False).Run()
    End Sub

    Private Sub Accept(listener As TcpListener)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim thread As New Thread(AddressOf Serve)
            thread.IsBackground = True
            thread.Start(client)
        Loop
    End Sub

    Private Sub Serve(state As Object)
        Using client = DirectCast(state, TcpClient)
            Try
                Dim stream = client.GetStream()
                Call New Session(stream, stream, True).Run()
            Catch ex As IOException
                ' The client went away in the middle of the session.
            End Try
        End Using
    End Sub
End Module

''' <summary>
''' One session on the command line, over telnet or on the console.
''' </summary>
Class Session
    Private Const IAC As Byte = 255, DONT As Byte = 254, [DO] As Byte = 253, WONT As Byte = 252, WILL As Byte = 251
    Private Const SB As Byte = 250, SE As Byte = 240, ECHO As Byte = 1, SGA As Byte = 3

    Private ReadOnly input, output As Stream
    Private ReadOnly telnet As Boolean
    ' The prompt's ending: ">" and "#" for the user and privileged modes, "(config)#" and
    ' "(config-if)#" for configuration and interface configuration.
    Private mode As String = ">"
    ' The interface being configured: a port's index, or -1 for Vlan1.
    Private [interface] As Integer
    Private afterCR As Boolean

    Public Sub New(input As Stream, output As Stream, telnet As Boolean)
        Me.input = input
        Me.output = output
        Me.telnet = telnet
    End Sub

    Public Sub Run()
        If telnet Then
            ' The switch echoes what is typed, with go-ahead suppressed.
            output.Write({IAC, WILL, ECHO, IAC, WILL, SGA}, 0, 6)
            Print(nl & nl & "User Access Verification" & nl & nl)
            If Not AskPassword(TelnetPassword) Then
                Print("% Bad passwords" & nl)
                Return
            End If
        End If

        Do
            Print(Hostname & mode)
            Dim line = ReadLine(True)
            If line Is Nothing OrElse Not Execute(line.Trim()) Then Return
        Loop
    End Sub

    ''' <summary>
    ''' Runs one command line; returns False when the session ends.
    ''' </summary>
    Private Function Execute(line As String) As Boolean
        Dim words = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 OrElse line.StartsWith("!") Then Return True

        If mode = ">" AndAlso [Is](words, 1, "enable") Then
            If AskPassword(EnablePassword) Then mode = "#" Else Print("% Bad secrets" & nl)
            Return True
        End If

        SyncLock Configuration
            If mode = ">" OrElse mode = "#" Then
                If [Is](words, 1, "exit") OrElse [Is](words, 1, "logout") Then
                    Return False
                ElseIf [Is](words, 1, "disable") Then
                    mode = ">"
                ElseIf [Is](words, 3, "terminal", "length") AndAlso IsNumeric(words(2)) Then
                    ' Nothing to do: this switch never pages its output.
                ElseIf [Is](words, 3, "show", "interfaces", "status") Then
                    ShowInterfacesStatus()
                ElseIf mode = "#" AndAlso [Is](words, 2, "configure", "terminal") Then
                    Print("Enter configuration commands, one per line.  End with CNTL/Z." & nl)
                    mode = "(config)#"
                ElseIf mode = "#" AndAlso [Is](words, 2, "show", "running-config") Then
                    ShowRunningConfig()
                ElseIf mode = "#" AndAlso ([Is](words, 2, "write", "memory") OrElse [Is](words, 1, "write")) Then
                    Print("Building configuration..." & nl & "[OK]" & nl)
                Else
                    Return Invalid()
                End If
            ElseIf [Is](words, 1, "end") Then
                mode = "#"
            ElseIf [Is](words, 1, "exit") Then
                mode = If(mode = "(config)#", "#", "(config)#")
            ElseIf [Is](words, 2, "hostname") Then
                Hostname = words(1)
            ElseIf (words.Length = 2 OrElse words.Length = 3) AndAlso [Is](words, words.Length, "interface") Then
                If Not SelectInterface(String.Concat(words.Skip(1))) Then Return Invalid()
                mode = "(config-if)#"
            ElseIf mode = "(config-if)#" AndAlso [interface] = -1 AndAlso [Is](words, 4, "ip", "address") AndAlso IsAddress(words(2)) AndAlso IsAddress(words(3)) Then
                VlanAddress = words(2) & " " & words(3)
            ElseIf mode = "(config-if)#" AndAlso [interface] = -1 AndAlso [Is](words, 3, "no", "ip", "address") Then
                VlanAddress = Nothing
            ElseIf mode = "(config-if)#" AndAlso [interface] >= 0 AndAlso [Is](words, 3, "switchport", "mode") AndAlso ([Is]({words(2)}, 1, "access") OrElse [Is]({words(2)}, 1, "trunk")) Then
                Modes([interface]) = If([Is]({words(2)}, 1, "access"), "access", "trunk")
            Else
                Return Invalid()
            End If
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Whether the line has count words and begins with the keywords, each word given in full
    ''' or abbreviated, as the switch's command line allows.
    ''' </summary>
    Private Shared Function [Is](words As String(), count As Integer, ParamArray keywords As String()) As Boolean
        If words.Length <> count Then Return False
        For i = 0 To keywords.Length - 1
            If Not keywords(i).StartsWith(words(i), StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    Private Shared Function IsAddress(text As String) As Boolean
        Dim address As IPAddress = Nothing
        Return Regex.IsMatch(text, "^\d+\.\d+\.\d+\.\d+$") AndAlso IPAddress.TryParse(text, address)
    End Function

    ''' <summary>
    ''' Finds an interface by its name, full or abbreviated: FastEthernet0/1, Fa0/1, Vlan1, vlan 1.
    ''' </summary>
    Private Function SelectInterface(name As String) As Boolean
        Dim m = Regex.Match(name, "^([A-Za-z]+)0/(\d+)$")
        If m.Success AndAlso "FastEthernet".StartsWith(m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then
            Dim port = Integer.Parse(m.Groups(2).Value)
            If port < 1 OrElse port > Modes.Length Then Return False
            [interface] = port - 1
            Return True
        End If

        m = Regex.Match(name, "^([A-Za-z]+)1$")
        If m.Success AndAlso "Vlan".StartsWith(m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then
            [interface] = -1
            Return True
        End If
        Return False
    End Function

    Private Function Invalid() As Boolean
        Print("% Invalid input detected at '^' marker." & nl)
        Return True
    End Function

    Private Sub ShowInterfacesStatus()
        Print(nl & "Port      Name               Status       Vlan       Duplex  Speed Type" & nl)
        For i = 0 To Modes.Length - 1
            Print(String.Format("{0,-10}{1,-19}{2,-13}{3,-11}{4,6}{5,7} {6}", "Fa0/" & (i + 1), "", "notconnect", If(Modes(i) = "trunk", "trunk", "1"), "auto", "auto", "10/100BaseTX") & nl)
        Next
    End Sub

    Private Sub ShowRunningConfig()
        Dim config As New StringBuilder()
        config.Append("!" & nl & "hostname " & Hostname & nl)
        For i = 0 To Modes.Length - 1
            config.Append("!" & nl & "interface FastEthernet0/" & (i + 1) & nl)
            If Modes(i) <> "" Then config.Append(" switchport mode " & Modes(i) & nl)
        Next
        config.Append("!" & nl & "interface Vlan1" & nl)
        config.Append(If(VlanAddress Is Nothing, " no ip address", " ip address " & VlanAddress) & nl)
        config.Append("!" & nl & "end" & nl)
        Print("Building configuration..." & nl & nl & "Current configuration : " & config.Length & " bytes" & nl & config.ToString())
    End Sub

    ''' <summary>
    ''' Asks for a password, up to three times.
    ''' </summary>
    Private Function AskPassword(password As String) As Boolean
        For i = 1 To 3
            Print("Password: ")
            Dim line = ReadLine(False)
            If line Is Nothing Then Return False
            If line = password Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads a line; Nothing once the input has ended. Over telnet the switch echoes it, but for
    ''' a password only the line's end. CR LF, CR NUL, a lone CR and a lone LF each end a line.
    ''' </summary>
    Private Function ReadLine(echo As Boolean) As String
        Dim line As New StringBuilder()
        Do
            Dim b = input.ReadByte()
            If b < 0 Then Return Nothing
            Dim wasCR = afterCR
            afterCR = (b = 13)
            If telnet AndAlso b = IAC Then
                Negotiate()
            ElseIf b = 13 OrElse (b = 10 AndAlso Not wasCR) Then
                If telnet Then Print(nl)
                Return line.ToString()
            ElseIf b >= 32 AndAlso b < 127 Then
                line.Append(ChrW(b))
                If telnet AndAlso echo Then output.Write({CByte(b)}, 0, 1)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Answers a telnet command from the client: the switch offered echo and suppress-go-ahead
    ''' and refuses any other option; subnegotiations are skipped.
    ''' </summary>
    Private Sub Negotiate()
        Dim command = input.ReadByte()
        If command = WILL OrElse command = WONT OrElse command = [DO] OrElse command = DONT Then
            Dim [option] = input.ReadByte()
            If command = WILL Then
                output.Write({IAC, DONT, CByte([option])}, 0, 3)
            ElseIf command = [DO] AndAlso [option] <> ECHO AndAlso [option] <> SGA Then
                output.Write({IAC, WONT, CByte([option])}, 0, 3)
            End If
        ElseIf command = SB Then
            Dim previous = 0, b = 0
            Do Until (previous = IAC AndAlso b = SE) OrElse b < 0
                previous = b
                b = input.ReadByte()
            Loop
        End If
    End Sub

    Private Sub Print(text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        output.Write(bytes, 0, bytes.Length)
        output.Flush()
    End Sub
End Class
