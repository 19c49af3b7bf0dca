''' <summary>
''' The program's folders under the current user's application data folder, made when first asked
''' for.
''' </summary>
Public NotInheritable Class AppData
    Private Sub New()
    End Sub

    Public Shared Function ConfigarchPath() As String
        Return Folder("Configarch")
    End Function

    Public Shared Function FirmwarePath() As String
        Return Folder("Firmware")
    End Function

    Public Shared Function LogPath() As String
        Return Folder("Log")
    End Function

    Friend Shared Function Folder(ByVal name As String) As String
        Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), appName(), name)
        IO.Directory.CreateDirectory(path)
        Return path
    End Function
End Class

Public NotInheritable Class FileName
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Replaces each character that a file name may not hold, on Windows or here, with "_".
    ''' </summary>
    Public Shared Function Sanitize(ByVal name As String) As String
        Dim invalid As Char() = IO.Path.GetInvalidFileNameChars().Concat("\/:*?""<>|").ToArray()
        Dim sb As New Text.StringBuilder(name)
        For i As Integer = 0 To sb.Length - 1
            If Char.IsControl(sb(i)) OrElse Array.IndexOf(invalid, sb(i)) >= 0 Then sb(i) = "_"c
        Next
        Return sb.ToString
    End Function
End Class

''' <summary>
''' What a firmware package's file name tells.
''' </summary>
Public Class FirmwareInfo
    Private pVersionString As String

    Public ReadOnly Property VersionString() As String
        Get
            Return pVersionString
        End Get
    End Property

    ''' <summary>
    ''' Reads the version from the file name, such as "1.2.3b" from "node_1.2-3b.upd". False when
    ''' the name holds none.
    ''' </summary>
    Public Shared Function TryParse(ByVal path As String, ByRef info As FirmwareInfo) As Boolean
        Dim version As String = anystringToVersion(IO.Path.GetFileNameWithoutExtension(path))
        If String.IsNullOrEmpty(version) Then Return False
        info = New FirmwareInfo With {.pVersionString = version}
        Return True
    End Function
End Class

''' <summary>
''' Holds the program-wide advert listener. The program that uses MivaNix starts it (Restart).
''' </summary>
Public NotInheritable Class Form1
    Public Shared advertListener As New AdvertListener

    Private Sub New()
    End Sub
End Class
