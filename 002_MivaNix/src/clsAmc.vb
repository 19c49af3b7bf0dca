' Keeps the application's in-memory device tree and turns requests into script tasks queued for
' those devices. A shared constructor loads a pattern document from the startup folder on a
' thread-pool thread, and DevmpatXml blocks callers until that load has finished or failed. Each
' instance owns a log and a task queue built on that log. Public helpers build operation
' documents, and ScheduleOperations resolves them against the dratarelDevice nodes in DeviceInfo
' and enqueues them. Results return through task queue events: indicated data is merged into the
' device tree by UpdateDeviceNode, which also derives port and clock summaries from LWRP command
' text, and completed tasks trigger follow-up refresh tasks.
Imports System.Text.RegularExpressions
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Threading

Public Class clsAmc
    ''' <summary>
    ''' Manual-reset event that is signalled once the background load ends; because it stays set,
    ''' every later wait returns at once.
    ''' </summary>
    Shared waitHandle As EventWaitHandle
    ''' <summary>
    ''' Becomes 1 only after the load attempt, successful or not, so readers can skip the wait
    ''' without touching the event.
    ''' </summary>
    Shared initialized As Integer
    ''' <summary>
    ''' Filled by the background Initialize; until then it is an empty document.
    ''' </summary>
    Shared pDevmpatXml As New Xml.XmlDocument

    Public Shared ReadOnly Property DevmpatXml As Xml.XmlDocument
        Get
            ' Blocks the first callers until the thread-pool load has run, so a caller never gets
            ' a half-loaded document.
            If initialized = 0 Then waitHandle.WaitOne()
            Return pDevmpatXml
        End Get
    End Property

    Shared Sub New()
        ' The event must exist before the work item is queued, because the work item calls Set on
        ' it.
        waitHandle = New EventWaitHandle(False, EventResetMode.ManualReset)
        ' Starts the pattern load in the background so type initialization does not wait on file
        ' I/O.
        System.Threading.ThreadPool.UnsafeQueueUserWorkItem(AddressOf Initialize, Nothing)
    End Sub

    ''' <summary>
    ''' Calling this empty method is enough to run the shared constructor, which lets the background
    ''' load start before DevmpatXml is first needed.
    ''' </summary>
    Public Shared Sub Initialize()
    End Sub

    Private Shared Sub Initialize(state As Object)
        Try
            ' A missing or malformed file only logs a trace error; the document stays empty and
            ' the flag and event below are still set, so DevmpatXml never blocks forever.
            pDevmpatXml.Load(IO.Path.Combine(Application.StartupPath, "devmpat.xml"))
        Catch ex As Exception
            Trace.TraceError("Failed to load devmpat.xml. iProbe will not support legacy devices." & Environment.NewLine & ex.ToString)
        End Try
        ' The flag is written before the event is set, so a reader that sees 1 has no need to
        ' wait.
        Thread.VolatileWrite(initialized, 1)
        waitHandle.Set()
    End Sub

    ''' <summary>
    ''' The log is created first, because the task queue is built on it and ReloadConfig writes to
    ''' it.
    ''' </summary>
    Private WithEvents m_Log As clsLog
    Private WithEvents m_Tasks As clsTaskQueue
    Private DeviceManagementPatterns As Xml.XmlDocument ' device management patterns

    '''<summary>client is notified when operation list changes</summary>
    '''<param name="CurrentList">Current list in XML form</param>
    Public Event OperationListChanged(CurrentList As Xml.XmlDocument)
    Public Event LogChanged(doc As Xml.XmlDocument)
    Private m_DeviceInfo As Xml.XmlDocument

    Public Function GetLog() As Xml.XmlDocument
        Return m_Log.GetLog
    End Function

    Public ReadOnly Property Tasks As clsTaskQueue
        Get
            Return m_Tasks
        End Get
    End Property

    Public ReadOnly Property DeviceInfo As Xml.XmlDocument
        Get
            Return m_DeviceInfo
        End Get
    End Property

    ''' <summary>
    ''' The order matters: the log must exist before the queue and before ReloadConfig, and reading
    ''' DevmpatXml last may block until the background load completes.
    ''' </summary>
    Public Sub New()
        m_Log = New clsLog()
        m_Tasks = New clsTaskQueue(m_Log)
        ReloadConfig()
        m_DeviceInfo = New Xml.XmlDocument
        m_DeviceInfo.LoadXml("<devices/>")
        ' Holds the same document object as the shared property rather than a copy, so every
        ' instance sees the same patterns.
        DeviceManagementPatterns = DevmpatXml
    End Sub

    Public Function GetDeviceManagementPatterns() As Xml.XmlDocument
        Return DeviceManagementPatterns
    End Function

    ''' <summary>
    ''' Expects an operations root whose operation children carry type and arg attributes and
    ''' operationDesc and deviceId elements; a missing one of these raises a null reference
    ''' exception, and a null document returns at once.
    ''' </summary>
    Public Sub ScheduleOperations(WhatNeedsToBeDone As Xml.XmlDocument)
        Dim iOperation As Integer
        Dim bChanges As Boolean
        Dim nOperationType As String
        Dim nOperationArg As String
        Dim nOperationDescription As String
        Dim nDeviceNode As Xml.XmlNode
        Dim szDeviceId As String

        If WhatNeedsToBeDone Is Nothing Then Exit Sub

        ' Schedule supported operations

        ' Build operations list
        Dim currentOperationList As Xml.XmlNode = WhatNeedsToBeDone.SelectSingleNode("operations")
        Dim newoperationList As Xml.XmlNodeList = currentOperationList.SelectNodes("operation")
        bChanges = False
        ' Each operation becomes at most one clsWrkScript task of type taskTypeDeviceUpdate;
        ' operations for unknown devices are logged and skipped.
        For iOperation = 0 To newoperationList.Count - 1
            Dim newOperation As Xml.XmlNode = newoperationList.Item(iOperation)

            ' The type has the form element:function, e.g.
            ' "amcConfigurationManager:ConfigurationBackup"; both halves are used below, so a type
            ' without a colon fails when index 1 is read.
            nOperationType = newOperation.Attributes.GetNamedItem("type").Value
            nOperationArg = newOperation.Attributes.GetNamedItem("arg").Value
            nOperationDescription = newOperation.SelectSingleNode("operationDesc").InnerText
            szDeviceId = newOperation.SelectSingleNode("deviceId").InnerText
            Dim newAddress As Xml.XmlNode = newOperation.SelectSingleNode("newAddress")
            ' An optional newAddress child redirects the operation; without it the target is the
            ' device itself.
            Dim targetDeviceId As String = If(newAddress IsNot Nothing, newAddress.InnerText, szDeviceId)
            ' The device must already be present in DeviceInfo under that id.
            nDeviceNode = DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & szDeviceId & "']")
            If nDeviceNode IsNot Nothing Then

                ' Check if there is a method attached to node
                Dim nMethod As Xml.XmlNode
                Dim sFunctionName As String
                Dim sScriptURL As String

                ' The part before the colon names a child element of the device node; if it
                ' exists, its text is used as the script for this device.
                nMethod = nDeviceNode.SelectSingleNode(Split(nOperationType, ":")(0))
                If nMethod IsNot Nothing Then
                    ' Get script from device node
                    sScriptURL = nMethod.InnerText

                    ' The old device id is replaced wherever it appears in the script text, so a
                    ' restore can aim the device-specific script at a new address.
                    If newAddress IsNot Nothing Then
                        ' Modify script
                        sScriptURL = sScriptURL.Replace(szDeviceId, targetDeviceId)
                    End If

                    Dim bCopyScriptStorage As Boolean = True
                    ' Create clsWrkScript object
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > New clsWrkScript(TaskType.taskTypeDeviceUpdate, opDesc, supportDesc, Split(opType, "":"")(1), DeviceId, opArg)")
                    ' The part after the colon is passed on as the function name;
                    ' clsOperationList-built operations yield ConfigurationBackup or
                    ' ConfigurationRestore here.
                    Dim task As clsWrkScript = New clsWrkScript(TaskType.taskTypeDeviceUpdate, nOperationDescription, sScriptURL, Split(nOperationType, ":")(1), szDeviceId, nOperationArg)
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < New clsWrkScript")

                    ' Enqueue task
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > Tasks.Add(task)")
                    Tasks.Add(task)
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < Tasks.Add")
                Else
                    ' With no device-specific script, a default path is built from the element
                    ' name, e.g. "scripts/default/amcConfigurationManager".
                    Dim sScriptStorage As String = "scripts/default/" & Split(nOperationType, ":")(0)
                    ' Create clsWrkScript object
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > New clsWrkScript(TaskType.taskTypeDeviceUpdate, opDesc, ScriptURL, Split(opType, "":"")(1), DeviceId, opArg)")
                    Dim task As clsWrkScript = New clsWrkScript(TaskType.taskTypeDeviceUpdate, nOperationDescription, sScriptStorage, Split(nOperationType, ":")(1), szDeviceId, nOperationArg)
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < New clsWrkScript")

                    ' Enqueue task
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > Tasks.Add(task)")
                    Tasks.Add(task)
                    Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < Tasks.Add")

                End If
            Else
                ' no device node
                m_Log.Log(SyslogSeverity.Error, "Operation canceled. Device node not found " & szDeviceId)
            End If

            bChanges = True
        Next
        ' Raised once after the loop, even when the list was empty or every operation was skipped,
        ' so the client always receives a fresh snapshot.
        RaiseEvent OperationListChanged(m_Tasks.GetOperationsXml)
    End Sub

    ''' <summary>
    ''' Returns the firmware packages found on disk for a device as softwarePackage nodes, each with
    ''' a sourceURL attribute and its version as text; Nothing means no pattern, no files or an
    ''' error.
    ''' </summary>
    Public Function GetSoftwareUpdateInformation(DeviceNode As Xml.XmlNode) As Xml.XmlNodeList
        Dim nFileNamePattern As Xml.XmlNode
        Dim szFileNamePattern As String
        Dim FoundFiles() As String

        ' Any error jumps to the label at the end, so the function returns Nothing instead of
        ' throwing.
        On Error GoTo errGetSoftwareUpdateInformation

        nFileNamePattern = DeviceNode.SelectSingleNode("firmwareUpdatePackage/fileNamePattern")
        If nFileNamePattern Is Nothing Then
            Exit Function
        Else
            szFileNamePattern = nFileNamePattern.InnerText
        End If

        ' Searches the firmware folder and all its subfolders for names ending in the pattern,
        ' since a "*" is prefixed.
        FoundFiles = IO.Directory.GetFiles(AppData.FirmwarePath, "*" & szFileNamePattern, IO.SearchOption.AllDirectories)

        If FoundFiles.Length = 0 Then
            ' there's nothing
            Return Nothing
        Else
            Dim xFirmwares As New Xml.XmlDocument
            Dim fi As FirmwareInfo = Nothing

            xFirmwares.InnerXml = "<softwarePackages />"
            Dim xFoundSoftwarePackages As Xml.XmlNode = xFirmwares.SelectSingleNode("softwarePackages")

            For Each szPackageFileName In FoundFiles
                Dim pkgDes As Xml.XmlNode = xFirmwares.CreateElement("softwarePackage")
                Dim pkgDesAttr As Xml.XmlAttribute = xFirmwares.CreateAttribute("sourceURL")
                pkgDesAttr.Value = amcutil.FirmwarePath(szPackageFileName)
                pkgDes.Attributes.Append(pkgDesAttr)

                ' A file whose name FirmwareInfo cannot parse is skipped; its element was created
                ' but is never appended, so the result can be an empty list rather than Nothing.
                If Not FirmwareInfo.TryParse(szPackageFileName, fi) Then Continue For

                pkgDes.AppendChild(xFirmwares.CreateTextNode(fi.VersionString))
                xFoundSoftwarePackages.AppendChild(pkgDes)
            Next
            ' The nodes stay owned by the temporary document built here.
            Return xFoundSoftwarePackages.SelectNodes("softwarePackage")
        End If
errGetSoftwareUpdateInformation:
    End Function

    ''' <summary>
    ''' Picks the node whose text is the highest version by amcutil.versionCompare, starting from an
    ''' empty version; the comparison is strictly greater, so of equal versions the first one wins.
    ''' </summary>
    Public Function GetRecommendedUpdate(data As Xml.XmlNodeList) As Xml.XmlNode
        Dim LatestVersion As String
        Dim LatestNode As Xml.XmlNode
        Dim iNode As Integer
        Dim NodeValue As String

        LatestNode = Nothing

        If data Is Nothing Then
            ' Empty result. There is no recommended update.
        Else
            LatestVersion = ""

            For iNode = 0 To data.Count - 1
                NodeValue = data.Item(iNode).InnerText
                If amcutil.versionCompare(NodeValue, LatestVersion) > 0 Then
                    LatestVersion = NodeValue
                    LatestNode = data.Item(iNode)
                End If
            Next iNode
        End If
        ' Nothing when the list is null, empty, or no entry compares above the empty starting
        ' version.
        Return LatestNode
    End Function

    ''' <summary>
    ''' Returns the version text of the node GetRecommendedUpdate picks, or an empty string when it
    ''' picks none.
    ''' </summary>
    Public Function GetRecommendedUpdateVersion(data As Xml.XmlNodeList) As String
        Dim LatestVersion As String = ""
        Dim LatestNode As Xml.XmlNode = GetRecommendedUpdate(data)

        If LatestNode Is Nothing Then
            ' Empty result. There is no recommended update.
        Else
            LatestVersion = LatestNode.InnerText
        End If
        Return LatestVersion
    End Function


    ''' <summary>
    ''' Builds &lt;dratarelDevice
    ''' id="addr"&gt;&lt;ipAddr&gt;addr&lt;/ipAddr&gt;&lt;operationProgress/&gt;&lt;/dratarelDevice&gt;
    ''' in DeviceInfo's document but does not append it; the caller must add it under devices before
    ''' id lookups can find it.
    ''' </summary>
    Public Function CreateUnknownDeviceNode(szDeviceIPADDR As String) As Xml.XmlNode
        Dim DeviceNode As Xml.XmlNode
        Dim ipAddrNode As Xml.XmlNode
        Dim operationProgressNode As Xml.XmlNode
        Dim idAttribute As Xml.XmlAttribute

        ' Create device node
        DeviceNode = DeviceInfo.CreateElement("dratarelDevice")
        ' Create and add ADDR node
        ipAddrNode = DeviceInfo.CreateElement("ipAddr")
        ipAddrNode.AppendChild(DeviceInfo.CreateTextNode(szDeviceIPADDR))
        DeviceNode.AppendChild(ipAddrNode)
        ' Add id attribute
        idAttribute = DeviceInfo.CreateAttribute("id")
        ' The address doubles as the id, which is why later lookups by id and the IPAddress.Parse
        ' in m_Tasks_OnTaskComplete work on the same string.
        idAttribute.Value = szDeviceIPADDR
        DeviceNode.Attributes.SetNamedItem(idAttribute)
        ' Add operationProgress node
        operationProgressNode = DeviceInfo.CreateElement("operationProgress")
        operationProgressNode.AppendChild(DeviceInfo.CreateTextNode(""))
        DeviceNode.AppendChild(operationProgressNode)
        Return DeviceNode
    End Function


    ''' <summary>
    ''' Merges a task's reply, a document rooted at dratarelDevice with an id attribute, into the
    ''' matching existing device node; unknown ids and null or rootless documents are ignored.
    ''' </summary>
    Public Sub UpdateDeviceNode(DeviceInfoUpdate As Xml.XmlDocument)
        Dim DeviceNode As Xml.XmlNode
        Dim DeviceId As String
        Dim NewDeviceNode As Xml.XmlNode
        Dim OldDeviceNode As Xml.XmlNode

        If DeviceInfoUpdate Is Nothing Then Exit Sub

        ' Recalculate device info node
        DeviceNode = DeviceInfoUpdate.SelectSingleNode("dratarelDevice")

        If DeviceNode Is Nothing Then Exit Sub

        ' The reply must carry an id attribute; without one this line throws.
        DeviceId = DeviceNode.Attributes.GetNamedItem("id").InnerText
        OldDeviceNode = DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & DeviceId & "']")

        If OldDeviceNode Is Nothing Then Exit Sub
        ' Update elements in old node
        For Each NewDeviceChildNode As Xml.XmlElement In DeviceNode.ChildNodes
            Dim OldDeviceChildNode As Xml.XmlNode

            ' Only the first old child with the same name is removed, so one reply element
            ' replaces one stored element.
            OldDeviceChildNode = OldDeviceNode.SelectSingleNode(NewDeviceChildNode.Name)
            If OldDeviceChildNode IsNot Nothing Then
                OldDeviceNode.RemoveChild(OldDeviceChildNode)
            End If

            ' Deep import is needed because the reply belongs to another document; the copy is
            ' appended at the end, so the child order changes on each update.
            NewDeviceNode = DeviceInfo.ImportNode(NewDeviceChildNode, True)
            OldDeviceNode.AppendChild(NewDeviceNode)
            ' The summaries below are added inside the imported copy, so the raw lwrpCommand
            ' children stay and the derived elements follow them.
            If NewDeviceNode.Name = "configuration" Then
                Dim nFormat As Xml.XmlNode = NewDeviceNode.Attributes.GetNamedItem("format")

                If nFormat Is Nothing Then
                ElseIf nFormat.InnerText = "LWRP" Then
                    Dim globalContext As Xml.XmlNode
                    Dim audioSources As Xml.XmlNode
                    Dim audioDestinations As Xml.XmlNode
                    Dim gpioInputPorts As Xml.XmlNode

                    globalContext = NewDeviceNode.SelectSingleNode("global")
                    If globalContext IsNot Nothing Then
                        Dim iGlobal As Integer
                        ' The upper bound is read once at the start, so the elements appended
                        ' inside the loop are not visited again.
                        For iGlobal = 0 To globalContext.ChildNodes.Count - 1
                            Dim nLWRP As Xml.XmlNode = globalContext.ChildNodes(iGlobal)
                            ' Process global lwrp command
                            If nLWRP.Name = "lwrpCommand" Then
                                Dim lwrpLine As New LWRP(nLWRP.InnerText)
                                ' One qos element is added per global command, even when neither
                                ' clock value is present and it stays empty.
                                Dim nQosSettings As Xml.XmlNode = DeviceInfo.CreateElement("qos")

                                ' Get clock settings from LWRP
                                Dim lwclkPrio As Integer = Val(lwrpLine.GetValue("LWCLK_PRIO"))
                                ' Val yields 0 for a missing or non-numeric value, so only
                                ' positive settings produce an element.
                                Dim lwclkMode As Integer

                                If lwclkPrio > 0 Then
                                    Dim lwclkPrioNode As Xml.XmlNode = DeviceInfo.CreateElement("lwclkPrio")
                                    lwclkPrioNode.InnerText = lwclkPrio & ""
                                    nQosSettings.AppendChild(lwclkPrioNode)
                                End If

                                lwclkMode = Val(lwrpLine.GetValue("LWCLK_MODE"))
                                If lwclkMode > 0 Then
                                    Dim lwclkModeNode As Xml.XmlNode = DeviceInfo.CreateElement("lwclkMode")
                                    lwclkModeNode.InnerText = lwclkMode & ""
                                    nQosSettings.AppendChild(lwclkModeNode)
                                End If
                                globalContext.AppendChild(nQosSettings)
                            End If
                        Next
                    End If

                    audioSources = NewDeviceNode.SelectSingleNode("audioSources")
                    If audioSources IsNot Nothing Then
                        Dim iSource As Integer
                        ' Port ids come from the child position plus one, counting every child,
                        ' not just commands; the third child gets id 3.
                        For iSource = 0 To audioSources.ChildNodes.Count - 1
                            Dim nLWSource As Xml.XmlNode = audioSources.ChildNodes(iSource)
                            ' Process audio source configuration commands
                            If nLWSource.Name = "lwrpCommand" Then
                                Dim lwrpLine As New LWRP(nLWSource.InnerText)
                                Dim szAddrStr As String
                                Dim nNewPort As Xml.XmlNode = DeviceInfo.CreateElement("port")

                                ' Get RTPA from LWRP
                                szAddrStr = lwrpLine.GetValue("RTPA")

                                ' add port ID
                                Dim nPortID As Xml.XmlNode = DeviceInfo.CreateElement("id")
                                nPortID.InnerText = (iSource + 1).ToString
                                nNewPort.AppendChild(nPortID)

                                Dim nPortName As Xml.XmlNode = DeviceInfo.CreateElement("name")
                                nPortName.InnerText = lwrpLine.GetValue("PSNM")
                                nNewPort.AppendChild(nPortName)

                                Dim nPortChannel_string As String = Nothing
                                Dim nPortState As Xml.XmlNode = DeviceInfo.CreateElement("state")
                                Dim nPortChannel As Xml.XmlNode
                                ' When LWSE is "1", the channel and state come from LWSA, and the
                                ' state is chosen by its address prefix alone.
                                If lwrpLine.GetValue("LWSE").Trim = "1" Then
                                    nPortChannel_string = amcutil.AddressToChannel(lwrpLine.GetValue("LWSA"))
                                    If lwrpLine.GetValue("LWSA").StartsWith("239.193") Then
                                        nPortState.InnerText = "backfeed"
                                    ElseIf lwrpLine.GetValue("LWSA").StartsWith("239.195") Then
                                        nPortState.InnerText = "fastback"
                                    ElseIf lwrpLine.GetValue("LWSA").StartsWith("239.196") Then
                                        nPortState.InnerText = "surround"
                                    ElseIf lwrpLine.GetValue("LWSA").StartsWith("239.192") Then
                                        nPortState.InnerText = "fast"
                                    Else
                                        nPortState.InnerText = "other"
                                    End If
                                ElseIf lwrpLine.GetValue("RTPE").Trim = "1" Then
                                    Dim pattern As String = "(\d{1,3}(?:\.\d{1,3}){3})"
                                    Dim rt As String = amcutil.AddressToChannel(lwrpLine.GetValue("RTPA"))
                                    ' If the converted text still holds a dotted address, that
                                    ' address is pulled out and converted a second time.
                                    Dim match As Match = Regex.Match(rt, pattern)
                                    If match.Success Then
                                        rt = match.Groups(1).Value
                                    End If
                                    nPortChannel_string = amcutil.AddressToChannel(rt)
                                    If lwrpLine.GetValue("RTPA").StartsWith("239.193") Then
                                        nPortState.InnerText = "backfeed"
                                    ElseIf lwrpLine.GetValue("RTPA").StartsWith("239.195") Then
                                        nPortState.InnerText = "fastback"
                                    ElseIf lwrpLine.GetValue("RTPA").StartsWith("239.192") OrElse
                                    lwrpLine.GetValue("RTPA").StartsWith("239.196") Then
                                        If Val(lwrpLine.GetValue("NCHN")) = 8 Then
                                            nPortState.InnerText = "surround"
                                        ElseIf Val(lwrpLine.GetValue("RTPP")) = 12 Then
                                            nPortState.InnerText = "fast"
                                        Else
                                            nPortState.InnerText = "slow"
                                        End If
                                    Else
                                        nPortState.InnerText = "other"
                                    End If
                                Else
                                    Dim pattern As String = "(\d{1,3}(?:\.\d{1,3}){3})"
                                    Dim rt As String = amcutil.AddressToChannel(lwrpLine.GetValue("RTPA"))
                                    Dim match As Match = Regex.Match(rt, pattern)
                                    If match.Success Then
                                        rt = match.Groups(1).Value
                                    End If
                                    nPortChannel_string = amcutil.AddressToChannel(rt)
                                    nPortState.InnerText = "disabled"
                                End If
                                ' A channel that is not all digits overrides whichever state was
                                ' chosen with "other".
                                If Not Regex.IsMatch(nPortChannel_string, "^\d+$") Then
                                    nPortState.InnerText = "other"
                                End If
                                ' Each port ends up as id, name, state, channel in that order.
                                nNewPort.AppendChild(nPortState)

                                nPortChannel = DeviceInfo.CreateElement("channel")
                                nPortChannel.InnerText = nPortChannel_string

                                nNewPort.AppendChild(nPortChannel)

                                audioSources.AppendChild(nNewPort)

                            End If
                        Next
                    End If

                    audioDestinations = NewDeviceNode.SelectSingleNode("audioDestinations")
                    If audioDestinations IsNot Nothing Then
                        Dim iDest As Integer
                        ' Like the sources, destination ids follow the child position plus one.
                        For iDest = 0 To audioDestinations.ChildNodes.Count - 1
                            Dim nLWDest As Xml.XmlNode = audioDestinations.ChildNodes(iDest)
                            ' Process audio destination configuration commands
                            If nLWDest.Name = "lwrpCommand" Then
                                Dim lwrpLine As New LWRP(nLWDest.InnerText)
                                Dim nNewPort As Xml.XmlNode = DeviceInfo.CreateElement("port")

                                ' add port ID
                                Dim nPortID As Xml.XmlNode = DeviceInfo.CreateElement("id")
                                nPortID.InnerText = (iDest + 1).ToString
                                nNewPort.AppendChild(nPortID)

                                Dim nPortChannel As UInt32
                                ' The shift leaves 32767, the low 15 bits; a converted address of
                                ' 70000 gives 70000 And 32767 = 4464.
                                nPortChannel = amcutil.ipstr2number(lwrpLine.GetValue("ADDR")) And (UInt32.MaxValue >> 17)

                                Dim nPortChannelNode As Xml.XmlNode = DeviceInfo.CreateElement("channel")
                                nPortChannelNode.InnerText = nPortChannel.ToString
                                nNewPort.AppendChild(nPortChannelNode)

                                Dim nPortName As Xml.XmlNode = DeviceInfo.CreateElement("name")
                                nPortName.InnerText = lwrpLine.GetValue("NAME")
                                nNewPort.AppendChild(nPortName)

                                Dim nPortMode As Xml.XmlNode = DeviceInfo.CreateElement("mode")
                                Dim szModeStr As String = lwrpLine.GetValue("NCHN")
                                Dim nPortModeVal As Integer = 0
                                ' A present NCHN must be an integer, or Integer.Parse throws;
                                ' without NCHN, a 239.196 address implies 8 channels, and any
                                ' other address implies 0.
                                If Len(szModeStr) > 0 Then
                                    nPortModeVal = Integer.Parse(lwrpLine.GetValue("NCHN"))
                                Else
                                    If lwrpLine.GetValue("ADDR").StartsWith("239.196") Then nPortModeVal = 8
                                End If
                                ' Both 0 and 2 read as stereo; other counts become "<n>-ch", e.g.
                                ' 8 gives "8-ch".
                                If nPortModeVal = 0 Or nPortModeVal = 2 Then
                                    nPortMode.InnerText = "stereo"
                                Else
                                    nPortMode.InnerText = CStr(nPortModeVal) & "-ch"
                                End If
                                nNewPort.AppendChild(nPortMode)

                                audioDestinations.AppendChild(nNewPort)

                            End If
                        Next
                    End If

                    ' Process GPIO ports
                    gpioInputPorts = NewDeviceNode.SelectSingleNode("gpioPorts")
                    If gpioInputPorts IsNot Nothing Then
                        Dim iGpio As Integer
                        For iGpio = 0 To gpioInputPorts.ChildNodes.Count - 1
                            Dim nLWGPIO As Xml.XmlNode = gpioInputPorts.ChildNodes(iGpio)
                            ' Process gpio configuration commands
                            If nLWGPIO.Name = "lwrpCommand" Then
                                Dim lwrpLine As New LWRP(nLWGPIO.InnerText)
                                Dim nNewPort As Xml.XmlNode = DeviceInfo.CreateElement("port")

                                ' add port ID
                                Dim nPortID As Xml.XmlNode = DeviceInfo.CreateElement("id")
                                nPortID.InnerText = (iGpio + 1).ToString
                                nNewPort.AppendChild(nPortID)

                                Dim nPortChannel As Xml.XmlNode = DeviceInfo.CreateElement("channel")
                                ' The channel is the first space-separated token of SRCA; "12
                                ' extra" gives "12".
                                Dim def() As String = Split(lwrpLine.GetValue("SRCA"), " ")
                                nPortChannel.InnerText = def(0)
                                nNewPort.AppendChild(nPortChannel)

                                Dim nPortName As Xml.XmlNode = DeviceInfo.CreateElement("name")
                                nPortName.InnerText = lwrpLine.GetValue("NAME")
                                nNewPort.AppendChild(nPortName)

                                gpioInputPorts.AppendChild(nNewPort)
                            End If
                        Next
                    End If

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Builds a configuration read as a ConfigurationBackup operation that differs from a backup
    ''' only in its [DEVUPDT] argument and description; the node is created in doc but not appended.
    ''' </summary>
    Public Function CreateOperationNode_ConfigurationRead(doc As Xml.XmlDocument, DeviceId As String) As Xml.XmlNode
        Dim NewOperation As Xml.XmlNode = Nothing

        ' Create operation
        NewOperation = clsOperationList.CreateOperationNode(doc, "amcConfigurationManager:ConfigurationBackup", DeviceId, "[DEVUPDT]", "get configuration")

        Return NewOperation
    End Function

    ''' <summary>
    ''' Returns Nothing when the device or its deviceType is not in the tree, so callers must check
    ''' before appending.
    ''' </summary>
    Public Function CreateOperationNode_ConfigurationBackup(doc As Xml.XmlDocument, DeviceId As String, Optional subpath As String = Nothing) As Xml.XmlNode
        Dim NewOperation As Xml.XmlNode = Nothing
        Dim deviceNode As Xml.XmlNode
        Dim deviceTypeNode As Xml.XmlNode
        Dim deviceTypeString As String

        deviceNode = DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & DeviceId & "']")
        If deviceNode Is Nothing Then Return NewOperation

        deviceTypeNode = deviceNode.SelectSingleNode("deviceType")
        If deviceTypeNode Is Nothing Then Return NewOperation
        deviceTypeString = deviceTypeNode.InnerText
        ' The name follows year-month-day_hour-minute [type] id.xml at minute resolution, so two
        ' backups of one device in the same minute get the same name.
        Dim backupFileName As String = Now.ToString("yyyy-MM-dd_HH-mm") & " [" & FileName.Sanitize(deviceTypeString) & "] " & DeviceId & ".xml"
        ' An optional subfolder is placed between the archive root and the file name before
        ' amcutil.ConfigarchPath resolves it.
        If subpath IsNot Nothing Then backupFileName = IO.Path.Combine(subpath, backupFileName)
        backupFileName = amcutil.ConfigarchPath(backupFileName)

        ' Create operation
        NewOperation = clsOperationList.CreateOperationNode(doc, "amcConfigurationManager:ConfigurationBackup", DeviceId, "[OUTXML]" & backupFileName, "configuration backup to " & backupFileName)

        Return NewOperation
    End Function

    ''' <summary>
    ''' Does not check the device, so an unknown id is only caught later, when ScheduleOperations
    ''' logs it.
    ''' </summary>
    Public Function CreateOperationNode_ConfigurationRestore(doc As Xml.XmlDocument, DeviceId As String, confSource As String) As Xml.XmlNode
        Dim NewOperation As Xml.XmlNode = Nothing

        ' Create operation
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > clsOperationList.CreateOperationNode(doc, ""amcConfigurationManager:ConfigurationRestore"", DeviceId, ""[INXML]"" & confSource, DeviceId & "" configuration restore from "" & confSource)")
        NewOperation = clsOperationList.CreateOperationNode(doc, "amcConfigurationManager:ConfigurationRestore", DeviceId, "[INXML]" & confSource, "configuration restore from " & confSource)
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < clsOperationList.CreateOperationNode")

        Return NewOperation
    End Function

    ''' <summary>
    ''' Strips the cached type and configuration and queues a fresh device info task; the missing
    ''' configuration is what lets m_Tasks_OnIndicateData schedule a new read if that setting is on.
    ''' </summary>
    Public Sub RefreshDeviceInformation(ByVal DeviceId As String)
        Dim DeviceNode As Xml.XmlNode
        Dim DeviceTypeNode As Xml.XmlNode
        Dim ConfigurationNode As Xml.XmlNode

        DeviceNode = DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & DeviceId & "']")

        ' Unknown devices are ignored and no task is queued.
        If DeviceNode Is Nothing Then Exit Sub

        ' Remove device type node
        DeviceTypeNode = DeviceNode.SelectSingleNode("deviceType")
        If DeviceTypeNode Is Nothing Then
        Else
            DeviceNode.RemoveChild(DeviceTypeNode)
        End If
        ' Remove configuration node
        ConfigurationNode = DeviceNode.SelectSingleNode("configuration")
        If ConfigurationNode Is Nothing Then
        Else
            DeviceNode.RemoveChild(ConfigurationNode)
        End If
        Dim autoUpdateTask As New clsWrkDeviceInfo(DeviceId)

        ' Added without raising OperationListChanged; the client is told when the task completes.
        Tasks.Add(autoUpdateTask)
    End Sub

    ''' <summary>
    ''' Wraps one backup operation in a new operations document and hands it to ScheduleOperations;
    ''' nothing is scheduled when the operation cannot be built.
    ''' </summary>
    Public Sub ConfigurationBackup(ByVal DeviceId As String)
        Dim WhatWillBeDone As Xml.XmlDocument
        Dim operationList As Xml.XmlNode
        Dim NewOperation As Xml.XmlNode

        ' Create WhatWillBeDone document
        WhatWillBeDone = New Xml.XmlDocument
        WhatWillBeDone.LoadXml("<operations />")
        operationList = WhatWillBeDone.SelectSingleNode("operations")

        ' Create operation node
        NewOperation = CreateOperationNode_ConfigurationBackup(WhatWillBeDone, DeviceId)
        ' Add node to operation list
        If NewOperation Is Nothing Then Exit Sub
        operationList.AppendChild(NewOperation)
        ScheduleOperations(WhatWillBeDone)
    End Sub

    ''' <summary>
    ''' Same wrapping for a restore from confSource to the device's own address.
    ''' </summary>
    Public Sub ConfigurationRestore(ByVal DeviceId As String, confSource As String)
        Dim WhatWillBeDone As Xml.XmlDocument
        Dim operationList As Xml.XmlNode
        Dim NewOperation As Xml.XmlNode

        ' Create WhatWillBeDone document
        WhatWillBeDone = New Xml.XmlDocument
        WhatWillBeDone.LoadXml("<operations />")
        operationList = WhatWillBeDone.SelectSingleNode("operations")

        ' Create operation node
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > CreateOperationNode_ConfigurationRestore(WhatWillBeDone, DeviceId, confSource)")
        NewOperation = CreateOperationNode_ConfigurationRestore(WhatWillBeDone, DeviceId, confSource)
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < CreateOperationNode_ConfigurationRestore")

        ' Add node to operation list
        operationList.AppendChild(NewOperation)

        ' Schedule operations
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > ScheduleOperations(WhatWillBeDone)")
        ScheduleOperations(WhatWillBeDone)
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < ScheduleOperations")
    End Sub

    ''' <summary>
    ''' Restore to a different address: the added newAddress child makes ScheduleOperations swap the
    ''' old id for the new address in the device's script text.
    ''' </summary>
    Public Sub ConfigurationRestore(ByVal DeviceId As String, confSource As String, newAddress As String)
        Dim WhatWillBeDone As Xml.XmlDocument
        Dim operationList As Xml.XmlNode
        Dim NewOperation As Xml.XmlNode

        ' Create WhatWillBeDone document
        WhatWillBeDone = New Xml.XmlDocument
        WhatWillBeDone.LoadXml("<operations />")
        operationList = WhatWillBeDone.SelectSingleNode("operations")

        ' Create operation node
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > CreateOperationNode_ConfigurationRestore(WhatWillBeDone, DeviceId, confSource)")
        NewOperation = CreateOperationNode_ConfigurationRestore(WhatWillBeDone, DeviceId, confSource)
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < CreateOperationNode_ConfigurationRestore")
        Dim newAddressNode As Xml.XmlNode = WhatWillBeDone.CreateElement("newAddress")
        newAddressNode.AppendChild(WhatWillBeDone.CreateTextNode(newAddress))
        ' This must run before scheduling, since ScheduleOperations reads newAddress from each
        ' operation.
        NewOperation.AppendChild(newAddressNode)

        ' Add node to operation list
        operationList.AppendChild(NewOperation)

        ' Schedule operations
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " > ScheduleOperations(WhatWillBeDone)")
        ScheduleOperations(WhatWillBeDone)
        Debug.WriteLineIf(False, Thread.CurrentThread.ManagedThreadId.ToString("00") & " < ScheduleOperations")
    End Sub

    ''' <summary>
    ''' Every new message re-raises the whole message document, not just the new line.
    ''' </summary>
    Private Sub m_Log_NewMessage(severity As SyslogSeverity, msg As String) Handles m_Log.NewMessage
        RaiseEvent LogChanged(m_Log.GetMessages)
    End Sub

    ''' <summary>
    ''' Called from the constructor and callable again so that changed settings reach the log.
    ''' </summary>
    Public Sub ReloadConfig()
        ' Apply syslog settings
        m_Log.SyslogHost = My.Settings.Logger_SyslogHostAddr
        m_Log.SyslogLevel = My.Settings.Logger_SyslogLevel
    End Sub

    ''' <summary>
    ''' Receives the device info documents produced by queued tasks and merges them into the tree
    ''' before any automatic configuration read.
    ''' </summary>
    Private Sub m_Tasks_OnIndicateData(Data As Object) Handles m_Tasks.OnIndicateData
        Dim NewDeviceInfo As Xml.XmlDocument
        Dim DeviceId As String

        NewDeviceInfo = Data

        If NewDeviceInfo IsNot Nothing Then
            UpdateDeviceNode(NewDeviceInfo)

            ' Automatic configuration reading
            If My.Settings.Devlist_ShowConfig Then
                DeviceId = ""
                Dim newNode = NewDeviceInfo.SelectSingleNode("dratarelDevice")
                ' A document with no dratarelDevice node leaves the automatic read out.
                If newNode Is Nothing Then Exit Sub
                DeviceId = newNode.Attributes.GetNamedItem("id").InnerText
                ' A read is scheduled only when the device has no configuration element yet.
                If Me.DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & DeviceId & "']/configuration") Is Nothing Then
                    Dim deviceNode = Me.DeviceInfo.SelectSingleNode("devices/dratarelDevice[@id='" & DeviceId & "']")
                    ' Devices of unknown type, or with no deviceType, are not read.
                    Select Case amcutil.XmlNodeTextSafe(deviceNode, "deviceType", "Unknown")
                        Case "Unknown"
                        Case Else
                            ' The empty placeholder is added before scheduling, so further replies
                            ' for the same device do not schedule another read while this one is
                            ' pending.
                            deviceNode.AppendChild(Me.DeviceInfo.CreateElement("configuration"))
                            Dim WhatWillBeDone = clsOperationList.CreateOperationList
                            Dim appendWhere = WhatWillBeDone.SelectSingleNode("operations")
                            appendWhere.AppendChild(CreateOperationNode_ConfigurationRead(WhatWillBeDone, DeviceId))
                            ScheduleOperations(WhatWillBeDone)
                    End Select
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Follows up on a finished task and always re-raises the operation list at the end.
    ''' </summary>
    Private Sub m_Tasks_OnTaskComplete(WrkObject As Object) Handles m_Tasks.OnTaskComplete
        Dim CompletedTask As clsWrkBase

        CompletedTask = WrkObject
        Dim ClientContext As clsWrkScript.WrkScriptArgs = TryCast(CompletedTask.GetClientContext(), clsWrkScript.WrkScriptArgs)

        ' Process complete task
        If ClientContext IsNot Nothing AndAlso (ClientContext.FunctionName = "ConfigurationRestore" OrElse ClientContext.FunctionName = "FirmwareSelect" OrElse ClientContext.FunctionName = "FirmwareInstallSelect") Then
            ' Something bad with that device. Dereg temporarily fixes it. Config restore works.
            Dim CompletedTaskAddress As Net.IPAddress = Net.IPAddress.Parse(CompletedTask.DeviceId)
            For Each CompletedTaskDevice In Form1.advertListener.Devices
                If CompletedTaskDevice.Address.Equals(CompletedTaskAddress) Then
                    Form1.advertListener.Forget(CompletedTaskDevice)
                    Exit For
                End If
            Next
        ElseIf CompletedTask.TaskTypeId = TaskType.taskTypeDeviceUpdate Then
            ' Update device info task
            Dim AutoUpdate As clsWrkDeviceInfo = New clsWrkDeviceInfo(CompletedTask.DeviceId)
            Tasks.Add(AutoUpdate)
        ElseIf CompletedTask.TaskTypeId = TaskType.taskTypeGetSystemInfo Then

        End If

        RaiseEvent OperationListChanged(Me.m_Tasks.GetOperationsXml)
    End Sub
    ''' <summary>
    ''' Writes the device tree to a file, either raw or through an XSLT stylesheet when one is
    ''' given; failures are shown in a message box and not rethrown.
    ''' </summary>
    Public Sub ExportXML(ByVal filename As String, Optional xsltFilePath As String = "")

        Try
            If Len(xsltFilePath) > 0 Then
                Dim xslTransform = New XslCompiledTransform()
                ' The output file is opened before the stylesheet loads, so a stylesheet that
                ' fails to load still leaves the target file created and empty.
                Using xmlWriter = New System.IO.StreamWriter(filename)
                    xslTransform.Load(xsltFilePath)
                    xslTransform.Transform(m_DeviceInfo, Nothing, xmlWriter)
                End Using
            Else
                ' Without a stylesheet, the device tree is saved exactly as it is held in memory.
                m_DeviceInfo.Save(filename)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "Documentation export failed")
        End Try

    End Sub


End Class
