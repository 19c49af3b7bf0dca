' Stand-in for the Windows Script Control (a COM component that can't be had here), with only the
' members that MivaNix's clsWrkScript uses. JScript runs on the Jint interpreter; VBScript has no
' engine here and is refused.

''' <summary>
''' Runs a script's procedures, with host objects the script sees by name.
''' </summary>
Public Class ScriptControl
    Private engine As New Jint.Engine()
    Private pLanguage As String = "VBScript"

    Public Property Language() As String
        Get
            Return pLanguage
        End Get
        Set(value As String)
            pLanguage = value
        End Set
    End Property

    Public Sub AddObject(ByVal name As String, ByVal obj As Object, Optional ByVal addMembers As Boolean = False)
        engine.SetValue(name, obj)
        If addMembers Then
            ' The object's public methods are global names too, each called on the object.
            For Each method As String In obj.GetType().GetMethods().Where(Function(m) Not m.IsSpecialName).Select(Function(m) m.Name).Distinct()
                engine.Execute("function " & method & "() { return " & name & "." & method & ".apply(" & name & ", arguments); }")
            Next
        End If
    End Sub

    Public Sub AddCode(ByVal code As String)
        CheckLanguage()
        engine.Execute(code)
    End Sub

    ''' <summary>
    ''' Calls the named procedure with the given arguments and returns its result.
    ''' </summary>
    Public Function Run(ByVal procedureName As String, ByVal ParamArray parameters() As Object) As Object
        CheckLanguage()
        Return engine.Invoke(procedureName, parameters).ToObject()
    End Function

    Private Sub CheckLanguage()
        If Not String.Equals(pLanguage, "JScript", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("The script language " & pLanguage & " has no engine here; only JScript scripts can run.")
        End If
    End Sub
End Class
