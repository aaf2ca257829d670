' Wraps a TCP socket behind the serial-port-style IMSComm interface, so callers can open, read and
' write a network peer the same way they would a comm port. A connection starts in AsyncConnectTo.
' Its BeginConnect completes in EndAsyncConnect, which stores the socket and calls doConnect, and
' doConnect starts the 500 ms keepalive timer and the receive loop. Received bytes pass through
' EndAsyncReceive into m_bRxBuffer, and Read and Input drain them while OnReceive and OnComm
' notify listeners. TimerCheckConnection watches for dropped links and device-removal notices and
' reconnects through CloseAndReOpen. m_szCommLock guards swaps of m_oComm, and the m_oEndReceive
' delegate doubles as the lock for the receive buffer and its count.
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Threading

<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class TCPClientComm
	Inherits System.ComponentModel.Component
    Implements IMSComm
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As IContainer)
        ' Runs the parameterless constructor first, so the callback delegates and the device
        ' manager exist before the component is registered with the container.
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub
    ''' <summary>
    ''' Adopts a socket that is already connected, such as one from a TcpListener. The port is
    ''' derived from the remote endpoint, and doConnect is deferred to a thread-pool timer so it
    ''' runs outside this constructor.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal oTcpClient As System.Net.Sockets.TcpClient)
        MyClass.New()

        If (oTcpClient IsNot Nothing) Then
            m_oComm = oTcpClient.Client
            Dim oRemoteHost As EndPoint = m_oComm.RemoteEndPoint

            ' RemoteEndPoint of a TCP socket prints as address:port, so prefixing "TCP:" gives
            ' Parse the same form as a user-entered TCP port name.
            Dim oCommPort As NetCommPort = NetCommPort.Parse("TCP:" & oRemoteHost.ToString)
            oRemoteHost = Nothing
            m_oCommPort = oCommPort
            ' The timer fires once, after the field is assigned; TimerDelayDoConnect disposes it
            ' after doConnect.
            m_oDelayDoConnectTimer = New Threading.Timer(m_oDelayDoConnectHandler, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            m_oDelayDoConnectTimer.Change(0, System.Threading.Timeout.Infinite)
        End If

    End Sub

#Region "Standard Comm Property"
    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
    Public Delegate Sub OnErrorHandler(ByVal sender As Object, ByVal source As String, ByVal e As System.Exception)
    Public Delegate Sub OnReceiveHandler(ByVal sender As Object, ByVal iBytesToReceive As Integer, ByVal bBuffer As Byte())
    Public Delegate Sub OnConnectStatusChangedHandler(ByVal sender As Object, ByVal iStatus As ConnectStatusConstants, ByVal szConnectTo As String)
    Public Event OnError As OnErrorHandler
    Public Event OnReceive As OnReceiveHandler
    Public Event OnConnectStatusChanged As OnConnectStatusChangedHandler

    ''' <summary>
    ''' Values passed to OnConnectStatusChanged. fireOnConnectStatusChanged raises the event only
    ''' when the value differs from the last one stored.
    ''' </summary>
    Public Enum ConnectStatusConstants
        Disconnect = 0
        Connecting = 1
        Connected = 2
    End Enum

    Protected Overridable Overloads Sub fireOnError(ByVal source As String, ByVal e As System.Exception)
        RaiseEvent OnError(Me, source, e)
    End Sub

    ''' <summary>
    ''' Shared one-byte target for the Peek in CheckIsConnected. A peek leaves the data queued, so
    ''' the receive loop still gets every byte, and the contents of this array are never read.
    ''' </summary>
    Private Shared m_bCheckConnectionBuffer(0 To 0) As Byte

    ''' <summary>
    ''' Starts at Disconnect, so a Disconnect report before any connection raises no event.
    ''' </summary>
    Private m_iConnectStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnect

    Private m_oComm As Socket = Nothing
    Private m_szCommLock As String = "Comm"
    ''' <summary>
    ''' Default target until CommPort is set or a connect succeeds. EndAsyncConnect replaces it with
    ''' the port of the attempt that connected.
    ''' </summary>
    Private m_oCommPort As NetCommPort = New NetCommPort(IPAddress.Any, ProtocolType.Tcp)

    Private m_oEndConnect As AsyncCallback = Nothing
    Private m_oEndDisconnect As AsyncCallback = Nothing
    Private m_oEndSend As AsyncCallback = Nothing
    Private m_oEndReceive As AsyncCallback = Nothing
    Private m_oKeepAliveTimer As Threading.Timer = Nothing
    Private m_oCheckIsConnectedHandler As TimerCallback = New System.Threading.TimerCallback(AddressOf Me.TimerCheckConnection)
    Private m_oDelayDoConnectTimer As Threading.Timer = Nothing
    Private m_oDelayDoConnectHandler As TimerCallback = New System.Threading.TimerCallback(AddressOf Me.TimerDelayDoConnect)

    ''' <summary>
    ''' Reconnect state. m_bIsPortReOpen is set by SetReOpenPort and cleared by a successful
    ''' reconnect, by Close, or when TimerCheckConnection gives up. m_iReOpenTryTicks marks when the
    ''' retries began.
    ''' </summary>
    Private m_bIsPortReOpen As Boolean
    Private m_iReOpenTryTicks As Integer
    ''' <summary>
    ''' Close-port test. The device handler sets it when the current port is reported removed, and a
    ''' completed send or receive clears it. If it is still set after CLOSE_PORT_TEST_TIME ms, the
    ''' keepalive tick forces a reconnect.
    ''' </summary>
    Private m_iClosePortTicks As Integer
    Private m_bIsClosePortTest As Boolean

    ''' <summary>
    ''' Re-entrancy guard for TimerCheckConnection. The keepalive timer keeps firing every 500 ms
    ''' even while a blocking reconnect from an earlier tick is still running.
    ''' </summary>
    Private m_bIsConnectionChecking As Boolean

    Private Const CLOSE_PORT_TEST_TIME As Integer = 250
    Private Const RE_OPEN_PORT_TRY_TIME As Integer = 1000

    Private TimerCheckConnectionSyncObject As String = "TimerCheckConnection"

    ''' <summary>
    ''' Receive FIFO of 4097 bytes (indices 0 to 4096). Valid data always occupies indices 0 to
    ''' m_iRxBufferCount - 1, because Read shifts the remainder down after each copy.
    ''' </summary>
    Private m_bRxBuffer(0 To 4096) As Byte
    Private m_iRxBufferCount As Integer = 0

    ''' <summary>
    ''' Landing buffer for BeginReceive. Only one receive is outstanding at a time, since
    ''' EndAsyncReceive copies the data out before beginRead re-arms it.
    ''' </summary>
    Private m_bCommReceiveBuffer(0 To 5120) As Byte
    ''' <summary>
    ''' Length of the last Write, reported by OutBufferCount and zeroed when EndAsyncSend completes.
    ''' </summary>
    Private m_iBytesToAsyncSend As Integer = 0
    Private m_iCommEvent As IMSComm.CommEventConstants

    Private m_bIsDTREnable As Boolean = True
    ''' <summary>
    ''' Devices reported through OnDeviceEvent. It is filled and pruned by the device handler and
    ''' read by the enumeration methods.
    ''' </summary>
    Private m_oNetDeviceList As NetDeviceManager.NetDeviceInfoList = New NetDeviceManager.NetDeviceInfoList
    Private WithEvents m_oNetDeviceMgr As NetDeviceManager = Nothing

    Private m_iInputLen As Integer = 0
    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
    Private m_iRThreshold As Integer = 1
    Private m_bIsRTSEnable As Boolean = True
    Private m_szSettings As String = "19200,N,8,1"
    Private m_iSThreshold As Integer = 1

    ''' <summary>
    ''' The callback delegates are created once, so every Begin* call reuses the same instances.
    ''' m_oEndReceive is also the lock for the receive buffer, so it must exist before any Read or
    ''' append. Assigning the shared Searcher to the WithEvents field hooks its OnDeviceEvent.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        m_oEndConnect = AddressOf EndAsyncConnect
        m_oEndDisconnect = AddressOf EndAsyncDisconnect
        m_oEndSend = AddressOf EndAsyncSend
        m_oEndReceive = AddressOf EndAsyncReceive

        m_oNetDeviceMgr = NetDeviceManager.Searcher
    End Sub

    ''' <summary>
    ''' Disposes the keepalive timer before touching the socket, so later ticks cannot start a
    ''' reconnect. Disconnect is raised only when a socket existed.
    ''' </summary>
    Public Sub Close()
        ' Cleared first so that a keepalive tick reading the flag after this point does not reopen
        ' the port being closed.
        m_bIsPortReOpen = False

        Try
            If (m_oKeepAliveTimer IsNot Nothing) Then
                m_oKeepAliveTimer.Dispose()
            End If
            m_oKeepAliveTimer = Nothing
        Catch ex As Exception
            fireOnError("TCPClientComm.Close()", ex)
        End Try

        If (m_oComm IsNot Nothing) Then
            SyncLock m_szCommLock
                Try
                    If (m_oComm IsNot Nothing) Then
                        With m_oComm
                            ' Shutdown is called only on a connected socket, since a socket that
                            ' is not connected throws on Shutdown.
                            If (.Connected) Then
                                .Shutdown(SocketShutdown.Both)
                            End If
                            .Close()
                        End With
                    End If
                Catch ex As Exception
                    fireOnError("TCPClientComm.Close()", ex)
                End Try

                Try
                    m_oComm = Nothing
                    System.Threading.Thread.Sleep(200)
                    System.GC.Collect()
                    fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                Catch ex As Exception
                    fireOnError("TCPClientComm.Close()", ex)
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Picks the socket's address family from the target IP, so an IPv6 target gets an IPv6 socket.
    ''' A Nothing port falls back to IPv4.
    ''' </summary>
    Private Function NewSocket(ByVal oCommPort As NetCommPort) As Socket
        Dim oAddrFamily As Sockets.AddressFamily = AddressFamily.InterNetwork
        If (oCommPort IsNot Nothing) Then
            oAddrFamily = oCommPort.IP.AddressFamily
        End If
        Return New Socket(oAddrFamily, SocketType.Stream, ProtocolType.Tcp)
    End Function

    ''' <summary>
    ''' Synchronous reconnect, used by the keepalive timer and by failing I/O callbacks. It does
    ''' nothing when m_oComm is Nothing, so a port closed through Close is never revived. The old
    ''' socket is detached under the lock before teardown, so other threads see Nothing instead of a
    ''' closing socket. The caller blocks until Connect returns or throws.
    ''' </summary>
    Private Sub CloseAndReOpen()
        If (m_oComm IsNot Nothing) Then
            Dim oComm As Socket
            SyncLock m_szCommLock
                oComm = m_oComm
                m_oComm = Nothing
            End SyncLock

            If (oComm IsNot Nothing) Then
                Try
                    With oComm
                        If (.Connected) Then
                            .Shutdown(SocketShutdown.Both)
                        End If
                        .Close()
                    End With
                Catch ex As Exception
                    fireOnError("TCPClientComm.Close()", ex)
                End Try
            End If

            Try
                System.Threading.Thread.Sleep(200)
                System.GC.Collect()
            Catch ex As Exception
                fireOnError("TCPClientComm.Sleep()", ex)
            End Try

            oComm = NewSocket(m_oCommPort)

            Dim bIsConnected As Boolean

            With m_oCommPort
                Try
                    ' Connects by the port's AddressName rather than the IP endpoint used by
                    ' AsyncConnectTo.
                    oComm.Connect(.AddressName, .Port)
                    bIsConnected = oComm.Connected
                    If (bIsConnected) Then
                        m_bIsPortReOpen = False
                    Else
                        oComm.Close()
                    End If
                Catch ex As Exception
                    bIsConnected = False
                    fireOnError("TCPClientComm.Connect()", ex)
                End Try
            End With

            ' The new socket is stored even when it failed and was closed. The next keepalive tick
            ' then finds a non-null, unconnected socket and can measure how long the retries have
            ' run.
            SyncLock m_szCommLock
                m_oComm = oComm
            End SyncLock

            ' Only the receive loop is restarted here. No status event is raised, and the existing
            ' keepalive timer keeps running.
            If (bIsConnected) Then
                beginRead()
            End If
        End If
    End Sub

    ''' <summary>
    ''' m_iConnectStatus is updated before the event is raised, so a handler that queries the
    ''' component sees the new state. A repeated status raises nothing.
    ''' </summary>
    Protected Overridable Overloads Sub fireOnConnectStatusChanged(ByVal iStatus As ConnectStatusConstants)
        If (m_iConnectStatus <> iStatus) Then
            m_iConnectStatus = iStatus
            Try
                RaiseEvent OnConnectStatusChanged(Me, iStatus, m_oCommPort.ToString)
            Catch ex As Exception
                fireOnError("TCPClientComm.fireOnConnectStatusChanged()", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The timestamp starts the RE_OPEN_PORT_TRY_TIME window after which TimerCheckConnection stops
    ''' retrying and reports the port closed.
    ''' </summary>
    Private Sub SetReOpenPort()
        m_bIsPortReOpen = True
        m_iReOpenTryTicks = Environment.TickCount()
    End Sub
#Region "Synchronous Methods"
#End Region

#Region "Asynchronous Methods"

    ''' <summary>
    ''' Travels as BeginConnect's state object, so EndAsyncConnect acts on the socket and target of
    ''' that specific attempt rather than on whatever m_oComm holds at completion.
    ''' </summary>
    Private Class ConnectToPortInfo
        Public Enum ConnectHostTypeConstants
            IP = 0
            Name = 1
        End Enum

        Public Comm As Socket
        Public ReadOnly CommPort As NetCommPort
        Public ConnectType As ConnectHostTypeConstants

        Public Sub New(ByVal oComm As Socket, ByVal oNetCommPort As NetCommPort)
            Me.Comm = oComm
            Me.CommPort = oNetCommPort
            ConnectType = ConnectHostTypeConstants.IP
        End Sub
    End Class

    ''' <summary>
    ''' Public entry point that always connects through the IP endpoint form of the port.
    ''' </summary>
    Public Sub AsyncConnect(ByVal oNetCommPort As NetCommPort)
        AsyncConnectTo(oNetCommPort, ConnectToPortInfo.ConnectHostTypeConstants.IP)
    End Sub
    ''' <summary>
    ''' Closes any current connection and clears the receive buffer, then starts a non-blocking
    ''' connect and raises Connecting. The new socket is not stored in m_oComm until EndAsyncConnect
    ''' sees it connected. The host name path is used only when it is requested and the port has a
    ''' name. The returned info lets PortOpen poll the attempt's socket, and it is Nothing if the
    ''' failure happened before the info was created.
    ''' </summary>
    Private Function AsyncConnectTo(ByVal oNetCommPort As NetCommPort, ByVal iHostType As ConnectToPortInfo.ConnectHostTypeConstants) As ConnectToPortInfo
        Dim oConnectInfo As ConnectToPortInfo = Nothing

        Try
            Close()
            m_bIsPortReOpen = False

            Dim oComm As Socket = NewSocket(oNetCommPort)

            oConnectInfo = New ConnectToPortInfo(oComm, oNetCommPort)
            m_iRxBufferCount = 0

            With oNetCommPort
                fireOnConnectStatusChanged(ConnectStatusConstants.Connecting)
                Dim szAddress As String = .Name
                If (szAddress IsNot Nothing AndAlso iHostType = ConnectToPortInfo.ConnectHostTypeConstants.Name) Then
                    oConnectInfo.ConnectType = ConnectToPortInfo.ConnectHostTypeConstants.Name

                    oComm.BeginConnect(szAddress, .Port, m_oEndConnect, oConnectInfo)
                Else
                    oConnectInfo.ConnectType = ConnectToPortInfo.ConnectHostTypeConstants.IP

                    oComm.BeginConnect(.IPAndPort, m_oEndConnect, oConnectInfo)
                End If
            End With

        Catch ex As Exception
            fireOnError("TCPClientComm.AsyncOpen:Connect()", ex)
        End Try

        Return oConnectInfo
    End Function

    ''' <summary>
    ''' Target of the one-shot timer set up by the TcpClient constructor. It performs the deferred
    ''' doConnect, then releases the timer.
    ''' </summary>
    Protected Sub TimerDelayDoConnect(ByVal oState As Object)
        doConnect()
        Try
            m_oDelayDoConnectTimer.Dispose()
        Catch ex As Exception
            fireOnError("TCPClientComm.AsyncOpen:Connect()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finishes every successful connect. It replaces any previous keepalive timer, starts reading,
    ''' then reports Connected and calls the fireOnConnected hook, in that order. If the socket is
    ''' missing or not connected, it reports Disconnect instead.
    ''' </summary>
    Private Sub doConnect()
        Try
            If (m_oKeepAliveTimer IsNot Nothing) Then
                m_oKeepAliveTimer.Dispose()
            End If

            Dim oComm As Socket = m_oComm
            If (oComm IsNot Nothing AndAlso oComm.Connected) Then
                ' A due time of 0 makes the first connection check run at once, followed by one
                ' every 500 ms.
                m_oKeepAliveTimer = New Threading.Timer(m_oCheckIsConnectedHandler, Nothing, 0, 500)

                beginRead()

                fireOnConnectStatusChanged(ConnectStatusConstants.Connected)

                fireOnConnected()
            Else
                fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
            End If
        Catch ex As Exception
            fireOnError("TCPClientComm.doConnect()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on an I/O thread when BeginConnect finishes. On success it commits the socket and
    ''' target port under the lock and calls doConnect. On failure it closes the attempt's socket,
    ''' leaves m_oComm as AsyncConnectTo's Close left it, and does not change the status.
    ''' </summary>
    Private Sub EndAsyncConnect(ByVal ar As IAsyncResult)
        Dim oState As Object = ar.AsyncState

        If (oState IsNot Nothing) Then
            Dim oPortInfo As ConnectToPortInfo = TryCast(oState, ConnectToPortInfo)
            If (oPortInfo IsNot Nothing) Then
                Dim oComm As Socket = oPortInfo.Comm
                If (oComm IsNot Nothing) Then
                    Dim bIsConnected As Boolean

                    Try
                        oComm.EndConnect(ar)
                        bIsConnected = oComm.Connected
                    Catch ex As Exception
                        bIsConnected = False
                        fireOnError("TCPClientComm.EndAsyncConnect:EndConnect()", ex)
                    End Try

                    If (bIsConnected OrElse oState Is Nothing) Then
                        SyncLock m_szCommLock
                            m_oComm = oComm
                            m_oCommPort = oPortInfo.CommPort
                        End SyncLock

                        doConnect()
                    Else
                        oComm.Close()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overridable hook called by doConnect right after the Connected status is raised.
    ''' </summary>
    Protected Overridable Overloads Sub fireOnConnected()
    End Sub


    ''' <summary>
    ''' Starts a graceful disconnect with the socket marked for reuse. EndAsyncDisconnect reports
    ''' the status that results.
    ''' </summary>
    Public Sub AsyncDisconnect()
        Try
            Dim oComm As Socket = m_oComm
            If (oComm IsNot Nothing) Then
                oComm.BeginDisconnect(True, m_oEndDisconnect, Nothing)
            End If
        Catch ex As Exception
            fireOnError("TCPClientComm.AsyncDisconnect:BeginDisconnect()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keepalive tick. Two conditions mark the port for reopening: a close-port test older than 250
    ''' ms, or a socket that claims Connected while CheckIsConnected finds it closed. While marked,
    ''' every tick calls CloseAndReOpen. Example: marked at tick 10000 with fast failures, the
    ''' retries at 10500 and 11000 continue, since the gap is not above 1000. At 11500 the gap is
    ''' 1500, so Disconnect and comEvRemoveClosed are raised and retrying stops.
    ''' </summary>
    Protected Sub TimerCheckConnection(ByVal oState As Object)
        ' Overlapping ticks return at once instead of queueing on the lock behind a reconnect that
        ' may block in Connect.
        If (m_bIsConnectionChecking) Then
            Exit Sub
        End If

        m_bIsConnectionChecking = True
        SyncLock TimerCheckConnectionSyncObject
            Dim oComm As Socket
            oComm = m_oComm
            If (oComm IsNot Nothing) Then
                Try
                    If (m_bIsClosePortTest AndAlso Math.Abs(Environment.TickCount - m_iClosePortTicks) > CLOSE_PORT_TEST_TIME) Then
                        m_bIsClosePortTest = False
                        SetReOpenPort()
                    End If
                    ' Socket.Connected only reflects the last operation, so the poll in
                    ' CheckIsConnected is needed to notice a peer that closed while the socket sat
                    ' idle.
                    If (oComm.Connected AndAlso Not CheckIsConnected()) Then
                        SetReOpenPort()
                    End If
                Catch ex As Exception
                    fireOnError("TCPClientComm.TimerCheckConnection()", ex)
                End Try
            End If

            If (m_bIsPortReOpen) Then
                CloseAndReOpen()

                oComm = m_oComm
                If (oComm IsNot Nothing) Then
                    Try
                        If (Not oComm.Connected AndAlso Math.Abs(Environment.TickCount - m_iReOpenTryTicks) > RE_OPEN_PORT_TRY_TIME) Then
                            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)


                            Try
                                RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemoveClosed, m_oCommPort.CommPort)
                            Catch ex As Exception
                                fireOnError("TCPClientComm.OnPort(comEvRemoveClosed)", ex)
                            End Try
                            m_bIsPortReOpen = False
                        End If
                    Catch ex As Exception
                        fireOnError("TCPClientComm.TimerCheckConnection()", ex)
                    End Try
                End If
            End If
        End SyncLock

        m_bIsConnectionChecking = False
    End Sub

    ''' <summary>
    ''' A zero-timeout Poll returns True for readability when data is waiting or the peer has
    ''' closed. A Peek that then returns 0 bytes can only mean an orderly close. Example: peer sent
    ''' FIN, so Poll is True, Peek returns 0 and the result is False. With data pending, Peek
    ''' returns 1 and the result stays True. A SocketException counts as disconnected, while other
    ''' exceptions keep the value read from Connected.
    ''' </summary>
    Private Function CheckIsConnected() As Boolean
        Dim bIsConnected As Boolean = False
        Dim oComm As Socket = m_oComm
        If (oComm IsNot Nothing) Then
            Try
                With oComm
                    bIsConnected = .Connected
                    If (bIsConnected AndAlso .Poll(0, SelectMode.SelectRead)) Then
                        If (.Receive(m_bCheckConnectionBuffer, SocketFlags.Peek) = 0) Then
                            bIsConnected = False
                        End If
                    End If
                End With
            Catch ex As SocketException
                bIsConnected = False
                fireOnError("TCPClientComm.CheckIsConnected()", ex)
            Catch ex As Exception
                fireOnError("TCPClientComm.CheckIsConnected()", ex)
            End Try
        End If

        Return bIsConnected

    End Function

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return CheckIsConnected()
        End Get
    End Property

    ''' <summary>
    ''' Completes AsyncDisconnect and reports Connected or Disconnect from the socket's Connected
    ''' state afterward.
    ''' </summary>
    Private Sub EndAsyncDisconnect(ByVal ar As IAsyncResult)
        Try

            Dim oComm As Socket = m_oComm
            If (oComm IsNot Nothing) Then
                oComm.EndDisconnect(ar)
                If (oComm.Connected) Then
                    fireOnConnectStatusChanged(ConnectStatusConstants.Connected)
                Else
                    fireOnConnectStatusChanged(ConnectStatusConstants.Disconnect)
                End If

            End If


        Catch ex As Exception
            fireOnError("TCPClientComm.EndAsyncConnect:EndDisConnect()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Text form of the current target port. It is the same string sent with
    ''' OnConnectStatusChanged.
    ''' </summary>
    Public ReadOnly Property ConnectTo() As String
        Get
            Return m_oCommPort.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Completes a Write. Any positive byte count proves the link works, so it cancels a pending
    ''' close-port test and calls the fireOnSend hook. A SocketException triggers a synchronous
    ''' reconnect.
    ''' </summary>
    Private Sub EndAsyncSend(ByVal ar As IAsyncResult)
        Dim iBytesToSend As Integer
        Dim oComm As Socket = m_oComm
        If (oComm IsNot Nothing) Then
            Try
                iBytesToSend = oComm.EndSend(ar)
                m_iBytesToAsyncSend = 0
                If (0 < iBytesToSend) Then
                    fireOnSend(iBytesToSend)

                    m_bIsClosePortTest = False
                End If
            Catch ex As SocketException
                fireOnError("TCPClientComm.EndAsyncSend()", ex)
                CloseAndReOpen()
            Catch ex As Exception
                fireOnError("TCPClientComm.EndAsyncSend()", ex)
            End Try
        End If
    End Sub

    Protected Overridable Overloads Sub fireOnSend(ByVal iBytesToSend As Integer)
    End Sub

    ''' <summary>
    ''' Arms one receive into m_bCommReceiveBuffer, and EndAsyncReceive re-arms it after each
    ''' completion. On a SocketException it reconnects, and it reports the error only if the
    ''' PortOpen poll still finds the port closed afterward.
    ''' </summary>
    Private Sub beginRead()
        Try
            Dim oComm As Socket = m_oComm
            If (Not oComm Is Nothing) Then
                oComm.BeginReceive(m_bCommReceiveBuffer, 0, m_bCommReceiveBuffer.Length, SocketFlags.None, m_oEndReceive, Nothing)
            End If
        Catch ex As SocketException
            CloseAndReOpen()
            If (Not PortOpen) Then
                fireOnError("TCPClientComm.beginRead()", ex)
            End If
        Catch ex As Exception
            fireOnError("TCPClientComm.beginRead()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies each chunk into a fresh array of exactly the received length, so handlers keep data
    ''' the next receive cannot overwrite. Bytes are appended to the FIFO before OnReceive is
    ''' raised, so a handler can Read them. A SocketException stops this loop and reconnects, and
    ''' CloseAndReOpen restarts reading on success. Other exceptions let the loop continue.
    ''' </summary>
    Private Sub EndAsyncReceive(ByVal ar As IAsyncResult)
        Dim bIsReadAgain As Boolean = True
        Try
            Dim oComm As Socket = m_oComm
            If (oComm IsNot Nothing) Then
                With oComm
                    If (.Connected) Then

                        Dim iBytesToReceive As Integer = .EndReceive(ar)
                        If (0 < iBytesToReceive) Then
                            Dim bBuffer(0 To iBytesToReceive - 1) As Byte
                            Array.Copy(m_bCommReceiveBuffer, bBuffer, iBytesToReceive)

                            appendReceiveDataToBuffer(iBytesToReceive, bBuffer)

                            fireOnReceive(iBytesToReceive, bBuffer)

                            m_bIsClosePortTest = False

                        Else
                            ' A zero-byte receive means the peer closed; the keepalive tick handles it.
                            bIsReadAgain = False
                        End If
                    End If
                End With
            End If
        Catch ex As SocketException
            fireOnError("TCPClientComm.EndAsyncConnect:EndAsyncReceive()", ex)
            bIsReadAgain = False
            CloseAndReOpen()
        Catch ex As Exception
            fireOnError("TCPClientComm.EndAsyncConnect:EndAsyncReceive()", ex)
        End Try

        If (bIsReadAgain) Then
            beginRead()
        End If

    End Sub
    ''' <summary>
    ''' Queues the send with BeginSend and returns iLength once it is queued, not the count finally
    ''' sent. A zero length sends nothing and returns 0. A Nothing buffer, a negative length or an
    ''' exception returns -1. The caller's array goes straight to BeginSend, so it stays in use
    ''' until EndAsyncSend runs.
    ''' </summary>
    Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
        Dim iBytesSend As Integer = -1

        Try
            If (bBuffer IsNot Nothing AndAlso 0 <= iLength) Then

                If (0 < iLength) Then
                    m_iBytesToAsyncSend = iLength
                    Dim oComm As Socket = m_oComm
                    If (oComm IsNot Nothing) Then
                        oComm.BeginSend(bBuffer, iOffset, iLength, SocketFlags.None, m_oEndSend, Nothing)

                    End If
                End If
                iBytesSend = iLength
            End If
        Catch ex As SocketException
            iBytesSend = -1
            fireOnError("TCPClientComm.AsyncSend()", ex)
            CloseAndReOpen()
        Catch ex As Exception
            iBytesSend = -1
            fireOnError("TCPClientComm.AsyncSend()", ex)
        End Try

        Return iBytesSend
    End Function
    ''' <summary>
    ''' Alias of Write, kept for callers that use the asynchronous name.
    ''' </summary>
    Public Function AsyncSend(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return Write(bBuffer, iOffset, iLength)
    End Function

    ''' <summary>
    ''' Sizes the request under the lock, then allocates an exact array and fills it through the
    ''' public Read.
    ''' </summary>
    Private Function Read(ByVal iLength As Integer) As Byte()
        Dim bBuffer() As Byte = Nothing
        SyncLock m_oEndReceive
            If (0 < m_iRxBufferCount) Then
                ' An iLength of 0 means all buffered bytes, and larger requests are clamped. With
                ' 10 buffered, 0 gives 10 and 4 gives 4. Nothing is returned when the buffer is
                ' empty.
                If (iLength = 0 OrElse m_iRxBufferCount < iLength) Then
                    iLength = m_iRxBufferCount
                End If
            Else
                iLength = 0
            End If
        End SyncLock

        If (0 < iLength) Then
            ReDim bBuffer(0 To iLength - 1)
            Read(bBuffer, 0, iLength)
        End If

        Return bBuffer
    End Function

    ''' <summary>
    ''' Copies from the front of the FIFO, clamped both to the space left in the destination and to
    ''' the buffered count, then shifts the rest down to index 0. Example: 10 bytes buffered, an
    ''' 8-byte destination, offset 2 and length 8 clamps to 6. Six bytes are copied, 4 move to the
    ''' front, and the method returns 6. With nothing buffered it returns 0.
    ''' </summary>
    Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
        Dim iBytesCopy As Integer
        SyncLock m_oEndReceive
            If (0 < m_iRxBufferCount) Then
                If (iOffset + iLength > bBuffer.Length) Then
                    iLength = bBuffer.Length - iOffset
                End If

                If (iLength > m_iRxBufferCount) Then
                    iLength = m_iRxBufferCount
                End If

                Array.Copy(m_bRxBuffer, 0, bBuffer, iOffset, iLength)
                m_iRxBufferCount -= iLength
                Array.Copy(m_bRxBuffer, iLength, m_bRxBuffer, 0, m_iRxBufferCount)

                iBytesCopy = iLength
            End If
        End SyncLock

        Return iBytesCopy

    End Function

    ''' <summary>
    ''' Appends as much of the chunk as fits and raises OnComm with comEventOverrun when space runs
    ''' short. Example: with 4097 bytes of capacity and 4000 buffered, a 200-byte chunk stores 97
    ''' and drops 103. OnComm with comEvReceive follows once the count reaches RThreshold. Events
    ''' are raised outside the lock, and CommEvent is set first so handlers can read it.
    ''' </summary>
    Private Sub appendReceiveDataToBuffer(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
        Dim bIsBufferOverrun As Boolean = False
        Dim iRxCount As Integer
        SyncLock m_oEndReceive
            iRxCount = iBytesToReceive
            If (m_iRxBufferCount + iRxCount >= m_bRxBuffer.Length) Then
                iRxCount = m_bRxBuffer.Length - m_iRxBufferCount
                bIsBufferOverrun = True
            End If

            If (0 < iRxCount) Then
                Array.Copy(bBuffer, 0, m_bRxBuffer, m_iRxBufferCount, iRxCount)
                m_iRxBufferCount += iRxCount
            End If
        End SyncLock

        If (bIsBufferOverrun) Then
            Try
                m_iCommEvent = IMSComm.CommEventConstants.comEventOverrun
                RaiseEvent OnComm(Me)
            Catch ex As Exception
                fireOnError("TCPClientComm.appendReceiveDataToBuffer()", ex)
            End Try
        End If

        If (0 < m_iRThreshold AndAlso m_iRThreshold <= m_iRxBufferCount) Then
            Try
                m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                RaiseEvent OnComm(Me)
            Catch ex As Exception
                fireOnError("TCPClientComm.appendReceiveDataToBuffer()", ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Raises OnReceive and turns a handler exception into OnError, so a failing handler cannot end
    ''' the receive loop.
    ''' </summary>
    Protected Overridable Overloads Sub fireOnReceive(ByVal iBytesToReceive As Integer, ByVal bBuffer As Byte())
        Try
            RaiseEvent OnReceive(Me, iBytesToReceive, bBuffer)
        Catch ex As Exception
            fireOnError("TCPClientComm.fireOnReceive()", ex)
        End Try
    End Sub

#End Region


#End Region

#Region "IMSComm Related"


    ''' <summary>
    ''' Serial-line features have no meaning on a socket, so this property reports a fixed value and
    ''' ignores writes. EOFEnable, HandShaking, NullDiscard and ParityReplace behave the same way.
    ''' </summary>
    Public Property [Break]() As Boolean Implements IMSComm.Break
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property


    ''' <summary>
    ''' A socket has no modem control lines, so this always reports False, like CTSHolding and
    ''' DSRHolding.
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Holds the code set just before the most recent OnComm was raised.
    ''' </summary>
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property


    ''' <summary>
    ''' Parses the new text against the current port, and only a result with the TCP protocol
    ''' replaces it. Other protocols are ignored without error. Nothing reconnects here, so the
    ''' change takes effect on the next PortOpen = True or reconnect.
    ''' </summary>
    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            Return m_oCommPort.ToString()
        End Get
        Set(ByVal Value As String)
            If (Not Value Is Nothing) Then
                Dim oNewCommPort As NetCommPort = NetCommPort.Parse(Value, m_oCommPort)

                If (oNewCommPort.Protocol = ProtocolType.Tcp) Then
                    m_oCommPort = oNewCommPort
                End If

            End If
        End Set
    End Property


    Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' DTREnable, RTSEnable, Settings and SThreshold are only stored and returned. Nothing else in
    ''' the class reads them.
    ''' </summary>
    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return m_bIsDTREnable
        End Get
        Set(ByVal Value As Boolean)
            m_bIsDTREnable = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning through the WithEvents field moves the OnDeviceEvent subscription to the new
    ''' manager.
    ''' </summary>
    Public Property NetDeviceManager() As NetDeviceManager
        Get
            Return m_oNetDeviceMgr
        End Get
        Set(ByVal Value As NetDeviceManager)
            m_oNetDeviceMgr = Value
        End Set

    End Property

    ''' <summary>
    ''' The port name is the device text up to its first carriage return. Only TCP ports are
    ''' handled. Removing the current port starts the close-port test instead of reconnecting at
    ''' once, so any traffic within 250 ms cancels it. Removing any other listed port raises
    ''' comEvRemove, and an arrival is listed and raises comEvPlugin.
    ''' </summary>
    Private Sub m_oNetDeviceMgr_OnDeviceEvent(ByVal sender As Object, ByVal e As NetDeviceManager.DeviceEventArg) Handles m_oNetDeviceMgr.OnDeviceEvent
        Dim oNetDeviceInfo As NetDeviceManager.NetDeviceInfo = e.DeviceInfo
        Dim szCommPort As String = oNetDeviceInfo.ToString
        Dim i As Integer = szCommPort.IndexOf(vbCr)
        If (i > 0) Then
            szCommPort = szCommPort.Substring(0, i)
        End If
        If (IsMyCommPort(szCommPort)) Then
            If (e.IsRemoved) Then
                With m_oNetDeviceList
                    ' Device events come from several receive threads and the expiry timer.
                    Dim bIsListed As Boolean
                    SyncLock m_oNetDeviceList
                        bIsListed = .Contains(oNetDeviceInfo)
                        If (bIsListed) Then .Remove(oNetDeviceInfo)
                    End SyncLock
                    If (bIsListed) Then
                        If (NetCommPort.Compare(oNetDeviceInfo.CommPort, m_oCommPort) = 0) Then
                            m_bIsClosePortTest = True
                            m_iClosePortTicks = Environment.TickCount

                        Else
                            Try
                                RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemove, szCommPort)
                            Catch ex As Exception
                                fireOnError("TCPClientComm.OnPort(comEvRemove)", ex)
                            End Try
                        End If
                    End If
                End With
            Else
                SyncLock m_oNetDeviceList
                    m_oNetDeviceList.Add(oNetDeviceInfo)
                End SyncLock
                Try
                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvPlugin, szCommPort)
                Catch ex As Exception
                    fireOnError("TCPClientComm.OnPort(comEvPlugin)", ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the shared device search if a manager is set. Results arrive later through
    ''' OnDeviceEvent.
    ''' </summary>
    Private Sub StartSearchingDevice()
        If (m_oNetDeviceMgr IsNot Nothing) Then
            m_oNetDeviceMgr.Start()
        End If
    End Sub

    ''' <summary>
    ''' Starts the search and returns the number of devices already known, without waiting for new
    ''' results.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        StartSearchingDevice()
        Return m_oNetDeviceList.Count
    End Function

    ''' <summary>
    ''' Index 0 restarts the search, so an enumeration loop that begins at 0 refreshes the list. A
    ''' negative index returns Nothing.
    ''' </summary>
    Private Function EnumCommPortInfo(ByVal Index As Integer, ByVal bIsAllInfo As Boolean) As String
        Dim sz As String = Nothing

        If (0 <= Index) Then
            If (Index = 0) Then
                StartSearchingDevice()
            End If
            Dim oNetDeviceInfo As NetDeviceManager.NetDeviceInfo = m_oNetDeviceList(Index)
            If (Not oNetDeviceInfo Is Nothing) Then
                sz = oNetDeviceInfo.ToString(bIsAllInfo)
            End If
        End If
        Return sz
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
        Return EnumCommPortInfo(Index, False)
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Return EnumCommPortInfo(Index, True)
    End Function

    ''' <summary>
    ''' A numeric string is used directly as the index. Any other text is matched exactly against
    ''' each device's text, searching from the end. If nothing matches, the For loop ends with i at
    ''' -1 and the result is Nothing. The same happens with an empty list, because the loop starts
    ''' at Count - 1, which is -1.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim i As Integer = -1
        If (Not Integer.TryParse(Index, i)) Then
            For i = m_oNetDeviceList.Count - 1 To 0 Step -1
                Dim oNetDeviceInfo As NetDeviceManager.NetDeviceInfo = m_oNetDeviceList(i)
                If (Not oNetDeviceInfo Is Nothing) Then
                    If (String.Compare(Index, oNetDeviceInfo.ToString) = 0) Then Exit For
                End If
            Next
        End If

        Return EnumCommPortInfo(i, True)

    End Function

    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property


    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return IMSComm.HandshakeConstants.comNone
        End Get
        Set(ByVal Value As IMSComm.HandshakeConstants)
        End Set
    End Property

    ''' <summary>
    ''' Only 0 is accepted, and it discards everything buffered. Other values are ignored.
    ''' </summary>
    Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
        Get
            Return m_iRxBufferCount
        End Get
        Set(ByVal Value As Integer)
            If (0 = Value) Then
                m_iRxBufferCount = 0
            End If
        End Set
    End Property

    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            Return m_bRxBuffer.Length
        End Get
        Set(ByVal Value As Integer)
            ' The size is never below 4096 or the buffered count, and ReDim Preserve keeps
            ' buffered bytes.
            If (Value < 4096) Then
                Value = 4096
            End If
            SyncLock m_oEndReceive
                If (Value < m_iRxBufferCount) Then
                    Value = m_iRxBufferCount
                End If
                ' The array is resized only when the size actually changes.
                If (Not Value = m_bRxBuffer.Length) Then

                    ReDim Preserve m_bRxBuffer(0 To Value - 1)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Drains InputLen bytes, where 0 means all that are buffered. Text mode decodes them with
    ''' Encoding.Default, and binary mode returns the byte array itself. It returns Nothing when the
    ''' buffer is empty.
    ''' </summary>
    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            Dim oInput As Object = Nothing
            Dim bBuffer() As Byte = Read(m_iInputLen)

            If (Not bBuffer Is Nothing) Then
                Select Case m_iInputMode
                    Case IMSComm.InputModeConstants.comInputModeText
                        oInput = System.Text.Encoding.Default.GetString(bBuffer)
                    Case Else
                        oInput = bBuffer
                End Select
            End If
            Return oInput
        End Get
    End Property

    ''' <summary>
    ''' A negative value is stored as 0, which Input treats as all buffered bytes.
    ''' </summary>
    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return m_iInputLen
        End Get
        Set(ByVal Value As Integer)
            If (0 > Value) Then
                Value = 0
            End If
            m_iInputLen = Value
        End Set
    End Property

    ''' <summary>
    ''' Any value other than text mode is stored as binary mode.
    ''' </summary>
    Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_iInputMode
        End Get
        Set(ByVal Value As IMSComm.InputModeConstants)
            If (Not Value = IMSComm.InputModeConstants.comInputModeText) Then
                Value = IMSComm.InputModeConstants.comInputModeBinary
            End If
            m_iInputMode = Value
        End Set
    End Property

    ''' <summary>
    ''' A name belongs to this class only when NetCommPort parses it as the TCP protocol. The device
    ''' handler uses the same check to filter events.
    ''' </summary>
    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Dim b = False
        If (ProtocolType.Tcp = NetCommPort.ParseToProtocolType(szPortName)) Then
            b = True
        End If
        Return b
    End Function

    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Reports the length of the last Write until its send completes. Writes to this property are
    ''' ignored.
    ''' </summary>
    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            Return m_iBytesToAsyncSend
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return -1
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Strings are encoded with Encoding.Default and byte arrays are sent as they are. Other
    ''' non-null values go through BitConverter.GetBytes, with the overload chosen at run time from
    ''' the value's type. For example, an Integer becomes 4 bytes. Nothing sends no data.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements IMSComm.Output
        Set(ByVal Value As Object)
            Try
                Dim bBuffer() As Byte = Nothing
                If (TypeOf Value Is String) Then
                    bBuffer = System.Text.Encoding.Default.GetBytes(CType(Value, String))
                ElseIf (TypeOf Value Is Byte()) Then
                    bBuffer = CType(Value, Byte())
                ElseIf (Not Value Is Nothing) Then
                    bBuffer = CType(System.BitConverter.GetBytes(Value), Byte())
                End If

                If (Not bBuffer Is Nothing) Then
                    Write(bBuffer, 0, bBuffer.Length)
                End If
            Catch ex As Exception
                fireOnError("TCPClientComm.Output", ex)
            End Try

        End Set
    End Property

    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Reading polls the socket through CheckIsConnected. Writing always closes first. True then
    ''' starts a connect through the IP endpoint and polls the attempt's socket, calling DoEvents so
    ''' the message loop keeps running. It returns as soon as that socket is connected. If it times
    ''' out and the port has a host name, a further attempt by name follows.
    ''' </summary>
    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            Return CheckIsConnected()
        End Get
        Set(ByVal Value As Boolean)
            Close()

            If (Value) Then
                Dim oTask As ConnectToPortInfo
                Dim oTimeout As Timeout = New Timeout
                ' The Timeout object governs how long each attempt is polled before its socket is
                ' closed.
                oTimeout.Interval = &HBB8 '3000
                SyncLock m_szCommLock
                    m_oComm = Nothing
                End SyncLock

                oTask = AsyncConnectTo(m_oCommPort, ConnectToPortInfo.ConnectHostTypeConstants.IP)

                If (Not oTask Is Nothing) Then
                    For i As Integer = 1 To 2
                        Dim oComm As Socket = oTask.Comm

                        oTimeout.Reset()
                        While (Not oTimeout.IsTimeout)
                            Try
                                Thread.Sleep(1)
                                System.Windows.Forms.Application.DoEvents()
                                If (oComm.Connected) Then
                                    Exit Property
                                End If
                            Catch ex As Exception
                                Exit While
                            End Try
                        End While
                        oComm.Close()

                        If (oTask.CommPort.Name Is Nothing) Then
                            Exit For
                        End If
                        oTask = AsyncConnectTo(m_oCommPort, ConnectToPortInfo.ConnectHostTypeConstants.Name)
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 or below disables the comEvReceive notification in appendReceiveDataToBuffer.
    ''' </summary>
    Public Property RThreshold() As Integer Implements IMSComm.RThreshold
        Get
            Return m_iRThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iRThreshold = Value
        End Set
    End Property

    Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_bIsRTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_bIsRTSEnable = Value
        End Set
    End Property

    Public Property Settings() As String Implements IMSComm.Settings
        Get
            Return m_szSettings
        End Get
        Set(ByVal Value As String)
            m_szSettings = Value
        End Set
    End Property

    Public Property SThreshold() As Integer Implements IMSComm.SThreshold
        Get
            Return m_iSThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iSThreshold = Value
        End Set
    End Property


#End Region

End Class
