' Shared helpers for the application. They convert between syslog severities and TraceEventType,
' turn IPv4 strings into numbers in two byte orders and back, and pull version strings out of text
' and compare them. They also format text (hex, elapsed time, HTML wrappers, exception chains),
' delete old files and build paths under the AppData folders. The module holds one clsAmc instance
' that getAmc hands out to every caller. The functions keep no other state between calls, and
' several return a fallback value (0, a default, or the input) on bad input instead of throwing.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml

Imports MSScriptControl
Imports DratarelMessaging.avxEnums
Imports System.Reflection
Imports System.Diagnostics

Module amcutil
    Public Const TraceExecution As Boolean = False

    ''' <summary>
    ''' Both descriptions start with a space so they can be appended directly after other text.
    ''' </summary>
    Public Const taskDesc_SelectSoftware As String = " select software/reboot"
    Public Const taskDesc_InstallSoftware As String = " install software"
    Public Const debugDevice As String = "192.168.12.143"

    Public debugThread As System.Threading.Thread = Nothing

    ''' <summary>
    ''' Created once when the module is first used; getAmc returns this same instance on every call.
    ''' </summary>
    Dim amc As New clsAmc

    ' change from Syslog severity to TraceEvent type
    Public Function SyslogSeverityToTraceEventType(severity As SyslogSeverity) As Diagnostics.TraceEventType
        ' Information is the fallback for any severity not listed below.
        Dim eventTypeOut = TraceEventType.Information
        ' The mapping loses detail: Emergency, Alert and Critical all become Critical, and Notice
        ' and Informational both become Information, so converting back does not restore the
        ' original severity.
        Select Case severity
            Case SyslogSeverity.Emergency
                eventTypeOut = TraceEventType.Critical
            Case SyslogSeverity.Alert
                eventTypeOut = TraceEventType.Critical
            Case SyslogSeverity.Critical
                eventTypeOut = TraceEventType.Critical
            Case SyslogSeverity.Error
                eventTypeOut = TraceEventType.Error
            Case SyslogSeverity.Warning
                eventTypeOut = TraceEventType.Warning
            Case SyslogSeverity.Notice
                eventTypeOut = TraceEventType.Information
            Case SyslogSeverity.Informational
                eventTypeOut = TraceEventType.Information
            Case SyslogSeverity.Debug
                eventTypeOut = TraceEventType.Verbose
        End Select
        Return eventTypeOut
    End Function
    Public Function TraceEventTypeToSyslogSeverity(eventType As TraceEventType) As SyslogSeverity
        ' TraceEventType values not handled below, such as Start, Stop, Suspend, Resume and
        ' Transfer, stay Informational.
        Dim SyslogSeverityOut = SyslogSeverity.Informational
        Select Case eventType
            Case TraceEventType.Critical
                SyslogSeverityOut = SyslogSeverity.Critical
            Case TraceEventType.Error
                SyslogSeverityOut = SyslogSeverity.Error
            Case TraceEventType.Warning
                SyslogSeverityOut = SyslogSeverity.Warning
            Case TraceEventType.Information
                SyslogSeverityOut = SyslogSeverity.Informational
            Case TraceEventType.Verbose
                SyslogSeverityOut = SyslogSeverity.Debug
        End Select
        Return SyslogSeverityOut
    End Function

    Function appName() As String
        appName = My.Application.Info.ProductName
    End Function
    Function getAmc() As clsAmc
        getAmc = amc
    End Function


    Public ReadOnly IPv4AddressRegex As String =
        "\b(?:(?:1?\d{1,2}|2(?:[0-4]\d|5[0-5]))\.){3}(?:1?\d{1,2}|2(?:[0-4]\d|5[0-4]))\b"
    Public ReadOnly NetmaskRegex As String =
        "\b(?:(?:0|1(?:28|92)|2(?:24|4[08]|5[245]))\.){3}(?:0|1(?:28|92)|2(?:24|4[08]|5[24]))\b"
    ''' <summary>
    ''' Matches a run of alphanumeric segments, each starting with a digit, joined by single
    ''' non-word or underscore characters, and preceded by the start of the string or a separator.
    ''' </summary>
    Public ReadOnly VersionStringRegex As String =
        "(?<=[\W_]|^)(?:\d[\da-zA-Z]*)(?:[\W_](?:\d[\da-zA-Z]*))*"
    ''' <summary>
    ''' Example: "Setup_3_12b.exe" matches "3_12b" (the match stops at "exe" because it does not
    ''' start with a digit), and the separators become dots, giving "3.12b". Text with no match
    ''' gives an empty string.
    ''' </summary>
    Function anystringToVersion(ByVal s As String) As String
        Dim vers = Regex.Match(s, VersionStringRegex).Value
        anystringToVersion = Regex.Replace(vers, "[\W_]", ".")
    End Function
    ''' <summary>
    ''' Walks the InnerException chain. Only the first message gets startWith; later ones get "
    ''' because ". So an exception "A" with inner "B" gives " because A because B".
    ''' </summary>
    Function Because(ByVal ex As Exception, Optional startWith As String = " because ") As String
        If ex Is Nothing Then
            Return " for no reason."
        End If
        Dim str As New Text.StringBuilder

        While ex IsNot Nothing
            str.Append(startWith).Append(ex.Message)
            ex = ex.InnerException
            startWith = " because "
        End While
        Return str.ToString
    End Function
    ''' <summary>
    ''' bodyText is written into the body as is, without escaping, so it must already be valid
    ''' markup. It is passed as a format argument, so braces in it are safe.
    ''' </summary>
    Public Function CreateHtmlDocumentText(ByVal bodyText As String) As String

        Dim doc As New Text.StringBuilder
        doc.AppendFormat("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">{0}",
            System.Environment.NewLine)
        doc.AppendFormat("<html xmlns=""http://www.w3.org/1999/xhtml"">{0}",
            System.Environment.NewLine)
        doc.AppendFormat("<head>{0}",
            System.Environment.NewLine)
        doc.AppendFormat("<meta http-equiv=""Content-Type"" content=""text/html;charset=utf-8""/>{0}",
            System.Environment.NewLine)
        doc.AppendFormat("<title></title>{0}",
            System.Environment.NewLine)
        doc.AppendFormat("</head>{0}",
            System.Environment.NewLine)
        doc.AppendFormat("<body>{0}",
            System.Environment.NewLine)
        doc.AppendFormat("{0}{1}",
            bodyText, System.Environment.NewLine)
        doc.AppendFormat("</body>{0}",
            System.Environment.NewLine)
        doc.AppendFormat("</html>")
        Return doc.ToString
    End Function
    ''' <summary>
    ''' Counts the leading characters that Char.IsNumber accepts, which includes Unicode numerics
    ''' beyond 0-9. An empty string gives 0, and s must not be Nothing.
    ''' </summary>
    Private Function LenNumbers(ByVal s As String) As Integer
        Dim i = 0
        If s.Length > 0 Then
            While i < s.Length AndAlso Char.IsNumber(s(i))
                i += 1
            End While
        End If
        Return i
    End Function
    ''' <summary>
    ''' Callers should rely only on the sign of the result. The magnitude can be a numeric
    ''' difference or a String.Compare value.
    ''' </summary>
    Public Function versionCompare(ver1 As String, ver2 As String) As Integer

        ' If both are empty the function's default value 0 is returned. If only ver2 is empty the
        ' result is 1; if only ver1 is empty it is -1.
        If String.IsNullOrEmpty(ver1) Or String.IsNullOrEmpty(ver2) Then
            If Not String.IsNullOrEmpty(ver1) Then
                versionCompare = 1
            End If
            If Not String.IsNullOrEmpty(ver2) Then
                versionCompare = -1
            End If
            Return versionCompare
        End If
        ' Splits each version into runs of digits and runs of letters, and ignores every other
        ' character. For example, "1.2b-3" becomes 1, 2, b, 3.
        Dim matchString As String = "[0-9]+|[a-zA-Z]+"
        Dim a1 As MatchCollection = Regex.Matches(ver1, matchString)
        Dim a2 As MatchCollection = Regex.Matches(ver2, matchString)

        For i = 0 To Math.Min(a1.Count, a2.Count) - 1
            Dim s1 As String = a1(i).Value
            Dim s2 As String = a2(i).Value
            Dim i1 As Integer
            Dim i2 As Integer

            ' Digit runs are compared numerically, so "1.10" against "1.9" gives 10 - 9 = 1. If
            ' either token is letters, or a digit run too large for Int32, the tokens are compared
            ' as case-insensitive strings.
            If Int32.TryParse(s1, i1) And Int32.TryParse(s2, i2) Then
                versionCompare = i1 - i2
            Else
                versionCompare = String.Compare(s1, s2, True)
            End If

            If versionCompare <> 0 Then
                Return versionCompare
            End If
        Next
        ' When all shared tokens are equal, the version with more tokens is greater: "1.2" against
        ' "1.2.0" gives 2 - 3 = -1.
        versionCompare = a1.Count - a2.Count
        Return versionCompare
    End Function

    Public Function number2ipstr(ByVal n As UInteger) As String
        number2ipstr = ""
        For i = 0 To 3
            number2ipstr = "." & CStr(n >> (i * 8) And &HFF) & number2ipstr
        Next
        number2ipstr = number2ipstr.Substring(1)
    End Function
    Public Function number2ipstr000(ByVal n As UInteger) As String
        number2ipstr000 = ""
        For i = 0 To 3
            number2ipstr000 = "." & Format(n >> (i * 8) And &HFF, "000") & number2ipstr000
        Next
        number2ipstr000 = number2ipstr000.Substring(1)
    End Function
    Public Function ipstr2number(ByVal ip As String) As UInteger

        Dim i As Integer

        i = 0
        ' Keeps only the leading run of digits and dots, so trailing text such as ":80" or " (gw)"
        ' is cut off before parsing.
        Do While i < Len(ip) AndAlso (ip(i) = "." Or Char.IsDigit(ip(i)))
            i = i + 1
        Loop

        Dim uint As UInteger = 0

        Try
            Dim ipv4 As System.Net.IPAddress
            ipv4 = System.Net.IPAddress.Parse(Left(ip, i))
            Dim bytes As Byte()
            bytes = ipv4.GetAddressBytes()

            Dim ui As UInteger = 0

            For i = LBound(bytes) To UBound(bytes)
                ui = ui * 256 + bytes(i)
            Next
            uint = ui
        Catch ex As Exception

        End Try
        ipstr2number = uint

    End Function
    ''' <summary>
    ''' convert range of ipv4 addresses to channel numbers
    ''' </summary>
    ''' <param name="ipString"></param>
    ''' <returns>Int UShort From</returns>
    ''' <remarks>168.0.1 => 1</remarks>
    Public Function AddressToChannel(ipString As String) As String
        Dim s As String = ipString
        Dim ip As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(ipString, ip) Then
            If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                Dim bytes = ip.GetAddressBytes
                Dim u As Integer = 0
                u = ((bytes(2) And &H7F) << 8) + bytes(3)
                Return u.ToString
            End If
        End If
        Return s
    End Function
    Public Function ipstr2ipv4(ByVal ip As String) As UInteger

        Dim i As Integer

        i = 0
        Do While i < Len(ip) AndAlso (ip(i) = "." Or Char.IsDigit(ip(i)))
            i = i + 1
        Loop

        Dim uint As UInteger = 0

        Try
            Dim ipv4 As System.Net.IPAddress
            ipv4 = System.Net.IPAddress.Parse(Left(ip, i))
            Dim bytes As Byte()
            bytes = ipv4.GetAddressBytes()

            Dim ui As UInteger = 0

            For i = UBound(bytes) To LBound(bytes) Step -1
                ui = ui * 256 + bytes(i)
            Next
            uint = ui
        Catch ex As Exception

        End Try
        ipstr2ipv4 = uint

    End Function
    Sub DeleteOldFiles(ByVal DirPath As String, ByVal FileMask As String, ByVal days As Integer)
        'Delete Files older than N days  

        Dim dir As New IO.DirectoryInfo(DirPath)
        Dim now As Date = DateAndTime.Now()
        Dim OldList As New Collection


        Dim fi() As IO.FileInfo
        ' A missing directory makes GetFiles throw. Age is measured from CreationTime, not from
        ' the last write.
        fi = dir.GetFiles(FileMask)
        Dim i As Integer
        For i = 0 To fi.Length - 1
            ' DateDiff counts calendar-day boundaries crossed, and the test is strictly greater,
            ' so days = 7 keeps files created 7 boundaries ago.
            If DateDiff(DateInterval.Day, fi(i).CreationTime, now) > days Then
                OldList.Add(fi(i).FullName)
            End If
        Next
        Dim s As String

        ' Paths are collected first and deleted afterwards. A file that cannot be deleted (locked,
        ' read-only, already gone) is skipped without reporting.
        For Each s In OldList
            Try
                IO.File.Delete(s)
            Catch ex As Exception

            End Try
        Next
    End Sub
    Public Function XmlNodeTextSafe(ByVal parentNode As System.Xml.XmlNode, ByVal nodeName As String, _
            Optional defVal As String = "") As String
        ' reads node <NodeName>value<NodeName>,   return default if no node or parentNode = nothing 

        If parentNode Is Nothing Then
            Return defVal
        End If
        ' nodeName is an XPath expression evaluated relative to parentNode, and only the first
        ' match is used. A node that exists but is empty returns "", not defVal.
        Dim node As System.Xml.XmlNode = parentNode.SelectSingleNode(nodeName)
        If node IsNot Nothing Then
            Return node.InnerText
        End If
        Return defVal
    End Function

    Function ConfigarchPath(Optional filename As String = "") As String
        ' With the default empty filename, Path.Combine returns the folder path itself. The same
        ' holds for FirmwarePath and LogPath.
        Return IO.Path.Combine(AppData.ConfigarchPath(), filename)
    End Function
    Function FirmwarePath(Optional filename As String = "") As String
        Return IO.Path.Combine(AppData.FirmwarePath(), filename)
    End Function
    Public Function LogPath(Optional filename As String = "") As String
        Return IO.Path.Combine(AppData.LogPath, filename)
    End Function
    Public Function FormatByteArrayHex2(ByVal src() As Byte, ByVal sep As String) As String
        Dim str As String = ""
        Dim i As Integer
        Dim ub As Integer
        Dim dig As String = "0123456789ABCDEF"
        Dim h As Integer
        Dim l As Integer

        ' For an empty array UBound is -1, so the loop does not run and "" is returned.
        ub = UBound(src)
        For i = 0 To ub
            If i > 0 Then str = str & sep
            l = src(i)
            h = l \ 16
            l = l - h * 16
            ' Each byte becomes two uppercase hex digits, with sep only between bytes: {&H0A,
            ' &HFF} with ":" gives "0A:FF".
            str = str & dig(h) & dig(l)
        Next
        FormatByteArrayHex2 = str
    End Function
    Public Function ms2hhmmssd(ByVal ms As Long) As String
        Dim h As Long
        Dim mi As Long
        Dim se As Long
        Dim d As Long

        ' Hours are not wrapped at 24, so 90000000 ms gives "25:00:00.0".
        h = ms \ 3600000
        ms -= (h * 3600000)
        mi = ms \ 60000
        ms -= (mi * 60000)
        se = ms \ 1000
        ms -= (se * 1000)
        ' Only tenths of a second are kept, and the rest is truncated: 3723456 ms gives 1 h, 2
        ' min, 3 s, 456 ms, shown as "01:02:03.4".
        d = ms \ 100
        ms2hhmmssd = Format(h, "00") & ":" & Format(mi, "00") & ":" & Format(se, "00") & "." & d
    End Function
    Public Sub OpenFolderExplorer(ByVal path As String)
        Try
            ' The path is quoted so that spaces survive. Shell returns without waiting for
            ' Explorer, and any launch error is ignored.
            Shell("explorer.exe """ & path & """", AppWinStyle.NormalFocus)
        Catch ex As Exception
        End Try
    End Sub
End Module
