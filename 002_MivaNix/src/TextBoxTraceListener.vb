''' <summary>
''' Provides a trace listener for appending messages to a textbox control.
''' </summary>
Public Class TextBoxTraceListener
    Inherits TraceListener

    ''' <summary>
    ''' Set when an append finds the control disposed. Derived classes can also set it through
    ''' Disposed to stop appending.
    ''' </summary>
    Private pDisposed As Boolean
    Private pTextBox As TextBoxBase

    Public Sub New(ByVal textBox As TextBoxBase)
        If textBox Is Nothing Then
            Throw New ArgumentNullException("textBox")
        Else
            Me.pTextBox = textBox
        End If
    End Sub

    Public Sub New(ByVal textBox As TextBoxBase, ByVal name As String)
        MyBase.New(name)

        If textBox Is Nothing Then
            Throw New ArgumentNullException("textBox")
        Else
            Me.pTextBox = textBox
        End If
    End Sub

    Public Overrides ReadOnly Property IsThreadSafe() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Property Disposed() As Boolean
        Get
            Return Me.pDisposed
        End Get
        Set(value As Boolean)
            Me.pDisposed = value
        End Set
    End Property

    Protected ReadOnly Property TextBox() As TextBoxBase
        Get
            Return Me.pTextBox
        End Get
    End Property

    ''' <summary>
    ''' Off the control's thread, the append is posted with BeginInvoke and Write returns without
    ''' waiting for it.
    ''' </summary>
    Public Overrides Sub Write(ByVal message As String)
        'append text to textbox
        If Me.pTextBox.InvokeRequired Then
            Me.pTextBox.BeginInvoke(New Action(Of String)(AddressOf Me.AppendText), message)
        Else
            Me.AppendText(message)
        End If
    End Sub

    ''' <summary>
    ''' The text and newline are joined first, so they are appended by a single call.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal message As String)
        'append text to textbox and add newline
        Me.Write(message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Once the control is gone, the first append that hits ObjectDisposedException sets pDisposed,
    ''' and every later append returns at once.
    ''' </summary>
    Private Sub AppendText(ByVal message As String)
        If Me.pDisposed OrElse Me.pTextBox.Disposing Then
            Exit Sub
        End If

        Try
            Me.pTextBox.AppendText(message)
        Catch ex As ObjectDisposedException
            'set disposed
            Me.pDisposed = True
        End Try
    End Sub
End Class
