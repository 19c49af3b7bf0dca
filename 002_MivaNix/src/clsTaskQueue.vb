' Runs clsWrkBase background workers from a queue keyed by each task's GUID string. Add stores a
' task and calls ProcessQueue. ProcessQueue starts idle tasks in insertion order while fewer than
' m_maxRunning are busy, and never runs two tasks for one DeviceId at once. When a worker
' finishes, TaskComplete removes it, logs the outcome, calls ProcessQueue again to fill the freed
' slot, and then raises OnTaskComplete. Progress reports are forwarded through OnIndicateData.
Imports System.Xml

Public Class clsTaskQueue
    Const maxRunningDefault As Integer = 8

    Private m_tasks As New Collection
    Private m_maxRunning As Integer = maxRunningDefault
    Private m_log As clsLog

    Public Event OnIndicateData(ByVal Data As Object)
    Public Event OnTaskComplete(ByVal WrkObject As Object)

    Public Sub New(log As clsLog)
        m_log = log
    End Sub

    Public Sub Add(task As clsWrkBase)
        ' The Collection key is the GUID string, so adding the same task twice throws.
        m_tasks.Add(task, task.GetGUID.ToString)
        m_log.Log(SyslogSeverity.Informational, task.GetDesc & " scheduled")
        Debug.WriteLineIf(False, Threading.Thread.CurrentThread.ManagedThreadId.ToString("00") & " > ProcessQueue()")
        ProcessQueue()
        Debug.WriteLineIf(False, Threading.Thread.CurrentThread.ManagedThreadId.ToString("00") & " < ProcessQueue")
    End Sub

    Private Function GetRunningCount() As Integer
        Dim count As Integer
        For Each w As ComponentModel.BackgroundWorker In m_tasks
            If w.IsBusy = True Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Returns True only when no queued or running task targets the device.
    ''' </summary>
    Public Function CheckDevice(DeviceId As String) As Boolean
        For Each w As clsWrkBase In m_tasks
            If w.DeviceId = DeviceId Then Return False
        Next
        Return True
    End Function

    Private Sub ProcessQueue()
        Dim devList As New Collection
        For Each it As clsWrkBase In m_tasks
            ' The count is taken fresh on each pass, and RunWorkerAsync makes a task busy at once.
            ' With the default limit of 8, a ninth idle task waits for a completion.
            If GetRunningCount() >= m_maxRunning Then Exit Sub
            If devList.Contains(it.DeviceId) Then Continue For
            If it.IsBusy = False Then
                AddHandler it.ProgressChanged, AddressOf TaskProgress
                AddHandler it.RunWorkerCompleted, AddressOf TaskComplete
                m_log.Log(SyslogSeverity.Informational, it.GetDesc & " started")
                Debug.WriteLineIf(False, Threading.Thread.CurrentThread.ManagedThreadId.ToString("00") & " > task.RunWorkerAsync(task.GetClientContext)")
                it.RunWorkerAsync(it.GetClientContext)
                Debug.WriteLineIf(False, Threading.Thread.CurrentThread.ManagedThreadId.ToString("00") & " < task.RunWorkerAsync")
            End If
            ' The device is marked whether its task was just started or was already running, so
            ' any later task for that device waits until this one is removed.
            devList.Add(it.DeviceId, it.DeviceId)
        Next
    End Sub

    Private Sub TaskProgress(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        RaiseEvent OnIndicateData(e.UserState)
    End Sub

    Private Sub TaskComplete(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim task As clsWrkBase = sender
        Dim wrkRes As AMCTaskResult = e.Result

        Dim result As SyslogSeverity = SyslogSeverity.Informational
        ' Notice and Error rank below Informational, so clsLog also writes these completions to
        ' its daily file.
        If task.TaskTypeId = TaskType.taskTypeGetSystemInfo Then result = SyslogSeverity.Notice

        ' Removing the task before ProcessQueue frees both the slot and the device, so the next
        ' task for that device can start.
        m_tasks.Remove(task.GetGUID.ToString)
        Dim resultStr As String = "completed"
        If wrkRes.Code = AMCTaskResultCode.Failed Then
            resultStr = "failed"
            result = SyslogSeverity.Error
            Dim ws As clsWrkScript = TryCast(task, clsWrkScript)
            If ws IsNot Nothing Then
                Dim args As clsWrkScript.WrkScriptArgs = TryCast(ws.GetClientContext(), clsWrkScript.WrkScriptArgs)
                ' When a FirmwareInstall script fails, the DeviceId is read as an IP address and
                ' the matching advertised device is forgotten.
                If args.FunctionName = "FirmwareInstall" Then
                    Dim ipa As Net.IPAddress = Net.IPAddress.Parse(ws.DeviceId)
                    For Each d As AdvertDevice In Form1.advertListener.Devices
                        If d.Address.Equals(ipa) Then
                            Form1.advertListener.Forget(d)
                            Trace.WriteLine(ws.DeviceId & " Forgetting device due to failure.")
                            Exit For
                        End If
                    Next
                End If
            End If

        End If
        m_log.Log(result, task.GetDesc & " " & resultStr)
        ProcessQueue()
        RaiseEvent OnTaskComplete(sender)
    End Sub

    Public Function GetOperationsXml() As XmlDocument
        Dim output As New XmlDocument
        output.LoadXml("<operations />")

        For Each n As clsWrkBase In m_tasks
            n.AppendToOperationsXML(output)
        Next
        Return output
    End Function

    Public Function Count() As Integer
        Return m_tasks.Count
    End Function
End Class
