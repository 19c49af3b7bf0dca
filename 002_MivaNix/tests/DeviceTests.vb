''' <summary>
''' The engine against the stand-in device (stubs/device), each test on its own loopback address.
''' </summary>
Public Class DeviceTests
    ''' <summary>
    ''' Runs the stand-in device and keeps what it prints.
    ''' </summary>
    Private Class StandInDevice
        Implements IDisposable
        Private process As Process
        Public ReadOnly Output As New Concurrent.ConcurrentQueue(Of String)

        Public Sub New(arguments As String)
            ' The executable is found relative to the test assembly's folder, five levels up and
            ' then into the device project's Debug net48 output, so that project must be built
            ' before these tests run.
            Dim exe As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DeviceTests).Assembly.Location), "../../../../../stubs/device/bin/Debug/net48/StandInDevice.exe")
            ' It is started through mono, with the path quoted so that spaces in it survive.
            ' Output is redirected because the constructor waits on what the device prints, and
            ' redirection needs UseShellExecute set to False.
            process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' The handler is attached before BeginOutputReadLine starts the reads, so no line is
            ' missed. The Nothing that marks end of stream is not queued.
            AddHandler process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Output.Enqueue(e.Data)
            process.BeginOutputReadLine()
            ' The constructor polls every 50 ms for a line that is exactly "ready" and gives up
            ' after 20 s. A timeout raises no error, so the test's own waits and assertions decide
            ' the outcome.
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do Until Output.Contains("ready") OrElse watch.ElapsedMilliseconds > 20000
                Threading.Thread.Sleep(50)
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The process is killed only if it is still running. WaitForExit makes sure it is gone
            ' before the Using block ends.
            If Not process.HasExited Then process.Kill()
            process.WaitForExit()
        End Sub
    End Class

    ''' <summary>
    ''' This is the one engine shared through UiThread. Calls that change its state go through
    ''' UiThread.Invoke.
    ''' </summary>
    Private ReadOnly amc As clsAmc = UiThread.Amc

    ''' <summary>
    ''' Puts the device into the list and reads its information, as a program does for a device it
    ''' found; waits until the engine has nothing left to do.
    ''' </summary>
    Private Sub Refresh(id As String)
        ' The node is added only when the list lacks the address, so refreshing a known device
        ' adds no second node.
        If Device(id) Is Nothing Then AddDevice(id)
        UiThread.Invoke(Sub() amc.RefreshDeviceInformation(id))
        ' The refresh queues engine tasks. The test waits until amc.Tasks is empty and asserts
        ' that the wait did not time out.
        Assert.True(UiThread.WaitFor(Function() amc.Tasks.Count = 0))
    End Sub

    ''' <summary>
    ''' This is a substring match over every log description. Callers can pass a prefix, such as the
    ''' backup line, whose file name is not known beforehand.
    ''' </summary>
    Private Function Logged(text As String) As Boolean
        Return LogLines().Any(Function(line) line.Contains(text))
    End Function

    <Fact>
    Public Sub DeviceInformationAndConfigurationAreRead()
        ' The host name studio-b comes back as hostName and inside port names, for example
        ' "studio-b 1".
        Using New StandInDevice("127.0.0.21 studio-b")
            Refresh("127.0.0.21")
            ' The configuration can arrive after the refresh tasks are done, so the test waits
            ' again until both audio source ports are present.
            Assert.True(UiThread.WaitFor(Function() Device("127.0.0.21").SelectNodes("configuration/audioSources/port").Count = 2))
            Dim node As XmlNode = Device("127.0.0.21")
            Assert.Equal("StandIn Node", node("deviceType").InnerText)
            Assert.Equal("http://127.0.0.21/icon.png", node("icon").InnerText)
            Assert.Equal("1.2.3", node.SelectSingleNode("softwareTable/softwareRunning").InnerText)
            Assert.Equal("studio-b", node("hostName").InnerText)
            ' The icon is saved in an Icons folder beside the log folder and is named from the
            ' type and the running version: "StandIn Node" and "1.2.3" give "StandIn Node
            ' 1.2.3.png".
            Assert.True(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(AppData.LogPath()), "Icons", "StandIn Node 1.2.3.png")))
            Assert.Equal("studio-b 1", node.SelectSingleNode("configuration/audioSources/port[id='1']/name").InnerText)
            Assert.Equal("2", node.SelectSingleNode("configuration/audioDestinations/port[id='2']/channel").InnerText)
            Assert.True(Logged("127.0.0.21 get configuration completed"))
        End Using
    End Sub

    <Fact>
    Public Sub DeviceBehindALoginIsRead()
        ' SetSetting returns the old value so the Finally block can restore it. The device is
        ' started with the same password.
        Dim old As Object = SetSetting("Device_UserPassword", "secret2")
        ' Its pages ask for a login, its home page gives the icon as a favicon, and its LWRP lines
        ' end with CR alone.
        Try
            Using New StandInDevice("127.0.0.29 studio-d --password secret2 --favicon --cr")
                Refresh("127.0.0.29")
                Assert.True(UiThread.WaitFor(Function() Device("127.0.0.29").SelectNodes("configuration/audioSources/port").Count = 2))
                Assert.Equal("StandIn Node", Device("127.0.0.29")("deviceType").InnerText)
                Assert.Equal("http://127.0.0.29/icon.png", Device("127.0.0.29")("icon").InnerText)
            End Using
        Finally
            SetSetting("Device_UserPassword", old)
        End Try
    End Sub

    <Fact>
    Public Sub DriverIsKnownByLwrpAlone()
        Using New StandInDevice("127.0.0.22 driver-pc --driver")
            Refresh("127.0.0.22")
            Assert.Equal("IP-Audio Driver for Windows", Device("127.0.0.22")("deviceType").InnerText)
            Assert.Equal("driver-pc", Device("127.0.0.22")("hostName").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub BackupThenRestorePutsTheConfigurationBack()
        Using New StandInDevice("127.0.0.23 studio-c")
            Refresh("127.0.0.23")
            ' The backup runs as engine tasks. The wait needs both an empty task list and the log
            ' line, which carries the output path.
            UiThread.Invoke(Sub() amc.ConfigurationBackup("127.0.0.23"))
            Assert.True(UiThread.WaitFor(Function() amc.Tasks.Count = 0 AndAlso Logged("127.0.0.23 configuration backup to")))
            ' Backup files end in " <address>.xml". Max takes the greatest name, which is the
            ' newest because the names begin with a yyyy-MM-dd date.
            Dim file As String = IO.Directory.GetFiles(AppData.ConfigarchPath(), "* 127.0.0.23.xml").Max()
            Dim backup As New XmlDocument
            backup.Load(file)
            Assert.Equal("LWRP", backup.SelectSingleNode("configuration/@format").Value)
            Assert.Contains("PSNM:""studio-c 1""", backup.SelectSingleNode("configuration/audioSources/lwrpCommand").InnerText)

            Dim lwrp As New amcScriptInterface("127.0.0.23")
            ' Source 1 is renamed directly over LWRP, and the SRC query confirms the change took
            ' effect before the restore.
            lwrp.AMCExecLWRP("127.0.0.23", 93, "SRC 1 PSNM:""Changed""" & vbCrLf)
            Assert.Contains("PSNM:""Changed""", lwrp.AMCExecLWRP("127.0.0.23", 93, "SRC" & vbCrLf))
            UiThread.Invoke(Sub() amc.ConfigurationRestore("127.0.0.23", file))
            ' The wait needs the full completion line with the file path, so a failed restore
            ' makes this wait time out.
            Assert.True(UiThread.WaitFor(Function() amc.Tasks.Count = 0 AndAlso Logged("127.0.0.23 configuration restore from " & file & " completed")))
            Assert.Contains("PSNM:""studio-c 1""", lwrp.AMCExecLWRP("127.0.0.23", 93, "SRC" & vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub RestoreOfAFileWithoutConfigurationFails()
        Using New StandInDevice("127.0.0.24")
            Refresh("127.0.0.24")
            Dim file As String = IO.Path.GetTempFileName()
            ' The file has the LWRP format attribute but no sections. The restore is expected to
            ' log a failure line rather than throw.
            IO.File.WriteAllText(file, "<configuration format=""LWRP""/>")
            UiThread.Invoke(Sub() amc.ConfigurationRestore("127.0.0.24", file))
            Assert.True(UiThread.WaitFor(Function() Logged("127.0.0.24 configuration restore from " & file & " failed")))
        End Using
    End Sub

    <Fact>
    Public Sub DeviceThatDoesNotAnswerGetsNoTypeNorBackup()
        ' No device runs at this address, so the refresh reads nothing, but the task list still
        ' empties.
        Refresh("127.0.0.25")
        Assert.Null(Device("127.0.0.25")("deviceType"))
        Assert.Null(Device("127.0.0.25")("configuration"))
        Dim doc As XmlDocument = clsOperationList.CreateOperationList()
        ' Without a deviceType the engine builds no backup operation and returns Nothing.
        Assert.Null(amc.CreateOperationNode_ConfigurationBackup(doc, "127.0.0.25"))
    End Sub

    <Fact>
    Public Sub AdvertisedDeviceIsFoundThenForgottenAfterItsTimeout()
        ' The listener is created on the UI thread. Its 3 s Timeout is how long a device may go
        ' unheard before a sweep drops it.
        Dim listener As AdvertListener = UiThread.Invoke(Function() New AdvertListener With {.Timeout = TimeSpan.FromSeconds(3)})
        listener.Restart(Net.IPAddress.Loopback)
        Dim address As Net.IPAddress = Net.IPAddress.Parse("127.0.0.26")
        Using New StandInDevice("127.0.0.26 --http-port 8026 --lwrp-port 9326")
            ' The device is found while it runs. Leaving the Using block stops it, so its adverts
            ' end.
            Assert.True(UiThread.WaitFor(Function() listener.Devices.Any(Function(d) d.Address.Equals(address))))
        End Using
        ' The first sweep comes one default timeout (160 s) after the listener was made.
        Assert.True(UiThread.WaitFor(Function() Not listener.Devices.Any(Function(d) d.Address.Equals(address)), 180000))
        ' The listener is disposed only after the wait, so its sweeps keep running until then.
        listener.Dispose()
    End Sub

    <Fact>
    Public Sub LwrpClientAsksForTheVersion()
        Using device As New StandInDevice("127.0.0.27")
            Dim client As New LwrpClient(Net.IPAddress.Parse("127.0.0.27"))
            client.Connect(Net.IPAddress.Parse("127.0.0.27"))
            ' The device prints every LWRP line it receives after "lwrp < ". Connect alone is
            ' expected to send VER.
            Assert.True(UiThread.WaitFor(Function() device.Output.Contains("lwrp < VER")))
        End Using
    End Sub

    <Fact>
    Public Sub FileIsUploadedToTheDevice()
        Using New StandInDevice("127.0.0.28")
            Dim file As String = IO.Path.GetTempFileName()
            IO.File.WriteAllText(file, "firmware 1.2.4")
            Dim amcInterface As New amcScriptInterface("127.0.0.28")
            amcInterface.HTTPUploadFile("http://127.0.0.28/upload", file, "file", "", "", "", "")
            ' The device returns the stored upload on a GET of the same path, so the body read
            ' back equals the file's text.
            Using response As Net.HttpWebResponse = Http.GetResponse("http://127.0.0.28/upload"), reader As New IO.StreamReader(response.GetResponseStream())
                Assert.Equal("firmware 1.2.4", reader.ReadToEnd())
            End Using
        End Using
    End Sub
End Class
