' Wraps one of several IMSComm serial drivers, forwards the port properties to the current one,
' and parses every received byte into SOH frames with a CRC-16, STX lines ending in CR, or general
' data kept for Read, Input and InBufferCount. Bytes reach doDataReceive from a reader thread,
' from the driver's receive event and from command wait loops. QueryEx and SendGNetCMD send a
' frame under one lock, then pump messages until the parser flags a reply, a timeout or Cancel.
' Most parser results are queued by PostEvent and raised from the WinMsgMgr window procedure.
' Register, record, clock and address helpers wrap QueryEx.
Option Explicit On

Imports System.Text
Imports System.Threading
Imports System.Threading.Thread

''' <summary>
'''GNetPlus Layer Send Command Package Format:
'''SOH ADDR FUNC PARAM-LENGTH PARAMS CHECKSUM H CHECKSUM L
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode()>
Friend Class GNetPlus
    Inherits System.ComponentModel.Component
    Implements IMSComm
    ''' <summary>
    ''' GNetPlus Error Codes
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GNetErrorConstants
        ''' <summary>
        ''' The values 0 to 61 and 224 to 239 are the names a NAK reply's error code is matched
        ''' against. QueryEx masks that code with ErrorCodeLength and casts it without any check, so
        ''' LastErrorCode can hold a number that has no name here. The values from &amp;H200 up are
        ''' set by this class itself for a closed port, a timeout, lost bytes, a bad size, a
        ''' checksum failure, a busy command and a cancel.
        ''' </summary>
        IDS_MF_ERR_OK = 0 '操作成功 
        IDS_MF_ERR_CRCNZ = 1
        IDS_MF_ERR_CRC = 2
        IDS_MF_ERR_EMPTY = 3
        IDS_MF_ERR_AUTH = 4
        IDS_MF_ERR_PTY = 5
        IDS_MF_ERR_CODE = 6
        IDS_MF_ERR_UNKNOWN = 7
        IDS_MF_ERR_SERNR = 8
        IDS_MF_ERR_KEY = 9
        IDS_MF_ERR_NOAUTH = 10
        IDS_MF_ERR_BITCOUNT = 11
        IDS_MF_ERR_BYTECOUNT = 12
        IDS_MF_ERR_IDLE = 13
        IDS_MF_ERR_TRANSFER = 14
        IDS_MF_ERR_WRITE = 15
        IDS_MF_ERR_INCR = 16
        IDS_MF_ERR_DECR = 17
        IDS_MF_ERR_READ = 18
        IDS_MF_ERR_ORVERFLOW = 19
        IDS_MF_ERR_POLLING = 20
        IDS_MF_ERR_FRAMING = 21
        IDS_MF_ERR_ACCESS = 22
        IDS_MF_ERR_UNKNOWNCMD = 23
        IDS_MF_ERR_COLLISION = 24
        IDS_MF_ERR_INIT = 25
        IDS_MF_ERR_INTERFACE = 26
        IDS_MF_ERR_TIMEOUT = 27
        IDS_MF_ERR_NOBIT = 28
        IDS_MF_ERR_MFUNKNOWN = 29
        IDS_MF_ERR_QUIT = 30
        IDS_MF_ERR_NOTAG = 31
        IDS_MF_ERR_CHKFAILED = 32
        IDS_MF_ERR_COMP = 33
        IDS_MF_ERR_RXBUFOVER = 34
        IDS_MF_ERR_SENDNR = 35
        IDS_MF_ERR_TXBUFOVER = 36
        IDS_MF_ERR_BAUDRATE = 37
        IDS_MF_ERR_BAUD_REQ = 38
        IDS_MF_ERR_PARAM = 39
        IDS_MF_ERR_BREAK = 40
        IDS_MF_ERR_NY_IMP = 41
        IDS_MF_ERR_NORC500 = 42
        IDS_MF_ERR_RC500NOTAUTH = 43
        IDS_MF_ERR_DESMODE = 44
        IDS_MF_ERR_HOSTAUTH = 45
        IDS_MF_ERR_LOADMODE = 46
        IDS_MF_ERR_DESKEY = 47
        IDS_MF_ERR_KEYLOAD = 48
        IDS_MF_ERR_FIFOBUF = 49
        IDS_MF_ERR_ADDRESS = 50
        IDS_MF_ERR_DES_KEYLOAD = 51
        IDS_MF_ERR_SEL_CNT = 52
        IDS_MF_ERR_TESTMODE = 53
        IDS_MF_ERR_TEST = 54
        IDS_MF_ERR_TIMEOUTCOUNT = 55
        IDS_MF_ERR_CMDABORT = 56
        IDS_MF_ERR_INVALID_BASE = 57
        IDS_MF_ERR_RC500_RESET = 58
        IDS_MF_ERR_WRONG_VALUE = 59
        IDS_MF_ERR_VALUE = 60
        IDS_MF_ERR_SAK = 61
        IDS_MF_ERR_DENY = 224
        IDS_MF_ERR_ILLEGAL = 228
        IDS_MF_ERR_OVERRUN = 230
        IDS_MF_ERR_CRC_ERROR = 231
        IDS_MF_ERR_OUTOFMEM = 237
        IDS_MF_ERR_OUTOFRANGE = 238
        IDS_MF_ERR_UNKNOWN_ERROR = 239

        IDS_GNET_ERR_UNKNOWN = &H200       '0x0200, "致命的未知錯誤" 
        IDS_GNET_ERR_PORTCLOSE = &H201     '0x0201, "端口未打開"
        IDS_GNET_ERR_TIMEOUT = &H202       '0x0202, "等待下位機 Reply 逾時"
        IDS_GNET_ERR_LOSTBYTE = &H203      '0x0203, "接收數據不全 RC500 丟字節,返回0"
        IDS_GNET_ERR_OUTOFSIZE = &H204     '0x0204, "要求數據長度溢出 "
        IDS_GNET_ERR_GNETCHKERR = &H205    '0x0205, "GNetPlus 校驗求和錯誤"
        IDS_GNET_ERR_WAITCMDDONE = &H206   '0x0206, "請等候命令完成之後再發送命令"
        IDS_GNET_ERR_USERCANCEL = &H207    '0x0207, "用戶取消操作"
    End Enum
    ''' <summary>
    ''' Flags that choose which frame types doDataReceive parses while no command is waiting.
    ''' GNetPlus enables SOH frames, GNet enables STX lines, and Both is the default. A running
    ''' QueryEx or SendGNetCMD turns on its own type whatever this setting is. With None, every
    ''' received byte is also copied to the general receive buffer.
    ''' </summary>
    Public Enum GNetEventConstants
        GNetEvent_None = &H0
        GNetEvent_GNetPlus = &H1
        GNetEvent_GNet = &H2
        GNetEvent_Both = GNetEvent_GNetPlus Or GNetEvent_GNet
    End Enum
    ''' <summary>
    ''' Direction tag passed with OnMonitor: output means bytes this class wrote, input means bytes
    ''' read from the driver.
    ''' </summary>
    Public Enum CommMonitorEventConstants
        comEvOutput = 0
        comEvInput = 1
    End Enum
    ''' <summary>
    ''' Bit flags set through CommMonitorType or IsMonitor. RAW reports every byte written or read,
    ''' GNetPlus reports whole SOH frames and GNet reports whole STX lines. The values combine with
    ''' Or and are tested with And.
    ''' </summary>
    Public Enum CommMonitorTypeConstants
        comMonitorNone = &H0
        comMonitorRAW = &H1  'Monitor RAW Data
        comMonitorGNetPlus = &H2
        comMonitorGNet = &H4
        comMonitorAll = comMonitorRAW Or comMonitorGNetPlus Or comMonitorGNet
    End Enum

    ''' <summary>
    ''' GNetPlus Read Write  Memory Data Type
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GNetDataTypeConstants
        gnetByte = 0         ' 數據是一個字節
        gnetByteArray = 1    ' 數據是一個字節數組
        gnetString = 2       ' 數據是一個字符串
    End Enum

    ''' <summary>
    ''' Raised with False when this class closes a port that was open, and with True after a
    ''' successful open. It is raised on the caller's thread, not through the event queue.
    ''' </summary>
    Public Delegate Sub OnPortOpenHandler(ByVal sender As Object, ByVal bIsPortOpened As Boolean)
    ''' <summary>
    ''' Receives the text of an STX line that arrived while no SendGNetCMD was waiting for one.
    ''' </summary>
    Public Delegate Sub OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As String)
    ''' <summary>
    ''' Called directly by whichever thread is parsing, for an SOH reply frame that arrives outside
    ''' QueryEx. Setting Handled keeps the frame out of the general buffer and out of the reply
    ''' list.
    ''' </summary>
    Public Delegate Sub OnReplyWithoutQueryHandler(ByVal sender As Object, ByVal e As OnReplyWithoutQueryArgs)
    ''' <summary>
    ''' Receives the start byte (SOH or STX) followed by the bytes of a frame the parser abandoned.
    ''' The cause is a CRC mismatch, a repeated STX, or an idle gap of GNetTimeout.
    ''' </summary>
    Public Delegate Sub OnGNetErrorHandler(ByVal sender As Object, ByVal bBuffer As Byte())

    ''' <summary>
    ''' .NET FrameWork Event(s) Define
    ''' </summary>
    ''' <param name = "sender">
    ''' Event Invoker(GNetPlus class instance)
    ''' </param>
    ''' <remarks></remarks>
    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
    Public Event OnPortOpen As OnPortOpenHandler
    Public Event OnGNetEvent As OnGNetEventHandler
    ''' <summary>
    ''' Raised for a valid SOH frame whose function byte equals GNetPlusEventCode, with the frame's
    ''' address and its data bytes. Such frames are not counted as a query reply.
    ''' </summary>
    Public Event OnGNetPlus(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer As Byte())
    Public Event OnReplyWithoutQuery As OnReplyWithoutQueryHandler
    Public Event OnGNetPlusError As OnGNetErrorHandler
    Public Event OnGNetError As OnGNetErrorHandler
    ''' <summary>
    ''' Raised with the bytes that were written (output) or read (input), tagged with the monitor
    ''' type that matched.
    ''' </summary>
    Public Event OnMonitor(ByVal sender As Object, ByVal iType As CommMonitorTypeConstants, ByVal iEvent As CommMonitorEventConstants, ByVal bBuffer As Byte())

    ''' <summary>
    ''' GNetPlus Current Device Address
    ''' </summary>
    ''' <remarks></remarks>
    Public CurrentAddress As Byte = &H0

    ''' <summary>
    ''' GNetPlug Query ReSend Command Time
    ''' </summary>
    ''' <remarks>
    ''' Default Value = 1, Minimum Value = 1
    ''' </remarks>
    Public GNetRetry As Integer = 1

    ''' <summary>
    ''' Outcome of the last command, read through LastErrorCode. QueryEx resets it to OK on entry,
    ''' and the reply helpers and CheckLostByte overwrite it. The parser does not set it, so it
    ''' describes whichever call on any thread ran last.
    ''' </summary>
    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK
    ''' <summary>
    ''' Function byte that marks an unsolicited event frame. GNetPlusEventCode refuses ACK and NAK
    ''' for it, so replies stay recognisable.
    ''' </summary>
    Private m_bGNetPlusEventCode As Byte = GNET_EVN
    ''' <summary>
    ''' Bit 0 is set while QueryEx waits and bit 1 while SendGNetCMD waits. doDataReceive reads them
    ''' to parse that frame type even when GNetEvent excludes it. QueryEx refuses to start while bit
    ''' 0 is set.
    ''' </summary>
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None
    ''' <summary>
    ''' Tick count at the end of the last parsed batch. A new batch that starts GNetTimeout ms or
    ''' more after it abandons any half-built frame.
    ''' </summary>
    Private m_iLastReceivedTicks As Integer = Environment.TickCount
    ''' <summary>
    ''' Counts commands in progress, including nested ones run during message pumping and callers
    ''' still waiting for the command lock. GNetBusy reports whether it is nonzero.
    ''' </summary>
    Private m_iBusy As Integer = 0
    Private WithEvents m_oWinMsg As New WinMsgMgr
    ''' <summary>
    ''' Largest data block that GetRegister and SetRegister put in one frame. Opening the port
    ''' resets it to 255, and Polling replaces it with the size the device reports.
    ''' </summary>
    Private m_iMaxPackageDataSize As Integer = GNETPLUS_PACKAGE_MAX_DATA_SIZE
    Private m_oPortInfoList As New List(Of PortInfo)
    ''' <summary>
    ''' Tick count of the last NumberOfCommPorts scan. The EnumCommPort methods use it to avoid
    ''' rescanning within 100 ms.
    ''' </summary>
    Private m_iPortListTickCount As Integer
    ''' <summary>
    ''' Set while SendGNetCMD runs, so a second call on the same thread reached through DoEvents
    ''' returns Nothing instead of sending.
    ''' </summary>
    Private m_bIsSendCMD As Boolean
    Public CommMonitorType As CommMonitorTypeConstants = CommMonitorTypeConstants.comMonitorNone
    ''' <summary>
    ''' Set by the driver's framing-error event. QueryEx clears it before each attempt and stops
    ''' waiting as soon as it turns True, so a garbled line moves on to the next retry early.
    ''' </summary>
    Private m_bIsFrameError As Boolean
    ''' <summary>
    ''' GNetPlus Layer Command Codes
    ''' </summary>
    ''' <remarks></remarks>
    Private Const GNET_SOH As Byte = &H1
    Private Const GNET_STX As Byte = &H2
    Private Const GNET_CR As Byte = &HD
    Private Const GNET_ACK As Byte = &H6
    Private Const GNET_NAK As Byte = &H15
    Private Const GNET_EVN As Byte = &H12

    ''' <summary>
    ''' Limits for the SOH length byte. 255 is the largest count one byte can hold, 16 is the floor
    ''' that MaxPackageDataSize accepts, and 128 is the block size used when the device reports
    ''' none.
    ''' </summary>
    Public Const GNETPLUS_PACKAGE_MAX_DATA_SIZE As Integer = &HFF
    Public Const GNETPLUS_PACKAGE_MIN_DATA_SIZE As Integer = &H10
    Private Const GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE As Integer = &H80

    ''' <summary>
    ''' Offsets into a received SOH frame, which is stored without its SOH byte: address 0, function
    ''' 1, length 2, data from 3. HEADER_SIZE counts the five non-data bytes (address, function,
    ''' length and two CRC bytes), so a frame with n data bytes is complete at n + 5 bytes.
    ''' </summary>
    Friend Const GNETPACKAGE_ADDR As Integer = 0
    Friend Const GNETPACKAGE_FUNCTION As Integer = 1
    Friend Const GNETPACKAGE_LENGTH As Integer = 2
    Friend Const GNETPACKAGE_DATA As Integer = 3
    Friend Const GNETPACKAGE_HEADER_SIZE As Integer = 5
    ''' <summary>
    ''' Pause in milliseconds between QueryEx attempts.
    ''' </summary>
    Private Const POST_EVENT_RETRY_DELAY As Integer = 50

    Private Const GNETTIME_SECOND As Integer = 0
    Private Const GNETTIME_MINUTE As Integer = 1
    Private Const GNETTIME_HOUR As Integer = 2
    Private Const GNETTIME_DAYOFWEEK As Integer = 3
    Private Const GNETTIME_DAY As Integer = 4
    Private Const GNETTIME_MONTH As Integer = 5
    Private Const GNETTIME_YEAR As Integer = 6

    ''' <summary>
    ''' General data: bytes that belong to no frame, plus stray replies nobody handled and the start
    ''' bytes of abandoned frames. Read, Input and InBufferCount take their bytes from here.
    ''' </summary>
    Private m_oRxBuffer As New ByteBuffer
    ''' <summary>
    ''' Bytes of the SOH frame or STX line being assembled, without its start byte. doDataReceive is
    ''' the only code that writes to it.
    ''' </summary>
    Private m_oGNetBuffer As New GNetBuffer
    ''' <summary>
    ''' Data part of the last checked QueryEx reply, or the whole value after GetRegister. The
    ''' GetReplyValue overloads decode from here.
    ''' </summary>
    Private m_oGNetPlusReply As New ByteBuffer
    ''' <summary>
    ''' Every non-event reply frame received since the last QueryEx began, capped at 1024 entries.
    ''' It has its own lock because the reader thread adds to it.
    ''' </summary>
    Private m_oGNetPlusReplys As New List(Of GNetBuffer)
    ''' <summary>
    ''' Holds the last complete frame of one layer. IsReceived is the flag that wait loops poll. For
    ''' SOH frames IsCheckSum means the CRC was verified; for STX lines SendGNetCMD sets it to
    ''' request a checksum check, and the parser leaves it True only if that check passed.
    ''' </summary>
    Private Class GNetPackage
        Public IsReceived As Boolean
        Public IsCheckSum As Boolean
        Public Package As New GNetBuffer
    End Class
    Private m_tGNetPlus As New GNetPackage
    Private m_tGNet As New GNetPackage

    ''' <summary>
    ''' Driver used for all I/O. Because it is WithEvents, its OnComm goes to m_oMSComm_OnComm, and
    ''' assigning another driver in CommPort moves that hookup along with it. The object is also the
    ''' lock shared by the reader thread and doDataReceive.
    ''' </summary>
    Private WithEvents m_oMSComm As IMSComm
    ''' <summary>
    ''' All drivers known to this instance, at most one per runtime type. It is also the lock that
    ''' serialises QueryEx and SendGNetCMD.
    ''' </summary>
    Private m_oMSCommList As New List(Of IMSComm)
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' One delegate instance is attached to the OnPort event of every driver added, so port events
    ''' from any driver, current or not, are queued.
    ''' </summary>
    Private ReadOnly m_oOnPortHandler As IMSComm.OnPortEventHandler = AddressOf m_oMSComms_OnPort
    ''' <summary>
    ''' Set when the last PortOpen = True request left the port closed, and reset by every PortOpen
    ''' assignment.
    ''' </summary>
    Private m_bIsOpenPortError As Boolean = False
    ''' <summary>
    ''' Wait limit for SendGNetCMD. doDataReceive restarts it on each STX data byte, so a long line
    ''' keeps the wait open.
    ''' </summary>
    Private m_oSendGNetCmdTimeout As New Timeout

    ''' <summary>
    ''' CRC-16 parameters: the register is preset to &amp;HFFFF, and the reflected polynomial
    ''' &amp;HA001 is used while shifting right one bit per step.
    ''' </summary>
    Private Const CRC_PRESET As Integer = &HFFFF
    Private Const CRC_POLYNOM As Integer = &HA001

    ''' <summary>
    ''' Chooses which frame types are parsed while no command waits; see GNetEventConstants.
    ''' </summary>
    Public GNetEvent As GNetEventConstants = GNetEventConstants.GNetEvent_Both
    ''' <summary>
    ''' Milliseconds. It is the default wait for a query or line reply, the upper bound of
    ''' WaitReceiveEmpty, and the idle gap after which a half-built frame is abandoned.
    ''' </summary>
    Public GNetTimeout As Integer = 1000
    ''' <summary>
    ''' Milliseconds of line silence awaited after a successful command before the lock is released.
    ''' A value of 0 skips that wait.
    ''' </summary>
    Public HalfDuplexTimeout As Integer = 0
    ''' <summary>
    ''' Encoding for String parameters and string register values. On the .NET Framework,
    ''' Encoding.Default is the system's ANSI code page.
    ''' </summary>
    Private m_oEncoding As System.Text.Encoding = System.Text.Encoding.Default
    ''' <summary>
    ''' Exception caught by the last Write, Output or QueryEx; these calls clear it when they start.
    ''' </summary>
    Private m_oLastError As Exception
    ''' <summary>
    ''' Comm event that CommEvent reports. It is nonzero only while fireOnCommEvent is raising
    ''' OnComm.
    ''' </summary>
    Private m_iCommEvent As IMSComm.CommEventConstants = 0

    ''' <summary>
    ''' Joins the process id and the managed thread id with a dot, for example "4120.7".
    ''' </summary>
    Protected Function GetCurrentProccessThreadID() As String
        Return CStr(Process.GetCurrentProcess.Id) & "." & CStr(Thread.CurrentThread.ManagedThreadId)
    End Function

    <DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Delegates to the ParamArray constructor with no drivers, which installs a default MSComm
        ' before the container is involved.
        Me.New()
        '
        'Required by the Windows.Forms Component Designer
        '
        If container Is Nothing Then
            Exit Sub
        End If
        ' Adding this component to the designer container lets the container dispose it, and
        ' disposing closes the port.
        container.Add(Me)

    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Closing the port first stops the reader thread and raises OnPortOpen(False) if the
            ' port was open. Any failure is ignored so the base dispose still runs.
            Me.PortOpen = False
        Catch ex As Exception
        End Try

        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container

    End Sub

    <DebuggerNonUserCode()>
    Public Sub New(ByVal ParamArray oMSComms() As IMSComm)
        ' Null entries are skipped. AddMSComm drops duplicates and any second driver of a type
        ' already present. The first driver accepted becomes current.
        If oMSComms IsNot Nothing Then
            For Each oMSComm As IMSComm In oMSComms
                If oMSComm IsNot Nothing Then
                    AddMSComm(oMSComm)
                End If
            Next
        End If

        ' When no usable driver was given, a default MSComm is added, so m_oMSComm is set once
        ' construction ends.
        If m_oMSCommList.Count = 0 Then
            AddMSComm(New MSComm)
        End If

    End Sub

    Public Sub Cancel()
        ' Only raises a flag that the wait loops of QueryEx and SendGNetCMD check between polls.
        ' Both commands clear the flag when they start, so a Cancel issued before a command begins
        ' does not affect it.
        m_bIsCancel = True
    End Sub

    Public ReadOnly Property LastErrorCode As GNetErrorConstants
        Get
            Return m_iGNetErrorCode
        End Get
    End Property

#Region "MSComm Interface Fuction"
#Region "ICVComm Event"
    '   OLE_COMM_VB_TRANSFER_UNKNOWN            = 0,
    '   OLE_COMM_VB_TRANSFER_COMM_ERROR        = 1,
    '   OLE_COMM_VB_TRANSFER_CD_CHANGE         = 2,
    '   OLE_COMM_VB_TRANSFER_CTS_CHANGE        = 3,
    '   OLE_COMM_VB_TRANSFER_DSR_CHANGE        = 4,
    '   OLE_COMM_VB_TRANSFER_RECEIVE           = 5,
    '   OLE_COMM_VB_TRANSFER_RING              = 6,
    '   OLE_COMM_VB_TRANSFER_EVSEND            = 7
    <DebuggerNonUserCode()>
    Private Sub m_oMSComm_OnComm(ByVal sender As Object) Handles m_oMSComm.OnComm
        ' The event is read once so every branch acts on the same value.
        Dim iCommEvent As IMSComm.CommEventConstants = m_oMSComm.CommEvent
        Select Case iCommEvent
            Case IMSComm.CommEventConstants.comEvReceive
                ' When a reader thread exists, its wait handle is set and that thread parses the
                ' data. Otherwise the data is parsed here, on the driver's event thread.
                If m_oReceiveThreadWait IsNot Nothing Then
                    ReceiveThreadWaitSet()
                Else
                    OnDataReceive()
                End If

            Case IMSComm.CommEventConstants.comEventFrame
                ' Marks the framing error for QueryEx's wait loop before passing the event on.
                m_bIsFrameError = True
                fireOnCommEvent(iCommEvent)

            Case Else
                fireOnCommEvent(iCommEvent)
        End Select
    End Sub
#End Region

#Region "ICVCommEx Event"
    Private Sub m_oMSComms_OnPort(sender As Object, iAction As IMSComm.CommPortEventConstants, CommPort As String)
        ' Add and remove notices from any driver pass through the event queue. OnPort is then
        ' raised from the window procedure, with the action as an Integer and the port name as
        ' text.
        PostEvent(PostEventArgs.PostEventConstants.OnPortEvent, CType(iAction, Integer), CommPort)
    End Sub
#End Region

#Region "ICVComm Property Methods"


    Public Sub AddMSComm(ByVal oMSComm As IMSComm)
        If oMSComm Is Nothing Then
            Exit Sub
        End If
        With m_oMSCommList
            ' Adding the same instance a second time is ignored.
            If .Contains(oMSComm) = True Then
                Exit Sub
            End If

            Dim bIsBreak As Boolean = False
            Dim oMSCommTypes As Type
            oMSCommTypes = oMSComm.GetType

            ' A driver whose runtime type equals one already in the list is rejected, so at most
            ' one driver per type is kept. For example, a second MSComm is dropped even though it
            ' is a different object.
            For i As Integer = 0 To .Count - 1
                bIsBreak = oMSCommTypes.Equals(.Item(i).GetType)
                If bIsBreak = True Then
                    Exit For
                End If
            Next

            If bIsBreak = True Then
                Exit Sub
            End If

            .Add(oMSComm)
            ' Port notices are watched on every accepted driver, not only on the current one.
            AddHandler oMSComm.OnPort, m_oOnPortHandler
            ' Only the first accepted driver becomes current here; CommPort selects among drivers
            ' later.
            If m_oMSComm Is Nothing Then
                m_oMSComm = oMSComm
            End If

        End With
    End Sub

    Public ReadOnly Property MSCommCount As Integer
        Get
            Return m_oMSCommList.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing instead of throwing when Index is outside 0 to MSCommCount - 1.
    ''' </summary>
    Default Public ReadOnly Property MSComm(ByVal Index As Integer) As IMSComm
        Get
            MSComm = Nothing
            If Index >= 0 AndAlso Index < m_oMSCommList.Count Then
                MSComm = m_oMSCommList.Item(Index)
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentMSComm As IMSComm
        Get
            Return m_oMSComm
        End Get
    End Property

    Public Property Break As Boolean Implements IMSComm.Break
        Get
            Return m_oMSComm.Break
        End Get
        Set(ByVal bValue As Boolean)
            m_oMSComm.Break = bValue
        End Set
    End Property

    Public ReadOnly Property CDHolding As Boolean Implements IMSComm.CDHolding
        Get
            Return m_oMSComm.CDHolding
        End Get
    End Property

    Public ReadOnly Property CommEvent As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            ' Returns the value that fireOnCommEvent sets for the length of an OnComm raise, so a
            ' handler reading CommEvent sees the event being raised.
            Return m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' Alias of CommPort.
    ''' </summary>
    Public Property PortName As String
        Get
            Return Me.CommPort
        End Get
        Set(value As String)
            Me.CommPort = value
        End Set
    End Property

    ''' <summary>
    ''' Collects letters and digits until any other character appears, stopping at a digit that
    ''' comes before any letter, and returns all collected letters followed by all collected digits.
    ''' A name containing a colon is returned unchanged. For example, "COM12 (USB)" gives "COM12",
    ''' while "3COM" and "COM" give Nothing because the letters or the digits are missing.
    ''' </summary>
    Private Function FilterPortName(ByVal szPortName As String) As String
        If szPortName Is Nothing Then
            Return Nothing
        End If
        Dim iColonIndex As Integer = szPortName.IndexOf(":"c)
        If iColonIndex >= 0 Then
            Return szPortName
        End If

        Dim oPortName As New StringBuilder, oPortNumber As New StringBuilder
        For i As Integer = 0 To szPortName.Length - 1
            Dim ch As Char = szPortName.Chars(i)
            If Char.IsNumber(ch) = True Then
                If oPortName.Length <= 0 Then
                    Exit For
                End If
                oPortNumber.Append(ch)
            ElseIf Char.IsLetter(ch) = True Then
                oPortName.Append(ch)
            Else
                Exit For
            End If
        Next
        FilterPortName = Nothing
        If oPortName.Length > 0 AndAlso oPortNumber.Length > 0 Then
            With oPortName
                .Append(oPortNumber)
                FilterPortName = .ToString
            End With
        End If
    End Function

    Public Property CommPort As String Implements IMSComm.CommPort
        Get
            Dim szCommPort As String = Nothing
            If m_oMSComm IsNot Nothing Then
                szCommPort = m_oMSComm.CommPort
            End If
            Return szCommPort
        End Get
        Set(ByVal szValue As String)
            ' With no driver there is nothing to configure.
            If m_oMSComm Is Nothing Then
                Exit Property
            End If

            Dim iIndex As Integer
            Dim szPortName As String
            ' If the current driver does not claim the filtered name, it is closed, with
            ' OnPortOpen(False) and a 250 ms pause when it was open. The first driver that claims
            ' the name then becomes current; if no driver claims it, the current one stays.
            szPortName = FilterPortName(szValue)
            With m_oMSComm
                If .IsMyCommPort(szPortName) = False Then
                    If .PortOpen = True Then
                        .PortOpen = False
                        Try
                            RaiseEvent OnPortOpen(Me, False)
                        Catch ex As Exception
                        End Try
                        Sleep(250)
                    End If

                    For iIndex = 0 To m_oMSCommList.Count - 1
                        If m_oMSCommList.Item(iIndex).IsMyCommPort(szPortName) = True Then
                            m_oMSComm = m_oMSCommList.Item(iIndex)
                            Exit For
                        End If
                    Next
                End If
            End With

            With m_oMSComm
                ' The driver receives the caller's text when it accepts that text as is, and the
                ' filtered name otherwise.
                If .IsMyCommPort(szValue) = False Then
                    szValue = szPortName
                End If
                .CommPort = szValue
            End With
        End Set
    End Property

    Public ReadOnly Property CTSHolding As Boolean Implements IMSComm.CTSHolding
        Get
            Return m_oMSComm.CTSHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding As Boolean Implements IMSComm.DSRHolding
        Get
            Return m_oMSComm.DSRHolding
        End Get
    End Property

    ''' <summary>
    ''' Cached values for DTREnable and the HandShaking, InputLen, InputMode, buffer size,
    ''' RTSEnable, Settings and threshold properties below. PortOpen = True writes all of them to
    ''' the current driver, so values set earlier survive a driver switch made by CommPort.
    ''' </summary>
    Private m_bIsDTREnable As Boolean
    Public Property DTREnable As Boolean Implements IMSComm.DTREnable
        Get
            Return m_oMSComm.DTREnable
        End Get
        Set(ByVal bValue As Boolean)
            m_bIsDTREnable = bValue
            m_oMSComm.DTREnable = bValue
        End Set
    End Property

    Public Property EOFEnable As Boolean Implements IMSComm.EOFEnable

        Set(ByVal bValue As Boolean)
            m_oMSComm.EOFEnable = bValue
        End Set
        Get
            Return m_oMSComm.EOFEnable
        End Get
    End Property

    Private m_iHandShaking As IMSComm.HandshakeConstants = IMSComm.HandshakeConstants.comNone
    Public Property HandShaking As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return m_oMSComm.HandShaking
        End Get
        Set(ByVal iValue As IMSComm.HandshakeConstants)
            m_iHandShaking = iValue
            m_oMSComm.HandShaking = iValue
        End Set
    End Property

    ''' <summary>
    ''' Reading first pulls anything waiting in the driver through the parser. The count then covers
    ''' only general data and excludes bytes that belonged to frames.
    ''' </summary>
    Public Property InBufferCount As Integer Implements IMSComm.InBufferCount
        Get
            With m_oMSComm
                If .PortOpen AndAlso .InBufferCount > 0 Then
                    OnDataReceive()
                End If
            End With
            Return m_oRxBuffer.Size
        End Get
        Set(ByVal iValue As Integer)
            ' Only 0 is acted on, clearing the driver's input and the general data.
            If iValue = 0 Then
                m_oMSComm.InBufferCount = 0
                m_oRxBuffer.Clear()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also caps the general buffer in doDataReceive, which raises any value below 4096 to 4096.
    ''' </summary>
    Private m_iInBufferSize As Integer = 10 * 1024
    Public Property InBufferSize As Integer Implements IMSComm.InBufferSize
        Get
            Return m_oMSComm.InBufferSize
        End Get
        Set(ByVal iValue As Integer)
            m_iInBufferSize = iValue
            m_oMSComm.InBufferSize = iValue
        End Set
    End Property

    ''' <summary>
    ''' Pulls pending driver bytes through the parser, then takes up to iLength general bytes into
    ''' bBuffer at iOffset, limited by the space left in the array. For example, with 10 bytes
    ''' waiting, iLength 4, iOffset 2 and a 5-byte array, the size becomes 4, then 3 because 4 + 2
    ''' &gt; 5.
    ''' </summary>
    Public Function Read(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
        m_oLastError = Nothing

        With m_oMSComm
            If .PortOpen AndAlso .InBufferCount > 0 Then
                OnDataReceive()
            End If
        End With

        Read = 0
        Dim iSize As Integer = m_oRxBuffer.Size
        If iSize > iLength Then iSize = iLength
        If iSize + iOffset > bBuffer.Length Then iSize = bBuffer.Length - iOffset
        If iSize > 0 Then Read = m_oRxBuffer.Take(bBuffer, iOffset, iSize)
    End Function


    ''' <summary>
    ''' Cached InputLen. A value of 0 makes Input return everything buffered; a positive value caps
    ''' each read.
    ''' </summary>
    Private m_iInputLen As Integer = 0
    Public ReadOnly Property Input As Object Implements IMSComm.Input
        Get
            Dim bInput As Byte() = Nothing, oInput As Object = Nothing
            With m_oMSComm
                If .PortOpen AndAlso .InBufferCount > 0 Then
                    OnDataReceive()
                End If
            End With

            ' For example, with 100 bytes buffered and InputLen 16, Input returns 16 bytes and
            ' leaves 84.
            Dim iSize As Integer = m_oRxBuffer.Size
            If iSize > 0 AndAlso m_iInputLen > 0 AndAlso iSize > m_iInputLen Then
                iSize = m_iInputLen
            End If

            If iSize > 0 Then
                ReDim bInput(iSize - 1)
                Read(bInput, 0, iSize)
            End If


            ' Text mode decodes with Encoding.Default rather than m_oEncoding, and returns an
            ' empty string when nothing was buffered. In that case binary mode returns Nothing.
            If InputMode = IMSComm.InputModeConstants.comInputModeText Then
                oInput = System.Text.Encoding.Default.GetString(If(bInput, New Byte() {}))
            Else
                oInput = bInput
            End If

            Return oInput
        End Get
    End Property

    Public Property InputLen As Integer Implements IMSComm.InputLen
        Get
            Return m_oMSComm.InputLen
        End Get
        Set(ByVal iValue As Integer)
            m_iInputLen = iValue
            m_oMSComm.InputLen = iValue
        End Set
    End Property

    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
    Public Property InputMode As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_oMSComm.InputMode
        End Get
        Set(ByVal iInputMode As IMSComm.InputModeConstants)
            m_iInputMode = iInputMode
            m_oMSComm.InputMode = iInputMode
        End Set
    End Property

    Public Property NullDiscard As Boolean Implements IMSComm.NullDiscard
        Get
            Return m_oMSComm.NullDiscard
        End Get
        Set(ByVal bValue As Boolean)
            m_oMSComm.NullDiscard = bValue
        End Set
    End Property

    Public Property OutBufferCount As Integer Implements IMSComm.OutBufferCount
        Get
            Return m_oMSComm.OutBufferCount
        End Get
        Set(ByVal iValue As Integer)
            m_oMSComm.OutBufferCount = iValue
        End Set
    End Property

    Private m_iOutBufferSize As Integer = 10 * 1024
    Public Property OutBufferSize As Integer Implements IMSComm.OutBufferSize
        Get
            Return m_oMSComm.OutBufferSize
        End Get
        Set(ByVal iValue As Integer)
            m_iOutBufferSize = iValue
            m_oMSComm.OutBufferSize = iValue
        End Set
    End Property

    ''' <summary>
    ''' Copies the requested slice before passing it to the driver, and cuts the length to what the
    ''' array holds from iOffset. Nothing is written when the port is closed or the slice is empty,
    ''' and Write then returns 0.
    ''' </summary>
    Public Function Write(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
        Dim bOutput As Byte()
        m_oLastError = Nothing
        Write = 0

        If m_oMSComm Is Nothing OrElse m_oMSComm.PortOpen = False Then
            Exit Function
        End If

        If bBuffer Is Nothing Then
            Exit Function
        End If

        If iLength + iOffset > bBuffer.Length Then
            iLength = bBuffer.Length - iOffset
        End If

        If iLength <= 0 Then
            Exit Function
        End If

        ReDim bOutput(iLength - 1)
        Array.Copy(bBuffer, iOffset, bOutput, 0, iLength)
        Try
            Write = m_oMSComm.Write(bOutput, 0, iLength)
            'Monitor for RAW RS232
            If Write > 0 Then
                If (CommMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                    ' When the driver accepted fewer bytes, the monitor copy is shortened to
                    ' match; for example, 5 of 8 bytes gives a 5-byte array.
                    If Write < iLength Then ReDim Preserve bOutput(Write - 1)
                    RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bOutput)
                End If
            End If
        Catch ex As Exception
            ' Driver exceptions are stored here instead of being thrown.
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
            m_oLastError = ex
        End Try
    End Function

    ''' <summary>
    ''' Accepts a Byte array, a String encoded with m_oEncoding, or a single Byte; any other type is
    ''' silently ignored. Unlike Write, it sets IDS_GNET_ERR_PORTCLOSE when the port is closed.
    ''' </summary>
    Public WriteOnly Property Output As Object Implements IMSComm.Output
        Set(ByVal oValue As Object)
            Dim oOutput() As Byte = Nothing, bIsConvert As Boolean = True
            m_oLastError = Nothing

            If m_oMSComm Is Nothing OrElse m_oMSComm.PortOpen = False Then
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                Exit Property
            End If

            Try
                If TypeOf oValue Is Byte() Then
                    oOutput = CType(oValue, Byte())
                ElseIf TypeOf oValue Is String Then
                    oOutput = m_oEncoding.GetBytes(CStr(oValue))
                ElseIf TypeOf oValue Is Byte Then
                    ReDim oOutput(0)
                    oOutput(0) = CByte(oValue)
                Else
                    bIsConvert = False
                End If

                If bIsConvert = True Then
                    m_oMSComm.Output = oOutput
                    ' The raw monitor gets the same array that was handed to the driver. When a
                    ' Byte array was passed, that is the caller's own array.
                    If (CommMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                        RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, oOutput)
                    End If
                End If
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try

        End Set
    End Property

    Public Property ParityReplace As String Implements IMSComm.ParityReplace
        Get
            Return m_oMSComm.ParityReplace
        End Get

        Set(ByVal szValue As String)
            m_oMSComm.ParityReplace = szValue
        End Set
    End Property

    ''' <summary>
    ''' Every assignment first stops the reader thread, drops queued events, clears general data and
    ''' closes the driver, so setting True on an open port reopens it.
    ''' </summary>
    Public Property PortOpen As Boolean Implements IMSComm.PortOpen
        Get
            Dim bIsPortOpened As Boolean
            If m_oMSComm IsNot Nothing Then
                bIsPortOpened = m_oMSComm.PortOpen
            End If
            Return bIsPortOpened

        End Get
        Set(ByVal bIsOpen As Boolean)
            Dim bIsPortOpened As Boolean

            m_bIsOpenPortError = False
            ReceiveThreadDestroy()
            If m_oPostEventList IsNot Nothing Then
                m_oPostEventList.Clear()
            End If
            If m_oRxBuffer IsNot Nothing Then
                m_oRxBuffer.Clear()
            End If

            If m_oMSComm Is Nothing Then
                Exit Property
            End If

            With m_oMSComm
                bIsPortOpened = .PortOpen
                .PortOpen = False
                ' OnPortOpen(False) is reported only when the port had actually been open.
                If bIsPortOpened = True Then
                    Try
                        RaiseEvent OnPortOpen(Me, False)
                    Catch ex As Exception
                    End Try
                End If

                m_oRxBuffer.Clear()

                If bIsOpen = True Then
                    ' A fresh connection forgets any block size that Polling learned.
                    m_iMaxPackageDataSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE

                    ' The cached values go to the driver before it opens, so a driver chosen by
                    ' CommPort inherits the caller's configuration.
                    .DTREnable = m_bIsDTREnable
                    .RTSEnable = m_bIsRTSEnable
                    .HandShaking = m_iHandShaking
                    .InputLen = m_iInputLen
                    .InputMode = m_iInputMode
                    .InBufferSize = m_iInBufferSize
                    .OutBufferSize = m_iOutBufferSize
                    .Settings = m_szSettings
                    .RThreshold = m_iRThreshold
                    .SThreshold = m_iSThreshold
                    ' Stale driver buffers are emptied before the port opens.
                    .InBufferCount = 0
                    .OutBufferCount = 0

                    .PortOpen = True
                    Dim bIsOpened As Boolean = .PortOpen
                    If bIsOpened = True Then
                        ' The reader thread starts only after the driver reports the port open. On
                        ' failure, IsOpenPortError becomes True and no event is raised.
                        ReceiveThreadCreate()
                        Try
                            RaiseEvent OnPortOpen(Me, True)
                        Catch ex As Exception
                        End Try
                    Else
                        m_bIsOpenPortError = True
                    End If
                End If
            End With

        End Set
    End Property

    ''' <summary>
    ''' True when the last request to open left the port closed.
    ''' </summary>
    Public ReadOnly Property IsOpenPortError As Boolean
        Get
            Return m_bIsOpenPortError
        End Get
    End Property

    Private m_iRThreshold As Integer = 1
    Public Property RThreshold As Integer Implements IMSComm.RThreshold
        Get
            Return m_oMSComm.RThreshold
        End Get
        Set(ByVal iValue As Integer)
            m_iRThreshold = iValue
            m_oMSComm.RThreshold = iValue
        End Set
    End Property

    Private m_bIsRTSEnable As Boolean
    Public Property RTSEnable As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_oMSComm.RTSEnable
        End Get
        Set(ByVal bValue As Boolean)
            m_bIsRTSEnable = bValue
            m_oMSComm.RTSEnable = bValue
        End Set
    End Property

    ''' <summary>
    ''' Default line settings, in the driver's Settings string format.
    ''' </summary>
    Private m_szSettings As String = "19200,N,8,1"
    Public Property Settings As String Implements IMSComm.Settings

        Get
            Return m_oMSComm.Settings
        End Get
        Set(ByVal szValue As String)
            m_szSettings = szValue

            With m_oMSComm
                ' If applying new settings opens or closes the port as a side effect, listeners
                ' are told the new state.
                Dim bIsPortOpened As Boolean = .PortOpen
                .Settings = szValue
                If bIsPortOpened <> .PortOpen Then
                    Try
                        RaiseEvent OnPortOpen(Me, .PortOpen)
                    Catch ex As Exception
                    End Try
                End If
            End With
        End Set
    End Property

    Private m_iSThreshold As Integer = 1
    Public Property SThreshold As Integer Implements IMSComm.SThreshold
        Get
            Return m_oMSComm.SThreshold
        End Get
        Set(ByVal iValue As Integer)
            m_iSThreshold = iValue
            m_oMSComm.SThreshold = iValue
        End Set
    End Property
    ''' <summary>
    ''' Asks only the current driver, not the whole list.
    ''' </summary>
    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Return m_oMSComm.IsMyCommPort(szPortName)
    End Function

    ''' <summary>
    ''' Rebuilds the cached port list from every driver in turn, skipping empty names and pairing
    ''' each name with the class text its driver gives. It then records the time and returns the
    ''' total.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        Dim szPortName As String, szPortClass As String
        Dim iIndex As Integer

        m_oPortInfoList.Clear()
        For Each oMSComm As IMSComm In m_oMSCommList
            With oMSComm
                For iIndex = 0 To .NumberOfCommPorts - 1
                    szPortName = .EnumCommPort(iIndex)
                    If szPortName Is Nothing OrElse szPortName.Length <= 0 Then
                        Continue For
                    End If
                    szPortClass = .EnumCommPortEx(szPortName)
                    m_oPortInfoList.Add(New PortInfo(szPortName, szPortClass))
                Next
            End With
        Next

        m_iPortListTickCount = Environment.TickCount
        Return m_oPortInfoList.Count
    End Function

    ''' <summary>
    ''' Rescans and returns the list only when more than 100 ms have passed since the last scan and
    ''' at least one port exists. Otherwise it returns Nothing.
    ''' </summary>
    Public Function EnumCommPort() As PortInfo()
        EnumCommPort = Nothing
        If Math.Abs(Environment.TickCount - m_iPortListTickCount) > 100 AndAlso NumberOfCommPorts() > 0 Then
            EnumCommPort = m_oPortInfoList.ToArray
        End If
    End Function

    ''' <summary>
    ''' Index 0 rescans when the cached list is older than 100 ms. A caller stepping from 0 upward
    ''' therefore scans once per pass and reads the rest from the cache.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
        EnumCommPort = Nothing

        If Index = 0 AndAlso Math.Abs(Environment.TickCount - m_iPortListTickCount) > 100 Then
            NumberOfCommPorts()
        End If

        If Index >= 0 AndAlso Index < m_oPortInfoList.Count Then
            EnumCommPort = m_oPortInfoList.Item(Index).PortName
        End If
    End Function

    ''' <summary>
    ''' Follows the same cache rule as EnumCommPort, but returns the port's class text.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        EnumCommPortEx = Nothing
        If Index = 0 AndAlso Math.Abs(Environment.TickCount - m_iPortListTickCount) > 100 Then
            NumberOfCommPorts()
        End If

        If Index >= 0 AndAlso Index < m_oPortInfoList.Count Then
            EnumCommPortEx = m_oPortInfoList.Item(Index).PortClass
        End If
    End Function

    ''' <summary>
    ''' A numeric string is treated as an index. Any other string is matched against the cached port
    ''' names, ignoring case and without rescanning, and gives Nothing when no name matches.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim iValue As Integer

        EnumCommPortEx = Nothing
        If IsNumeric(Index) = True Then
            If Integer.TryParse(Index, iValue) = True Then
                EnumCommPortEx = EnumCommPortEx(iValue)
            End If
        Else
            With m_oPortInfoList
                For i As Integer = 0 To .Count - 1
                    With .Item(i)
                        If String.Compare(.PortName, Index, True) = 0 Then
                            EnumCommPortEx = .PortClass
                            Exit For
                        End If
                    End With
                Next
            End With
        End If

    End Function


    ''' <summary>
    ''' Alias of GNetTimeout, in milliseconds.
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return GNetTimeout
        End Get
        Set(ByVal iTimeout As Integer)
            GNetTimeout = iTimeout
        End Set
    End Property
#End Region
#End Region

#Region "GNet Layer Function"

    ''' <summary>
    ''' Sends an STX text command and waits for the next CR-terminated line, returning its text. It
    ''' returns Nothing on timeout, cancel or a closed port, or when a command is already running on
    ''' this thread. The lock on m_oMSCommList keeps other threads out until the reply and any
    ''' half-duplex wait are finished.
    ''' </summary>
    Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bIsRxChkSum As Boolean = False, Optional bIsTxChkSum As Boolean = False) As String
        Dim bGNet() As Byte, bCommand() As Byte = Nothing, iCheckSum As Integer
        SendGNetCMD = Nothing

        ' The busy count is raised before taking the lock, so GNetBusy is True while a caller
        ' waits for it.
        m_iBusy += 1
        SyncLock m_oMSCommList
            If m_bIsSendCMD = False Then
                m_bIsSendCMD = True
                ' Makes the parser treat STX lines as this command's reply even when GNetEvent
                ' excludes them, and stops it from posting them as OnGNetEvent.
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet
                m_bIsCancel = False
                Try

                    Dim iSize As Integer = 0
                    If szCMD IsNot Nothing Then
                        iSize = szCMD.Length
                        bCommand = m_oEncoding.GetBytes(szCMD)
                        iSize = bCommand.Length
                    End If
                    ' The frame is STX, the encoded command, two optional checksum characters and
                    ' CR. So n command bytes need n + 4 bytes with a checksum and n + 2 without.
                    If bIsTxChkSum = True Then
                        ReDim bGNet(iSize + 3)
                    Else
                        ReDim bGNet(iSize + 1)
                    End If

                    If iSize > 0 Then
                        Array.Copy(bCommand, 0, bGNet, GNETPACKAGE_FUNCTION, iSize)
                    End If

                    bGNet(GNETPACKAGE_ADDR) = GNET_STX  ' Insert STX

                    If bIsTxChkSum = True AndAlso iSize > 0 Then
                        For i As Integer = 0 To UBound(bCommand)
                            ' Sums the command bytes modulo 256; the STX is not included.
                            iCheckSum = (iCheckSum + bCommand(i)) And &HFF
                        Next
                        ' Splits the sum into its high and low nibbles and turns each into an
                        ' ASCII hex digit: 0 to 9 add 48, 10 to 15 add 55. For example, "AB" sums
                        ' to &H83, which becomes '8' '3', so the bytes sent are STX A B 8 3 CR.
                        bGNet(iSize + 1) = CByte(iCheckSum >> 4)
                        bGNet(iSize + 2) = CByte(iCheckSum And &HF)

                        For i As Integer = iSize + 1 To iSize + 2
                            If bGNet(i) > 9 Then
                                bGNet(i) += 55
                            Else
                                bGNet(i) += 48
                            End If
                        Next
                    End If
                    bGNet(UBound(bGNet)) = GNET_CR   'Insert CR

                    bCommand = Nothing
                    m_oSendGNetCmdTimeout.Interval = GNetTimeout
                    m_tGNet.IsReceived = False
                    ' Tells the parser whether to expect and verify two trailing hex checksum
                    ' characters on the reply.
                    m_tGNet.IsCheckSum = bIsRxChkSum

                    With m_oMSComm
                        If .PortOpen = True Then
                            .Output = bGNet
                            Dim iCommMonitor As CommMonitorTypeConstants = CommMonitorType
                            If iCommMonitor <> CommMonitorTypeConstants.comMonitorNone Then
                                ' Monitors get a clone, so they cannot change the frame that was
                                ' sent.
                                Dim bMonitor As Byte() = CType(bGNet.Clone, Byte())
                                If (iCommMonitor And CommMonitorTypeConstants.comMonitorRAW) Then
                                    Try
                                        RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bMonitor)
                                    Catch ex As Exception
                                    End Try
                                End If
                                If (iCommMonitor And CommMonitorTypeConstants.comMonitorGNet) Then
                                    Try
                                        RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvOutput, bMonitor)
                                    Catch ex As Exception
                                    End Try
                                End If

                                bMonitor = Nothing
                            End If

                            ' The wait starts from now, and doDataReceive restarts it for every
                            ' byte of the reply line.
                            m_oSendGNetCmdTimeout.Reset()
                            Do While m_bIsCancel = False AndAlso m_oSendGNetCmdTimeout.IsTimeout = False
                                ' Pumps messages on each pass, so queued events still reach their
                                ' handlers while this call blocks.
                                DoSleepAndEvents()
                                Try
                                    If .PortOpen = False Then
                                        Exit Do
                                    End If
                                    If .InBufferCount > 0 Then
                                        OnDataReceive()
                                    End If
                                Catch ex As Exception
                                End Try

                                If m_tGNet.IsReceived = True Then
                                    SyncLock m_tGNet
                                        ' Copied under the package lock because the reader thread
                                        ' may be replacing the package.
                                        m_tGNet.Package.CopyTo(SendGNetCMD)
                                    End SyncLock
                                    Exit Do
                                End If
                            Loop

                        End If
                    End With
                Catch ex As Exception
                End Try

                ' After a reply, waits until the line stays quiet for HalfDuplexTimeout before
                ' freeing the port for the next command.
                If m_tGNet.IsReceived = True AndAlso HalfDuplexTimeout > 0 Then
                    WaitReceiveEmpty(HalfDuplexTimeout)
                End If

                ' Clears only the GNet bit; the mask keeps every other bit.
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask
                m_bIsSendCMD = False
            End If
        End SyncLock

        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' Calculate Checksum
    ''' </summary>
    ''' <param name="bBuffer"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="iLength"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()>
    Private Function GNetPlusCRC16(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer, Optional ByVal iCRCPreset As Integer = CRC_PRESET) As Integer
        ' Bitwise reflected CRC-16. Each byte is XORed into the low byte, then eight times the
        ' register shifts right and is XORed with &HA001 whenever the bit shifted out was 1. An
        ' index outside the array makes the result fall back to the preset value, and the result
        ' is kept to 16 bits.
        Dim iCRC As Integer = iCRCPreset

        Try
            For i As Integer = iOffset To iOffset + iLength - 1
                iCRC = iCRC Xor bBuffer(i)
                For p As Integer = 0 To 7
                    If (iCRC And 1) = 0 Then
                        iCRC = iCRC >> 1
                    Else
                        iCRC = (iCRC >> 1) Xor CRC_POLYNOM
                    End If
                Next
            Next
        Catch ex As Exception
            iCRC = CRC_PRESET
        End Try

        Return iCRC And CRC_PRESET
    End Function

    ''' <summary>
    ''' The Query overloads send to CurrentAddress. Numbers become bytes through BitConverter in the
    ''' machine's order, so on little-endian Windows Query(f, CShort(&amp;H1234)) sends &amp;H34
    ''' then &amp;H12. Strings are encoded with m_oEncoding.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte) As Boolean
        Dim bParams() As Byte = Nothing
        Return QueryEx(CurrentAddress, bFunction, bParams)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParams() As Byte
        ReDim bParams(0)
        bParams(0) = Param

        Return QueryEx(CurrentAddress, bFunction, bParams)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryEx(CurrentAddress, bFunction, m_oEncoding.GetBytes(Param))
    End Function

    ''' <summary>
    ''' Full form that forwards the length, offset, timeout and multiple-reply arguments; see
    ''' QueryEx.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return QueryEx(CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function


    ''' <summary>
    ''' The QueryEx overloads take an explicit address and build the parameter bytes the same way as
    ''' Query.
    ''' </summary>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Dim bParams() As Byte = Nothing
        Return QueryEx(bAddress, bFunction, bParams)
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParams() As Byte
        ReDim bParams(0)
        bParams(0) = Param

        Return QueryEx(bAddress, bFunction, bParams)
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryEx(bAddress, bFunction, m_oEncoding.GetBytes(Param))
    End Function

    <DebuggerNonUserCode()>
    Private Sub DoSleepAndEvents()
        Try
            Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Wait Receive Buffer Empth
    ''' </summary>
    ''' <param name="iTimeout"></param>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()>
    Private Sub WaitReceiveEmpty(ByVal iTimeout As Integer)
        ' Returns once no bytes have arrived for iTimeout ms, or after GNetTimeout in total. For
        ' example, with HalfDuplexTimeout 50 and GNetTimeout 1000, it returns after 50 quiet ms,
        ' or at 1000 ms on a busy line.
        Dim oWaitTimeout As New Timeout
        Dim oGNetPlusTimeout As New Timeout
        ' Snapshot of the parse counter, so bytes consumed by the reader thread also count as
        ' activity.
        Dim iOnCommCount As Integer = m_iDoDataReceivedCount

        ' Keeps the quiet window from exceeding the overall limit.
        If iTimeout > GNetTimeout Then
            iTimeout = GNetTimeout
        End If

        oWaitTimeout.Interval = GNetTimeout
        oWaitTimeout.Reset()

        oGNetPlusTimeout.Interval = iTimeout

        With m_oMSComm
            Do While .PortOpen = True AndAlso oGNetPlusTimeout.IsTimeout = False
                DoSleepAndEvents()

                ' Bytes still in the driver restart the quiet window and are parsed here.
                If .InBufferCount > 0 Then
                    oGNetPlusTimeout.Reset()
                    OnDataReceive()
                End If

                If iOnCommCount <> m_iDoDataReceivedCount Then
                    iOnCommCount = m_iDoDataReceivedCount
                    oGNetPlusTimeout.Reset()
                End If

                If oWaitTimeout.IsTimeout Then
                    Exit Do
                End If
            Loop
        End With

    End Sub

    Private Const SOH As Byte = &H1
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15
    Private Const EVN As Byte = &H12

    ''' <summary>
    ''' Offsets into an outgoing SOH frame, which includes the SOH byte: header 0, address 1,
    ''' function 2, length 3, data from 4. The CRC offsets are added to the data length, so with n
    ''' data bytes the CRC high byte sits at 4 + n and the low byte at 5 + n. NO_DATA_SIZE is the
    ''' six-byte frame with n = 0.
    ''' </summary>
    Private Const GNETPLUS_HEADER As Integer = 0
    Private Const GNETPLUS_ADDRESS As Integer = 1
    Private Const GNETPLUS_FUNCTION As Integer = 2
    Private Const GNETPLUS_LENGTH As Integer = 3
    Private Const GNETPLUS_CRC16_H As Integer = 4
    Private Const GNETPLUS_CRC16_L As Integer = 5
    Private Const GNETPLUS_NO_DATA_SIZE As Integer = 6
    Private Const GNETPLUS_DATA As Integer = 4
    ''' <summary>
    ''' Address, function and length: the bytes besides the data that the CRC covers.
    ''' </summary>
    Private Const GNETPLUS_WITHOUT_CRC_SIZE As Integer = 3

    Private m_iErrorCodeLength As Integer = 0
    ''' <summary>
    ''' Number of low bytes of a NAK error code that QueryEx keeps. Values 1 to 3 are accepted and
    ''' anything else becomes 4. The setter picks the matching mask, so with 1 a decoded code of
    ''' &amp;H0127 becomes &amp;H27.
    ''' </summary>
    Public Property ErrorCodeLength As Integer
        Get
            Return m_iErrorCodeLength
        End Get
        Set(value As Integer)
            Select Case value
                Case 1 To 3
                    m_iErrorCodeLength = value
                Case Else
                    m_iErrorCodeLength = 4
            End Select
            m_iErrorCodeMask = ERROR_CODE_MASKS(((m_iErrorCodeLength - 1) And &H3))
        End Set
    End Property

    ''' <summary>
    ''' Starts as -1 (all bits set), so until ErrorCodeLength is assigned, error codes pass through
    ''' unmasked.
    ''' </summary>
    Private m_iErrorCodeMask As Integer = -1
    ''' <summary>
    ''' Masks for 1 to 4 bytes; &amp;HFFFFFFFF as an Integer is -1.
    ''' </summary>
    Private Shared ReadOnly ERROR_CODE_MASKS As Integer() = {&HFF, &HFFFF, &HFFFFFF, &HFFFFFFFF}
    ''' <summary>
    ''' Query wait limit. It is a field so doDataReceive can restart it while a long reply is still
    ''' arriving.
    ''' </summary>
    Private m_oQueryTimeout As New Timeout

    <DebuggerNonUserCode()>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Dim bCommand() As Byte, iCRC As Integer, bIsSend As Boolean, bMonitor() As Byte
        Dim oReSendCmdTimeout As New Timeout(iReSendCmdTimeout)
        Dim iReplyIndex As Integer, iRetryCount As Integer, iErrorCode As Integer
        Dim bAck As Boolean = False

        ' As in SendGNetCMD, the busy count covers time spent waiting for the lock.
        m_iBusy += 1
        ' Shared with SendGNetCMD, so only one command of either kind is on the wire across
        ' threads. SyncLock lets the same thread enter again, which is why the mode bit is also
        ' checked.
        SyncLock m_oMSCommList
            m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
            m_oLastError = Nothing
            If m_oMSComm.PortOpen = False Then
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                ' Each early exit undoes the busy count itself, and leaving the SyncLock through
                ' Exit Function releases the lock.
                m_iBusy -= 1
                Exit Function
            End If
            m_bIsCancel = False
            ' A query is already waiting on this thread, reached through DoEvents from an event
            ' handler. The nested call fails with IDS_GNET_ERR_WAITCMDDONE and sends nothing.
            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) Then
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
                m_iBusy -= 1
                Exit Function
            End If
            m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus
            ' While this is set, stray replies are not offered through OnReplyWithoutQuery.
            m_bIsQuerying = True

            If iWaitMultipleReplyTimeout < 0 Then
                iWaitMultipleReplyTimeout = m_iWaitMultipleReplyTimeout
            End If

            Try
                SyncLock m_oGNetPlusReplys
                    ' Replies from earlier queries or stray frames are discarded, so the list
                    ' holds only this query's replies.
                    m_oGNetPlusReplys.Clear()
                End SyncLock
                ' Normalises the slice. No array, or an offset past its end, sends no data.
                ' iLength -1 means up to the end, and the length is trimmed to fit. For example,
                ' 10 bytes with offset 4 and iLength -1 gives 10, trimmed to 6.
                If Params Is Nothing Then
                    iLength = 0
                    iOffset = 0
                ElseIf iOffset >= Params.Length Then
                    iLength = 0
                    iOffset = 0
                Else
                    If iLength = -1 Then iLength = Params.Length
                    If iOffset + iLength > Params.Length Then iLength = Params.Length - iOffset
                End If
                ' Keeps the low eight bits, so the count fits the one-byte length field.
                iLength = iLength And GNETPLUS_PACKAGE_MAX_DATA_SIZE

                ' The frame is SOH, address, function, length, the data and two CRC bytes: iLength
                ' + 6 bytes, indices 0 to iLength + 5.
                ReDim bCommand(iLength + 5)
                bCommand(GNETPLUS_HEADER) = GNET_SOH
                bCommand(GNETPLUS_ADDRESS) = bAddress
                bCommand(GNETPLUS_FUNCTION) = bFunction
                bCommand(GNETPLUS_LENGTH) = CByte(iLength)

                If iLength > 0 Then
                    Array.Copy(Params, iOffset, bCommand, GNETPLUS_DATA, iLength)
                End If

                ' The CRC covers the address through the last data byte, starting at index 1 so
                ' the SOH is excluded. It is stored high byte first.
                iCRC = GNetPlusCRC16(bCommand, GNETPLUS_ADDRESS, iLength + GNETPLUS_WITHOUT_CRC_SIZE, CRC_PRESET)
                bCommand(GNETPLUS_CRC16_H + iLength) = CByte(iCRC >> 8)
                bCommand(GNETPLUS_CRC16_L + iLength) = CByte(iCRC And &HFF)

                ' If Monitor Enable & Inser SOH
                Dim iCommMonitor As CommMonitorTypeConstants = CommMonitorType

                If iTimeout <= 0 Then
                    iTimeout = GNetTimeout
                End If

                If iReSendCmdTimeout > 0 Then
                    iReSendCmdTimeout = 0
                End If

                ' Each attempt resends the frame and waits up to iTimeout, and attempts are 50 ms
                ' apart.
                For iRetryCount = 1 To GNetRetry
                    ' Cleared for each attempt, so a framing error cuts short only the attempt in
                    ' which it occurred.
                    m_bIsFrameError = False
                    bIsSend = True
                    ' The parser sets this when a reply carries no real data; the multiple-reply
                    ' wait below uses it to stop.
                    m_bIsReplyWithoutData = False
                    ' Forgets any frame parsed before this send, including stray ones.
                    m_tGNetPlus.IsReceived = False
                    m_oQueryTimeout.Interval = iTimeout

                    Do While m_oQueryTimeout.IsTimeout = False AndAlso m_bIsCancel = False AndAlso m_bIsFrameError = False
                        If iReSendCmdTimeout > 0 AndAlso oReSendCmdTimeout.IsTimeout = True Then
                            bIsSend = True
                            oReSendCmdTimeout.Reset()
                        End If

                        If bIsSend = True Then
                            bIsSend = False
                            Try
                                ' Writes to the driver directly, so the raw monitor is raised here
                                ' rather than in this class's Output.
                                m_oMSComm.Output = bCommand


                                If iCommMonitor <> CommMonitorTypeConstants.comMonitorNone Then
                                    ' One monitor copy, sized like the frame, is refilled before
                                    ' each raise, so a handler that changes it does not affect the
                                    ' next raise.
                                    ReDim bMonitor(iLength + 5)
                                    If (iCommMonitor And CommMonitorTypeConstants.comMonitorRAW) Then
                                        'Monitor RAW Data
                                        Try
                                            Array.Copy(bCommand, bMonitor, bCommand.Length)
                                            RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bMonitor)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                    If (iCommMonitor And CommMonitorTypeConstants.comMonitorGNetPlus) Then
                                        'Monitor GNET+ Layer Data
                                        Try
                                            Array.Copy(bCommand, bMonitor, bCommand.Length)
                                            RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvOutput, bMonitor)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    bMonitor = Nothing
                                End If
                            Catch ex As Exception
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                m_oLastError = ex
                                ' A send failure stops all attempts.
                                Exit For
                            End Try
                        End If
                        DoSleepAndEvents()
                        Try
                            With m_oMSComm
                                ' Exit For leaves both the wait loop and the retry loop.
                                If .PortOpen = False OrElse m_bIsCancel = True Then
                                    Exit For
                                End If
                                If .InBufferCount > 0 Then
                                    ' Parses on this thread when the reader thread has not already
                                    ' taken the bytes. The flag in OnDataReceive keeps the two
                                    ' threads from parsing at once.
                                    OnDataReceive()
                                End If
                            End With

                        Catch ex As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = ex
                        End Try

                        ' A reply ends all attempts; a timeout, framing error or cancel falls
                        ' through to the next attempt.
                        If m_tGNetPlus.IsReceived = True Then
                            Exit For
                        End If
                    Loop
                    ' GetReply 執行完畢
                    If m_bIsCancel = True Then
                        Exit For
                    End If
                    If iRetryCount < GNetRetry Then
                        Sleep(POST_EVENT_RETRY_DELAY)
                    End If

                Next

                If m_tGNetPlus.IsReceived = True Then
                    SyncLock m_tGNetPlus
                    If m_tGNetPlus.IsCheckSum = True Then
                        ' The replying device's address becomes the default for later Query calls.
                        ' SetSlaveAddress relies on this to confirm an address change.
                        CurrentAddress = m_tGNetPlus.Package.Buffer(GNETPACKAGE_ADDR)
                        m_oGNetPlusReply.Clear()
                        Dim iReplySize As Integer
                        With m_tGNetPlus.Package
                            ' The reply data is the frame minus its five header and CRC bytes, so
                            ' a bare ACK leaves m_oGNetPlusReply empty.
                            iReplySize = .GetSize - GNETPACKAGE_HEADER_SIZE
                            If iReplySize > 0 Then
                                m_oGNetPlusReply.AllocMem(iReplySize)
                                .GNetCopyTo(m_oGNetPlusReply.Buffer, m_oGNetPlusReply.LBound, iReplySize)
                            End If

                            Select Case .Buffer(GNETPACKAGE_FUNCTION)
                                Case GNET_ACK
                                    bAck = True
                                Case GNET_NAK
                                    ' A NAK carries an error code in its data. The code is
                                    ' decoded, masked to ErrorCodeLength bytes and stored as the
                                    ' error without checking.
                                    m_tGNetPlus.Package.GNetCopyTo(iErrorCode)
                                    iErrorCode = iErrorCode And m_iErrorCodeMask
                                    m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
                                Case Else
                                    ' Any other function byte in a reply is reported as unknown,
                                    ' and the query returns False.
                                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            End Select
                        End With

                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                    End If
                    End SyncLock

                    Dim bWaitMultipleReply As Boolean = (iWaitMultipleReplyTimeout > 0)
                    ' A reply that is not an ACK, with at most one reply frame and a single data
                    ' byte, is a plain NAK, so no further replies are awaited.
                    If bAck = False AndAlso m_oGNetPlusReplys.Count <= 1 AndAlso m_oGNetPlusReply.GetSize = 1 Then
                        bWaitMultipleReply = False
                    End If
                    ' Keeps reading for more replies. Each new reply restarts the
                    ' iWaitMultipleReplyTimeout window, and a pass with no new reply ends the wait
                    ' early once a reply without data has been seen.
                    If bWaitMultipleReply = True Then
                        Dim oWaitMultipleReplyTimeout As New Timeout
                        iReplyIndex = m_oGNetPlusReplys.Count
                        oWaitMultipleReplyTimeout.Interval = iWaitMultipleReplyTimeout
                        Do While oWaitMultipleReplyTimeout.IsTimeout = False AndAlso m_bIsCancel = False
                            DoSleepAndEvents()
                            Try
                                With m_oMSComm
                                    If .PortOpen AndAlso .InBufferCount > 0 Then
                                        OnDataReceive()
                                    End If
                                End With
                            Catch ex As Exception
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                m_oLastError = ex
                            End Try
                            If iReplyIndex <> m_oGNetPlusReplys.Count Then
                                iReplyIndex = m_oGNetPlusReplys.Count
                                oWaitMultipleReplyTimeout.Reset()
                            ElseIf m_bIsReplyWithoutData = True Then
                                Exit Do
                            End If
                        Loop
                    End If
                Else
                    ' No reply arrived. The cause is checked in this order: cancel, then a timeout
                    ' with the port still open, then a closed port.
                    If m_bIsCancel = True Then
                        bAck = False
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                    ElseIf m_oMSComm.PortOpen = True Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                    End If
                End If
            Catch ex As Exception
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                m_oLastError = ex
            End Try

            ' Clears only the GNetPlus bit, which lets the next query start.
            m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask
            m_bIsQuerying = False

            ' After an ACK from a nonzero address, waits for line silence before releasing the
            ' lock. Address 0 skips this wait.
            If bAck = True AndAlso bAddress > 0 AndAlso HalfDuplexTimeout > 0 Then
                WaitReceiveEmpty(HalfDuplexTimeout)
            End If
        End SyncLock

        m_iBusy -= 1

        Return bAck
    End Function

    ''' <summary>
    ''' Shared by all instances: the wait handles of every running reader thread, which are set on
    ''' application exit.
    ''' </summary>
    Private Shared m_oAppExitToSetWaitHandle As New AppExitToSetWaitHandle
    <DebuggerNonUserCode()>
    Private Class AppExitToSetWaitHandle
        Inherits List(Of System.Threading.EventWaitHandle)
        Private m_bIsApplicationExited As Boolean = False
        Public ReadOnly Property IsApplicationExited As Boolean
            Get
                Return m_bIsApplicationExited
            End Get
        End Property

        ''' <summary>
        ''' Runs on Application.ApplicationExit. It first raises the exit flag that reader loops
        ''' check. It then removes, sets and closes each registered handle so any thread waiting on
        ''' one wakes at once, skipping handles already closed. Finally it unhooks itself.
        ''' </summary>
        Private Sub OnApplicationExit(sender As Object, e As EventArgs)
            m_bIsApplicationExited = True
            Try
                Do While Me.Count > 0
                    Try
                        Dim oEventWaitHandle As EventWaitHandle, bIsSet As Boolean
                        SyncLock Me
                            oEventWaitHandle = Me(0)

                            Me.Remove(oEventWaitHandle)
                        End SyncLock
                        With oEventWaitHandle
                            bIsSet = True

                            With .SafeWaitHandle
                                If .IsClosed = True OrElse .IsInvalid = True Then
                                    bIsSet = False
                                End If
                            End With

                            If bIsSet = True Then
                                .Set()
                                .Close()
                            End If
                        End With
                    Catch ex As Exception
                    End Try
                Loop
            Catch ex As Exception
            End Try
            Try
                RemoveHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Hooks ApplicationExit once, when the shared instance is created.
        ''' </summary>
        Public Sub New()
            Try
                AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private m_oReceiveThread As Thread = Nothing
    Private m_oReceiveThreadWait As ManualResetEvent = Nothing
    Private m_bIsCloseReceiveThread As Boolean = False
    Private m_bIsReceiveThreadAlive As Boolean = False
    Private m_bIsReplyWithoutData As Boolean = False

    <DebuggerNonUserCode()>
    Private Sub ReceiveThreadProc()
        ' Background reader started when the port opens. It polls InBufferCount and, while the
        ' port is quiet, waits up to 100 ms on m_oReceiveThreadWait, which the comm receive event
        ' sets. A Set that lands before Reset is lost, so 100 ms is the worst-case delay. The
        ' thread ends on m_bIsCloseReceiveThread, on application exit or on any exception. It
        ' clears m_bIsReceiveThreadAlive last, and ReceiveThreadDestroy waits for the thread to end.
        m_bIsReceiveThreadAlive = True
        ' A fresh handle for each thread, published in m_oReceiveThreadWait so
        ' ReceiveThreadWaitSet can wake this thread.
        Dim oWaitHandle As New ManualResetEvent(False)
        m_oReceiveThreadWait = oWaitHandle
        SyncLock m_oAppExitToSetWaitHandle
            ' Registered so the application-exit handler can wake and close it.
            m_oAppExitToSetWaitHandle.Add(oWaitHandle)
        End SyncLock

        Do While m_bIsCloseReceiveThread = False AndAlso m_oAppExitToSetWaitHandle.IsApplicationExited = False
            Try
                Dim iInBufferCount As Integer = 0
                ' Uses the same lock as the driver read in doDataReceive, so polling the count
                ' does not interleave with a read.
                SyncLock m_oMSComm
                    iInBufferCount = m_oMSComm.InBufferCount
                End SyncLock
                If iInBufferCount = 0 Then
                    Sleep(1)
                    If m_bIsCloseReceiveThread = True Then Exit Do
                    If m_oAppExitToSetWaitHandle.IsApplicationExited = True Then Exit Do
                    SyncLock m_oMSComm
                        iInBufferCount = m_oMSComm.InBufferCount
                    End SyncLock
                    If iInBufferCount = 0 Then
                        SyncLock oWaitHandle
                            With oWaitHandle
                                With .SafeWaitHandle
                                    ' A handle that the exit handler has closed ends the thread
                                    ' instead of being waited on.
                                    If .IsInvalid = True OrElse .IsClosed = True Then
                                        Exit Do
                                    End If
                                End With
                                If m_bIsCloseReceiveThread = True Then Exit Do
                                If m_oAppExitToSetWaitHandle.IsApplicationExited = True Then Exit Do
                                .Reset()
                                .WaitOne(100, False)
                            End With
                        End SyncLock
                        SyncLock m_oMSComm
                            iInBufferCount = m_oMSComm.InBufferCount
                        End SyncLock
                    End If
                End If

                If iInBufferCount > 0 Then
                    ' OnDataReceive skips the parse if another thread is already inside it.
                    OnDataReceive()
                End If

            Catch ex As Exception
                ' Any exception, including one from the driver, ends the thread. After that,
                ' m_oMSComm_OnComm finds no wait handle and parses on the driver's event thread.
                Exit Do
            End Try
        Loop

        ' Unregisters and closes the handle, unless the exit handler already closed it.
        SyncLock m_oAppExitToSetWaitHandle
            m_oAppExitToSetWaitHandle.Remove(oWaitHandle)
        End SyncLock
        With oWaitHandle.SafeWaitHandle
            If .IsClosed = False AndAlso .IsInvalid = False Then
                .Close()
            End If
        End With


        ' Clearing these fields makes receive events from the driver parse inline again.
        m_oReceiveThreadWait = Nothing
        m_oReceiveThread = Nothing
        m_bIsReceiveThreadAlive = False
    End Sub

    ''' <summary>
    ''' Copies the field to a local before use, because the reader thread sets it to Nothing when it
    ''' ends. Errors from a handle closed in between are ignored.
    ''' </summary>
    Private Sub ReceiveThreadWaitSet()
        If m_oReceiveThreadWait IsNot Nothing Then
            Try
                Dim oEventWaitHandle As ManualResetEvent = m_oReceiveThreadWait
                If oEventWaitHandle IsNot Nothing Then
                    With oEventWaitHandle
                        If .SafeWaitHandle.IsClosed = False AndAlso .SafeWaitHandle.IsInvalid = False Then
                            .Set()
                        End If
                    End With
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub ReceiveThreadCreate()
        ' Keeps at most one reader thread per instance.
        ReceiveThreadDestroy()
        ' A new Thread is a foreground thread by default, and its loop ends on
        ' m_bIsCloseReceiveThread or on the application-exit flag.
        m_oReceiveThread = New Thread(AddressOf ReceiveThreadProc)

        ' Cleared before Start, so the new thread does not see the previous thread's stop request.
        m_bIsCloseReceiveThread = False
        m_oReceiveThread.Start()
    End Sub

    Private Sub ReceiveThreadDestroy()
        ' Spins until the thread has ended, setting the wait handle on each pass
        ' so a 100 ms wait ends promptly. A thread that has not yet created its handle is also
        ' awaited.
        Try
            m_bIsCloseReceiveThread = True
            Dim oReceiveThread As Thread = m_oReceiveThread
            If oReceiveThread IsNot Nothing Then
                Do While oReceiveThread.IsAlive
                    m_bIsCloseReceiveThread = True
                    ReceiveThreadWaitSet()
                    Sleep(1)
                Loop
            End If
        Catch ex As Exception
        End Try
        m_oReceiveThread = Nothing
    End Sub


    ''' <summary>
    ''' Incremented by every batch that doDataReceive parses, and wrapped to 0 at Integer.MaxValue.
    ''' WaitReceiveEmpty compares it only to see whether it changed.
    ''' </summary>
    Private m_iDoDataReceivedCount As Integer = 0
    ''' <summary>
    ''' True while one thread is inside doDataReceive; it is read and written under the m_oMSComm
    ''' lock.
    ''' </summary>
    Private m_bIsOnDataReceived As Boolean = False
    <DebuggerNonUserCode()>
    Private Sub OnDataReceive()
        Dim bIsDoDataReceive As Boolean = False

        SyncLock m_oMSComm
            If m_bIsOnDataReceived = False Then
                m_bIsOnDataReceived = True
                bIsDoDataReceive = True
            End If
        End SyncLock

        If bIsDoDataReceive = True Then
            Try
                ' Exceptions are swallowed, so the flag below is released in every case.
                doDataReceive()
            Catch ex As Exception
            End Try

            SyncLock m_oMSComm
                m_bIsOnDataReceived = False
            End SyncLock
        Else
            Try
                Sleep(1)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Enum OnReceivedConstants
        OnReceived_None
        OnReceived_SOH
        OnReceived_STX
    End Enum

    Private m_iReceiveAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None
    Private m_bIsCancel As Boolean
    Private m_bIsQuerying As Boolean

    ''' <summary>
    ''' Recv Vaild GNetPlus Data, Post OnGNetPlusEvent;
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()>
    Private Sub doDataReceive()
        ' Reads every byte the driver holds under the driver lock and runs each through three
        ' states. None sorts bytes into general data or frame starts, SOH collects a binary frame
        ' until its length byte says it is complete, and STX collects text until CR. Bad or stale
        ' frames are reported and their bytes replayed. Events go through PostEvent, except
        ' OnReplyWithoutQuery, which is raised on this thread.
        Dim bInBuffer() As Byte = Nothing, iLength As Integer = 0, iTmpRxBufferSize As Integer
        Dim iCommMonitorType As CommMonitorTypeConstants
        SyncLock m_oMSComm
            With m_oMSComm
                Try
                    iLength = .InBufferCount
                    If iLength > 0 Then
                        ReDim bInBuffer(iLength - 1)
                        ' Read may return fewer bytes than were counted, so iLength becomes the
                        ' number actually read.
                        iLength = .Read(bInBuffer, 0, iLength)
                        iCommMonitorType = CommMonitorType
                        ' The general-data buffer is capped at InBufferSize, but never below 4096
                        ' bytes. Once the cap is reached, further general bytes are dropped and
                        ' comEventRxOver is posted after the batch.
                        If m_iInBufferSize < &H1000 Then
                            iTmpRxBufferSize = &H1000
                        Else
                            iTmpRxBufferSize = m_iInBufferSize
                        End If
                    End If
                Catch ex As Exception
                    iLength = 0
                End Try
            End With
        End SyncLock


        If iLength > 0 Then
            'Theory Inbuffer Count
            Dim bIsBreak As Boolean, bIsInBufferOF As Boolean = False, bData As Byte
            Dim oGNetPlusTempBuffer As New ByteBuffer, iArrayIndex As Integer
            Dim bIsReceiveTimeout As Boolean = False
            Dim bBuffer() As Byte

            ' Counts batches for WaitReceiveEmpty, wrapping to 0 instead of overflowing.
            If m_iDoDataReceivedCount < Integer.MaxValue Then
                m_iDoDataReceivedCount += 1
            Else
                m_iDoDataReceivedCount = 0
            End If


            'Check Receive Time, If Receive Timeout Else Reset Buffer
            If Math.Abs(Environment.TickCount - m_iLastReceivedTicks) >= GNetTimeout Then
                ' Only the gap before this batch is measured. A frame split across batches is
                ' dropped when the second batch starts GNetTimeout ms or more after the first one
                ' ended.
                bIsReceiveTimeout = True
            End If

            Dim bGNetPlusEnable As Boolean = False
            ' SOH frames are parsed when GNetEvent includes GNetPlus or a query is waiting, and
            ' STX lines likewise with GNet or a running SendGNetCMD. A start byte of a disabled
            ' type stays general data.
            If (GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) Then
                bGNetPlusEnable = True

            ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) Then
                bGNetPlusEnable = True
            End If

            Dim bGNetEnable As Boolean = False
            If (GNetEvent And GNetEventConstants.GNetEvent_GNet) Then
                bGNetEnable = True

            ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) Then
                bGNetEnable = True
            End If

            If iLength > 0 AndAlso (iCommMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                'Monitor RAW Data
                Try
                    ReDim bBuffer(iLength - 1)
                    Array.Copy(bInBuffer, bBuffer, iLength)
                    ' The raw input monitor is posted once per batch, as a copy, before any
                    ' parsing.
                    PostEvent(PostEventArgs.PostEventConstants.OnMonitorEvent, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvInput, bBuffer)
                    bBuffer = Nothing
                Catch ex As Exception
                End Try
            End If


            Do While iArrayIndex < iLength
                ' bIsBreak True means this byte must not be added to general data, either because
                ' the buffer is full or because the byte was already added.
                bIsBreak = False
                If m_oRxBuffer.Size >= iTmpRxBufferSize Then
                    bIsInBufferOF = True
                    bIsBreak = True
                End If

                ' Abandons a stale or failed frame. Its start byte goes to general data. Its
                ' collected bytes are reported through OnGNetPlusError and pushed into a replay
                ' buffer that is drained before new input, so the bytes after a false start byte
                ' are parsed again from the None state.
                If bIsReceiveTimeout = True Then
                    bIsReceiveTimeout = False
                    If m_iReceiveAction <> OnReceivedConstants.OnReceived_None Then
                        Dim bGNetPackage As Byte = GNET_SOH
                        If m_iReceiveAction = OnReceivedConstants.OnReceived_STX Then bGNetPackage = GNET_STX
                        If bIsInBufferOF = False Then m_oRxBuffer.Append(bGNetPackage)
                        Dim bBytes() As Byte = Nothing
                        m_oGNetBuffer.Take(bBytes)
                        If bBytes IsNot Nothing Then
                            oGNetPlusTempBuffer.Append(bBytes)
                            Dim iSize As Integer = bBytes.Length
                            If iSize > 0 Then
                                Dim bPostEventParams(iSize) As Byte
                                Array.Copy(bBytes, 0, bPostEventParams, 1, iSize)
                                bPostEventParams(0) = bGNetPackage
                                'Post On GNet Error Event for Monitor
                                PostEvent(PostEventArgs.PostEventConstants.OnGNetPlusErrorEvent, 0, bPostEventParams)
                            End If
                        End If
                    End If

                    m_iReceiveAction = OnReceivedConstants.OnReceived_None
                End If

                ' Replayed bytes come first; a new input byte is consumed only when no replayed
                ' bytes are left.
                If oGNetPlusTempBuffer.Size > 0 Then
                    oGNetPlusTempBuffer.Take(bData)
                Else
                    bData = bInBuffer(iArrayIndex)
                    iArrayIndex += 1
                End If

                ' With GNetEvent None, every byte is copied to general data, frame bytes included,
                ' while parsing still runs for a waiting command.
                If (GNetEvent = GNetEventConstants.GNetEvent_None) Then
                    If bIsBreak = False Then
                        m_oRxBuffer.Append(bData)
                        bIsBreak = True
                    End If
                End If

                Select Case m_iReceiveAction
                    Case OnReceivedConstants.OnReceived_None
                        ' A start byte of an enabled type begins a frame and is not added to
                        ' general data. Any other byte, or a start byte of a disabled type, is
                        ' general data.
                        Select Case bData
                            Case GNET_SOH
                                If bGNetPlusEnable = True Then
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                    m_oGNetBuffer.Clear()
                                End If

                            Case GNET_STX
                                If bGNetEnable = True Then
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_STX
                                    m_oGNetBuffer.Clear()
                                End If

                        End Select

                        ' Put General Data to RxBuffer
                        If bIsBreak = False AndAlso m_iReceiveAction = OnReceivedConstants.OnReceived_None Then
                            m_oRxBuffer.Append(bData)
                        End If

                    Case OnReceivedConstants.OnReceived_SOH
                        Dim bPackage() As Byte = Nothing
                        Dim iLength2 As Integer
                        ' Bytes are collected without the SOH, so the length byte is index 2 and
                        ' the frame is complete at data length + 5 bytes. For example, length 2
                        ' completes at 7 bytes, with the CRC in indices 5 and 6 computed over
                        ' indices 0 to 4.
                        m_oGNetBuffer.Append(bData)

                        iLength2 = m_oGNetBuffer.Size
                        If iLength2 > 2 Then
                            Dim iDataLength As Integer = m_oGNetBuffer.Buffer(GNETPACKAGE_LENGTH)
                            If iLength2 >= (iDataLength + GNETPACKAGE_HEADER_SIZE) Then  ' Check Data OK
                                m_oGNetBuffer.CopyTo(bPackage)
                                ' The received CRC is high byte first, matching how QueryEx sends
                                ' it.
                                Dim iReceiveCheckSum As Integer = (CInt(bPackage(GNETPACKAGE_DATA + iDataLength)) << 8) + bPackage(iDataLength + GNETPACKAGE_DATA + 1)
                                If Me.GNetPlusCRC16(bPackage, 0, iLength2 - 2, CRC_PRESET) = iReceiveCheckSum Then
                                    ' A frame whose function byte is the event code is posted as
                                    ' OnGNetPlus with its address and data, and is not treated as
                                    ' a reply.
                                    If bPackage(GNETPACKAGE_FUNCTION) = m_bGNetPlusEventCode Then
                                        Dim bEventParams() As Byte = Nothing
                                        m_oGNetBuffer.GNetCopyTo(bEventParams)

                                        PostEvent(PostEventArgs.PostEventConstants.OnGNetPlusEvent, bPackage(GNETPACKAGE_ADDR), bEventParams)
                                        bEventParams = Nothing
                                    Else
                                        Dim bIsReply As Boolean = False
                                        With m_tGNetPlus
                                            SyncLock m_tGNetPlus
                                            With .Package
                                                ' The new frame replaces the stored one under its
                                                ' lock, because QueryEx and CheckLostByte read it
                                                ' from another thread.
                                                .Clear()
                                                .Append(bPackage, 0, iLength2)
                                            End With
                                            End SyncLock
                                            .IsCheckSum = True
                                            ' Set for every good non-event frame, whether or not a
                                            ' query is waiting.
                                            .IsReceived = True '所有数据都返回一个 Command.GetReply() 合法数据帧接收到

                                            ' With no query running, the frame's data (its size
                                            ' minus the five header and CRC bytes) is offered to
                                            ' OnReplyWithoutQuery on this thread. If no handler
                                            ' marks it Handled, the SOH and the frame go to
                                            ' general data while the buffer is below its cap.
                                            If m_bIsQuerying = False Then
                                                Dim iReplySize As Integer, bReplyData() As Byte
                                                iReplySize = iLength2
                                                bReplyData = Nothing
                                                If iReplySize > GNETPACKAGE_HEADER_SIZE Then
                                                    iReplySize -= GNETPACKAGE_HEADER_SIZE
                                                    ReDim bReplyData(iReplySize - 1)
                                                    Array.Copy(bPackage, GNETPACKAGE_DATA, bReplyData, 0, iReplySize)
                                                Else
                                                    iReplySize = 0
                                                End If
                                                Dim oOnReplyOutQuery As New OnReplyWithoutQueryArgs(bPackage(GNETPACKAGE_ADDR), bPackage(GNETPACKAGE_FUNCTION), bReplyData)
                                                Try
                                                    RaiseEvent OnReplyWithoutQuery(Me, oOnReplyOutQuery)
                                                    bIsReply = oOnReplyOutQuery.Handled
                                                Catch ex As Exception
                                                End Try

                                                If bIsReply = False Then
                                                    With m_oRxBuffer
                                                        If .Size < iTmpRxBufferSize Then
                                                            .Append(GNET_SOH)
                                                            .Append(bPackage, 0, iLength2)
                                                        End If
                                                    End With
                                                End If
                                                bReplyData = Nothing
                                            End If

                                            ' An ACK with no data, or a NAK with exactly one byte,
                                            ' counts as a reply without data, which lets QueryEx
                                            ' stop waiting for further replies.
                                            If iDataLength = 0 AndAlso bPackage(GNETPACKAGE_FUNCTION) = GNET_ACK Then
                                                m_bIsReplyWithoutData = True
                                            ElseIf iDataLength = 1 AndAlso bPackage(GNETPACKAGE_FUNCTION) = GNET_NAK Then
                                                m_bIsReplyWithoutData = True 'Invalid Error Code is reply without data.
                                            End If

                                            If bIsReply = False Then
                                                SyncLock m_oGNetPlusReplys
                                                    Const iGNetPlusReplysMaxCount As Integer = &H400

                                                    ' The list stops growing at 1024 frames, and later
                                                    ' replies are left out of it.
                                                    If m_oGNetPlusReplys.Count < iGNetPlusReplysMaxCount Then
                                                        m_oGNetPlusReplys.Add(New GNetBuffer(bPackage, 0, iLength2))
                                                    End If
                                                End SyncLock
                                            End If
                                        End With
                                    End If
                                Else   'CheckSum Error Else 
                                    ' On a CRC mismatch, the SOH plus the collected bytes go to
                                    ' OnGNetPlusError. The stale-frame path is then forced for the
                                    ' next byte, so the bytes after this SOH are replayed.
                                    ReDim bPackage(iLength2)
                                    m_oGNetBuffer.GNetCopyTo(bPackage, 1)
                                    bPackage(0) = GNET_SOH
                                    PostEvent(PostEventArgs.PostEventConstants.OnGNetPlusErrorEvent, 0, bPackage)
                                    bPackage = Nothing
                                    bIsReceiveTimeout = True
                                End If                 'CheckSum Check

                                ' The GNetPlus input monitor gets the SOH plus the collected
                                ' bytes, for good and bad frames alike.
                                If (iCommMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) Then
                                    'Monitor GNET+ Layers's Data
                                    ReDim bBuffer(iLength2)
                                    m_oGNetBuffer.CopyTo(bBuffer, 1)
                                    bBuffer(0) = GNET_SOH
                                    PostEvent(PostEventArgs.PostEventConstants.OnMonitorEvent, CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvInput, bBuffer)
                                    bBuffer = Nothing
                                End If

                                ' After a CRC error the buffer is kept, because the replay path
                                ' needs it.
                                If bIsReceiveTimeout = False Then
                                    m_oGNetBuffer.Clear()
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_None
                                End If

                            Else
                                ' The frame is still incomplete after three or more bytes. Any
                                ' non-event frame restarts the query wait here, so a long reply
                                ' arriving slowly does not time out midway.
                                Dim iQueryFunction As Byte = m_oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)

                                If iQueryFunction <> m_bGNetPlusEventCode Then
                                    'Reset GNETPLUS Timeout
                                    ' 延长 Query 的等待时间
                                    m_oQueryTimeout.Reset()
                                End If

                            End If

                        End If

                    Case OnReceivedConstants.OnReceived_STX
                        Dim bSTX() As Byte, iSTXLen As Integer

                        iSTXLen = m_oGNetBuffer.Size
                        Select Case bData
                            ' An SOH inside a line drops the line without reporting it and starts
                            ' an SOH frame.
                            Case GNET_SOH
                                m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                m_oGNetBuffer.Clear()
                                Continue Do

                            Case GNET_STX
                                ' A second STX reports the STX plus the collected text as
                                ' OnGNetError, then restarts collection.
                                ReDim bSTX(iSTXLen)
                                m_oGNetBuffer.GNetCopyTo(bSTX, 1)
                                bSTX(0) = GNET_STX
                                PostEvent(PostEventArgs.PostEventConstants.OnGNetErrorEvent, 0, bSTX)
                                m_oGNetBuffer.Clear()
                                bSTX = Nothing
                                Continue Do

                            Case GNET_CR
                                SyncLock m_tGNet
                                m_tGNet.Package.Clear()
                                ' When a checksummed reply was requested, the last two characters
                                ' are read as hex and compared with the sum of the rest. The
                                ' package keeps only the text before them, and IsCheckSum ends
                                ' True only on a match. For example, "AB83" gives "&H83", which
                                ' matches &H41 + &H42, so "AB" is stored.
                                If m_tGNet.IsCheckSum = True Then
                                    Dim szCheckSum As String
                                    ' Check Sum Form GBK
                                    m_tGNet.IsCheckSum = False
                                    ' A line of two characters or fewer cannot hold a checksum, so
                                    ' it leaves the package empty with IsCheckSum False.
                                    If iSTXLen > 2 Then
                                        szCheckSum = "&H" & Chr(m_oGNetBuffer.Buffer(iSTXLen - 2)) & Chr(m_oGNetBuffer.Buffer(iSTXLen - 1))
                                        If IsNumeric(szCheckSum) = True Then
                                            If CByte(szCheckSum) = GNetCheckSum(m_oGNetBuffer.Buffer, 0, iSTXLen - 2) Then
                                                m_tGNet.IsCheckSum = True
                                            End If
                                        End If
                                        m_tGNet.Package.Append(m_oGNetBuffer.Buffer, 0, iSTXLen - 2)
                                    End If
                                Else
                                    m_tGNet.Package.Append(m_oGNetBuffer.Buffer, 0, iSTXLen)
                                End If
                                End SyncLock


                                ' Lines arriving while no SendGNetCMD is waiting are posted as
                                ' OnGNetEvent text.
                                If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 Then
                                    Dim szEvent As String = Nothing
                                    If m_oGNetBuffer.CopyTo(szEvent) <> 0 Then
                                        PostEvent(PostEventArgs.PostEventConstants.OnGNetEvent, szEvent)
                                    End If
                                End If

                                If (iCommMonitorType And CommMonitorTypeConstants.comMonitorGNet) Then
                                    'Monitor GNET Layer's Data
                                    ReDim bBuffer(iSTXLen + 1)

                                    ' The GNet input monitor gets the line rebuilt as STX, the
                                    ' text and CR.
                                    m_oGNetBuffer.CopyTo(bBuffer, 1)
                                    bBuffer(0) = GNET_STX
                                    bBuffer(UBound(bBuffer)) = GNET_CR
                                    PostEvent(PostEventArgs.PostEventConstants.OnMonitorEvent, CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvInput, bBuffer)
                                    bBuffer = Nothing
                                End If

                                m_oGNetBuffer.Clear()
                                ' Set after the package is filled; SendGNetCMD copies the package
                                ' once it sees this flag.
                                m_tGNet.IsReceived = True
                                m_iReceiveAction = OnReceivedConstants.OnReceived_None

                                Continue Do

                        End Select

                        ' An ordinary line byte is collected, and SendGNetCMD's wait restarts.
                        m_oGNetBuffer.Append(bData)
                        m_oSendGNetCmdTimeout.Reset()

                End Select
            Loop

            ' Check Buffer Size Overflow
            If bIsInBufferOF = True Then
                ' Posted once per batch if any general byte was dropped for lack of room.
                PostEvent(PostEventArgs.PostEventConstants.OnCommEvent, IMSComm.CommEventConstants.comEventRxOver)
            End If

            ' Call IMSComm OnComm Interface Event
            If m_iRThreshold > 0 AndAlso m_oRxBuffer.Size >= m_iRThreshold Then
                ' Posted after every batch while general data holds at least RThreshold bytes; an
                ' RThreshold of 0 disables it.
                PostEvent(PostEventArgs.PostEventConstants.OnCommEvent, IMSComm.CommEventConstants.comEvReceive)
            End If

            bInBuffer = Nothing
            ' Stamped at the end, so the next batch measures its idle gap from here.
            m_iLastReceivedTicks = Environment.TickCount
        End If

    End Sub





    ''' <summary>
    ''' Events waiting to be raised from the window procedure, in order. It is also the lock for
    ''' posting and draining them.
    ''' </summary>
    Private m_oPostEventList As New List(Of PostEventArgs)
    <DebuggerNonUserCode()>
    Private Class PostEventArgs
        ''' <summary>
        ''' Selects which event a queued item raises in the window procedure.
        ''' </summary>
        Public Enum PostEventConstants
            OnNothing
            OnPortEvent
            OnCommEvent
            OnGNetPlusEvent
            OnGNetEvent
            OnMonitorEvent
            OnGNetPlusErrorEvent
            OnGNetErrorEvent
        End Enum
        ''' <summary>
        ''' Integer, text and byte parameters; the PostEvent overloads set any parameter they do not
        ''' use to -1 or Nothing.
        ''' </summary>
        Public ReadOnly PostEvent As PostEventConstants = PostEventConstants.OnNothing
        Public ReadOnly EventParam As Integer
        Public ReadOnly EventParamEx As Integer
        Public ReadOnly EventParamText As String
        Public ReadOnly EventParamBytes As Byte()

        Public Sub New(ByVal iPostEvent As PostEventConstants, ByVal iEventParam As Integer, ByVal iEventParamEx As Integer, ByVal szEventParamText As String, ByVal bEventParamBytes As Byte())
            Me.PostEvent = iPostEvent
            Me.EventParam = iEventParam
            Me.EventParamEx = iEventParamEx
            Me.EventParamText = szEventParamText
            Me.EventParamBytes = bEventParamBytes
        End Sub

    End Class

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal iEventParamEx As Integer, ByVal szEventParam As String, ByVal bEventParams As Byte())

        ' Queues an event for the window thread. Only the call that makes the queue non-empty
        ' posts WM_GNET_POST_EVENT. While items wait, one message or the retry timer is already
        ' due, so later items ride on it.
        SyncLock m_oPostEventList
            With m_oPostEventList
                .Add(New PostEventArgs(iEvent, iEventParam, iEventParamEx, szEventParam, bEventParams))
                If .Count > 1 Then
                    ' Return if m_oPostEventList.Count > 1
                    Return
                End If
                sendGNetPostEvent()
            End With
        End SyncLock

    End Sub
    ''' <summary>
    ''' Posts a WM_GNET_POST_EVENT to the WinMsgMgr window rather than sending it, so the call
    ''' returns without waiting for handlers. Nothing is posted when the queue is empty.
    ''' </summary>
    Private Sub sendGNetPostEvent()
        Dim oMsg As System.Windows.Forms.Message
        SyncLock m_oPostEventList
            If m_oPostEventList.Count <= 0 Then
                Exit Sub
            End If

            oMsg.HWnd = m_oWinMsg.hWnd
            oMsg.Msg = WinMsgMgr.WM_GNET_POST_EVENT
            m_oWinMsg.PostMessage(oMsg)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Convenience overloads that set the parameters they lack to -1 or Nothing.
    ''' </summary>
    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal szEventParam As String)
        PostEvent(iEvent, iEventParam, -1, szEventParam, Nothing)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer)
        PostEvent(iEvent, iEventParam, -1, Nothing, Nothing)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal szEventParam As String)
        PostEvent(iEvent, -1, -1, szEventParam, Nothing)
    End Sub

    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal bEventParams As Byte())
        PostEvent(iEvent, iEventParam, -1, Nothing, bEventParams)
    End Sub
    Private Sub PostEvent(ByVal iEvent As PostEventArgs.PostEventConstants, ByVal iEventParam As Integer, ByVal iEventParamEx As Integer, ByVal bEventParams As Byte())
        PostEvent(iEvent, iEventParam, iEventParamEx, Nothing, bEventParams)
    End Sub

    ''' <summary>
    ''' Sums the bytes modulo 256. An iLength of -1, or a length past the end, means up to the end
    ''' of the array. For example, &amp;H41 and &amp;H42 give &amp;H83, and &amp;HFF and &amp;H02
    ''' give &amp;H01.
    ''' </summary>
    Private Function GNetCheckSum(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Byte
        Dim iRet As Integer, iRemainLength As Integer

        iRemainLength = bBuffer.Length - iOffset
        If iLength = -1 OrElse iLength > iRemainLength Then
            iLength = iRemainLength
        End If

        For i As Integer = iOffset To iOffset + iLength - 1
            iRet += bBuffer(i)
            iRet = iRet And &HFF
        Next

        Return CByte(iRet)
    End Function


#Region "Other"

    ''' <summary>
    ''' Sends function 0 to bAddress. It returns -1 if the query is not acknowledged and 0 for an
    ''' ACK without data. Otherwise it returns up to the first four data bytes as an Int32,
    ''' zero-padded. The second byte sets MaxPackageDataSize; without it the size falls back to 128.
    ''' For example, data &amp;H05 &amp;H40 gives 16389 on little-endian Windows and a 64-byte
    ''' block.
    ''' </summary>
    Public Function Polling(ByVal bAddress As Byte) As Integer
        Polling = -1

        If QueryEx(bAddress, &H0) = False Then
            Exit Function
        End If

        Dim bBufferArray() As Byte, iDefaultPackageDataSize As Integer = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE
        Polling = 0
        bBufferArray = Nothing
        If GetReplyValue(bBufferArray) = True AndAlso bBufferArray IsNot Nothing Then
            If bBufferArray.Length > 0 Then
                If bBufferArray.Length < 4 Then
                    ReDim Preserve bBufferArray(3)
                End If
                Polling = BitConverter.ToInt32(bBufferArray, 0)
                If bBufferArray.Length >= 2 Then
                    iDefaultPackageDataSize = CInt(bBufferArray(1))
                End If
            End If
        End If
        m_iMaxPackageDataSize = iDefaultPackageDataSize
    End Function


    ''' <summary>
    ''' Values of 16 or less become 16, and values over 255 become 255. Polling and PortOpen write
    ''' the field directly, without this clamp.
    ''' </summary>
    Public Property MaxPackageDataSize As Integer
        Get
            Return m_iMaxPackageDataSize
        End Get
        Set(value As Integer)
            Select Case value
                Case Is <= GNETPLUS_PACKAGE_MIN_DATA_SIZE 'GNET Plus Package Min Data Size
                    value = GNETPLUS_PACKAGE_MIN_DATA_SIZE

                Case Is > GNETPLUS_PACKAGE_MAX_DATA_SIZE 'GNET Plus Package Max Data Size
                    value = GNETPLUS_PACKAGE_MAX_DATA_SIZE

            End Select

            m_iMaxPackageDataSize = value
        End Set
    End Property


    ''' <summary>
    ''' Sends function 1 and decodes the reply data with Encoding.Default, dropping one trailing
    ''' zero byte. It returns Nothing when the query fails or the data is empty. For example,
    ''' &amp;H41 &amp;H42 &amp;H00 gives "AB".
    ''' </summary>
    Public Function GetVersion() As String
        Dim bResult As Boolean
        Dim bData As Byte()

        GetVersion = Nothing

        bResult = Me.Query(&H1)
        If bResult = False Then
            Return Nothing
        End If

        bData = Nothing
        bResult = GetReplyValue(bData)
        If bResult = False OrElse bData Is Nothing Then
            Return Nothing
        End If

        Dim iSize As Integer = 0
        If bData IsNot Nothing Then
            iSize = bData.Length
        End If
        If iSize > 0 AndAlso bData(iSize - 1) = 0 Then
            iSize -= 1 ' 不要 C 語言結束字符
        End If

        If iSize > 0 Then
            GetVersion = System.Text.Encoding.Default.GetString(bData, 0, iSize)
        End If
    End Function

    ''' <summary>
    ''' True only when non-empty text came back.
    ''' </summary>
    Public Function GetVersion(ByRef szVersion As String) As Boolean
        szVersion = GetVersion()
        Return szVersion IsNot Nothing AndAlso szVersion.Length > 0
    End Function

    ''' <summary>
    ''' Sends function 2 with the new address to bCurrentAddress. Success needs an ACK whose sender
    ''' address, which QueryEx copies into CurrentAddress, equals bNewAddress, so the device must
    ''' answer from its new address.
    ''' </summary>
    Public Overloads Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte) As Boolean
        Dim bResult As Boolean

        SetSlaveAddress = False

        bResult = QueryEx(bCurrentAddress, &H2, bNewAddress)
        If bResult = False Then
            Exit Function
        End If
        If CurrentAddress = bNewAddress Then
            SetSlaveAddress = True
        End If
    End Function

    Public Overloads Function SetSlaveAddress(ByVal bNewAddress As Byte) As Boolean
        Return SetSlaveAddress(CurrentAddress, bNewAddress)
    End Function

    ''' <summary>
    ''' Same request with five parameter bytes: the new address, then the serial number reversed
    ''' from BitConverter order, which puts the most significant byte first on little-endian
    ''' Windows. For example, &amp;H00012345 becomes &amp;H00 &amp;H01 &amp;H23 &amp;H45.
    ''' </summary>
    Public Overloads Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
        Dim bResult As Boolean
        Dim bData() As Byte

        ReDim bData(4)
        bData(0) = bNewAddress

        Dim bSlaveSerialNumber As Byte() = BitConverter.GetBytes(iSlaveSerialNumber)
        Array.Reverse(bSlaveSerialNumber)
        Array.Copy(bSlaveSerialNumber, 0, bData, 1, bSlaveSerialNumber.Length)


        SetSlaveAddress = False
        bResult = QueryEx(bCurrentAddress, &H2, bData)
        If bResult = False Then
            Exit Function
        End If
        If CurrentAddress = bNewAddress Then
            SetSlaveAddress = True
        End If
    End Function

    Public Overloads Function SetSlaveAddress(ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
        Return SetSlaveAddress(CurrentAddress, bNewAddress, iSlaveSerialNumber)
    End Function

    ''' <summary>
    ''' Sends function 3 with the password bytes; the String form encodes them with m_oEncoding.
    ''' </summary>
    Public Function Login(ByVal bPasswords As Byte()) As Boolean
        Return Query(&H3, bPasswords)
    End Function

    Public Function Login(ByVal szPassword As String) As Boolean
        Return Login(m_oEncoding.GetBytes(szPassword))
    End Function

    ''' <summary>
    ''' Sends function 4 with no parameters.
    ''' </summary>
    Public Function Logoff() As Boolean
        Return Query(&H4)
    End Function

    ''' <summary>
    ''' Sends function 5 with the new password bytes.
    ''' </summary>
    Public Function SetPassword(ByVal bPasswords As Byte()) As Boolean
        Return Query(&H5, bPasswords)
    End Function

    Public Function SetPassword(ByVal szPassword As String) As Boolean
        Return SetPassword(m_oEncoding.GetBytes(szPassword))
    End Function

    ''' <summary>
    ''' Reads an Integer's hex digits as decimal, so &amp;H59 gives 59. A digit from A to F fails
    ''' the parse and gives -1; for example, &amp;H5A gives -1.
    ''' </summary>
    Private Function BCDToValue(ByVal iBCDValue As Integer) As Integer
        BCDToValue = 0
        If Integer.TryParse(iBCDValue.ToString("X"), BCDToValue) = False Then
            BCDToValue = -1
        End If
    End Function

    ''' <summary>
    ''' Reads an Integer's decimal digits as hex, so 59 gives &amp;H59 and 7 gives &amp;H07. A
    ''' negative value fails the parse and gives -1.
    ''' </summary>
    Private Function ValueToBCD(ByVal iValue As Integer) As Integer
        ValueToBCD = 0
        If Integer.TryParse(CStr(iValue), Globalization.NumberStyles.HexNumber, Nothing, ValueToBCD) = False Then
            ValueToBCD = -1
        End If
    End Function

    ''' <summary>
    ''' 設置GNetPlus模塊內部時間
    ''' </summary>
    ''' <param name="dtDateAndTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDateTime(ByVal dtDateAndTime As Date) As Boolean
        ' Sends function 7 with seven BCD bytes: second, minute, hour, day of week, day, month,
        ' and the year minus 2000. Years outside 2000 to 2099 send nothing and set
        ' IDS_GNET_ERR_OUTOFSIZE. For example, 13:45:07 fills indices 0 to 2 with &H07, &H45 and
        ' &H13, and the year 2031 puts &H31 at index 6.
        Dim bResult As Boolean
        Dim bDateTime() As Byte, iYear, iTimeValue As Integer

        SetDateTime = False
        iYear = Year(dtDateAndTime)

        Select Case iYear
            Case 2000 To 2099
                ReDim bDateTime(GNETTIME_YEAR)

                iTimeValue = ValueToBCD(iYear - 2000)
                bDateTime(GNETTIME_YEAR) = CByte(iTimeValue)

                iTimeValue = ValueToBCD(Month(dtDateAndTime))
                bDateTime(GNETTIME_MONTH) = CByte(iTimeValue)

                iTimeValue = ValueToBCD(DateAndTime.Day(dtDateAndTime))
                bDateTime(GNETTIME_DAY) = CByte(iTimeValue)

                ' VB's Weekday counts Sunday as 1 through Saturday as 7 by default.
                iTimeValue = ValueToBCD(Weekday(dtDateAndTime))
                bDateTime(GNETTIME_DAYOFWEEK) = CByte(iTimeValue)

                iTimeValue = ValueToBCD(Hour(dtDateAndTime))
                bDateTime(GNETTIME_HOUR) = CByte(iTimeValue)

                iTimeValue = ValueToBCD(Minute(dtDateAndTime))
                bDateTime(GNETTIME_MINUTE) = CByte(iTimeValue)

                iTimeValue = ValueToBCD(Second(dtDateAndTime))
                bDateTime(GNETTIME_SECOND) = CByte(iTimeValue)

                bResult = Query(&H7, bDateTime)
                If bResult = True Then
                    SetDateTime = True
                End If

            Case Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE

        End Select

    End Function

    ''' <summary>
    ''' 讀取GNetPlus模塊內部時間
    ''' </summary>
    ''' <param name="dtDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function GetDateTime() As Date
        ' Passes its own return variable by reference, so the result is the device time or, on
        ' failure, the default Date.
        GetDateTime(GetDateTime)
    End Function

    ''' <summary>
    ''' Sends function 8 and decodes the first seven reply bytes in the same BCD layout as
    ''' SetDateTime; the day-of-week byte is not used.
    ''' </summary>
    Public Overloads Function GetDateTime(ByRef dtDateTime As Date) As Boolean
        Dim bResult As Boolean
        Dim bDateTime As Byte()
        Dim dtRecordDateTime As Date

        GetDateTime = False
        dtRecordDateTime = Nothing
        bResult = Query(&H8)
        If bResult = False Then
            Exit Function
        End If

        ' Pre-sized to seven bytes as the destination for GetReplyValue.
        ReDim bDateTime(GNETTIME_YEAR)
        bResult = GetReplyValue(bDateTime)
        If bResult = True Then
            dtRecordDateTime = New Date(BCDToValue(bDateTime(GNETTIME_YEAR)) + 2000, BCDToValue(bDateTime(GNETTIME_MONTH)), BCDToValue(bDateTime(GNETTIME_DAY)), BCDToValue(bDateTime(GNETTIME_HOUR)), BCDToValue(bDateTime(GNETTIME_MINUTE)), BCDToValue(bDateTime(GNETTIME_SECOND)))
            dtDateTime = dtRecordDateTime
            GetDateTime = True
        End If
    End Function

    ''' <summary>
    ''' Reads iLength bytes from device address iAddress into Value at iOffset, in blocks of
    ''' MaxPackageDataSize. A Nothing Value is allocated when iLength is positive. With an existing
    ''' array, an iLength of 0 or less means its full length, and the length is trimmed to fit. Each
    ''' block sends function 9 with the address high byte, the address low byte and the block
    ''' length.
    ''' </summary>
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef Value As Byte(), ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean
        Dim bParams(2) As Byte
        Dim iChunkAddress, iRegLen, iPtr, iStep As Integer

        GetRegister = False
        If iOffset < 0 Then iOffset = 0
        If Value IsNot Nothing Then
            If iLength <= 0 Then
                iLength = Value.Length
            End If
            If iOffset + iLength > Value.Length Then
                iLength = Value.Length - iOffset
            End If
        Else
            If iLength > 0 Then
                ReDim Value(iOffset + iLength - 1)
            End If
        End If

        If iLength <= 0 Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
            Exit Function
        End If

        GetRegister = True
        ' The block size is capped at 255, and a value of 0 or less, which Polling can set, falls
        ' back to 128.
        iStep = m_iMaxPackageDataSize
        If iStep > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
            iStep = GNETPLUS_PACKAGE_MAX_DATA_SIZE
        ElseIf iStep < 1 Then
            iStep = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE
        End If
        ' For example, 300 bytes from &H0100 in 128-byte blocks are read as 128 at &H0100, 128 at
        ' &H0180 and 44 at &H0200.
        For iPtr = 0 To iLength - 1 Step iStep
            iRegLen = iLength - iPtr
            If iRegLen > iStep Then iRegLen = iStep
            iChunkAddress = iAddress + iPtr

            ' Addresses are sent as 16 bits, so only the low two bytes of iChunkAddress reach the
            ' device.
            bParams(0) = CByte((iChunkAddress >> 8) And &HFF)
            bParams(1) = CByte(iChunkAddress And &HFF)
            bParams(2) = CByte(iRegLen And &HFF)
            bResult = Query(&H9, bParams)
            If bResult = True Then
                bResult = GetReplyValue(Value, iRegLen, iOffset + iPtr)
            End If

            ' The first failed block stops the read. Earlier blocks stay in Value, and
            ' LastErrorCode holds the failure.
            If bResult = False Then
                Exit For
            End If
        Next
        GetRegister = bResult

        ' On success, the stored reply is replaced by the whole value, and the reply list by a
        ' single entry built from it.
        If bResult = True Then
            m_oGNetPlusReply.Clear()
            m_oGNetPlusReply.Append(Value)

            SyncLock m_oGNetPlusReplys
                m_oGNetPlusReplys.Clear()
                m_oGNetPlusReplys.Add(New GNetBuffer(Value))
            End SyncLock
        End If

    End Function

    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Byte) As Boolean
        Dim iLength As Integer
        Dim bValue As Byte()

        ' Len gives the size of the value type: 1 for Byte, 2 for Short, 4 for Integer and 8 for
        ' Long. The wider overloads decode the bytes with BitConverter in the machine's order.
        iLength = Len(Value)
        ReDim bValue(iLength - 1)

        GetRegister = False
        If GetRegister(iAddress, iLength, bValue, 0) = True Then
            GetRegister = True
            Value = bValue(0)
        End If

    End Function

    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Short) As Boolean
        Dim iLength As Integer
        Dim bValue As Byte()

        iLength = Len(Value)
        ReDim bValue(iLength - 1)

        GetRegister = False
        If GetRegister(iAddress, iLength, bValue, 0) = True Then
            GetRegister = True
            ' On little-endian Windows, the bytes &H34 &H12 give &H1234.
            Value = BitConverter.ToInt16(bValue, 0)
        End If
    End Function

    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Integer) As Boolean
        Dim iLength As Integer
        Dim bValue As Byte()

        iLength = Len(Value)
        ReDim bValue(iLength - 1)

        GetRegister = False
        If GetRegister(iAddress, iLength, bValue, 0) = True Then
            GetRegister = True
            Value = BitConverter.ToInt32(bValue, 0)
        End If
    End Function

    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Long) As Boolean
        Dim iLength As Integer
        Dim bValue As Byte()

        iLength = Len(Value)
        ReDim bValue(iLength - 1)

        GetRegister = False
        If GetRegister(iAddress, iLength, bValue, 0) = True Then
            GetRegister = True
            Value = BitConverter.ToInt64(bValue, 0)
        End If
    End Function

    ''' <summary>
    ''' Reads iLength bytes and decodes them with m_oEncoding. An iLength of 0 or less returns False
    ''' with Value Nothing and sends nothing.
    ''' </summary>
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef Value As String) As Boolean
        Dim bValue As Byte()

        GetRegister = False
        Value = Nothing
        If iLength <= 0 Then
            Exit Function
        End If

        ReDim bValue(iLength - 1)
        If GetRegister(iAddress, iLength, bValue, 0) = True Then
            GetRegister = True
            Value = m_oEncoding.GetString(bValue)
        End If
    End Function


    ''' <summary>
    ''' Writes Value to device memory in blocks, each sent as function 10 with the address high
    ''' byte, the address low byte and the data. An iLength of 0 or less means the whole array. A
    ''' Nothing Value or an empty slice sets IDS_GNET_ERR_OUTOFSIZE and returns False without
    ''' sending.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal Value As Byte(), ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean
        Dim bWriteParams() As Byte = Nothing

        If iOffset < 0 Then iOffset = 0
        If Value IsNot Nothing Then
            If iLength <= 0 Then
                iLength = Value.Length
            End If
            If iOffset + iLength > Value.Length Then
                iLength = Value.Length - iOffset
            End If
        Else
            iLength = 0
        End If

        If iLength <= 0 Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
            Exit Function
        End If

        SetRegister = True
        Dim iPtr As Integer = 0, iStep As Integer, iWriteLength As Integer, iNewAddress As Integer
        iStep = m_iMaxPackageDataSize
        ' Two address bytes plus 253 data bytes fill the 255-byte parameter limit, so larger block
        ' sizes are cut to 253. For example, 300 bytes at &H0100 go out as 253 at &H0100 and 47 at
        ' &H01FD.
        If iStep > 253 Then 'GNET Package Max Data Size
            iStep = 253
        ElseIf iStep < 1 Then 'GNET Package Min Data Size
            iStep = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE
        End If
        For iPtr = 0 To iLength - 1 Step iStep
            iWriteLength = iLength - iPtr
            If iWriteLength > iStep Then iWriteLength = iStep
            iNewAddress = iAddress + iPtr

            ' The parameter array is reused while the block size repeats; only a shorter last
            ' block forces a new array.
            If bWriteParams Is Nothing OrElse 2 + iWriteLength <> bWriteParams.Length Then
                ReDim bWriteParams(2 + iWriteLength - 1)
            Else
                Array.Clear(bWriteParams, 0, bWriteParams.Length)
            End If
            bWriteParams(0) = CByte((iNewAddress >> 8) And &HFF)
            bWriteParams(1) = CByte(iNewAddress And &HFF)
            Array.Copy(Value, iOffset + iPtr, bWriteParams, 2, iWriteLength)

            bResult = Query(&HA, bWriteParams)
            ' Stops at the first unacknowledged block, and earlier blocks remain written.
            If bResult = False Then
                SetRegister = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' The numeric overloads write BitConverter bytes in machine order, and the String overloads
    ''' write m_oEncoding bytes. In the String form, iLength can trim the string's bytes.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Byte) As Boolean
        Dim bParams(0) As Byte

        bParams(0) = Value
        Return SetRegister(iAddress, -1, bParams, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Short) As Boolean
        Dim bParams() As Byte

        bParams = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bParams, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Integer) As Boolean
        Dim bParams() As Byte

        bParams = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bParams, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Long) As Boolean
        Dim bParams() As Byte

        bParams = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bParams, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal Value As String) As Boolean
        Dim bParams() As Byte

        bParams = m_oEncoding.GetBytes(Value)
        Return SetRegister(iAddress, iLength, bParams, 0)
    End Function

    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As String) As Boolean
        Dim bParams() As Byte

        bParams = m_oEncoding.GetBytes(Value)
        Return SetRegister(iAddress, -1, bParams, 0)
    End Function

    ''' <summary>
    ''' Sends function 11 and reads the reply data as a big-endian count of up to four bytes. The
    ''' bytes are reversed, padded with zeros and read with BitConverter. For example, &amp;H01
    ''' &amp;H02 gives 258 on little-endian Windows. It returns -1 on failure or empty data.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        Dim bResult As Boolean
        Dim bRecordCount As Byte()

        GetRecordCount = -1

        bResult = Query(&HB)
        If bResult = False Then
            Exit Function
        End If

        bRecordCount = Nothing
        bResult = GetReplyValue(bRecordCount)
        If bResult = False OrElse bRecordCount Is Nothing OrElse bRecordCount.Length <= 0 Then
            Exit Function
        End If

        Array.Reverse(bRecordCount, 0, bRecordCount.Length)
        If bRecordCount.Length < 4 Then
            ReDim Preserve bRecordCount(3)
        End If

        GetRecordCount = BitConverter.ToInt32(bRecordCount, 0)
    End Function

    ''' <summary>
    ''' Function 12 starts reading records and function 13 continues. The reply data is decoded only
    ''' when the query succeeded, and the decode result itself is not returned.
    ''' </summary>
    Public Function GetFirstRecord() As Boolean
        Return Me.Query(&HC)
    End Function

    Public Function GetFirstRecord(ByRef Value As String) As Boolean
        GetFirstRecord = Me.Query(&HC)
        If GetFirstRecord = True Then
            GetReplyValue(Value)
        End If
    End Function

    Public Function GetFirstRecord(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        GetFirstRecord = Me.Query(&HC)
        If GetFirstRecord = True Then
            GetReplyValue(Value, iLength, iOffset)
        End If
    End Function


    Public Function GetNextRecord() As Boolean
        Return Me.Query(&HD)
    End Function

    Public Function GetNextRecord(ByRef Value As String) As Boolean
        GetNextRecord = Me.Query(&HD)
        If GetNextRecord = True Then
            GetReplyValue(Value)
        End If
    End Function

    Public Function GetNextRecord(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        GetNextRecord = Me.Query(&HD)
        If GetNextRecord = True Then
            GetReplyValue(Value, iLength, iOffset)
        End If
    End Function

    ''' <summary>
    ''' Function 14 erases records and function 16 recovers them; AddRecord sends function 15 with
    ''' the record bytes.
    ''' </summary>
    Public Function EraseRecords() As Boolean
        Return Me.Query(&HE)
    End Function

    Public Function RecoverRecords() As Boolean
        Return Me.Query(&H10)
    End Function

    Public Function AddRecord(ByVal Value As String) As Boolean
        Return AddRecord(m_oEncoding.GetBytes(Value))
    End Function

    Public Function AddRecord(ByVal Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return Me.Query(&HF, Value, iLength, iOffset)
    End Function

    ''' <summary>
    ''' Sends function 30 with no parameters.
    ''' </summary>
    Public Function Reset() As Boolean

        Return Me.Query(&H1E)
    End Function

    ''' <summary>
    ''' Sends function 31 with no parameters.
    ''' </summary>
    Public Function GoToISP() As Boolean

        Return Me.Query(&H1F)
    End Function


#End Region

#End Region

#Region "GNetPlus RC500 Command Function"

    ''' <summary>
    ''' Used by GetReplyValue. When a decode failed and no error is recorded yet, it sets
    ''' IDS_GNET_ERR_LOSTBYTE if the last stored frame reports lost bytes. The result passes through
    ''' unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal bResult As Boolean) As Boolean
        If bResult = False AndAlso m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK Then
            If m_tGNetPlus.Package.IsLostByte = True Then
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Used by GetReplyValues. It resets the error, then derives it from the given reply's function
    ''' byte: an ACK with lost bytes, a NAK with its decoded error code, or unknown for anything
    ''' else. The decode result passes through unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal oGNetBuffer As GNetBuffer, ByVal bResult As Boolean) As Boolean
        Dim iErrorCode As Integer
        With oGNetBuffer
            m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
            Select Case .Buffer(GNETPACKAGE_FUNCTION)
                Case GNET_ACK
                    If .IsLostByte Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
                    End If
                Case GNET_NAK
                    .GNetCopyTo(iErrorCode)
                    m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
                Case Else
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
            End Select
        End With
        Return bResult
    End Function
    ''' <summary>
    ''' Default window in milliseconds for collecting further replies after the first one; 0
    ''' disables it. QueryEx uses it when its own argument is negative.
    ''' </summary>
    Private m_iWaitMultipleReplyTimeout As Integer = 0
    Public Property WaitMultipleReplyTimeout As Integer
        Get
            Return m_iWaitMultipleReplyTimeout
        End Get
        Set(value As Integer)
            m_iWaitMultipleReplyTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' The GetReplyValues family reads the last query's reply list by index. An index outside the
    ''' list throws from List.Item.
    ''' </summary>
    Public Function GetReplyValuesCount() As Integer
        Return m_oGNetPlusReplys.Count
    End Function
    Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
        Return m_oGNetPlusReplys.Item(iIndex).GetDataSize()
    End Function
    ''' <summary>
    ''' Returns the live list, which the reader thread may extend while it is being read.
    ''' </summary>
    Friend Function GetReplyValues() As List(Of GNetBuffer)
        Return m_oGNetPlusReplys
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        bReplyCode = 0
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
            bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' With the default arguments, decodes the frame straight into Value. Otherwise it extracts the
    ''' data bytes and copies the requested length and offset through a ByteBuffer.
    ''' </summary>
    Private Function CopyReplyData(ByVal oGNetBuffer As GNetBuffer, ByRef Value As Byte(), ByVal iLength As Integer, ByVal iOffset As Integer) As Boolean
        If iLength = -1 AndAlso iOffset = 0 Then
            Return oGNetBuffer.GNetCopyTo(Value)
        End If
        Dim bData() As Byte = Nothing, oData As New ByteBuffer
        If oGNetBuffer.GNetCopyTo(bData) = False OrElse bData Is Nothing Then
            Return False
        End If
        oData.Append(bData)
        Return oData.CopyTo(Value, iOffset, iLength)
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        bReplyCode = 0
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = CopyReplyData(oGNetBuffer, Value, iLength, iOffset)
            bResult = CheckLostByte(oGNetBuffer, bResult)
            bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = CopyReplyData(oGNetBuffer, Value, iLength, iOffset)
            bResult = CheckLostByte(oGNetBuffer, bResult)
        End If
        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Short) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer

        bReplyCode = 0
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
            bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Short) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
        End If
        Return bResult
    End Function


    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Integer) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer

        bReplyCode = 0
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
            bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
        End If

        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Integer) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
        End If
        Return bResult
    End Function

    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        bReplyCode = 0
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
            bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False, oGNetBuffer As GNetBuffer
        oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
        If oGNetBuffer IsNot Nothing Then
            bResult = oGNetBuffer.GNetCopyTo(Value)
            bResult = CheckLostByte(oGNetBuffer, bResult)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the live reply buffer, not a copy.
    ''' </summary>
    Friend Function GetReplyValue() As ByteBuffer
        Return m_oGNetPlusReply
    End Function

    ''' <summary>
    ''' The GetReplyValue family decodes the last query's reply data into Value with
    ''' ByteBuffer.CopyTo.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value, iOffset, iLength))
    End Function

    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    ''' <summary>
    ''' Byte count of the last reply's data, which is 0 after a bare ACK.
    ''' </summary>
    Public Function GetReplyValueSize() As Integer
        Return m_oGNetPlusReply.GetSize
    End Function

#Region "GNetPlus Property"


    ''' <summary>
    ''' True while any command is in progress or waiting for the command lock.
    ''' </summary>
    Public ReadOnly Property GNetBusy As Boolean
        Get
            Return m_iBusy <> 0
        End Get
    End Property


    ''' <summary>
    ''' ACK and NAK are ignored on assignment, because frames carrying the event code are not taken
    ''' as replies.
    ''' </summary>
    Public Property GNetPlusEventCode As Byte
        Get
            Return m_bGNetPlusEventCode
        End Get
        Set(value As Byte)
            Select Case value
                Case GNET_ACK, GNET_NAK   'Do Not Change ACK & NACK
                Case Else
                    m_bGNetPlusEventCode = value
            End Select
        End Set
    End Property


    ''' <summary>
    ''' True turns on all three monitor types, and False turns them all off. Reading it reports
    ''' whether any type is on.
    ''' </summary>
    Public Property IsMonitor As Boolean
        Get
            Return (CommMonitorType <> CommMonitorTypeConstants.comMonitorNone)
        End Get
        Set(value As Boolean)
            If value = True Then
                CommMonitorType = CommMonitorTypeConstants.comMonitorAll
            Else
                CommMonitorType = CommMonitorTypeConstants.comMonitorNone
            End If
        End Set
    End Property

#End Region


#End Region

#Region "Private Object Property..."

#Region "GNetPlus Define..."
    ''' <summary>
    ''' Makes CommEvent report the event for the length of the OnComm raise, then restores the
    ''' previous value, so nested raises each see their own event.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Sub fireOnCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
        Dim iPrevousCommEvent As IMSComm.CommEventConstants
        iPrevousCommEvent = m_iCommEvent
        m_iCommEvent = iCommEvent
        RaiseEvent OnComm(Me)
        m_iCommEvent = iPrevousCommEvent
    End Sub

#End Region
    ''' <summary>
    ''' Created with the first queued message, on the window procedure's thread, which is where a
    ''' Windows Forms timer ticks.
    ''' </summary>
    Private WithEvents m_oTimerPostEvent As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' Depth of nested drains; a handler that pumps messages can run another drain inside this one.
    ''' </summary>
    Private m_iDoEventCount As Integer = 0
    <DebuggerNonUserCode()>
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As System.Windows.Forms.Message) Handles m_oWinMsg.WindowProc
        ' WM_GNET_EVENT carries a comm event in WParam. comEvReceive is parsed here instead of
        ' being raised.
        If oMsg.Msg = WinMsgMgr.WM_GNET_EVENT Then
            Dim iEvent As IMSComm.CommEventConstants
            iEvent = CType(oMsg.WParam.ToInt32, IMSComm.CommEventConstants)

            If iEvent = IMSComm.CommEventConstants.comEvReceive Then
                OnDataReceive()
                Exit Sub
            End If

            fireOnCommEvent(iEvent)
            Exit Sub
        End If

        ' WM_GNET_POST_EVENT drains queued events on the window thread for at most 25 ms per
        ' message. Whatever is left goes to a 1 ms timer that posts it again, so a flood of
        ' events cannot freeze the UI.
        If oMsg.Msg = WinMsgMgr.WM_GNET_POST_EVENT Then
            Dim oPostEvent As PostEventArgs
            Dim oReSendPostMsgTimeout As New Timeout(25)
            Dim oPostEventList As List(Of PostEventArgs)

            If m_oTimerPostEvent Is Nothing Then
                m_oTimerPostEvent = New System.Windows.Forms.Timer
                m_oTimerPostEvent.Interval = 1
            End If

            ' Stopped while draining, so a tick cannot post a second message in the meantime.
            m_oTimerPostEvent.Enabled = False

            oPostEventList = m_oPostEventList
            m_iDoEventCount += 1
            oReSendPostMsgTimeout.Reset()
            Do While oPostEventList.Count > 0 AndAlso oReSendPostMsgTimeout.IsTimeout = False

                SyncLock m_oPostEventList
                    ' Items are taken one at a time under the lock, so the reader thread can keep
                    ' adding while handlers run.
                    oPostEvent = oPostEventList.Item(0)
                    oPostEventList.Remove(oPostEvent)
                End SyncLock

                ' A handler that throws is skipped, so later events are still raised.
                Try
                    With oPostEvent
                        Select Case .PostEvent
                            Case PostEventArgs.PostEventConstants.OnPortEvent
                                RaiseEvent OnPort(Me, CType(.EventParam, IMSComm.CommPortEventConstants), .EventParamText)

                            Case PostEventArgs.PostEventConstants.OnGNetEvent
                                RaiseEvent OnGNetEvent(Me, .EventParamText)
                            Case PostEventArgs.PostEventConstants.OnGNetErrorEvent
                                RaiseEvent OnGNetError(Me, .EventParamBytes)
                            Case PostEventArgs.PostEventConstants.OnGNetPlusEvent
                                RaiseEvent OnGNetPlus(Me, .EventParam, .EventParamBytes)
                            Case PostEventArgs.PostEventConstants.OnGNetPlusErrorEvent
                                RaiseEvent OnGNetPlusError(Me, .EventParamBytes)

                            Case PostEventArgs.PostEventConstants.OnCommEvent
                                fireOnCommEvent(CType(oPostEvent.EventParam, IMSComm.CommEventConstants))

                            Case PostEventArgs.PostEventConstants.OnMonitorEvent
                                RaiseEvent OnMonitor(Me, CType(.EventParam, CommMonitorTypeConstants), CType(.EventParamEx, CommMonitorEventConstants), .EventParamBytes)


                        End Select
                    End With
                Catch ex As Exception
                End Try

            Loop

            m_iDoEventCount -= 1

            ' Only the outermost drain arms the retry timer, and only if items are left.
            If m_iDoEventCount = 0 AndAlso oPostEventList.Count > 0 Then
                m_oTimerPostEvent.Enabled = True
            End If
            oPostEventList = Nothing
        End If
    End Sub

    <DebuggerNonUserCode()>
    Private Sub m_oTimerPostEvent_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oTimerPostEvent.Tick

        ' Disabled first so that one tick posts exactly one WM_GNET_POST_EVENT.
        m_oTimerPostEvent.Enabled = False
        sendGNetPostEvent()
    End Sub
#End Region


#Region "Windows Forms Designer Component"

#Region "GNET Layer Define"
    Public Class OnReplyWithoutQueryArgs
        Inherits System.EventArgs
        ''' <summary>
        ''' A handler sets this to claim the frame; unclaimed frames go to general data and to the
        ''' reply list.
        ''' </summary>
        Public Handled As Boolean = False
        Public ReadOnly Address As Integer
        Public ReadOnly ReplyCode As Integer
        Public ReadOnly ReplyDatas As Byte()

        Public Sub New(ByVal iAddress As Integer, ByVal iReplyCode As Integer, ByVal bReplyDatas As Byte())
            Me.Address = iAddress
            Me.ReplyCode = iReplyCode
            Me.ReplyDatas = bReplyDatas
        End Sub

        ''' <summary>
        ''' 0 when the reply had no data.
        ''' </summary>
        Public ReadOnly Property ReplyDataLength As Integer
            Get
                Dim iDataLength As Integer = 0
                If Me.ReplyDatas IsNot Nothing Then
                    iDataLength = Me.ReplyDatas.Length
                End If
                Return iDataLength
            End Get
        End Property
    End Class

#End Region

#End Region

    ''' <summary>
    ''' One entry of the port list built by NumberOfCommPorts: a port name and the class text its
    ''' driver reported.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Class PortInfo
        Public ReadOnly PortName As String
        Public ReadOnly PortClass As String

        Public Sub New(ByVal szPortName As String, ByVal szPortClass As String)
            Me.PortName = szPortName
            Me.PortClass = szPortClass
        End Sub
    End Class

    ''' <summary>
    ''' Bit flags kept in m_iGNetCMDMode. Each mask is the complement used with And to clear one
    ''' bit: &amp;HFFFFFFFE clears GNetPlus and &amp;HFFFFFFFD clears GNet.
    ''' </summary>
    Private Enum GNetCMDModeConstants
        GNetCMD_None = &H0
        GNetCMD_GNetPlus = &H1
        GNetCMD_GNetPlus_Mask = &HFFFFFFFE 'For And
        GNetCMD_GNet = &H2
        GNetCMD_GNet_Mask = &HFFFFFFFD 'For And
    End Enum

End Class
