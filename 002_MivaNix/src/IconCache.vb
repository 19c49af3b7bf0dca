''' <summary>
''' Keeps device type icons on disk, fetched once for each software version.
''' </summary>
Public NotInheritable Class IconCache
    Private Sub New()
    End Sub

    Public Shared Sub Update(ByVal uri As Uri, ByVal deviceType As String, ByVal softwareRunning As String)
        Dim path As String = IO.Path.Combine(AppData.Folder("Icons"), FileName.Sanitize(deviceType & " " & softwareRunning) & IO.Path.GetExtension(uri.AbsolutePath))
        If IO.File.Exists(path) Then Exit Sub
        Using response As Net.HttpWebResponse = Http.GetResponse(uri), data As New IO.MemoryStream
            response.GetResponseStream().CopyTo(data)
            IO.File.WriteAllBytes(path, data.ToArray)
        End Using
    End Sub
End Class
