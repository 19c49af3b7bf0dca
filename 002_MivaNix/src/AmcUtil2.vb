''' <summary>
''' Shared-only wrapper that cannot be instantiated; it returns amcutil's versionCompare result
''' unchanged.
''' </summary>
Public NotInheritable Class AmcUtil2

    Private Sub New()
        ' Don't allow instanciation

    End Sub


    Public Shared Function VersionCompare(ver1 As String, ver2 As String) As Integer
        Return amcutil.versionCompare(ver1, ver2)

    End Function

End Class
