''' <summary>
''' MivaNix's example: a host program that finds devices through their adverts, reads their
''' information and configuration, backs the configuration up and restores it, and prints the
''' device list and the log. Runs on a message loop, as a Windows Forms program does.
''' </summary>
Module Program
    Private amc As clsAmc
    Private stage As Integer
    Private deviceId As String
    Private backupFile As String
    Private WithEvents timer As New Timer With {.Interval = 500}
    Private ReadOnly watch As Stopwatch = Stopwatch.StartNew()

    Sub Main()
        ' The engine posts its work to the thread that owns this form.
        Dim form As New Form()
        Dim handle As IntPtr = form.Handle
        MainThread.Initialize(form)
        amc = New clsAmc()
        ' Adverts come to this machine's loopback address on the advert port.
        Form1.advertListener.Restart(Net.IPAddress.Loopback)
        Console.WriteLine("Waiting for device adverts...")
        timer.Start()
        Application.Run()
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        ' Every advertised device gets a node in the device list and its information read.
        For Each device As AdvertDevice In Form1.advertListener.Devices
            Dim id As String = device.Address.ToString
            If amc.DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & id & "']") Is Nothing Then
                Console.WriteLine("Found " & id)
                amc.DeviceInfo.DocumentElement.AppendChild(amc.CreateUnknownDeviceNode(id))
                amc.RefreshDeviceInformation(id)
                If deviceId Is Nothing Then deviceId = id
            End If
        Next
        If deviceId Is Nothing Then Return
        Dim node As XmlNode = amc.DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & deviceId & "']")

        Select Case stage
            Case 0
                ' The configuration read automatically has its ports derived.
                If node.SelectSingleNode("configuration//port") Is Nothing OrElse amc.Tasks.Count > 0 Then Return
                Console.WriteLine("Backing up the configuration of " & deviceId)
                amc.ConfigurationBackup(deviceId)
                stage = 1
            Case 1
                If amc.Tasks.Count > 0 Then Return
                backupFile = IO.Directory.GetFiles(AppData.ConfigarchPath(), "* " & deviceId & ".xml").OrderBy(Function(f) IO.File.GetLastWriteTime(f)).LastOrDefault()
                Console.WriteLine("Backup written to " & backupFile)
                ' A change on the device, which the restore undoes.
                Dim lwrp As New amcScriptInterface(deviceId)
                lwrp.AMCExecLWRP(deviceId, 93, "SRC 1 PSNM:""Changed""" & vbCrLf)
                Console.Write("Changed on the device: " & lwrp.AMCExecLWRP(deviceId, 93, "SRC" & vbCrLf))
                Console.WriteLine("Restoring the configuration from it")
                amc.ConfigurationRestore(deviceId, backupFile)
                stage = 2
            Case 2
                If amc.Tasks.Count > 0 Then Return
                Console.Write("Restored on the device: " & New amcScriptInterface(deviceId).AMCExecLWRP(deviceId, 93, "SRC" & vbCrLf))
                stage = 3
        End Select
        If stage = 3 OrElse watch.Elapsed.TotalSeconds > 60 Then
            timer.Stop()
            Console.WriteLine(If(stage = 3, "Done.", "Timed out."))
            Print(amc.DeviceInfo)
            For Each message As XmlNode In amc.GetLog().SelectNodes("messages/message")
                Console.WriteLine(message("time").InnerText & " " & message("severity").InnerText & ": " & message("description").InnerText)
            Next
            Application.Exit()
        End If
    End Sub

    Private Sub Print(doc As XmlDocument)
        Using writer As New XmlTextWriter(Console.Out) With {.Formatting = Formatting.Indented}
            doc.WriteTo(writer)
        End Using
        Console.WriteLine()
    End Sub
End Module
