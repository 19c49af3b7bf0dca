Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' Runs one function of a device script, with an amcScriptInterface for the device as the script's
''' AMC object. The function is called with the device id and the configuration document.
''' </summary>
Public Class clsWrkScript
    Inherits clsWrkBase

    Public Sub New(TaskTypeId As TaskType, Description As String, ScriptURL As String, FunctionName As String, DeviceId As String, Argument As String)
        MyBase.New(TaskTypeId, DeviceId, DeviceId & " " & Description, New WrkScriptArgs(ScriptURL, FunctionName, DeviceId, Argument))
    End Sub

    Private Sub clsWrkScript_DoWork(sender As Object, e As DoWorkEventArgs) Handles MyBase.DoWork
        Dim Args As WrkScriptArgs = CType(e.Argument, WrkScriptArgs)
        Dim amc As New amcScriptInterface(Args.DeviceId)
        AddHandler amc.ProgressInformation, AddressOf amc_ProgressInformation
        Try
            Dim language As String = Nothing
            Dim code As String = LoadScript(Args.ScriptURL, language)
            ' The argument's prefix says where the configuration goes: [OUTXML] a backup file,
            ' [INXML] a file to restore from, [DEVUPDT] the device's node in the device list.
            Dim conf As New XmlDocument
            If Args.Argument.StartsWith("[OUTXML]") Then
                amc.m_OutputFile = Args.Argument.Substring(8)
            ElseIf Args.Argument.StartsWith("[INXML]") Then
                conf.Load(Args.Argument.Substring(7))
            End If

            Dim script As New MSScriptControl.ScriptControl
            script.Language = language
            script.AddObject("AMC", amc, True)
            script.AddCode(code)
            script.Run(Args.FunctionName, Args.DeviceId, conf)

            If Len(amc.m_OutputFile) > 0 Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(amc.m_OutputFile))
                conf.Save(amc.m_OutputFile)
            ElseIf Args.Argument.StartsWith("[DEVUPDT]") AndAlso conf.DocumentElement IsNot Nothing Then
                Dim update As XmlDocument = DeviceDocument(Args.DeviceId, "")
                update.DocumentElement.AppendChild(update.ImportNode(conf.DocumentElement, True))
                ReportProgress(100, update)
            End If
            ReportProgress(100, DeviceDocument(Args.DeviceId, ""))
            e.Result = New AMCTaskResult(AMCTaskResultCode.Success, "")
        Catch ex As Exception
            ReportProgress(100, DeviceDocument(Args.DeviceId, Args.FunctionName & " failed" & amcutil.Because(ex, ": ")))
            e.Result = New AMCTaskResult(AMCTaskResultCode.Failed, ex.Message)
        End Try
    End Sub

    Private Sub amc_ProgressInformation(DeviceId As String, msg As String)
        ReportProgress(50, DeviceDocument(DeviceId, msg))
    End Sub

    ''' <summary>
    ''' A device update holding the device's operationProgress.
    ''' </summary>
    Private Shared Function DeviceDocument(DeviceId As String, progress As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml("<dratarelDevice><operationProgress/></dratarelDevice>")
        doc.DocumentElement.SetAttribute("id", DeviceId)
        doc.DocumentElement.FirstChild.InnerText = progress
        Return doc
    End Function

    ''' <summary>
    ''' Reads the script at a file or http URL, behind an "AMC1.0:script?" or "AMC1.0:default?"
    ''' prefix or bare, or at a path beside the program. A location without an ending takes the
    ''' first of .vb .vbs .js that exists.
    ''' </summary>
    Private Shared Function LoadScript(url As String, ByRef language As String) As String
        For Each prefix As String In {"AMC1.0:script?", "AMC1.0:default?"}
            If url.StartsWith(prefix) Then url = url.Substring(prefix.Length)
        Next
        Dim candidates As String() = {url}
        If IO.Path.GetExtension(url.Substring(url.LastIndexOf("/"c) + 1)) = "" Then
            candidates = Array.ConvertAll(Split(".vb .vbs .js"), Function(ext) url & ext)
        End If
        For Each candidate As String In candidates
            Dim code As String = ReadScript(candidate)
            If code IsNot Nothing Then
                language = If(candidate.EndsWith(".js", StringComparison.OrdinalIgnoreCase), "JScript", "VBScript")
                Return code
            End If
        Next
        Throw New IO.FileNotFoundException("No script found at " & url)
    End Function

    Private Shared Function ReadScript(location As String) As String
        If location.StartsWith("http://") Then
            Try
                Using response As Net.HttpWebResponse = Http.GetResponse(location), reader As New IO.StreamReader(response.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            Catch ex As Net.WebException When ex.Status = Net.WebExceptionStatus.ProtocolError
                Return Nothing
            End Try
        End If
        Dim path As String = If(location.StartsWith("file:"), New Uri(location).LocalPath, IO.Path.Combine(Application.StartupPath, location))
        If IO.File.Exists(path) Then Return IO.File.ReadAllText(path)
        Return Nothing
    End Function

    Public Class WrkScriptArgs
        Public ScriptURL As String
        Public FunctionName As String
        Public DeviceId As String
        Public Argument As String

        Public Sub New(ScriptURL As String, FunctionName As String, DeviceId As String, Argument As String)
            Me.ScriptURL = ScriptURL
            Me.FunctionName = FunctionName
            Me.DeviceId = DeviceId
            Me.Argument = Argument
        End Sub
    End Class
End Class
