' Defines the result that a task worker returns and the BackgroundWorker base that each queued
' task derives from. AMCTaskResult pairs a result code with a message. clsWrkBase holds a fresh
' GUID, task type, device id, description and an opaque context that the queue passes to
' RunWorkerAsync. It can also describe itself as an operation element.
Imports System.Xml

Public Class AMCTaskResult
    Private m_code As AMCTaskResultCode
    Private m_msg As String
    Public Sub New(ByVal code As AMCTaskResultCode, ByVal msg As String)
        m_code = code
        m_msg = msg
    End Sub

    Public Function Code() As AMCTaskResultCode
        Return m_code
    End Function

    Public Function Message() As String
        Return m_msg
    End Function


End Class


Public Class clsWrkBase
    Inherits System.ComponentModel.BackgroundWorker

    Private m_ClientContext As Object
    Private m_GUID As Guid
    Private m_TaskTypeId As TaskType
    Private m_DeviceId As String
    Private m_Description As String


    Public Sub New(TaskTypeId As TaskType, DeviceId As String, Desc As String, ClientContext As Object)
        ' A new GUID for each instance gives the queue a unique key for every task.
        m_GUID = Guid.NewGuid
        m_TaskTypeId = TaskTypeId
        m_DeviceId = DeviceId
        m_Description = Desc
        ' Without this, ReportProgress throws and the queue's ProgressChanged handler never fires.
        Me.WorkerReportsProgress = True
        m_ClientContext = ClientContext
    End Sub

    Public Function GetGUID() As Guid
        Return m_GUID
    End Function

    Public Function GetDesc() As String
        Return m_Description
    End Function

    Public Function GetClientContext() As Object
        Return m_ClientContext
    End Function

    Public ReadOnly Property DeviceId As String
        Get
            Return m_DeviceId
        End Get
    End Property

    Public ReadOnly Property TaskTypeId As TaskType
        Get
            Return m_TaskTypeId
        End Get
    End Property

    Public Sub AppendToOperationsXML(doc As XmlDocument)
        Dim operation, n As XmlElement
        Dim attr As XmlAttribute

        operation = doc.CreateElement("operation")
        attr = doc.CreateAttribute("type") : attr.Value = TaskTypeId.ToString
        operation.Attributes.Append(attr)

        n = doc.CreateElement("deviceId")
        n.AppendChild(doc.CreateTextNode(DeviceId))
        operation.AppendChild(n)

        n = doc.CreateElement("operationDesc")
        n.AppendChild(doc.CreateTextNode(GetDesc))
        operation.AppendChild(n)

        n = doc.CreateElement("status")
        ' The status is "running" while the worker is busy and "ready" for a task that has not
        ' started.
        If IsBusy Then
            n.AppendChild(doc.CreateTextNode("running"))
        Else
            n.AppendChild(doc.CreateTextNode("ready"))
        End If
        operation.AppendChild(n)

        ' The document's root must be named "operations", as CreateOperationList and
        ' GetOperationsXml make it. Otherwise SelectSingleNode returns Nothing and the append
        ' fails.
        doc.SelectSingleNode("operations").AppendChild(operation)
    End Sub
End Class
