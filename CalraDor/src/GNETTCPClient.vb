' Splits an incoming TCP byte stream into binary frames (SOH, address, code, length, data,
' CRC-16), text frames (STX … CR) and plain bytes, and offers blocking request/reply calls over
' the same connection. fireOnReceive runs the parsing state machine and passes complete frames to
' OnGNetPlusPackage or OnGNetPackage. Those either hand the frame to a waiting Query or
' SendGNetCMD through a reply field and a ManualResetEvent, or raise OnGNetPlusEvent or
' OnGNetEvent. Plain bytes go on to the base class. Each request kind allows one call at a time,
' guarded by its status field, and waits by pumping the message loop until signalled or timed out.
Imports System.Text

<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class GNetTCPClient
    Inherits CalraDor.NetTCPClient

    Public Event OnGNetPlusEvent As OnGNetPlusEventHandler

#Region "Constants Definitions"
    ''' <summary>
    ''' The CRC starts from this preset and shifts right, XORing this polynomial in whenever the bit
    ''' shifted out is 1, so data bits are taken least significant first.
    ''' </summary>
    Private Const CRC_PRESET As Integer = &HFFFF
    Private Const CRC_POLYNOM As Integer = &HA001

    Private Const ASC_NUL As Byte = &H0
    Private Const ASC_SOH As Byte = &H1
    Private Const ASC_STX As Byte = &H2
    Private Const ASC_CR As Byte = &HD
    Private Const ASC_ACK As Byte = &H6
    Private Const ASC_NAK As Byte = &H15

    ''' <summary>
    ''' Byte offsets inside a binary frame. CRC and event offsets are relative to the data length:
    ''' the CRC high byte sits at 4 + length, so with 2 data bytes it is at index 6, the low byte at
    ''' 7, and the frame is 8 bytes long (header size 6 + 2).
    ''' </summary>
    Private Const PACKAGE_HEADER As Integer = &H0
    Private Const PACKAGE_ADDRESS As Integer = &H1
    Private Const PACKAGE_CODE As Integer = &H2
    Private Const PACKAGE_DATA_LENGTH As Integer = &H3
    Private Const PACKAGE_DATA As Integer = &H4
    Private Const PACKAGE_EVENT_ID As Integer = &H4
    Private Const PACKAGE_EVENT_DATA As Integer = &H5
    Private Const PACKAGE_CRC16_HIGH As Integer = &H4
    Private Const PACKAGE_CRC16_LOW As Integer = &H5
    Private Const PACKAGE_CRC16_SIZE As Integer = &H2
    Private Const PACKAGE_HEADER_SIZE As Integer = &H6

    Private Const PACKAGE_GNET_CODE As Integer = &H1
    Private Const PACKAGE_GNET_DATA As Integer = &H2
#End Region

    ''' <summary>
    ''' Query sets this to Waiting while it waits; OnGNetPlusPackage moves it to Ack or Nak, and
    ''' Query puts it back to Idle when done.
    ''' </summary>
    Private m_iQueryStatus As SendCmdStepConstants = SendCmdStepConstants.Idle

    ''' <summary>
    ''' Guards m_oRxBufferList and m_bIsOnReceive between overlapping fireOnReceive calls.
    ''' </summary>
    Private ReadOnly RECEIVE_BUFFER_LOCK As String = "RECEIVE_BUFFER_LOCK"

    ''' <summary>
    ''' Chunks received while another call is already parsing wait in this list until that call
    ''' drains it.
    ''' </summary>
    Private m_oRxBufferList As New List(Of Byte())
    Private m_bReplyBuffer As Byte() = Nothing

    ''' <summary>
    ''' Number of bytes of the frame being assembled in m_bRxBuffer; 0 means no frame is open, and
    ''' the next byte decides whether a frame starts.
    ''' </summary>
    Private m_iRxBufferCount As Integer = 0
    Private m_bRxBuffer As Byte()

    Private m_bIsOnReceive As Boolean

    ''' <summary>
    ''' Tick count at the end of the last parse pass; a gap over 3000 ms drops any half-built frame.
    ''' </summary>
    Private m_iReceiveTickCount As Integer = Environment.TickCount

    ''' <summary>
    ''' As an Integer literal this is -1, a value no event ID read from a single byte (0 to 255) can
    ''' take.
    ''' </summary>
    Public Const EVENT_ID_NOT_EVENT As Integer = &HFFFFFFFF

    Private m_bCurrentAddress As Byte = 0
    ''' <summary>
    ''' Default wait in milliseconds for the overloads that take no timeout.
    ''' </summary>
    Private m_iGNetTimeout As Integer = 3000

    Private m_bIsCancel As Boolean = False
    Private m_iQueryTickCount As Integer
    Private m_oQueryWait As New System.Threading.ManualResetEvent(False)

    ''' <summary>
    ''' GPIO timeouts are sent in units of 100 ms.
    ''' </summary>
    Public Const TIMEOUT_INFINITE As Integer = 0
    Public Const TIMEOUT_UNIT_MS As Integer = 100

    ''' <summary>
    ''' Set on a pin byte in a GPIO command to say that a timeout byte follows the status byte.
    ''' </summary>
    Public Const WITH_TIMEOUT_FLAG As Byte = &H40

    ''' <summary>
    ''' First byte of a chunk that arrived while no frame was open; SendGNetCMD reads it to detect a
    ''' single ACK or NAK byte in reply.
    ''' </summary>
    Private m_bOneByteReply As Byte

    ''' <summary>
    ''' SendGNetCMD counterpart of m_iQueryStatus: Waiting during a text command, Idle otherwise.
    ''' </summary>
    Private m_iSendCMDStatus As SendCmdStepConstants = SendCmdStepConstants.Idle

    Private m_oSendCmdWait As New System.Threading.ManualResetEvent(False)
    Private m_bGNetBuffer As Byte()

#Region "FromClient"
    Public Event OnGNetEvent As OnGNetEventHandler

    ''' <summary>
    ''' Each chunk is queued under the lock, but only the call that finds m_bIsOnReceive False
    ''' parses. Other calls just queue and return, so bytes are parsed in arrival order by one
    ''' thread at a time. Parsing runs outside the lock, and the loop runs again if more chunks
    ''' arrived meanwhile.
    ''' </summary>
    Protected Overrides Sub fireOnReceive(ByVal iBytesToReceive As Integer, ByVal bBuffer() As Byte)
        Dim iReceiveTickCount As Integer = Environment.TickCount
        Dim oPlainBytes As New List(Of Byte)
        Dim oRxBufferList As List(Of Byte()) = Nothing
        Dim bTempBuffer As Byte()
        Dim bIsOnReceive As Boolean

        SyncLock RECEIVE_BUFFER_LOCK
            bIsOnReceive = m_bIsOnReceive
            ' A frame left open for over 3000 ms is dropped, so stray bytes from an old
            ' transmission cannot join a new one.
            If Math.Abs(iReceiveTickCount - m_iReceiveTickCount) > 3000 Then
                m_iRxBufferCount = 0
            End If
            ' Only the first byte of a chunk that starts outside any frame is kept. A lone ACK or
            ' NAK byte is recognised from it later.
            If iBytesToReceive > 0 Then
                If m_iRxBufferCount = 0 Then
                    m_bOneByteReply = bBuffer(0)
                End If
            End If

            ' 263 bytes covers the largest binary frame, a 6-byte header plus a data length of up
            ' to 255.
            If m_bRxBuffer Is Nothing Then
                m_bRxBuffer = New Byte(262) {}
            End If

            Try
                m_oRxBufferList.Add(bBuffer)
            Catch ex As Exception
                fireOnError("GNetTCPClient.fireOnReceive()", ex)
            End Try

            'Just one instance in this function at one time.
            If Not bIsOnReceive Then
                m_bIsOnReceive = True

                'Backup the buffer and clear the original buffer.
                Try
                    oRxBufferList = New List(Of Byte())()
                    oRxBufferList.AddRange(m_oRxBufferList)
                    m_oRxBufferList.Clear()
                Catch ex As Exception
                    fireOnError("GNetTCPClient.fireOnReceive()", ex)
                End Try

            End If
        End SyncLock

        Try
            ' Each pass drains the local list, then reports plain bytes, then checks the shared
            ' queue again. It leaves only when that queue is empty.
            Do While oRxBufferList IsNot Nothing
                Try
                    iReceiveTickCount = Environment.TickCount

                    Do While oRxBufferList.Count > 0
                        bBuffer = oRxBufferList.Item(0)
                        oRxBufferList.Remove(bBuffer)

                        iBytesToReceive = bBuffer.Length
                        For iIndex As Integer = 0 To iBytesToReceive - 1
                            Dim bOneByte As Byte = bBuffer(iIndex)
                            ' A frame that has filled the buffer without completing is dropped,
                            ' and the current byte starts a fresh search.
                            If m_iRxBufferCount >= m_bRxBuffer.Length Then
                                m_iRxBufferCount = 0
                            End If

                            ' With no frame open, SOH starts a binary frame and STX starts a text
                            ' frame. Any other byte goes to the plain byte list for the base
                            ' class.
                            If m_iRxBufferCount = 0 Then
                                If bOneByte = ASC_SOH Then
                                    m_bRxBuffer(m_iRxBufferCount) = bOneByte
                                    m_iRxBufferCount += 1
                                ElseIf bOneByte = ASC_STX Then
                                    m_bRxBuffer(m_iRxBufferCount) = bOneByte
                                    m_iRxBufferCount += 1
                                Else
                                    oPlainBytes.Add(bOneByte)
                                End If
                            Else
                                If m_bRxBuffer(0) = ASC_SOH Then
                                    m_bRxBuffer(m_iRxBufferCount) = bOneByte
                                    m_iRxBufferCount += 1
                                    ' After the 6 header bytes, the length byte at index 3 fixes
                                    ' the frame size. With length 3, the frame is complete when 9
                                    ' bytes are held.
                                    If m_iRxBufferCount >= PACKAGE_HEADER_SIZE Then
                                        'GNet plus private package.
                                        Dim iPackageDataLength As Integer = m_bRxBuffer(PACKAGE_DATA_LENGTH)
                                        If m_iRxBufferCount >= iPackageDataLength + PACKAGE_HEADER_SIZE Then
                                            ' The CRC covers the address through the last data
                                            ' byte, offset 1 and 3 + length bytes. It is compared
                                            ' with the big-endian pair that follows. A mismatch
                                            ' discards the frame silently.
                                            If GNetTCPClient.GNetPlusCRC16(m_bRxBuffer, PACKAGE_ADDRESS, PACKAGE_HEADER_SIZE + iPackageDataLength - PACKAGE_CRC16_SIZE - 1) = (CInt(m_bRxBuffer(PACKAGE_CRC16_HIGH + iPackageDataLength)) << 8 Or CInt(m_bRxBuffer(PACKAGE_CRC16_LOW + iPackageDataLength))) Then
                                                bTempBuffer = New Byte(m_iRxBufferCount - 1) {}

                                                Array.Copy(m_bRxBuffer, 0, bTempBuffer, 0, m_iRxBufferCount)

                                                m_iRxBufferCount = 0
                                                Call OnGNetPlusPackage(bTempBuffer)
                                            Else
                                                m_iRxBufferCount = 0
                                            End If
                                        End If
                                    End If
                                ElseIf m_bRxBuffer(0) = ASC_STX Then
                                    ' SOH inside an open text frame ends that frame early. Its
                                    ' bytes so far go out as plain data, and a binary frame starts
                                    ' with this SOH.
                                    If bOneByte = ASC_SOH Then
                                        For iBufferIndex As Integer = 0 To m_iRxBufferCount - 1
                                            oPlainBytes.Add(m_bRxBuffer(iBufferIndex))
                                        Next
                                        m_bRxBuffer(0) = bOneByte
                                        m_iRxBufferCount = 1
                                    Else
                                        'GNet string package.
                                        m_bRxBuffer(m_iRxBufferCount) = bOneByte
                                        m_iRxBufferCount += 1
                                        'Check the string package complete?
                                        If bOneByte = ASC_CR Then
                                            bTempBuffer = New Byte(m_iRxBufferCount - 1) {}
                                            Array.Copy(m_bRxBuffer, 0, bTempBuffer, 0, m_iRxBufferCount)
                                            m_iRxBufferCount = 0
                                            Call OnGNetPackage(bTempBuffer)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Loop
                Catch ex As Exception
                    fireOnError("GNetTCPClient.fireOnReceive()", ex)
                End Try

                ' Wakes SendGNetCMD when a waiting text command got a one-byte ACK or NAK reply.
                ' iBytesToReceive here is the length of the last chunk parsed, so only a chunk of
                ' exactly one byte counts.
                If Me.m_iSendCMDStatus = SendCmdStepConstants.Waiting Then
                    Select Case m_bOneByteReply
                        Case ASC_ACK, ASC_NAK
                            If iBytesToReceive = 1 Then
                                m_oSendCmdWait.Set()
                            End If
                    End Select
                End If

                ' Bytes outside any frame, including a lone ACK or NAK, are passed to the base
                ' class in one batch for each pass.
                If oPlainBytes.Count > 0 Then
                    Dim bData As Byte() = oPlainBytes.ToArray()
                    MyBase.fireOnReceive(oPlainBytes.Count, bData)
                    oPlainBytes.Clear()
                End If

                iReceiveTickCount = Environment.TickCount
                m_iReceiveTickCount = iReceiveTickCount

                ' Chunks queued by other calls while this one was draining are taken here. The
                ' flag is cleared under the same lock that finds the queue empty.
                SyncLock RECEIVE_BUFFER_LOCK
                    If m_oRxBufferList.Count > 0 Then
                        oRxBufferList.AddRange(m_oRxBufferList)
                        m_oRxBufferList.Clear()
                    Else
                        oRxBufferList = Nothing
                        m_bIsOnReceive = False
                    End If
                End SyncLock
            Loop
        Catch ex As Exception
            fireOnError("GNetTCPClient.fireOnReceive()", ex)
        End Try
        SyncLock RECEIVE_BUFFER_LOCK
            ' Only the call that drained the queue and left it early sets the flag back to False.
            If oRxBufferList IsNot Nothing Then
                m_bIsOnReceive = False
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' ACK and NAK frames are always stored as the latest reply and signal Query. They are
    ''' swallowed only while a Query is waiting. All other codes, and ACK or NAK with no Query
    ''' waiting, are raised as OnGNetPlusEvent.
    ''' </summary>
    Private Sub OnGNetPlusPackage(ByVal bPackageBuffer As Byte())
        Dim bIsFireOnReceive As Boolean = True
        Dim eReplyCode As ReplyCodeConstants = CType(bPackageBuffer(PACKAGE_CODE), ReplyCodeConstants)

        Select Case eReplyCode
            Case ReplyCodeConstants.ACK, ReplyCodeConstants.NAK
                m_bReplyBuffer = bPackageBuffer
                m_oQueryWait.Set()

                If m_iQueryStatus = SendCmdStepConstants.Waiting Then
                    If eReplyCode = ReplyCodeConstants.ACK Then
                        m_iQueryStatus = SendCmdStepConstants.Ack
                    Else
                        m_iQueryStatus = SendCmdStepConstants.Nak
                    End If
                    bIsFireOnReceive = False
                End If
        End Select

        If bIsFireOnReceive Then
            Dim oGNetPlusEvent As GNetPlusEventArgs
            Dim iAddress As Integer
            Dim iPackageDataLength As Integer
            Dim iDataOffset As Integer
            Dim iEventID As Integer = EVENT_ID_NOT_EVENT
            Dim bDatas As Byte()

            iAddress = bPackageBuffer(PACKAGE_ADDRESS)
            iPackageDataLength = bPackageBuffer(PACKAGE_DATA_LENGTH)

            iDataOffset = PACKAGE_DATA
            ' An EVENT frame with more than one data byte takes its first data byte as the event
            ' ID. Example: length 3 gives ID at index 4 and 2 data bytes from index 5. Other
            ' frames keep all data and ID -1.
            If eReplyCode = ReplyCodeConstants.EVENT AndAlso iPackageDataLength > 1 Then
                iPackageDataLength -= 1
                iDataOffset = PACKAGE_EVENT_DATA
                iEventID = bPackageBuffer(PACKAGE_EVENT_ID)
            End If

            bDatas = New Byte(iPackageDataLength - 1) {}
            Array.Copy(bPackageBuffer, iDataOffset, bDatas, 0, iPackageDataLength)
            oGNetPlusEvent = New GNetPlusEventArgs(iAddress, eReplyCode, iEventID, bDatas)
            fireGNetPlusEvent(oGNetPlusEvent)
        End If
    End Sub

    ''' <summary>
    ''' Bitwise CRC-16 over iLength bytes starting at iOffset. Each byte is XORed into the low end,
    ''' then eight right shifts are made, XORing the polynomial when the dropped bit is 1. The
    ''' result fits in 16 bits because the preset and polynomial do.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1006")> Protected Shared Function GNetPlusCRC16(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim iCRC As Integer = CRC_PRESET
        Dim iFor As Integer
        Dim iBit As Integer

        For iFor = iOffset To iOffset + iLength - 1
            iCRC = iCRC Xor bBuffer(iFor)
            For iBit = 0 To 8 - 1
                If (iCRC And &H1) = &H1 Then
                    iCRC = (iCRC >> 1) Xor CRC_POLYNOM
                Else
                    iCRC = iCRC >> 1
                End If
            Next
        Next
        GNetPlusCRC16 = iCRC
    End Function

    ''' <summary>
    ''' Exceptions thrown by event handlers are discarded, so a handler failure does not stop
    ''' parsing.
    ''' </summary>
    Protected Overridable Sub fireGNetPlusEvent(ByVal oGNetPlusEvent As GNetPlusEventArgs)
        Try
            RaiseEvent OnGNetPlusEvent(Me, oGNetPlusEvent)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds SOH, address, code, data length, params, then the CRC high and low bytes. Nothing
    ''' params give a 6-byte frame with length 0. The length is stored in one byte, so params longer
    ''' than 255 make CByte throw.
    ''' </summary>
    Private Function MakeGNetPlusPackage(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal bParams As Byte()) As Byte()
        Dim bBuffer() As Byte
        Dim iCRC As Integer
        Dim iParamsLength As Integer = 0

        If bParams IsNot Nothing Then
            iParamsLength = bParams.Length
        End If

        bBuffer = New Byte(PACKAGE_HEADER_SIZE + iParamsLength - 1) {}

        bBuffer(PACKAGE_HEADER) = ASC_SOH     '0: the header of packages.
        bBuffer(PACKAGE_ADDRESS) = bAddress      '1: Address
        bBuffer(PACKAGE_CODE) = bFunction     '2: code
        bBuffer(PACKAGE_DATA_LENGTH) = CByte(iParamsLength) '3: data byte length.
        If iParamsLength > 0 Then
            Array.Copy(bParams, 0, bBuffer, PACKAGE_DATA, iParamsLength)
        End If
        ' The CRC is taken over the same span the receiver checks: from the address through the
        ' last param byte.
        iCRC = GNetTCPClient.GNetPlusCRC16(bBuffer, PACKAGE_ADDRESS, PACKAGE_HEADER_SIZE + iParamsLength - PACKAGE_CRC16_SIZE - 1)

        bBuffer(PACKAGE_DATA + iParamsLength) = CByte((iCRC >> 8) And &HFF)
        bBuffer(PACKAGE_DATA + iParamsLength + 1) = CByte(iCRC And &HFF)

        MakeGNetPlusPackage = bBuffer
    End Function

    Public Property CurrentAddress As Byte
        Get
            CurrentAddress = m_bCurrentAddress
        End Get
        Set(value As Byte)
            m_bCurrentAddress = value
        End Set
    End Property

    Public Property GNetTimeout As Integer
        Get
            GNetTimeout = m_iGNetTimeout
        End Get
        Set(value As Integer)
            m_iGNetTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Sends one binary frame and waits for an ACK or NAK frame. Returns True only for ACK, but
    ''' copies reply data into bResultBuffer for NAK too. If another Query is in progress, it
    ''' returns False at once with bResultBuffer Nothing. Send and receive errors are reported
    ''' through fireOnError, and the call then returns False.
    ''' </summary>
    Public Function Query(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal bParams As Byte(), ByRef bResultBuffer As Byte(), ByVal iTimeout As Integer) As Boolean
        Dim bIsSuccess As Boolean = False
        Dim bSend As Byte()
        Dim iDataLength As Integer

        bResultBuffer = Nothing
        ' Checking Idle and then setting Waiting is what keeps overlapping Query calls out.
        If m_iQueryStatus = SendCmdStepConstants.Idle Then
            m_iQueryStatus = SendCmdStepConstants.Waiting
            Try
                ' The old reply is cleared and the event reset before sending, so a reply left
                ' from an earlier call cannot be read as this one's.
                m_bReplyBuffer = Nothing
                m_oQueryWait.Reset()

                bSend = MakeGNetPlusPackage(bAddress, bFunction, bParams)
                If MyBase.AsyncSend(bSend, 0, bSend.Length) Then
                    ' A timeout of 0 or less skips waiting, so the reply is read at once and is
                    ' normally still Nothing.
                    If iTimeout > 0 Then
                        m_iQueryTickCount = Environment.TickCount
                        ' Polls in 1 ms waits and pumps Windows messages between them, so a UI
                        ' thread calling this stays responsive. It stops on the reply signal, on
                        ' m_bIsCancel, or when elapsed ticks pass iTimeout.
                        Do Until m_bIsCancel OrElse Math.Abs(Environment.TickCount - m_iQueryTickCount) > iTimeout
                            Try
                                System.Windows.Forms.Application.DoEvents()
                            Catch ex As Exception
                            End Try
                            If m_oQueryWait.WaitOne(1, False) Then
                                Exit Do
                            End If
                        Loop
                    End If

                    ' ASC_ACK equals ReplyCodeConstants.ACK, so this is the ACK code check.
                    If m_bReplyBuffer IsNot Nothing Then
                        If m_bReplyBuffer(PACKAGE_CODE) = ASC_ACK Then
                            bIsSuccess = True
                        End If
                        iDataLength = m_bReplyBuffer(PACKAGE_DATA_LENGTH)
                        If iDataLength > 0 Then
                            bResultBuffer = New Byte(iDataLength - 1) {}
                            Array.Copy(m_bReplyBuffer, PACKAGE_DATA, bResultBuffer, 0, iDataLength)
                        End If
                    End If

                End If
            Catch ex As Exception
                'Catch timeout, abort, disconnect event
                fireOnError("GNetPlus.Query()", ex)
            End Try
            ' Reset runs whether the exchange worked or threw, so later calls are not blocked.
            m_iQueryStatus = SendCmdStepConstants.Idle
        End If
        Query = bIsSuccess
    End Function

    ''' <summary>
    ''' These overloads use CurrentAddress and GNetTimeout in place of explicit arguments.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByVal bParams As Byte(), ByRef bResultBuffer As Byte()) As Boolean
        Dim bIsSuccess As Boolean = Query(Me.m_bCurrentAddress, bFunction, bParams, bResultBuffer, Me.m_iGNetTimeout)
        Return bIsSuccess
    End Function

    Public Function Query(ByVal bFunction As Byte, ByRef bResultBuffer As Byte()) As Boolean
        Dim bIsSuccess As Boolean = Query(Me.m_bCurrentAddress, bFunction, Nothing, bResultBuffer, Me.m_iGNetTimeout)
        Return bIsSuccess
    End Function

    Public Function Query(ByVal bFunction As Byte) As Boolean
        Dim bIsSuccess As Boolean = Query(Me.m_bCurrentAddress, bFunction, Nothing, Nothing, Me.m_iGNetTimeout)
        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Function code &amp;H10 with one zero param byte. The reply data is decoded with the system
    ''' default code page. Returns Nothing on NAK, timeout or empty data.
    ''' </summary>
    Public Function GetVersion() As String
        Dim bResult As Byte() = Nothing
        Dim szReturn As String = Nothing
        Dim bParams As Byte()

        bParams = New Byte(0) {}
        bParams(0) = CByte(0)
        If Query(CByte(&H10), bParams, bResult) AndAlso bResult IsNot Nothing Then
            szReturn = Encoding.Default.GetString(bResult)
        End If
        Return szReturn
    End Function

    ''' <summary>
    ''' Sends function 0 to the given address. Returns -1 on failure or empty data, otherwise the
    ''' first data byte, or the first two read big-endian. Example: reply bytes 01 02 give
    ''' &amp;H0102 = 258.
    ''' </summary>
    Public Function Polling(ByVal bAddress As Byte) As Integer
        Dim bResult As Byte() = Nothing
        Dim iReturn As Integer = -1

        If Query(bAddress, CByte(&H0), Nothing, bResult, Me.m_iGNetTimeout) AndAlso bResult IsNot Nothing Then
            iReturn = bResult(0)
            If bResult.Length > 1 Then
                iReturn = ((iReturn << 8) Or bResult(1))
            End If
        End If
        Return iReturn
    End Function

    ''' <summary>
    ''' Low and High are the pin level; the flags combine with them. NormalHighToggle is &amp;H60
    ''' and NormalLowToggle is &amp;H21.
    ''' </summary>
    Public Enum IOStatusConstants As Byte
        Low = &H0
        High = &H1
        NormalHighFlag = &H40
        ToggleFlag = &H20
        NormalHighToggle = NormalHighFlag Or ToggleFlag
        NormalLowToggle = &H1 Or ToggleFlag
    End Enum

    ''' <summary>
    ''' One pin setting for GPIOSetStatus. Timeout is in milliseconds, and 0 means none.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("PinNo: {PinNo}, {Status}")>
    Public Class GPIOStatus
        Public Sub New(ByVal bPinNo As Byte, ByVal bStatus As IOStatusConstants, ByVal iTimeout As Integer)
            PinNo = bPinNo
            Status = bStatus
            Timeout = iTimeout
        End Sub

        Public Sub New(ByVal bPinNo As Byte, ByVal bStatus As IOStatusConstants)
            Me.New(bPinNo, bStatus, 0)
        End Sub

        Public ReadOnly PinNo As Byte
        Public ReadOnly Status As IOStatusConstants
        Public ReadOnly Timeout As Integer
    End Class

    ''' <summary>
    ''' Sends all pin settings in one function &amp;HDC query. Params are 00 and 02, then for each
    ''' pin: the pin byte, the status byte, and a timeout byte if the pin byte has &amp;H40 set.
    ''' Nothing or an empty array sends nothing and returns False.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal ParamArray oGPIOStatuses As GPIOStatus()) As Boolean
        Dim bResult As Byte() = Nothing
        Dim bReturn As Boolean = False
        Dim bParams As Byte()
        Dim iFor As Integer
        Dim iCount As Integer = 0

        If oGPIOStatuses IsNot Nothing Then
            iCount = oGPIOStatuses.Length
            If iCount > 0 Then
                Dim oParamList As New List(Of Byte)
                oParamList.Add(ASC_NUL)
                oParamList.Add(ASC_STX)
                For iFor = 0 To iCount - 1
                    Dim oGPIOStatus As GPIOStatus = oGPIOStatuses(iFor)
                    Dim bPinStatus As Byte
                    Dim iTimeout As Integer

                    ' Only the low 4 bits of the pin number are sent, so pin 17 is sent as 1.
                    bPinStatus = CByte(oGPIOStatus.PinNo And &HF)
                    iTimeout = oGPIOStatus.Timeout
                    If iTimeout <> 0 Then
                        ' Milliseconds are floored to 100 ms units. 550 ms gives 5 and sets the
                        ' flag. 50 ms gives 0 and 20000 ms gives 200; both lie outside 1 to 127,
                        ' so the pin is sent without a timeout byte.
                        iTimeout = CInt(Int(iTimeout / GNetTCPClient.TIMEOUT_UNIT_MS))
                        Select Case iTimeout
                            Case 1 To 127
                                bPinStatus = (bPinStatus Or WITH_TIMEOUT_FLAG)
                        End Select
                    End If
                    oParamList.Add(bPinStatus)
                    oParamList.Add(CByte(oGPIOStatus.Status))
                    If (bPinStatus And WITH_TIMEOUT_FLAG) <> 0 Then
                        oParamList.Add(CByte(iTimeout))
                    End If
                    oGPIOStatus = Nothing
                Next
                bParams = oParamList.ToArray()
                bResult = Nothing
                bReturn = Query(CByte(&HDC), bParams, bResult)
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' A Nothing or empty list returns False without sending.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal oGPIOStatusList As List(Of GPIOStatus)) As Boolean
        Dim bReturn As Boolean = False

        If oGPIOStatusList IsNot Nothing AndAlso oGPIOStatusList.Count > 0 Then
            bReturn = GPIOSetStatus(oGPIOStatusList.ToArray())
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Overloads for a single pin. The byte status is cast straight to IOStatusConstants, so flag
    ''' bits can be passed in it.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal bPinNo As Byte, ByVal bStatus As Byte) As Boolean
        Dim bReturn As Boolean = GPIOSetStatus(New GPIOStatus(bPinNo, CType(bStatus, IOStatusConstants)))
        Return bReturn
    End Function

    Public Function GPIOSetStatus(ByVal bPinNo As Byte, ByVal bStatus As Byte, ByVal iTimeout As Integer) As Boolean
        Dim bReturn As Boolean = GPIOSetStatus(New GPIOStatus(bPinNo, CType(bStatus, IOStatusConstants), iTimeout))
        Return bReturn
    End Function

    ''' <summary>
    ''' While SendGNetCMD waits and has no reply yet, the first text frame becomes its reply and
    ''' wakes it. Every other text frame is raised as OnGNetEvent. The event text leaves out the
    ''' leading STX and trailing CR: STX A B CR gives "AB".
    ''' </summary>
    Private Sub OnGNetPackage(ByVal bPackageBuffer As Byte())
        If bPackageBuffer IsNot Nothing Then

            If m_iSendCMDStatus <> SendCmdStepConstants.Idle AndAlso m_bGNetBuffer Is Nothing Then
                m_bGNetBuffer = bPackageBuffer
                m_oSendCmdWait.Set()
            Else
                Dim iBufferLen As Integer = bPackageBuffer.Length
                If iBufferLen >= 2 Then
                    iBufferLen -= 2
                End If
                Try
                    fireGNetEvent(Encoding.Default.GetString(bPackageBuffer, 1, iBufferLen))
                Catch ex As Exception
                    fireOnError("GNetTCPClient.OnGNetPackage()", ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handler exceptions are reported through fireOnError rather than passed to the parser.
    ''' </summary>
    Protected Overridable Sub fireGNetEvent(ByVal szEvent As String)
        Try
            RaiseEvent OnGNetEvent(Me, szEvent)
        Catch ex As Exception
            fireOnError("GNetTCPClient.fireGNetEvent()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends with the default timeout and discards the reply text.
    ''' </summary>
    Public Function SendGNetCMD(ByVal szCMD As String, ByVal bIsRxChkSum As Boolean, ByVal bIsTxChkSum As Boolean) As Boolean
        Dim szResult As String = Nothing
        Return SendGNetCMD(szResult, szCMD, bIsRxChkSum, bIsTxChkSum, m_iGNetTimeout)
    End Function

    Public Function SendGNetCMD(ByRef szResult As String, ByVal szCMD As String, ByVal bIsRxChkSum As Boolean, ByVal bIsTxChkSum As Boolean) As Boolean
        Return SendGNetCMD(szResult, szCMD, bIsRxChkSum, bIsTxChkSum, m_iGNetTimeout)
    End Function

    ''' <summary>
    ''' Sends STX, the command text, optionally two hex checksum characters, then CR, and waits for
    ''' a text-frame reply or a lone ACK or NAK byte. Returns True only when the reply is valid and
    ''' starts with "A", or, with bIsRxChkSum False, on a lone ACK byte. If another command is
    ''' pending, it returns False at once.
    ''' </summary>
    Public Function SendGNetCMD(ByRef szResult As String, ByVal szCMD As String, ByVal bIsRxChkSum As Boolean, ByVal bIsTxChkSum As Boolean, ByVal iTimeout As Integer) As Boolean
        Const NULL_PADDING As Int32 = 0

        Dim oBuffer As New StringBuilder
        Dim iBufferSize As Integer
        Dim bReturn As Boolean = False

        szResult = Nothing
        If m_iSendCMDStatus = SendCmdStepConstants.Idle Then
            m_iSendCMDStatus = SendCmdStepConstants.Waiting
            Try
                If szCMD IsNot Nothing Then
                    iBufferSize = szCMD.Length
                End If
                If iBufferSize > 0 Then
                    Dim iIndex As Integer
                    Dim bCMD As Byte()
                    Dim bBuffer As Byte()

                    bCMD = Encoding.Default.GetBytes(szCMD)
                    iBufferSize = bCMD.Length

                    ' Size is STX + command + CR, plus 2 when a checksum is sent. New Byte(n + 3)
                    ' holds n + 4 bytes.
                    If bIsTxChkSum Then
                        bBuffer = New Byte(iBufferSize + 3) {}
                    Else
                        bBuffer = New Byte(iBufferSize + 1) {}
                    End If
                    Array.Copy(bCMD, 0, bBuffer, 1, iBufferSize)

                    bBuffer(0) = ASC_STX

                    ' The checksum is the command bytes summed modulo 256, sent as two uppercase
                    ' hex characters. Example: "AB" is &H41 + &H42 = &H83, sent as '8' '3'.
                    ' Nibbles above 9 get 55 added, so 10 becomes 'A'.
                    If bIsTxChkSum Then
                        Dim iSum As Integer
                        For iIndex = 0 To UBound(bCMD)
                            iSum = (iSum + bCMD(iIndex)) And &HFF
                        Next

                        bBuffer(iBufferSize + 1) = CByte(iSum >> 4)
                        bBuffer(iBufferSize + 2) = CByte(iSum And &HF)
                        For iIndex = iBufferSize + 1 To iBufferSize + 2
                            If bBuffer(iIndex) > 9 Then
                                bBuffer(iIndex) += 55
                            Else
                                bBuffer(iIndex) += 48
                            End If
                        Next
                    End If
                    ' The last slot is always CR, whether or not a checksum was sent.
                    bBuffer(UBound(bBuffer)) = ASC_CR
                    bCMD = Nothing

                    ' Both reply holders are cleared before sending, so OnGNetPackage captures the
                    ' next text frame and no earlier ACK byte counts.
                    m_bGNetBuffer = Nothing
                    m_bOneByteReply = CByte(NULL_PADDING)

                    m_oSendCmdWait.Reset()

                    ' Same polling wait as Query. bReturn becomes True only when the wait event is
                    ' signalled, so a timeout or iTimeout of 0 returns False.
                    If MyBase.AsyncSend(bBuffer, 0, bBuffer.Length) Then
                        If iTimeout > 0 Then
                            m_iQueryTickCount = Environment.TickCount
                            Do Until m_bIsCancel OrElse Math.Abs(Environment.TickCount - m_iQueryTickCount) > iTimeout
                                Try
                                    System.Windows.Forms.Application.DoEvents()
                                Catch ex As Exception
                                End Try
                                If m_oSendCmdWait.WaitOne(1, False) Then
                                    bReturn = True
                                    Exit Do
                                End If
                            Loop
                        End If
                    End If

                    If bReturn Then
                        bReturn = False

                        Dim bChkSum As Integer
                        Dim iReceiveCount As Integer = 0

                        If m_bGNetBuffer IsNot Nothing Then iReceiveCount = m_bGNetBuffer.Length

                        ' A checked reply is STX, text, two hex characters, then CR. The sum runs
                        ' over bytes 1 to count − 4. After the For loop, iIndex is count − 3, the
                        ' first hex character. A matching sum gives the text without STX, checksum
                        ' and CR.
                        If bIsRxChkSum Then
                            bChkSum = 0
                            If iReceiveCount > 2 Then
                                For iIndex = 1 To iReceiveCount - 4
                                    bChkSum = (bChkSum + m_bGNetBuffer(iIndex)) And &HFF
                                Next
                                If bChkSum = Int("&H" & Chr(m_bGNetBuffer(iIndex)) & Chr(m_bGNetBuffer(iIndex + 1))) Then
                                    szResult = Encoding.Default.GetString(m_bGNetBuffer, 1, iReceiveCount - 4)
                                    If Left(szResult, 1) = "A" Then
                                        bReturn = True
                                    End If
                                End If
                            End If
                        Else
                            ' No text frame means the wake came from a lone byte, so only ACK
                            ' succeeds. With a text frame, the result runs from after the STX to
                            ' the end and keeps the closing CR.
                            If iReceiveCount = 0 Then
                                If m_bOneByteReply = ASC_ACK Then
                                    bReturn = True
                                End If
                            Else
                                szResult = Encoding.Default.GetString(m_bGNetBuffer, 1, iReceiveCount - 1)
                                If Left(szResult, 1) = "A" Then
                                    bReturn = True
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                fireOnError("GNetTCPClient.SendGNetCmd()", ex)
            End Try
            m_iSendCMDStatus = SendCmdStepConstants.Idle
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Idle and Waiting are shared by both request kinds. Ack and Nak are set only by
    ''' OnGNetPlusPackage for Query.
    ''' </summary>
    Private Enum SendCmdStepConstants
        Idle
        Waiting
        Ack
        Nak
    End Enum

    ''' <summary>
    ''' True while either a Query or a SendGNetCMD is waiting.
    ''' </summary>
    Public ReadOnly Property IsBusy As Boolean
        Get
            Return m_iQueryStatus <> SendCmdStepConstants.Idle Or m_iSendCMDStatus <> SendCmdStepConstants.Idle
        End Get
    End Property
#End Region

    Public Delegate Sub OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As String)
    Public Delegate Sub OnGNetPlusEventHandler(ByVal sender As Object, ByVal e As GNetPlusEventArgs)

    ''' <summary>
    ''' Codes read from byte 2 of a binary frame. ACK and NAK share their values with the ASCII
    ''' control bytes used elsewhere.
    ''' </summary>
    Public Enum ReplyCodeConstants
        ACK = &H6
        [EVENT] = &H11
        NAK = &H15
    End Enum

    <System.Diagnostics.DebuggerDisplay("{Address}, {ReplyCode}, {EventID}, {Datas}")>
    Public Class GNetPlusEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' Address and ID come from single bytes, so they range from 0 to 255. EventID is -1 when
        ''' the frame carries no event ID.
        ''' </summary>
        Public Sub New(ByVal iAddress As Integer, ByVal iReplyCode As ReplyCodeConstants, ByVal iEventID As Integer, ByVal bDatas As Byte())
            Address = iAddress
            ReplyCode = iReplyCode
            EventID = iEventID
            Datas = bDatas
        End Sub

        Public ReadOnly Address As Integer
        Public ReadOnly ReplyCode As ReplyCodeConstants
        Public ReadOnly EventID As Integer
        Public ReadOnly Datas() As Byte

        ''' <summary>
        ''' Formats as hex address, code name ("?" if not a known code), hex event ID if present,
        ''' then data as continuous hex. Example: address 1, EVENT, ID &amp;H23, data AB CD gives
        ''' "01,EVENT,23,ABCD".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim oBuffer As New StringBuilder

            With oBuffer
                If Address > -1 Then
                    .Append(Address.ToString("X").PadLeft(2, "0"c))
                    .Append(",")
                End If
                Select Case ReplyCode
                    Case GNetTCPClient.ReplyCodeConstants.ACK,
                         GNetTCPClient.ReplyCodeConstants.EVENT,
                         GNetTCPClient.ReplyCodeConstants.NAK
                        .Append(ReplyCode.ToString)
                    Case Else
                        .Append("?")
                End Select

                If EventID <> EVENT_ID_NOT_EVENT Then
                    .Append(",")
                    .Append(EventID.ToString("X").PadLeft(2, "0"c))
                End If

                If Datas IsNot Nothing AndAlso Datas.Length > 0 Then
                    .Append(",")
                    .Append(BitConverter.ToString(Datas).Replace("-", ""))
                End If
            End With
            Return oBuffer.ToString
        End Function
    End Class
End Class
