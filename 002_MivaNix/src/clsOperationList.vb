' Builds operation lists as XML: an empty document with an "operations" root, and operation
' elements that carry type and arg attributes plus deviceId and operationDesc children.
Imports System.Xml

Public Class clsOperationList
    Public Shared Function CreateOperationList() As XmlDocument
        Dim output As New XmlDocument
        output.LoadXml("<operations />")
        Return output
    End Function

    ''' <summary>
    ''' The element is created by doc but not attached, so the caller must append it, for example
    ''' under the root made by CreateOperationList.
    ''' </summary>
    Public Shared Function CreateOperationNode(doc As XmlDocument, ByVal opType As String, ByVal DeviceId As String, ByVal opArg As String, OperationDesc As String) As XmlNode
        Dim operation, n As XmlElement
        Dim attr As XmlAttribute

        operation = doc.CreateElement("operation")
        attr = doc.CreateAttribute("type") : attr.Value = opType
        operation.Attributes.Append(attr)
        attr = doc.CreateAttribute("arg") : attr.Value = opArg
        operation.Attributes.Append(attr)

        n = doc.CreateElement("deviceId")
        n.AppendChild(doc.CreateTextNode(DeviceId))
        operation.AppendChild(n)

        n = doc.CreateElement("operationDesc")
        n.AppendChild(doc.CreateTextNode(OperationDesc))
        operation.AppendChild(n)

        Return operation
    End Function
End Class
