''' <summary>
''' Groups device XML nodes into a two-level sorted map. The outer key comes from GetGroupKey: the
''' device type, the IPv4 class C or class B subnet, or otherwise the formatted address. The inner
''' key is the device's address passed through ipstr2number and number2ipstr000. A first pass
''' creates a bucket for each key that passes the filter, and a second pass fills only those
''' buckets, so devices whose key was filtered out are dropped.
''' </summary>
Public Class clsDevDBView
    Public Function GetDeviceList(devices As Xml.XmlNodeList, GroupKey As amcGroupKeys, GroupKeyFilter As String) As SortedList(Of String, SortedList(Of String, Xml.XmlNode))
        Dim output As New Xml.XmlDocument
        Dim retVal As New SortedList(Of String, SortedList(Of String, Xml.XmlNode))
        Dim i As Integer
        Dim k As String

        ' Both placeholder choices clear the filter. Len of an empty or Nothing string is 0, so
        ' after this every key passes.
        If GroupKeyFilter = "(none)" Or GroupKeyFilter = "(all)" Then GroupKeyFilter = ""
        For i = 0 To devices.Count - 1
            k = GetGroupKey(devices.Item(i), GroupKey)
            If Len(GroupKeyFilter) = 0 Or k = GroupKeyFilter Then
                If retVal.ContainsKey(k) = False Then retVal.Add(k, New SortedList(Of String, Xml.XmlNode))
            End If
        Next
        For i = 0 To devices.Count - 1
            k = GetGroupKey(devices.Item(i), GroupKey)
            ' SortedList.Add throws if two devices in one group produce the same inner key.
            If retVal.ContainsKey(k) Then retVal.Item(k).Add(number2ipstr000(ipstr2number(devices.Item(i).SelectSingleNode("ipAddr")?.InnerText)), devices.Item(i))
        Next

        Return retVal
    End Function

    Private Function GetGroupKey(DeviceNode As Xml.XmlNode, gk As amcGroupKeys) As String
        If gk = amcGroupKeys.DeviceType Then
            Dim n As Xml.XmlNode = DeviceNode.SelectSingleNode("deviceType")
            If n IsNot Nothing Then
                Return n.InnerText
            End If

        ElseIf gk = amcGroupKeys.IPv4SubnetClassC Or gk = amcGroupKeys.IPv4SubnetClassB Then
            Dim n As Xml.XmlNode = DeviceNode.SelectSingleNode("ipAddr")
            If n IsNot Nothing Then
                ' IPAddress.Parse throws on text it cannot parse. An IPv6 address skips this
                ' branch and falls through to "(other)".
                Dim ipa As Net.IPAddress = Net.IPAddress.Parse(n.InnerText)
                If ipa.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    Dim numAddress, SubNetMask As UInt32
                    numAddress = ipstr2number(n.InnerText)

                    SubNetMask = 255
                    If gk = amcGroupKeys.IPv4SubnetClassB Then SubNetMask = 65535
                    ' Inverting keeps only the network bits: 255 becomes &HFFFFFF00 and 65535
                    ' becomes &HFFFF0000. The key is the masked address and the mask joined by
                    ' "/".
                    SubNetMask = Not SubNetMask
                    Return number2ipstr(numAddress And SubNetMask) & "/" & number2ipstr(SubNetMask)
                End If
            End If

        Else
            Dim n As Xml.XmlNode = DeviceNode.SelectSingleNode("ipAddr")
            If n IsNot Nothing Then
                Dim ip As UInt32 = ipstr2number(n.InnerText)
                Return number2ipstr000(ip)
            End If
        End If
        Return "(other)"
    End Function

End Class
