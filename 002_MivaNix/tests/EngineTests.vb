' Builds engine state for the tests and then exercises the shared clsAmc. The Engine module adds
' device nodes to the shared device document, finds them by id, builds operation lists, reads the
' log, swaps settings by reflection and makes temporary folders. EngineTests uses these helpers to
' check version comparison, device grouping, operation scheduling, LWRP parsing into ports, update
' lists, XML export and logging. Most calls that touch engine state go through UiThread.Invoke,
' and waits poll with UiThread.WaitFor. Because one engine is shared, each test uses its own
' 127.0.0.x address to keep its devices and log lines apart.
Imports System.IO
Imports System.Net

' Devices, operations, log, settings (Friend in MivaNix) and folders for the engine tests.
Friend Module Engine
    ''' <summary>
    ''' Builds the node with CreateUnknownDeviceNode, optionally adds script and deviceType
    ''' elements, and appends it to the document element, all on the thread that owns the document.
    ''' </summary>
    Public Sub AddDevice(id As String, Optional script As String = Nothing, Optional deviceType As String = Nothing)
        UiThread.Invoke(
            Sub()
                Dim info As XmlDocument = UiThread.Amc.DeviceInfo
                Dim node As XmlNode = UiThread.Amc.CreateUnknownDeviceNode(id)
                ' AppendChild returns the new element, so its InnerText can be set in the same
                ' statement.
                If script IsNot Nothing Then node.AppendChild(info.CreateElement("amcConfigurationManager")).InnerText = script
                If deviceType IsNot Nothing Then node.AppendChild(info.CreateElement("deviceType")).InnerText = deviceType
                info.DocumentElement.AppendChild(node)
            End Sub)
    End Sub

    Public Function Device(id As String) As XmlNode
        ' Returns Nothing when no node has that id attribute. Tests use this to check that a
        ' device was not added.
        Return UiThread.Amc.DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & id & "']")
    End Function

    ' Each op is {device id, type, argument, description}.
    Public Function Operations(ParamArray ops As String()()) As XmlDocument
        Dim doc As XmlDocument = clsOperationList.CreateOperationList()
        For Each op As String() In ops
            ' CreateOperationNode takes the type before the device id, so op(1) is passed ahead of
            ' op(0).
            doc.DocumentElement.AppendChild(clsOperationList.CreateOperationNode(doc, op(1), op(0), op(2), op(3)))
        Next
        Return doc
    End Function

    Public Function LogLines() As List(Of String)
        ' Collects every description text in the log, in document order, on the UI thread.
        Return UiThread.Invoke(Function() UiThread.Amc.GetLog().SelectNodes("//description").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToList)
    End Function

    Public Function WaitForLog(ParamArray lines As String()) As Boolean
        ' This is true once each given line is the exact description of some message. Unlike
        ' Logged, it does no substring match, so the full text must be passed.
        Return UiThread.WaitFor(Function() lines.All(Function(l) UiThread.Amc.GetLog().SelectSingleNode("//message[description='" & l & "']") IsNot Nothing))
    End Function

    Public Function SetSetting(name As String, value As Object) As Object
        ' The settings class is not public in the engine assembly, so it is reached by reflection
        ' through its Default property.
        Dim settings As Type = GetType(clsAmc).Assembly.GetType("MivaNix.My.MySettings")
        Dim instance As Object = settings.GetProperty("Default").GetValue(Nothing)
        ' The old value is read before the new one is set, and it is returned so callers can
        ' restore it.
        SetSetting = settings.GetProperty(name).GetValue(instance)
        settings.GetProperty(name).SetValue(instance, value)
    End Function

    Public Function TempFolder() As String
        ' The GUID without dashes gives every call its own folder, so tests do not share files.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "MivaNixTests-" & Guid.NewGuid.ToString("N"))).FullName
    End Function
End Module

Public Class EngineTests
    Private ReadOnly amc As clsAmc = UiThread.Amc

    <Fact>
    Public Sub VersionsCompareByTheirParts()
        ' Parts compare as numbers, so 10 beats 9.
        Assert.True(AmcUtil2.VersionCompare("1.10", "1.9") > 0)
        ' A missing part counts lower, so 1.2 is below 1.2.1.
        Assert.True(AmcUtil2.VersionCompare("1.2", "1.2.1") < 0)
        ' Letters compare without case, and "." and "-" both separate parts, so 1.2b equals 1-2B.
        Assert.Equal(0, AmcUtil2.VersionCompare("1.2b", "1-2B"))
        Assert.True(AmcUtil2.VersionCompare("2.0a", "2.0b") < 0)
        ' An empty version is below 0.1.
        Assert.True(AmcUtil2.VersionCompare("", "0.1") < 0)
    End Sub

    <Fact>
    Public Sub DevDBViewGroupsDevices()
        Dim doc As New XmlDocument
        doc.LoadXml("<d><n><ipAddr>10.0.1.20</ipAddr><deviceType>Node</deviceType></n><n><ipAddr>10.0.1.3</ipAddr><deviceType>Node</deviceType></n>" &
                    "<n><ipAddr>10.0.2.5</ipAddr><deviceType>Mixer</deviceType></n><n><ipAddr>10.1.0.7</ipAddr></n><n><deviceType>Mixer</deviceType></n></d>")
        Dim devices As XmlNodeList = doc.SelectNodes("d/n"), view As New clsDevDBView
        ' Devices without a deviceType are grouped under "(other)". Inside each type, the devices
        ' are keyed by address.
        Dim byType = view.GetDeviceList(devices, amcGroupKeys.DeviceType, "(none)")
        Assert.Equal({"(other)", "Mixer", "Node"}, byType.Keys.ToArray)
        Assert.Equal({"010.000.001.003", "010.000.001.020"}, byType("Node").Keys.ToArray)
        ' A device with no address is listed under 0.0.0.0.
        Assert.Equal({"000.000.000.000", "010.000.002.005"}, byType("Mixer").Keys.ToArray)
        ' Class C keys are the network address with mask 255.255.255.0. The device with no address
        ' falls under "(other)".
        Assert.Equal({"(other)", "10.0.1.0/255.255.255.0", "10.0.2.0/255.255.255.0", "10.1.0.0/255.255.255.0"}, view.GetDeviceList(devices, amcGroupKeys.IPv4SubnetClassC, "(all)").Keys.ToArray)
        Assert.Equal(3, view.GetDeviceList(devices, amcGroupKeys.IPv4SubnetClassB, "10.0.0.0/255.255.0.0").Single.Value.Count)
        ' Grouped by address there is one group per device, five in all.
        Assert.Equal(5, view.GetDeviceList(devices, amcGroupKeys.IPv4Address, "").Count)
        Assert.Empty(view.GetDeviceList(devices, amcGroupKeys.DeviceType, "Router"))
    End Sub

    <Fact>
    Public Sub OperationListHoldsEngineOperations()
        ' The characters / and : in this type become underscores in the backup file name, giving
        ' [Node_8_x].
        AddDevice("127.0.0.61", deviceType:="Node/8:x")
        AddDevice("127.0.0.62")
        Dim doc As XmlDocument = clsOperationList.CreateOperationList()
        Dim backup As XmlNode = UiThread.Invoke(Function() amc.CreateOperationNode_ConfigurationBackup(doc, "127.0.0.61", "sub"))
        ' The argument is an [OUTXML] path under the configuration archive, in the given
        ' subfolder, with a name that starts with today's date.
        Assert.StartsWith("[OUTXML]" & Path.Combine(AppData.ConfigarchPath(), "sub", Now.ToString("yyyy-MM-dd")), backup.Attributes("arg").Value)
        Assert.EndsWith(" [Node_8_x] 127.0.0.61.xml", backup.Attributes("arg").Value)
        ' No backup for a device of unknown type or an unknown device; an operation for a device
        ' that isn't there is logged and dropped.
        Assert.Null(UiThread.Invoke(Function() amc.CreateOperationNode_ConfigurationBackup(doc, "127.0.0.63")))
        ' All three calls run inside one UI call, so no other work on that thread runs between
        ' them.
        UiThread.Invoke(Sub()
                            amc.ScheduleOperations(Nothing)
                            amc.ConfigurationBackup("127.0.0.62")
                            amc.ScheduleOperations(Operations({"127.0.0.63", "amcConfigurationManager:ConfigurationBackup", "[DEVUPDT]", "x"}))
                        End Sub)
        Assert.True(WaitForLog("Operation canceled. Device node not found 127.0.0.63"))
        Assert.DoesNotContain(LogLines(), Function(l) l.StartsWith("127.0.0.62"))
    End Sub

    <Fact>
    Public Sub DeviceNodeTurnsLwrpConfigurationIntoPorts()
        AddDevice("127.0.0.64")
        Dim update As New XmlDocument
        update.LoadXml("<dratarelDevice id='127.0.0.64'><operationProgress>done</operationProgress><configuration format='LWRP'>" &
            "<global><lwrpCommand>IP LWCLK_PRIO:3 LWCLK_MODE:2</lwrpCommand></global><audioSources>" &
            "<lwrpCommand>SRC 1 PSNM:""Studio A"" RTPE:1 RTPA:239.192.0.5:5004 RTPP:12</lwrpCommand>" &
            "<lwrpCommand>SRC 2 PSNM:""Back"" LWSE:1 LWSA:239.193.1.2</lwrpCommand>" &
            "<lwrpCommand>SRC 3 PSNM:Off RTPE:0 RTPA:239.192.0.9</lwrpCommand></audioSources><audioDestinations>" &
            "<lwrpCommand>DST 1 NAME:""Out 1"" ADDR:239.192.0.7 NCHN:2</lwrpCommand>" &
            "<lwrpCommand>DST 2 NAME:Sur ADDR:239.196.0.8</lwrpCommand></audioDestinations><gpioPorts>" &
            "<lwrpCommand>GPO 1 NAME:Relay SRCA:""239.192.0.3 x""</lwrpCommand></gpioPorts></configuration></dratarelDevice>")
        ' UpdateDeviceNode merges the update into the node with the same id and turns each
        ' lwrpCommand into a port element.
        UiThread.Invoke(Sub() amc.UpdateDeviceNode(update))
        ' The node is cloned on the UI thread, so the assertions read a copy the engine cannot
        ' change meanwhile.
        Dim node As XmlNode = UiThread.Invoke(Function() Device("127.0.0.64").CloneNode(True))
        ' Each port is flattened to its child texts joined by commas, for example id, name, mode
        ' and channel for sources.
        Dim ports = Function(section As String) node.SelectNodes("configuration/" & section & "/port").Cast(Of XmlNode).Select(Function(p) String.Join(",", p.ChildNodes.Cast(Of XmlNode).Select(Function(c) c.InnerText))).ToArray
        Assert.Equal("done", node.SelectSingleNode("operationProgress").InnerText)
        Assert.Equal("32", node.SelectSingleNode("configuration/global/qos").InnerText)
        Assert.Equal({"1,Studio A,fast,5", "2,Back,backfeed,258", "3,Off,disabled,9"}, ports("audioSources"))
        Assert.Equal({"1,7,Out 1,stereo", "2,8,Sur,8-ch"}, ports("audioDestinations"))
        ' The GPO source is the first word of the quoted SRCA value.
        Assert.Equal({"1,239.192.0.3,Relay"}, ports("gpioPorts"))
        ' An update for a device that isn't listed adds nothing.
        update.DocumentElement.SetAttribute("id", "127.0.0.65")
        UiThread.Invoke(Sub() amc.UpdateDeviceNode(update))
        ' Nothing here means the update for the unknown id added no node.
        Assert.Null(UiThread.Invoke(Function() Device("127.0.0.65")))
    End Sub

    <Fact>
    Public Sub SoftwareUpdateListRecommendsNewestVersion()
        ' The tag is both a unique file suffix and the fileNamePattern, so only this test's files
        ' match.
        Dim tag As String = "_t" & Guid.NewGuid.ToString("N") & ".upd"
        Dim folder As String = Path.Combine(AppData.FirmwarePath(), "t" & tag)
        Directory.CreateDirectory(Path.Combine(folder, "old"))
        For Each name As String In {"1.9", "1.10", Path.Combine("old", "1.10.2"), "notes"}
            File.WriteAllText(Path.Combine(folder, name & tag), "")
        Next
        Dim device As New XmlDocument
        device.LoadXml("<d><firmwareUpdatePackage><fileNamePattern>" & tag & "</fileNamePattern></firmwareUpdatePackage></d>")
        Try
            ' A file name without a version is left out.
            Dim list As XmlNodeList = amc.GetSoftwareUpdateInformation(device.DocumentElement)
            ' Versions are taken from files in subfolders too, as old/1.10.2 shows. They are
            ' sorted as strings only to make the order fixed.
            Assert.Equal({"1.10", "1.10.2", "1.9"}, list.Cast(Of XmlNode).Select(Function(n) n.InnerText).OrderBy(Function(v) v).ToArray)
            ' The highest version by part comparison wins, 1.10.2 over 1.10 over 1.9, and its
            ' sourceURL is the full file path.
            Assert.Equal(Path.Combine(folder, "old", "1.10.2" & tag), amc.GetRecommendedUpdate(list).Attributes("sourceURL").Value)
            Assert.Equal("1.10.2", amc.GetRecommendedUpdateVersion(list))
        Finally
            Directory.Delete(folder, True)
        End Try
        ' With the folder deleted nothing matches, and the result is Nothing rather than an empty
        ' list.
        Assert.Null(amc.GetSoftwareUpdateInformation(device.DocumentElement))
        ' A node without firmwareUpdatePackage also gives Nothing.
        Assert.Null(amc.GetSoftwareUpdateInformation(device.CreateElement("d")))
        ' No list gives an empty version string.
        Assert.Equal("", amc.GetRecommendedUpdateVersion(Nothing))
    End Sub

    <Fact>
    Public Sub ExportXmlWritesDeviceListOrItsTransform()
        AddDevice("127.0.0.66")
        Dim folder As String = TempFolder(), xslt As String = Path.Combine(folder, "list.xslt")
        File.WriteAllText(xslt, "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='text'/>" &
                          "<xsl:template match='/'>found <xsl:value-of select=""//dratarelDevice[@id='127.0.0.66']/ipAddr""/></xsl:template></xsl:stylesheet>")
        UiThread.Invoke(Sub()
                            ' The first export writes the device document as XML. The second
                            ' applies the stylesheet and writes its text output.
                            amc.ExportXML(Path.Combine(folder, "devices.xml"))
                            amc.ExportXML(Path.Combine(folder, "devices.txt"), xslt)
                        End Sub)
        Dim saved As New XmlDocument
        saved.Load(Path.Combine(folder, "devices.xml"))
        Assert.NotNull(saved.SelectSingleNode("devices/dratarelDevice[@id='127.0.0.66']/ipAddr"))
        Assert.Equal("found 127.0.0.66", File.ReadAllText(Path.Combine(folder, "devices.txt")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub LogKeepsFilesAndSendsMessages()
        ' GUID suffixes make the texts unique, so matches in the shared log and the daily file
        ' come from this run.
        Dim errorText As String = "error " & Guid.NewGuid.ToString, infoText As String = "info " & Guid.NewGuid.ToString
        ' The test binds the standard syslog UDP port 514 on loopback to catch what the engine
        ' sends. The 10 s ReceiveTimeout makes Receive throw instead of hanging.
        Using syslog As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 514))
            syslog.Client.ReceiveTimeout = 10000
            Dim old As Object = SetSetting("Logger_SyslogHostAddr", "127.0.0.1")
            Try
                ' ReloadConfig makes the engine read the new syslog host setting.
                UiThread.Invoke(Sub() amc.ReloadConfig())
                ' Traced from another thread, as the engine's workers do.
                clsLog.TraceSource.TraceEvent(TraceEventType.Information, 0, infoText)
                clsLog.TraceSource.TraceEvent(TraceEventType.Error, 0, errorText)
                Assert.True(WaitForLog(infoText, errorText))
                ' Below the level (Warning), the information message is not sent.
                Dim sender As New IPEndPoint(IPAddress.Any, 0), line As String
                ' Datagrams are read until the error line arrives, and the test fails if an
                ' earlier one carries the information text.
                Do
                    line = Text.Encoding.UTF8.GetString(syslog.Receive(sender))
                    Assert.DoesNotContain(infoText, line)
                Loop Until line.EndsWith(errorText)
                ' The datagram is the priority in angle brackets, a "MMM dd HH:mm:ss" timestamp,
                ' the "iProbe:" tag, and the message.
                Assert.Matches("^<11>\w{3} \d\d \d\d:\d\d:\d\d iProbe: " & errorText & "$", line)
                ' A syslog receiver reads priority 11 as facility User, severity Error.
                Dim entry As New MessageEntry(CType(11 Mod 8, MessageEntryType), CType(11 \ 8, MessageEntryFacility), Now, sender.Address.ToString, errorText)
                Assert.Equal("Error User 127.0.0.1", entry.Type.ToString & " " & entry.Facility.ToString & " " & entry.IP)
            Finally
                SetSetting("Logger_SyslogHostAddr", old)
                ' The setting is restored and reloaded in Finally, so later tests do not send to
                ' this receiver.
                UiThread.Invoke(Sub() amc.ReloadConfig())
            End Try
            ' With no host, nothing is sent.
            UiThread.Invoke(Sub() clsLog.TraceSource.TraceEvent(TraceEventType.Critical, 0, errorText))
            ' The test waits briefly, then expects no datagram queued on the socket.
            Threading.Thread.Sleep(300)
            Assert.Equal(0, syslog.Available)
        End Using
        Dim message As XmlNode = UiThread.Invoke(Function() amc.GetLog().SelectSingleNode("//message[description='" & errorText & "']"))
        Assert.Equal("Error", message("severity").InnerText)
        ' Only messages more severe than Informational go to the daily file.
        Dim daily As String = File.ReadAllText(Path.Combine(AppData.LogPath(), Now.ToString("yyyy-MM-dd") & ".xml"))
        Assert.Contains("<description>" & errorText & "</description>", daily)
        Assert.DoesNotContain(infoText, daily)
        ' The time is on the 24-hour clock, as syslog wants it.
        Dim logged As Date = Date.ParseExact(message("time").InnerText, "MMM dd HH:mm:ss", Globalization.CultureInfo.CurrentCulture)
        ' The check allows 5 s before and 60 s after, covering the time the test itself takes.
        Assert.InRange((Now - logged).TotalSeconds, -5, 60)
    End Sub
End Class
