Imports System.IO
Imports System.Text

' A trace listener that keeps what it is given: Write as is, WriteLine with a trailing "|".
Friend Class Recorder
    Inherits TraceListener

    ''' <summary>
    ''' Filled from whichever thread writes; the tests read it only while the writers are joined or
    ''' blocked, since a List has no locking of its own.
    ''' </summary>
    Public ReadOnly Lines As New List(Of String)
    Public Flushes As Integer
    ' When set, the first Flush waits for it.
    Public Hold As Threading.ManualResetEventSlim, Held As Boolean

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Overrides Sub Write(message As String)
        Lines.Add(message)
    End Sub

    Public Overrides Sub WriteLine(message As String)
        Lines.Add(message & "|")
    End Sub

    ''' <summary>
    ''' Held is set before the wait, so only the first Flush blocks; the replay test uses this to
    ''' stop AddListener in the middle of its replay.
    ''' </summary>
    Public Overrides Sub Flush()
        If Hold IsNot Nothing AndAlso Not Held Then
            Held = True
            Hold.Wait()
        End If
        Flushes += 1
    End Sub
End Class

' A memory stream that takes a write timeout, as a network stream does.
Friend Class TimedStream
    Inherits MemoryStream

    ''' <summary>
    ''' MemoryStream reports no timeout support and throws on WriteTimeout; these overrides let it
    ''' take one, which the auto-property just stores.
    ''' </summary>
    Public Overrides ReadOnly Property CanTimeout As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Property WriteTimeout As Integer
End Class

Public Class StreamTests
    Private Shared Function Bytes(s As String) As Byte()
        Return Encoding.ASCII.GetBytes(s)
    End Function

    <Fact>
    Public Sub SynchronizedTraceListenerReplaysBacklogWhenTargetRegisters()
        ' Routes are registered by name through a Shared method, so a fresh Guid keeps this test's
        ' routes apart from those of other tests.
        Dim name As String = "route-" & Guid.NewGuid.ToString
        Dim route As New SynchronizedTraceListener(name)
        route.Write("a")
        route.Flush()
        ' The replay shows this event as a header Write of "src Warning: 7 : " followed by a
        ' WriteLine of the formatted "b1"; the two queued flushes arrive as a single one.
        route.TraceEvent(Nothing, "src", TraceEventType.Warning, 7, "b{0}", 1)
        route.Flush()
        Dim target As New Recorder(name)
        SynchronizedTraceListener.AddListener(target)
        Assert.Equal(New String() {"a", "src Warning: 7 : ", "b1|"}, target.Lines.ToArray)
        Assert.Equal(1, target.Flushes)
        ' A call from another thread during the replay comes after the queued calls and flush.
        Dim other As String = name & "-2", route2 As New SynchronizedTraceListener(other)
        route2.Write("queued")
        route2.Flush()
        ' Blocking in its first Flush keeps AddListener mid-replay on the replay thread, after
        ' "queued" has been delivered.
        Dim held As New Recorder(other) With {.Hold = New Threading.ManualResetEventSlim}
        Dim replay As New Threading.Thread(Sub() SynchronizedTraceListener.AddListener(held)), later As New Threading.Thread(Sub() route2.Write("later"))
        replay.Start()
        Assert.True(UiThread.WaitFor(Function() held.Held))
        later.Start()
        ' The join only gives the later write a chance to slip in; it is expected to still be
        ' waiting, so the snapshot holds "queued" alone.
        later.Join(500)
        Dim beforeFlush As String() = held.Lines.ToArray
        held.Hold.Set()
        replay.Join()
        later.Join()
        Assert.Equal({"queued"}, beforeFlush)
        Assert.Equal({"queued", "later"}, held.Lines.ToArray)
    End Sub

    <Fact>
    Public Sub SynchronizedTraceListenerRegistryRules()
        Dim name As String = "route-" & Guid.NewGuid.ToString
        ' A disposed route throws and never claims. A listener goes to a route that waits or comes
        ' for its name; a second one of that name is refused meanwhile.
        Dim gone As New SynchronizedTraceListener(name), waiting As New SynchronizedTraceListener(name)
        ' A disposed route never claims the listener, so "dropped" is lost and "kept" from the
        ' waiting route arrives.
        gone.Write("dropped")
        gone.Dispose()
        Assert.Throws(Of ObjectDisposedException)(Sub() gone.Write("y"))
        waiting.Write("kept")
        Dim one As New Recorder(name)
        SynchronizedTraceListener.AddListener(one)
        Assert.Equal({"kept"}, one.Lines.ToArray)
        Dim two As New Recorder(name)
        SynchronizedTraceListener.AddListener(two)
        Assert.Throws(Of ArgumentException)(Sub() SynchronizedTraceListener.AddListener(New Recorder(name)))
        ' A route made after the listener registered claims it at once.
        Dim late As New SynchronizedTraceListener(name)
        late.Write("z")
        Assert.Equal({"z"}, two.Lines.ToArray)
    End Sub

    <Fact>
    Public Sub TraceListenerStreamWritesTextToListener()
        Dim target As New Recorder("stream"), stream As New TraceListenerStream(target)
        ' With no byte order mark the stream gets only the text's bytes, which it must decode as
        ' UTF-8 here, where ü and ß each take two bytes.
        Using writer As New StreamWriter(stream, New UTF8Encoding(False))
            writer.Write("Grüße")
            ' Without this Flush the bytes would stay buffered until dispose and be decoded after
            ' the switch to UTF-16.
            writer.Flush()
            stream.Encoding = Encoding.Unicode
            ' Each stream Write reaches the listener as one Write, with no "|" added.
            stream.Write(Encoding.Unicode.GetBytes("ö"), 0, 2)
        End Using
        Assert.Equal({"Grüße", "ö"}, target.Lines.ToArray)
        Assert.Throws(Of ObjectDisposedException)(Sub() stream.Write({1}, 0, 1))
    End Sub

    <Fact>
    Public Sub CopyStreamWritesToAllOutputsAndReadsInput()
        Dim input As New MemoryStream(Bytes("abc")), a As New MemoryStream, b As New MemoryStream
        Using copy As New CopyStream(input, a, b)
            Dim buffer(2) As Byte
            ' Read takes from the input; Write then sends the same bytes to both outputs.
            Assert.Equal(3, copy.Read(buffer, 0, 3))
            copy.Write(buffer, 0, 3)
            Assert.Equal("abc abc 3 3", Encoding.ASCII.GetString(a.ToArray) & " " & Encoding.ASCII.GetString(b.ToArray) & " " & copy.Length & " " & copy.Position)
            ' Setting Position reaches the input too: the next byte read is its second.
            copy.Position = 1
            Assert.Equal(AscW("b"c), copy.ReadByte())
        End Using
        Assert.False(input.CanRead OrElse a.CanWrite OrElse b.CanWrite)
    End Sub

    <Fact>
    Public Sub CopyStreamRules()
        ' A Nothing output is refused, though a Nothing input is allowed.
        Assert.Throws(Of ArgumentNullException)(Function() New CopyStream(Nothing, New MemoryStream, Nothing))
        Dim outputsOnly As New CopyStream(Nothing, New MemoryStream(Bytes("x")), New MemoryStream(Bytes("xy"), False))
        ' With no input, reads are refused; with a read-only output among the outputs, so is
        ' WriteByte.
        Assert.Throws(Of NotSupportedException)(Sub() outputsOnly.ReadByte())
        Assert.Throws(Of NotSupportedException)(Sub() outputsOnly.WriteByte(1))
        ' Streams of different length or position have no common one.
        Assert.Throws(Of InvalidOperationException)(Function() outputsOnly.Length)
        ' Both positions were 0; seeking to the end moves them to 1 and 2.
        outputsOnly.Seek(0, SeekOrigin.End)
        Assert.Throws(Of InvalidOperationException)(Function() outputsOnly.Position)
        ' A write timeout goes to the outputs that take one.
        Dim mixed As New CopyStream(Nothing, New TimedStream, New MemoryStream)
        ' The plain MemoryStream is passed over without an error.
        mixed.WriteTimeout = 500
        Assert.Equal(500, mixed.WriteTimeout)
    End Sub

    <Fact>
    Public Sub StreamRegexCopiesUpToTokenAndStopsAfterIt()
        Dim input As New MemoryStream(Bytes("HTTP/1.1 200 OK" & vbCrLf & "A: b" & vbCrLf & vbCrLf & "body")), head As New MemoryStream
        ' -1 sets no limit. The token found is returned; the bytes before it go to head, the token
        ' itself does not.
        Assert.Equal(Bytes(vbCrLf & vbCrLf), StreamRegex.Match(input, head, -1, Bytes(vbCrLf & vbCrLf), Bytes("ERROR")))
        Assert.Equal("HTTP/1.1 200 OK" & vbCrLf & "A: b", Encoding.ASCII.GetString(head.ToArray))
        Assert.Equal("body", New StreamReader(input).ReadToEnd)
        ' A byte that breaks a partial match may start the token again.
        Assert.Equal(Bytes("ab"), StreamRegex.Match(New MemoryStream(Bytes("xaab")), -1, Bytes("ab")))
        Dim copied As New MemoryStream
        Assert.Equal(Bytes("ab"), StreamRegex.Match(New MemoryStream(Bytes("xaab!")), copied, -1, Bytes("ab")))
        ' The copy holds "x" and the "a" whose match broke, not the token; "!" stays unread.
        Assert.Equal("xa", Encoding.ASCII.GetString(copied.ToArray))
        ' Bytes held as a partial match are written when the stream or the limit ends.
        For Each limit As Integer In {-1, 3}
            copied.SetLength(0)
            ' With no limit the stream's end gives EndOfStream; with a limit of 3 the limit is
            ' reached and gives Nothing.
            Assert.Equal(If(limit < 0, StreamRegex.EndOfStream, Nothing), StreamRegex.Match(New MemoryStream(Bytes("xya")), copied, limit, Bytes("ab")))
            Assert.Equal("xya", Encoding.ASCII.GetString(copied.ToArray))
        Next
    End Sub

    <Fact>
    Public Sub StreamRegexLimits()
        Dim input As New MemoryStream(Bytes("0123456789"))
        ' A limit of 0 reads nothing, so the position stays 0; a limit of 4 reads just "0123".
        Assert.Null(StreamRegex.Match(input, 0, Bytes("9")))
        Assert.Equal(0, input.Position)
        Assert.Null(StreamRegex.Match(input, 4, Bytes("9")))
        Assert.Equal(4, input.Position)
        ' Assert.Same shows EndOfStream is one shared value.
        Assert.Same(StreamRegex.EndOfStream, StreamRegex.Match(input, -1, Bytes("x")))
        Assert.Throws(Of ArgumentNullException)(Sub() StreamRegex.Match(input, 1, Bytes("a"), Nothing))
    End Sub

    <Fact>
    Public Sub BitReaderReadsBitsMostSignificantFirst()
        Using reader As New BitReader(New MemoryStream({&HB5, &HF, &HAB, &HCD}))
            ' &HB5 is 1011 0101: 3 bits give 101 = 5, and the next 5 give 10101 = &H15.
            Assert.Equal(5, reader.Read(3))
            Assert.Equal(&H15, reader.Read(5))
            ' &HF is 0000 1111: its top bit is 0, and the other 7 bits give 15.
            Assert.False(reader.ReadBoolean())
            Assert.Equal(15, reader.Read(7))
            ' Reads cross byte boundaries: &HAB and the top half of &HCD give &HABC, leaving &HD,
            ' after which all 32 bits are used.
            Assert.Equal(&HABC, reader.Read(12))
            Assert.Equal(&HD, reader.Read(4))
            Assert.Throws(Of EndOfStreamException)(Function() reader.Read(1))
        End Using
    End Sub

    <Fact>
    Public Sub BitReaderRules()
        Dim data As New MemoryStream({&HFF})
        Dim reader As New BitReader(data)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() reader.Read(33))
        ' A read of 25 to 31 bits is never negative.
        Assert.Equal(&H1FFFFFF, New BitReader(New MemoryStream({&HFF, &HFF, &HFF, &HFF})).Read(25))
        ' Disposing the reader closes its stream, and reads throw even though no bits were taken.
        reader.Dispose()
        Assert.False(data.CanRead)
        Assert.Throws(Of ObjectDisposedException)(Function() reader.Read(1))
    End Sub

    <Fact>
    Public Sub CircularBufferKeepsNewestRecords()
        ' Room for three records of two bytes each, going by the Enqueue calls below.
        Dim buffer As New CircularBuffer(3, 2)
        For i As Byte = 1 To 4
            buffer.Enqueue({i, i})
            ' Two of three slots is 66.7%, which is given rounded to 67.
            If i = 2 Then Assert.Equal(67, buffer.GetFillLevel())
        Next
        ' The fourth Enqueue pushed out {1, 1}; Peek does not remove, as the Dequeue loop still
        ' starts at 2.
        Assert.Equal(New Byte() {2, 2}, buffer.Peek())
        For i As Byte = 2 To 4
            Assert.Equal(New Byte() {i, i}, buffer.Dequeue())
        Next
        Assert.Throws(Of InvalidOperationException)(Function() buffer.Peek())
        Assert.Throws(Of ArgumentException)(Sub() buffer.Enqueue({1}))
    End Sub

    <Fact>
    Public Sub PacketMonitorCountsGapsAsLoss()
        Dim monitor As New PacketMonitor
        For Each seq As Integer In {1, 2, 3, 6, 7, 7, 5, 5000}
            monitor.ReportPacket(seq)
        Next
        ' 4 and 5 were lost; the duplicate, the late 5 and the jump add nothing.
        Assert.Equal(2, monitor.TotalLostPackets)
        Assert.Equal(2, monitor.RollingPacketLoss)
        Assert.Equal(0.7, monitor.RollingPacketsPerSecond, 3)
        monitor.Reset()
        Assert.Equal(0, monitor.TotalLostPackets)
        Assert.Equal(0.0, monitor.RollingPacketsPerSecond)
        ' The sequence number wraps after the largest Integer; Integer.MinValue was lost.
        For Each seq As Integer In {Integer.MaxValue - 1, Integer.MaxValue, Integer.MinValue + 1}
            monitor.ReportPacket(seq)
        Next
        Assert.Equal(1, monitor.TotalLostPackets)
    End Sub

    <Fact>
    Public Sub AsyncResultHandsResultToItsOwner()
        Dim owner As New Object, called As IAsyncResult = Nothing
        ' Callback, state, owner and the operation name that Claim checks.
        Dim result As New AsyncResult(Of Integer)(Sub(ar) called = ar, "state", owner, "Op")
        result.Result = 42
        Threading.ThreadPool.QueueUserWorkItem(Sub(state) result.Complete(False))
        Dim cast As Func(Of IAsyncResult, AsyncResult(Of Integer)) = Function(ar) TryCast(ar, AsyncResult(Of Integer))
        ' Another owner or operation is refused without using up the claim.
        Assert.Throws(Of InvalidOperationException)(Function() AsyncResult.Claim(result, New Object, "Op", cast))
        Assert.Throws(Of InvalidOperationException)(Function() AsyncResult.Claim(result, owner, "Other", cast))
        Assert.Equal(42, AsyncResult.Claim(result, owner, "Op", cast).Result)
        ' The callback gets the AsyncResult itself and may run after Claim returns, so it is
        ' polled for.
        Assert.True(UiThread.WaitFor(Function() called Is result))
        Assert.True(result.AsyncWaitHandle.WaitOne(0))
        ' A result is claimed once and completed once.
        Assert.Throws(Of InvalidOperationException)(Function() AsyncResult.Claim(result, owner, "Op", cast))
        Assert.Throws(Of InvalidOperationException)(Sub() result.Complete(True))
        ' The exception of a failed operation comes with the claim.
        Dim failed As New AsyncResult(Nothing, Nothing, Me, "Op") With {.Exception = New IOException("gone")}
        failed.Complete(True)
        ' Claim rethrows as ApplicationException with the IOException inside.
        Assert.Equal("gone", Assert.Throws(Of ApplicationException)(Function() AsyncResult.Claim(failed, Me, "Op", Function(ar) TryCast(ar, AsyncResult))).InnerException.Message)
    End Sub
End Class
