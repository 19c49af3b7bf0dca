''' <summary>
''' Drives the wizard through its controls, on a UI thread of its own, against the stand-in
''' switch on a free loopback port. Each test gets a new stand-in and a new wizard.
''' </summary>
Public Class WizardTests
    Implements IDisposable

    Private Const TelnetPassword = "secret", EnablePassword = "enable1"
    Private ReadOnly standIn As Process
    Private ReadOnly tcpPort As Integer = FreePort()
    Private form As MainForm

    Public Sub New()
        ' String.Join puts spaces between the four values, giving arguments such as "50123 8
        ' secret enable1" for SwitchStub.exe.
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SwitchStub.exe"), String.Join(" ", tcpPort, 8, TelnetPassword, EnablePassword))
        info.UseShellExecute = False
        ' With stdin and stdout redirected, the test can type on the process's console and read
        ' its replies, as RunningConfig does later.
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        standIn = Process.Start(info)
        ' The console's first prompt comes once the telnet listener is up; the test reads the
        ' running configuration there, in privileged mode.
        Dim c As Integer
        ' Reads one character at a time until the ">" prompt, or until Read returns -1 at end of
        ' output, so a process that exits early cannot hang the constructor.
        Do
            c = standIn.StandardOutput.Read()
        Loop Until c = AscW(">"c) OrElse c < 0
        standIn.StandardInput.Write("enable" & vbLf & EnablePassword & vbLf)

        ' lwswitch2.log goes into the working directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        ' The Shown handler sets this event, so the constructor returns only once the form is on
        ' screen and form.Invoke has a window to post to.
        Dim shown As New ManualResetEventSlim()
        Dim ui As New Thread(Sub()
                                 form = New MainForm()
                                 AddHandler form.Shown, Sub() shown.Set()
                                 Application.Run(form)
                             End Sub)
        ' Windows Forms needs an STA thread, and Application.Run keeps its message loop going
        ' until Dispose closes the form.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(shown.Wait(30000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        OnUI(Sub()
                 ' Closing without the exit question, as after a finished operation.
                 GetType(MainForm).GetField("closeForm", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, True)
                 ' A switch exists only after a test has started connecting, so tests that never
                 ' connect skip this.
                 If Member("switch") IsNot Nothing Then Member("switch").Dispose()
                 form.Close()
             End Sub)
        ' Trace.Listeners is shared by the whole process, so closing and clearing it stops one
        ' test's listeners from receiving the next test's output.
        For Each listener As TraceListener In Trace.Listeners
            listener.Close()
        Next
        Trace.Listeners.Clear()
        ' Waiting for the exit ensures the process is gone before the next test starts its own on
        ' a new port.
        standIn.Kill()
        standIn.WaitForExit()
    End Sub

    <Fact>
    Public Sub ConnectingOverTelnetReadsThePorts()
        Connect(TelnetPassword, EnablePassword, tcpPort)
        ' Output() is the failure message, so a failed wait shows everything the switch printed.
        Assert.True(Wait(Function() Member("pages").SelectedTab Is Member("actionChoicePage")), Output())
        ' The names come from the switch's "show interfaces status", picked out by Switch.Start's
        ' regex.
        Assert.Equal(Enumerable.Range(1, 8).Select(Function(i) "Fa0/" & i), DirectCast(Member("switch"), Switch).Ports.Select(Function(p) p.Name))
    End Sub

    <Fact>
    Public Sub ConfiguringFromScratchSetsTheAddressMaskAndPortModes()
        Connected()
        ClickNext()
        OnUI(Sub() Member("newAddress").Text = "10.1.2.3")
        OnUI(Sub() Member("newNetmask").Text = "255.255.255.0")
        ' With 2 trunk ports, the assertion below expects ports 7 and 8 as trunk and ports 1 to 6
        ' as access.
        OnUI(Sub() Member("trunkPorts").Value = 2)
        ClickNext()
        Assert.True(Wait(Function() Output().Contains("Switch configured successfully.")), Output())

        Dim config = RunningConfig()
        Assert.Contains("interface Vlan1" & vbLf & " ip address 10.1.2.3 255.255.255.0", config)
        For port = 1 To 8
            Assert.Contains("interface FastEthernet0/" & port & vbLf & " switchport mode " & If(port > 6, "trunk", "access") & vbLf, config)
        Next
    End Sub

    <Fact>
    Public Sub DownloadWritesTheRunningConfigurationToTheFile()
        Dim file = Path.GetTempFileName()
        Connected()
        ChooseFile("downloadConfig", file)
        Assert.True(Wait(Function() Output().Contains("Switch configuration downloaded successfully.")), Output())
        ' The file's lines are joined with LF and trimmed to match RunningConfig, which ends at
        ' "end" with no line break after it.
        Assert.Equal(RunningConfig(), String.Join(vbLf, IO.File.ReadAllLines(file)).Trim())
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub UploadOfAnEditedConfigurationChangesTheSwitch()
        Dim file = Path.GetTempFileName()
        ' Matching the LF after "FastEthernet0/3" means only that interface's header line is
        ' edited; the trunk line goes directly under it.
        IO.File.WriteAllText(file, RunningConfig().Replace("hostname Switch", "hostname Lab").Replace("FastEthernet0/3" & vbLf, "FastEthernet0/3" & vbLf & " switchport mode trunk" & vbLf))
        Connected()
        ChooseFile("uploadConfig", file)
        Assert.True(Wait(Function() Output().Contains("Switch configuration uploaded successfully.")), Output())
        Dim config = RunningConfig()
        Assert.Contains("hostname Lab" & vbLf, config)
        Assert.Contains("interface FastEthernet0/3" & vbLf & " switchport mode trunk" & vbLf, config)
        IO.File.Delete(file)
    End Sub

    <Theory>
    <InlineData("wrong", EnablePassword, True, "The switch refused the telnet password.")>
    <InlineData(TelnetPassword, "wrong", True, "The switch refused the enable password.")>
    <InlineData(TelnetPassword, EnablePassword, False, "refused")>
    Public Sub AFailedConnectionIsPrintedAndGoesNoFurther(telnet As String, enable As String, listening As Boolean, message As String)
        ' In the third case, FreePort hands back a port on which nothing listens, so the
        ' connection fails and its error text contains "refused".
        Connect(telnet, enable, If(listening, tcpPort, FreePort()))
        Assert.True(Wait(Function() Output().Contains(message)), Output())
        ' After a failed connection the wizard must not offer the next page.
        Assert.False(CBool(OnUI(Function() Member("nextButton").Enabled)))
    End Sub

    <Fact>
    Public Sub UploadOfAFileThatDoesNotExistFails()
        Connected()
        ChooseFile("uploadConfig", Path.Combine(Path.GetTempPath(), "no-such-dir", "switch.cfg"))
        ' The folder in the path does not exist either, and either exception name in the output
        ' passes.
        Assert.True(Wait(Function() Output().Contains("FileNotFoundException") OrElse Output().Contains("DirectoryNotFoundException")), Output())
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose an unused port; stopping the listener frees that port for
        ' the next user.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Assigning to the function's name sets its return value.
        FreePort = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub Connect(telnet As String, enable As String, port As Integer)
        OnUI(Sub() Member("ethernetConnection").Checked = True)
        ClickNext()
        OnUI(Sub() Member("hostname").Text = "127.0.0.1")
        OnUI(Sub() Member("tcpPort").Text = port.ToString())
        OnUI(Sub() Member("telnetPassword").Text = telnet)
        OnUI(Sub() Member("enablePassword2").Text = enable)
        ClickNext()
    End Sub

    Private Sub Connected()
        Connect(TelnetPassword, EnablePassword, tcpPort)
        Assert.True(Wait(Function() Member("pages").SelectedTab Is Member("actionChoicePage")), Output())
    End Sub

    Private Sub ChooseFile(action As String, file As String)
        OnUI(Sub() Member(action).Checked = True)
        ClickNext()
        OnUI(Sub() Member("configPath").Text = file)
        ClickNext()
    End Sub

    Private Sub ClickNext()
        ' PerformClick runs the button's click handler on the UI thread, as a real click would.
        OnUI(Sub() Member("nextButton").PerformClick())
    End Sub

    Private Function Output() As String
        Return OnUI(Function() Member("output").Text)
    End Function

    ''' <summary>
    ''' The stand-in's running configuration as its console shows it, from the first "!" to
    ''' "end", in lines ended by LF.
    ''' </summary>
    Private Function RunningConfig() As String
        standIn.StandardInput.Write("show running-config" & vbLf)
        Dim lines As New List(Of String)
        Dim line As String
        Do
            line = standIn.StandardOutput.ReadLine()
            ' Once the first "!" line is kept, every later line is kept too, so the header before
            ' it is dropped and the last line kept is "end".
            If line.StartsWith("!") OrElse lines.Count > 0 Then lines.Add(line)
        Loop Until line = "end"
        Return String.Join(vbLf, lines)
    End Function

    ''' <summary>
    ''' Polls the condition on the UI thread for up to 30 seconds.
    ''' </summary>
    Private Function Wait(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(30)
        ' The condition runs on the UI thread, so it reads controls on the thread that owns them.
        Do Until OnUI(condition)
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Sub OnUI(action As Action)
        ' Invoke blocks until the action has run, so test steps happen in order.
        form.Invoke(action)
    End Sub

    Private Function OnUI(Of T)(f As Func(Of T)) As T
        Return DirectCast(form.Invoke(f), T)
    End Function

    ''' <summary>
    ''' A private control or field of the wizard; in Visual Basic a WithEvents control is a
    ''' property.
    ''' </summary>
    Private Function Member(name As String) As Object
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim p = GetType(MainForm).GetProperty(name, flags)
        ' A name that is neither a property nor a field makes GetField return Nothing, and the
        ' call then throws.
        Return If(p IsNot Nothing, p.GetValue(form), GetType(MainForm).GetField(name, flags).GetValue(form))
    End Function
End Class
