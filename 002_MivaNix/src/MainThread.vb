''' <summary>
''' The program's UI thread, known through the form that the host program hands to Initialize.
''' Calls from other threads are posted to it.
''' </summary>
Public NotInheritable Class MainThread
    Private Shared pForm As Form

    Private Sub New()
    End Sub

    Public Shared Sub Initialize(ByVal form As Form)
        If form Is Nothing Then Throw New ArgumentNullException("form")
        pForm = form
    End Sub

    Public Shared ReadOnly Property InvokeRequired() As Boolean
        Get
            Return pForm.InvokeRequired
        End Get
    End Property

    ''' <summary>
    ''' Posts the call to the form's thread without waiting for it.
    ''' </summary>
    Public Shared Function BeginInvoke(ByVal method As [Delegate], ByVal ParamArray args() As Object) As IAsyncResult
        Return pForm.BeginInvoke(method, args)
    End Function
End Class
