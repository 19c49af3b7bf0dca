Imports System.Text.RegularExpressions

''' <summary>
''' One LWRP line, such as SRC 1 PSNM:"Studio A" RTPE:1, read as KEY:value pairs.
''' </summary>
Public Class LWRP
    Private values As New Dictionary(Of String, String)

    Public Sub New(ByVal line As String)
        For Each kv As Match In Regex.Matches(line, "\b(\w+):(?:""((?:[^""\\]|\\.)*)""|(\S*))")
            values(kv.Groups(1).Value) = kv.Groups(2).Value & kv.Groups(3).Value
        Next
    End Sub

    ''' <summary>
    ''' The value of key, or "" for a key that isn't there.
    ''' </summary>
    Public Function GetValue(ByVal key As String) As String
        Dim value As String = Nothing
        If values.TryGetValue(key, value) Then Return value
        Return ""
    End Function
End Class
