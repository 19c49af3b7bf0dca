''' <summary>
''' Wraps a trace listener and runs every forwarded call under a per-instance lock. An instance is
''' built either around a listener or around a name. When built around a name, calls made before a
''' listener with that name is registered through the shared AddListener are queued as delegates,
''' and a pending Flush is kept as a flag. AddListener adds the listener to a shared collection
''' keyed by name and raises a shared event. Each waiting instance handles that event with
''' TryGetListener, which claims the matching listener, removes it from the collection, replays the
''' queue in order and then flushes if asked. Where both locks are taken, the shared collection's
''' lock comes first.
''' </summary>
Public Class SynchronizedTraceListener
    Inherits TraceListener

    ''' <summary>
    ''' Raised only by AddListener. Every instance still waiting for its named listener subscribes
    ''' TryGetListener, so one registration notifies all of them and each one checks the name
    ''' itself.
    ''' </summary>
    Private Delegate Sub listenerAddedEventHandler()
    Private Shared Event listenerAdded As listenerAddedEventHandler
    ''' <summary>
    ''' Holds registered listeners that no instance has claimed yet, keyed by Name. An entry is
    ''' removed as soon as an instance claims it, so each registered listener goes to at most one
    ''' instance.
    ''' </summary>
    Private Shared listeners As New TraceListenerCollection

    ''' <summary>
    ''' Holds calls made before the listener is known, as the delegate to re-run plus its arguments,
    ''' replayed first in, first out. It is Nothing after the replay, after Dispose, and in
    ''' instances built around a listener.
    ''' </summary>
    Private backlog As Queue(Of Tuple(Of [Delegate], Object()))
    Private disposed As Boolean
    ''' <summary>
    ''' Set by Flush while no listener is attached. Any number of such flushes become a single Flush
    ''' issued after the replay.
    ''' </summary>
    Private flushBacklog As Boolean
    Private listenerName As String
    Private listener As TraceListener
    ''' <summary>
    ''' Guards listener, backlog and flushBacklog. SyncLock is reentrant, and the replay in
    ''' TryGetListener relies on that when queued calls re-enter the overrides.
    ''' </summary>
    Private [lock] As Object

    Public Sub New(ByVal listenerName As String)
        Me.listenerName = listenerName
        Me.backlog = New Queue(Of Tuple(Of [Delegate], Object()))
        Me.lock = New Object

        ' Subscribing and the first lookup happen under the collection's lock. A listener added on
        ' another thread is therefore seen either by this lookup or through the event, and cannot
        ' slip in between.
        SyncLock listeners
            AddHandler listenerAdded, AddressOf Me.TryGetListener
            Me.TryGetListener()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Has no name, no backlog and no event subscription, so calls go straight through under the
    ''' lock. If Nothing is passed, calls are dropped by AddToBacklog because backlog stays Nothing.
    ''' </summary>
    Public Sub New(ByVal listener As TraceListener)
        Me.listener = listener
        Me.lock = New Object
    End Sub

    Public Overrides ReadOnly Property IsThreadSafe() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' KeyedCollection.Add rejects a second listener whose name is already present. The event is
    ''' raised under the lock, so any claim and replay of queued calls runs on this caller's thread
    ''' before AddListener returns.
    ''' </summary>
    Public Shared Sub AddListener(ByVal listener As TraceListener)
        SyncLock listeners
            listeners.Add(listener)

            RaiseEvent listenerAdded()
        End SyncLock
    End Sub

#Region "override overloads for trace methods"
    ''' <summary>
    ''' Every override below follows the same pattern. Once disposed it throws; with a listener it
    ''' forwards under the lock; otherwise it queues a delegate to itself. At replay that delegate
    ''' re-enters the override, finds the listener set and forwards.
    ''' </summary>
    Public Overrides Sub Close()
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Close()
            Else
                Me.AddToBacklog(New Action(AddressOf [Close]))
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Fail(ByVal message As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Fail(message)
            Else
                Me.AddToBacklog(New Action(Of String)(AddressOf Fail), message)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Fail(ByVal message As String, ByVal detailMessage As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Fail(message, detailMessage)
            Else
                Me.AddToBacklog(New Action(Of String, String)(AddressOf Fail), message, detailMessage)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Flush()
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Flush()
            Else
                ' Nothing is queued here. TryGetListener issues one Flush after replaying, however
                ' many flushes came in and wherever they fell among the queued calls.
                Me.flushBacklog = True
            End If
        End SyncLock
    End Sub

    Public Overrides Sub TraceData(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer, ByVal data As Object)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.TraceData(eventCache, source, eventType, id, data)
            Else
                Me.AddToBacklog(New Action(Of TraceEventCache, String, TraceEventType, Integer, Object)(AddressOf TraceData), eventCache, source, eventType, id, data)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The data array is queued as a single argument, so the replay hands the same array back to
    ''' this overload.
    ''' </summary>
    Public Overrides Sub TraceData(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer, ByVal ParamArray data() As Object)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.TraceData(eventCache, source, eventType, id, data)
            Else
                Me.AddToBacklog(New Action(Of TraceEventCache, String, TraceEventType, Integer, Object())(AddressOf TraceData), eventCache, source, eventType, id, data)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.TraceEvent(eventCache, source, eventType, id)
            Else
                Me.AddToBacklog(New Action(Of TraceEventCache, String, TraceEventType, Integer)(AddressOf TraceEvent), eventCache, source, eventType, id)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer, ByVal message As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.TraceEvent(eventCache, source, eventType, id, message)
            Else
                Me.AddToBacklog(New Action(Of TraceEventCache, String, TraceEventType, Integer, String)(AddressOf TraceEvent), eventCache, source, eventType, id, message)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer, ByVal format As String, ByVal ParamArray args() As Object)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.TraceEvent(eventCache, source, eventType, id, format, args)
            Else
                Me.AddToBacklog(New Action(Of TraceEventCache, String, TraceEventType, Integer, String, Object())(AddressOf TraceEvent), eventCache, source, eventType, id, format, args)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub TraceTransfer(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal id As Integer, ByVal message As String, ByVal relatedActivityId As Guid)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.TraceTransfer(eventCache, source, id, message, relatedActivityId)
            Else
                Me.AddToBacklog(New Action(Of TraceEventCache, String, Integer, String, Guid)(AddressOf TraceTransfer), eventCache, source, id, message, relatedActivityId)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Write(ByVal o As Object)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Write(o)
            Else
                Me.AddToBacklog(New Action(Of Object)(AddressOf Write), o)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Write(ByVal o As Object, ByVal category As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Write(o, category)
            Else
                Me.AddToBacklog(New Action(Of Object, String)(AddressOf Write), o, category)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Write(ByVal message As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Write(message)
            Else
                Me.AddToBacklog(New Action(Of String)(AddressOf Write), message)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub Write(ByVal message As String, ByVal category As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.Write(message, category)
            Else
                Me.AddToBacklog(New Action(Of String, String)(AddressOf Write), message, category)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub WriteLine(ByVal o As Object)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.WriteLine(o)
            Else
                Me.AddToBacklog(New Action(Of Object)(AddressOf WriteLine), o)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub WriteLine(ByVal o As Object, ByVal category As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.WriteLine(o, category)
            Else
                Me.AddToBacklog(New Action(Of Object, String)(AddressOf WriteLine), o, category)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.WriteLine(message)
            Else
                Me.AddToBacklog(New Action(Of String)(AddressOf WriteLine), message)
            End If
        End SyncLock
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        If Me.disposed Then
            Throw New ObjectDisposedException("SynchronizedTraceListener")
        End If

        SyncLock [lock]
            If Me.listener IsNot Nothing Then
                Me.listener.WriteLine(message, category)
            Else
                Me.AddToBacklog(New Action(Of String, String)(AddressOf WriteLine), message, category)
            End If
        End SyncLock
    End Sub
#End Region

    ''' <summary>
    ''' With backlog cleared under the lock, later AddToBacklog calls do nothing. Removing the
    ''' handler keeps future registrations from reaching this instance.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            SyncLock [lock]
                Me.backlog = Nothing
                Me.disposed = True
            End SyncLock
            RemoveHandler listenerAdded, AddressOf Me.TryGetListener
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Drops the call when backlog is Nothing: after the replay, after Dispose, and for instances
    ''' built around a listener.
    ''' </summary>
    Private Sub AddToBacklog(ByVal method As [Delegate], ByVal ParamArray args() As Object)
        If Me.backlog IsNot Nothing Then
            Me.backlog.Enqueue(Tuple.Create(method, args))
        End If
    End Sub

    ''' <summary>
    ''' Called only while the collection's lock is held, from the name constructor or from the event
    ''' raised by AddListener. The lookup and removal below therefore cannot race another
    ''' registration.
    ''' </summary>
    Private Sub TryGetListener()
        ' The instance's lock is held until the replay ends, so calls from other threads wait
        ' and then come after the queued ones.
        SyncLock [lock]
            ' A disposed instance never claims a registered listener.
            If Me.disposed OrElse listeners.Contains(Me.listenerName) = False Then
                Exit Sub
            End If

            ' The listener must be set before the replay. Each queued delegate calls back into an
            ' override, which forwards only when listener is set; otherwise it would queue itself
            ' again into the backlog being drained.
            Me.listener = listeners(Me.listenerName)
            ' Other instances waiting on the same name keep waiting for a later registration.
            listeners.Remove(Me.listenerName)
            Me.listenerName = Nothing
            RemoveHandler listenerAdded, AddressOf Me.TryGetListener

            'execute commands stored in backlog
            Dim command As Tuple(Of [Delegate], Object())
            ' Calls replay in the order they were made. For example, a queued WriteLine("a", "b")
            ' is stored as {"a", "b"} and re-run as WriteLine("a", "b"). An exception from the
            ' wrapped listener, wrapped by DynamicInvoke, stops the loop and reaches the caller of
            ' AddListener or the constructor.
            While Me.backlog.Count > 0
                command = Me.backlog.Dequeue
                command.Item1.DynamicInvoke(command.Item2)
            End While
            ' From here on, later calls forward directly and never reach a queue.
            Me.backlog = Nothing

            ' Runs after the replay, so the output of the queued calls is flushed last.
            If Me.flushBacklog Then
                Me.listener.Flush()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each listener is keyed by the Name it has when it is added.
    ''' </summary>
    Private Class TraceListenerCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, TraceListener)

        Protected Overrides Function GetKeyForItem(ByVal item As TraceListener) As String
            Return item.Name
        End Function
    End Class
End Class
