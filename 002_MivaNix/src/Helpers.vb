' Tracks packet sequence numbers, signals completion of asynchronous work, and reads bit fields
' from a byte stream. PacketMonitor is fed by ReportPacket, which updates counters and rolling
' queues under one lock; its properties read those values under the same lock. For AsyncResult,
' the worker sets Exception or Result and then calls Complete, while the caller passes the
' IAsyncResult to Claim, which blocks until completion. BitReader pulls bytes one at a time and
' returns bits most significant first, carrying unused bits over to the next Read.
Imports System.Threading

Public Class PacketMonitor
    ''' <summary>
    ''' Counts every reported packet, including the first one after creation or Reset, which only
    ''' sets the expected sequence number.
    ''' </summary>
    Private packetCount As Integer = 0
    Private packetLost As Integer = 0
    ''' <summary>
    ''' Next sequence number expected; it is meaningful only once initialized is True.
    ''' </summary>
    Private expectedSeq As Integer = 0
    Private initialized As Boolean = False
    Private stopwatch As Stopwatch = Stopwatch.StartNew()
    Private lockObj As New Object()

    ' rolling loss memory
    Private recentTimestamps As New Queue(Of DateTime)()
    ''' <summary>
    ''' Kept in step with recentTimestamps: both are enqueued together and dequeued together, so
    ''' entry n of each describes the same loss event.
    ''' </summary>
    Private recentLostCounts As New Queue(Of Integer)()
    Private rollingWindow As TimeSpan = TimeSpan.FromSeconds(10)
    ' rolling packets-per-second history
    Private packetTimeStamps As New Queue(Of DateTime)()

    ''' <summary>
    ''' Lifetime average, measured since construction or the last Reset, not over the rolling
    ''' window.
    ''' </summary>
    Public ReadOnly Property PacketsPerSecond As Double
        Get
            SyncLock lockObj
                If stopwatch.Elapsed.TotalSeconds = 0 Then Return 0
                Return packetCount / stopwatch.Elapsed.TotalSeconds
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property TotalLostPackets As Integer
        Get
            SyncLock lockObj
                Return packetLost
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property RollingPacketLoss As Integer
        Get
            SyncLock lockObj
                ' Sum up losses in queue
                Return recentLostCounts.Sum()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Packets per second over the last rollingWindow.
    ''' </summary>
    Public ReadOnly Property RollingPacketsPerSecond As Double
        Get
            SyncLock lockObj
                If packetTimeStamps.Count = 0 Then Return 0
                ' Divides by the full 10-second window even if less time has passed, so 50 queued
                ' stamps give 5.0. The first packet after Reset is never queued.
                Return packetTimeStamps.Count / rollingWindow.TotalSeconds
            End SyncLock
        End Get
    End Property

    Public Sub Reset()
        SyncLock lockObj
            packetCount = 0
            packetLost = 0
            expectedSeq = 0
            initialized = False
            stopwatch.Restart()
            recentTimestamps.Clear()
            recentLostCounts.Clear()
            packetTimeStamps.Clear()
        End SyncLock
    End Sub

    Public Sub ReportPacket(sequenceNumber As Integer)
        SyncLock lockObj
            Dim now = DateTime.UtcNow

            If Not initialized Then
                ' Wraps MaxValue to MinValue by hand, because adding 1 would raise an overflow
                ' error under the default checked Integer arithmetic.
                expectedSeq = If(sequenceNumber = Integer.MaxValue, Integer.MinValue, sequenceNumber + 1)
                initialized = True
            Else
                ' Widening to Long and masking maps a negative Integer to its unsigned bit
                ' pattern, so -1 becomes 4294967295.
                Dim seq As UInteger = CUInt(sequenceNumber And &HFFFFFFFFL)
                Dim expectedU As UInteger = CUInt(expectedSeq And &HFFFFFFFFL)

                ' ── record this packet’s timestamp for RollingPacketsPerSecond ──
                packetTimeStamps.Enqueue(now)
                While packetTimeStamps.Count > 0 AndAlso now - packetTimeStamps.Peek() > rollingWindow
                    packetTimeStamps.Dequeue()
                End While

                ' now compute any gap for loss tracking, modulo 2^32 so that it holds across a wrap
                Dim gap = (CLng(seq) - expectedU) And &HFFFFFFFFL
                ' Only gaps of 1 to 999 count as loss. Duplicates (gap of zero), reordered packets
                ' (a gap just under 2^32) and jumps of 1000 or more add nothing, yet the expected
                ' number still moves to sequenceNumber + 1 below.
                If gap > 0 AndAlso gap < 1000 Then
                    ' Example: expected 5 and sequence 8 give a gap of 3 (5, 6 and 7 missing).
                    ' Across a wrap, expected Integer.MinValue and sequence MinValue + 2 still
                    ' give 2.
                    packetLost += CInt(gap)
                    recentLostCounts.Enqueue(CInt(gap))
                    recentTimestamps.Enqueue(now)
                End If
                expectedSeq = If(sequenceNumber = Integer.MaxValue, Integer.MinValue, sequenceNumber + 1)
            End If

            packetCount += 1

            ' Clean up old losses
            While recentTimestamps.Count > 0 AndAlso (now - recentTimestamps.Peek()) > rollingWindow
                ' Dequeuing both queues together keeps them aligned, so RollingPacketLoss only
                ' sums losses seen within the last 10 seconds.
                recentTimestamps.Dequeue()
                recentLostCounts.Dequeue()
            End While
        End SyncLock
    End Sub
End Class

''' <summary>
''' The completion side calls Complete exactly once. The consumer calls Claim exactly once with the
''' same owner object and operation string given to the constructor.
''' </summary>
Public Class AsyncResult
    Implements IAsyncResult
    Implements IDisposable

    Private callback As AsyncCallback
    ''' <summary>
    ''' Set from 0 to 1 by Interlocked.CompareExchange in Claim, so a second Claim on the same
    ''' result throws.
    ''' </summary>
    Private claimed As Integer
    Private [lock] As New Object()
    Private owner As Object
    Private operation As String
    Private pAsyncState As Object
    Private pAsyncWaitHandle As EventWaitHandle
    Private pCompletedSynchronously As Boolean
    Private pException As Exception
    Private pIsCompleted As Boolean

    Public Sub New(callback As AsyncCallback, state As Object, owner As Object, operation As String)
        Me.callback = callback
        Me.pAsyncState = state
        Me.owner = owner
        Me.operation = operation
    End Sub

    Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Get
            Return pAsyncState
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle As WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            Dim temp As EventWaitHandle
            SyncLock [lock]
                ' The handle is created lazily, starting signalled if completion already happened.
                ' Because Complete sets it under the same lock, a waiter cannot miss the signal.
                If pAsyncWaitHandle Is Nothing Then pAsyncWaitHandle = New EventWaitHandle(pIsCompleted, EventResetMode.ManualReset)
                temp = pAsyncWaitHandle
            End SyncLock
            Return temp
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            Return pCompletedSynchronously
        End Get
    End Property

    Public Property Exception As Exception
        Get
            Return pException
        End Get
        Set(value As Exception)
            pException = value
        End Set
    End Property

    Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
        Get
            Return pIsCompleted
        End Get
    End Property

    Public Shared Function Claim(Of T As AsyncResult)(asyncResult As IAsyncResult, owner As Object, operation As String, cast As Func(Of IAsyncResult, T)) As T
        If asyncResult Is Nothing Then Throw New ArgumentNullException("asyncResult")
        Dim target As T = cast(asyncResult)
        If target Is Nothing Then Throw New ArgumentException("", "asyncResult")
        ' Throws if the owner is a different object, the operation name differs, or the result was
        ' already claimed.
        If Not (Object.ReferenceEquals(owner, target.owner) AndAlso operation = target.operation) OrElse Interlocked.CompareExchange(target.claimed, 1, 0) > 0 Then Throw New InvalidOperationException()
        If Not target.IsCompleted Then
            target.AsyncWaitHandle.WaitOne()
        End If
        ' Complete does not check for a stored Exception itself. It must be set before Complete to
        ' be rethrown here, wrapped as the inner exception.
        If target.Exception IsNot Nothing Then Throw New ApplicationException("", target.Exception)
        Return target
    End Function

    Public Sub Complete(completedSynchronously As Boolean)
        SyncLock [lock]
            If pIsCompleted Then Throw New InvalidOperationException()
            pIsCompleted = True
            pCompletedSynchronously = completedSynchronously
            If pAsyncWaitHandle IsNot Nothing Then pAsyncWaitHandle.[Set]()
        End SyncLock
        ' The callback runs after the lock is released and the handle is set, so a callback that
        ' calls Claim will not block.
        If callback IsNot Nothing Then callback(Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only closes the handle if a caller asked for AsyncWaitHandle.
        If pAsyncWaitHandle IsNot Nothing Then pAsyncWaitHandle.Close()
    End Sub
End Class

Public Class AsyncResult(Of T)
    Inherits AsyncResult

    Private pResult As T

    Public Sub New(callback As AsyncCallback, state As Object, owner As Object, operation As String)
        MyBase.New(callback, state, owner, operation)
    End Sub

    Public Property Result As T
        Get
            Return pResult
        End Get
        Set(value As T)
            pResult = value
        End Set
    End Property
End Class

Public Class BitReader
    Implements IDisposable

    ''' <summary>
    ''' Holds the bufferLength low bits not yet returned. Between calls there are always fewer than
    ''' 8 of them.
    ''' </summary>
    Private buffer As Integer
    Private bufferLength As Integer
    Private pBaseStream As IO.Stream

    Public Sub New(stream As IO.Stream)
        If stream Is Nothing Then Throw New ArgumentNullException("stream")
        If Not stream.CanRead Then Throw New ArgumentException("The stream cannot be read", "stream")
        Me.pBaseStream = stream
    End Sub

    Public ReadOnly Property BaseStream As IO.Stream
        Get
            If pBaseStream Is Nothing Then Throw New ObjectDisposedException("BitReader")
            Return Me.pBaseStream
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If pBaseStream IsNot Nothing Then Me.pBaseStream.Dispose()
        Me.pBaseStream = Nothing
    End Sub

    Public Function Read(count As Integer) As Integer
        If count < 0 OrElse count > 32 Then Throw New ArgumentOutOfRangeException("count")
        If pBaseStream Is Nothing Then Throw New ObjectDisposedException("BitReader")
        Dim result As Integer = 0
        Do While count > 0
            ' Stopping once more than 24 bits are held means one more byte never pushes the buffer
            ' past 32 bits.
            Do While bufferLength < count AndAlso bufferLength <= 24
                Dim value As Integer = pBaseStream.ReadByte()
                If value < 0 Then Throw New IO.EndOfStreamException()
                buffer = (buffer << 8) + value
                bufferLength += 8
            Loop
            ' Example: Read(3) on a fresh reader loads byte 10110011, so bufferLength is 8, index
            ' 5 and difference 3. It returns 101 and leaves 10011 with bufferLength 5.
            Dim index As Integer = Math.Max(bufferLength - count, 0)
            Dim difference As Integer = bufferLength - index
            ' The shift is arithmetic, so the bits above those taken are masked off.
            result = (result << difference) + If(index = 0, buffer, (buffer >> index) And (Integer.MaxValue >> (index - 1)))
            ' When the buffer held fewer bits than requested, index is 0 and all of them are
            ' taken. The outer loop then refills for the rest.
            count -= difference
            bufferLength = index
            ' Drops the bits just returned. With bufferLength 0 the mask is 0 and the buffer is
            ' cleared.
            buffer = buffer And CInt(Math.Pow(2, bufferLength)) - 1
        Loop
        Return result
    End Function

    Public Function ReadBoolean() As Boolean
        ' Consumes one bit; a 1 gives True.
        Return Me.Read(1) > 0
    End Function
End Class
