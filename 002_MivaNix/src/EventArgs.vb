''' <summary>
''' Carries an exception to an event handler.
''' </summary>
Public Class ExceptionEventArgs
    Inherits System.EventArgs

    Private pException As Exception

    Public Sub New(ByVal exception As Exception)
        pException = exception
    End Sub

    Public ReadOnly Property Exception() As Exception
        Get
            Return pException
        End Get
    End Property
End Class

''' <summary>
''' Carries one value to an event handler.
''' </summary>
Public Class EventArgs(Of T)
    Inherits System.EventArgs

    Private pValue As T

    Public Sub New(ByVal value As T)
        pValue = value
    End Sub

    Public ReadOnly Property Value() As T
        Get
            Return pValue
        End Get
    End Property
End Class
