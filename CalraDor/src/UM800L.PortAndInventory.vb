' Opens and configures the reader's communication port through m_oGNetPlus, forwards that object's
' port, monitor and port-open events, and passes its line-status, timeout and address settings
' straight through. On top of the port it sends reader commands with Query: inventory (command 67)
' turns every reply frame into a TagInfo, select (command 51) encodes an EPC or mem-bank masks and
' parses the single reply, and direct Gen2 commands (101) prepend a password/EPC header. Select,
' header building and the port-open handler all replace m_oCurrentTag. Each port-open event also
' clears the cached device capability values, so capability checks made before a reopen are
' repeated afterwards. The MultiReadTag overloads only turn their arguments into a password, an
' EPC string and a MemBankData array and forward them.
Imports System.Threading

Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region "Communication Routines"


    ' Copy from TrackIDSDK.cs, 20091103

    Public Function Connect(ByVal PortName As String, ByVal Settings As String) As Boolean
        ' Any exception while opening or configuring the port ends in a False result instead of
        ' reaching the caller.
        Try
            Connect = False
            ' Every connect starts again from the default EEPROM read/write length, whatever
            ' length was in use on the previous connection.
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN

            ' The baud rate is the text before the first comma of Settings, and it is used only to
            ' choose the reply timeout below. For example "9600,n,8,1" gives "9600" and 9600. A
            ' string with no comma is parsed whole. Text that is not a number falls back to 19200.
            Dim szTemp As String = Settings
            Dim i As Integer = InStr(szTemp, ",")
            Dim iBaudRate As Integer        ' add 20100802
            If (i > 0) Then
                szTemp = Mid(szTemp, 1, i - 1)
            End If
            If Not Integer.TryParse(szTemp, iBaudRate) Then
                iBaudRate = 19200
            End If


            With m_oGNetPlus
                ' An already open port is closed first, followed by a 250 ms pause, so the new
                ' PortName and Settings take effect on a fresh open and not on the old session.
                If .PortOpen Then
                    .PortOpen = False
                    Thread.Sleep(250)
                End If

                .PortName = PortName
                .Settings = Settings

                ' Opening is retried once after 100 ms. No further attempt is made, and PortOpen
                ' is read again below to decide the result.
                .PortOpen = True
                If Not .PortOpen Then
                    Thread.Sleep(100)
                    .PortOpen = True
                End If

                ' These receive/send thresholds and the raw monitor type are set only after the
                ' port is open, on every connect.
                .SThreshold = 0
                .RThreshold = 1
                .CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW  ' add when usb device on 20110110

                ' Slow links get a longer wait for replies. For example "4800,..." gives 1500 ms,
                ' while "19200,..." or an unparsable rate (treated as 19200) gives 1000 ms. A
                ' later change through the Timeout property overrides this until the next Connect.
                If (iBaudRate < 9600) Then
                    .GNetTimeout = 1500
                Else
                    .GNetTimeout = 1000  ' update 20101104
                End If

                .GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both
                ' The result is the port state after configuration, not the result of the open
                ' call itself.
                Connect = .PortOpen
                If (Connect = True) Then
                    ' After a successful open, the code waits 150 ms and then discards any bytes
                    ' already received. Without this, leftover data could be read as the reply to
                    ' the first command.
                    Thread.Sleep(150)
                    If (.InBufferCount > 0) Then    ' modify for 413 ND 20100810
                        .InBufferCount = 0
                    End If
                End If
            End With
        Catch
            ' A failed connect can leave the port open or closed, depending on which step threw.
            ' Callers should check PortOpen rather than assume a closed port.
            Connect = False
        End Try
    End Function

    ''' <summary>
    ''' Gives callers the wrapped object itself, for members this class does not expose.
    ''' </summary>
    Public ReadOnly Property GNetPlus() As GNetPlus
        Get
            GNetPlus = m_oGNetPlus
        End Get
    End Property
    ''' <summary>
    ''' This property and the others down to Settings read and write m_oGNetPlus directly and keep
    ''' no copy. A value read back therefore always reflects the object's current state.
    ''' </summary>
    Public Property CommPort() As String
        Get
            CommPort = m_oGNetPlus.CommPort
        End Get
        Set(ByVal Value As String)
            m_oGNetPlus.CommPort = Value
        End Set
    End Property
    Public Property PortOpen() As Boolean
        Get
            PortOpen = m_oGNetPlus.PortOpen
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.PortOpen = Value
        End Set
    End Property
    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            IsOpenPortError = m_oGNetPlus.IsOpenPortError
        End Get
    End Property
    Public Property Settings() As String
        Get
            Settings = m_oGNetPlus.Settings
        End Get
        Set(ByVal Value As String)
            m_oGNetPlus.Settings = Value
        End Set
    End Property
    ''' <summary>
    ''' The port enumeration functions below pass straight through. EnumCommPortEx accepts either an
    ''' index or a string. The parameterless EnumCommPort returns the PortInfo array instead of a
    ''' single name.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer
        NumberOfCommPorts = m_oGNetPlus.NumberOfCommPorts
    End Function
    Public Function EnumCommPort(ByVal Index As Integer) As String
        EnumCommPort = m_oGNetPlus.EnumCommPort(Index)
    End Function
    Public Function EnumCommPortEx(ByVal Index As Integer) As String
        EnumCommPortEx = m_oGNetPlus.EnumCommPortEx(Index)
    End Function

    Public Function EnumCommPortEx(ByVal Index As String) As String
        EnumCommPortEx = m_oGNetPlus.EnumCommPortEx(Index)
    End Function

    Public Function EnumCommPort() As GNetPlus.PortInfo()
        EnumCommPort = m_oGNetPlus.EnumCommPort
    End Function
    ''' <summary>
    ''' Re-raises the event with this component as sender. Exceptions thrown by subscribers are
    ''' swallowed so they never travel back into m_oGNetPlus's event dispatch.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String) Handles m_oGNetPlus.OnPort
        Try
            RaiseEvent OnPort(Me, iAction, CommPort)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Passes raw monitor traffic (type, event and buffer) to subscribers unchanged. Subscriber
    ''' exceptions are ignored here, the same as for OnPort.
    ''' </summary>
    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnMonitor(ByVal sender As Object, ByVal iType As GNetPlus.CommMonitorTypeConstants, ByVal iEvent As GNetPlus.CommMonitorEventConstants, ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnMonitor
        Try
            RaiseEvent OnMonitor(Me, iType, iEvent, bBuffer)
        Catch
        End Try
    End Sub

    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnPortOpen(ByVal sender As Object, ByVal bIsPortOpened As Boolean) Handles m_oGNetPlus.OnPortOpen
        ' A close event, or an open event for a TCPListenerComm or CYTEREN connection, is always
        ' forwarded. Only the forced-close case below suppresses it.
        Dim bRaiseEvent As Boolean = True

        ' Opening a port may connect a different device, so every cached per-device value is reset
        ' here. The next operation that needs one of them checks the device again. A close event
        ' resets nothing.
        If (bIsPortOpened) Then
            m_oCurrentTag = Nothing
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
            m_bIsSupportEEPRomReadLenChecked = False

            m_iLastSensitivitys = Nothing       ' add for read sensitivity on 20100628
            m_szLastSensitivityDeviceInfo = Nothing

            ' start add force = true (Points:2)   20130830
            m_bIsSupportSecurityCode = False
            m_szSecurityCode = Nothing
            ' end add force = true (Points:2)   20130830


            m_oDeviceInfo = Nothing         ' add on 20110424

            ' Both CYTEREN flags are cleared before the IsCYTERENDevice test at the end of this
            ' block, so that test starts from an unchecked state for the new connection.
            m_bIsCYTERENDevice = False
            m_bIsCYTERENDeviceChecked = False

            ' GPIO limits return to their defaults: GPIO_DEFAULT_MAX_PINS pins, with GPIO13 as the
            ' highest pin number, until the device is checked again.
            m_bIsCheckGPIOMaxPins = False     ' add max to use gpio, default pins set = 14 
            m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
            m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO13

            ' The trigger source count returns to 0 with its checked flag cleared, so it is read
            ' from the new device when next needed.
            m_bIsCheckTriggerMaxSourceCount = False     ' modify 1 comport use only 1 device 20110413
            m_iTriggerMaxSourceCount = 0                ' modify 1 comport use only 1 device 20110413

            ' The tag-event support and reflected-power values are set back to their unchecked
            ' states along with the other cached values.
            m_bIsTagEventTypeChecked = False
            m_bIsTagEventTypeSupported = False
            m_iReflectPowerGValue = -1

            ' use try send GetDevicveInfo() query = false,    then close port 20090616 need change and check, then send query again 20090619
            ' modify force close port when using uart232 only for current version 20130524

            ' add for open port error for 413 ND when new version (1.02) 20100810
            If (Not TypeOf m_oGNetPlus.CurrentMSComm Is TCPListenerComm) AndAlso (Not IsCYTERENDevice) Then
                m_oGNetPlus.PortOpen = False    ' add force close 20100719
                bRaiseEvent = False
            End If
        End If
        If (bRaiseEvent) Then
            Try
                RaiseEvent OnPortOpen(Me, bIsPortOpened)
            Catch
            End Try
        End If
    End Sub


#End Region

#Region "CD/DTR/RTS/CTS Status and Control"

    ' Properties
    Public Property RTSEnable() As Boolean
        Get
            ' RTS and DTR are output lines and can be set. CD, DSR and CTS below are input lines
            ' and are read-only. All of them go straight to m_oGNetPlus.
            RTSEnable = m_oGNetPlus.RTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.RTSEnable = Value
        End Set
    End Property
    Public Property DTREnable() As Boolean
        Get
            DTREnable = m_oGNetPlus.DTREnable
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.DTREnable = Value
        End Set
    End Property
    Public ReadOnly Property CDHolding() As Boolean
        Get
            CDHolding = m_oGNetPlus.CDHolding
        End Get
    End Property
    Public ReadOnly Property DSRHolding() As Boolean
        Get
            DSRHolding = m_oGNetPlus.DSRHolding
        End Get
    End Property
    Public ReadOnly Property CTSHolding() As Boolean
        Get
            CTSHolding = m_oGNetPlus.CTSHolding
        End Get
    End Property

#End Region

#Region "Low level communication"

    ''' <summary>
    ''' This is the same GNetTimeout value that Connect chooses from the baud rate. Setting it here
    ''' lasts only until the next Connect.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_oGNetPlus.GNetTimeout
        End Get
        Set(ByVal Value As Integer)
            m_oGNetPlus.GNetTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' After each Query, the inventory and select code reads this same property as the tag type of
    ''' the reply. A value set here is therefore replaced by what the last query leaves behind.
    ''' </summary>
    Public Property CurrentAddress() As Byte
        Get
            CurrentAddress = m_oGNetPlus.CurrentAddress
        End Get
        Set(ByVal Value As Byte)
            m_oGNetPlus.CurrentAddress = Value
        End Set
    End Property

#End Region

#Region "Event Control"

#End Region

#Region "UM800F Protocol Commands"

#Region "Select / Inventory Tags"

    ' Start Code for UM to synchronous Send & Receive

    Public Function InventoryTags() As List(Of TagInfo)
        ' The short overloads fill in defaults: EPC mode when no TID flag is given, the
        ' INVENTORY_TAG_TIMEOUT wait between tags, and OnNewTag raised for every tag.
        Return InventoryTags(False, INVENTORY_TAG_TIMEOUT, True)
    End Function

    Public Function InventoryTags(ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(False, iWaitNextTagTimeout, True)
    End Function

    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean) As List(Of TagInfo)
        Return InventoryTags(bIsReplyTagWithTID, INVENTORY_TAG_TIMEOUT, True)
    End Function

    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants) As List(Of TagInfo)
        Return InventoryTags(bInvetoryTagMode, INVENTORY_TAG_TIMEOUT, True)
    End Function

    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(bIsReplyTagWithTID, iWaitNextTagTimeout, True)
    End Function

    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants, ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(bInvetoryTagMode, iWaitNextTagTimeout, True)
    End Function

    ''' <summary>
    ''' Description:
    '''   InventoryTags(False) = Inventory operation,
    '''   InventoryTags(True) = InventoryXTags operation
    ''' </summary>
    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        ' The Boolean form maps onto the two modes: True requests XEPC replies and False plain EPC
        ' replies.
        Dim bInvetoryTagMode As InvetoryTagModeConstants = InvetoryTagModeConstants.EPC

        If (bIsReplyTagWithTID) Then
            bInvetoryTagMode = InvetoryTagModeConstants.XEPC
        End If

        Return InventoryTags(bInvetoryTagMode, iWaitNextTagTimeout, bIsRaiseNewTagEvent)
    End Function

    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim oTagInfoList As List(Of TagInfo) = Nothing

        ' set timeout reply each tag from InventoryXTags 
        With m_oGNetPlus
            ' WaitMultipleReplyTimeout decides how long Query waits for each further tag reply.
            ' The old value is saved here and restored after the Try block, which also runs when
            ' an exception is caught, so other commands keep their own timeout.
            Dim iLastTimeout As Integer = .WaitMultipleReplyTimeout
            .WaitMultipleReplyTimeout = iWaitNextTagTimeout ' Set timeout for wait next tag

            Try
                ' Any mode outside 1 to 7 is replaced with XEPC rather than rejected. For example,
                ' a mode of 0 sends the XEPC code.
                If (bInvetoryTagMode < 1) OrElse (bInvetoryTagMode > 7) Then
                    bInvetoryTagMode = InvetoryTagModeConstants.XEPC
                End If
                ' If the query fails, or it succeeds with no reply values, the result is Nothing
                ' rather than an empty list, so callers must test for Nothing.
                If .Query(67, CByte(bInvetoryTagMode)) Then
                    ' The tag type is read once, after the query. Every tag in this inventory is
                    ' decoded with that same type.
                    Dim iTagType As Integer = .CurrentAddress
                    Dim iReplyCount As Integer = .GetReplyValuesCount()
                    If iReplyCount > 0 Then
                        oTagInfoList = New List(Of TagInfo)
                        Dim bReply As Byte() = Nothing
                        Dim iReplyIndex As Integer

                        For iReplyIndex = 0 To iReplyCount - 1
                            bReply = Nothing
                            ' Reply frames that cannot be fetched, that are Nothing, or that have
                            ' 6 bytes or fewer are skipped without notice. Frames that
                            ' BytesToTagInfo cannot decode are dropped in the same way.
                            If .GetReplyValues(iReplyIndex, bReply, -1, 0) Then
                                If (Not bReply Is Nothing) AndAlso (bReply.Length > 6) Then
                                    Dim oNewTagInfo As TagInfo = BytesToTagInfo(iTagType, bReply, 0)
                                    If (Not oNewTagInfo Is Nothing) Then
                                        oTagInfoList.Add(oNewTagInfo)
                                        ' Each tag is added to the list before the event is
                                        ' raised. A failing subscriber is reported and caught per
                                        ' tag, so the remaining tags are still collected and
                                        ' raised.
                                        If bIsRaiseNewTagEvent Then
                                            Try
                                                RaiseEvent OnNewTag(Me, oNewTagInfo)
                                            Catch ex As Exception
                                                DisplayException("UM800L.InventoryTags - ", ex)
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Any other exception ends the loop, and the tags decoded up to that point are
                ' still returned.
                DisplayException("UM800L.InventoryTags - ", ex)
            End Try

            ' restore last timeout
            .WaitMultipleReplyTimeout = iLastTimeout
        End With

        Return oTagInfoList
    End Function
    ' End Code for UM to synchronous Send & Receive

    Public Function SelectTag(ByVal bEPCs() As Byte) As Boolean
        ' Returns True only when the query succeeds and its reply parses into a tag. Parsing the
        ' reply also makes that tag the current tag.
        SelectTag = False

        Dim bParams() As Byte
        Dim iEPCLen As Integer = 0

        If Not (bEPCs Is Nothing) Then
            iEPCLen = bEPCs.Length
        End If

        ' Empty, Nothing or over-long EPCs return False and send nothing. A valid EPC is sent
        ' behind a length byte. For example, a 12-byte EPC becomes 13 parameter bytes, with 12 in
        ' byte 0.
        If (iEPCLen > 0) AndAlso (iEPCLen <= UHF_PC_EPC_MAX_BYTE_LENGTH) Then
            ReDim bParams(iEPCLen)
            bParams(0) = iEPCLen
            Array.Copy(bEPCs, 0, bParams, 1, iEPCLen)

            With m_oGNetPlus
                SelectTag = .Query(51, bParams, -1, 0, 0, 0, -1)
                If (SelectTag) Then
                    SelectTag = (Not SelectTagGetReplyTagInfo() Is Nothing)
                End If
            End With
        End If
    End Function

    Public Function SelectTag(ByVal szEPCHex As String) As Boolean
        ' The hex text is converted first, and the byte overload's length checks then apply to the
        ' converted bytes.
        Return SelectTag(HexToBytes(szEPCHex))
    End Function

    Public Function SelectTag(ByVal bMemBank As Gen2.MemBank, ByVal bMaskDatas() As Byte) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(bMemBank, bMaskDatas))
    End Function

    Public Function SelectTag(ByVal ParamArray oMemBanks() As Gen2.SelectMemBankData) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(oMemBanks))
    End Function

    Public Function SelectTag(ByVal oMemBankList As List(Of Gen2.SelectMemBankData)) As TagInfo
        ' A Nothing list throws when ToArray is called, instead of returning Nothing.
        Return SelectTag(New Gen2.SelectTagInfo(oMemBankList.ToArray))
    End Function

    ''' <summary>
    ''' Select tag via mem bank mask datas
    ''' </summary>
    Public Function SelectTag(ByVal oSelectTagInfo As Gen2.SelectTagInfo) As TagInfo
        SelectTag = Nothing

        ' A Nothing selection, or one without mem banks, returns Nothing and sends nothing. When a
        ' selection is attempted, the current tag is cleared first, so a failed select leaves no
        ' current tag behind.
        If oSelectTagInfo IsNot Nothing AndAlso (oSelectTagInfo.MemBanks IsNot Nothing) Then
            Dim bParams(255) As Byte
            Dim iParamIndex As Integer
            Dim iMemBankIndex As Integer
            Dim iMaskDatasBitLength As Integer
            Dim iMaskDatasByteLength As Integer

            ' Encode Select Mem Bank list first
            m_oCurrentTag = Nothing
            ' An index of 0 means that nothing has been encoded yet. It is also how an invalid
            ' bank marks the whole parameter block as unusable.
            iParamIndex = 0     ' Reserve for param length
            For iMemBankIndex = 0 To oSelectTagInfo.MemBanks.Length() - 1
                iMaskDatasBitLength = oSelectTagInfo.MemBanks(iMemBankIndex).MaskBitLength
                ' Rounds the mask bit count up to whole bytes. For example, 12 bits gives (12 + 7)
                ' >> 3 = 2 bytes, 96 bits gives 12 bytes, and 0 bits gives 0 bytes.
                iMaskDatasByteLength = (iMaskDatasBitLength + 7) >> 3  ' / 8 plus 1 on remainding bits
                ' A zero-length mask, or one whose 7 header bytes and data would not fit in the
                ' 256-byte buffer, abandons the entire selection. Banks already encoded are
                ' discarded and nothing is sent.
                If (iMaskDatasByteLength = 0) OrElse ((iParamIndex + iMaskDatasByteLength + 7) >= (bParams.Length - 1)) Then
                    iParamIndex = 0     ' Invalid Length
                    Exit For
                End If

                ' Only the first bank writes the 3-byte block header: a zero byte, then session
                ' and target. Later banks follow directly after the previous bank's data.
                If (iParamIndex = 0) Then   ' First Command Param
                    bParams(0) = 0  ' ELength
                    With oSelectTagInfo
                        bParams(1) = .Sesstion
                        bParams(2) = .Target
                    End With
                    iParamIndex = 3
                End If

                With oSelectTagInfo.MemBanks(iMemBankIndex)
                    ' Each bank takes 7 header bytes: action, mem bank, the start bit as 4
                    ' big-endian bytes, and the low 8 bits of the bit length. For example, start
                    ' bit 32 encodes as 00 00 00 20 and a 96-bit mask as &H60.
                    bParams(iParamIndex + 0) = .Action
                    bParams(iParamIndex + 1) = .MemBank

                    Dim iMaskStartBit As Integer = .MaskStartBit
                    bParams(iParamIndex + 2) = ((iMaskStartBit >> 24) And &HFF)
                    bParams(iParamIndex + 3) = ((iMaskStartBit >> 16) And &HFF)
                    bParams(iParamIndex + 4) = ((iMaskStartBit >> 8) And &HFF)
                    bParams(iParamIndex + 5) = (iMaskStartBit And &HFF)

                    bParams(iParamIndex + 6) = (iMaskDatasBitLength And &HFF)
                    iParamIndex += 7

                    ' The rounded-up byte count is copied from MaskDatas. If MaskDatas is shorter
                    ' than that, Array.Copy throws, and the exception is not caught in this
                    ' method.
                    Array.Copy(.MaskDatas, 0, bParams, iParamIndex, iMaskDatasByteLength)
                    iParamIndex += iMaskDatasByteLength
                End With
            Next

            ' The buffer is trimmed to the bytes actually written. For example, one 96-bit EPC
            ' mask gives 3 + 7 + 12 = 22 bytes. An empty MemBanks array never enters the loop, so
            ' the result is Nothing.
            If (iParamIndex > 0) Then       ' Valid Param datas
                ReDim Preserve bParams(iParamIndex - 1)

                If (m_oGNetPlus.Query(51, bParams, -1, 0, 0, 0, -1)) Then
                    SelectTag = SelectTagGetReplyTagInfo()
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Parses the single select reply. Byte 0 is the reply length and byte 1 starts the PC/EPC
    ''' block. A failed fetch, a reply shorter than 3 bytes, or a length of 0 returns Nothing.
    ''' </summary>
    Private Function SelectTagGetReplyTagInfo() As TagInfo
        Dim iTagType As Integer
        Dim bReply As Byte() = Nothing
        SelectTagGetReplyTagInfo = Nothing

        iTagType = m_oGNetPlus.CurrentAddress
        Dim iReplyLen As Integer
        If (m_oGNetPlus.GetReplyValue(bReply, -1, 0)) Then
            If (bReply.Length >= 3) Then
                iReplyLen = bReply(0)
            End If
            If (iReplyLen > 0) Then
                Dim bXPCResult As Boolean
                Dim bPCEPCDatas As Byte() = Nothing
                Dim bXPCDatas As Byte() = Nothing
                Dim iCRCValue As Integer = -1
                Dim iXPCEndIndex As Integer
                Dim iXPCLen As Integer = 0
                Dim iPCEPCHeaderLen As Integer

                iXPCEndIndex = 0
                iCRCValue = -1
                bXPCResult = False

                ' The PC/EPC block length comes from the first reply byte after the length byte.
                ' This is the same calculation MakePasswordWithEPCHeader uses to split an EPC.
                iPCEPCHeaderLen = Gen2.GetPCEPCByteLength((bReply(1)))
                ' Check have XPC data or not?
                If (iReplyLen > iPCEPCHeaderLen) Then   ' Have XPC
                    iXPCLen = iReplyLen - iPCEPCHeaderLen ' XPC reply length
                    iXPCEndIndex = 1 + iPCEPCHeaderLen ' XPC index
                    bXPCResult = True
                Else
                    ' xx PC EPC TID DataLen CRC xx CF XPC
                    iXPCEndIndex = 1 + iReplyLen
                    If iXPCEndIndex < bReply.Length Then
                        iXPCLen = bReply(iXPCEndIndex)
                        iXPCEndIndex += 1
                    End If
                End If
                ' XPC data is taken only when all of it is present. The index then moves past it,
                ' to where the CRC byte may follow.
                If iXPCLen > 0 Then
                    Dim iNeedXPCLen As Integer
                    iNeedXPCLen = iXPCEndIndex + iXPCLen
                    If iNeedXPCLen <= bReply.Length Then ' Have XPC
                        ReDim bXPCDatas(iXPCLen - 1)
                        Array.Copy(bReply, iXPCEndIndex, bXPCDatas, 0, iXPCLen)
                        iXPCEndIndex = iNeedXPCLen ' Get hole XPC (PointerByte + Datas) Data block length
                        bXPCResult = True ' Having XPC Get complete result
                    End If
                End If
                ' The CRC is optional. It stays -1 when the reply ends before it.
                If iXPCEndIndex < bReply.Length Then
                    iCRCValue = bReply(iXPCEndIndex)
                    iXPCEndIndex += 1
                End If
                ' An index past the end means the reply was truncated. For example, length 14 in a
                ' 10-byte reply gives index 15, so no tag is built and Nothing is returned.
                If iXPCEndIndex > bReply.Length Then ' if length not complete then set reply length to zero
                    iReplyLen = 0
                ElseIf iPCEPCHeaderLen > 0 Then
                    ReDim bPCEPCDatas(iPCEPCHeaderLen - 1)
                    ' Get hole XPC (PCEPC Datas) Data block length
                    Array.Copy(bReply, 1, bPCEPCDatas, 0, iPCEPCHeaderLen)
                    ' The parsed tag is both returned and stored as the current tag, so later
                    ' password/EPC-less commands act on it.
                    SelectTagGetReplyTagInfo = NewTagInfo(iTagType, -1, Integer.MinValue, 0, bXPCResult, bPCEPCDatas, bXPCDatas, iCRCValue)
                    m_oCurrentTag = SelectTagGetReplyTagInfo
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a selection that matches a known tag on its EPC and/or TID. A Nothing tag, or one
    ''' with neither, yields Nothing, and SelectTag then sends nothing.
    ''' </summary>
    Private Function GetSelectTagInfo(ByVal oTagInfo As TagInfo) As Gen2.SelectTagInfo
        Dim oMemBanks As New List(Of Gen2.SelectMemBankData)
        GetSelectTagInfo = Nothing
        If oTagInfo IsNot Nothing Then
            With oTagInfo
                If .EPCs IsNot Nothing Then
                    oMemBanks.Add(New Gen2.SelectMemBankData(Gen2.MemBank.EPC, .EPCs))
                End If

                If .TIDs IsNot Nothing Then
                    Dim iTIDDataLength As Integer
                    Dim iTIDLength As Integer
                    With .TIDInfo
                        ' The TID mask covers a 4-byte header plus either the XTID serial (2 bytes
                        ' plus 2 per serial word) or 8 bytes. For example, 3 serial words give 4 +
                        ' 2 + 6 = 12 bytes. The result is capped at the stored TID length and then
                        ' converted to bits, for example 96.
                        If .IsXTIDSupported Then
                            iTIDDataLength = 2 + (.SerialNumberWordLength << 1)
                        Else
                            iTIDDataLength = 8
                        End If
                    End With
                    iTIDLength = 4 + iTIDDataLength
                    If iTIDLength > .TIDs.Length Then
                        iTIDLength = .TIDs.Length
                    End If
                    iTIDLength <<= 3 '  convert to bit length   
                    oMemBanks.Add(New Gen2.SelectMemBankData(Gen2.MemBank.TID, 0, iTIDLength, .TIDs)) ' 20110414 remove default TID Bit Length = 128, this method return full tid length
                End If
            End With

            If oMemBanks.Count > 0 Then
                GetSelectTagInfo = New Gen2.SelectTagInfo(oMemBanks)
            End If
        End If
    End Function

    ''' <summary>
    ''' Select tag via EPCs/TID, TID and Tag User data
    ''' </summary>
    Public Function SelectTag(ByVal oTagInfo As TagInfo) As TagInfo
        ' Selects by the tag's stored EPC and TID, through the mask-based SelectTag.
        Return SelectTag(GetSelectTagInfo(oTagInfo))
    End Function

    ' add MakePasswordWithEPCHeader(AccessPW, EPC) in from tracker 20080903
    Private Function MakePasswordWithEPCHeader(ByRef bParams() As Byte, ByRef iLen As Integer, ByVal szAccessPassword As String, ByVal szEPC As String) As Boolean
        Dim bAccessPassword() As Byte
        Dim bEPCs() As Byte
        Dim iEPCLen As Integer
        Dim bXPCResult As Boolean

        iLen = 1
        ReDim bParams(0)
        MakePasswordWithEPCHeader = True

        ' Encode HEX Access Password (if any)
        If szAccessPassword IsNot Nothing Then
            ' A Nothing password adds no bytes and no flag. An empty string, or text that converts
            ' to no bytes, is padded to four zero bytes and flagged. Any length other than 4
            ' returns False, and the parameters stay at one byte.
            Dim iPasswordLen As Integer
            iPasswordLen = 0
            bAccessPassword = Nothing
            If szAccessPassword.Length > 0 Then
                bAccessPassword = HexToBytes(szAccessPassword)
                If bAccessPassword IsNot Nothing Then
                    iPasswordLen = bAccessPassword.Length
                End If
            End If
            If (iPasswordLen = 0) Then ' Padding zero to access password
                iPasswordLen = 4 ' Always Length = 4
                ReDim bAccessPassword(iPasswordLen - 1)
            End If
            If (iPasswordLen = 4) Then
                ' With a valid password the header grows to 5 bytes. For example, "12345678" gives
                ' the flag byte followed by 12 34 56 78.
                iLen += iPasswordLen
                ReDim bParams(iLen - 1)
                ' The top bit of byte 0 is set only when a 4-byte password follows. The low
                ' 7 bits stay free for the EPC length or the &H7F marker.
                bParams(0) = EPCLEN_PASSWORD_FLAG
                Array.Copy(bAccessPassword, 0, bParams, 1, iPasswordLen)
            Else ' Invalid Length
                MakePasswordWithEPCHeader = False
            End If

        End If ' szPassword Is Nothing

        ' Encode HEX EPC (if any)
        If szEPC IsNot Nothing Then
            ' The PREVIOUS_EPC text is matched with a case-sensitive comparison. It only sets a
            ' flag bit in byte 0: no EPC bytes are added and the current tag is left unchanged.
            If (String.Compare(szEPC, PREVIOUS_EPC) = 0) Then
                bParams(0) = bParams(0) Or EPCLEN_PREVIOUS_EPC
            Else
                bEPCs = HexToBytes(szEPC)
                iEPCLen = 0
                If bEPCs IsNot Nothing Then iEPCLen = bEPCs.Length
                ' An explicit EPC must have an even number of bytes, with at least 2. For example,
                ' a 12-byte EPC after a password grows the parameters from 5 to 17 bytes and ORs
                ' 12 (masked) into byte 0. An odd or empty EPC returns False and adds nothing.
                If (iEPCLen >= 2) AndAlso ((iEPCLen And &H1) = 0) Then
                    ReDim Preserve bParams(iLen + iEPCLen - 1)
                    Array.Copy(bEPCs, 0, bParams, iLen, iEPCLen)
                    iLen += iEPCLen

                    bParams(0) = bParams(0) Or (iEPCLen And EPCLEN_LENGTH_MASK) ' >> 1 fix 20091110


                    Dim bTempParams() As Byte
                    Dim iPCEPCLen, iTempLen As Integer
                    bTempParams = Nothing
                    ' EPC bytes beyond the PC/EPC length are split off as XPC data. The addressed
                    ' tag then becomes the current tag, with tag type -1 because no reply has been
                    ' read.
                    iPCEPCLen = Gen2.GetPCEPCByteLength(bEPCs(0))
                    If (iEPCLen > iPCEPCLen) Then
                        bXPCResult = True
                        iTempLen = iEPCLen - iPCEPCLen
                        ReDim bTempParams(iTempLen - 1)
                        Array.Copy(bEPCs, iPCEPCLen, bTempParams, 0, iTempLen)
                        ReDim Preserve bEPCs(iPCEPCLen - 1)
                    End If

                    m_oCurrentTag = NewTagInfo(-1, -1, Integer.MinValue, 0, bXPCResult, bEPCs, bTempParams, -1)

                Else
                    MakePasswordWithEPCHeader = False
                End If
            End If
        End If
    End Function


#Region "Direct Gen2 Commands"

    ''' <summary>
    ''' Direct Gen2 Command
    ''' </summary>
    ''' <param name="szAccessPassword">Gen2 Tag Access Password (HEX)</param>
    ''' <param name="szEPC">Gen2 Tag EPC (HEX)</param>
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDirectGen2CommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                                                    , ByVal iTxBitLength As Integer _
                                                                                                                    , ByVal bCommandDatas() As Byte _
                                                                                                                    , ByVal bRxBuffer() As Byte _
                                                                                                                    , ByVal iRxBufferOffset As Integer _
                                                                                                                    , ByVal iRxBufferLength As Integer) As Boolean
        DirectGen2Command = False

        Dim bParams() As Byte
        Dim iEndIndex As Integer = 0

        bParams = Nothing
        ' The password/EPC header is built first. If it is rejected, the function returns False
        ' and sends nothing.
        DirectGen2Command = MakePasswordWithEPCHeader(bParams, iEndIndex, szAccessPassword, szEPC)

        If DirectGen2Command Then
            Dim iCommandLength As Integer = 0
            If (bCommandDatas IsNot Nothing) Then       ' Update Command Length, find length
                iCommandLength = bCommandDatas.Length
            End If
            ' The parameters grow by 5 bytes plus the command data: the command code, the receive
            ' bit length as 2 big-endian bytes, the transmit bit length as 2 bytes, then the data.
            ' For example, with no password or EPC and a 2-byte command, 1 + 5 + 2 = 8 bytes are
            ' sent.
            ReDim Preserve bParams(iEndIndex + 4 _
                                             + 1 _
                                             + iCommandLength _
                                             - 1)
            bParams(iEndIndex) = bDirectGen2CommandCode

            bParams(iEndIndex + 1) = (iRxBitLength >> 8) And &HFF
            bParams(iEndIndex + 2) = iRxBitLength And &HFF

            bParams(iEndIndex + 3) = (iTxBitLength >> 8) And &HFF
            bParams(iEndIndex + 4) = iTxBitLength And &HFF

            iEndIndex += 5
            ' The transmit bit length must round up to exactly the number of command bytes. For
            ' example, 12 or 16 bits fit 2 bytes, but 17 bits needs 3. On a mismatch the function
            ' returns False before anything is sent.
            DirectGen2Command = (((iTxBitLength + 7) >> 3) = iCommandLength)

            If DirectGen2Command Then
                ' Fill Command
                If iCommandLength > 0 Then
                    Array.Copy(bCommandDatas, 0, bParams, iEndIndex, iCommandLength)
                    iEndIndex += iCommandLength      ' Add Length
                End If

                ' The reply is copied out only when a receive buffer was given. The overloads
                ' without a buffer pass Nothing, 0 and 0, and return only the query result.
                DirectGen2Command = QueryWithReplyEPC(101, bParams, -1, 0, 0, 0)
                If DirectGen2Command AndAlso (bRxBuffer IsNot Nothing) Then         ' Copy Rx to destination
                    Dim bRxTarget() As Byte = bRxBuffer
                    Try
                        ' A buffer too small for the reply is replaced by a new array the caller
                        ' never sees. That, or an exception from the copy, makes the result False.
                        m_oGNetPlusReplyWithoutEPC.CopyTo(bRxTarget, iRxBufferOffset, iRxBufferLength)
                        If bRxTarget IsNot bRxBuffer Then DirectGen2Command = False
                    Catch ex As Exception
                        DirectGen2Command = False
                    End Try
                End If
            End If ' DirectGen2Command
        End If ' MakePasswordWithEPCHeader
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                                                    , ByVal iTxBitLength As Integer _
                                                                                                                    , ByVal bCommandDatas() As Byte _
                                                                                                                    , ByVal bRxBuffer() As Byte _
                                                                                                                    , ByVal iRxBufferOffset As Integer _
                                                                                                                    , ByVal iRxBufferLength As Integer) As Boolean
        ' The tag is addressed by its XEPCHex text. A Nothing tag sends the command without an
        ' EPC, exactly like the overloads that take no tag.
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                                                        , ByVal iTxBitLength As Integer _
                                                                                                                        , ByVal bCommandDatas() As Byte _
                                                                                                                        , ByVal bRxBuffer() As Byte _
                                                                                                                        , ByVal iRxBufferOffset As Integer _
                                                                                                                        , ByVal iRxBufferLength As Integer) As Boolean
        ' Without an EPC, the header holds only the flag byte and the optional password, so the
        ' command goes to whatever tag the reader addresses without one.
        Return DirectGen2Command(szAccessPassword, CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                       , ByVal iTxBitLength As Integer _
                                                                                       , ByVal bCommandDatas() As Byte _
                                                                                       , ByVal bRxBuffer() As Byte _
                                                                                       , ByVal iRxBufferOffset As Integer _
                                                                                       , ByVal iRxBufferLength As Integer) As Boolean
        Return DirectGen2Command(CStr(Nothing), CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                                                                       , ByVal iTxBitLength As Integer _
                                                                                                                                       , ByVal bCommandDatas() As Byte) As Boolean
        ' The overloads from here to GetTagXEPC take no receive buffer. They report success only,
        ' and any reply data is not copied out.
        Return DirectGen2Command(szAccessPassword, szEPC, bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                                                                             , ByVal iTxBitLength As Integer _
                                                                                                                                             , ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                                                        , ByVal iTxBitLength As Integer _
                                                                                                                        , ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer _
                                                                                       , ByVal iTxBitLength As Integer _
                                                                                       , ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(CStr(Nothing), CStr(Nothing), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing tag, which later encodes as no EPC.
    ''' </summary>
    Private Function GetTagXEPC(ByVal oTagInfo As TagInfo) As String
        GetTagXEPC = Nothing
        If oTagInfo IsNot Nothing Then
            GetTagXEPC = oTagInfo.XEPCHex
        End If
    End Function

#End Region

#Region "Multi Read Tag"

    ''' <summary>
    ''' Reads the whole chosen bank as start word 0 and length 0, with no password and no EPC,
    ''' through the overload that takes a MemBankData array.
    ''' </summary>
    Public Function MultiReadTag( _
        ByVal bMemBank As Gen2.MemBank _
    ) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing), _
                                    (New Gen2.MemBankData() _
                                        {New Gen2.MemBankData(bMemBank, 0, 0)} _
                                    ) _
                            )
    End Function

    ''' <summary>
    ''' Same as above, but with an explicit start word and word count for one bank.
    ''' </summary>
    Public Function MultiReadTag( _
        ByVal bMemBank As Gen2.MemBank, _
        ByVal iStartWordAdress As Integer, _
        ByVal iWordLength As Integer _
    ) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing), _
                                    (New Gen2.MemBankData() _
                                        {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)} _
                                    ) _
                            )
    End Function

    ''' <summary>
    ''' Several banks can be read in one call. Each MemBankData carries its own bank, start word and
    ''' length.
    ''' </summary>
    Public Function MultiReadTag( _
        ByVal ParamArray TagMemBankList() As Gen2.MemBankData _
    ) As MultiResultList
        Return MultiReadTag(CStr(Nothing), CStr(Nothing), TagMemBankList)
    End Function

    Public Function MultiReadTag( _
        ByVal TagMemBankList As List(Of Gen2.MemBankData) _
    ) As MultiResultList
        ' A Nothing list throws when ToArray is called, instead of returning Nothing.
        Return MultiReadTag(CStr(Nothing), CStr(Nothing), TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal bMemBank As Gen2.MemBank _
    ) As MultiResultList
        ' Same single-bank read, but with an access password and still no EPC.
        Return MultiReadTag(AccessPassword, CStr(Nothing), _
                                            (New Gen2.MemBankData() _
                                                {New Gen2.MemBankData(bMemBank, 0, 0)} _
                                            ) _
                           )
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal bMemBank As Gen2.MemBank, _
        ByVal iStartWordAdress As Integer, _
        ByVal iWordLength As Integer _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing), _
                                            (New Gen2.MemBankData() _
                                                {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)} _
                                            ) _
                           )
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal ParamArray TagMemBankList() As Gen2.MemBankData _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing), TagMemBankList)
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal TagMemBankList As List(Of Gen2.MemBankData) _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, CStr(Nothing), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' The EPC text is passed on unchanged, so the PREVIOUS_EPC text can reach the command's header
    ''' here.
    ''' </summary>
    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal EPC As String, _
        ByVal bMemBank As Gen2.MemBank _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC, _
                                            (New Gen2.MemBankData() _
                                                {New Gen2.MemBankData(bMemBank, 0, 0)} _
                                            ) _
                           )
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal EPC As String, _
        ByVal bMemBank As Gen2.MemBank, _
        ByVal iStartWordAdress As Integer, _
        ByVal iWordLength As Integer _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, EPC, _
                                            (New Gen2.MemBankData() _
                                                {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)} _
                                            ) _
                           )
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal EPC As String, _
        ByVal TagMemBankList As List(Of Gen2.MemBankData) _
    ) As MultiResultList
        ' As with the other list overloads, a Nothing list throws when ToArray is called.
        Return MultiReadTag(AccessPassword, EPC, TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal oTag As TagInfo, _
        ByVal bMemBank As Gen2.MemBank _
    ) As MultiResultList
        ' The tag overloads address the tag by its XEPCHex. A Nothing tag reads without an EPC.
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), _
                                                (New Gen2.MemBankData() _
                                                    {New Gen2.MemBankData(bMemBank, 0, 0)} _
                                                ) _
                           )
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal oTag As TagInfo, _
        ByVal bMemBank As Gen2.MemBank, _
        ByVal iStartWordAdress As Integer, _
        ByVal iWordLength As Integer _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), _
                                                (New Gen2.MemBankData() _
                                                    {New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength)} _
                                                ) _
                           )
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal oTag As TagInfo, _
        ByVal TagMemBankList As List(Of Gen2.MemBankData) _
    ) As MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag( _
        ByVal AccessPassword As String, _
        ByVal oTag As TagInfo, _
        ByVal ParamArray TagMemBankList() As Gen2.MemBankData _
    ) As MultiResultList
        ' Same as the EPC-string overload taking a MemBankData array, with the tag converted to
        ' its XEPC text first.
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList)
    End Function

#End Region

#End Region

#End Region

End Class
