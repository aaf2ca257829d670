' Drives the device behind m_oGNetPlus: it writes and commits EEPROM or RAM settings, turns
' unsolicited tag, sensor and device frames into events, and sends radio test, active-mode and
' GPIO commands. Every EEPROM write path ends in command &H22 frames that begin with a two-byte
' big-endian address. Those frames carry either one byte or a page-sized chunk, and the chunk size
' is learned by halving after failures and cached in m_iMaxEEPRomReadWriteLen. A DeviceDataSource
' round trip runs GetEEPROM to fill RegisterBuffer and take a snapshot, then SetEEPROM to write
' the differing runs and commit once through UpdateEEPRomToRegister, which also moves the link to
' a new baud rate or address. GPIO pin counts are queried lazily and cached in m_iGPIOMaxPins,
' m_bGPIOMaxPinNo and m_bIsCheckGPIOMaxPins.
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region "EEPROM"
    ''' <summary>
    ''' Writes bDatas from iOffset to iAddress in frames of at most iMaxEEPRomWriteLen data bytes.
    ''' It stops at the first failed frame and returns that frame's result, or False when nothing is
    ''' written. Example: address &amp;H10, length 5, page 2 gives frames at &amp;H10 (2 bytes),
    ''' &amp;H12 (2 bytes) and &amp;H14 (1 byte).
    ''' </summary>
    Private Function SetEEPROM(ByVal iMaxEEPRomWriteLen As Integer, ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bRet As Boolean = False
        Dim bBuffer() As Byte
        Dim ii As Integer
        Dim iPageLen As Integer = 0
        ' The length is clipped so the copy never reads past the array. When bDatas is Nothing, ii
        ' keeps its default of 0, so no frame is sent and the result is False.
        If bDatas IsNot Nothing Then
            ii = iOffset + iLength
            If ii > bDatas.Length Then ii = bDatas.Length - iOffset Else ii = iLength
        End If
        iLength = ii
        bRet = False
        If iLength > 0 Then
            If iMaxEEPRomWriteLen > MAX_EEPROM_READ_WRITE_LEN Then iMaxEEPRomWriteLen = MAX_EEPROM_READ_WRITE_LEN
            ' Size 0 (no length support) writes one byte per frame, as SetEEPROM(iAddress, bData) does.
            If iMaxEEPRomWriteLen < 1 Then iMaxEEPRomWriteLen = 1
            iPageLen = iMaxEEPRomWriteLen
            ' Each frame holds two address bytes followed by up to iPageLen data bytes.
            ReDim bBuffer(0 To 2 + iPageLen - 1)
            Dim iStartAddress As Integer = iAddress
            Dim iEndAddress As Integer = iAddress + iLength - 1
            ' ii walks device addresses, so ii - iAddress + iOffset maps each frame back to its
            ' source index in bDatas.
            For ii = iStartAddress To iEndAddress Step iPageLen
                Dim jj As Integer = iEndAddress - ii + 1
                If jj > iPageLen Then jj = iPageLen
                ' Only the last chunk can be shorter than a page, so shrinking the buffer once
                ' here is enough for the final frame.
                If jj < iPageLen Then ReDim bBuffer(0 To 2 + jj - 1)
                bBuffer(0) = CByte((ii >> 8) And &HFF)
                bBuffer(1) = CByte(ii And &HFF)
                Array.Copy(bDatas, ii - iAddress + iOffset, bBuffer, 2, jj)
                bRet = m_oGNetPlus.Query(&H22, bBuffer)
                If Not bRet Then Exit For
            Next
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' True while a multi-byte page size is cached. Setting it clears the checked flag, so the next
    ''' failed multi-byte write runs the page-size search again.
    ''' </summary>
    Public Property IsEEPRomSupportLength() As Boolean
        Get
            Return m_iMaxEEPRomReadWriteLen > 0
        End Get
        Set(ByVal value As Boolean)
            If value Then
                m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
            Else
                m_iMaxEEPRomReadWriteLen = 0
            End If
            m_bIsSupportEEPRomReadLenChecked = False
        End Set
    End Property
    ''' <summary>
    ''' Tries the cached page size first. If that fails and no write has succeeded yet, it halves
    ''' the size and rewrites the whole range from the start until a write succeeds. Example: from
    ''' 32 it tries 16, 8, 4, 2, 1 and then 0, which sends one byte per frame; success at 0 caches
    ''' 0, so IsEEPRomSupportLength becomes False.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim ii As Integer = Me.m_iMaxEEPRomReadWriteLen
        Dim bRet As Boolean = SetEEPROM(ii, iAddress, iLength, bDatas, iOffset)
        If (Not bRet) AndAlso (Not m_bIsSupportEEPRomReadLenChecked) Then
            Do While (ii > 0)
                ' A timeout error ends the search without trying smaller frames.
                If m_oGNetPlus.LastErrorCode = CalraDor.GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT Then Exit Do
                ii >>= 1
                bRet = SetEEPROM(ii, iAddress, iLength, bDatas, iOffset)
                If bRet Then m_iMaxEEPRomReadWriteLen = ii : Exit Do
            Loop
        End If
        ' After any success the search is disabled for later calls, so a later failure just
        ' returns False.
        If bRet Then m_bIsSupportEEPRomReadLenChecked = True
        Return bRet
    End Function
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal bDatas() As Byte) As Boolean
        Dim bRet As Boolean = False
        Dim iLen As Integer = 0
        ' Negative addresses and a Nothing array return False without sending anything.
        If iAddress >= &H0S AndAlso bDatas IsNot Nothing Then
            iLen = bDatas.Length
            bRet = SetEEPROM(iAddress, iLen, bDatas, 0)
        End If
        Return bRet
    End Function
    Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Integer, ByVal bDatas() As Byte) As Boolean
        ' Bit 15 selects RAM instead of EEPROM, so the address is first cut to 15 bits. Example:
        ' &H12 with bIsSetToRAM gives &H8012.
        iAddress = iAddress And &H7FFF
        If bIsSetToRAM Then iAddress = &H8000 Or iAddress
        Return SetEEPROM(iAddress, bDatas)
    End Function
    Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Integer, ByVal bData As Byte) As Boolean
        iAddress = iAddress And &H7FFF
        If bIsSetToRAM Then iAddress = &H8000 Or iAddress
        Return SetEEPROM(iAddress, bData)
    End Function
    ''' <summary>
    ''' Stores the low iLength bytes (1 to 4) of iData. A non-positive length returns False.
    ''' Example: iData &amp;H1234, length 2, big-endian sends &amp;H12 then &amp;H34.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal iData As Integer, Optional ByVal bIsBigEndian As Boolean = False) As Boolean
        If iLength <= 0 Then Exit Function
        If iLength > 4 Then iLength = 4
        ' BitConverter returns machine byte order, so on little-endian hosts ReDim Preserve keeps
        ' the least significant bytes and the reverse makes them big-endian.
        Dim bDatas() As Byte = BitConverter.GetBytes(iData)
        If iLength <> 4 Then ReDim Preserve bDatas(0 To iLength - 1)
        If bIsBigEndian Then Array.Reverse(bDatas)
        Return SetEEPROM(iAddress, iLength, bDatas, 0)
    End Function
    ''' <summary>
    ''' Encodes szData with the system default code page and pads it with &amp;HFF up to iLength.
    ''' Bytes beyond iLength are not written, because the chunked writer clips to the requested
    ''' length.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal szData As String) As Boolean
        If szData Is Nothing OrElse szData.Length <= 0 Then Exit Function
        Dim bDatas() As Byte = System.Text.Encoding.Default.GetBytes(szData)
        Dim iLen As Integer = bDatas.Length
        If iLen < iLength Then
            ReDim Preserve bDatas(0 To iLength - 1)
            For ii As Integer = iLen To iLength - 1
                bDatas(ii) = &HFF
            Next
        End If
        Return SetEEPROM(iAddress, iLength, bDatas, 0)
    End Function
    ''' <summary>
    ''' Sends one three-byte frame: the big-endian address and the data byte. Because it does no
    ''' chunking, it is unaffected by the cached page size.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal bData As Byte) As Boolean
        Dim bFrame(0 To 2) As Byte
        bFrame(0) = CByte((iAddress >> 8) And &HFF)
        bFrame(1) = CByte(iAddress And &HFF)
        bFrame(2) = bData
        Return m_oGNetPlus.Query(&H22, bFrame)
    End Function
    ''' <summary>
    ''' Commits written EEPROM data to the live registers by sending a &amp;H22 write to address
    ''' &amp;HFFFF with the option byte as its data.
    ''' </summary>
    Public Function UpdateEEPRomToRegister(ByVal bUpdateOptions As UpdateEEPRomOptions) As Boolean
        Dim bFrame(0 To 2) As Byte
        bFrame(0) = &HFF
        bFrame(1) = &HFF
        bFrame(2) = bUpdateOptions
        Return m_oGNetPlus.Query(&H22, bFrame)
    End Function
    Public Function UpdateEEPRomToRegister() As Boolean
        Return UpdateEEPRomToRegister(0)
    End Function
    ''' <summary>
    ''' Commits with retry 1 and timeout 150, then applies iNewBaudrate (&gt;= 150) and iNewAddress
    ''' (0 to 255) to the link. A value of -1 leaves that setting unchanged.
    ''' </summary>
    Private Function UpdateEEPRomToRegister(ByVal bUpdateOptions As UpdateEEPRomOptions, ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
        Dim bRet As Boolean
        Dim iTimeout As Integer
        Dim iRetry As Integer
        Dim iBaudrate As Integer
        Dim iAddress As Integer
        With m_oGNetPlus
            iTimeout = .GNetTimeout
            iRetry = .GNetRetry
            iBaudrate = ToBaudrate(.Settings)
            iAddress = .CurrentAddress
            .GNetRetry = 1
            .GNetTimeout = 150

            Try
                bRet = UpdateEEPRomToRegister(bUpdateOptions)
                ' A failed first commit is retried once, with the new link settings and a 1000
                ' timeout, in case the device already answers on its new baud rate or address.
                If Not bRet Then
                    If (iNewBaudrate >= 150) OrElse (iNewAddress >= &H0S AndAlso iNewAddress <= &HFFS) Then
                        .GNetTimeout = 1000
                        If iNewBaudrate >= 150 Then .Settings = iNewBaudrate
                        If iNewAddress >= &H0S AndAlso iNewAddress <= &HFFS Then .CurrentAddress = CByte(iNewAddress And &HFFS)
                        bRet = UpdateEEPRomToRegister(bUpdateOptions)
                    End If
                Else
                    If iNewBaudrate >= 150 Then .Settings = iNewBaudrate
                    If iNewAddress >= &H0S AndAlso iNewAddress <= &HFFS Then .CurrentAddress = CByte(iNewAddress And &HFFS)
                End If
            Catch ex As Exception
                DisplayException("clsHUF860.UpdateEEPRomToRegister - ", ex)
            End Try
            ' If both attempts failed or an exception occurred, the link goes back to its previous
            ' baud rate and address. Timeout and retry are restored in every case.
            If Not bRet Then
                If iNewBaudrate >= &H96S Then .Settings = iBaudrate
                If iNewAddress >= &H0S AndAlso iNewAddress <= &HFFS Then .CurrentAddress = CByte(iAddress)
            End If
            .GNetTimeout = iTimeout
            .GNetRetry = iRetry
        End With
        Return bRet
    End Function
    Private Function UpdateEEPRomToRegister(ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
        Return UpdateEEPRomToRegister(0, iNewAddress, iNewBaudrate)
    End Function

    ''' <summary>
    ''' Reads the whole register buffer from address 0 into an &amp;HFF-filled array, so bytes that
    ''' were never read stay &amp;HFF. The buffer is stored and snapshotted even when the read
    ''' fails, and SetEEPROM later compares against this snapshot.
    ''' </summary>
    Public Function GetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
        If oDataSource Is Nothing Then Exit Function
        With oDataSource
            Dim iReadLen As Integer = .RegisterBufferSize
            Dim bDatas(0 To iReadLen - 1) As Byte
            For ii As Integer = 0 To iReadLen - 1
                bDatas(ii) = &HFF
            Next
            Dim bRet As Boolean = GetEEPROM(0, iReadLen, bDatas, 0)
            .RegisterBuffer = bDatas
            .TakeSnapshot()
            Return bRet
        End With
    End Function
    ''' <summary>
    ''' set setting of device
    ''' </summary>
    ''' <param name="oDataSource">data source container</param>
    ''' <param name="bIsChangedOnly">True for setting changed only; False for setting all settings</param>
    ''' <returns>True = success, False = Failed</returns>
    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean, ByVal bUpdateOptions As UpdateEEPRomOptions) As Boolean
        Dim bRet As Boolean = False
        Dim bNeedUpdate As Boolean
        Dim iNewAddress As Integer = -1
        Dim iBaudrate As Integer = -1
        If oDataSource Is Nothing Then Exit Function
        With oDataSource
            Dim bCurrentDatas() As Byte = .RegisterBuffer
            If bCurrentDatas Is Nothing Then Exit Function
            Dim iLen As Integer = bCurrentDatas.Length
            Dim bOldDatas() As Byte = Nothing
            If iLen > 0 Then
                ' For a full write the comparison buffer is the bitwise complement, so every byte
                ' differs and the whole buffer goes out as one run. For changed-only it is the
                ' snapshot, which must have the same length or the call returns False.
                If bIsChangedOnly Then
                    bOldDatas = .SnapshotBuffer
                Else
                    ReDim bOldDatas(0 To iLen - 1)
                    For ii As Integer = 0 To iLen - 1
                        bOldDatas(ii) = CByte(Not bCurrentDatas(ii))
                    Next
                End If
            End If
            If bOldDatas Is Nothing OrElse bOldDatas.Length <> iLen Then Exit Function
            bRet = True
            Dim bOut As Boolean
            Dim iOffset As Integer = 0
            Dim iSetLen As Integer = 0
            ' The loop runs to iLen inclusive, so the extra pass with bOut True flushes a run that
            ' reaches the end of the buffer.
            For ii As Integer = 0 To iLen
                bOut = True
                If ii < iLen Then
                    If bCurrentDatas(ii) <> bOldDatas(ii) Then
                        If iSetLen = 0 Then iOffset = ii
                        iSetLen += 1
                        bOut = False
                    ElseIf iSetLen > 0 Then
                        If ii + 1 < iLen - 1 Then
                            If bCurrentDatas(ii + 1) <> bOldDatas(ii + 1) Then
                                iSetLen += 1
                                bOut = False
                            End If
                        End If

                    End If

                End If
                If bOut Then
                    If iSetLen > 0 Then
                        bRet = SetEEPROM(iOffset, iSetLen, bCurrentDatas, iOffset)
                        ' The first failed write stops the loop. Any successful write means a
                        ' commit is needed.
                        If bRet = False Then Exit For Else bNeedUpdate = True
                        ' When a written run covers the baud-rate setting, the new rate is decoded
                        ' from byte 16. It is kept only if it differs from the link's current
                        ' rate, so the commit switches the link only when needed.
                        If UHF860DeviceSettings.UHF860SettingsConstants.BAUDRATE >= iOffset AndAlso _
                            UHF860DeviceSettings.UHF860SettingsConstants.BAUDRATE <= iOffset + iSetLen - 1 Then
                            iBaudrate = ToUM800LBaudrate(bCurrentDatas(16))
                            If ToBaudrate(Me.m_oGNetPlus.Settings) = iBaudrate Then iBaudrate = -1
                        End If
                        ' The same check applies to the device address in byte 17. An address
                        ' equal to the current one is dropped to -1.
                        If UHF860DeviceSettings.UHF860SettingsConstants.DEVICE_ADDRESS >= iOffset AndAlso _
                            UHF860DeviceSettings.UHF860SettingsConstants.DEVICE_ADDRESS <= iOffset + iSetLen - 1 Then
                            iNewAddress = bCurrentDatas(17)
                            If Me.m_oGNetPlus.CurrentAddress = iNewAddress Then iNewAddress = -1
                        End If
                    End If
                    iOffset = 0
                    iSetLen = 0
                End If
            Next
        End With
        If bRet Then
            If bNeedUpdate Then

                ' The link-switching commit is used only when the baud rate or address actually
                ' changes. Otherwise a plain commit is sent.
                If (iBaudrate <> -1) OrElse (iNewAddress <> -1) Then
                    bRet = UpdateEEPRomToRegister(bUpdateOptions, iNewAddress, iBaudrate)
                Else
                    bRet = UpdateEEPRomToRegister(bUpdateOptions)
                End If

            End If
        End If
        Return bRet
    End Function
    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean) As Boolean
        'set setting of device

        Return SetEEPROM(oDataSource, bIsChangedOnly, 0)

    End Function
    ''' <summary>
    ''' Writes every byte of the register buffer, not just the changed ones, and then commits with
    ''' option 0.
    ''' </summary>
    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
        'set setting of device
        Return SetEEPROM(oDataSource, False, 0)
    End Function
#End Region

#Region "Events implement"
    ''' <summary>
    ''' Parses a comma-separated text tag event and raises OnNewTag. Any field that fails to parse
    ''' stops parsing and no event is raised.
    ''' </summary>
    Private Sub OnReceiveGNetEvent(ByVal szEvent As String)
        If szEvent Is Nothing Then Exit Sub
        Dim iLen As Integer = szEvent.Length
        Dim bCopyData As Boolean = False
        Dim bCopyExData As Boolean = False
        Dim iLastMsg As Integer = 0
        Dim iLastPCEPCLen As Integer = 0
        Dim iLastPC As Integer = Integer.MinValue
        Dim iLastRSSI As Integer = -1
        Dim iLastWordPointer As Integer = -1
        Dim bLastWordData() As Byte = Nothing
        Dim bLastPCEPC() As Byte = Nothing
        bCopyData = False
        bCopyExData = False

        Dim bRet As Boolean = True
        If iLastMsg Then
            Dim iCRC As Integer
            bRet = False
            If szEvent.Length >= 3 Then
                'EVENT,DEVICE_ID,PC/EPC,RSSI,WORD_POINTER,DATA_LEN,DATA<,SPECIAL_FLAG><,CRC>
                iLen -= 2

                Dim szCRC As String = Mid(szEvent, iLen)
                szEvent = Mid(szEvent, 1, iLen)
                If Integer.TryParse(szCRC, System.Globalization.NumberStyles.HexNumber, Nothing, iCRC) Then
                    Dim iCalCRC As Integer
                    ' The checksum is the sum of the text's bytes masked to 8 bits after each
                    ' addition.
                    Dim bsBytes() As Byte = System.Text.Encoding.Default.GetBytes(szEvent)
                    iLen = bsBytes.Length
                    iCalCRC = 0
                    Try
                        For ii As Integer = 0 To iLen - 1
                            iCalCRC += bsBytes(ii)
                            iCalCRC = iCalCRC And &HFF
                        Next
                    Catch ex As Exception
                        iCalCRC = -1
                    End Try
                    bRet = Not (iCalCRC = iCRC)
                End If
            End If
        End If

        If bRet Then
            Dim iPart As Integer = 0
            Dim iTemp As Integer
            Dim iPos As Integer = 1

            Dim szTemp As String
            iLen = szEvent.Length
            ' Fields are split on commas. A missing final comma makes the last field run to the
            ' end of the text, and fields after the third are ignored.
            Do While (iPos <= iLen)
                iTemp = InStr(iPos, szEvent, ",")
                If iTemp = 0 Then iTemp = iLen + 1
                szTemp = Mid(szEvent, iPos, iTemp - iPos)
                Select Case iPart
                    Case 0
                        ' The first field is hex PC/EPC. If HexToBytes returns Nothing the event
                        ' is discarded.
                        bLastPCEPC = HexToBytes(szTemp)
                        If bLastPCEPC Is Nothing Then
                            bRet = False
                        End If
                    Case 1
                        ' While bCopyData and bCopyExData are False, as set above, both the second
                        ' and third fields are parsed as RSSI, so the third field's value is the
                        ' one kept.
                        If bCopyData AndAlso szTemp.Length > 1 Then
                            bLastWordData = HexToBytes(szTemp)
                            If bLastWordData Is Nothing Then bRet = False
                        Else
                            bRet = Integer.TryParse(szTemp, iLastRSSI)
                        End If

                    Case 2
                        If bCopyExData Then
                            bRet = Integer.TryParse(szTemp, iLastWordPointer)
                        Else
                            bRet = Integer.TryParse(szTemp, iLastRSSI)
                        End If

                End Select
                iPart += 1
                iPos = iTemp + 1
                If Not bRet Then Exit Do
            Loop

            'OnNewTag
            If bRet Then

                ' Fields not carried by the text go to NewTagInfo as -1, Integer.MinValue or 0.
                Dim oTagInfo As TagInfo = NewTagInfo(iLastWordPointer, -1, iLastPC, iLastPCEPCLen, False, bLastPCEPC, bLastWordData, iLastRSSI)
                Try
                    ' Exceptions from subscribers are swallowed so they do not propagate back into
                    ' the m_oGNetPlus event dispatch.
                    RaiseEvent OnNewTag(Me, oTagInfo)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnGNetEvent(ByVal sender As Object, ByVal szEvent As String) Handles m_oGNetPlus.OnGNetEvent
        ' Only text that does not contain "EVENT" is passed on for parsing.
        If InStr(szEvent, "EVENT") = 0 Then OnReceiveGNetEvent(szEvent)
    End Sub
    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function BytesToTagInfo(ByVal iAddress As Integer, ByVal bBuffer As Byte(), ByVal iOffset As Integer) As TagInfo
        Dim oResult As TagInfo = Nothing
        Try
            If bBuffer IsNot Nothing AndAlso bBuffer.Length - iOffset > 6 Then
                Dim iLen As Integer = bBuffer((iOffset + 6) - 1)
                If iLen > 0 Then
                    Dim bRecord() As Byte = Nothing
                    Dim bExtractData1() As Byte = Nothing
                    Dim iSpecialFlag As Integer = -1
                    Dim oData As TagData = Nothing

                    Dim iRF_Link As Integer
                    Dim iPrimaryMode As Integer
                    Dim iStartTime As Integer
                    Dim iDataLen As Integer
                    Dim bCrcError As Boolean
                    iRF_Link = bBuffer(iOffset)
                    iPrimaryMode = SByteToInteger(bBuffer(iOffset + 1))
                    iStartTime = (bBuffer(iOffset + 4) Or (CInt(bBuffer(iOffset + 3)) << 8) Or (CInt(bBuffer(iOffset + 2)) << 16))
                    bCrcError = False
                    iOffset += 6
                    If iLen > 0 Then
                        Dim iData1Len As Integer
                        Dim iData2Len As Integer = 0
                        ' The expected PC/EPC length comes from the first PC byte. The bytes left
                        ' after the record may hold a length byte, a type byte, data, and a
                        ' trailing special flag.
                        iData1Len = Gen2.GetPCEPCByteLength(bBuffer(iOffset))
                        iDataLen = bBuffer.Length - (iOffset + iLen)
                        If iDataLen <= 1 Then
                            iDataLen = 0
                        ElseIf iDataLen >= 3 Then
                            ' If the byte after the record is smaller than the remaining count, it
                            ' is the data length. Otherwise everything left becomes the record,
                            ' trimmed to an even length, and the expected PC/EPC length is taken
                            ' as two bytes less.
                            Dim iMaxDataLen As Integer = bBuffer(iOffset + iLen)
                            If iMaxDataLen < iDataLen Then
                                iDataLen = iMaxDataLen
                            Else
                                iDataLen = 0
                                iLen = bBuffer.Length - iOffset
                                If (iLen And 1) = 1 Then iLen -= 1
                                iData1Len = iLen - 2
                            End If
                        End If

                        ' Record bytes beyond the expected PC/EPC length go to bExtractData1 and
                        ' set bCrcError. Example: an expected length of 12 with a record length of
                        ' 14 gives 2 extra bytes.
                        If iLen > iData1Len Then
                            bCrcError = True
                            iData2Len = iLen - iData1Len
                        ElseIf iLen < iData1Len Then
                            iData1Len = iLen
                        End If

                        ReDim bRecord(0 To iData1Len - 1)
                        Array.Copy(bBuffer, iOffset, bRecord, 0, iData1Len)
                        iOffset += iData1Len
                        If iData2Len > 0 Then
                            ReDim bExtractData1(0 To iData2Len - 1)
                            Array.Copy(bBuffer, iOffset, bExtractData1, 0, iData2Len)
                            iOffset += iData2Len
                        End If
                        ' Skips the length byte, reads the type byte, then copies the remaining
                        ' iDataLen - 1 bytes as TagData.
                        If iDataLen > 1 Then
                            iOffset += 1
                            Dim iDataType As TagData.DataTypeConstants = bBuffer(iOffset)
                            iOffset += 1
                            iDataLen -= 1
                            Dim bData(0 To iDataLen - 1) As Byte
                            Array.Copy(bBuffer, iOffset, bData, 0, iDataLen)
                            oData = New TagData(iDataType, bData)
                        ElseIf iDataLen > 0 Then
                            iDataLen += 1
                        End If
                        iOffset += iDataLen
                    End If
                    ' One byte left after the data is taken as the special flag. Otherwise the
                    ' flag stays -1.
                    If iOffset < bBuffer.Length Then
                        iSpecialFlag = bBuffer(iOffset)
                    End If
                    oResult = NewTagInfo(iAddress, iRF_Link, iPrimaryMode, iStartTime, bCrcError, bRecord, bExtractData1, oData, iSpecialFlag)
                End If
            End If
        Catch ex As Exception
            oResult = Nothing
        End Try

        Return oResult

    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnGNetPlus(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnGNetPlus
        'ActiveMode event
        If bBuffer Is Nothing Then Exit Sub

        Dim iLen As Integer = bBuffer.Length
        If iLen <= 0 Then Exit Sub
        Select Case bBuffer(0)
            Case Asc("I"), Asc("R")
                Dim oTagInfo As TagInfo = BytesToTagInfo(iAddress, bBuffer, 1)
                If oTagInfo Is Nothing Then Exit Sub
                Try
                    If bBuffer(0) = Asc("I") Then RaiseEvent OnNewTag(Me, oTagInfo) Else RaiseEvent OnRemoveTag(Me, oTagInfo)
                Catch ex As Exception

                End Try
                oTagInfo = Nothing

            Case Asc("C")
                ' A count frame must be exactly 6 bytes: the type, then two 16-bit big-endian
                ' values.
                If iLen <> 6 Then Exit Sub
                Dim iType As Integer = bBuffer(1)
                Dim iValue As Integer = (CInt(bBuffer(2)) << 8) Or bBuffer(3)
                Dim iValue2 As Integer = (CInt(bBuffer(4)) << 8) Or bBuffer(5)
                Dim oInventoryInfo As InventoryInfoBase
                oInventoryInfo = New InventoryTagCountInfo(iType, iValue, iValue2)
                Try
                    RaiseEvent OnInventoryInfo(Me, oInventoryInfo)
                Catch ex As Exception

                End Try

            Case Asc("S")
                ' A 3-byte sensor frame reports a status change. A 4-byte frame reports an ID and
                ' a 16-bit big-endian value. Other lengths are ignored.
                If iLen = 3 Then
                    Try
                        RaiseEvent OnSensorEvent(Me, New SersorStatusChangedArgs(iAddress, bBuffer(1), bBuffer(2)))
                    Catch ex As Exception

                    End Try
                ElseIf iLen = 4 Then
                    Dim iID As Integer = bBuffer(1)
                    Dim iValue As Integer = (CInt(bBuffer(2)) << 8) Or bBuffer(3)

                    Try
                        RaiseEvent OnSensorEvent(Me, New SersorValueChangedArgs(iAddress, iID, iValue))
                    Catch ex As Exception

                    End Try
                End If
            Case Asc("D")
                If iLen >= 2 Then
                    Dim iDeviceSourceID As DeviceEventArgsBase.DeviceSourceIDConstants = bBuffer(1)
                    Select Case iDeviceSourceID
                        Case DeviceEventArgsBase.DeviceSourceIDConstants.GPIO
                            ' A GPIO frame must be 8 bytes with bytes 2 and 3 equal to 6 and 0.
                            ' Its pin IDs and values are little-endian words in bytes 4-5 and 6-7.
                            If iLen = 8 AndAlso bBuffer(2) = 6 AndAlso bBuffer(3) = 0 Then
                                Dim iIDs As Integer = (CInt(bBuffer(5)) << 8) Or bBuffer(4)
                                Dim iValues As Integer = (CInt(bBuffer(7)) << 8) Or bBuffer(6)
                                Try
                                    RaiseEvent OnDeviceEvent(Me, New GPIOStatusChangedArgs(iAddress, iDeviceSourceID, iIDs, iValues))
                                Catch ex As Exception
                                End Try
                            End If

                        Case DeviceEventArgsBase.DeviceSourceIDConstants.Status
                            ' A status frame must be exactly 4 bytes: source, status ID and value
                            ' after the type byte.
                            If iLen = 4 Then
                                Try
                                    Dim iStatusID As DeviceStatusChangedArgs.StatusIDConstants = bBuffer(2)
                                    Dim iStatusValue As Integer = bBuffer(3)

                                    RaiseEvent OnDeviceEvent(Me, New DeviceStatusChangedArgs(iAddress, iDeviceSourceID, iStatusID, iStatusValue))
                                Catch ex As Exception
                                End Try
                            End If
                    End Select
                End If
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' Get the GNET Retry Counter
    ''' </summary>
    Public Property GNetRetry() As Integer
        Get
            ' Passes through to the link's retry count. UpdateEEPRomToRegister overrides this
            ' value temporarily and then restores it.
            Return Me.m_oGNetPlus.GNetRetry
        End Get
        Set(ByVal value As Integer)
            Me.m_oGNetPlus.GNetRetry = value
        End Set
    End Property

#Region "Tag privacy"
    Public Function GetScanTagMode(ByRef bScanTagMode As Byte) As Boolean
        ' Reads the scan-tag mode from EEPROM address 25 into bScanTagMode.
        Return GetEEPROM(25, bScanTagMode)
    End Function

#End Region

#Region "Active mode"
    ''' <summary>
    ''' Sends command &amp;H16 with the mode's low byte to the given address. It returns the reply
    ''' value, or -1 if the query fails.
    ''' </summary>
    Public Function MultiPolling(ByVal bAddress As Byte, ByVal iMode As ActiveMode) As Integer
        Dim iReturn As Integer = -1
        With Me.m_oGNetPlus
            If .QueryEx(bAddress, &H16, CByte(iMode And &HFFS)) Then
                .GetReplyValue(iReturn)
            End If
        End With
        Return iReturn
    End Function
#End Region

#Region "Radio test"

    ''' <summary>
    ''' Test frames start with function byte 1 and then the test mode. This one stops any running
    ''' radio test.
    ''' </summary>
    Public Function RadioTestStop() As Boolean
        Dim bBuffer(0 To 1) As Byte
        bBuffer(0) = 1
        bBuffer(1) = RADIO_TEST_MODE_STOP
        Return m_oGNetPlus.Query(UE600_CMD_TEST, bBuffer)
    End Function

    Public Function RadioTestContinuousWave(ByVal dblFrequencyMHz As Double) As Boolean
        ' MHz is converted to kHz by multiplying by 1000 and converting to Integer. Example:
        ' 915.25 becomes 915250.
        Dim iFrequencyKHz As Integer = dblFrequencyMHz * 1000
        Return RadioTestContinuousWave(iFrequencyKHz)
    End Function
    'KHz, or by Index
    Public Function RadioTestContinuousWave(ByVal iFrequencyKHzOrIndex As Integer) As Boolean
        Dim bRet As Boolean = False
        ' Values 0 to 255 are sent as a single channel index byte. Values in the UHF kHz range are
        ' sent as three big-endian bytes. Anything else returns False without a query.
        Select Case iFrequencyKHzOrIndex
            Case 0 To 255
                Dim bBuffer(0 To 3 - 1) As Byte
                bBuffer(0) = 1 'RF CONTROL FUNCTION
                bBuffer(1) = RADIO_TEST_MODE_CONTINUOUS_WAVE  'TEST CW
                bBuffer(2) = CByte(iFrequencyKHzOrIndex And &HFF)
                bRet = m_oGNetPlus.Query(UE600_CMD_TEST, bBuffer)
            Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ

                Dim bBuffer(0 To 5 - 1) As Byte
                Dim iFreqency As Integer = iFrequencyKHzOrIndex
                bBuffer(0) = 1
                bBuffer(1) = RADIO_TEST_MODE_CONTINUOUS_WAVE
                bBuffer(2) = CByte((iFreqency And &HFF0000) >> 16)
                bBuffer(3) = CByte((iFreqency And &HFF00) >> 8)
                bBuffer(4) = CByte((iFreqency And &HFF))
                bRet = m_oGNetPlus.Query(UE600_CMD_TEST, bBuffer)
        End Select

        Return bRet
    End Function

    ''' <summary>
    ''' Unlike the continuous-wave overload, this one puts the kHz value into bytes 2 to 4 low byte
    ''' first, with no range check.
    ''' </summary>
    Public Function RadioTestModulation(ByVal dblFrequencyMHz As Double) As Boolean
        Dim bBuffer(0 To 5 - 1) As Byte
        Dim iFreqency As Integer = dblFrequencyMHz * 1000
        bBuffer(0) = 1
        bBuffer(1) = RADIO_TEST_MODE_MODULATION
        bBuffer(2) = iFreqency And &HFF
        bBuffer(3) = (iFreqency And &HFF00) >> 8
        bBuffer(4) = (iFreqency And &HFF0000) >> 16

        '0=non modulation
        '1=Asc("V")
        '2-11=user defined
        Return m_oGNetPlus.Query(UE600_CMD_TEST, bBuffer)
    End Function

    Public Function RadioTestModulation(ByVal iFrequencyIndex As Integer) As Boolean
        Dim bRet As Boolean
        Dim bBuffer(0 To 3 - 1) As Byte
        bRet = False
        Select Case iFrequencyIndex
            Case 0 To 255
                bBuffer(0) = 1
                bBuffer(1) = RADIO_TEST_MODE_MODULATION
                bBuffer(2) = CByte(iFrequencyIndex And &HFF)
                bRet = m_oGNetPlus.Query(UE600_CMD_TEST, bBuffer)

            Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ
                ' Dividing by 1000 gives a Double, so this calls the MHz overload. Example: 902750
                ' becomes 902.75 MHz, which is sent as 902750 kHz.
                bRet = RadioTestModulation(iFrequencyIndex / 1000)
        End Select

        '0=non modulation
        '1=Asc("V")
        '2-11=user defined
        Return bRet
    End Function
    Public Function RadioTestHopping() As Boolean
        Dim bBuffer(0 To 2 - 1) As Byte
        bBuffer(0) = 1
        bBuffer(1) = RADIO_TEST_MODE_HOPPING
        Return m_oGNetPlus.Query(UE600_CMD_TEST, bBuffer)
    End Function
#End Region
#Region "GPIO"
    ''' <summary>
    ''' The first read triggers a GPIO query. The result is 0 until a query has succeeded, and each
    ''' read retries the query until then.
    ''' </summary>
    Public ReadOnly Property GPIOMaxPinNo() As GPIOPinNoConstants
        Get
            Dim bRet As GPIOPinNoConstants = 0
            If Me.m_bIsCheckGPIOMaxPins = False Then
                GPIOConfig(GPIOConfigModeConstants.GetMaxPinNo)
            End If
            If m_bIsCheckGPIOMaxPins Then bRet = m_bGPIOMaxPinNo
            Return bRet
        End Get
    End Property

    Public ReadOnly Property GPIOMaxPins() As Integer
        Get
            Dim iRet As Integer = 0
            If Me.m_bIsCheckGPIOMaxPins = False Then
                GPIOConfig(GPIOConfigModeConstants.GetMaxPinNo)
            End If
            If m_bIsCheckGPIOMaxPins Then
                iRet = m_iGPIOMaxPins
            End If
            Return iRet
        End Get
    End Property
    ''' <summary>
    ''' Reset and Config send a two-byte password prefix and the mode, followed by one pin-number
    ''' and config pair per item. The item count must be between 1 and GPIOMaxPins, which can itself
    ''' trigger a pin query. Otherwise nothing is sent and the result is Nothing.
    ''' </summary>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, ByVal ParamArray oConfigs() As GPIOConfigItem) As GPIOConfigItem()

        Const ENABLE_PWD1 As Byte = 0
        Const ENABLE_PWD2 As Byte = 0
        Dim bRet As Boolean = True
        Dim bCmdFrame(), bBuffer2() As Byte
        Dim oResult As GPIOConfigItem() = Nothing
        Dim ii As Integer
        Select Case bConfigMode
            Case GPIOConfigModeConstants.Reset, GPIOConfigModeConstants.Config
                'To Set GPIO
                bRet = False
                If oConfigs IsNot Nothing AndAlso oConfigs.Length > 0 AndAlso oConfigs.Length <= GPIOMaxPins Then
                    ReDim bCmdFrame(0 To (2 + oConfigs.Length * 2))
                    bCmdFrame(0) = ENABLE_PWD1
                    bCmdFrame(1) = ENABLE_PWD2
                    bCmdFrame(2) = CByte(bConfigMode)
                    Dim iOffset As Integer
                    For ii = 0 To oConfigs.Length - 1
                        iOffset = 3 + (ii << 1)
                        With oConfigs(ii)
                            bCmdFrame(iOffset) = CByte(.PinNo)
                            bCmdFrame(iOffset + 1) = .Config
                        End With
                    Next
                    bRet = m_oGNetPlus.Query(UM800LCommandConstants.GPIO, bCmdFrame)
                End If
                ' The mode value is raised by 2. A read-back follows only when the new value
                ' equals one of the two get modes handled below.
                bConfigMode += CByte(2)
        End Select
        If bRet Then
            bRet = False
            Select Case bConfigMode
                Case GPIOConfigModeConstants.GetMaxPinNo, GPIOConfigModeConstants.GetAllPinConfig
                    'To Get GPIO pin
                    ReDim bCmdFrame(0 To 2)
                    bCmdFrame(0) = ENABLE_PWD1
                    bCmdFrame(1) = ENABLE_PWD2
                    bCmdFrame(2) = CByte(bConfigMode)
                    bBuffer2 = Nothing
                    ' The cached counts are cleared before querying, so a failed query leaves
                    ' zeros.
                    m_iGPIOMaxPins = 0
                    m_bGPIOMaxPinNo = 0
                    If m_oGNetPlus.Query(UM800LCommandConstants.GPIO, bCmdFrame) Then
                        If m_oGNetPlus.GetReplyValue(bBuffer2) Then
                            ' Replies shorter than GPIO_DEFAULT_MAX_PINS are rejected. Each reply
                            ' byte becomes the config of the pin with the same index.
                            If bBuffer2 IsNot Nothing AndAlso bBuffer2.Length >= GPIO_DEFAULT_MAX_PINS Then
                                ReDim oResult(0 To bBuffer2.Length - 1)
                                For ii = 0 To bBuffer2.Length - 1
                                    oResult(ii) = New GPIOConfigItem(CType(ii, GPIOPinNoConstants), bBuffer2(ii))
                                Next
                                Me.m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
                                Me.m_bGPIOMaxPinNo = GPIO_DEFAULT_MAX_PINS - 1
                                Select Case bBuffer2.Length
                                    ' Only a reply length of up to 256 pins marks the cache as
                                    ' checked. The highest pin number is stored only when it is a
                                    ' defined GPIOPinNoConstants value; otherwise it keeps the
                                    ' default of GPIO_DEFAULT_MAX_PINS - 1.
                                    Case GPIO_DEFAULT_MAX_PINS To 256
                                        Me.m_iGPIOMaxPins = bBuffer2.Length
                                        m_bIsCheckGPIOMaxPins = True
                                        Dim bMaxPinNo As Byte = m_iGPIOMaxPins - 1
                                        If [Enum].IsDefined(GetType(GPIOPinNoConstants), bMaxPinNo) Then
                                            m_bGPIOMaxPinNo = bMaxPinNo
                                        End If
                                End Select
                                bRet = True
                            End If
                        End If
                    End If
            End Select
        End If
        Return oResult
    End Function
#End Region
End Class
