''' <summary>
''' The tests' UI thread: a message loop with the form that MainThread posts to, and the one clsAmc
''' that a program holds, made on that thread as a program makes it.
''' </summary>
Public Module UiThread
    Private form As Form
    Private pAmc As clsAmc

    Private Sub Start()
        SyncLock GetType(UiThread)
            If form IsNot Nothing Then Return
            Dim ready As New Threading.ManualResetEvent(False)
            Dim thread As New Threading.Thread(
                Sub()
                    Dim f As New Form()
                    Dim handle As IntPtr = f.Handle
                    MainThread.Initialize(f)
                    form = f
                    ready.Set()
                    Application.Run()
                End Sub)
            thread.SetApartmentState(Threading.ApartmentState.STA)
            thread.IsBackground = True
            thread.Start()
            ready.WaitOne()
            pAmc = Invoke(Function() New clsAmc())
        End SyncLock
    End Sub

    Public ReadOnly Property Amc As clsAmc
        Get
            Start()
            Return pAmc
        End Get
    End Property

    Public Function Invoke(Of T)(f As Func(Of T)) As T
        Start()
        Return DirectCast(form.Invoke(f), T)
    End Function

    Public Sub Invoke(a As Action)
        Start()
        form.Invoke(a)
    End Sub

    ''' <summary>
    ''' Waits until the condition, checked on the UI thread, holds; False after the timeout.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 20000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until Invoke(condition)
            If watch.ElapsedMilliseconds > timeoutMs Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function
End Module
