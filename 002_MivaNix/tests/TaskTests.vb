Imports System.IO

' clsTaskQueue and clsWrkScript as the engine runs them, with scripts in a temporary folder.
Public Class TaskTests
    Implements IDisposable

    ''' <summary>
    ''' The command the backup script stores and the backup test reads back unchanged.
    ''' </summary>
    Private Const Source As String = "SRC 1 PSNM:Mic RTPE:1 RTPA:239.192.0.12 RTPP:12"
    ''' <summary>
    ''' ConfigurationBackup reaches the progress method through the host object's name and
    ''' ConfigurationRestore through a bare global name, so both ways of reaching host methods are
    ''' used; Hold does nothing, and Fail throws a message that is looked for in the progress
    ''' report.
    ''' </summary>
    Private Const Script As String =
        "function ConfigurationBackup(id, conf) { AMC.AMCProgressInformation('reading ' + id);" &
        " var e = conf.AppendChild(conf.CreateElement('configuration')); e.SetAttribute('format', 'LWRP');" &
        " e.AppendChild(conf.CreateElement('audioSources')).AppendChild(conf.CreateElement('lwrpCommand')).InnerText = '" & Source & "'; }" & vbLf &
        "function ConfigurationRestore(id, conf) { AMCProgressInformation('restoring ' + conf.SelectNodes('//lwrpCommand').Count); }" & vbLf &
        "function Hold(id, conf) { }" & vbLf &
        "function Fail(id, conf) { throw new Error('device said no'); }"

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so this field and the files written
    ''' below are set up anew each time and removed in Dispose.
    ''' </summary>
    Private ReadOnly folder As String = TempFolder()
    ' The operationProgress texts the tasks report, as "id: text"; used on the UI thread only.
    Private ReadOnly progress As New List(Of String)
    ''' <summary>
    ''' Reads the task's id from the root's attribute and the text of its operationProgress child.
    ''' </summary>
    Private ReadOnly record As clsTaskQueue.OnIndicateDataEventHandler =
        Sub(data) progress.Add(data.DocumentElement.GetAttribute("id") & ": " & data.DocumentElement("operationProgress").InnerText)

    Public Sub New()
        ' both.vbs shares its base name with both.js, for the check that a location without an
        ' ending finds the .vbs first.
        File.WriteAllText(Path.Combine(folder, "manager.js"), Script)
        File.WriteAllText(Path.Combine(folder, "both.js"), Script)
        File.WriteAllText(Path.Combine(folder, "both.vbs"), "Sub Hold(id, conf)" & vbLf & "End Sub")
        ' Attached on the UI thread, like all use of the queue here.
        UiThread.Invoke(Sub() AddHandler UiThread.Amc.Tasks.OnIndicateData, record)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Detached so the queue stops adding to a list whose test is over.
        UiThread.Invoke(Sub() RemoveHandler UiThread.Amc.Tasks.OnIndicateData, record)
        Directory.Delete(folder, True)
    End Sub

    Private Function Url(name As String) As String
        ' Device locations are given as file: URIs.
        Return New Uri(Path.Combine(folder, name)).AbsoluteUri
    End Function

    Private Shared Function Op(id As String, func As String, arg As String, desc As String) As String()
        ' Device id, the manager function, its argument and a description: the four values each
        ' operation is built from.
        Return {id, "amcConfigurationManager:" & func, arg, desc}
    End Function

    ' Schedules the operations, then gives the status each of the named ones has right after.
    Private Shared Function Run(doc As XmlDocument, ParamArray descs As String()) As String
        ' Scheduling and reading the statuses in one call on the UI thread lets nothing else on
        ' that thread run between them. The description goes into the XPath in quotes, so it must
        ' not contain an apostrophe.
        Return UiThread.Invoke(Function()
                                   UiThread.Amc.ScheduleOperations(doc)
                                   Dim ops As XmlDocument = UiThread.Amc.Tasks.GetOperationsXml()
                                   Return String.Join(" ", descs.Select(Function(d) ops.SelectSingleNode("//operation[operationDesc='" & d & "']/status").InnerText))
                               End Function)
    End Function

    Private Function Progressed(id As String, start As String, Optional part As String = "") As Boolean
        ' With part left empty, Contains always matches, so only the start is checked.
        Return UiThread.WaitFor(Function() progress.Any(Function(p) p.StartsWith(id & ": " & start) AndAlso p.Contains(part)))
    End Function

    ' Waits until earlier tests' tasks are done, so that every slot of the queue is free.
    Private Shared Sub WaitIdle()
        ' Polls for up to a minute rather than the default 20 seconds.
        Assert.True(UiThread.WaitFor(Function() UiThread.Amc.Tasks.Count = 0, 60000))
    End Sub

    <Fact>
    Public Sub ScriptBacksUpConfigurationToFile()
        AddDevice("127.0.0.81", Url("manager.js"))
        ' The "out" folder does not exist yet; the later Load shows that the backup creates it.
        Dim output As String = Path.Combine(folder, "out", "backup.xml")
        ' [OUTXML] sends the configuration the script builds to the file named after it.
        Run(Operations(Op("127.0.0.81", "ConfigurationBackup", "[OUTXML]" & output, "backup")))
        Assert.True(WaitForLog("127.0.0.81 backup scheduled", "127.0.0.81 backup started", "127.0.0.81 backup completed"))
        Assert.True(Progressed("127.0.0.81", "reading 127.0.0.81"))
        Dim saved As New XmlDocument
        saved.Load(output)
        Assert.Equal(Source, saved.SelectSingleNode("configuration[@format='LWRP']/audioSources/lwrpCommand").InnerText)
    End Sub

    <Fact>
    Public Sub ScriptRules()
        Dim saved As String = Path.Combine(folder, "saved.xml")
        ' Two lwrpCommand elements, so the restore script reports "restoring 2".
        File.WriteAllText(saved, "<configuration><global><lwrpCommand>IP</lwrpCommand><lwrpCommand>IP2</lwrpCommand></global></configuration>")
        AddDevice("127.0.0.82", "AMC1.0:script?" & Url("manager"))
        AddDevice("127.0.0.83", Url("manager.js"))
        ' Both both.vbs and both.js exist; the .vbs is picked and refused, so the failure mentions
        ' VBScript.
        AddDevice("127.0.0.84", Url("both"))
        AddDevice("127.0.0.85", Url("none.js"))
        AddDevice("127.0.0.86", Url("manager.js"))
        ' Called directly rather than through Run.
        UiThread.Invoke(Sub() UiThread.Amc.ConfigurationRestore("127.0.0.82", saved))
        ' The four operations are on different devices, so they may run together.
        Run(Operations(Op("127.0.0.83", "Fail", "", "fail"), Op("127.0.0.84", "Hold", "", "vbs"), Op("127.0.0.85", "Hold", "", "missing"),
                       Op("127.0.0.86", "ConfigurationBackup", "[DEVUPDT]", "read")))
        ' A location without an ending finds the .js; [INXML] hands the saved file to the script.
        Assert.True(WaitForLog("127.0.0.82 configuration restore from " & saved & " completed"))
        Assert.True(Progressed("127.0.0.82", "restoring 2"))
        ' A script that throws, a .vbs (found before the .js) and a missing script make the task fail.
        Assert.True(WaitForLog("127.0.0.83 fail failed", "127.0.0.84 vbs failed", "127.0.0.85 missing failed"))
        Assert.True(Progressed("127.0.0.83", "Fail failed: ", "device said no"))
        Assert.True(Progressed("127.0.0.84", "Hold failed: ", "VBScript"))
        Assert.True(Progressed("127.0.0.85", "Hold failed: ", "none.js"))
        ' [DEVUPDT] makes the configuration the device's, with its ports.
        Assert.True(WaitForLog("127.0.0.86 read completed"))
        Assert.Equal("1,Mic,fast,12", UiThread.Invoke(Function() String.Join(",", Device("127.0.0.86").SelectNodes("configuration/audioSources/port/*").Cast(Of XmlNode).Select(Function(n) n.InnerText))))
    End Sub

    <Fact>
    Public Sub QueueRunsOneTaskAtATimeForADevice()
        ' A free queue makes the statuses right after scheduling certain.
        WaitIdle()
        AddDevice("127.0.0.87", Url("manager.js"))
        AddDevice("127.0.0.88", Url("manager.js"))
        ' The second operation of the same device waits as "ready" while another device's
        ' operation runs.
        Assert.Equal("running ready running", Run(Operations(Op("127.0.0.87", "Hold", "", "first"), Op("127.0.0.87", "Hold", "", "second"), Op("127.0.0.88", "Hold", "", "other")),
                                                  "127.0.0.87 first", "127.0.0.87 second", "127.0.0.88 other"))
        Assert.True(WaitForLog("127.0.0.87 second completed", "127.0.0.88 other completed"))
        Dim log As List(Of String) = LogLines()
        ' The second begins only after the first completes.
        Assert.True(log.IndexOf("127.0.0.87 first completed") < log.IndexOf("127.0.0.87 second started"))
        ' A finished device update queues a refresh of the device's information.
        Assert.True(WaitForLog("127.0.0.87 get system information scheduled"))
    End Sub

    <Fact>
    Public Sub QueueRunsAtMostEightTasks()
        WaitIdle()
        Dim ops As New List(Of String())
        For i As Integer = 1 To 9
            AddDevice("127.0.1." & i, Url("manager.js"))
            ops.Add(Op("127.0.1." & i, "Hold", "", "hold"))
        Next
        ' Eight run at once; the ninth waits as "ready".
        Assert.Equal("running running running running running running running running ready", Run(Operations(ops.ToArray), ops.Select(Function(o) o(0) & " hold").ToArray))
        ' The ninth runs once a slot is free.
        Assert.True(WaitForLog("127.0.1.9 hold completed"))
    End Sub
End Class
