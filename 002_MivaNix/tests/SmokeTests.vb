Public Class SmokeTests
    <Fact>
    Public Sub EngineStartsWithLogRoute()
        Dim amc As clsAmc = UiThread.Amc
        UiThread.Invoke(Sub() amc.ScheduleOperations(Nothing))
        Dim doc As XmlDocument = clsOperationList.CreateOperationList()
        doc.DocumentElement.AppendChild(clsOperationList.CreateOperationNode(doc, "amcConfigurationManager:ConfigurationBackup", "127.0.0.9", "[DEVUPDT]", "x"))
        UiThread.Invoke(Sub() amc.ScheduleOperations(doc))
        Assert.True(UiThread.WaitFor(Function() amc.GetLog().OuterXml.Contains("Device node not found 127.0.0.9")))
        Assert.NotEmpty(amc.GetDeviceManagementPatterns().SelectNodes("//dratarelDeviceManagementPattern"))
    End Sub
End Class
