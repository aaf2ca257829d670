' Exposes a serial port through the IMSComm interface and keeps track of which COM ports exist on
' the machine. Property-style members such as CommPort, Settings, PortOpen, Input and Output
' become calls on m_oSerialPort, and most of those calls take SerialPortSyncLock. Serial-port
' callbacks and device notices do not raise events directly. They post window messages through
' m_oWinMsg, and m_oWinMsg_WindowProc later raises OnComm or OnPort. Port presence is kept as a
' bitmap in PortsExistStatus. A registry scan (EnumCommPortInfoList, run by CheckCommPortsChanged
' after a debounce timer) refreshes it, and DeviceChange notices update it directly. Opening a
' port first waits out any delay that PortOpenDleayList recorded for that name after a close or a
' plug-in.
Imports System.Text
Imports System.IO.Ports
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Implements IMSComm on top of Component. DebuggerNonUserCode makes the debugger step over every
''' member of the class, nested helper classes included.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Class MSComm
    Inherits System.ComponentModel.Component
    Implements IMSComm


    '--- public events fired to the client
    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    ''' <summary>
    ''' Raised only from m_oWinMsg_WindowProc, with comEvPlugin when a port appears, or with
    ''' comEvRemoveClosed or the enum's zero value when a port disappears.
    ''' </summary>
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort

    '--- global variables
    Private m_oEncode As Encoding = Encoding.Default
    ''' <summary>
    ''' Applied to m_oSerialPort.PortName each time PortOpen is set to True. The CommPort setter
    ''' turns numeric input into this "COMn" form.
    ''' </summary>
    Private m_szCommPort As String = "COM1"
    ''' <summary>
    ''' Lock object for port access. Because string literals are interned, every MSComm instance
    ''' locks on the same object, so port operations of different instances run one at a time.
    ''' </summary>
    Private ReadOnly SerialPortSyncLock As String = "SerialPortSyncLock"
    ''' <summary>
    ''' WithEvents wires the DataReceived, ErrorReceived and PinChanged handlers further down.
    ''' </summary>
    Private WithEvents m_oSerialPort As FixSerialPort
    ''' <summary>
    ''' Message window used to move events off the serial port's callback threads. It also supplies
    ''' the DeviceChange and DeviceNodesChange notices.
    ''' </summary>
    Private WithEvents m_oWinMsg As WinMsgMgr
    ''' <summary>
    ''' Zero means Input returns everything buffered. A positive value caps how many bytes one Input
    ''' call takes.
    ''' </summary>
    Private m_iInputLen As Integer = 0
    ''' <summary>
    ''' Binary makes Input return a Byte array. Any other mode makes it return a String decoded with
    ''' m_oEncode.
    ''' </summary>
    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
    ''' <summary>
    ''' Records the open state as the PortOpen setter last left it. The flag stays True if the port
    ''' closes underneath, so removal handling still recognises the port as held here and closes it.
    ''' </summary>
    Private m_bIsPortOpen As Boolean = False
    ''' <summary>
    ''' Minimum BytesToRead that produces a comEvReceive. Zero or less disables receive events in
    ''' both DataReceived and fireOnCommEvent.
    ''' </summary>
    Private m_iRThreshold As Integer = 1
    ''' <summary>
    ''' Byte count at the last comEvReceive check in fireOnCommEvent. A receive event with an
    ''' unchanged count is dropped. Read, InBufferCount = 0 and PortOpen reset it to 0, so the next
    ''' arrival can fire again.
    ''' </summary>
    Private m_iPrevBytesToRead As Integer = 0
    Private m_iSThreshold As Integer = 0
    ''' <summary>
    ''' Holds the code of the event being raised, so OnComm handlers can read it through CommEvent.
    ''' </summary>
    Private m_iCommEvent As IMSComm.CommEventConstants

    '--- port monitoring and management
    <System.Diagnostics.DebuggerNonUserCode(), System.Diagnostics.DebuggerDisplay("Port: {PortName}")> _
    Private Class PortInfo
        ''' <summary>
        ''' Number parsed from the digits after "COM" in PortName. Scan results use it as the sort
        ''' key and to drop duplicate ports.
        ''' </summary>
        Public ReadOnly PortNumber As Integer
        Public ReadOnly PortName As String
        Public ReadOnly Manufacturer As String
        ''' <summary>
        ''' For the NT branch this is a driver or service name, optionally prefixed with a bus name
        ''' as "BUS.driver". For the 9x branch it is an instance name, optionally prefixed with
        ''' "USB.". EnumCommPortEx returns it.
        ''' </summary>
        Public ReadOnly PortClass As String
        ''' <summary>
        ''' On NT the registry's multi-string HardwareID, joined into one string with NUL
        ''' separators.
        ''' </summary>
        Public ReadOnly HardwareID As String

        Public Sub New(ByVal iPortNumber As Integer, ByVal szPortName As String, ByVal szManufacturer As String, ByVal szPortClass As String, ByVal szHardwareID As String)
            PortNumber = iPortNumber
            PortName = szPortName
            Manufacturer = szManufacturer
            PortClass = szPortClass
            HardwareID = szHardwareID
        End Sub
    End Class
    ''' <summary>
    ''' Result of the last scan, sorted by port number. EnumCommPort and EnumCommPortEx index into
    ''' it by position. Every access locks on the list itself.
    ''' </summary>
    Private m_oPortInfoList As New List(Of PortInfo)
    ''' <summary>
    ''' Set by each scan so that EnumCommPort(0), called right after NumberOfCommPorts, reuses that
    ''' fresh list instead of scanning the registry a second time.
    ''' </summary>
    Private m_bSkipListPorts As Boolean = False
    ''' <summary>
    ''' A pause that must pass before the named port may be opened, counted from the moment the
    ''' entry was created.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode(), System.Diagnostics.DebuggerDisplay("Port: {Name}, Delay: {Timeout}")> _
    Private Class PortOpenDelay
        ''' <summary>
        ''' Both values are milliseconds, since they are compared with Environment.TickCount
        ''' differences and passed to Thread.Sleep. The longer one follows a plug-in and the shorter
        ''' one follows a close.
        ''' </summary>
        Public Const NEW_PORT_DELAY As Integer = 1500
        Public Const RE_OPEN_DELAY As Integer = 250

        Public ReadOnly Name As String
        Public ReadOnly Timeout As Integer
        ''' <summary>
        ''' Environment.TickCount counts milliseconds since system start and wraps around, so
        ''' elapsed time is always taken as a difference from this value.
        ''' </summary>
        Public ReadOnly StartTicks As Integer

        Public Sub New(ByVal szName As String, ByVal iTimeout As Integer)
            Name = szName
            Me.Timeout = iTimeout
            StartTicks = Environment.TickCount
        End Sub

        ''' <summary>
        ''' True once more than Timeout milliseconds have passed. Example: StartTicks 1000, now
        ''' 1300, Timeout 250 gives 300 &gt; 250, so the delay is over.
        ''' </summary>
        Public ReadOnly Property IsTimeout() As Boolean
            Get
                Dim bIsTimeout As Boolean = False
                If Timeout < Math.Abs(Environment.TickCount - StartTicks) Then
                    bIsTimeout = True
                End If
                Return bIsTimeout
            End Get
        End Property

        ''' <summary>
        ''' Blocks the caller for whatever part of Timeout is left. Example: Timeout 1500 with 400
        ''' ms already elapsed sleeps 1100 ms. If the delay is already over, it returns at once.
        ''' </summary>
        Public Sub WaitToTimeout()
            Dim iDelayTime = Math.Abs(Environment.TickCount - StartTicks)
            If Timeout > iDelayTime Then
                iDelayTime = Timeout - iDelayTime
                ' Sleeps only when the remainder is positive and below 100000 ms, so an odd tick
                ' difference can never stall the caller for a long time.
                If (iDelayTime > 0) AndAlso (iDelayTime < 100000) Then
                    Threading.Thread.Sleep(iDelayTime)
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Holds pending open delays. AddDelay removes any older entry with the same name, so each name
    ''' has at most one entry.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class PortOpenDleayList : Inherits List(Of PortOpenDelay)

        ''' <summary>
        ''' Blocks until the named port's delay runs out, then drops that entry. Expired entries for
        ''' other names are pruned in the same pass. The loop runs backwards so Remove does not
        ''' shift items it has not reached yet.
        ''' </summary>
        Public Sub WaitToTimeout(ByVal szPortName As String)
            For i = (Count - 1) To 0 Step -1
                Dim oOpenDelay = Me(i)
                If szPortName = oOpenDelay.Name Then
                    oOpenDelay.WaitToTimeout()
                    Me.Remove(oOpenDelay)
                ElseIf oOpenDelay.IsTimeout Then
                    Me.Remove(oOpenDelay)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Restarts the delay for a name by discarding its old entry before adding a new one, and
        ''' prunes expired entries along the way.
        ''' </summary>
        Public Sub AddDelay(ByVal szPortName As String, ByVal iTimeout As Integer)
            For i = (Count - 1) To 0 Step -1
                Dim oOpenDelay = Me(i)
                If szPortName = oOpenDelay.Name Then
                    Me.Remove(oOpenDelay)
                ElseIf oOpenDelay.IsTimeout Then
                    Me.Remove(oOpenDelay)
                End If
            Next
            Me.Add(New PortOpenDelay(szPortName, iTimeout))
        End Sub
    End Class
    ''' <summary>
    ''' Bitmap of port presence, one bit per port number from MinPortNumber to MaxPortNumber. The
    ''' name prefix defaults to "COM".
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class PortsExistStatus
        Private Const DEFAULT_MAX_PORT_NUMBER As Integer = 256
        Private Const DEFAULT_PORT_NAME_PREFIX As String = "COM"

        Public ReadOnly PortNamePrefix As String
        Public ReadOnly MinPortNumber As Integer
        Public ReadOnly MaxPortNumber As Integer

        Private m_bPortExistStatusList() As Byte

        Public Sub New(ByVal iMaxPortNumber As Integer, ByVal szPortNamePrefix As String)
            MinPortNumber = 1
            MaxPortNumber = iMaxPortNumber
            PortNamePrefix = szPortNamePrefix
            ' Allocates (Max + 7) >> 3 bytes, rounding up to whole bytes. Since + binds tighter
            ' than >> in VB, 256 ports give (263 >> 3) = 32 bytes, so the upper bound is 31.
            ReDim m_bPortExistStatusList((MaxPortNumber + 7 >> 3) - 1)
        End Sub
        Public Sub New(ByVal iMaxPortNumber As Integer)
            Me.New(iMaxPortNumber, DEFAULT_PORT_NAME_PREFIX)
        End Sub
        Public Sub New()
            Me.New(DEFAULT_MAX_PORT_NUMBER, DEFAULT_PORT_NAME_PREFIX)
        End Sub

        ''' <summary>
        ''' Converts a port number to a zero-based bit index. Returns -1 outside Min..Max, which
        ''' callers treat as "not tracked".
        ''' </summary>
        Private Function PortNumberToIndex(ByVal iPortNumber As Integer) As Integer
            Dim iPortIndex As Integer = -1
            Select Case iPortNumber
                Case MinPortNumber To MaxPortNumber
                    iPortIndex = iPortNumber - MinPortNumber
            End Select
            Return iPortIndex
        End Function

        ''' <summary>
        ''' Parses a name such as "COM12" into 12. The prefix is compared without case, so "com12"
        ''' also gives 12. "COM" with no digits, another prefix, and numbers outside 1..Max such as
        ''' "COM300" give -1.
        ''' </summary>
        Public Function ToPortNumber(ByVal szPortNumber As String) As Integer
            Dim iPortNumber As Integer = -1
            If (szPortNumber IsNot Nothing) AndAlso (PortNamePrefix IsNot Nothing) Then
                Dim iNamePrefixLen = PortNamePrefix.Length
                Dim iNumberLen As Integer = szPortNumber.Length - iNamePrefixLen
                If (0 < iNumberLen) AndAlso szPortNumber.StartsWith(PortNamePrefix, True, Nothing) Then
                    If Integer.TryParse(szPortNumber.Substring(iNamePrefixLen, iNumberLen), iPortNumber) Then
                        If (MinPortNumber > iPortNumber) OrElse (MaxPortNumber < iPortNumber) Then
                            iPortNumber = -1
                        End If
                    End If
                End If
            End If
            Return iPortNumber
        End Function

        Public Function IsPortExist(ByVal iPortNumber As Integer) As Boolean
            Dim bIsPortExist As Boolean = False
            Dim iPortIndex As Integer = PortNumberToIndex(iPortNumber)
            If 0 <= iPortIndex Then
                ' Splits the bit index into a byte and a bit. Example: COM10 is index 9, which is
                ' byte 1 (9 >> 3), bit 1 (9 And 7).
                Dim iStatusListIndex As Integer = iPortIndex >> 3
                Dim iStatuBitShift As Integer = iPortIndex And 7
                ' Locks on the array so a concurrent SetPortExistStatus cannot be read halfway.
                SyncLock m_bPortExistStatusList
                    If (m_bPortExistStatusList(iStatusListIndex) And (1 << iStatuBitShift)) <> 0 Then
                        bIsPortExist = True
                    End If
                End SyncLock
            End If
            Return bIsPortExist
        End Function
        Public Function IsPortExist(ByVal szPortNumber As String) As Boolean
            Return IsPortExist(ToPortNumber(szPortNumber))
        End Function

        ''' <summary>
        ''' Sets or clears one port's bit. Returns True only when the stored bit actually changed,
        ''' which lets callers fire one plug-in or removal event per real change. Untracked numbers
        ''' change nothing and return False.
        ''' </summary>
        Public Function SetPortExistStatus(ByVal iPortNumber As Integer, ByVal bIsPortExist As Boolean) As Boolean
            Dim bStatusChanged As Boolean
            Dim iPortIndex As Integer = PortNumberToIndex(iPortNumber)
            If 0 <= iPortIndex Then
                Dim iStatusListIndex As Integer = iPortIndex >> 3
                Dim iStatuBitShift As Integer = iPortIndex And 7
                SyncLock m_bPortExistStatusList
                    Dim bOriginalStatus As Byte = m_bPortExistStatusList(iStatusListIndex)
                    Dim bNewStatus As Byte
                    If bIsPortExist Then
                        bNewStatus = bOriginalStatus Or (1 << iStatuBitShift)
                    Else
                        bNewStatus = bOriginalStatus And Not (1 << iStatuBitShift)
                    End If
                    m_bPortExistStatusList(iStatusListIndex) = bNewStatus
                    If bOriginalStatus <> bNewStatus Then
                        bStatusChanged = True
                    End If
                End SyncLock
            End If
            Return bStatusChanged
        End Function
        Public Function SetPortExistStatus(ByVal szPortNumber As String, ByVal bIsPortExist As Boolean) As Boolean
            Return SetPortExistStatus(ToPortNumber(szPortNumber), bIsPortExist)
        End Function
    End Class
    ''' <summary>
    ''' Shared by PortOpen, CheckCommPortsChanged and the DeviceChange handler, so a port that was
    ''' just closed or just plugged in is not reopened too soon.
    ''' </summary>
    Private m_oPortDelayList As New PortOpenDleayList()
    ''' <summary>
    ''' Presence as this instance last knew it. Scans and device notices compare against it and
    ''' update it.
    ''' </summary>
    Private m_oPortsExistStatus As New PortsExistStatus()
    ''' <summary>
    ''' Created on the first DeviceNodesChange notice. It is used as a one-shot debounce before a
    ''' registry rescan.
    ''' </summary>
    Private WithEvents m_oTimerDeviceNodeCheck As Timer = Nothing

    '--- private class for events firing
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class PostEventArgs
        Public Enum PostEventConstants
            OnNothing
            OnPortEvent
            OnCommEvent
        End Enum

        Public ReadOnly PostEvent As PostEventConstants = PostEventConstants.OnNothing
        Public ReadOnly EventParam As Integer
        Public ReadOnly EventParamText As String

        Public Sub New(ByVal iPostEvent As PostEventConstants, ByVal iEventParam As Integer, ByVal szEventParamText As String)
            Me.PostEvent = iPostEvent
            Me.EventParam = iEventParam
            Me.EventParamText = szEventParamText
        End Sub
    End Class
    ''' <summary>
    ''' True while a fireOnCommEvent call is draining m_iCommEventList. Nested calls only enqueue
    ''' their event.
    ''' </summary>
    Private m_bIsFireOnCommEvent As Boolean
    ''' <summary>
    ''' Queue of comm events waiting to be raised. It is also the lock object guarding
    ''' m_bIsFireOnCommEvent.
    ''' </summary>
    Private m_iCommEventList As New List(Of IMSComm.CommEventConstants)
    ''' <summary>
    ''' Every MSComm made in this program, for IsPortOpen.
    ''' </summary>
    Private Shared ReadOnly m_oInstances As New List(Of MSComm)
    ''' <summary>
    ''' Creates the port under the default name and the message window, then records which ports
    ''' already exist. Registering in m_oInstances comes last, so IsPortOpen sees the instance only
    ''' once it is fully built.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_oSerialPort = New FixSerialPort(m_szCommPort)
        m_oWinMsg = New WinMsgMgr()
        ' Passing False fills m_oPortsExistStatus without posting events, so later scans report
        ' only ports that appear or disappear afterwards.
        CheckCommPortsChanged(False)
        SyncLock m_oInstances
            m_oInstances.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when any MSComm of this program holds the named port open, also when the port
    ''' closed under it (m_bIsPortOpen), as removal handling reads it.
    ''' </summary>
    Friend Shared Function IsPortOpen(ByVal szPortName As String) As Boolean
        ' Holds the shared lock for the whole walk. Each instance's private m_bIsPortOpen can be
        ' read here because this member is part of the same class.
        SyncLock m_oInstances
            For Each oMSComm As MSComm In m_oInstances
                If (oMSComm.PortOpen OrElse oMSComm.m_bIsPortOpen) AndAlso oMSComm.CommPort = szPortName Then
                    Return True
                End If
            Next
        End SyncLock
        Return False
    End Function

    Public Property Break() As Boolean Implements IMSComm.Break
        Get
            Return m_oSerialPort.BreakState
        End Get
        Set(ByVal value As Boolean)
            m_oSerialPort.BreakState = value
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return m_oSerialPort.CDHolding
        End Get
    End Property

    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            Return m_szCommPort
        End Get
        Set(ByVal Value As String)
            If Value IsNot Nothing Then
                ' Bare numbers get the prefix added: "3" and "3.0" both become "COM3" via Val.
                ' Otherwise the value must start with upper-case "COM". Anything else leaves
                ' m_szCommPort unchanged, but the steps below still run.
                If IsNumeric(Value) Then
                    m_szCommPort = "COM" & Val(Value)
                ElseIf Left(Value, 3) = "COM" Then
                    m_szCommPort = Value
                End If
                ' An open port is closed here and renamed, not reopened. m_bIsPortOpen is not
                ' touched, and any exception from Close or from the rename is swallowed, so the
                ' caller gets no error.
                SyncLock SerialPortSyncLock
                    Try
                        With m_oSerialPort
                            If .IsOpen Then
                                .Close()
                            End If
                            .PortName = m_szCommPort
                        End With
                    Catch ex As Exception
                    End Try
                End SyncLock
            End If
        End Set
    End Property
    ''' <summary>
    ''' Alias of CommPort with the same normalisation and close-on-change behaviour.
    ''' </summary>
    Public Property PortName() As String
        Get
            Return CommPort()
        End Get
        Set(ByVal Value As String)
            CommPort() = Value
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
        Get
            Return m_oSerialPort.CtsHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
        Get
            Return m_oSerialPort.DsrHolding
        End Get
    End Property

    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return m_oSerialPort.DtrEnable
        End Get
        Set(ByVal value As Boolean)
            m_oSerialPort.DtrEnable = value
        End Set
    End Property

    ''' <summary>
    ''' No EOF handling exists: the getter always returns False and the setter ignores its value.
    ''' </summary>
    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            ' The casts assume HandshakeConstants uses the same numeric values as
            ' System.IO.Ports.Handshake.
            Return CType(m_oSerialPort.Handshake, IMSComm.HandshakeConstants)
        End Get
        Set(ByVal Value As IMSComm.HandshakeConstants)
            m_oSerialPort.Handshake = CType(Value, Handshake)
        End Set
    End Property

    ''' <summary>
    ''' Returns BytesToRead while the port is open. When closed, the property's implicit return
    ''' value stays at its default of 0.
    ''' </summary>
    Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
        Get
            Try
                With m_oSerialPort
                    If .IsOpen Then
                        InBufferCount = .BytesToRead
                    End If
                End With
            Catch ex As Exception
                ' A failing BytesToRead is reported as 0, and the port is closed. m_bIsPortOpen is
                ' left as it was.
                InBufferCount = 0
                m_oSerialPort.Close()
            End Try
        End Get
        Set(ByVal Value As Integer)
            SyncLock SerialPortSyncLock
                With m_oSerialPort
                    ' Only 0 has an effect: it discards received data and resets
                    ' m_iPrevBytesToRead, so the next arrival can fire comEvReceive. Other values
                    ' are ignored.
                    If .IsOpen AndAlso Value = 0 Then
                        .DiscardInBuffer()
                        m_iPrevBytesToRead = 0
                    End If
                End With
            End SyncLock
        End Set
    End Property

    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            Return m_oSerialPort.ReadBufferSize
        End Get
        Set(ByVal Value As Integer)
            ' SerialPort refuses a ReadBufferSize change while open, so an open port is closed,
            ' resized and reopened. This reopen skips the open-delay list, and failures are
            ' swallowed.
            SyncLock SerialPortSyncLock
                Try
                    With m_oSerialPort
                        Dim bIsOpen = .IsOpen
                        If bIsOpen Then
                            .Close()
                        End If
                        .ReadBufferSize = Value
                        If bIsOpen Then
                            .Open()
                        End If
                    End With
                Catch ex As Exception
                End Try
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Copies buffered bytes into bBuffer at iOffset without blocking for more data. Example: 10
    ''' bytes buffered, iLength 4, buffer length 6, offset 3. The count is capped to 4 by iLength,
    ''' then to 3 by the room after the offset, so 3 bytes are read. Closed port, Nothing buffer or
    ''' any exception returns 0.
    ''' </summary>
    Public Overloads Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
        Dim iBytesRead As Integer = 0
        SyncLock SerialPortSyncLock
            Try
                Dim iBytesToRead As Integer
                With m_oSerialPort
                    If (bBuffer IsNot Nothing) AndAlso .IsOpen Then
                        iBytesToRead = .BytesToRead
                        If iBytesToRead > iLength Then
                            iBytesToRead = iLength
                        End If
                        If (iBytesToRead + iOffset) > bBuffer.Length Then
                            iBytesToRead = bBuffer.Length - iOffset
                        End If
                        If iBytesToRead > 0 Then
                            iBytesRead = .Read(bBuffer, iOffset, iBytesToRead)
                            ' A read consumes data, so the next comEvReceive compares against 0
                            ' and can fire even if the count returns to a value seen before.
                            m_iPrevBytesToRead = 0
                            If iBytesRead <> iBytesToRead Then
                                If iBytesRead > 0 Then
                                    ReDim Preserve bBuffer(iBytesRead - 1)
                                Else
                                    bBuffer = Nothing
                                End If
                            End If
                        End If
                    End If
                End With
            Catch ex As Exception
                iBytesRead = 0
            End Try
        End SyncLock
        Return iBytesRead
    End Function

    ''' <summary>
    ''' Takes up to InputLen bytes (all buffered when InputLen is 0) through Read, so it shares
    ''' Read's lock and clamping. Nothing is returned when the port is closed, nothing is buffered
    ''' or an exception occurs.
    ''' </summary>
    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            Dim oInputData As Object = Nothing
            Try
                Dim iBytesRead As Integer = 0, bBuffer As Byte() = Nothing
                Dim iBytesToRead As Integer
                With m_oSerialPort
                    If .IsOpen Then
                        iBytesToRead = .BytesToRead
                        If m_iInputLen > 0 AndAlso iBytesToRead > m_iInputLen Then
                            iBytesToRead = m_iInputLen
                        End If
                        If iBytesToRead > 0 Then
                            ReDim bBuffer(iBytesToRead - 1)
                            iBytesRead = Me.Read(bBuffer, 0, iBytesToRead)
                        End If
                    End If
                End With
                If iBytesRead > 0 Then
                    If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                        ' Read may return fewer bytes than BytesToRead reported, so the array is
                        ' trimmed to the bytes actually delivered before it is handed out.
                        If iBytesRead < bBuffer.Length Then ReDim Preserve bBuffer(iBytesRead - 1)
                        oInputData = bBuffer
                    Else
                        ' Text mode decodes only the bytes actually read. A multi-byte character
                        ' split across two reads decodes as two partial pieces.
                        oInputData = m_oEncode.GetString(bBuffer, 0, iBytesRead)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return oInputData
        End Get
    End Property

    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return m_iInputLen
        End Get
        Set(ByVal Value As Integer)
            m_iInputLen = Value
        End Set
    End Property

    Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_iInputMode
        End Get
        Set(ByVal Value As IMSComm.InputModeConstants)
            m_iInputMode = Value
        End Set
    End Property

    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return m_oSerialPort.DiscardNull
        End Get
        Set(ByVal Value As Boolean)
            m_oSerialPort.DiscardNull = Value
        End Set
    End Property

    ''' <summary>
    ''' BytesToWrite while open, 0 when closed. The setter acts only on 0, which discards pending
    ''' output.
    ''' </summary>
    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            With m_oSerialPort
                If .IsOpen Then
                    Return .BytesToWrite
                End If
            End With
            Return 0
        End Get
        Set(ByVal Value As Integer)
            SyncLock SerialPortSyncLock
                With m_oSerialPort
                    If .IsOpen AndAlso Value = 0 Then
                        .DiscardOutBuffer()
                    End If
                End With
            End SyncLock
        End Set
    End Property

    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return m_oSerialPort.WriteBufferSize
        End Get
        Set(ByVal Value As Integer)
            ' Same close, resize and reopen sequence as InBufferSize, but without a Try, so an
            ' exception here reaches the caller.
            SyncLock SerialPortSyncLock
                With m_oSerialPort
                    Dim bIsOpen = .IsOpen
                    If bIsOpen Then
                        .Close()
                    End If
                    .WriteBufferSize = Value
                    If bIsOpen Then
                        .Open()
                    End If
                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Clamps the length to the room after iOffset and returns the number of bytes passed to the
    ''' port. A timeout or other failure during Write is swallowed and reported as 0 bytes.
    ''' </summary>
    Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
        Dim iBytesWritten As Integer = 0
        SyncLock SerialPortSyncLock
            With m_oSerialPort
                If (bBuffer IsNot Nothing) AndAlso .IsOpen Then
                    Try
                        If (iLength + iOffset) > bBuffer.Length Then
                            iLength = bBuffer.Length - iOffset
                        End If
                        If iLength > 0 Then
                            .Write(bBuffer, iOffset, iLength)
                            iBytesWritten = iLength
                        End If
                    Catch ex As Exception
                        iBytesWritten = 0
                    End Try
                End If
            End With
        End SyncLock
        Return iBytesWritten
    End Function
    ''' <summary>
    ''' Converts the value to bytes by type. Strings use m_oEncode, a single Byte is sent as one
    ''' byte, and Int16, Int32 and Int64 use BitConverter in machine byte order; on a little-endian
    ''' machine Int16 258 is sent as 2, 1. Any other type, or a closed port, sends nothing, and
    ''' write errors are swallowed.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements IMSComm.Output
        Set(ByVal value As Object)
            Dim bData As Byte() = Nothing
            If TypeOf value Is Byte() Then
                bData = CType(value, Byte())
            ElseIf TypeOf value Is String Then
                bData = m_oEncode.GetBytes(CType(value, String))
            ElseIf TypeOf value Is Byte Then
                ReDim bData(0)
                bData(0) = CType(value, Byte)
            ElseIf TypeOf value Is Int16 Then
                bData = BitConverter.GetBytes(CType(value, Int16))
            ElseIf TypeOf value Is Int32 Then
                bData = BitConverter.GetBytes(CType(value, Int32))
            ElseIf TypeOf value Is Int64 Then
                bData = BitConverter.GetBytes(CType(value, Int64))
            End If
            SyncLock SerialPortSyncLock
                With m_oSerialPort
                    If (bData IsNot Nothing) AndAlso .IsOpen Then
                        Try
                            .Write(bData, 0, bData.Length)
                        Catch ex As Exception
                        End Try
                    End If
                End With
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the replacement byte as decimal text, such as "63". The setter parses
    ''' Value as a number, so it expects that same decimal form, and non-numeric text throws.
    ''' </summary>
    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            Return CStr(m_oSerialPort.ParityReplace)
        End Get
        Set(ByVal Value As String)
            m_oSerialPort.ParityReplace = CType(Value, Byte)
        End Set
    End Property

    ''' <summary>
    ''' Reads straight from the port, so a port that dropped underneath reads False even while
    ''' m_bIsPortOpen is still True.
    ''' </summary>
    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            Return m_oSerialPort.IsOpen
        End Get
        Set(ByVal value As Boolean)
            SyncLock SerialPortSyncLock
                Try
                    With m_oSerialPort
                        ' Any open or recorded-open port is closed first, even when value is True,
                        ' so setting True on an open port reopens it. The close also starts a
                        ' re-open delay for the port name.
                        If .IsOpen OrElse m_bIsPortOpen Then
                            .Close()
                            m_oPortDelayList.AddDelay(m_szCommPort, PortOpenDelay.RE_OPEN_DELAY)
                        End If
                        m_iPrevBytesToRead = 0
                        If value Then
                            .PortName = m_szCommPort
                            ' Both timeouts are in milliseconds. Reads and writes through the port
                            ' give up after 5 seconds, and Write reports that as 0 bytes.
                            .ReadTimeout = 5000
                            .WriteTimeout = 5000
                            ' Sleeps out whatever delay is pending for the name. Example: the
                            ' reopen right after the close above waits about 250 ms; a port
                            ' plugged in 300 ms ago waits about 1200 ms more.
                            m_oPortDelayList.WaitToTimeout(m_szCommPort)
                            .Open(3000)
                        End If
                        ' Reached only when nothing threw. Callers learn the outcome by reading
                        ' PortOpen, since the setter swallows every exception.
                        m_bIsPortOpen = .IsOpen
                    End With
                Catch ex As Exception
                End Try
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' 0 turns off comEvReceive. Any positive value is the byte count that must be buffered before
    ''' the event fires.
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
            Return m_oSerialPort.RtsEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oSerialPort.RtsEnable = Value
        End Set
    End Property
    Public Property Settings() As String Implements IMSComm.Settings
        Get
            ' Builds the "baud,parity,data,stop" form, such as "9600,N,8,1" for 9600 baud, no
            ' parity, 8 data bits and one stop bit. StopBits.None adds no stop field.
            Dim szSettings As New StringBuilder()
            Dim oSerialPort = m_oSerialPort
            szSettings.Append(oSerialPort.BaudRate)
            Select Case oSerialPort.Parity
                Case Parity.Even
                    szSettings.Append(",E,")
                Case Parity.Mark
                    szSettings.Append(",M,")
                Case Parity.None
                    szSettings.Append(",N,")
                Case Parity.Odd
                    szSettings.Append(",O,")
                Case Parity.Space
                    szSettings.Append(",S,")
            End Select
            szSettings.Append(oSerialPort.DataBits)
            Select Case oSerialPort.StopBits
                Case StopBits.One
                    szSettings.Append(",1")
                Case StopBits.OnePointFive
                    szSettings.Append(",1.5")
                Case StopBits.Two
                    szSettings.Append(",2")
            End Select
            Return szSettings.ToString()
        End Get
        Set(ByVal Value As String)
            ' Fields are classified by their value, not by position, so their order does not
            ' matter. Example: "9600,E,7,1" sets baud 9600, Even parity, 7 data bits and one stop
            ' bit. Empty or Nothing input changes nothing, and unrecognised text fields are
            ' ignored.
            SyncLock SerialPortSyncLock
                If (Value IsNot Nothing) AndAlso (Value.Length > 0) Then
                    Dim aszFields() As String = Split(Value, ",")
                    Dim dNum As Double
                    Dim iIndex As Integer
                    With m_oSerialPort
                        For iIndex = 0 To aszFields.Length - 1
                            If IsNumeric(aszFields(iIndex)) Then
                                dNum = Convert.ToDouble(aszFields(iIndex))
                                ' Doubling the value separates stop bits: 1 gives 2, 1.5 gives 3
                                ' and 2 gives 4. So any value from 1 up to, but not including, 2.5
                                ' always sets stop bits and can never be read as a baud rate or
                                ' data bits.
                                Select Case Int(dNum * 2)
                                    Case 2  ' 1 stop bit
                                        .StopBits = StopBits.One
                                    Case 3  ' 1.5 stop bit
                                        .StopBits = StopBits.OnePointFive
                                    Case 4  ' 2 stop bit
                                        .StopBits = StopBits.Two
                                    Case Else
                                        ' Remaining numbers from 4 to 8 are data bits. Every other
                                        ' number, such as 9600, becomes the baud rate.
                                        Select Case dNum
                                            Case 4 To 8
                                                .DataBits = CType(dNum, Byte)
                                            Case Else
                                                .BaudRate = CType(dNum, Integer)
                                        End Select
                                End Select
                            Else
                                ' Only the first letter counts, in any case, so "even" and "E"
                                ' both select Even parity.
                                Select Case Left(aszFields(iIndex).ToUpper, 1)
                                    Case "E"
                                        .Parity = Parity.Even
                                    Case "M"
                                        .Parity = Parity.Mark
                                    Case "N"
                                        .Parity = Parity.None
                                    Case "O"
                                        .Parity = Parity.Odd
                                    Case "S"
                                        .Parity = Parity.Space
                                End Select
                            End If
                        Next
                    End With
                End If
            End SyncLock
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

    ''' <summary>
    ''' Valid while an OnComm handler runs, because fireOnCommEvent stores the code just before
    ''' raising OnComm.
    ''' </summary>
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' True when the name parses as a prefix-plus-number inside the tracked range, such as "COM1"
    ''' to "COM256". It does not check whether the port exists.
    ''' </summary>
    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Dim bIsMyPort As Boolean = False
        If 0 <= m_oPortsExistStatus.ToPortNumber(szPortName) Then
            bIsMyPort = True
        End If
        Return bIsMyPort
    End Function
    ''' <summary>
    ''' Linear search by port number. Returns the list position, or -1 when absent.
    ''' </summary>
    Private Function FindPortInfo(ByVal oPortInfoList As List(Of PortInfo), ByVal iPortNumber As Integer) As Integer
        Dim iPortIndex As Integer = -1
        With oPortInfoList
            For iIndex = 0 To .Count - 1
                If iPortNumber = .Item(iIndex).PortNumber Then
                    iPortIndex = iIndex
                    Exit For
                End If
            Next
        End With
        Return iPortIndex
    End Function
    ''' <summary>
    ''' Builds a sorted list of serial ports from the registry. The NT branch walks every service's
    ''' Enum list of device instances. It keeps instances whose ClassGUID, Service or Class marks
    ''' them as ports, reads their PortName from Device Parameters, and derives a driver name with
    ''' an optional bus prefix. The 9x branch reads Config Manager data instead. Each port number is
    ''' kept once.
    ''' </summary>
    Private Function EnumCommPortInfoList() As List(Of PortInfo)
        Const GUID_DEVCLASS_PORTS As String = "{4D36E978-E325-11CE-BFC1-08002BE10318}"

        Dim oRegKey As RegistryKey = Nothing
        Dim oPortInfoList As New List(Of PortInfo)
        Dim iOSVersion As PlatformID = System.Environment.OSVersion.Platform
        Select Case iOSVersion
            Case PlatformID.Win32NT, PlatformID.Unix 'Windows NT/2000/XP/2003, and Mono's registry on Unix
                Dim oSubRegKey As RegistryKey = Nothing
                Dim aszServiceNames As String() = Nothing, aszIdParts As String()
                Dim iEnumCount As Integer, iEnumIndex As Integer
                Dim szDriver As String, szBusName As String, szMfg As String
                Dim szHardwareID As String, szRelativeDeviceId As String, szPortName As String, szDeviceInstanceName As String
                Dim iService As Integer, iDeviceIndex As Integer, iIndex As Integer, iInstance As Integer
                Dim iRelationship As Integer, bIsMatchService As Boolean

                ' Device instance names already handled. An instance listed under several services
                ' is processed only for the first one.
                Dim szDeviceInstanceNames As New List(Of String)
                oRegKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services")
                If oRegKey IsNot Nothing Then
                    Try
                        aszServiceNames = oRegKey.GetSubKeyNames
                    Catch ex As Exception

                    End Try
                    oRegKey.Close()
                End If
                If aszServiceNames Is Nothing Then
                    ' When the Services key cannot be listed, a fixed list of three service names
                    ' is scanned instead.
                    aszServiceNames = Split("serenum Ser2pl64 BTHMODEM", " ")
                End If
                For iService = 0 To UBound(aszServiceNames)
                    oRegKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & aszServiceNames(iService) & "\Enum")
                    If (oRegKey IsNot Nothing) Then
                        Try
                            ' A missing key or Count value gives 0, which skips the inner loop
                            ' entirely.
                            iEnumCount = oRegKey.GetValue("Count", 0)
                        Catch ex As Exception
                            iEnumCount = 0
                        End Try
                    Else
                        iEnumCount = 0
                    End If
                    szDriver = Nothing
                    For iEnumIndex = 0 To iEnumCount - 1
                        szDeviceInstanceName = oRegKey.GetValue(CStr(iEnumIndex))
                        oSubRegKey = Nothing
                        ' A duplicate instance leaves oSubRegKey as Nothing. The fields are then
                        ' reset below, the instance yields no port name and is skipped.
                        If (szDeviceInstanceNames.Count = 0) OrElse (szDeviceInstanceNames.IndexOf(szDeviceInstanceName) = -1) Then
                            szDeviceInstanceNames.Add(szDeviceInstanceName)
                            oSubRegKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\" & szDeviceInstanceName)
                        End If
                        szMfg = Nothing
                        szHardwareID = Nothing
                        szPortName = Nothing
                        If oSubRegKey IsNot Nothing Then
                            Try
                                If InStr(CStr(oSubRegKey.GetValue("ClassGUID")), GUID_DEVCLASS_PORTS, CompareMethod.Text) > 0 OrElse InStr(CStr(oSubRegKey.GetValue("Service")), "Serial", CompareMethod.Text) > 0 OrElse InStr(CStr(oSubRegKey.GetValue("Class")), "Ports", CompareMethod.Text) > 0 Then
                                    szMfg = oSubRegKey.GetValue("Mfg")
                                    ' On version 6 systems, a Mfg value that starts with "@" and
                                    ' contains ";" keeps only the text after the first ";".
                                    ' Example: "@a.inf;Maker" becomes "Maker".
                                    If Environment.OSVersion.Version.Major = 6 Then
                                        iIndex = InStr(szMfg, ";")
                                        If (iIndex > 0) AndAlso (Left(szMfg, 1) = "@") Then
                                            szMfg = Mid(szMfg, iIndex + 1)
                                        End If
                                    End If
                                    ' HardwareID is a multi-string value. If it holds another
                                    ' type, the cast throws and the catch clears szPortName, so
                                    ' that device is skipped.
                                    szHardwareID = Join(CType(oSubRegKey.GetValue("HardwareID"), String()), Chr(0))
                                    szDriver = Trim(oSubRegKey.GetValue("Service"))
                                    oSubRegKey.Close()
                                    ' If the Device Parameters key is missing, GetValue on Nothing
                                    ' throws, and the catch skips the device, since no port name
                                    ' is recorded.
                                    oSubRegKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\" & szDeviceInstanceName & "\Device Parameters")
                                    szPortName = oSubRegKey.GetValue("PortName")
                                    oSubRegKey.Close()
                                    oSubRegKey = Nothing
                                End If
                            Catch ex As Exception
                                szPortName = Nothing
                            End Try
                            ' Closes the key if an exception left it open.
                            If oSubRegKey IsNot Nothing Then oSubRegKey.Close()
                        End If
                        ' Only names beginning with upper-case "COM" count as ports. Other port
                        ' names, such as printer ports, are ignored.
                        If (szPortName IsNot Nothing) AndAlso szPortName.StartsWith("COM") Then
                            ' When the device was found through the first service, or carries no
                            ' Service value, the driver name is taken from the part before the
                            ' first "\". The hardware ID is tried first, then the instance name
                            ' unless it is a ROOT instance. If neither has such a part, the whole
                            ' hardware ID is used.
                            If (iService = 0) OrElse (szDriver Is Nothing) OrElse (Len(szDriver) = 0) Then
                                iIndex = InStr(szHardwareID, "\")
                                If iIndex > 1 Then
                                    szDriver = Left(szHardwareID, iIndex - 1)
                                Else
                                    iIndex = InStr(szDeviceInstanceName, "\")
                                    If iIndex > 1 AndAlso InStr(szDeviceInstanceName, "ROOT\", CompareMethod.Text) = 0 Then
                                        szDriver = Left(szDeviceInstanceName, iIndex - 1)
                                    Else
                                        szDriver = szHardwareID
                                    End If
                                End If

                                ' Looks up the driver's own Enum list to find the bus it sits on.
                                ' A missing key or Count gives 0 entries, and the driver name is
                                ' then kept unchanged.
                                oSubRegKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & szDriver & "\Enum")
                                If (oSubRegKey IsNot Nothing) Then
                                    Try
                                        iInstance = oSubRegKey.GetValue("Count", 0)
                                    Catch ex As Exception
                                        iInstance = 0
                                    End Try
                                Else
                                    iInstance = 0
                                End If
                                bIsMatchService = False
                                szBusName = Nothing
                                For iDeviceIndex = 0 To iInstance - 1
                                    ''SYSTEM\CurrentControlSet\Enum\PCI\xxxxServiceNameGUID\Device Parameters
                                    'serenum -> SYSTEM\CurrentControlSet\Services\serenum\Enum\0\PCI\CC_0700&MI_02\8&71FE83E&0&0002
                                    'serenum -> SYSTEM\CurrentControlSet\Services\serenum\Enum\0\FTDIBUS\VID_0000&PID_6001+A303S7M2A\0000
                                    szRelativeDeviceId = oSubRegKey.GetValue(CStr(iDeviceIndex))
                                    ' Each entry has the form "BUS\rest". An entry matches when
                                    ' rest occurs in this device's instance name. Otherwise rest
                                    ' is cut at its first "\" and, if it comes earlier, its first
                                    ' "&", and every piece must occur in the instance name.
                                    ' Example: "BUS\A&B\C" gives the pieces "A", "B" and "C".
                                    iIndex = InStr(szRelativeDeviceId, "\")
                                    If iIndex > 1 Then
                                        szBusName = Left(szRelativeDeviceId, iIndex - 1)
                                        szRelativeDeviceId = Mid(szRelativeDeviceId, iIndex + 1)
                                        If (InStr(szDeviceInstanceName, szRelativeDeviceId, CompareMethod.Text) > 0) Then
                                            bIsMatchService = True
                                        Else
                                            iRelationship = InStr(szRelativeDeviceId, "\")
                                            iIndex = InStr(szRelativeDeviceId, "&")
                                            If iRelationship > 0 Then
                                                ' Mid assignment overwrites a single character with
                                                ' NUL, so the Split below breaks the id only at
                                                ' these marked places.
                                                Mid(szRelativeDeviceId, iRelationship) = Chr(0)
                                                If (iIndex > 0) And (iIndex > iRelationship) Then
                                                    iIndex = 0
                                                End If
                                            End If
                                            If (iIndex > 0) Then
                                                Mid(szRelativeDeviceId, iIndex) = Chr(0)
                                            End If
                                            aszIdParts = Split(szRelativeDeviceId, Chr(0))
                                            If (aszIdParts.Length > 0) Then

                                                bIsMatchService = True
                                                For iIndex = 0 To aszIdParts.Length - 1
                                                    If (InStr(szDeviceInstanceName, aszIdParts(iIndex), CompareMethod.Text) = 0) Then
                                                        bIsMatchService = False
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            aszIdParts = Nothing
                                        End If
                                    End If
                                    ' The first matching entry ends the search. Its bus becomes a
                                    ' prefix unless it equals the driver name. Example: bus "BUS"
                                    ' and driver "drv" give "BUS.drv".
                                    If (bIsMatchService) AndAlso (szBusName.Length > 0) Then
                                        If szBusName = szDriver Then
                                            Exit For
                                        Else
                                            szDriver = szBusName & "." & szDriver
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            If oSubRegKey IsNot Nothing Then oSubRegKey.Close()
                            oSubRegKey = Nothing
                            If (szPortName IsNot Nothing) AndAlso (szPortName.StartsWith("COM")) Then
                                ' Takes the digits after "COM" as the port number. Example:
                                ' "COM12" gives 12.
                                iInstance = CType(Mid(szPortName, 4), Integer)
                            Else
                                iInstance = 0
                            End If

                            ' The first device reporting a given port number wins. Later devices
                            ' claiming the same number are dropped.
                            If FindPortInfo(oPortInfoList, iInstance) = -1 Then
                                Dim oPortInfo As New PortInfo(iInstance, szPortName, szMfg, szDriver, szHardwareID)
                                oPortInfoList.Add(oPortInfo)
                                oPortInfo = Nothing
                            End If
                        End If
                    Next iEnumIndex
                    If oRegKey IsNot Nothing Then oRegKey.Close()
                Next iService
                aszServiceNames = Nothing
            ' First pass collects every USB hardware key into one NUL-separated string. Second
            ' pass examines each Config Manager entry: it keeps Ports-class devices, reads
            ' PortName and Mfg, and falls back to the instance path (without a leading "ROOT\")
            ' when HardwareID is missing.
            Case PlatformID.Win32S, PlatformID.Win32Windows 'Windows 95/98/Me
                Dim szClassNames As String
                Dim oEnumKey As RegistryKey
                Dim aszEnumKeys As String()
                Dim iDevice As Integer, iInstance As Integer
                Dim iIndex As Integer, iIndex2 As Integer
                Dim szInstancePath As String, szInstanceName As String, szDeviceInstanceName As String
                Dim szMfg As String, szHardwareID As String, szPortName As String
                Dim oUSBClassNames As New StringBuilder()
                oEnumKey = Registry.DynData.OpenSubKey("Config Manager\Enum")
                aszEnumKeys = oEnumKey.GetSubKeyNames()
                oEnumKey = Nothing
                For iDevice = 0 To aszEnumKeys.Length - 1
                    oEnumKey = Registry.DynData.OpenSubKey("Config Manager\Enum\" & aszEnumKeys(iDevice))
                    Try
                        szInstancePath = oEnumKey.GetValue("HardWareKey")
                        If InStr(szInstancePath, "USB\", CompareMethod.Text) > 0 Then
                            oUSBClassNames.Append(Chr(0) & szInstancePath)
                        End If
                        oEnumKey = Nothing
                    Catch ex As Exception
                    End Try
                Next iDevice
                If oUSBClassNames IsNot Nothing Then
                    szClassNames = oUSBClassNames.ToString()
                Else
                    szClassNames = Nothing
                End If
                oUSBClassNames = Nothing
                For iDevice = 0 To aszEnumKeys.Length - 1
                    Try
                        oEnumKey = Registry.DynData.OpenSubKey("Config Manager\Enum\" & aszEnumKeys(iDevice))
                        szInstancePath = oEnumKey.GetValue("HardWareKey")
                    Catch ex As Exception
                        szInstancePath = Nothing
                    End Try
                    oEnumKey = Nothing

                    szMfg = Nothing
                    szHardwareID = Nothing
                    szPortName = Nothing
                    If (szInstancePath IsNot Nothing) AndAlso (szInstancePath.Length > 0) Then
                        oEnumKey = Registry.LocalMachine.OpenSubKey("Enum\" & szInstancePath)
                        If oEnumKey IsNot Nothing Then
                            If InStr(CStr(oEnumKey.GetValue("Class")), "Ports", CompareMethod.Text) > 0 Then
                                Try
                                    szPortName = oEnumKey.GetValue("PortName")
                                    szMfg = oEnumKey.GetValue("Mfg")
                                Catch ex As Exception

                                End Try
                                Try
                                    szHardwareID = oEnumKey.GetValue("HardwareID")
                                Catch ex As Exception
                                    szHardwareID = Nothing
                                End Try
                                If szHardwareID Is Nothing Then
                                    If InStr(szInstancePath, "ROOT\", CompareMethod.Text) = 1 Then
                                        szHardwareID = Mid(szInstancePath, 6)
                                    Else
                                        szHardwareID = szInstancePath
                                    End If
                                End If
                            End If
                        End If
                        oEnumKey = Nothing
                    End If
                    If (szPortName IsNot Nothing) AndAlso szPortName.StartsWith("COM") Then
                        ' The instance name is the first path segment of the hardware ID, else of
                        ' the instance path, else the whole hardware ID.
                        iIndex = InStr(szHardwareID, "\")
                        If iIndex > 1 Then
                            szInstanceName = Left(szHardwareID, iIndex - 1)
                        Else
                            iIndex = InStr(szInstancePath, "\")
                            If iIndex > 1 Then
                                szInstanceName = Left(szInstancePath, iIndex - 1)
                            Else
                                szInstanceName = szHardwareID
                            End If
                        End If

                        If (szInstanceName IsNot Nothing) OrElse (StrComp(szInstanceName, "USB", CompareMethod.Text) <> 0) Then
                            iIndex = InStr(szInstancePath, "\")
                            szDeviceInstanceName = Nothing
                            ' Cuts a device id from just after the first "\" up to four characters
                            ' past "PID_", with the first "+" turned into "&". Example:
                            ' "BUS\VID_1111+PID_2222\0" gives "VID_1111&PID_2222". If that id
                            ' appears among the USB keys, the instance name gets a "USB." prefix.
                            If iIndex > 0 Then
                                iIndex2 = InStr(szInstancePath, "PID_", CompareMethod.Text)
                                If iIndex2 > 0 Then
                                    iIndex2 = iIndex2 + 8
                                End If
                                If iIndex2 > iIndex Then
                                    szDeviceInstanceName = Mid(szInstancePath, iIndex + 1, iIndex2 - iIndex - 1)
                                    iIndex = InStr(szDeviceInstanceName, "+")
                                    If iIndex > 0 Then
                                        Mid(szDeviceInstanceName, iIndex, 1) = "&"
                                    End If
                                End If
                            End If
                            If (szDeviceInstanceName IsNot Nothing) AndAlso (szDeviceInstanceName.Length > 0) AndAlso (szClassNames IsNot Nothing) AndAlso (InStr(szClassNames, szDeviceInstanceName, CompareMethod.Text) > 0) Then
                                szInstanceName = "USB." & szInstanceName
                            End If
                        End If
                        If (szPortName IsNot Nothing) AndAlso (szPortName.StartsWith("COM")) Then
                            iInstance = CType(Mid(szPortName, 4), Integer)
                        Else
                            iInstance = 0
                        End If
                        If FindPortInfo(oPortInfoList, iInstance) = -1 Then
                            Dim oPortInfo As New PortInfo(iInstance, szPortName, szMfg, szInstanceName, szHardwareID)
                            oPortInfoList.Add(oPortInfo)
                            oPortInfo = Nothing
                        End If
                    End If
                Next
                aszEnumKeys = Nothing
        End Select

        ' Sorts ascending by PortNumber in place. Each position receives the smallest remaining
        ' item by swapping. Example: 3,1,2 becomes 1,3,2 after the first position and 1,2,3 after
        ' the second.
        With oPortInfoList
            Dim iCount As Integer = .Count
            If iCount > 0 Then
                Dim iIndex1 As Integer, iIndex2 As Integer
                Dim oPortInfoTemp As PortInfo
                For iIndex1 = 0 To iCount - 2
                    oPortInfoTemp = .Item(iIndex1)
                    For iIndex2 = iIndex1 + 1 To iCount - 1
                        If oPortInfoTemp.PortNumber > .Item(iIndex2).PortNumber Then
                            .Item(iIndex1) = .Item(iIndex2)
                            .Item(iIndex2) = oPortInfoTemp
                            oPortInfoTemp = .Item(iIndex1)
                        End If
                    Next
                Next
            End If
        End With
        ' Tells the next EnumCommPort(0) that the cache is already fresh.
        m_bSkipListPorts = True
        Return oPortInfoList
    End Function
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Sub CheckCommPortsChanged(ByVal bIsPostEvent As Boolean)
        Dim oPortsExistStatus As New PortsExistStatus()
        Dim oPortInfoList = EnumCommPortInfoList()
        Dim szPortName As String
        For Each oPortInfo In oPortInfoList
            ' The fresh bitmap holds only what this scan found. The removal pass below compares
            ' against it.
            oPortsExistStatus.SetPortExistStatus(oPortInfo.PortNumber, True)
            If m_oPortsExistStatus.SetPortExistStatus(oPortInfo.PortNumber, True) AndAlso bIsPostEvent Then
                szPortName = oPortInfo.PortName
                m_oPortDelayList.AddDelay(szPortName, PortOpenDelay.NEW_PORT_DELAY)
                PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, IMSComm.CommPortEventConstants.comEvPlugin, szPortName)
            End If
        Next

        ' This is the same object as m_oPortsExistStatus, not a copy, so clearing bits through it
        ' updates the stored presence directly.
        Dim oPortsExistStatusOld As PortsExistStatus = m_oPortsExistStatus
        Dim iPortNumber As Integer
        Dim eStatusEvent As IMSComm.CommPortEventConstants
        For iPortNumber = oPortsExistStatusOld.MinPortNumber To oPortsExistStatusOld.MaxPortNumber
            If oPortsExistStatusOld.IsPortExist(iPortNumber) AndAlso (Not oPortsExistStatus.IsPortExist(iPortNumber)) Then
                ' The enum's zero value is posted when the vanished port is not held open by this
                ' instance.
                eStatusEvent = Nothing
                szPortName = m_oPortsExistStatus.PortNamePrefix & CType(iPortNumber, String)
                If PortOpen OrElse m_bIsPortOpen Then
                    If CommPort = szPortName Then
                        ' Goes through the PortOpen setter, which closes the port, clears
                        ' m_bIsPortOpen and starts the re-open delay.
                        PortOpen = False
                        eStatusEvent = IMSComm.CommPortEventConstants.comEvRemoveClosed
                    End If
                End If
                ' The removal event fires only if the bit really changed. A DeviceChange notice
                ' that already cleared the bit causes no second event.
                If oPortsExistStatusOld.SetPortExistStatus(iPortNumber, False) AndAlso bIsPostEvent Then
                    PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, eStatusEvent, szPortName)
                End If
            End If
        Next


        SyncLock m_oPortInfoList
            With m_oPortInfoList
                .Clear()
                If 0 < oPortInfoList.Count Then
                    .AddRange(oPortInfoList)
                End If
            End With
        End SyncLock
    End Sub
    ''' <summary>
    ''' Rescans the registry and replaces the cached list, then returns its count. Unlike
    ''' CheckCommPortsChanged, it neither updates the presence bitmap nor posts events.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        Dim iCommPortNumber As Integer = 0
        Dim oPortInfoList = EnumCommPortInfoList()
        SyncLock m_oPortInfoList
            With m_oPortInfoList
                .Clear()
                If 0 < oPortInfoList.Count Then
                    .AddRange(oPortInfoList)
                End If

                iCommPortNumber = .Count
            End With
        End SyncLock
        Return iCommPortNumber
    End Function
    ''' <summary>
    ''' Index is a position in the sorted cache, not a COM number. With COM1 and COM3 present, index
    ''' 1 gives COM3. Out-of-range positions give Nothing.
    ''' </summary>
    Private Function GetPortInfo(ByVal Index As Integer) As PortInfo
        Dim oPortInfo As PortInfo = Nothing
        SyncLock m_oPortInfoList
            With m_oPortInfoList
                If (Index >= 0) AndAlso (Index < .Count) Then
                    oPortInfo = .Item(Index)
                End If
            End With
        End SyncLock
        Return oPortInfo
    End Function
    ''' <summary>
    ''' Numeric text is treated as a position, like the Integer overload. Any other text is compared
    ''' exactly against each PortName, case included.
    ''' </summary>
    Private Function GetPortInfo(ByVal Index As String) As PortInfo
        Dim oPortInfo As PortInfo = Nothing
        If Index IsNot Nothing Then
            Dim iIndex As Integer
            If IsNumeric(Index) Then
                If Integer.TryParse(Index, iIndex) Then
                    SyncLock m_oPortInfoList
                        With m_oPortInfoList
                            If (iIndex >= 0) AndAlso (iIndex < .Count) Then
                                oPortInfo = .Item(iIndex)
                            End If
                        End With
                    End SyncLock
                End If
            Else
                SyncLock m_oPortInfoList
                    With m_oPortInfoList
                        For iIndex = 0 To .Count - 1
                            If .Item(iIndex).PortName = Index Then
                                oPortInfo = .Item(iIndex)
                            End If
                        Next
                    End With
                End SyncLock
            End If
        End If
        Return oPortInfo
    End Function
    Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
        Dim oPortInfo As PortInfo = Nothing
        Dim szPortName As String = Nothing
        ' Index 0 starts an enumeration and rescans, unless a scan just ran. The flag is then
        ' cleared, so the next enumeration that starts at 0 rescans. Example: n =
        ' NumberOfCommPorts() followed by EnumCommPort(0 To n-1) performs one scan.
        If Index = 0 Then
            If Not m_bSkipListPorts Then
                NumberOfCommPorts()
            End If
            m_bSkipListPorts = False
        End If
        oPortInfo = GetPortInfo(Index)
        If oPortInfo IsNot Nothing Then
            szPortName = oPortInfo.PortName
        End If
        Return szPortName
    End Function

    ''' <summary>
    ''' Returns the cached PortClass for a position. Unlike EnumCommPort, it never rescans.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Dim oPortInfo As PortInfo = Nothing
        Dim szPortClass As String = Nothing
        oPortInfo = GetPortInfo(Index)
        If oPortInfo IsNot Nothing Then
            szPortClass = oPortInfo.PortClass
        End If
        Return szPortClass
    End Function
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim oPortInfo As PortInfo = Nothing
        Dim szPortClass As String = Nothing
        oPortInfo = GetPortInfo(Index)
        If oPortInfo IsNot Nothing Then
            szPortClass = oPortInfo.PortClass
        End If
        Return szPortClass
    End Function
    ''' <summary>
    ''' Posts a message so OnComm is raised from m_oWinMsg_WindowProc rather than on the serial
    ''' port's event thread.
    ''' </summary>
    Private Sub PostCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
        Dim oMsg As New Message
        oMsg.HWnd = m_oWinMsg.hWnd
        ' WM_GNET_EVENT tags comm events carrying the event code in WParam. m_oWinMsg_WindowProc
        ' tests for it.
        oMsg.Msg = WinMsgMgr.WM_GNET_EVENT
        oMsg.WParam = New IntPtr(CInt(iCommEvent))
        m_oWinMsg.PostMessage(oMsg)
    End Sub
    ''' <summary>
    ''' SerialPort raises this on a worker thread. Only comEvReceive events that already meet
    ''' RThreshold are posted, and exceptions such as those from a port closed meanwhile are
    ''' swallowed.
    ''' </summary>
    Private Sub m_oSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles m_oSerialPort.DataReceived
        Try
            Dim oSerialPort = DirectCast(sender, SerialPort)
            If (m_iRThreshold > 0) AndAlso (oSerialPort.BytesToRead >= m_iRThreshold) Then
                Me.PostCommEvent(IMSComm.CommEventConstants.comEvReceive)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps each serial error kind to its comm event. SerialError kinds not listed post nothing.
    ''' </summary>
    Private Sub m_oSerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles m_oSerialPort.ErrorReceived
        Select Case e.EventType
            Case SerialError.Frame
                Me.PostCommEvent(IMSComm.CommEventConstants.comEventFrame)
            Case SerialError.Overrun
                Me.PostCommEvent(IMSComm.CommEventConstants.comEventOverrun)
            Case SerialError.RXOver
                Me.PostCommEvent(IMSComm.CommEventConstants.comEventRxOver)
            Case SerialError.RXParity
                Me.PostCommEvent(IMSComm.CommEventConstants.comEventRxParity)
            Case SerialError.TXFull
                Me.PostCommEvent(IMSComm.CommEventConstants.comEventTxFull)
        End Select
    End Sub

    ''' <summary>
    ''' Maps modem line changes to comm events. A break change (SerialPinChange.Break) has no case
    ''' here and posts nothing.
    ''' </summary>
    Private Sub m_oSerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles m_oSerialPort.PinChanged
        Select Case e.EventType
            Case SerialPinChange.CDChanged
                Me.PostCommEvent(IMSComm.CommEventConstants.comEvCD)
            Case SerialPinChange.CtsChanged
                Me.PostCommEvent(IMSComm.CommEventConstants.comEvCTS)
            Case SerialPinChange.DsrChanged
                Me.PostCommEvent(IMSComm.CommEventConstants.comEvDSR)
            Case SerialPinChange.Ring
                Me.PostCommEvent(IMSComm.CommEventConstants.comEvRing)
        End Select
    End Sub


    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal szEventParam As String)
        Dim oMsg As Message
        oMsg.HWnd = m_oWinMsg.hWnd
        ' WM_GNET_POST_EVENT tags port events carrying a PostEventArgs in LParam.
        ' m_oWinMsg_WindowProc tests for it.
        oMsg.Msg = WinMsgMgr.WM_GNET_POST_EVENT
        ' GetIUnknownForObject takes a COM reference that keeps the PostEventArgs alive while
        ' the message sits in the queue. WindowProc gives it back with Marshal.Release, so
        ' every WM_GNET_POST_EVENT message posted must be released exactly once.
        oMsg.LParam = Marshal.GetIUnknownForObject(New PostEventArgs(iEvent, iEventParam, szEventParam))
        m_oWinMsg.PostMessage(oMsg)
    End Sub
    ''' <summary>
    ''' Posts an event that has only an integer parameter; the text parameter is Nothing.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer)
        PostEvent(iEvent, iEventParam, Nothing)
    End Sub
    ''' <summary>
    ''' Posts an event that has only a text parameter; -1 is passed as its integer.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As String)
        PostEvent(iEvent, -1, iEventParam)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub m_oWinMsg_DeviceChange(ByVal szDevice As String, ByVal iAction As WinMsgMgr.DeviceChangeConstants) Handles m_oWinMsg.DeviceChange
        Dim szPortName As String, eStatusEvent As IMSComm.CommPortEventConstants
        If Mid(szDevice, 1, 3) = "COM" Then
            szPortName = szDevice.Replace(":", "")
            If iAction = WinMsgMgr.DeviceChangeConstants.DBT_DEVICEARRIVAL Then
                ' Only a real change fires comEvPlugin. A port already recorded by the registry
                ' rescan produces no second event.
                If m_oPortsExistStatus.SetPortExistStatus(szPortName, True) Then
                    m_oPortDelayList.AddDelay(szPortName, PortOpenDelay.NEW_PORT_DELAY)
                    PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, IMSComm.CommPortEventConstants.comEvPlugin, szPortName)
                End If
            ElseIf iAction = WinMsgMgr.DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE Then
                ' eStatusEvent keeps its default zero value unless the removed port is the one
                ' open here.
                If PortOpen OrElse m_bIsPortOpen Then
                    If CommPort = szPortName Then
                        PortOpen = False
                        eStatusEvent = IMSComm.CommPortEventConstants.comEvRemoveClosed
                    End If
                End If
                If m_oPortsExistStatus.SetPortExistStatus(szPortName, False) Then
                    PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, eStatusEvent, szPortName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Tick disables the timer first, so each burst of node changes produces exactly one
    ''' rescan. Exceptions from the scan are swallowed.
    ''' </summary>
    Private Sub m_oTimerDeviceNodeCheck_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oTimerDeviceNodeCheck.Tick
        If (m_oTimerDeviceNodeCheck IsNot Nothing) Then
            m_oTimerDeviceNodeCheck.Enabled = False
        End If
        Try 'for comm port hang, kill exception
            CheckCommPortsChanged(True)
        Catch ex As Exception

        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub m_oWinMsg_DeviceNodesChange() Handles m_oWinMsg.DeviceNodesChange
        If (m_oTimerDeviceNodeCheck Is Nothing) Then
            m_oTimerDeviceNodeCheck = New Timer()
        End If
        With m_oTimerDeviceNodeCheck
            .Enabled = False
            .Interval = 500
            .Enabled = True
        End With
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As Message) Handles m_oWinMsg.WindowProc
        If oMsg.Msg = WinMsgMgr.WM_GNET_EVENT Then
            fireOnCommEvent(CType(oMsg.WParam.ToInt32(), IMSComm.CommEventConstants))
        ElseIf oMsg.Msg = WinMsgMgr.WM_GNET_POST_EVENT Then
            ' Recovers the PostEventArgs from the reference taken in PostEvent. Handler exceptions
            ' are caught, so the Release below always runs for this message.
            Dim oPostEventArgs As PostEventArgs = CType(Marshal.GetObjectForIUnknown(oMsg.LParam), PostEventArgs)
            Try
                With oPostEventArgs
                    Select Case .PostEvent
                        Case PostEventArgs.PostEventConstants.OnPortEvent
                            RaiseEvent OnPort(Me, CType(.EventParam, IMSComm.CommPortEventConstants), .EventParamText)
                        Case PostEventArgs.PostEventConstants.OnCommEvent
                            Me.fireOnCommEvent(CType(.EventParam, IMSComm.CommEventConstants))
                    End Select
                End With
            Catch ex As Exception
            End Try
            Marshal.Release(oMsg.LParam)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub fireOnCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
        SyncLock m_iCommEventList
            m_iCommEventList.Add(iCommEvent)
        End SyncLock
        Dim bIsFire As Boolean = False
        SyncLock m_iCommEventList
            If Not m_bIsFireOnCommEvent Then
                m_bIsFireOnCommEvent = True
                bIsFire = True
            End If
        End SyncLock
        If bIsFire Then
            Try
                While m_iCommEventList.Count > 0
                    SyncLock m_iCommEventList
                        iCommEvent = m_iCommEventList(0)
                        m_iCommEventList.RemoveAt(0)
                    End SyncLock

                    ' A receive event fires only when the buffered count changed since the last
                    ' check and meets RThreshold. Example with RThreshold 4: 2 bytes record 2 and
                    ' raise nothing; 5 bytes raise OnComm; another receive event at 5 is dropped
                    ' until a Read resets the count.
                    If iCommEvent = IMSComm.CommEventConstants.comEvReceive Then
                        If m_iRThreshold > 0 Then
                            Dim iBytesToRead As Integer
                            Try
                                iBytesToRead = m_oSerialPort.BytesToRead
                            Catch ex As Exception
                                iBytesToRead = 0
                            End Try
                            If m_iPrevBytesToRead <> iBytesToRead Then
                                m_iPrevBytesToRead = iBytesToRead
                                If iBytesToRead >= m_iRThreshold Then
                                    Try
                                        m_iCommEvent = iCommEvent
                                        RaiseEvent OnComm(Me)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    Else
                        ' A framing error closes and reopens an open port under the port lock
                        ' before OnComm is raised. This reopen does not wait on the open-delay
                        ' list.
                        If iCommEvent = IMSComm.CommEventConstants.comEventFrame Then
                            SyncLock SerialPortSyncLock
                                With m_oSerialPort
                                    If .IsOpen Then
                                        .Close()
                                        .Open()
                                    End If
                                End With
                            End SyncLock
                        End If
                        Try
                            m_iCommEvent = iCommEvent
                            RaiseEvent OnComm(Me)
                        Catch ex As Exception
                        End Try
                    End If
                End While
            Catch ex As Exception
            End Try
            ' Clears the flag even when the loop exits through an exception, so later events can
            ' start a new drain.
            SyncLock m_iCommEventList
                m_bIsFireOnCommEvent = False
            End SyncLock
        End If
    End Sub

End Class
