' Presents a TCP listening socket through the serial-port style IMSComm interface, so that one
' listen address acts as a port that many remote peers can connect to. Setting PortOpen first
' closes any previous state and then calls doListen. doListen builds a TcpListener from the parsed
' CommPort and arms an asynchronous accept. An accepted connection is wrapped by NewTCPClient,
' hooked up, added to m_oTCPClientList and announced with a comEvPlugin OnPort event. Client
' events are forwarded through the fire* methods, which record the raising client in m_oTCPClient;
' writes go to every connected client, while reads take from whichever client has buffered input.
Option Explicit On

Imports System.IO.Ports
Imports System.Net.Sockets

''' <summary>
''' DebuggerNonUserCode makes the debugger treat this class as non-user code, so stepping passes
''' over it and, with Just My Code on, it does not break inside it.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()>
Friend Class TCPListenerComm
    Inherits System.ComponentModel.Component
    Implements IMSComm

    ''' <summary>
    ''' OnError, OnReceive and OnConnectStatusChanged reuse the TCPClientComm delegate types, so a
    ''' handler written for a single client can subscribe here and receive the originating client as
    ''' sender.
    ''' </summary>
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
    Public Event OnError As TCPClientComm.OnErrorHandler
    Public Event OnReceive As TCPClientComm.OnReceiveHandler
    Public Event OnConnectStatusChanged As TCPClientComm.OnConnectStatusChangedHandler
    Public Event OnListenStatusChanged As OnListenStatusChangedHandler

    ''' <summary>
    ''' Status moves from Idle to Listening while doListen creates and starts the socket, then to
    ''' Listened once the accept is armed; a failure or Close returns it to Idle, and PortOpen
    ''' reports True only for Listened.
    ''' </summary>
    Public Enum ListenStatusConstants As Integer
        Idle = 0
        Listening = 1
        Listened = 2
    End Enum

    Public Delegate Sub OnListenStatusChangedHandler(sender As Object, iStatus As ListenStatusConstants)

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(container As System.ComponentModel.IContainer)
        MyClass.New()
        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Changed only through fireOnListenStatusChanged, which raises the event only when this value
    ''' actually changes.
    ''' </summary>
    Private m_iListenStatus As ListenStatusConstants = ListenStatusConstants.Idle
    Private m_oComm As TcpListener = Nothing
    ''' <summary>
    ''' Lock object used by Close and by the client-removal path in OnPortEventProc around edits to
    ''' the client list and the current client.
    ''' </summary>
    Private m_szCommLock As String = "Comm"
    Private m_szListenWith As String = Nothing

    ''' <summary>
    ''' The client that most recently raised a forwarded event or was read from; Read, Input,
    ''' CommEvent and ClientCommPort rely on it, and it is cleared when that client is removed or
    ''' the listener closes.
    ''' </summary>
    Protected m_oTCPClient As TCPClientComm = Nothing
    ''' <summary>
    ''' One entry per accepted connection that is still open: EndAcceptTcpClient appends,
    ''' OnPortEventProc removes on comEvRemoveClosed, and Close empties it.
    ''' </summary>
    Protected m_oTCPClientList As New List(Of TCPClientComm)

    ''' <summary>
    ''' These delegates are built once and kept in fields, so the same instances go to AddHandler on
    ''' accept and to RemoveHandler on removal or Close.
    ''' </summary>
    Private m_oEndAcceptTcpClient As New AsyncCallback(AddressOf EndAcceptTcpClient)
    ''' <summary>
    ''' Zero makes doListen call Start with the default backlog; any other value is passed to Start
    ''' as the backlog.
    ''' </summary>
    Private m_iMaxConnectionCount As Integer = 0
    Private m_oOnErrorHandler As New TCPClientComm.OnErrorHandler(AddressOf OnErrorEventProc)
    Private m_oOnCommEventHandler As New IMSComm.OnCommEventHandler(AddressOf OnCommEventProc)
    Private m_oOnPortEventHandler As New IMSComm.OnPortEventHandler(AddressOf OnPortEventProc)
    Private m_oOnReceiveHandler As New TCPClientComm.OnReceiveHandler(AddressOf OnReceiveEventProc)
    Private m_oOnConnectStatusChangedHandler As New TCPClientComm.OnConnectStatusChangedHandler(AddressOf OnConnectStatusChangedProc)

    ''' <summary>
    ''' May be Nothing before any client has raised an event or been read from.
    ''' </summary>
    Public ReadOnly Property ClientCommPort As TCPClientComm
        Get
            Return m_oTCPClient
        End Get
    End Property

    ''' <summary>
    ''' Overridable factory, so a derived class can wrap accepted sockets in its own TCPClientComm
    ''' subtype; EndAcceptTcpClient wires up whatever it returns.
    ''' </summary>
    Protected Overridable Function NewTCPClient(oTcpClient As TcpClient) As TCPClientComm
        Return New TCPClientComm(oTcpClient)
    End Function

#Region "Event handlers from IMSComm"
    Public Event OnComm(sender As Object) Implements IMSComm.OnComm
    Protected Overridable Sub OnErrorEventProc(sender As Object, source As String, e As Exception)
        fireOnError(sender, source, e)
    End Sub

    ''' <summary>
    ''' Exceptions thrown by subscribers are swallowed, so a failing handler does not break the
    ''' client or accept path that reported the error.
    ''' </summary>
    Protected Overridable Sub fireOnError(sender As Object, source As String, e As Exception)
        Try
            ' Only a client sender becomes current; the two-argument overload passes Me and leaves
            ' the current client unchanged.
            If TypeOf (sender) Is TCPClientComm Then m_oTCPClient = DirectCast(sender, TCPClientComm)
            RaiseEvent OnError(sender, source, e)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overridable Sub fireOnError(ByVal source As String, ByVal e As Exception)
        fireOnError(Me, source, e)
    End Sub

    Protected Overridable Sub OnCommEventProc(sender As Object)
        Try
            ' DirectCast throws for a sender that is not a TCPClientComm, and the Catch then skips
            ' the event as well.
            m_oTCPClient = DirectCast(sender, TCPClientComm)
            RaiseEvent OnComm(sender)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overridable Sub OnPortEventProc(sender As Object, iAction As IMSComm.CommPortEventConstants, CommPort As String)
        ' Forwarding comes first, so subscribers see the closing client before it is unhooked.
        ' fireOnPort also makes that client current, which is why the block below clears
        ' m_oTCPClient when it is the one removed.
        fireOnPort(sender, iAction, CommPort)
        ' A client reports this once its connection is gone for good; it is released and dropped
        ' from the list, as Close does for all of them.
        If iAction = IMSComm.CommPortEventConstants.comEvRemoveClosed Then
            Dim oTCPClient As TCPClientComm = DirectCast(sender, TCPClientComm)
            SyncLock m_szCommLock
                RemoveHandler oTCPClient.OnError, m_oOnErrorHandler
                RemoveHandler oTCPClient.OnComm, m_oOnCommEventHandler
                RemoveHandler oTCPClient.OnPort, m_oOnPortEventHandler
                RemoveHandler oTCPClient.OnReceive, m_oOnReceiveHandler
                RemoveHandler oTCPClient.OnConnectStatusChanged, m_oOnConnectStatusChangedHandler
                m_oTCPClientList.Remove(oTCPClient)
                If m_oTCPClient Is oTCPClient Then m_oTCPClient = Nothing
            End SyncLock
            ' The client is closed after its handlers are detached, so events it raises while
            ' closing no longer reach this listener.
            oTCPClient.Close()
        End If
    End Sub

    Protected Overridable Sub fireOnPort(sender As Object, iAction As IMSComm.CommPortEventConstants, CommPort As String)
        Try
            m_oTCPClient = DirectCast(sender, TCPClientComm)
            RaiseEvent OnPort(sender, iAction, CommPort)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overridable Sub OnReceiveEventProc(sender As Object, iBytesToReceive As Integer, bBuffer() As Byte)
        fireOnReceive(sender, iBytesToReceive, bBuffer)
    End Sub
    Protected Overridable Sub fireOnReceive(sender As Object, iBytesToReceive As Integer, bBuffer() As Byte)
        Try
            m_oTCPClient = DirectCast(sender, TCPClientComm)
            RaiseEvent OnReceive(sender, iBytesToReceive, bBuffer)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overridable Sub OnConnectStatusChangedProc(sender As Object, iStatus As TCPClientComm.ConnectStatusConstants, szConnectTo As String)
        fireOnConnectStatusChanged(sender, iStatus, szConnectTo)
    End Sub
    Protected Overridable Sub fireOnConnectStatusChanged(sender As Object, iStatus As TCPClientComm.ConnectStatusConstants, szConnectTo As String)
        Try
            m_oTCPClient = DirectCast(sender, TCPClientComm)
            RaiseEvent OnConnectStatusChanged(sender, iStatus, szConnectTo)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "TCPListenerComm"

    Private Sub EndAcceptTcpClient(ar As IAsyncResult)
        Try
            ' The listener comes back as the async state given to BeginAcceptTcpClient, not from
            ' m_oComm.
            Dim oLstn As TcpListener = DirectCast(ar.AsyncState, TcpListener)
            Dim oAcceptedClient As TcpClient = oLstn.EndAcceptTcpClient(ar)
            Dim oTCPClient As TCPClientComm = NewTCPClient(oAcceptedClient)
            m_oTCPClientList.Add(oTCPClient)
            AddHandler oTCPClient.OnError, m_oOnErrorHandler
            AddHandler oTCPClient.OnComm, m_oOnCommEventHandler
            AddHandler oTCPClient.OnPort, m_oOnPortEventHandler
            AddHandler oTCPClient.OnReceive, m_oOnReceiveHandler
            AddHandler oTCPClient.OnConnectStatusChanged, m_oOnConnectStatusChangedHandler
            ' Buffer sizes are copied before the plugin event, so subscribers get a client already
            ' set to this listener's current sizes.
            oTCPClient.InBufferSize = m_iInBufferSize
            oTCPClient.OutBufferSize = m_iOutBufferSize
            ' Re-arms the accept before announcing the client, so the next connection is accepted
            ' whatever the OnPort handlers do.
            m_oComm.BeginAcceptTcpClient(m_oEndAcceptTcpClient, m_oComm)
            Call fireOnPort(oTCPClient, IMSComm.CommPortEventConstants.comEvPlugin, oTCPClient.CommPort)
        Catch ex As ObjectDisposedException
            ' The listener was stopped while this accept was pending.
        Catch ex As Exception
            fireOnError("TCPListenerComm.EndAcceptTcpClient()", ex)
        End Try
    End Sub

    Public Sub Close()
        ' Does nothing if doListen never created a listener. m_oComm is kept after Close, so a
        ' second Close runs again, but the repeated Idle status is not raised because it matches
        ' the stored one.
        If m_oComm IsNot Nothing Then
            Dim iListenStatus As ListenStatusConstants
            SyncLock m_szCommLock
                ' Stop listening.
                m_oComm.Stop()
                m_oComm.Server.Close()
                ' Stop all connections
                Dim i As Integer
                With m_oTCPClientList
                    For i = 0 To .Count - 1
                        .Item(i).Close()
                        RemoveHandler .Item(i).OnError, m_oOnErrorHandler
                        RemoveHandler .Item(i).OnComm, m_oOnCommEventHandler
                        RemoveHandler .Item(i).OnPort, m_oOnPortEventHandler
                        RemoveHandler .Item(i).OnReceive, m_oOnReceiveHandler
                        RemoveHandler .Item(i).OnConnectStatusChanged, m_oOnConnectStatusChangedHandler
                    Next
                    .Clear()
                End With
                m_oTCPClient = Nothing
                ' Go to idle state
                iListenStatus = ListenStatusConstants.Idle
            End SyncLock
            ' The status event is raised only after the lock is released.
            Call fireOnListenStatusChanged(iListenStatus)
        End If
    End Sub

    Protected Overridable Sub fireOnListenStatusChanged(ByVal iStatus As ListenStatusConstants)
        ' Example: calling Close twice raises Idle once, because the second call finds the status
        ' already Idle.
        If m_iListenStatus <> iStatus Then
            m_iListenStatus = iStatus
            Try
                RaiseEvent OnListenStatusChanged(Me, iStatus)
            Catch ex As Exception
                fireOnError("TCPListenerComm.fireOnListenStatusChanged()", ex)
            End Try
        End If
    End Sub

    Private Function Read(iLength As Integer) As Byte()
        Dim bBuffer() As Byte = Nothing
        ' Takes the current client if it has data, otherwise the first listed client that does.
        Dim oPort As TCPClientComm = GetHadInputDataCommPort()
        If oPort IsNot Nothing Then
            Dim iReadLen As Integer = oPort.InBufferCount
            If iReadLen > 0 Then
                ' Zero means take everything buffered. Example: with 10 bytes buffered, iLength 0
                ' or 20 reads 10, and iLength 4 reads 4.
                If iLength = 0 OrElse iLength > iReadLen Then iLength = iReadLen
            End If
            If iReadLen > 0 AndAlso iLength > 0 Then
                ReDim bBuffer(0 To iLength - 1)
                ' The client read from becomes current, so later reads keep preferring it while it
                ' still has data.
                m_oTCPClient = oPort
                Call oPort.Read(bBuffer, 0, iLength)
            End If
        End If
        ' Nothing comes back when there is no client or nothing is buffered, and Input passes that
        ' on as Nothing.
        Read = bBuffer
    End Function

#End Region

#Region "MSComm"
    ''' <summary>
    ''' Copies from a single client per call; when that client has nothing buffered, the function
    ''' returns without a value, which gives 0.
    ''' </summary>
    Public Function Read(bBuffer() As Byte, iOffset As Integer, iLength As Integer) As Integer Implements IMSComm.Read
        Dim oPort As TCPClientComm = GetHadInputDataCommPort()
        If oPort IsNot Nothing Then
            Dim iReadLen As Integer = oPort.InBufferCount
            If iReadLen > 0 Then
                ' Clamps first to the room after iOffset and then to what is buffered. Example: an
                ' 8-byte buffer with offset 3 and length 10 gives 5; with only 2 bytes buffered,
                ' the call reads and returns 2.
                If iOffset + iLength > bBuffer.Length Then iLength = bBuffer.Length - iOffset
                If iLength > iReadLen Then iLength = iReadLen
                m_oTCPClient = oPort
                Call oPort.Read(bBuffer, iOffset, iLength)
                Return iLength
            End If
        End If
    End Function

    ''' <summary>
    ''' Serial-line members with no TCP meaning return fixed values and ignore writes.
    ''' </summary>
    Public Property [Break]() As Boolean Implements IMSComm.Break
        Get
            Return False
        End Get
        Set
            ' Does nothing.
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reflects the current client's last event; with no current client it returns the enum's zero
    ''' value.
    ''' </summary>
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            If m_oTCPClient IsNot Nothing Then
                Return m_oTCPClient.CommEvent
            End If
        End Get
    End Property

    ''' <summary>
    ''' Holds the parsed listen address; doListen reads its IP and Port when it creates the
    ''' listener.
    ''' </summary>
    Private m_oCommPort As New NetCommPort(ProtocolType.Tcp)

    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            If m_oCommPort IsNot Nothing Then
                Return m_oCommPort.CommPort
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            ' CommPort must set to "TCP:LIPA.B.C"
            If value IsNot Nothing Then
                ' A value that parses to anything other than a TCP listen-mode port is ignored,
                ' and the previous address is kept.
                Dim oCommPort As NetCommPort = NetCommPort.Parse(value)
                With oCommPort
                    If .[Protocol] = ProtocolType.Tcp AndAlso .IsListeneMode Then
                        m_oCommPort = oCommPort
                    End If
                End With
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

    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return False
        End Get
        Set
            ' Does Nothing
        End Set
    End Property

    ''' <summary>
    ''' Looks up an entry by position in m_oNetCommPortList; an index out of range gives Nothing.
    ''' </summary>
    Public Function EnumCommPort(Index As Integer) As String Implements IMSComm.EnumCommPort
        Dim szCommPort As String = Nothing
        Dim oCommPort As NetCommPort = GetNetCommPort(Index)
        If oCommPort IsNot Nothing Then
            szCommPort = oCommPort.CommPort
        End If
        Return szCommPort
    End Function

    ''' <summary>
    ''' Returns the fixed label "LocalIP" for any entry that exists, whether it is looked up by
    ''' position or by port string.
    ''' </summary>
    Public Function EnumCommPortEx(Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Dim szCommPortEx As String = Nothing
        Dim oCommPort As NetCommPort = GetNetCommPort(Index)
        If oCommPort IsNot Nothing Then szCommPortEx = "LocalIP"
        Return szCommPortEx
    End Function

    Public Function EnumCommPortEx(Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim szCommPortEx As String = Nothing
        Dim oCommPort As NetCommPort = GetNetCommPort(Index)
        If oCommPort IsNot Nothing Then szCommPortEx = "LocalIP"
        Return szCommPortEx
    End Function

    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return False
        End Get
        Set
            ' Does nothing.
        End Set
    End Property

    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return IMSComm.HandshakeConstants.comNone
        End Get
        Set
            ' Does nothing.
        End Set
    End Property

    ''' <summary>
    ''' Keeps the current client while it has input, otherwise takes the first client with input.
    ''' Example: if the current client is empty and the list holds A with 0 bytes and B with 5, B is
    ''' returned. If no client has data, the result is the current client, or the first listed one
    ''' when there is none, so callers still check InBufferCount.
    ''' </summary>
    Protected Function GetHadInputDataCommPort() As TCPClientComm
        Dim oPort As TCPClientComm = m_oTCPClient
        If oPort Is Nothing OrElse oPort.InBufferCount = 0 Then
            With m_oTCPClientList
                Dim i As Integer
                For i = 0 To .Count - 1
                    If .Item(i).InBufferCount > 0 Then
                        oPort = .Item(i)
                        Exit For
                    End If
                Next
                If oPort Is Nothing AndAlso .Count > 0 Then
                    oPort = .Item(0)
                End If
            End With
        End If
        Return oPort
    End Function

    ''' <summary>
    ''' Reports the count of the one client that Read would use, not a total across clients; it is 0
    ''' when there are no clients.
    ''' </summary>
    Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
        Get
            Dim oPort As TCPClientComm = GetHadInputDataCommPort()
            If oPort IsNot Nothing Then
                Return oPort.InBufferCount
            End If
        End Get
        Set(value As Integer)
            ' Only 0 is acted on, and it clears every client's input buffer; other values are
            ' ignored.
            If value = 0 Then
                With m_oTCPClientList
                    Dim i As Integer
                    For i = 0 To .Count - 1
                        .Item(i).InBufferCount = 0
                    Next
                End With
            End If
        End Set
    End Property

    Private m_iInBufferSize As Integer = 4096
    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            Return m_iInBufferSize
        End Get
        Set(value As Integer)
            ' Sizes below 4096 are raised to 4096, so 1000 becomes 4096. The value is pushed to
            ' current clients, and EndAcceptTcpClient applies it to later ones.
            If value < 4096 Then value = 4096
            m_iInBufferSize = value
            With m_oTCPClientList
                Dim i As Integer
                For i = 0 To .Count - 1
                    .Item(i).InBufferSize = value
                Next
            End With
        End Set
    End Property

    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            Dim varData As Object = Nothing
            ' With InputLen 0, this reads everything buffered on the chosen client; text mode
            ' decodes the bytes with Encoding.Default.
            Dim bData As Byte() = Read(m_iInputLen)
            If bData IsNot Nothing Then
                If m_iInputMode = IMSComm.InputModeConstants.comInputModeText Then
                    varData = System.Text.Encoding.Default.GetString(bData)
                Else
                    varData = bData
                End If
            End If
            Return varData
        End Get
    End Property

    Private m_iInputLen As Integer = 0
    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return m_iInputLen
        End Get
        Set(value As Integer)
            ' Negative lengths become 0, which Read treats as read everything buffered.
            If value < 0 Then value = 0
            m_iInputLen = value
        End Set
    End Property

    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
    Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_iInputMode
        End Get
        Set
            ' Any value other than text mode is stored as binary.
            If value <> IMSComm.InputModeConstants.comInputModeText Then
                value = IMSComm.InputModeConstants.comInputModeBinary
            End If
            m_iInputMode = value
        End Set
    End Property

    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Dim bIsMyPort As Boolean = False
        If szPortName IsNot Nothing Then
            ' Matches by prefix only, so any name starting with "TCP:LIP" is claimed.
            bIsMyPort = szPortName.StartsWith("TCP:LIP")
        End If
        Return bIsMyPort
    End Function

    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return False
        End Get
        Set
            ' Does nothing.
        End Set
    End Property

    ''' <summary>
    ''' Returns a new, empty list.
    ''' </summary>
    Protected Shared Function GetNetCommPortList() As List(Of NetCommPort)
        Return New List(Of NetCommPort)
    End Function

    Protected m_oNetCommPortList As New List(Of NetCommPort)

    Protected Function GetNetCommPort(Index As Integer) As NetCommPort
        Dim oCommPort As NetCommPort = Nothing
        ' While the cached list is empty, it is fetched again on every lookup.
        If m_oNetCommPortList.Count = 0 Then
            m_oNetCommPortList = GetNetCommPortList()
        End If
        Select Case Index
            ' With an empty list the range is 0 To -1, which no index matches, so Nothing is
            ' returned; negative indexes never match either.
            Case 0 To m_oNetCommPortList.Count - 1
                oCommPort = m_oNetCommPortList.Item(Index)
        End Select
        Return oCommPort
    End Function

    Protected Function GetNetCommPort(Index As String) As NetCommPort
        Dim oCommPort As NetCommPort = Nothing
        If m_oNetCommPortList.Count = 0 Then m_oNetCommPortList = GetNetCommPortList()
        ' The string is parsed and compared with NetCommPort.Compare, and the first entry that
        ' compares equal is returned.
        Dim oDestCommPort As NetCommPort = NetCommPort.Parse(Index)
        With m_oNetCommPortList
            Dim i As Integer
            For i = 0 To .Count - 1
                If NetCommPort.Compare(.Item(i), oDestCommPort) = 0 Then
                    oCommPort = .Item(i)
                    Exit For
                End If
            Next
        End With
        Return oCommPort
    End Function

    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        ' Refreshes the cached list before counting it.
        m_oNetCommPortList = GetNetCommPortList()
        Return m_oNetCommPortList.Count
    End Function

    ''' <summary>
    ''' Reports the largest pending output of any single client, not the sum. Example: clients
    ''' holding 10, 0 and 25 bytes give 25.
    ''' </summary>
    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            Dim iCount As Integer = 0
            Dim iCountByPort As Integer
            With m_oTCPClientList
                Dim i As Integer
                For i = 0 To .Count - 1
                    iCountByPort = .Item(i).OutBufferCount
                    If iCountByPort > iCount Then iCount = iCountByPort
                Next
            End With
            Return iCount
        End Get
        Set
            ' Does nothing.
        End Set
    End Property

    Private m_iOutBufferSize As Integer = 4096
    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return m_iOutBufferSize
        End Get
        Set(value As Integer)
            ' Same 4096 minimum as InBufferSize, pushed to existing clients in the same way.
            If value < 4096 Then value = 4096
            m_iOutBufferSize = value
            With m_oTCPClientList
                Dim i As Integer
                For i = 0 To .Count - 1
                    .Item(i).OutBufferSize = value
                Next
            End With
        End Set
    End Property

    ''' <summary>
    ''' Sends the same bytes to every client and returns the largest count any client reported; it
    ''' returns 0 when there are no clients.
    ''' </summary>
    Public Function Write(bBuffer() As Byte, iOffset As Integer, iLength As Integer) As Integer Implements IMSComm.Write
        Dim iWrite As Integer
        Write = 0
        With m_oTCPClientList
            Dim i As Integer
            For i = 0 To .Count - 1
                iWrite = .Item(i).Write(bBuffer, iOffset, iLength)
                If iWrite > Write Then Write = iWrite
            Next
        End With
    End Function

    Public WriteOnly Property Output() As Object Implements IMSComm.Output
        Set(value As Object)
            Try
                ' Parse data as bBuffer.
                Dim bBuffer() As Byte = Nothing
                ' Strings are encoded with Encoding.Default and byte arrays are sent as they are.
                ' Other values go through BitConverter.GetBytes, with the overload matched to the
                ' value's type at run time; a value no overload accepts throws, and the Catch
                ' reports it through OnError. Nothing sends nothing.
                If TypeOf value Is String Then
                    bBuffer = System.Text.Encoding.Default.GetBytes(CStr(value))
                ElseIf TypeOf value Is Byte() Then
                    bBuffer = CType(value, Byte())
                ElseIf value IsNot Nothing Then
                    bBuffer = System.BitConverter.GetBytes(value)
                End If
                If bBuffer IsNot Nothing Then
                    Write(bBuffer, 0, bBuffer.Length)
                End If
            Catch ex As Exception
                Call fireOnError("TCPClientComm.Output", ex)
            End Try
        End Set
    End Property

    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            Return Nothing
        End Get
        Set
            ' Does nothing.
        End Set
    End Property

    Private Function doListen() As Boolean
        doListen = False
        Try
            If m_oComm IsNot Nothing Then
                ' Any earlier listener is stopped before it is replaced.
                m_oComm.Stop()
            End If
            With m_oCommPort
                m_oComm = New System.Net.Sockets.TcpListener(.IP, .Port)
            End With
            ' Listening is announced before Start, so subscribers see Listening followed by either
            ' Listened or, on failure, Idle.
            fireOnListenStatusChanged(ListenStatusConstants.Listening)
            If m_iMaxConnectionCount = 0 Then
                'Notes:
                'If your application calls the Start method while listening, no exception is thrown and
                'the SocketOptionName.MaxConnections socket option value is not affected.
                m_oComm.Start()
            Else
                'Notes:
                'If your application calls the Start(Int32) method while listening, no exception is thrown and
                'the SocketOptionName.MaxConnections socket option value is changed to backlog.
                m_oComm.Start(m_iMaxConnectionCount)
            End If
            ' Only one accept is armed here; EndAcceptTcpClient arms the next one after each
            ' connection.
            m_oComm.BeginAcceptTcpClient(m_oEndAcceptTcpClient, m_oComm)
            fireOnListenStatusChanged(ListenStatusConstants.Listened)
            doListen = True
        Catch ex As Exception
            ' On failure the status falls back to Idle, so PortOpen reads False.
            Call fireOnError("MyTCPListener.doListen()", ex)
            Call fireOnListenStatusChanged(ListenStatusConstants.Idle)
        End Try
    End Function

    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            ' True only after doListen has armed the first accept.
            Return m_iListenStatus = ListenStatusConstants.Listened
        End Get
        Set(value As Boolean)
            ' Always closes first, so setting True while listening restarts the listener and drops
            ' every connected client; setting False just closes.
            Call Me.Close()
            If value Then
                Call doListen()
            End If
        End Set
    End Property

    ''' <summary>
    ''' RThreshold, RTSEnable, Settings and SThreshold are only stored and returned; nothing in this
    ''' class reads them.
    ''' </summary>
    Private m_iRThreshold As Integer = 1
    Public Property RThreshold() As Integer Implements IMSComm.RThreshold
        Get
            Return m_iRThreshold
        End Get
        Set(value As Integer)
            m_iRThreshold = value
        End Set
    End Property

    Private m_bIsRTSEnable As Boolean = True
    Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_bIsRTSEnable
        End Get
        Set(value As Boolean)
            m_bIsRTSEnable = value
        End Set
    End Property

    Private m_szSettings As String = "19200,N,8,1"
    Public Property Settings() As String Implements IMSComm.Settings
        Get
            Return m_szSettings
        End Get
        Set(value As String)
            m_szSettings = value
        End Set
    End Property

    Private m_iSThreshold As Integer = 1
    Public Property SThreshold() As Integer Implements IMSComm.SThreshold
        Get
            Return m_iSThreshold
        End Get
        Set(value As Integer)
            m_iSThreshold = value
        End Set
    End Property

#End Region

End Class
