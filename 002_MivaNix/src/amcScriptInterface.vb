' Gives COM script code a set of helpers tied to one device id. The helpers pause, report
' progress, name attachment files after an output file, exchange text commands with a device over
' TCP, copy filtered replies into an XML configuration, upload a file over HTTP and supply
' credentials from settings. AMCExecLWRP does the TCP exchange. LWRPReadConfSubset calls it on
' LWRP_TCPPORT, and GetUserAndPassword splits the string that AMCGetUserAndPassword builds.
' m_DeviceId and m_OutputFile hold the per-instance state, and m_OutputFile must be set before
' attachment names are asked for.
Imports System.Net.Sockets
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(True)>
Public Class amcScriptInterface
    Private Shared ReadOnly trace As New TraceSource(NameOf(amcScriptInterface))
    ''' <summary>
    ''' LWRPReadConfSubset always connects to this port, while AMCExecLWRP lets script code pass any
    ''' port.
    ''' </summary>
    Friend Const LWRP_TCPPORT As Integer = 93
    ''' <summary>
    ''' Raised by AMCProgressInformation with the device id from the constructor, so one handler can
    ''' serve several instances.
    ''' </summary>
    Public Event ProgressInformation(DeviceId As String, msg As String)
    Dim m_DeviceId As String
    ''' <summary>
    ''' Base for AMCGetAttachementPathName. While it is Nothing or empty, every attachment name
    ''' comes back as "".
    ''' </summary>
    Public m_OutputFile As String
    Public Sub New(DeviceId As String)
        m_DeviceId = DeviceId
        trace.TraceEvent(TraceEventType.Verbose, 163283088, "Created script interface for " & DeviceId)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Sub Sleep(ms As Integer)
        ' Blocks the calling thread, so the script pauses for the whole interval.
        System.Threading.Thread.Sleep(ms)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Sub AMCProgressInformation(msg As String)
        ' Handlers run on the caller's thread before the trace line is written, so a slow handler
        ' delays the script.
        RaiseEvent ProgressInformation(m_DeviceId, msg)
        trace.TraceEvent(TraceEventType.Verbose, 665298803, "Progress for " & m_DeviceId & ": " & msg)
    End Sub
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function AMCGetAttachementPathName(AttachementName As String) As String
        Dim res As String = ""
        Try
            If Len(m_OutputFile) > 0 Then
                Dim tmp As String = m_OutputFile
                ' Example: output "C:\out\report.txt" and attachment "log.csv" give "C:\out\report
                ' log.csv". A name with no dot (a dot in a folder's name doesn't count) is used
                ' whole, and with no output file the result is "".
                Dim ExtPos As Integer = InStrRev(tmp, ".")
                ' InStrRev gives a 1-based position (0 when there is no dot), and LastIndexOfAny
                ' gives a 0-based index (-1 when there is no separator), so the +1 puts both on
                ' the same base. For "C:\out.d\report", the dot is at 7 and the last backslash is
                ' at 9, so the name is kept whole.
                If ExtPos > tmp.LastIndexOfAny({"\"c, "/"c}) + 1 Then tmp = Left(tmp, ExtPos - 1)
                res = tmp & " " & AttachementName
            End If
            trace.TraceEvent(TraceEventType.Verbose, 1382564366, "Attachment path name for " & AttachementName & " is " & res)
        Catch ex As Exception
            ' res is only set once the name is built, so any failure returns "".
            trace.TraceEvent(TraceEventType.Warning, 65048220, "Get attachment path name for " & AttachementName & " failed" + amcutil.Because(ex, " because "))
        End Try
        Return res
    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function AMCExecLWRP(ipAddr As String, tcpPort As Integer, commands As String) As String
        trace.TraceEvent(TraceEventType.Verbose, 836457248, "Sending LWRP request to " & ipAddr & ":" & tcpPort.ToString(Globalization.CultureInfo.InvariantCulture) & Environment.NewLine & commands)
        Dim res As String = ""

        Dim Sok As Socket = Nothing
        Try
            ' Send the LWRP command

            Sok = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' The socket is IPv4-only. Any failure here or later (bad address, refused connection)
            ' is logged and returns "", so callers cannot tell it from an empty reply.
            Dim vIpAddr As Net.IPAddress = Net.IPAddress.Parse(ipAddr)
            Sok.Connect(New Net.IPEndPoint(vIpAddr, tcpPort))
            Sok.Send(System.Text.Encoding.UTF8.GetBytes(commands))

            ' VB array bounds are inclusive, so this holds 2049 bytes and a single Receive takes
            ' at most that many.
            Dim ReceiveBuffer(2048) As Byte
            Dim nReceived As Integer
            Dim sb As New System.Text.StringBuilder
            Sok.ReceiveTimeout = 2000
            ' Receive data. 
            Do
                nReceived = 0
                Try
                    ' A timeout raises SocketException and leaves nReceived at 0. A peer that
                    ' closes returns 0. Either case ends the loop with whatever has arrived.
                    nReceived = Sok.Receive(ReceiveBuffer, ReceiveBuffer.Length, SocketFlags.None)
                Catch ex As SocketException
                    ' nothing to do, timeout
                End Try
                If nReceived > 0 Then
                    sb.Append(System.Text.Encoding.UTF8.GetString(ReceiveBuffer, 0, nReceived))
                End If
                ' A reply ending in an END line, with CRLF or with bare CR, is complete. Zeroing
                ' nReceived stops the loop without waiting for another timeout.
                If sb.ToString.EndsWith(vbCrLf & "END" & vbCrLf) Or (sb.ToString.EndsWith(vbCr & "END" & vbCr)) Then
                    ' stop, end of response
                    nReceived = 0
                End If
                ' An error reply is a single line starting with "ERROR ", so it counts as complete
                ' once that line ends.
                If sb.ToString.StartsWith("ERROR ") AndAlso (sb.ToString.EndsWith(vbCrLf) Or sb.ToString.EndsWith(vbCr)) Then
                    ' stop, error 
                    nReceived = 0
                End If
                ' Only the first read waits the full 2000 ms. Later chunks must arrive within 300
                ' ms or the reply is taken as finished.
                Sok.ReceiveTimeout = 300 ' switch to a short timeout for further communication
            Loop While nReceived > 0
            ' Shutdown and end connection
            Sok.Close()
            res = sb.ToString
            trace.TraceEvent(TraceEventType.Verbose, 158870684, "Response from " & ipAddr & ":" & tcpPort.ToString(Globalization.CultureInfo.InvariantCulture) & " is" & Environment.NewLine & res)
        Catch ex As Exception
            ' Releases the socket on the failure path too, since the Close above is skipped when
            ' an exception occurs.
            If Sok IsNot Nothing Then Sok.Close()
            trace.TraceEvent(TraceEventType.Warning, 101587187, "LWRP request to " & ipAddr & ":" & tcpPort & " failed" + amcutil.Because(ex, " because "))
        End Try
        Return res
    End Function

    Public Sub LWRPReadConfSubset(ipaddr As String, tag As String, conf As XmlDocument, confRoot As XmlNode, xmlElementName As String, xmlTag As String, sectionDesc As String, access As String)
        trace.TraceEvent(TraceEventType.Verbose, 13308336, "Reading config subset of " & ipaddr & ". Tag = " & tag & " conf = " & If(conf Is Nothing, "Nothing", conf.OuterXml) & " confRoot = " & If(confRoot Is Nothing, "Nothing", confRoot.OuterXml) & " xmlElementName = " & xmlElementName & " xmlTag = " & xmlTag & " sectionDesc = " & sectionDesc & " access = " & access)
        Try
            ' An empty reply means either failure or silence from the device. In both cases
            ' nothing is added to confRoot.
            Dim resp As String = AMCExecLWRP(ipaddr, LWRP_TCPPORT, tag & vbCrLf)
            If String.IsNullOrEmpty(resp) Then Exit Sub
            Dim i As Integer
            ' vbCrLf comes before vbCr so a CRLF pair splits as one break instead of leaving a
            ' stray line feed. Keeping only lines that start with tag drops the END and error
            ' lines. With tag "X" and reply "X 1", "Y", "X 2", two lines remain.
            Dim resplines() As String = Array.FindAll(resp.Split(New String() {vbCrLf, vbCr}, StringSplitOptions.RemoveEmptyEntries), Function(x) x.StartsWith(tag))
            trace.TraceEvent(TraceEventType.Verbose, 252942922, "Response has " & resplines.Length & " valid lines.")
            If resplines.Length = 0 Then Exit Sub

            ' The section element is created only when at least one line matched. conf and
            ' confRoot must then be non-null.
            Dim el As XmlElement = conf.CreateElement(xmlElementName)
            confRoot.AppendChild(el)
            Dim element As XmlElement
            Dim am As XmlAttribute = conf.CreateAttribute("description")
            am.Value = sectionDesc
            el.Attributes.SetNamedItem(am)
            If Len(access) > 0 Then
                am = conf.CreateAttribute("access")
                am.Value = access
                el.Attributes.SetNamedItem(am)
            End If
            ' Each kept line becomes one xmlTag child with the whole line as its text, in reply
            ' order.
            For i = 0 To resplines.Length - 1
                element = conf.CreateElement(xmlTag)
                element.AppendChild(conf.CreateTextNode(resplines(i)))
                el.AppendChild(element)
            Next
        Catch ex As Exception
            trace.TraceEvent(TraceEventType.Warning, 71973809, "Could not read config subset" + amcutil.Because(ex, " because "))
            ' Unlike AMCExecLWRP, which swallows failures, this rethrows after logging, so the
            ' caller sees XML or null-argument errors.
            Throw
        End Try

    End Sub

    Public Sub HTTPUploadFile(DestURL As String, FileName As String, FieldName As String, PreParaName As String, PreParaValue As String, PoParaName As String, PoParaValue As String)
        trace.TraceEvent(TraceEventType.Verbose, 10233463, "HTTPUploadFile DestURL=" & DestURL & ", " & FieldName & "=" & FileName & If(String.IsNullOrEmpty(PreParaName), "", ", " & PreParaName & "=" & PreParaValue) & If(String.IsNullOrEmpty(PoParaName), "", ", " & PoParaName & "=" & PoParaValue))
        If DestURL Is Nothing Then Throw New ArgumentNullException(NameOf(DestURL))
        If FileName Is Nothing Then Throw New ArgumentNullException(NameOf(FileName))
        If FieldName Is Nothing Then Throw New ArgumentNullException(NameOf(FieldName))
        ' The Uri constructor throws on a malformed address before any request is created.
        Dim url As New Uri(DestURL)
        trace.TraceEvent(TraceEventType.Verbose, 10233464, url.Host & " > POST " & url.AbsolutePath & " HTTP/1.1")
        Dim req As Net.HttpWebRequest = Http.Create(url)
        req.Method = "POST"
        Dim formData As New Dictionary(Of String, Object)
        If Not String.IsNullOrEmpty(PreParaName) Then formData.Add(PreParaName, PreParaValue)
        ' Dictionary.Add throws if FieldName repeats PreParaName, or if PoParaName repeats either
        ' one. Entries are added as pre parameter, file, post parameter.
        formData.Add(FieldName, New System.IO.FileInfo(FileName))
        If Not String.IsNullOrEmpty(PoParaName) Then formData.Add(PoParaName, PoParaValue)
        ' Only the status line is logged. The status code is not checked here, and the response is
        ' disposed on leaving the block.
        Using response As Net.HttpWebResponse = Http.UploadFormData(req, formData)
            trace.TraceEvent(TraceEventType.Verbose, 224694573, url.Host & " < HTTP/" & response.ProtocolVersion.ToString & " " & CInt(response.StatusCode).ToString & " " & response.StatusDescription)
        End Using
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function AMCGetUserAndPassword(DeviceId As String, dwFlags As UInteger) As String
        trace.TraceEvent(TraceEventType.Verbose, 10233466, "AMCGetUserAndPassword DeviceId=" & DeviceId & ", dwFlags=0x" & dwFlags.ToString("x"))
        If String.IsNullOrEmpty(DeviceId) Then DeviceId = m_DeviceId
        ' The result is always "user:" followed by the stored setting. DeviceId and dwFlags do not
        ' change it.
        Return "user:" & My.Settings.Device_UserPassword
    End Function
    ' Legacy function
    ' Do NOT inspect on screen to avoid the password being read from the screen in clear text.
    Public Sub GetUserAndPassword(ipaddr As String, ByRef user As String, ByRef password As String)
        trace.TraceEvent(TraceEventType.Verbose, 10233465, "GetUserAndPassword ipaddr=" & ipaddr)
        user = "user"
        password = ""
        Dim up As String = "user:"
        ' Any error from here on is skipped. If the call fails, up keeps "user:", which gives user
        ' "user" and password "".
        On Error Resume Next
        up = AMCGetUserAndPassword(ipaddr, 0)

        ' The text before the first colon becomes the user and the next piece becomes the
        ' password.
        Dim id() As String = Split(up, ":")
        user = id(0)
        password = id(1)
    End Sub


End Class
