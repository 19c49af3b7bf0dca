Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.IO
Imports System.Net
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class clsWrkDeviceInfo

    Inherits clsWrkBase

    <DllImport("iphlpapi.dll", EntryPoint:="SendARP", ExactSpelling:=True)>
    Public Shared Function SendARP(DestIP As UInteger, SrcIP As UInteger, <Out()> pMacAddr As Byte(), ByRef PhyAddrLen As Integer) As Integer
    End Function

    Private Shared BUFFER_SIZE As Integer = 1024

    Public Sub New(DeviceId As String)
        MyBase.New(TaskType.taskTypeGetSystemInfo, DeviceId, DeviceId & " get system information", New WrkDeviceInfoArgs(DeviceId))
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It requests the device's home page, then the system page only
    ''' when needed, refreshes the icon cache, and reports each stage as a small XML document tagged
    ''' with the device id. Progress goes 0, 50, then 100, and the helpers also report their parsed
    ''' pages. The result is Success even when the home page yields nothing; only an exception gives
    ''' Failed.
    ''' </summary>
    Private Sub clsWrkDeviceInfo_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles MyBase.DoWork
        Dim Args As WrkDeviceInfoArgs = CType(e.Argument, WrkDeviceInfoArgs)
        Dim DeviceId As String = Args.DeviceId
        ' Marking this thread makes RequestWebPage trace for the debug device, since that method
        ' checks the current thread rather than the device id.
        If DeviceId = amcutil.debugDevice Then
            amcutil.debugThread = Threading.Thread.CurrentThread
        End If

        Trace.WriteLineIf(DeviceId = amcutil.debugDevice, "clsWrkDeviceInfo.vb:37 DeviceId = " & DeviceId)
        Try
            ' DeviceId is IPADDR

            ' Find basic device information; at the minimum command line and icon
            Dim DeviceInfoProgress As New XmlDocument
            DeviceInfoProgress.InnerXml = "<dratarelDevice id='" & DeviceId & "'><operationProgress>Requesting home page " & "</operationProgress><softwareTable /></dratarelDevice>"
            ReportProgress(0, DeviceInfoProgress)
            Trace.WriteLineIf(DeviceId = amcutil.debugDevice, "clsWrkDeviceInfo.vb:54 RequestDeviceHomePage")
            ' Nothing here means neither the web page nor the LWRP queries gave usable text, and
            ' the icon and system-page steps are then skipped.
            Dim DeviceInfo As XmlDocument = RequestDeviceHomePage(DeviceId)
            Trace.WriteLineIf(DeviceId = amcutil.debugDevice, "clsWrkDeviceInfo.vb:56 DeviceInfo = " & DeviceInfo?.OuterXml)

            ' Get (or not) AOIP's run version.
            Dim DeviceSystemProgress As New XmlDocument
            DeviceSystemProgress.InnerXml = "<dratarelDevice id='" & DeviceId & "'><operationProgress>Requesting system page " & "</operationProgress></dratarelDevice>"
            ReportProgress(50, DeviceSystemProgress)

            If Not DeviceInfo Is Nothing Then
                ' A test for the AOIP stacks: 
                '	iHBrdo defines both SoftwareInstalled and SoftwareRunning so the systemPage wont be done
                '	iHStd versions before 3.48 only define SoftwareInstalled so the systempage is needed. 3.48 and later also define SoftwareRunning so they are OK.
                '	AOIP-2, VergenceUI, Nano, A:core-100, DratarelNet Radio and ACIM Control Surfaces: have only installed, systempage needed.
                Dim DeviceSystemInfo As XmlDocument = Nothing

                ' The system page is fetched only when the home page result lacks a softwareTable
                ' or a hostName, and only if the matched pattern supplied a urlSystem.
                If DeviceInfo.SelectSingleNode("dratarelDevice/softwareTable") Is Nothing OrElse
                   DeviceInfo.SelectSingleNode("dratarelDevice/hostName") Is Nothing Then
                    Dim urlSystemNote = DeviceInfo.SelectSingleNode("dratarelDevice/urlSystem")
                    If Not urlSystemNote Is Nothing Then
                        ' global only
                        Trace.WriteLineIf(DeviceId = amcutil.debugDevice, "clsWrkDeviceInfo.vb:72 RequestDevicesystemPage")
                        DeviceSystemInfo = RequestDeviceSystemPage(DeviceId, urlSystemNote.InnerText)
                    End If
                End If

                Dim oIconRef = DeviceInfo.SelectSingleNode("/dratarelDevice/icon")
                If oIconRef IsNot Nothing Then
                    ' The icon URL comes from ParseDeviceHomePage; a string that Uri cannot parse
                    ' throws here and ends the task as Failed through the catch below.
                    Dim objUri As New Uri(oIconRef.InnerText)
                    ' Icons under file: URIs are local and are not passed to the cache. An http
                    ' icon is updated along with the device type and the running software, which
                    ' prefers the home page value and falls back to the system page.
                    If Not objUri.IsFile Then
                        Dim oDeviceTypeRef = DeviceInfo.SelectSingleNode("/dratarelDevice/deviceType")
                        Dim DeviceType As String = If(oDeviceTypeRef?.InnerText, "")
                        Dim softwareRunningRef = DeviceInfo.SelectSingleNode("dratarelDevice/softwareTable/softwareRunning")
                        If softwareRunningRef Is Nothing AndAlso DeviceSystemInfo IsNot Nothing Then
                            softwareRunningRef = DeviceSystemInfo.SelectSingleNode("/dratarelDevice/softwareTable/softwareRunning")
                        End If
                        Dim SoftwareRunning As String = If(softwareRunningRef?.InnerText, "")
                        IconCache.Update(objUri, DeviceType, SoftwareRunning)
                    End If
                End If
            End If

            ' Finished
            Dim Done As New XmlDocument
            Done.InnerXml = "<dratarelDevice id='" & DeviceId & "'><operationProgress></operationProgress></dratarelDevice>"
            ReportProgress(100, Done)
            ' This is also reached when the home page gave nothing, so Success here means only
            ' that no exception was raised.
            e.Result = New AMCTaskResult(AMCTaskResultCode.Success, "")

        Catch ex As Exception
            ' The exception detail is not kept; callers see only the Failed code and the fixed
            ' text.
            e.Result = New AMCTaskResult(AMCTaskResultCode.Failed, "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Fetches a URL with the device credentials and returns the whole body as a string. It returns
    ''' "" when the request fails, times out or cannot be read, and it does not throw to the caller.
    ''' </summary>
    Private Function RequestWebPage(href As String, user As String, password As String) As String
        Trace.WriteLineIf(Threading.Thread.CurrentThread Is amcutil.debugThread, "clsWrkDeviceInfo.vb:93 href = " & href & ", user = " & user)
        Dim data As String

        data = ""

        ' Establish the response stream and capture.
        Dim request As HttpWebRequest = Http.Create(href)
        ' The device's user and password answer its login challenge.
        request.Credentials = New NetworkCredential(user, password)
        Dim result As IAsyncResult = request.BeginGetResponse(Nothing, Nothing)
        ' The request's timeout does not apply to an asynchronous call, so the wait keeps it and an
        ' unanswered request is aborted; EndGetResponse then throws.
        If Not result.CompletedSynchronously AndAlso Not result.AsyncWaitHandle.WaitOne(request.Timeout) Then
            request.Abort()
        End If
        Dim response As WebResponse = Nothing
        Try
            ' After an abort, an HTTP error status or a refused connection, EndGetResponse throws.
            ' The exception is traced and response stays Nothing, so the method returns "".
            response = request.EndGetResponse(result)
        Catch ex As Exception
            Trace.WriteLineIf(Threading.Thread.CurrentThread Is amcutil.debugThread, "clsWrkDeviceInfo.vb:'123 Get = " & ex.ToString())
        End Try

        If response IsNot Nothing Then
            Try
                Dim stream As Stream = response.GetResponseStream()
                Dim aStreamReader As StreamReader = New StreamReader(stream)
                ' Read the entire stream into data variable.
                data = aStreamReader.ReadToEnd()
            Catch ex As Exception
                Trace.WriteLineIf(Threading.Thread.CurrentThread Is amcutil.debugThread, "clsWrkDeviceInfo.vb:136 Read = " & ex.ToString())
            End Try
            ' The response is closed whether or not reading it succeeded.
            response.Close()
        End If
        Return data
    End Function

    ''' <summary>
    ''' Gets the home page and parses it into the device XML. When the page comes back empty, the
    ''' device is asked over LWRP instead: its VER answer can yield a title string that the homepage
    ''' patterns can match, and its IP answer reports the host name directly. Returns Nothing when
    ''' nothing of length 2 or more was obtained.
    ''' </summary>
    Private Function RequestDeviceHomePage(szDeviceIPADDR As String) As XmlDocument
        Dim DeviceInfo As XmlDocument = Nothing

        Dim amc As New amcScriptInterface(szDeviceIPADDR)
        Dim user As String = "user"
        Dim pword As String = ""
        amc.GetUserAndPassword(szDeviceIPADDR, user, pword)
        Dim data As String
        data = RequestWebPage("http://" + szDeviceIPADDR, user, pword)
        If Len(data) = 0 Then
            ' get the manufacturer name from VER
            Dim varResp = amc.AMCExecLWRP(szDeviceIPADDR, amcScriptInterface.LWRP_TCPPORT, "VER" & vbCrLf)
            If TypeOf varResp Is String Then
                Dim strResp As String = varResp.ToString()
                ' IndexOf gives -1 when DEVN:" is absent, so dstart becomes 5 and the check below
                ' yields "". Example: the marker at index 4 gives dstart 10, and a closing quote
                ' at 14 gives dlen 4 and a four-character name. With no closing quote, dlen is
                ' negative and the name is also "".
                Dim dstart = strResp.IndexOf("DEVN:""") + 6
                Dim dlen = If(dstart < 6, -1, strResp.IndexOf(""""c, dstart) - dstart)
                Dim strDEVN As String = If(dlen < 0, "", strResp.Substring(dstart, dlen))
                ' Any other name leaves data empty, so no home page is parsed below, though the
                ' host name may still be reported.
                Select Case strDEVN
                    Case "lwwd"
                        data = "<title>Dratarel IP-Audio Driver for Windows</title>"
                    Case "axiaalsa"
                        data = "<title>Dratarel IP-Audio Driver for Linux</title>"
                    Case "axiamacdr"
                        data = "<title>Dratarel IP-Audio Driver for Mac</title>"
                End Select
                ' The IP query is sent whether or not VER named a known device.
                strResp = amc.AMCExecLWRP(szDeviceIPADDR, amcScriptInterface.LWRP_TCPPORT, "IP" & vbCrLf)
                If Not String.IsNullOrEmpty(strResp) Then
                    dstart = strResp.IndexOf("hostname ")
                    If dstart >= 0 Then
                        dstart += "hostname ".Length
                        ' The host name ends at the first space, CR or LF. Example: "hostname abc"
                        ' followed by CR LF, with the key at 0, gives dstart 9 and the CR at 12,
                        ' so dlen is 3 and the name is "abc". With no delimiter, dlen is -1 -
                        ' dstart and the rest of the string is taken; a delimiter right at dstart
                        ' gives "".
                        dlen = strResp.IndexOfAny(New Char() {" "c, ControlChars.Cr, ControlChars.Lf}, dstart) - dstart
                        Dim strHostname As String
                        If dlen > 0 Then
                            strHostname = strResp.Substring(dstart, dlen)
                        ElseIf dlen < 0 Then
                            strHostname = strResp.Substring(dstart)
                        Else
                            strHostname = ""
                        End If
                        Dim HostNameUpdate As New XmlDocument
                        HostNameUpdate.InnerXml = "<dratarelDevice id=""" & szDeviceIPADDR & """><hostName/></dratarelDevice>"
                        ' The name is set through InnerText, so its characters are stored as
                        ' escaped XML text.
                        HostNameUpdate.SelectSingleNode("dratarelDevice/hostName").InnerText = strHostname
                        ' Reported straight away at 100, because this path has no parsed page to
                        ' carry the host name.
                        Me.ReportProgress(100, HostNameUpdate)
                    End If
                End If
            End If
        End If
        ' A one-character body counts as a failure, just like an empty one.
        If Len(data) > 1 Then
            Dim DeviceHomePage As XmlDocument = ParseDeviceHomePage(data, szDeviceIPADDR)
            ReportProgress(50, DeviceHomePage)
            DeviceInfo = DeviceHomePage
        Else
            ' Request failed
        End If
        Return DeviceInfo
    End Function

    Private Shared Sub CreateDeviceNodeManagerInformation(ByVal DeviceNodeUpdate As XmlDocument, ByVal DeviceInfo As XmlNode, ByVal patternNode As XmlNode, ByVal scripLocationBase As String, ByVal DeviceType As String, ByVal ManagerName As String)
        Dim DeviceManagerNode As XmlElement = Nothing
        Dim ManagerNodeName As String = "amc" + ManagerName + "Manager"
        Dim managerSpecNode = patternNode.SelectSingleNode(ManagerNodeName)
        Dim scriptLocation As String = ""
        If managerSpecNode IsNot Nothing Then
            Dim amcLocation As String = managerSpecNode.InnerText
            If amcLocation.StartsWith("AMC1.0:default?") Then
                Dim relLoc As String = amcLocation.Substring(15)
                scriptLocation = "AMC1.0:default?" & scripLocationBase & If(relLoc.StartsWith("/"), "", "/") & relLoc
            ElseIf amcLocation.StartsWith("AMC1.0:script?") Then
                Dim relLoc As String = amcLocation.Substring(14)
                scriptLocation = "AMC1.0:script?" & scripLocationBase & If(relLoc.StartsWith("/"), "", "/") & relLoc
            Else
                Dim relLoc As String = amcLocation
                scriptLocation = scripLocationBase & If(relLoc.StartsWith("/"), "", "/") & relLoc
            End If
        End If
        ' try file location
        If Len(scriptLocation) = 0 AndAlso scripLocationBase.StartsWith("file://") Then
            ' Split with no delimiter splits on spaces, so the extensions are tried in the order
            ' .vb, .vbs, .js and the first existing file wins. The path is relative, so
            ' File.Exists resolves it against the process's current directory.
            Dim types As String() = Split(".vb .vbs .js")
            For Each ext As String In types
                Dim scriptPath = "scripts/" & DeviceType & "/" & ManagerName + ext
                If File.Exists(scriptPath) Then
                    scriptLocation = "AMC1.0:script?" & scripLocationBase & "/" & scriptPath
                    Exit For
                End If
            Next
        End If
        If Len(scriptLocation) > 0 Then
            DeviceManagerNode = DeviceNodeUpdate.CreateElement(ManagerNodeName)
            DeviceManagerNode.AppendChild(DeviceNodeUpdate.CreateTextNode(scriptLocation))
        End If
        If DeviceManagerNode IsNot Nothing Then
            DeviceInfo.AppendChild(DeviceManagerNode)
        End If
    End Sub

    Private Sub GetMacAddress(DeviceId As String)
        Dim ID As XmlDocument = New XmlDocument()

        Dim macAddr(7) As Byte
        Dim macAddrLen As Integer = macAddr.Length
        Dim iRemoteIP As UInteger = amcutil.ipstr2ipv4(DeviceId)
        Dim retVal As Integer = SendARP(iRemoteIP, 0, macAddr, macAddrLen)
        Dim macAddrStr As String
        If retVal = 0 AndAlso macAddrLen > 0 Then
            Array.Resize(macAddr, macAddrLen)
            ID.InnerXml = "<dratarelDevice id='" & DeviceId & "'><operationProgress>MAC address " & "</operationProgress></dratarelDevice>"
            Dim DeviceInfo As XmlNode = ID.SelectSingleNode("dratarelDevice[@id='" & DeviceId & "']")
            Dim macAddrNode As XmlElement = ID.CreateElement("macAddr")
            macAddrStr = amcutil.FormatByteArrayHex2(macAddr, ":")
            macAddrNode.AppendChild(ID.CreateTextNode(macAddrStr))
            DeviceInfo.AppendChild(macAddrNode)
            Me.ReportProgress(50, ID)
        End If
    End Sub

    ''' <summary>
    ''' Builds the device XML from the home page text. A pattern embedded in the page between
    ''' &lt;!--AMC&gt; and &lt;!AMC--&gt; markers takes priority and makes script paths relative to
    ''' the device's web server. Otherwise the first known pattern whose homepageUniqueString occurs
    ''' in the page is used, with scripts under the application folder. With no pattern, the result
    ''' holds only the progress text.
    ''' </summary>
    Private Shared Function ParseDeviceHomePage(data As String, DeviceId As String) As XmlDocument
        Dim ID As XmlDocument = New XmlDocument()
        ID.InnerXml = "<dratarelDevice id='" & DeviceId & "'><operationProgress>Home page processed " & "</operationProgress></dratarelDevice>"
        Dim DeviceIP As String = DeviceId
        Dim DeviceInfo As XmlNode = ID.SelectSingleNode("dratarelDevice[@id='" & DeviceId & "']")
        Dim scriptRefNode As XmlNode = Nothing
        Dim scripLocationBase As String = "file:///" + Application.StartupPath

        Dim start As Integer = InStr(data, "<!--AMC>")
        If start > 0 Then
            ' The search for the end marker starts at start, so only an end marker found after the
            ' opening one is used.
            Dim fin As Integer = InStr(start, data, "<!AMC-->")
            If fin > start Then
                Dim scriptRefDoc As XmlDocument = New XmlDocument()
                ' InStr is 1-based, so start + 7 is the 0-based index just past the 8-character
                ' start marker. Example: "<!--AMC><x/><!AMC-->" gives start 1 and fin 13, so
                ' Substring(8, 4) is "<x/>". Malformed XML in the block throws out of this method.
                scriptRefDoc.LoadXml(data.Substring(start + 7, fin - start - 8))
                scriptRefNode = scriptRefDoc.SelectSingleNode("dratarelDeviceManagementPattern")
                scripLocationBase = "http://" + DeviceId
            End If
        End If

        If scriptRefNode Is Nothing Then
            Dim devTypes As XmlDocument = amcutil.getAmc().GetDeviceManagementPatterns()
            Dim refs As XmlNodeList = devTypes.SelectNodes("dratarelDeviceManagementPatterns/dratarelDeviceManagementPattern")
            ' Patterns are tried in document order, and each pattern's strings are tried in their
            ' own order. The first hit ends both loops, so an earlier pattern wins over a later
            ' one that would also match.
            For i As Integer = 0 To refs.Count - 1
                Dim DeviceManagementPattern = refs(i)
                Dim tests As XmlNodeList = DeviceManagementPattern.SelectNodes("homepageUniqueString")
                If tests IsNot Nothing Then
                    For u As Integer = 0 To tests.Count - 1
                        Dim pattern As String = tests.Item(u).InnerText
                        ' This is a plain case-sensitive substring test, not a regex.
                        If InStr(1, data, pattern) > 0 Then
                            scriptRefNode = DeviceManagementPattern
                            Exit For
                        End If
                    Next
                    If scriptRefNode IsNot Nothing Then
                        Exit For
                    End If
                End If
            Next
        End If

        If scriptRefNode IsNot Nothing Then
            ' Known device type
            Dim DeviceType As String = scriptRefNode.Attributes.GetNamedItem("id").Value
            Dim node As XmlNode = ID.CreateElement("deviceType")
            node.AppendChild(ID.CreateTextNode(DeviceType))
            DeviceInfo.AppendChild(node)
            ' get icon
            Dim iconUrl As String = ""
            Dim iconRefNode = scriptRefNode.SelectSingleNode("icon")
            If iconRefNode IsNot Nothing Then
                iconUrl = scripLocationBase & If(iconRefNode.InnerText.StartsWith("/"), "", "/") & iconRefNode.InnerText
            Else
                ' Get the URL of the device's favicon. This is a bit tricky.
                Dim head As Match = Regex.Match(data, "<head( [^>]*)?>.*?</head>", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture Or RegexOptions.Singleline)
                If head.Success Then
                    For Each link As Match In Regex.Matches(head.Value, "<link[^>]*>", RegexOptions.IgnoreCase)
                        If Not Regex.IsMatch(link.Value, " rel=[""']shortcut icon[""']", RegexOptions.IgnoreCase) Then
                            Continue For
                        End If
                        Dim href As Match = Regex.Match(link.Value, " href=[""']([^""']*)[""']", RegexOptions.IgnoreCase)
                        If Not href.Success Then
                            Continue For
                        End If
                        ' The favicon is the device's, whatever matched the pattern; an absolute link is kept.
                        iconUrl = New Uri(New Uri("http://" + DeviceIP + "/"), href.Groups(1).Value).AbsoluteUri
                    Next
                End If
            End If
            If Len(iconUrl) > 0 Then
                node = ID.CreateElement("icon")
                node.AppendChild(ID.CreateTextNode(iconUrl))
                DeviceInfo.AppendChild(node)
            End If

            ' systemPagePath
            Dim systemPageNode = scriptRefNode.SelectSingleNode("systemPageURL")
            If systemPageNode IsNot Nothing Then
                ' The system page URL always points to the device over http, even when scripts
                ' come from disk.
                Dim systemPageUrlBase = "http://" + DeviceIP
                Dim href = systemPageUrlBase & If(systemPageNode.InnerText.StartsWith("/"), "", "/") & systemPageNode.InnerText
                node = ID.CreateElement("urlSystem")
                node.AppendChild(ID.CreateTextNode(href))
                DeviceInfo.AppendChild(node)
            End If

            ' firmwareUpdatePackage and hostName
            Dim firmwarePackage As XmlNode = scriptRefNode.SelectSingleNode("firmwareUpdatePackage")
            If firmwarePackage IsNot Nothing Then
                ' ImportNode deep-copies the pattern's node into this document; AppendChild
                ' requires nodes owned by the same document.
                node = ID.ImportNode(firmwarePackage, True)
                DeviceInfo.AppendChild(node)
            End If
            Dim firmwareManager As XmlNode = scriptRefNode.SelectSingleNode("amcFirmwareManager")
            If firmwareManager IsNot Nothing Then
                ' Raw manager entries are copied here, and CreateDeviceNodeManagerInformation
                ' below appends a resolved element of the same name. When the pattern has an
                ' entry, both therefore appear, with the raw copy first.
                node = ID.ImportNode(firmwareManager, True)
                DeviceInfo.AppendChild(node)
            End If
            Dim configurationMgr As XmlNode = scriptRefNode.SelectSingleNode("amcConfigurationManager")
            If configurationMgr IsNot Nothing Then
                node = ID.ImportNode(configurationMgr, True)
                DeviceInfo.AppendChild(node)
            End If
            Dim hostName As XmlNode = scriptRefNode.SelectSingleNode("hostName")
            If hostName IsNot Nothing Then
                node = ID.ImportNode(hostName, True)
                DeviceInfo.AppendChild(node)
            End If
            Dim softwareTable As XmlNode = scriptRefNode.SelectSingleNode("softwareTable")
            If softwareTable IsNot Nothing Then
                node = ID.ImportNode(softwareTable, True)
                ' The installed entry marked running='true' is copied as a softwareRunning child,
                ' which DoWork passes to the icon cache.
                Dim swa As XmlNode = node.SelectSingleNode("softwareInstalled[@running='true']")
                If swa IsNot Nothing Then
                    ' Same version would be better by name
                    Dim swaN As XmlNode = ID.CreateElement("softwareRunning")
                    swaN.InnerText = swa.InnerText
                    node.AppendChild(swaN)
                End If
                DeviceInfo.AppendChild(node)
            End If

            CreateDeviceNodeManagerInformation(ID, DeviceInfo, scriptRefNode, scripLocationBase, DeviceType, "Firmware")
            CreateDeviceNodeManagerInformation(ID, DeviceInfo, scriptRefNode, scripLocationBase, DeviceType, "Configuration")
        End If

        Return ID
    End Function

    ''' <summary>
    ''' Fetches the system page at href with the device credentials and parses it. The parsed
    ''' document is reported at 100 and returned; Nothing is returned when the body is shorter than
    ''' 2 characters.
    ''' </summary>
    Private Function RequestDeviceSystemPage(szDeviceIPADDR As String, href As String) As XmlDocument
        Trace.WriteLineIf(szDeviceIPADDR = amcutil.debugDevice, "clsWrkDeviceInfo.vb:379 href = " & href)

        Dim DeviceInfo As XmlDocument = Nothing
        Trace.WriteLineIf(szDeviceIPADDR = amcutil.debugDevice, "clsWrkDeviceInfo.vb:383 New amcScriptInterface")
        Dim amc As New amcScriptInterface(szDeviceIPADDR)
        Dim user As String = "user"
        Dim pword As String = ""
        Trace.WriteLineIf(szDeviceIPADDR = amcutil.debugDevice, "clsWrkDeviceInfo.vb:386 amc.GetUserAndPassword")
        amc.GetUserAndPassword(szDeviceIPADDR, user, pword)
        Trace.WriteLineIf(szDeviceIPADDR = amcutil.debugDevice, "clsWrkDeviceInfo.vb:388 RequestWebPage")
        Dim data As String = RequestWebPage(href, user, pword)
        Trace.WriteLineIf(szDeviceIPADDR = amcutil.debugDevice, "clsWrkDeviceInfo.vb:390 data.Length = " & data.Length)
        If Len(data) > 1 Then
            Trace.WriteLineIf(szDeviceIPADDR = amcutil.debugDevice, "clsWrkDeviceInfo.vb:392 ParseDeviceSystemPage")
            Dim DeviceSystemPage As XmlDocument = ParseDeviceSystemPage(data, szDeviceIPADDR)
            Me.ReportProgress(100, DeviceSystemPage)
            DeviceInfo = DeviceSystemPage
        Else
            ' Request failed
        End If
        Return DeviceInfo
    End Function

    ''' <summary>
    ''' Scrapes the system page HTML with regexes into a softwareTable. Each firmware bank input
    ''' that has a version becomes a softwareInstalled entry tagged with that input's value, and the
    ''' checked bank also becomes softwareRunning. The hostName comes from the first input value
    ''' after a "host name:" label.
    ''' </summary>
    Private Function ParseDeviceSystemPage(data As String, DeviceId As String) As XmlDocument
        Dim ID As XmlDocument = New XmlDocument()
        ID.InnerXml = "<dratarelDevice id=""" & DeviceId & """><operationProgress>Home page processed</operationProgress><softwareTable/></dratarelDevice>"
        Dim DeviceInfo As XmlNode = ID.SelectSingleNode("dratarelDevice[@id='" & DeviceId & "']")
        Dim softwareTableNode As XmlNode = ID.SelectSingleNode("dratarelDevice[@id='" & DeviceId & "']/softwareTable")

        ' With Singleline, the lazy .*? crosses lines only as far as the first input after the
        ' label; group 1 is that input's quoted value.
        Dim matchHostname As Match = Regex.Match(data, "\bhost\s*name:.*?<input[^>]*? value=['""]([^>]*?)['""]", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If matchHostname.Success Then
            Dim hostNameNode As XmlNode = DeviceInfo.AppendChild(ID.CreateElement("hostName"))
            hostNameNode.AppendChild(ID.CreateTextNode(matchHostname.Groups(1).Value))
        End If

        Dim installedSoftware As String = ""
        ' Group 1 is the rest of an input tag naming FIRMWARE_BANK or Bank01, up to the next td.
        ' Group 2 is that cell's text up to </td> or <br>, which is parsed into a version.
        For Each matchSoftware As Match In Regex.Matches(data, "<input\b([^>]*?\b(?:FIRMWARE_BANK|Bank01)\b.*?)<td>(.*?)(</td>|<br>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim version As String = amcutil.anystringToVersion(matchSoftware.Groups(2).Value)
            ' Entries whose text gives no version are dropped, along with their checked state.
            If Not String.IsNullOrEmpty(version) Then
                Dim softwareNode As XmlNode = softwareTableNode.AppendChild(ID.CreateElement("softwareInstalled"))
                softwareNode.InnerText = version
                Dim bankAttr As XmlNode = softwareNode.Attributes.SetNamedItem(ID.CreateAttribute("FIRMWARE_BANK"))
                ' Only one of the three alternatives matches (double-quoted, single-quoted or
                ' bare), so joining all three groups gives just that value. With no value= at all,
                ' every group is empty.
                Dim matchCtrl As Match = Regex.Match(matchSoftware.Groups(1).Value, "\bvalue=(?:""([^""]*)""|'([^']*)'|(\w*))")
                bankAttr.Value = matchCtrl.Groups(1).Value & matchCtrl.Groups(2).Value & matchCtrl.Groups(3).Value
                ' If several banks are checked, the last one in the page wins.
                If Regex.IsMatch(matchSoftware.Groups(1).Value, "\bchecked\b", RegexOptions.IgnoreCase) Then
                    installedSoftware = version
                End If
            End If
        Next

        If Not String.IsNullOrEmpty(installedSoftware) Then
            Dim swrNode As XmlNode = softwareTableNode.AppendChild(ID.CreateElement("softwareRunning"))
            swrNode.InnerText = installedSoftware
        End If

        Return ID
    End Function

    ''' <summary>
    ''' Carries the device id, an IP address string, to DoWork through e.Argument.
    ''' </summary>
    Private Class WrkDeviceInfoArgs
        Public DeviceId As String

        Public Sub New(DeviceId As String)
            Me.DeviceId = DeviceId
        End Sub
    End Class

End Class
