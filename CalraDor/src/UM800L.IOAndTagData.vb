' Builds byte command frames for the reader's GPIO pins, triggers, buzzer and voice, antenna
' selection, tag data, device data and extra commands, and sends each one through the shared
' m_oGNetPlus link with Query or QueryEx. Replies are fetched with GetReplyValue right after a
' successful Query and parsed by byte offset into result objects, Nothing, -1 or an error-coded
' result. For the GPIO command, a first byte of 0 addresses pins and 1 addresses triggers, and the
' second byte picks the operation. The number of trigger sources is cached in
' m_iTriggerMaxSourceCount and m_bIsCheckTriggerMaxSourceCount, so a trigger write first reads the
' register if that cache is not set. Public overloads for tags, antennas and extra commands
' convert their arguments and pass them to a few private or full-parameter workers.
Imports System.ComponentModel
Partial Class UM800L
    Inherits Component

#Region "Member Variable"

#End Region

#Region "Main Functions"
    ''' <summary>Set GPIO configuration.</summary>
    ''' <param name="bConfigMode">See <see cref="GPIOConfigModeConstants"/></param>
    ''' <param name="oConfigList">See <see cref="GPIOConfigItem"/></param>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, _
                ByVal oConfigList As List(Of GPIOConfigItem)) As List(Of GPIOConfigItem)
        ' Returns Nothing when the input list is Nothing or when the array overload gives back
        ' Nothing; otherwise it copies the returned items into a new list.
        Dim lstItems As List(Of GPIOConfigItem) = Nothing
        If Not oConfigList Is Nothing Then
            Dim GPIOConfigItems As GPIOConfigItem() = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If Not GPIOConfigItems Is Nothing Then
                lstItems = New List(Of GPIOConfigItem)
                lstItems.AddRange(GPIOConfigItems)
            End If
        End If
        Return lstItems
    End Function
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, _
                ByVal oConfigList As GPIOConfigList) As GPIOConfigList
        ' Same wrapping as the List overload, but the result is built as a GPIOConfigList so
        ' callers keep the collection type they passed in.
        Dim lstItems As GPIOConfigList = Nothing
        If Not oConfigList Is Nothing Then
            Dim GPIOConfigItems As GPIOConfigItem() = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If Not GPIOConfigItems Is Nothing Then
                lstItems = New GPIOConfigList
                lstItems.AddRange(GPIOConfigItems)
            End If
        End If
        Return lstItems
    End Function
    ''' <summary>
    ''' Asks for pin levels with the frame [0, 1, pin numbers...]; with no pins given the frame is
    ''' just [0, 1] and all sixteen pins GPIO0..GPIO15 are reported. Returns Nothing on any query or
    ''' reply failure.
    ''' </summary>
    Public Overloads Function GPIOGetStatus(ByVal ParamArray bGPIONos As GPIOPinNoConstants()) As GPIOStatusList
        Dim lstItems As GPIOStatusList = Nothing
        Dim byCommands As Byte() = Nothing
        Dim iListCount = 0
        Dim iGPIOStatus As Integer
        If bGPIONos IsNot Nothing Then iListCount = bGPIONos.Length
        ' Sized for the two header bytes plus one byte per requested pin, e.g. three pins give
        ' indexes 0..4.
        ReDim byCommands(1 + iListCount)
        byCommands(0) = 0
        byCommands(1) = 1
        If iListCount > 0 Then Array.Copy(bGPIONos, 0, byCommands, 2, iListCount)
        If m_oGNetPlus.Query(UM800LCommandConstants.GPIO _
                             , byCommands _
                             , -1, 0, 0, 0, -1) = True Then
            Dim byReplyValue As Byte() = Nothing
            If m_oGNetPlus.GetReplyValue(byReplyValue, -1, 0) = True Then
                If Not byReplyValue Is Nothing Then
                    ' Both the reply length and its first byte must be at least 6, because the pin
                    ' bits are read from bytes 4 and 5.
                    If byReplyValue.Length >= 6 Then
                        Dim iCount As Integer
                        Dim bMaxLen As Byte
                        bMaxLen = byReplyValue(0)
                        If bMaxLen >= 6 Then
                            lstItems = New GPIOStatusList

                            ' Byte 5 is the high byte and byte 4 the low byte of a 16-bit level
                            ' mask; e.g. bytes 4=&H05 and 5=&H80 give &H8005, so pins 0, 2 and 15
                            ' read 1.
                            iGPIOStatus = (CInt(byReplyValue(5)) << 8) Or byReplyValue(4)

                            If iListCount <= 0 Then
                                For iCount = GPIOPinNoConstants.GPIO0 To GPIOPinNoConstants.GPIO15
                                    ' Bit iCount of the mask is the level of pin iCount.
                                    lstItems.Add(New GPIOStatus(iCount, (iGPIOStatus >> iCount) And 1))
                                Next iCount
                            Else
                                ' Requested pins come back in the caller's order, each tested
                                ' against its own bit in the mask; duplicates are reported twice.
                                For iCount = 0 To iListCount - 1
                                    lstItems.Add(New GPIOStatus(bGPIONos(iCount), (iGPIOStatus >> bGPIONos(iCount)) And 1))
                                Next iCount
                            End If
                        End If

                    End If
                End If
            End If
        End If
        Return lstItems
    End Function

    Public Overloads Function GPIOGetStatus(ByVal oGPIONoList As List(Of GPIOPinNoConstants)) As GPIOStatusList
        Dim ArrayGPIONos As GPIOPinNoConstants() = Nothing
        If Not oGPIONoList Is Nothing Then
            ArrayGPIONos = oGPIONoList.ToArray
        End If
        Return GPIOGetStatus(ArrayGPIONos)
    End Function

    ''' <summary>
    ''' Sets pin levels with the frame [0, 2, pin, level, pin, level...]. Returns False without
    ''' sending when the array is Nothing or empty.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal ParamArray oGPIOStatuses As GPIOStatus()) As Boolean
        Dim iPinCount As Integer = 0
        Dim bResult As Boolean = False
        Dim iIndex As Integer
        Dim sIndex As Integer
        Dim byCommands As Byte()
        If oGPIOStatuses IsNot Nothing Then
            iPinCount = oGPIOStatuses.Length
            If iPinCount > 0 Then
                ' Two header bytes plus two bytes per pin; e.g. two pins make a six-byte frame
                ' with upper index 5.
                ReDim byCommands(0 To 1 + iPinCount * 2)
                byCommands(0) = 0
                byCommands(1) = 2
                For iIndex = 0 To iPinCount - 1
                    sIndex = 2 + iIndex * 2
                    With oGPIOStatuses(iIndex)
                        byCommands(sIndex) = .PinNo
                        ' Only bit 0 of the status is sent, so any odd status value means high.
                        byCommands(sIndex + 1) = .Status And 1
                    End With
                Next
                bResult = m_oGNetPlus.Query(UM800LCommandConstants.GPIO _
                                            , byCommands, -1, 0, 0, 0, -1)
            End If
        End If
        Return bResult
    End Function

    Public Function GPIOSetStatus(ByVal bPinNo As GPIOPinNoConstants, _
                                  ByVal bStatus As GPIOStatusConstants) As Boolean

        ' Wraps the single pin and level in a one-item array for the ParamArray overload.
        Return GPIOSetStatus(New GPIOStatus() {New GPIOStatus(bPinNo, bStatus)})
    End Function
    ''' <summary>
    ''' A Nothing or empty list returns False without sending anything.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal oGPIOStatusList As List(Of GPIOStatus)) As Boolean
        Dim bResult As Boolean = False
        If (Not oGPIOStatusList Is Nothing) AndAlso _
                            (oGPIOStatusList.Count > 0) Then

            bResult = GPIOSetStatus(oGPIOStatusList.ToArray)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Sends output actions with the frame [0, 2] followed by one group per pin: a pin byte and an
    ''' action byte, plus a timeout byte for GPIOTimeoutAction items. If any item is invalid the
    ''' whole batch is dropped and False is returned before anything is sent.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal ParamArray oGPIOActions As GPIOAction()) As Boolean
        Dim iPinCount As Integer = 0
        Dim bResult As Boolean = False
        Dim iIndex As Integer
        Dim byCommands As List(Of Byte)
        Dim oGA As GPIOAction
        Dim byPin As Byte
        Dim byAction As Byte

        If oGPIOActions IsNot Nothing Then
            iPinCount = oGPIOActions.Length
            If iPinCount > 0 Then

                byCommands = New List(Of Byte)
                byCommands.Add(0)
                byCommands.Add(2)

                bResult = True
                For iIndex = 0 To iPinCount - 1
                    Dim iTimeout As Integer = -1
                    oGA = oGPIOActions(iIndex)
                    With oGA
                        byPin = .PinNo
                        byAction = .Action
                        iTimeout = -1
                        ' Only the low five bits hold the pin number, leaving bits 5 and 6 free
                        ' for the flags set below.
                        byPin = byPin And &H1F
                        If TypeOf oGA Is GPIOTimeoutAction Then
                            Dim oGTA As GPIOTimeoutAction
                            oGTA = oGA
                            iTimeout = oGTA.Timeout
                            ' Timeouts are in milliseconds and must be whole multiples of 100.
                            If (iTimeout Mod 100) <> 0 Then
                                bResult = False
                                Exit For
                            Else
                                ' The device takes the timeout in 100 ms units, and only 0..127
                                ' fits; e.g. 2500 ms becomes 25, while 12800 ms (128) or any
                                ' negative value is rejected.
                                iTimeout = Int(iTimeout / 100)
                                Select Case iTimeout
                                    Case 0 To &H7F
                                        ' Bit 6 marks that a timeout byte follows the action byte.
                                        byPin = byPin Or (1 << 6)
                                    Case Else
                                        iTimeout = -1
                                        bResult = False
                                        Exit For
                                End Select

                                If oGTA.NormalLevel = GPIOStatusConstants.High Then
                                    ' Bit 5 marks that the pin rests high. For example, pin 3 with
                                    ' a 2500 ms timeout and a high normal level gives the pin byte
                                    ' &H63, then the action, then 25.
                                    byPin = byPin Or (1 << 5)
                                End If
                            End If
                        End If
                        With byCommands
                            .Add(byPin)
                            .Add(byAction)
                            ' Plain GPIOAction items keep iTimeout at -1, so they add no third
                            ' byte.
                            If iTimeout <> -1 Then .Add(iTimeout And &HFF)
                        End With
                    End With
                Next iIndex
                If bResult = True Then
                    ' The frame is sent only after every item has passed validation.
                    bResult = m_oGNetPlus.Query(UM800LCommandConstants.GPIO, byCommands.ToArray, -1, 0, 0, 0, -1)
                End If

            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Sends a single action with no timeout through the ParamArray overload.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, _
                                  ByVal bAction As GPIOActionConstants) As Boolean

        Return GPIOSetOutputAction(New GPIOAction() {New GPIOAction(bPinNo, bAction)})
    End Function

    ''' <summary>
    ''' A Nothing or empty list returns False without sending anything.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal oGPIOActionList As List(Of GPIOAction)) As Boolean
        Dim bResult As Boolean = False
        If (Not oGPIOActionList Is Nothing) AndAlso _
                            (oGPIOActionList.Count > 0) Then
            bResult = GPIOSetOutputAction(oGPIOActionList.ToArray)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Wraps the arguments in a GPIOTimeoutAction, so the timeout is checked against the 100 ms
    ''' step and the 0..127 unit range.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, _
                                    ByVal bAction As GPIOActionConstants, _
                                    ByVal iTimeout As Integer) As Boolean
        Return GPIOSetOutputAction(New GPIOAction() _
                        {New GPIOTimeoutAction(bPinNo, bAction, iTimeout)})
    End Function

    ''' <summary>
    ''' Read lazily: the first use reads the trigger settings from the register, which fills the
    ''' cache fields. Returns 0 while that read has not succeeded, so later uses query the device
    ''' again.
    ''' </summary>
    Public ReadOnly Property TriggerMaxSourceCount() As Integer
        Get
            Dim iCount As Integer = 0
            If Not m_bIsCheckTriggerMaxSourceCount Then
                TriggerSourceConfig(TriggerConfigModeConstants.GetFromRegister)
            End If
            If m_bIsCheckTriggerMaxSourceCount Then iCount = m_iTriggerMaxSourceCount

            Return iCount
        End Get
    End Property

    ''' <summary>
    ''' Write modes send [1, 0, mode, triggerID, sourceMask...] and then read the settings back.
    ''' Read modes send [1, 0, mode] and turn each reply byte into a TriggerSourceConfigInfo.
    ''' Returns Nothing when there is nothing to read back or the read fails.
    ''' </summary>
    Public Function TriggerSourceConfig(ByVal bConfigMode As TriggerConfigModeConstants _
                            , ByVal ParamArray oConfigs As TriggerSourceConfigInfo()) As _
                            TriggerSourceConfigInfo()
        Dim oResults As TriggerSourceConfigInfo() = Nothing
        Dim iIndex As Integer
        Dim isNeedCheckResult As Boolean = True
        Dim byCommands As Byte(), byCommands2 As Byte()
        Dim iIndex2 As Integer

        Select Case bConfigMode
            Case TriggerConfigModeConstants.OverwriteEEPROMAndApply, _
                                    TriggerConfigModeConstants.OnlyApplyThisSetting
                isNeedCheckResult = False
                ' The item count must lie between 1 and TriggerMaxSourceCount; using that property
                ' can itself query the device first. Outside this range nothing is sent and
                ' Nothing is returned.
                If (Not oConfigs Is Nothing) AndAlso _
                                        (oConfigs.Length > 0) AndAlso _
                                        (oConfigs.Length <= TriggerMaxSourceCount) Then
                    ' Three header bytes plus two bytes per trigger; e.g. two triggers give upper
                    ' index 6.
                    ReDim byCommands(2 + oConfigs.Length * 2)
                    byCommands(0) = 1
                    byCommands(1) = 0
                    byCommands(2) = bConfigMode
                    For iIndex = 0 To oConfigs.Length - 1
                        iIndex2 = 3 + iIndex * 2
                        With oConfigs(iIndex)
                            byCommands(iIndex2) = .TriggerID And &HFF
                            byCommands(iIndex2 + 1) = .SourceMask And &HFF
                        End With
                    Next iIndex
                    ' The write's success decides whether the read-back below runs.
                    isNeedCheckResult = m_oGNetPlus.Query(UM800LCommandConstants.GPIO, byCommands, -1, 0, 0, 0, -1)
                End If

                ' Adding 2 moves the mode to the read case below; a read-back follows only if the
                ' new value is GetFromRegister or GetOnlyApplySetting.
                bConfigMode = bConfigMode + 2

        End Select
        If isNeedCheckResult Then
            isNeedCheckResult = False
            Select Case bConfigMode
                Case TriggerConfigModeConstants.GetFromRegister, _
                        TriggerConfigModeConstants.GetOnlyApplySetting

                    ReDim byCommands(2)
                    byCommands(0) = 1
                    byCommands(1) = 0
                    byCommands(2) = bConfigMode
                    byCommands2 = Nothing
                    ' The cache is cleared before the query, so a failed read leaves
                    ' TriggerMaxSourceCount returning 0.
                    m_iTriggerMaxSourceCount = 0
                    m_bIsCheckTriggerMaxSourceCount = False

                    If m_oGNetPlus.Query(UM800LCommandConstants.GPIO, byCommands, -1, 0, 0, 0, -1) = True Then
                        If m_oGNetPlus.GetReplyValue(byCommands2, -1, 0) = True Then
                            m_bIsCheckTriggerMaxSourceCount = True
                            ' A reply that arrives but is shorter than two bytes still marks the
                            ' cache as checked, with a count of 2 and a Nothing result.
                            m_iTriggerMaxSourceCount = 2
                            If Not byCommands2 Is Nothing Then
                                If byCommands2.Length >= 2 Then
                                    ReDim oResults(0 To byCommands2.Length - 1)
                                    For iIndex = 0 To byCommands2.Length - 1
                                        ' Reply byte i is the source mask of trigger i, and the
                                        ' reply length becomes the cached source count; e.g. a
                                        ' reply of [&H01, &H02, &H04] gives three entries and a
                                        ' count of 3.
                                        oResults(iIndex) = New TriggerSourceConfigInfo(iIndex, byCommands2(iIndex))
                                    Next iIndex
                                    m_iTriggerMaxSourceCount = byCommands2.Length
                                    isNeedCheckResult = True
                                End If
                            End If
                        End If
                    End If
            End Select
        End If


        Return oResults
    End Function

    ''' <summary>
    ''' Sends [1, 2, triggerID, action...] for each action. With no actions it sends a single Set of
    ''' TriggerA.
    ''' </summary>
    Public Overloads Function Trigger(ByVal ParamArray oTriggerActionList As TriggerAction()) As Boolean
        Dim bCommand As Byte(), iIndex As Integer


        If oTriggerActionList Is Nothing OrElse _
                                oTriggerActionList.Length = 0 Then

            oTriggerActionList = New TriggerAction() _
                        {New TriggerAction(TriggerIDConstants.TriggerA, TriggerActionConstants.Set)}
        End If

        ' Two header bytes plus two bytes per action.
        ReDim bCommand(1 + oTriggerActionList.Length * 2)

        bCommand(0) = 1
        bCommand(1) = 2
        iIndex = 2
        For Each oTA In oTriggerActionList
            bCommand(iIndex) = oTA.TriggerID
            iIndex += 1
            bCommand(iIndex) = oTA.Action
            iIndex += 1
        Next

        Return m_oGNetPlus.Query(UM800LCommandConstants.GPIO, bCommand, -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Trigger(ByVal bTriggerIdx As Byte, _
                        ByVal bTriggerAction As TriggerActionConstants) As Boolean
        ' Wraps one trigger index and action in an array for the ParamArray overload.
        Return Trigger(New TriggerAction() {New TriggerAction _
                        (bTriggerIdx, bTriggerAction)})
    End Function
    ''' <summary>
    ''' Uses the DefaultBeeps control type.
    ''' </summary>
    Public Overloads Function BuzzerControl(ByVal bAction As DefaultBeepActionConstants) As Boolean
        Return BuzzerControl(BuzzerControlTypeConstants.DefaultBeeps, bAction)
    End Function

    Public Overloads Function BuzzerControl( _
                            ByVal iType As BuzzerControlTypeConstants, _
                            ByVal bAction As DefaultBeepActionConstants _
                            ) As Boolean
        Dim byCommands As Byte() = New Byte(1) {}
        ' Only the low byte of the type is sent, followed by the action byte.
        byCommands(0) = iType And &HFF
        byCommands(1) = bAction
        Return m_oGNetPlus.Query(UM800LCommandConstants.BuzzerControl, byCommands, -1, 0, 0, 0, -1)
    End Function

    ''' <summary>
    ''' Plays a voice through the BuzzerControl command with the frame [1, 1, high byte, low byte];
    ''' e.g. voice 300 is sent as &amp;H01, &amp;H2C. Only the low 16 bits of the number are sent.
    ''' </summary>
    Public Function VoicePlay(ByVal iVoiceNumber As Integer) As Boolean
        Dim byCommands As Byte() = New Byte(3) {}
        byCommands(0) = &H1
        byCommands(1) = &H1
        byCommands(2) = (iVoiceNumber >> 8) And &HFF
        byCommands(3) = iVoiceNumber And &HFF
        Return m_oGNetPlus.Query(UM800LCommandConstants.BuzzerControl, byCommands, -1, 0, 0, 0, -1)

    End Function

    ''' <summary>
    ''' Sends [antenna, mode] and returns the first reply byte, or -1 when the query, the reply or
    ''' the reply bytes are missing.
    ''' </summary>
    Private Overloads Function SetSelectAntennaMode( _
        ByVal bMode As SelectAntennaModes, ByVal bAntenna As Byte) As Integer
        Dim iReplyValue As Integer = -1
        Dim byCommands As Byte() = New Byte(1) {}
        ' Any mode above SetAntennaWithAuto falls back to Auto.
        If bMode > SelectAntennaModes.SetAntennaWithAuto Then
            bMode = SelectAntennaModes.Auto
        End If
        If bMode < SelectAntennaModes.SetAntenna Then
            ' Modes below SetAntenna do not name an antenna, so 0 is sent in its place.
            bAntenna = 0
        End If
        byCommands(0) = bAntenna
        byCommands(1) = bMode And &HFF

        If m_oGNetPlus.Query(UM800LCommandConstants.SetSelectAntenna, byCommands, -1, 0, 0, 0, -1) = True Then
            Dim byReplyvalue As Byte() = Nothing
            If m_oGNetPlus.GetReplyValue(byReplyvalue, -1, 0) = True Then
                If Not byReplyvalue Is Nothing Then
                    If byReplyvalue.Length >= 1 Then iReplyValue = byReplyvalue(0)
                End If
            End If
        End If
        Return iReplyValue
    End Function

    ''' <summary>
    ''' Only values from Auto to Specify are passed on, converted to SelectAntennaModes; any other
    ''' value sends Auto. The antenna byte is always 0 here.
    ''' </summary>
    Public Overloads Function SetSelectAntennaMode(ByVal iMode As SelectAntennaModeConstants) As Integer
        Dim bMode As SelectAntennaModes = SelectAntennaModes.Auto
        Select Case iMode
            Case SelectAntennaModeConstants.Auto To SelectAntennaModeConstants.Specify
                bMode = iMode
        End Select
        Return SetSelectAntennaMode(bMode, 0)
    End Function

    ''' <summary>
    ''' Selects one antenna without automatic switching.
    ''' </summary>
    Public Overloads Function SetSelectAntenna(ByVal bAntenna As Byte) As Integer
        Return SetSelectAntennaMode(SelectAntennaModes.SetAntenna, bAntenna)
    End Function

    Public Overloads Function SetSelectAntenna(ByVal bAntenna As Byte, ByVal bIsAutoAntenna As Boolean) As Integer
        Dim bMode As SelectAntennaModes = SelectAntennaModes.SetAntenna
        ' With bIsAutoAntenna the SetAntennaWithAuto mode is sent instead of SetAntenna.
        If bIsAutoAntenna Then bMode = SelectAntennaModes.SetAntennaWithAuto
        Return SetSelectAntennaMode(bMode, bAntenna)
    End Function

    ''' <summary>
    ''' Sends the antenna command with no parameters and reads byte 0 as the connected-antenna value
    ''' and bytes 1..2 as the current antenna. Returns Nothing on failure or an empty reply.
    ''' </summary>
    Public Function GetAntennaInfo() As AntennaInfo
        Dim oAI As AntennaInfo = Nothing
        If m_oGNetPlus.Query(UM800LCommandConstants.SetSelectAntenna) = True Then
            Dim byConnectedAntenna As Byte() = Nothing
            If m_oGNetPlus.GetReplyValue(byConnectedAntenna, -1, 0) = True AndAlso _
                                Not byConnectedAntenna Is Nothing Then

                Dim iAntennaConncted As Integer = 0
                ' Stays 1 when the reply is shorter than three bytes.
                Dim iCurrentAntenna As Integer = 1
                Dim iLen As Integer = byConnectedAntenna.Length
                If iLen >= 1 Then
                    iAntennaConncted = byConnectedAntenna(0)
                    If iLen >= 3 Then
                        ' Big-endian: e.g. the reply [&H03, &H00, &H02] gives connected 3 and
                        ' current antenna 2.
                        iCurrentAntenna = (CInt(byConnectedAntenna(1)) << 8) Or byConnectedAntenna(2)
                    End If
                    oAI = New AntennaInfo(iAntennaConncted, iCurrentAntenna)
                End If

            End If
        End If
        Return oAI
    End Function

    ''' <summary>
    ''' Returns -1 when GetAntennaInfo gives Nothing.
    ''' </summary>
    Public Function GetCurrentAntenna() As Integer
        Dim oAI As AntennaInfo = Nothing
        Dim iReplyValue As Integer = -1
        oAI = GetAntennaInfo()
        If Not oAI Is Nothing Then
            iReplyValue = oAI.CurrentAntenna
        End If
        Return iReplyValue
    End Function

    ''' <summary>
    ''' Writes tag data with the frame [EPC length selector, data type, data...]. Only a selector of
    ''' 0 or EPCLEN_PREVIOUS_EPC is sent; any other selector, or empty data, returns a PARAMETER
    ''' error without sending. On success the result holds the echoed header and the EPC from the
    ''' reply.
    ''' </summary>
    Private Overloads Function WriteTagDataEx( _
                        ByVal bEPCLen As Integer _
                        , ByVal bDataType As TagDataTypeConstants _
                        , ByVal bTagDatas As Byte() _
                        ) As TagDataResult

        Dim iDataLen As Integer = 0
        Dim bResult As TagDataWithHeaderResult
        Dim byCmds As Byte()
        Dim szEPCData As String = Nothing
        Dim bErrCode As UM800LErrorCode
        Dim iDataHeader As Integer = -1
        If Not bTagDatas Is Nothing Then iDataLen = bTagDatas.Length
        bErrCode = UM800LErrorCode.PARAMETER
        If 0 < iDataLen Then

            Select Case bEPCLen
                Case 0, EPCLEN_PREVIOUS_EPC
                    ReDim byCmds(0 To iDataLen + 2 - 1)
                    byCmds(0) = bEPCLen
                    byCmds(1) = bDataType
                    Array.Copy(bTagDatas, 0, byCmds, 2, iDataLen)
                    ' For DataWithHeader the first data byte is the header and is copied into the
                    ' result; other types keep -1.
                    If bDataType = TagDataTypeConstants.DataWithHeader Then
                        iDataHeader = bTagDatas(0)
                    End If
                    If m_oGNetPlus.Query(UM800LCommandConstants.WriteTagData, byCmds, -1, 0, 0, 0, -1) = True Then
                        Dim byReplyDatas As Byte() = Nothing
                        ' Success is set as soon as the query succeeds; a missing or malformed
                        ' reply only leaves the EPC as Nothing.
                        bErrCode = UM800LErrorCode.SUCCESS
                        If m_oGNetPlus.GetReplyValue(byReplyDatas, -1, 0) = True Then
                            If Not byReplyDatas Is Nothing AndAlso _
                                            0 < byReplyDatas.Length Then
                                Dim iEPCLen As Integer = byReplyDatas(0)
                                If iEPCLen > 0 AndAlso _
                                            iEPCLen + 1 <= byReplyDatas.Length Then
                                    ' Reply layout is [EPC length, EPC bytes...], turned into hex
                                    ' with no dashes; e.g. [2, &HAB, &HCD] gives "ABCD". A length
                                    ' that runs past the reply is ignored.
                                    szEPCData = BitConverter.ToString(byReplyDatas, 1, iEPCLen).Replace("-", String.Empty)
                                End If
                            End If
                        End If
                    Else
                        ' A failed query is mapped from the link's last error code into the
                        ' result.
                        bErrCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                    End If
            End Select
        End If
        If bErrCode = UM800LErrorCode.SUCCESS Then
            bResult = New TagDataWithHeaderResult(bDataType, iDataHeader, Nothing, Nothing, szEPCData)
        Else
            bResult = New TagDataWithHeaderResult(bDataType, bErrCode)
        End If


        Return bResult
    End Function

    Public Overloads Function WriteTagDataEx _
                    (ByVal bIsPreviousTag As Boolean _
                        , ByVal bTagDataType As TagDataTypeConstants _
                        , ByVal bTagDatas As Byte() _
                        ) As TagDataResult
        Dim bEPCLen As Byte = 0
        ' EPCLEN_PREVIOUS_EPC targets the previously used tag; otherwise 0 is sent.
        If bIsPreviousTag Then bEPCLen = EPCLEN_PREVIOUS_EPC
        Return WriteTagDataEx(bEPCLen, bTagDataType, bTagDatas)
    End Function

    Public Overloads Function WriteTagDataEx(ByVal bTagDataType As TagDataTypeConstants, _
                                                ByVal bTagDatas As Byte()) As TagDataResult
        ' Writes to a tag without the previous-tag selector.
        Return WriteTagDataEx(False, bTagDataType, bTagDatas)
    End Function

    ''' <summary>
    ''' Wraps WriteTagDataEx. It sets or clears the TID request bit in the data type, and turns a
    ''' success that lacks a TID into an UNKNOWN error when a TID was requested.
    ''' </summary>
    Private Overloads Function WriteTagData( _
                        ByVal bEPCLen As Integer _
                        , ByVal bIsResultWithTID As Boolean _
                        , ByVal bTagDataType As TagDataTypeConstants _
                        , ByVal bTagDatas As Byte() _
                        ) As TagDataResult
        Dim bResult As TagDataResult
        If bIsResultWithTID Then
            ' Bit 7 of the data type carries the bIsResultWithTID flag.
            bTagDataType = bTagDataType Or REPLY_TAG_DATA_WITH_TID
        Else
            ' Clearing bit 7 keeps a caller-supplied type from asking for a TID by accident.
            bTagDataType = bTagDataType And &H7F
        End If
        bResult = WriteTagDataEx _
                            (bEPCLen, bTagDataType, bTagDatas)

        If Not bResult Is Nothing Then
            With bResult
                If bIsResultWithTID = True AndAlso _
                                    .IsSuccess = True AndAlso _
                                    .TID Is Nothing Then

                    ' A requested TID that is missing makes the call count as failed even though
                    ' the device reported success.
                    bResult = New TagDataResult(UM800LErrorCode.UNKNOWN)
                End If
            End With
        End If
        Return bResult
    End Function

    Public Overloads Function WriteTagData _
                        (ByVal bIsPreviousTag As Boolean _
                        , ByVal bTagDataType As TagDataTypeConstants _
                        , ByVal bTagDatas As Byte() _
                        ) As TagDataResult
        Dim bEPCLen As Byte = 0
        If bIsPreviousTag Then bEPCLen = EPCLEN_PREVIOUS_EPC
        ' The public write overloads always request a TID with the result.
        Return WriteTagData(bEPCLen, True, bTagDataType, bTagDatas)
    End Function

    Public Overloads Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants, _
                                                ByVal bTagDatas As Byte()) As TagDataResult
        ' Writes to a tag without the previous-tag selector, with a TID requested.
        Return WriteTagData(False, bTagDataType, bTagDatas)
    End Function

    Public Overloads Function WriteTagData _
                    (ByVal bIsPreviousTag As Boolean _
                        , ByVal bTagDataType As TagDataTypeConstants _
                        , ByVal szTagData As String _
                        ) As TagDataResult
        Dim bEPCLen As Byte = 0
        If bIsPreviousTag Then bEPCLen = EPCLEN_PREVIOUS_EPC
        ' The text is converted with Encoding.Default. Nothing text gives Nothing bytes, which
        ' ends as a PARAMETER error.
        Return WriteTagData(bEPCLen, True, bTagDataType, TextToBytes(szTagData))
    End Function

    Public Overloads Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants, _
                                            ByVal szTagData As String) As TagDataResult
        ' Text write without the previous-tag selector.
        Return WriteTagData(False, bTagDataType, szTagData)
    End Function

    ''' <summary>
    ''' Sends [EPC length selector, data type] and parses a reply of [optional header area, data
    ''' length, data..., optional extra block, EPC length, EPC...]. Success needs a non-empty data
    ''' field. A failed query maps the link error; a missing reply or a bad layout gives UNKNOWN.
    ''' </summary>
    Private Overloads Function ReadTagDataEx( _
                                ByVal bEPCLen As Integer _
                                    , ByVal bDataType As TagDataTypeConstants _
                                    ) As TagDataResult

        Dim byResult As Byte() = Nothing
        Dim byCommands As Byte() = New Byte(1) {}
        Dim oResult As TagDataWithHeaderResult

        Dim szEPCData As String = Nothing
        Dim bErrCode As UM800LErrorCode
        Dim byDataWithHeaderHeader As Byte() = Nothing
        Dim iDataHeader As Integer = -1
        byCommands(0) = bEPCLen
        byCommands(1) = bDataType
        If m_oGNetPlus.Query(UM800LCommandConstants.ReadTagData, byCommands, -1, 0, 0, 0, -1) = True Then
            Dim byReplyDatas As Byte() = Nothing
            bErrCode = UM800LErrorCode.UNKNOWN
            If m_oGNetPlus.GetReplyValue(byReplyDatas, -1, 0) = True Then
                If Not byReplyDatas Is Nothing AndAlso _
                            0 < byReplyDatas.Length Then
                    Dim iIndex As Integer = 0
                    If bDataType = TagDataTypeConstants.DataWithHeader Then
                        ' For DataWithHeader the header value sits at byte 2 and the data length
                        ' byte at byte 3.
                        iDataHeader = byReplyDatas(2)
                        iIndex = 3
                    End If
                    Dim iEPCLen As Integer = byReplyDatas(iIndex)

                    If iEPCLen > 0 AndAlso _
                                    (iIndex + iEPCLen + 1) <= byReplyDatas.Length Then
                        ReDim byResult(iEPCLen - 1)
                        Array.Copy(byReplyDatas, iIndex + 1, byResult, 0, iEPCLen)
                        ' iIndex moves past the length byte and the data to the next field.
                        iIndex += iEPCLen + 1
                        bErrCode = UM800LErrorCode.SUCCESS
                    End If

                    If bDataType = TagDataTypeConstants.DataWithHeader AndAlso _
                            iDataHeader = &H30 Then
                        ' With header &H30 an extra block follows the data: three fixed bytes,
                        ' plus (wordLen + 7) >> 3 bytes when its third byte wordLen is non-zero.
                        ' E.g. wordLen 10 gives 3 + 2 = 5 bytes.
                        Dim modLen As Integer = 3
                        If (iIndex + modLen) < byReplyDatas.Length Then
                            Dim wordLen As Integer = byReplyDatas(iIndex + 2)
                            If wordLen > 0 Then modLen += (wordLen + 7) >> 3
                        End If
                        ' The comparison is strict, so the block must still leave at least one
                        ' byte after it; otherwise the read counts as failed.
                        If (iIndex + modLen) < byReplyDatas.Length Then
                            ReDim byDataWithHeaderHeader(modLen - 1)
                            Array.Copy(byReplyDatas, iIndex, byDataWithHeaderHeader _
                                                , 0, modLen)
                            iIndex += modLen
                        Else
                            bErrCode = UM800LErrorCode.UNKNOWN
                        End If
                    End If

                    If bErrCode = UM800LErrorCode.SUCCESS AndAlso _
                                    iIndex < byReplyDatas.Length Then
                        Dim iEPCLen2 As Integer = byReplyDatas(iIndex)

                        ' The EPC is optional: if its length byte runs past the reply, success
                        ' stands and the EPC stays Nothing.
                        If iIndex + iEPCLen2 + 1 <= byReplyDatas.Length Then
                            szEPCData = BitConverter.ToString _
                                (byReplyDatas, iIndex + 1, iEPCLen2).Replace _
                                                            ("-", String.Empty)
                        End If
                    End If
                End If
            End If
        Else
            bErrCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
        End If

        If bErrCode = UM800LErrorCode.SUCCESS Then
            oResult = New TagDataWithHeaderResult _
                    (bDataType, iDataHeader, byResult, byDataWithHeaderHeader, szEPCData)
        Else
            oResult = New TagDataWithHeaderResult _
                                (bDataType, bErrCode)
        End If

        Return oResult
    End Function
    Public Overloads Function ReadTagDataEx _
                        (ByVal bIsPreviousTag As Boolean _
                            , ByVal bTagDataType As TagDataTypeConstants _
                            ) As TagDataResult
        Dim bEPCLen As Byte = 0
        ' EPCLEN_PREVIOUS_EPC targets the previously used tag; otherwise 0 is sent.
        If bIsPreviousTag Then bEPCLen = EPCLEN_PREVIOUS_EPC
        Return ReadTagDataEx(bEPCLen, bTagDataType)

    End Function
    Public Overloads Function ReadTagDataEx(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        ' Reads without the previous-tag selector.
        Return ReadTagDataEx(False, bTagDataType)
    End Function

    ''' <summary>
    ''' Read counterpart of the private WriteTagData: it sets or clears bit 7 to request a TID, and
    ''' turns a success without a TID into UNKNOWN when one was requested.
    ''' </summary>
    Private Overloads Function ReadTagData(ByVal bEPCLen As Integer, _
                                ByVal bIsResultWithTID As Boolean, _
                                ByVal bTagDataType As TagDataTypeConstants _
                                ) As TagDataResult
        Dim bResult As TagDataResult
        If bIsResultWithTID Then
            bTagDataType = bTagDataType Or REPLY_TAG_DATA_WITH_TID
        Else
            bTagDataType = bTagDataType And &H7F
        End If
        bResult = ReadTagDataEx _
                            (bEPCLen, bTagDataType)
        If Not bResult Is Nothing Then
            With bResult
                If bIsResultWithTID AndAlso _
                                .IsSuccess AndAlso _
                                .TID Is Nothing Then

                    bResult = New TagDataResult _
                            (UM800LErrorCode.UNKNOWN)
                End If
            End With
        End If

        Return bResult

    End Function
    Public Overloads Function ReadTagData _
                (ByVal bIsPreviousTag As Boolean, _
                                ByVal bTagDataType As TagDataTypeConstants _
                                ) As TagDataResult
        Dim bEPCLen As Byte = 0
        If bIsPreviousTag Then bEPCLen = EPCLEN_PREVIOUS_EPC

        ' The public read overloads always request a TID.
        Return ReadTagData(bEPCLen, True, bTagDataType)
    End Function


    Public Overloads Function ReadTagData(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        ' Sends 0 directly as the EPC length selector, with a TID requested.
        Return ReadTagData(0, True, bTagDataType)
    End Function

    ''' <summary>
    ''' Returns Nothing for Nothing text, and bytes in the platform's Encoding.Default otherwise.
    ''' </summary>
    Private Shared Function TextToBytes(ByVal szText As String) As Byte()
        Dim aryByte As Byte() = Nothing
        If Not szText Is Nothing Then
            aryByte = System.Text.Encoding.Default.GetBytes(szText)
        End If
        Return aryByte
    End Function

    ''' <summary>
    ''' True only for values that are defined members of DeviceDataIndexConstants.
    ''' </summary>
    Private Function IsDeviceDataIndexExist(ByVal iIndex As Integer) As Boolean
        Return [Enum].IsDefined(GetType(DeviceDataIndexConstants), iIndex)
    End Function

    ''' <summary>
    ''' Sends [1, index, encryption type, data...]. An index outside 0..255 sends ProductName,
    ''' Unencrypted and no data instead. Returns False without sending when oDeviceData is Nothing.
    ''' </summary>
    Public Overloads Function SetDeviceData(ByVal oDeviceData As DeviceData) As Boolean
        Dim bResult As Boolean = False
        If Not oDeviceData Is Nothing Then
            Dim bDataIndex As DeviceDataIndexConstants = DeviceDataIndexConstants.ProductName
            Dim bEncType As DeviceDataEncryptionTypeConstants = DeviceDataEncryptionTypeConstants.Unencrypted
            Dim byDatas As Byte() = Nothing
            Dim byCommands As Byte()


            With oDeviceData
                Select Case .DataIndex
                    Case &H0 To &HFF
                        byDatas = .Datas
                        bDataIndex = .DataIndex
                        bEncType = .CryptoType
                End Select
            End With

            Dim iLen As Integer = 0
            If Not byDatas Is Nothing Then iLen = byDatas.Length

            ' Three header bytes plus the data; Nothing data sends only the header.
            ReDim byCommands(2 + iLen)
            byCommands(0) = 1
            byCommands(1) = bDataIndex
            byCommands(2) = bEncType
            If 0 < iLen Then Array.Copy(byDatas, 0, byCommands, 3, iLen)
            bResult = m_oGNetPlus.Query(UM800LCommandConstants.DeviceData, byCommands, -1, 0, 0, 0, -1)
        End If
        Return bResult
    End Function

    Public Overloads Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal bDeviceData As Byte()) As Boolean
        ' Stores raw bytes at the given index, unencrypted.
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, _
                            DeviceDataEncryptionTypeConstants.Unencrypted, bDeviceData))

    End Function

    Public Overloads Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal szDeviceData As String) As Boolean
        ' Stores text at the given index, unencrypted; converting the text is left to the
        ' DeviceData constructor.
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, _
                            DeviceDataEncryptionTypeConstants.Unencrypted, szDeviceData))

    End Function

    ''' <summary>
    ''' Sends [0, index] and builds a DeviceData whose first reply byte is the encryption type and
    ''' whose remaining bytes are the data. Returns Nothing when the query fails or there is no
    ''' reply buffer.
    ''' </summary>
    Public Function GetDeviceData(ByVal bDataIndex As Byte) As DeviceData
        Dim byCommands As Byte()
        Dim oResult As DeviceData
        ReDim byCommands(1)
        byCommands(0) = 0
        byCommands(1) = bDataIndex
        oResult = Nothing

        If m_oGNetPlus.Query(UM800LCommandConstants.DeviceData, byCommands, -1, 0, 0, 0, -1) = True Then
            Dim byReplyValue As ByteBuffer = m_oGNetPlus.GetReplyValue
            If Not byReplyValue Is Nothing Then
                Dim bEncType As DeviceDataEncryptionTypeConstants
                Dim byDatas As Byte() = Nothing
                Dim byKeys As Byte() = Nothing
                Dim iLen As Integer
                bEncType = DeviceDataEncryptionTypeConstants.Unencrypted
                ' The count returned by Take is used as the number of bytes in byDatas.
                iLen = byReplyValue.Take(byDatas)
                If 0 < iLen Then
                    bEncType = byDatas(0)
                    ' A one-byte reply yields only the encryption type, with Nothing data; an
                    ' empty reply yields Unencrypted and Nothing.
                    If iLen >= 2 Then
                        iLen -= 1
                        ReDim byKeys(iLen - 1)
                        Array.Copy(byDatas, 1, byKeys, 0, iLen)
                    End If
                End If
                oResult = New DeviceData(bDataIndex, bEncType, byKeys)
            End If
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Sends [2, index, key bytes...]. Nothing keys return False without sending; an empty key
    ''' array sends only [2, index].
    ''' </summary>
    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal bKeys As Byte()) As Boolean
        Dim bResult As Boolean = False
        If Not bKeys Is Nothing Then
            Dim iLen As Integer = bKeys.Length
            Dim byCommands As Byte()
            ReDim byCommands(1 + iLen)
            byCommands(0) = &H2
            byCommands(1) = bDataIndex
            Array.Copy(bKeys, 0, byCommands, 2, iLen)
            bResult = m_oGNetPlus.Query(UM800LCommandConstants.DeviceData _
                                        , byCommands, -1, 0, 0, 0, -1)
        End If
        Return bResult
    End Function

    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal szKey As String) As Boolean
        ' The key text is converted with Encoding.Default; Nothing text returns False.
        Return UnlockDeviceData(bDataIndex, TextToBytes(szKey))
    End Function

    ''' <summary>
    ''' Sends [extra ID, command type, payload...] to the given address through QueryEx, passing the
    ''' frame length and the wait time for multiple replies. A Nothing payload sends only the two
    ''' header bytes.
    ''' </summary>
    Public Overloads Function ExtraCommand(ByVal bAddress As Byte, _
                    ByVal bExtraId As ExtraIdConstants, _
                    ByVal bExtraCommandType As ExtraCommandType, _
                    ByVal bCommands As Byte(), _
                    ByVal iMultiReplayTimeout As Integer) As Boolean
        Dim bResult As Boolean
        Dim byCmds As Byte()
        Dim iLen As Integer = 0
        If bCommands IsNot Nothing Then iLen = bCommands.Length

        ReDim byCmds(1 + iLen)
        byCmds(0) = bExtraId
        byCmds(1) = bExtraCommandType
        If iLen > 0 Then Array.Copy(bCommands, 0, byCmds, 2, iLen)

        bResult = m_oGNetPlus.QueryEx(bAddress, UM800LCommandConstants.ExtraCommand, byCmds, byCmds.Length, 0, 0, 0, iMultiReplayTimeout)

        Return bResult
    End Function

    Public Overloads Function ExtraCommand(ByVal bExtraId As ExtraIdConstants, ByVal bCommands As Byte()) As Boolean
        ' Uses the link's current address, the OneToOne type and the link's default wait time for
        ' multiple replies.
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, ExtraCommandType.OneToOne, bCommands, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function

    Public Overloads Function ExtraCommand(ByVal bAddress As Byte,
                    ByVal bExtraId As ExtraIdConstants, _
                    ByVal bExtraCommandType As ExtraCommandType, _
                    ByVal szCommand As String, _
                    ByVal iMultiReplayTimeout As Integer _
                    ) As Boolean
        ' The text payload is converted with Encoding.Default; Nothing text sends only the header
        ' bytes.
        Return ExtraCommand(bAddress, bExtraId, bExtraCommandType, TextToBytes(szCommand), iMultiReplayTimeout)
    End Function

    Public Overloads Function ExtraCommand(ByVal bExtraId As ExtraIdConstants, ByVal szCommand As String) As Boolean
        ' Text form of the short overload: current address, OneToOne type and default wait time.
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, ExtraCommandType.OneToOne, szCommand, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function

#End Region

    <DebuggerNonUserCode()> _
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}, Result: {ErrorCode}")> _
    Partial Public Class MultiResultItem
        Inherits Gen2.MemBankData(Of ResultMemBank)

#Region "Memer Variable"

        ''' <summary>
        ''' Set once in the constructor and used by ErrorCodeName and IsSuccess.
        ''' </summary>
        Public ReadOnly ErrorCode As UM800LErrorCode
#End Region


#Region "Definition"

#End Region


#Region "Internal Property"
#End Region

#Region "Property"
        Public ReadOnly Property ErrorCodeName() As String
            Get
                ' Converts the stored code to its display name through UM800LErrorCodeToName.
                Return UM800LErrorCodeToName(ErrorCode)
            End Get
        End Property

        Public ReadOnly Property IsSuccess() As Boolean
            Get
                ' True only when ErrorCode is SUCCESS; other codes, including UNKNOWN, count as
                ' failure.
                Return ErrorCode = UM800LErrorCode.SUCCESS
            End Get
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Every other constructor chains into this one: it passes the bank fields of oItemData to
        ''' the base MemBankData and keeps its error code.
        ''' </summary>
        Protected Sub New(ByVal oItemData As MultiResultItemData)
            MyBase.New(oItemData.MemBank, oItemData.IsValid _
                    , oItemData.StartWordAddress, oItemData.WordLength _
                    , oItemData.BankDatas, oItemData.IsLocked _
                    , oItemData.IsEndOfMemBank)
            ErrorCode = oItemData.ErrorCode
        End Sub

        Protected Sub New(ByVal bMemBank As ResultMemBank, _
                ByVal iStartWordAddress As Integer, _
                ByVal iWordLength As Integer, _
                ByVal bBankDatas As Byte(), _
                ByVal iErrorCode As UM800LErrorCode)
            ' Builds the data with IsValid True and IsLocked and IsEndOfMemBank both False.
            Me.New(New MultiResultItemData(bMemBank, True, iStartWordAddress, iWordLength, bBankDatas, False, False, iErrorCode))
        End Sub

        Public Sub New(ByVal bMemBank As ResultMemBank, _
                ByVal iStartWordAddress As Integer, _
                ByVal WordLength As Integer)
            ' Describes a bank range with no data, marked SUCCESS.
            Me.New(bMemBank, iStartWordAddress, WordLength, Nothing, UM800LErrorCode.SUCCESS)
        End Sub

        Public Sub New(ByVal bMemBank As ResultMemBank, _
                    ByVal StartWordAddress As Integer, _
                    ByVal bBankDatas As Byte())
            ' Passes a word length of 0 along with the data bytes, marked SUCCESS.
            Me.New(bMemBank, StartWordAddress, 0, bBankDatas, UM800LErrorCode.SUCCESS)
        End Sub

        Public Sub New(ByVal bMemBank As ResultMemBank, _
                        ByVal iStartWordAddress As Integer, _
                        ByVal iWordLength As Integer, _
                        ByVal iErrorCode As UM800LErrorCode)
            ' Describes a bank range with its error code and no data.
            Me.New(bMemBank, iStartWordAddress, iWordLength, _
                    Nothing, iErrorCode)
        End Sub

#End Region

#Region "Internal Method"

#End Region

#Region "Method"


#End Region
    End Class

End Class
