Imports System.IO
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' Keeps every message in memory and forwards those at or above SyslogLevel over UDP. Messages more
''' severe than Informational are also appended to a daily file.
''' </summary>
Public Class clsLog
    Inherits TraceListener

    Public Event NewMessage(ByVal severity As SyslogSeverity, ByVal msg As String)
    Private m_Messages As New XmlDocument
    Private m_Sock As Socket
    Private m_SyslogDestHostAddr As String = ""
    Private m_SyslogLevel As SyslogSeverity
    Const syslogFacility As Integer = 1

    Private Shared ReadOnly trace As New TraceSource("clsLog", SourceLevels.All)

    Public Sub New()
        MyBase.New("clsLog")
        ' The source builds its listeners from the host's configuration on first use. Building
        ' them first lets the configured route take this instance as it registers, so the
        ' registry is free again for the next one.
        trace.Listeners.Count.ToString()
        SynchronizedTraceListener.AddListener(Me)

        ' Old daily files are purged once, before this instance writes any new ones.
        DeleteOldFiles(LogPath(""), "*.xml", My.Settings.Log_FileKeepDays)
        ' LogCore appends to ChildNodes(0), so this root must exist before the first message.
        m_Messages.LoadXml("<messages/>")
    End Sub

    Public Function GetLog() As XmlDocument
        Return m_Messages
    End Function

    Public Property SyslogHost As String
        Get
            Return m_SyslogDestHostAddr
        End Get
        Set(value As String)
            ' The socket is closed and cleared first. An empty host, or a failed DNS lookup that
            ' throws, leaves syslog disabled while the host string is still stored.
            If m_Sock IsNot Nothing Then m_Sock.Close()
            m_Sock = Nothing
            m_SyslogDestHostAddr = value
            If Len(value) > 0 Then
                Dim IpHost As IPHostEntry = Nothing
                Dim sock As Socket
                IpHost = Dns.GetHostEntry(m_SyslogDestHostAddr)
                For Each ip As IPAddress In IpHost.AddressList
                    ' UDP port 514 is the standard syslog port. Connect on a datagram socket only
                    ' fixes the default destination, and the first address that connects is kept.
                    Dim ipEndPoint As New IPEndPoint(ip, 514)
                    sock = New Socket(ipEndPoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                    sock.Connect(ipEndPoint)
                    If sock.Connected Then
                        m_Sock = sock
                        Exit For
                    End If
                Next
            End If


        End Set
    End Property

    ''' <summary>
    ''' Lower syslog values are more severe, so messages whose value is at or below this level are
    ''' forwarded.
    ''' </summary>
    Public Property SyslogLevel As SyslogSeverity
        Get
            Return m_SyslogLevel
        End Get
        Set
            m_SyslogLevel = Value
        End Set
    End Property

    Public Shared ReadOnly Property TraceSource As TraceSource
        Get
            Return trace
        End Get
    End Property

    Public Function GetMessages() As XmlDocument
        Return m_Messages
    End Function

    Public Overloads Sub Log(severity As SyslogSeverity, msg As String)
        'The intent here is to send all logging through the standard .NET trace mechanism...
        trace.TraceEvent(SyslogSeverityToTraceEventType(severity), msg.Length, msg)
    End Sub

    Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String)
        ' LogCore changes the shared document and raises NewMessage. Calls from other threads are
        ' therefore queued onto MainThread without waiting.
        If MainThread.InvokeRequired Then
            MainThread.BeginInvoke(New Action(Of SyslogSeverity, String)(AddressOf LogCore), TraceEventTypeToSyslogSeverity(eventType), message)
        Else
            LogCore(TraceEventTypeToSyslogSeverity(eventType), message)
        End If
    End Sub

    ' this is to intercept things  written to the console or to a file... write that as Debug-level to the log.
    Public Overrides Sub Write(message As String)
        If MainThread.InvokeRequired Then
            MainThread.BeginInvoke(New Action(Of SyslogSeverity, String)(AddressOf LogCore), SyslogSeverity.Debug, message)
        Else
            LogCore(SyslogSeverity.Debug, message)
        End If
    End Sub

    ''' <summary>
    ''' No newline is added, and each call becomes a separate log entry.
    ''' </summary>
    Public Overrides Sub WriteLine(message As String)
        Write(message)
    End Sub

    Private Sub LogCore(severity As SyslogSeverity, msg As String)
        Dim node As XmlNode, pnode As XmlNode, timeText As String
        node = m_Messages.CreateElement("message")
        pnode = m_Messages.CreateElement("severity")
        pnode.AppendChild(m_Messages.CreateTextNode(severity.ToString))
        node.AppendChild(pnode)
        timeText = Now.ToString("MMM dd HH:mm:ss")
        pnode = m_Messages.CreateElement("time")
        pnode.AppendChild(m_Messages.CreateTextNode(timeText))
        node.AppendChild(pnode)
        pnode = m_Messages.CreateElement("description")
        pnode.AppendChild(m_Messages.CreateTextNode(msg))
        node.AppendChild(pnode)
        m_Messages.ChildNodes(0).AppendChild(node)
        If m_Sock IsNot Nothing And severity <= m_SyslogLevel Then
            ' The priority is facility times 8 plus severity, so a severity value of 3 is sent as
            ' "<11>".
            Dim syslogString As String, priority As Integer = syslogFacility * 8 + severity
            syslogString = "<" & priority & ">" & timeText & " iProbe: " & msg
            m_Sock.Send(System.Text.Encoding.UTF8.GetBytes(syslogString))
        End If
        ' Only severities numerically below Informational are written. The file gets one message
        ' element per line, appended, so it has no single root. File errors are swallowed so that
        ' logging itself never throws.
        If severity < SyslogSeverity.Informational Then
            ' Save log file.
            Try
                Dim fn As String = LogPath(Now.ToString("yyyy-MM-dd") & ".xml")
                Dim w As TextWriter = New StreamWriter(fn, True, System.Text.Encoding.UTF8)
                w.WriteLine(node.OuterXml)
                w.Close()
            Catch ex As Exception
            End Try
        End If
        ' Raised on the thread that ran LogCore, after storing and sending.
        RaiseEvent NewMessage(severity, msg)
    End Sub

End Class
