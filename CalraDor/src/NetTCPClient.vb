' Wraps a TcpClient as a component that connects asynchronously to an IP endpoint, keeps a receive
' loop running and buffers incoming bytes so callers can pull them with Read. AsyncConnect closes
' any previous link, creates a new TcpClient and starts BeginConnect; EndAsyncConnect hands the
' connected client to Attach, which starts a 200 ms keep-alive timer and posts the first
' BeginReceive. Each completed receive is appended to the shared receive buffer, raised as events
' and followed by the next receive. m_oComm is shared by caller threads, socket callbacks and the
' timer; it is swapped under COMM_LOCK and copied into a local everywhere else. Status changes are
' raised only when the status differs, and most failures are reported through OnError instead of
' being thrown.
Imports System.Net.Sockets
Imports System.Threading

' TCepClient Class Note:
' This TCPClient creates from Net TCPCslient Component
' But it modify more function like Async Connect by TCPIP string
<System.Diagnostics.DebuggerNonUserCode()> _
Friend Class NetTCPClient
    Inherits System.ComponentModel.Component

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Close runs before the container is disposed, so the socket and keep-alive timer are
        ' released and Disconnected is reported while the component is still usable.
        Try
            If disposing Then
                Close()
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Raised with a text tag naming the failing method and the caught exception; handlers of this
    ''' event cannot throw back into the socket code because fireOnError swallows their exceptions.
    ''' </summary>
    Public Event OnError(sender As Object, source As String, e As Exception)
    ''' <summary>
    ''' Output carries the exact bytes handed to BeginSend; Input carries the received bytes trimmed
    ''' to the received length.
    ''' </summary>
    Public Event OnMonitor(sender As Object, iMonitorDataType As MonitorConstants, bDatas As Byte())
    ''' <summary>
    ''' The count is the number of bytes actually stored in the receive buffer, which can be smaller
    ''' than the array length when the buffer is nearly full.
    ''' </summary>
    Public Event OnDataReceive(sender As Object, iBytesToReceive As Integer, bDatas As Byte())
    Public Event OnConnectStatusChanged(sender As Object, iStatus As ConnectStatusConstants, szConnectTo As String)
    Public Enum MonitorConstants As Integer
        Output = 0
        Input
    End Enum

    Public Enum ConnectStatusConstants As Integer
        Disconnected = 0
        Connecting
        Connected
    End Enum

    ''' <summary>
    ''' Last status reported; fireOnConnectStatusChanged compares against it so repeated reports of
    ''' the same status raise nothing.
    ''' </summary>
    Private m_iConnectStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnected
    Private m_oComm As TcpClient = Nothing
    ''' <summary>
    ''' Lock object for swapping m_oComm; other members read m_oComm once into a local and work on
    ''' that copy.
    ''' </summary>
    Private ReadOnly COMM_LOCK As String = "Comm"
    Private m_oConnectTo As System.Net.IPEndPoint = Nothing
    ''' <summary>
    ''' Created once in the constructor and reused for every asynchronous call, so no new delegate
    ''' is allocated per send or receive.
    ''' </summary>
    Private m_oEndSend As AsyncCallback = Nothing
    Private m_oEndReceive As AsyncCallback = Nothing
    Private m_oEndConnect As AsyncCallback = Nothing
    Private m_oEndDisconnected As AsyncCallback = Nothing
    ''' <summary>
    ''' Runs CheckIsConnected every 200 ms while attached; CloseKeepAliveTimer disposes it on close
    ''' and before each re-attach.
    ''' </summary>
    Private m_oKeepAliveTimer As System.Threading.Timer = Nothing
    Private m_oCheckIsConnectedDelegate As New TimerCallback(AddressOf Me.CheckIsConnected)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
        ' These delegates route socket completions back to the matching End* method on this
        ' instance.
        m_oEndSend = New AsyncCallback(AddressOf EndAsyncSend)
        m_oEndReceive = New AsyncCallback(AddressOf EndAsyncReceive)
        m_oEndConnect = New AsyncCallback(AddressOf EndAsyncConnect)
        m_oEndDisconnected = New AsyncCallback(AddressOf EndAsyncDisconnected)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(container As System.ComponentModel.IContainer)
        Me.New()
        ' Adding to the container lets the container dispose this client, which in turn calls
        ' Close.
        If container IsNot Nothing Then container.Add(Me)
    End Sub
    ''' <summary>
    ''' Exceptions thrown by OnError handlers are discarded, so reporting an error never raises a
    ''' second error inside a catch block.
    ''' </summary>
    Protected Overridable Sub fireOnError(source As String, e As Exception)
        Try
            RaiseEvent OnError(Me, source, e)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The field is cleared before Dispose, so a timer tick or a second call that runs meanwhile
    ''' sees Nothing and does not dispose the same timer twice.
    ''' </summary>
    Private Sub CloseKeepAliveTimer()
        Dim oTimer As System.Threading.Timer = m_oKeepAliveTimer
        m_oKeepAliveTimer = Nothing
        Try
            If oTimer IsNot Nothing Then oTimer.Dispose()
        Catch ex As Exception
            fireOnError("CloseKeepAliveTimer()", ex)
        End Try
    End Sub
    Public Sub Close()
        Dim tcpclient As TcpClient
        ' Taking and clearing m_oComm under the lock means only one of several concurrent Close
        ' calls gets the client and shuts it down.
        SyncLock COMM_LOCK
            tcpclient = m_oComm
            m_oComm = Nothing
        End SyncLock
        CloseKeepAliveTimer()

        ' When no client was held, nothing is closed and no Disconnected event is raised, so
        ' calling Close repeatedly is harmless.
        If tcpclient IsNot Nothing Then
            Try
                If tcpclient.Client IsNot Nothing Then
                    With tcpclient.Client
                        .Shutdown(SocketShutdown.Both)
                        .Close()
                    End With
                End If
            Catch ex As Exception
                fireOnError("MyTCPClient.Close()", ex)
            End Try
            Try
                tcpclient.Close()
            Catch ex As Exception
                fireOnError("MyTCPClient.Close()", ex)
            End Try

            ' Raised only once the socket is closed, so handlers see a client that no longer holds
            ' a connection.
            fireOnConnectStatusChanged(ConnectStatusConstants.Disconnected)

            ' Blocks the calling thread for about 200 ms before returning.
            Try
                Thread.Sleep(200)
                GC.Collect()
            Catch ex As Exception
                fireOnError("MyTCPClient.Close()", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the new status before raising, so a handler that triggers another status change
    ''' compares against the fresh value.
    ''' </summary>
    Protected Overridable Sub fireOnConnectStatusChanged(iStatus As ConnectStatusConstants)
        If m_iConnectStatus <> iStatus Then
            m_iConnectStatus = iStatus
            Try
                RaiseEvent OnConnectStatusChanged(Me, iStatus, ConnectTo)
            Catch ex As Exception
                fireOnError("MyTCPClient.fireOnConnectStatusChanged()", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reconnects to the endpoint saved in m_oConnectTo and returns True once BeginConnect has been
    ''' posted, not when the connection is up; the result arrives later as a Connected or
    ''' Disconnected status.
    ''' </summary>
    Public Function AsyncConnect() As Boolean
        ' Close clears m_oComm first, so the block below always creates a fresh TcpClient.
        Close()
        Dim bReturn As Boolean = False
        Dim oConnectTo As System.Net.IPEndPoint = m_oConnectTo
        If oConnectTo IsNot Nothing Then
            Dim oTcpClient As TcpClient = Nothing
            ' Only IPv4 and IPv6 endpoints get a client; any other address family leaves
            ' oTcpClient Nothing and the method returns False.
            Select Case oConnectTo.AddressFamily
                Case System.Net.Sockets.AddressFamily.InterNetwork, _
                     System.Net.Sockets.AddressFamily.InterNetworkV6
                    oTcpClient = m_oComm
                    If oTcpClient Is Nothing Then
                        oTcpClient = New TcpClient
                        SyncLock COMM_LOCK
                            m_oComm = oTcpClient
                        End SyncLock
                    End If
            End Select
            If oTcpClient IsNot Nothing Then
                ' Bytes left over from an earlier connection are discarded before the new one
                ' starts.
                m_iRxBufferCount = 0
                fireOnConnectStatusChanged(ConnectStatusConstants.Connecting)
                Try
                    oTcpClient.BeginConnect(oConnectTo.Address, _
                                            oConnectTo.Port, _
                                            m_oEndConnect, _
                                            Nothing)
                    bReturn = True
                Catch ex As Exception
                    fireOnError("MyTCPClient.AsyncConnect()", ex)
                End Try
            End If
        End If
        Return bReturn
    End Function
    ''' <summary>
    ''' Saves the endpoint so later parameterless AsyncConnect calls reconnect to the same place;
    ''' passing Nothing makes the call return False.
    ''' </summary>
    Public Function AsyncConnect(oIPEndPoint As System.Net.IPEndPoint) As Boolean
        m_oConnectTo = oIPEndPoint
        Return AsyncConnect()
    End Function
    ''' <summary>
    ''' Building the endpoint throws for a port outside the valid range; that is reported through
    ''' OnError and the method returns False.
    ''' </summary>
    Public Function AsyncConnect(oIPAddress As System.Net.IPAddress, _
                                 iPort As Integer _
                                 ) As Boolean
        Dim bReturn As Boolean = False
        If oIPAddress IsNot Nothing Then
            Try
                Dim oIPEndPoint As New System.Net.IPEndPoint(oIPAddress, _
                                                             iPort _
                                                             )
                bReturn = AsyncConnect(oIPEndPoint)
            Catch ex As Exception
                fireOnError("MyTCPClient.AsyncConnect()", ex)
            End Try
        End If
        Return bReturn
    End Function
    Public Function AsyncConnect(szAddress As String) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim iPort As Integer = NetCommPort.DEFAULT_PORT
            ' For a bracketed IPv6 form such as "[::1]:5000" the "]:" match at index 4 is moved to
            ' the colon at 5, so the port text is "5000".
            Dim iPortSeparator As Integer = szAddress.IndexOf("]:")
            If iPortSeparator > 0 Then
                iPortSeparator += 1
            Else
                iPortSeparator = szAddress.IndexOf(":"c)
            End If
            If iPortSeparator > 0 Then
                ' If the text after the separator is not an integer, the address is left whole,
                ' which is why an unbracketed IPv6 address such as "fe80::1" is not split.
                If Integer.TryParse(szAddress.Substring(iPortSeparator + 1), iPort) Then
                    szAddress = szAddress.Substring(0, iPortSeparator)
                Else
                    iPort = NetCommPort.DEFAULT_PORT
                End If
            End If
            Dim oIPAdd As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(szAddress, _
                                             oIPAdd) Then
                Dim oIPEndPoint As New System.Net.IPEndPoint(oIPAdd, _
                                                             iPort _
                                                             )
                bReturn = AsyncConnect(oIPEndPoint)
            End If
        Catch ex As Exception
            fireOnError("MyTCPClient.AsyncConnect()", ex)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Takes over a TcpClient: records its remote endpoint, starts the keep-alive timer, posts the
    ''' first receive and reports the current status. EndAsyncConnect calls this after each successful
    ''' connect attempt.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Overridable Sub Attach(oTcpClient As TcpClient)
        If oTcpClient IsNot Nothing AndAlso oTcpClient.Client IsNot Nothing Then
            SyncLock COMM_LOCK
                m_oComm = oTcpClient
                m_oConnectTo = TryCast(oTcpClient.Client.RemoteEndPoint, System.Net.IPEndPoint)
            End SyncLock
            If oTcpClient IsNot Nothing Then
                Try
                    ' Due time 0 makes the first liveness check run immediately, then every 200 ms
                    ' on a thread-pool thread.
                    m_oKeepAliveTimer = New System.Threading.Timer(m_oCheckIsConnectedDelegate, Nothing, 0, 200)

                    beginRead()

                    Dim osConnectStatus As ConnectStatusConstants = ConnectStatusConstants.Disconnected
                    ' Attach can be given a client whose socket is not connected; then
                    ' Disconnected is reported instead of Connected.
                    If oTcpClient.Connected Then osConnectStatus = ConnectStatusConstants.Connected
                    fireOnConnectStatusChanged(osConnectStatus)

                Catch ex As Exception
                    fireOnError("MyTCPClient.Attach()", ex)
                End Try
            End If
        End If
    End Sub


    Private Sub EndAsyncConnect(ar As IAsyncResult)
        Dim tcpCLient As TcpClient = m_oComm
        If tcpCLient IsNot Nothing Then
            Try
                ' A failed connect is reported and closed, which reports Disconnected and keeps
                ' the saved endpoint for a later reconnect.
                tcpCLient.EndConnect(ar)
            Catch ex As Exception
                fireOnError("MyTCPClient.EndAsyncConnect()", ex)
                Close()
                Return
            End Try
            ' Attach creates a new timer without disposing the old one, so any existing timer is
            ' stopped here first to avoid two timers running.
            CloseKeepAliveTimer()
            Attach(tcpCLient)
        End If
    End Sub

    ''' <summary>
    ''' Starts a graceful disconnect with the socket kept for reuse; m_oComm stays set, and the
    ''' resulting status is reported by EndAsyncDisconnected.
    ''' </summary>
    Public Sub AsyncDisconnect()
        Try
            Dim tcpClient As TcpClient = m_oComm
            If tcpClient IsNot Nothing Then
                Dim tcpSocket As Socket = tcpClient.Client
                If tcpSocket IsNot Nothing Then
                    tcpSocket.BeginDisconnect(True, _
                                              m_oEndDisconnected, _
                                              Nothing)
                End If
            End If
        Catch ex As Exception
            fireOnError("MyTCPClient.AsyncDisconnect:BeginDisconnect()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the client reports Connected and the socket does not look closed by
    ''' the peer.
    ''' </summary>
    Protected Function CheckCommIsConnected(oComm As TcpClient) As Boolean
        Dim oSocket As Socket = Nothing
        Dim bReturn As Boolean = False
        If (oComm IsNot Nothing) AndAlso oComm.Connected Then
            oSocket = oComm.Client
            bReturn = True
        End If
        If (oSocket IsNot Nothing) Then
            ' One-byte buffer for a peek; SocketFlags.Peek leaves the byte queued, so the pending
            ' BeginReceive still gets it.
            Dim bTemp As Byte() = New Byte(0) {}
            Try
                With oSocket
                    ' Poll with SelectRead is true when data is waiting or the peer has closed; a
                    ' peek that then returns 0 bytes means the peer closed gracefully, while a
                    ' peek of 1 byte means real data is waiting.
                    If .Poll(0, SelectMode.SelectRead) AndAlso (.Receive(bTemp, SocketFlags.Peek) = 0) Then bReturn = False
                End With
            Catch ex As Exception
                bReturn = False
                fireOnError("MyTCPClient.CheckIsConnected()", ex)
            End Try
        End If
        Return bReturn
    End Function
    ''' <summary>
    ''' Keep-alive timer callback; on a dead link it calls Close, which also disposes this timer and
    ''' raises Disconnected.
    ''' </summary>
    Protected Sub CheckIsConnected(oState As Object)
        Dim tcpClient As TcpClient = m_oComm
        If (tcpClient IsNot Nothing) AndAlso tcpClient.Connected Then
            'if comm is disconnected then close the connection
            If Not CheckCommIsConnected(tcpClient) Then
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the same peek check as the keep-alive timer; a SocketException closes the client, while
    ''' other exceptions only report and return False.
    ''' </summary>
    ReadOnly Property IsConnected() As Boolean
    Get
        Dim oComm As TcpClient = m_oComm
        Dim bReturn As Boolean = False
        Try
            If (oComm IsNot Nothing) AndAlso (oComm.Connected) Then
                bReturn = CheckCommIsConnected(oComm)
            End If

        Catch ex As SocketException
            fireOnError("MyTCPClient.IsConnected", ex)
            Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.IsConnected", ex)
        End Try
        Return bReturn
    End Get
    End Property

    ''' <summary>
    ''' Completion of AsyncDisconnect; the status defaults to Disconnected and becomes Connected
    ''' only if the socket still reports a connection after EndDisconnect.
    ''' </summary>
    Private Sub EndAsyncDisconnected(ar As IAsyncResult)
        Dim iStatus As ConnectStatusConstants
        Try
            Dim tcpClient As TcpClient = m_oComm
            iStatus = ConnectStatusConstants.Disconnected
            If tcpClient IsNot Nothing Then
                Dim tcpSocket As Socket = tcpClient.Client
                If tcpSocket IsNot Nothing Then
                    tcpSocket.EndDisconnect(ar)
                    If tcpClient.Connected Then iStatus = ConnectStatusConstants.Connected
                End If
            End If
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncConnect:EndDisConnect()", ex)
        End Try
        Try
            fireOnConnectStatusChanged(iStatus)
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncConnect:EndDisConnect()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no endpoint has been set, otherwise the endpoint's text form used in
    ''' status events.
    ''' </summary>
    ReadOnly Property ConnectTo() As String
        Get
            Dim szConnectTo As String = Nothing
            Dim oConnectTo As System.Net.IPEndPoint = m_oConnectTo
            If oConnectTo IsNot Nothing Then szConnectTo = oConnectTo.ToString()
            Return szConnectTo
        End Get
    End Property

    ''' <summary>
    ''' The copied send buffer travels as AsyncState, so the length and bytes passed to fireOnSend
    ''' match what BeginSend was given.
    ''' </summary>
    Private Sub EndAsyncSend(ar As IAsyncResult)
        Try
            Dim tcpClient As TcpClient = m_oComm
            If tcpClient IsNot Nothing Then
                Dim tcpSocket As Socket = tcpClient.Client
                If tcpSocket IsNot Nothing Then
                    Dim iLength As Integer = tcpSocket.EndSend(ar)
                    If (iLength > 0) Then
                        Dim oBytes As Byte() = TryCast(ar.AsyncState, Byte())
                        If oBytes IsNot Nothing Then fireOnSend(iLength, oBytes)
                    End If
                End If
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.EndAsyncSend()", ex)
            Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncSend()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Empty hook for derived classes, called after each completed send with the byte count sent.
    ''' </summary>
    Protected Overridable Sub fireOnSend(iBytesToSend As Integer, bBuffer As Byte())
    End Sub
    ''' <summary>
    ''' Each receive gets its own new 2048-byte array passed as state, so overlapping completions
    ''' never share a buffer.
    ''' </summary>
    Private Sub beginRead()
        Try
            Dim tcpClient As TcpClient = m_oComm
            If tcpClient IsNot Nothing Then
                Dim tcpSocket As Socket = tcpClient.Client
                If tcpSocket IsNot Nothing AndAlso tcpSocket.Connected Then
                    Dim bBuffer As Byte() = New Byte(2047) {}
                    tcpSocket.BeginReceive(bBuffer, _
                                           0, _
                                           bBuffer.Length, _
                                           SocketFlags.None, _
                                           m_oEndReceive, _
                                           bBuffer)
                End If
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.beginRead()", ex)
            Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.beginRead()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a socket completion thread; reads the length, hands the bytes to fireOnReceive and
    ''' OnMonitor, then posts the next receive.
    ''' </summary>
    Private Sub EndAsyncReceive(ar As IAsyncResult)
        Dim bData As Byte() = Nothing
        Dim iLength As Integer = 0
        Dim tcpClient As TcpClient = m_oComm
        Try
            If (tcpClient IsNot Nothing) AndAlso (tcpClient.Connected) Then
                Dim tcpSocket As Socket = tcpClient.Client
                If tcpSocket IsNot Nothing Then
                    iLength = tcpSocket.EndReceive(ar)
                End If
            End If
            If iLength > 0 Then
                bData = TryCast(ar.AsyncState, Byte())
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
            Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
        End Try
        ' The next receive is posted after the handlers run, so stored bytes keep their arrival
        ' order. After Close, m_oComm is Nothing and beginRead posts nothing, which ends the
        ' receive loop.
        If bData IsNot Nothing Then
            ' Trims the array to the received length, for example a 2048-byte array holding 10
            ' bytes becomes 10 bytes long before the handlers see it.
            If iLength <> bData.Length Then ReDim Preserve bData(iLength - 1)
            Try
                fireOnReceive(iLength, bData)
            Catch ex As Exception
                fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
            End Try
            Try
                RaiseEvent OnMonitor(Me, MonitorConstants.Input, bData)
            Catch ex As Exception
                fireOnError("MyTCPClient.EndAsyncConnect:EndReceive()", ex)
            End Try
        End If
        ' A zero-byte receive means the peer closed; the keep-alive tick handles it.
        If iLength > 0 Then beginRead()
    End Sub


    ''' <summary>
    ''' Sends a slice of bBuffer; a length running past the end is clipped, for example a 10-byte
    ''' buffer with offset 4 and length 10 sends bytes 4 to 9. Returns True once the send is posted.
    ''' </summary>
    Public Function AsyncSend(bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim tcpClient As TcpClient = m_oComm
            If (tcpClient IsNot Nothing) AndAlso (bBuffer IsNot Nothing) Then
                Dim tcpSocket As Socket = tcpClient.Client
                If (tcpSocket IsNot Nothing) AndAlso (tcpSocket.Connected) Then
                    Dim bTemp As Byte() = bBuffer
                    ' A full-buffer send uses the caller's array directly; any other slice is
                    ' copied so BeginSend and OnMonitor see only the requested bytes.
                    If (iOffset <> 0) OrElse ((iLength <> bBuffer.Length)) Then
                        If (iOffset + iLength > bBuffer.Length) Then
                            iLength = bBuffer.Length - iOffset
                        End If
                        ReDim bTemp(iLength - 1)
                        Array.Copy(bBuffer, iOffset, bTemp, 0, iLength)
                    End If
                    tcpSocket.BeginSend(bTemp, _
                                        0, _
                                        iLength, _
                                        SocketFlags.None, _
                                        m_oEndSend, _
                                        bTemp)

                    bReturn = True
                    ' Raised right after posting, before the send completes, with the same array
                    ' that EndAsyncSend receives.
                    RaiseEvent OnMonitor(Me, MonitorConstants.Output, bTemp)
                End If
            End If
        Catch ex As SocketException
            fireOnError("MyTCPClient.AsyncSend()", ex)
            Close()
        Catch ex As Exception
            fireOnError("MyTCPClient.AsyncSend()", ex)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Receive buffer with room for 2049 bytes, filled by fireOnReceive and drained from the front
    ''' by Read, both under RECEIVE_BUFFER_LOCK.
    ''' </summary>
    Private m_bRxBuffer As Byte() = New Byte(2048) {}
    Private m_iRxBufferCount As Integer = 0
    ''' <summary>
    ''' Returns a new array of up to iLength buffered bytes, or Nothing when the buffer is empty; a
    ''' request of 0 yields an empty array.
    ''' </summary>
    Private Function Read(iLength As Integer) As Byte()
        Dim bReadBuffer As Byte() = Nothing
        If (m_iRxBufferCount > 0) Then
            If (iLength > m_iRxBufferCount) Then
                iLength = m_iRxBufferCount
            End If

            ReDim bReadBuffer(iLength - 1)
            Read(bReadBuffer, _
                 0, _
                 iLength)
        End If
        Return bReadBuffer

    End Function

    Private ReadOnly RECEIVE_BUFFER_LOCK As String = "RECEIVE_BUFFER_LOCK"
    ''' <summary>
    ''' Copies the oldest buffered bytes into bBuffer and returns how many were copied, clipped to
    ''' both the space in bBuffer and the bytes held, and 0 when nothing is buffered.
    ''' </summary>
    Public Function Read(bBuffer As Byte(), iOffset As Integer, iLength As Integer) As Integer
        SyncLock RECEIVE_BUFFER_LOCK
            With Me
                If .m_iRxBufferCount > 0 Then
                    If (iOffset + iLength) > bBuffer.Length Then
                        iLength = bBuffer.Length - iOffset
                    End If
                    If (iLength > .m_iRxBufferCount) Then
                        iLength = .m_iRxBufferCount
                    End If
                    If (iLength > 0) Then
                        Array.Copy(.m_bRxBuffer, _
                                   0, _
                                   bBuffer, _
                                   iOffset, _
                                   iLength)
                        .m_iRxBufferCount -= iLength
                        ' Shifts the remaining bytes to the front, for example with 100 held and
                        ' 30 read, bytes 30 to 99 move to 0 to 69 and the count becomes 70.
                        Array.Copy(.m_bRxBuffer, _
                                   iLength, _
                                   .m_bRxBuffer, _
                                   0, _
                                   .m_iRxBufferCount)
                    Else
                        iLength = 0
                    End If
                Else
                    iLength = 0
                End If
            End With
        End SyncLock
        Return iLength
    End Function

    ''' <summary>
    ''' Appends received bytes to the receive buffer, then raises OnDataReceive outside the lock so
    ''' a handler can call Read without blocking on it.
    ''' </summary>
    Protected Overridable Sub fireOnReceive(iBytesToReceive As Integer, bBuffer As Byte())
        SyncLock RECEIVE_BUFFER_LOCK
            With Me
                ' Bytes that do not fit are not stored, for example 2040 held plus 20 arriving in
                ' a 2049-byte buffer stores only 9; with the buffer full the count becomes 0 and
                ' nothing is copied.
                If (.m_iRxBufferCount + iBytesToReceive >= .m_bRxBuffer.Length) Then iBytesToReceive = .m_bRxBuffer.Length - .m_iRxBufferCount
                If (iBytesToReceive > 0) Then
                    Array.Copy(bBuffer, 0, .m_bRxBuffer, .m_iRxBufferCount, iBytesToReceive)
                    .m_iRxBufferCount += iBytesToReceive
                End If
            End With
        End SyncLock
        Try
            RaiseEvent OnDataReceive(Me, iBytesToReceive, bBuffer)
        Catch ex As Exception
            fireOnError("MyTCPClient.OnDataReceive()", ex)
        End Try

    End Sub

End Class
