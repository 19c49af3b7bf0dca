' Keeps a live list of hosts that send UDP datagrams to a multicast group on the configured advert
' port, and drops hosts not heard from within a timeout. Restart binds a socket and hands it to a
' background thread. That thread joins the group on the IPv4 interfaces and, for each datagram,
' posts AddDevices through MainThread.BeginInvoke. A one-shot timer likewise posts RemoveDevices,
' which re-arms the timer. The thread and the timer reach the listener only through a
' WeakReference, so they stop once it is collected.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class AdvertListener
  Implements IDisposable

  Public Sub New()
    mDevices = New ObservableCollection(Of AdvertDevice)
    pDevices = New ReadOnlyObservableCollection(Of AdvertDevice)(mDevices)
    ' The timer fires once, after the full timeout; RemoveDevices re-arms it each time it runs, so
    ' it is never periodic by itself.
    timer = New Timer(AddressOf RemoveDevices, New WeakReference(Me), CInt(pTimeout.TotalMilliseconds), Threading.Timeout.Infinite)
  End Sub

  Public ReadOnly Property Devices As ReadOnlyObservableCollection(Of AdvertDevice)
    Get
      Return pDevices
    End Get
  End Property

  Public Property Timeout As TimeSpan
    Get
      Return pTimeout
    End Get
    Set(ByVal value As TimeSpan)
      pTimeout = value
    End Set
  End Property

  Public Sub Dispose() Implements IDisposable.Dispose
    If socket IsNot Nothing Then socket.Close()
    timer.Dispose()
  End Sub

  ''' <summary>
  ''' Matching is by address only, because AdvertDevice.Equals compares addresses; returns False if
  ''' no listed device has that address.
  ''' </summary>
  Public Function Forget(ByVal device As AdvertDevice) As Boolean
    Return mDevices.Remove(device)
  End Function

  Public Sub Restart()
    ' Closing the old socket makes its thread's blocking receive fail, and the quiet handlers in
    ' ReceiveAdverts then end that thread.
    If socket IsNot Nothing Then socket.Close()
    socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
    socket.ExclusiveAddressUse = False
    socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
    Try
      socket.Bind(New IPEndPoint(localIP, My.Settings.AdvertPort))
    Catch ex As SocketException
      ' If the bind fails, the event is raised on the caller's thread and no receive thread is
      ' started.
      OnExceptionThrown(New ExceptionEventArgs(ex))
      Exit Sub
    End Try
    Dim listenThread As Thread = New Thread(AddressOf ReceiveAdverts)
    listenThread.IsBackground = True
    ' The socket travels with the thread instead of being read from the field, so a later Restart
    ' can replace the field without the old thread picking up the new socket.
    listenThread.Start(Tuple.Create(New WeakReference(Me), socket))
  End Sub

  Public Sub Restart(ByVal localIP As IPAddress)
    If localIP Is Nothing Then Throw New ArgumentNullException("localIP")
    Me.localIP = localIP
    Restart()
  End Sub

  Public Event ExceptionThrown As EventHandler(Of ExceptionEventArgs)

  Protected Overridable Sub OnExceptionThrown(ByVal e As ExceptionEventArgs)
    RaiseEvent ExceptionThrown(Me, e)
  End Sub

#Region "Private"
  Private ReadOnly mDevices As ObservableCollection(Of AdvertDevice)
  Private ReadOnly pDevices As ReadOnlyObservableCollection(Of AdvertDevice)
  Private localIP As IPAddress = IPAddress.Any
  Private socket As Socket
  Private ReadOnly timer As Timer
  Private pTimeout As New TimeSpan(0, 0, 160)

  Private Sub AddDevices(ByVal address As IPAddress)
    For Each device In mDevices
      If device.Address.Equals(address) Then
        ' A known address only has its timestamp refreshed, and the collection raises no change
        ' notification for this.
        device.LastSeen = DateTime.Now
        Exit Sub
      End If
    Next
    mDevices.Add(New AdvertDevice(address, DateTime.Now))
  End Sub

  Private Shared Sub ReceiveAdverts(ByVal state As Object)
    'Extract objects fom state
    Dim stateTuple = DirectCast(state, Tuple(Of WeakReference, Socket))
    Dim weakRef = stateTuple.Item1
    Dim acceptSocket As Socket = stateTuple.Item2
    Try
      Try
        Static advertGroup As New IPAddress(New Byte() {239, 192, 255, 3})
        Dim localIP As IPAddress = DirectCast(acceptSocket.LocalEndPoint, IPEndPoint).Address
        Dim joinedInterfaces As Integer = 0
        Dim anyInterfaceException As New SystemException("Failed to join any multicast groups")
        ' With an Any bind, each host address is tried so that membership is taken per interface;
        ' otherwise only the bound address is used.
        For Each iface In If(localIP.Equals(IPAddress.Any), Dns.GetHostAddresses(""), {localIP})
          'For simplicity we only support IPv4. This saves wrestling with dual-stack issues, which would cost a lot more to handle (and are generally discouraged here).
          If iface.AddressFamily <> AddressFamily.InterNetwork Then Continue For
          Try
            'You would hope we wouldn't fail to join multicast on the default receive interface, but I've seen cases of permissions errors with some VPNs. Switching to specific interfaces rather than Any seems to mitigate this.
            acceptSocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(advertGroup, iface))
            joinedInterfaces += 1
            Trace.TraceInformation("Advertisement listener joined multicast on " & iface.ToString)
          Catch ex As SocketException
            anyInterfaceException = ex
            Trace.TraceWarning("Advertisement listener failed to join multicast on " & iface.ToString & Environment.NewLine & ex.Message)
          End Try
        Next iface
        ' The last join failure, or the generic error when no IPv4 address was found, reaches the
        ' handler below and is reported through ExceptionThrown.
        If joinedInterfaces = 0 Then Throw anyInterfaceException
        Dim endPoint As EndPoint = New IPEndPoint(0, 0)
        Dim buffer As Byte() = New Byte(1471) {}
        Dim tooBigTraced = False
        While True
          Try
            ' endPoint receives the sender's address; the buffer contents are never examined, so
            ' any datagram counts as an advert.
            acceptSocket.ReceiveFrom(buffer, 0, buffer.Length, SocketFlags.None, endPoint)
          Catch ex As SocketException When ex.ErrorCode = SocketError.MessageSize
            If Not tooBigTraced Then Trace.TraceWarning("Received a packet that's too big (>1472 bytes) from " & DirectCast(endPoint, IPEndPoint).Address.ToString)
            ' An oversized datagram is logged only once per thread, but its sender is still
            ' recorded below.
            tooBigTraced = True
          End Try
          ' The strong reference is taken per packet and then dropped, so the loop never keeps the
          ' listener alive; once it is collected, the thread exits and Finally closes the socket.
          Dim manager As AdvertListener = DirectCast(weakRef.Target, AdvertListener)
          If manager Is Nothing Then Exit Sub
          MainThread.BeginInvoke(New Action(Of IPAddress)(AddressOf manager.AddDevices), DirectCast(endPoint, IPEndPoint).Address)
          manager = Nothing
        End While
      Catch ex As ObjectDisposedException
      Catch ex As SystemException When TypeOf ex Is SocketException OrElse ex.GetType() Is GetType(SystemException)
        ' A socket failure, or the generic one thrown above when no IPv4 address was there to join.
        If TypeOf ex Is SocketException AndAlso DirectCast(ex, SocketException).ErrorCode = SocketError.Interrupted Then Exit Sub 'The Socket was closed please don't explode my debugger every time I press restart.
        Dim manager As AdvertListener = DirectCast(weakRef.Target, AdvertListener)
        If manager Is Nothing Then Exit Sub
        MainThread.BeginInvoke(New Action(Of ExceptionEventArgs)(AddressOf manager.OnExceptionThrown), New ExceptionEventArgs(ex))
        manager = Nothing
      End Try
    Finally
      acceptSocket.Close()
    End Try
  End Sub

  Private Shared Sub RemoveDevices(ByVal state As Object)
    Dim listener As AdvertListener = DirectCast(DirectCast(state, WeakReference).Target, AdvertListener)
    If listener Is Nothing Then Exit Sub
    MainThread.BeginInvoke(New Action(AddressOf listener.RemoveDevices))
    listener = Nothing
  End Sub

  Private Sub RemoveDevices()
    ' Holds the age of the oldest device that is kept, since that device expires next.
    Dim nextExpiry As New TimeSpan(0)
    Dim i = 0
    While i < mDevices.Count
      Dim devExpiry As TimeSpan = DateTime.Now - mDevices(i).LastSeen
      If devExpiry > pTimeout Then
        mDevices.RemoveAt(i)
      Else
        If nextExpiry < devExpiry Then
          nextExpiry = devExpiry
        End If
        i += 1
      End If
    End While
    ' Re-arms the timer for when the oldest device passes the timeout: with a 160 s timeout and
    ' the oldest device seen 100 s ago, it fires in 60 s; with no devices left, it waits the full
    ' timeout.
    timer.Change(CInt((pTimeout - nextExpiry).TotalMilliseconds), Threading.Timeout.Infinite)
  End Sub
#End Region
End Class

Public Class AdvertDevice
  Friend Sub New(ByVal address As IPAddress, ByVal lastSeen As DateTime)
    pAddress = address
    pLastSeen = lastSeen
  End Sub

  Public ReadOnly Property Address As IPAddress
    Get
      Return pAddress
    End Get
  End Property
  Public Property LastSeen As DateTime
    Get
      Return pLastSeen
    End Get
    Friend Set(ByVal value As DateTime)
      pLastSeen = value
    End Set
  End Property

  ''' <summary>
  ''' Equality and hashing use only the address, so a difference in LastSeen doesn't affect Remove
  ''' or lookups.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    Dim other As AdvertDevice = TryCast(obj, AdvertDevice)
    If other Is Nothing Then Return False
    Return pAddress.Equals(other.pAddress)
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return pAddress.GetHashCode()
  End Function

#Region "Private"
  Private pAddress As IPAddress
  Private pLastSeen As DateTime
#End Region
End Class
