' Configures and queries a UHF reader radio over the GNetPlus link held in m_oGNetPlus: the
' frequency hopping list and its timing, the RF sensitivity, baud rate, firmware and hardware
' versions, radio registers, reflected-power readings, and raw EEPROM reads. The SetFrequency
' overloads all feed the list-based overload, which either streams frequencies one at a time into
' the live register list or writes the whole list to EEPROM. EEPROM reads go through a private
' chunked reader whose chunk size is probed once and kept in m_iMaxEEPRomReadWriteLen. Device
' info, the reflect-power G value and the sensitivity list are cached in fields, and each cache
' has its own rule for when it is refreshed.
Imports CalraDor.GNetPlus


Partial Friend Class UM800L
    Inherits System.ComponentModel.Component


    ''' <summary>
    ''' Core frequency writer that every other SetFrequency overload ends in. It returns False
    ''' without any I/O when the list is Nothing, empty, or longer than the profile's maximum count.
    ''' With InRegister the frequencies are sent one per command in random order. Otherwise the
    ''' whole list is written to EEPROM address 38 in one block.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Boolean
        Dim bRet As Boolean = False

        Dim bParams() As Byte
        Dim oUHFFrequency As UHFFrequency
        Dim bNumberOfActiveChannels As Byte
        Dim iMaxFrequencyCount As Integer = UHFFrequencyList.GetProfileMaxFrequencyCount(bProfileID)

        ' The upper bound comes from the profile, so the same list can be accepted for one profile
        ' and rejected for another.
        If oUHFFrequencyList IsNot Nothing AndAlso oUHFFrequencyList.Count > 0 AndAlso oUHFFrequencyList.Count <= iMaxFrequencyCount Then

            If iStoreInMemory = StoreInMemoryConstants.InRegister Then
                Dim oFrequencyOperatingList As New List(Of UHFFrequency)
                Dim bIsAddNewList As Boolean = True

                ' A working copy is drained so that the caller's list is left unchanged.
                oFrequencyOperatingList.AddRange(oUHFFrequencyList)
                Do Until oFrequencyOperatingList.Count = 0
                    ' Picks a random remaining entry: Int(Count * Rnd) lies in 0..Count-1, so with
                    ' 5 entries and Rnd = 0.63 the index is Int(3.15) = 3.
                    oUHFFrequency = oFrequencyOperatingList.Item(CInt(Int(oFrequencyOperatingList.Count * Rnd(DateAndTime.Timer))))
                    oFrequencyOperatingList.Remove(oUHFFrequency)
                    If m_bIsNewSetFrequencySupported Then
                        If bIsAddNewList Then
                            ' The first frequency is encoded with the profile ID. Under the newer
                            ' protocol, later ones use the ToBytes(True) form instead.
                            bParams = oUHFFrequency.ToBytes(bProfileID)
                        Else
                            bParams = oUHFFrequency.ToBytes(True)
                        End If
                    Else
                        bParams = oUHFFrequency.ToBytes(bProfileID)
                    End If

                    If bIsAddNewList Then
                        bIsAddNewList = False
                        ' The first frequency always creates the list, and later ones are appended
                        ' to it.
                        bRet = doFrequencyOperation(FrequencyOperationContstants.CreateFrequencyList, bParams)
                        If m_bIsNewSetFrequencySupported = False Then
                            ' Under the older protocol, creating the list does not count as adding
                            ' its first entry when that entry is also the last. For a
                            ' one-frequency list the same bytes are therefore sent again with
                            ' AddToFrequencyList.
                            If bRet AndAlso oFrequencyOperatingList.Count = 0 Then
                                bRet = doFrequencyOperation(FrequencyOperationContstants.AddToFrequencyList, bParams)
                            End If
                        End If
                    Else
                        bRet = doFrequencyOperation(FrequencyOperationContstants.AddToFrequencyList, bParams)
                    End If

                    ' The first failed command stops the loop, and its False becomes the result,
                    ' so the device may end up holding only part of the list.
                    If Not bRet Then
                        Exit Do
                    End If

                    bParams = Nothing
                Loop
            Else
                ' Only the EEPROM path records the channel count. It is used below by
                ' SetFrequencyProfile.
                bNumberOfActiveChannels = oUHFFrequencyList.Count
                bParams = UHFFrequencyList.UHFFrequenciesToBytes(False, oUHFFrequencyList)
                ' UHFFrequenciesToBytes(False, ...) produces the block stored from EEPROM address
                ' 38. Its length follows the list size.
                bRet = SetEEPROM(38, bParams.Length, bParams, 0)
                If bRet AndAlso iStoreInMemory <> StoreInMemoryConstants.InRegister Then
                    ' SetFrequencyProfile writes the profile and channel count, then refreshes the
                    ' registers from EEPROM itself. For InEEPROMAndRegister a further copy is
                    ' requested on the next lines.
                    bRet = SetFrequencyProfile(bProfileID, bNumberOfActiveChannels)
                    If bRet AndAlso iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
                        bRet = UpdateEEPRomToRegister()
                    End If
                End If
            End If
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Wraps loose frequencies in a UHFFrequencyList for the same profile. Passing none gives an
    ''' empty list, which the core overload rejects with False.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal ParamArray oUHFFrequencies() As UHFFrequency) As Boolean
        Dim oFrequencyList As New UHFFrequencyList(bProfileID)
        Dim bRet As Boolean

        If oUHFFrequencies IsNot Nothing Then
            oFrequencyList.AddRange(oUHFFrequencies)
        End If
        bRet = SetFrequency(iStoreInMemory, bProfileID, DirectCast(oFrequencyList, List(Of UHFFrequency)))
        ' The temporary list is only used for this call, so it is emptied afterwards.
        oFrequencyList.Clear()

        Return bRet
    End Function
    ''' <summary>
    ''' Builds a list from start to end in the given increments using
    ''' UHFFrequencyList.createFrequencyList, then writes it as the core overload does. Hopping
    ''' timing is not touched.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, ByVal iRSSIThreshHold As Integer) As Boolean
        Dim oFrequencyList As UHFFrequencyList
        Dim bRet As Boolean
        oFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
        bRet = SetFrequency(iStoreInMemory, bProfileID, DirectCast(oFrequencyList, List(Of UHFFrequency)))
        oFrequencyList.Clear()
        Return bRet
    End Function
    ''' <summary>
    ''' Writes a generated frequency list together with the hopping timing.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, ByVal iRSSIThreshHold As Integer, ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer) As Boolean
        Dim bIsUpdateRegister As Boolean
        Dim bRet As Boolean

        ' InEEPROMAndRegister is downgraded to InEEPROM so that both the list and the timing go to
        ' EEPROM first. A single UpdateEEPRomToRegister at the end then loads them into the
        ' registers.
        If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
            bIsUpdateRegister = True
            iStoreInMemory = StoreInMemoryConstants.InEEPROM
        End If
        bRet = SetFrequency(iStoreInMemory, bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
        ' Hopping parameters are only written when the list was stored, so a failed list write
        ' leaves the timing unchanged.
        If bRet Then
            bRet = SetFrequencyHoppingParameters(iStoreInMemory, iListeningTime, iMaxAllocationTime, iIdleTime)
        End If

        If bRet Then
            If bIsUpdateRegister Then
                bRet = UpdateEEPRomToRegister()
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Same sequence as the generated-list overload, but the profile ID and timing come from the
    ''' list object itself. Passing Nothing throws when ProfileID is read.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, ByVal oUHFFrequencyList As UHFFrequencyList) As Boolean
        Dim bIsUpdateRegister As Boolean
        Dim bRet As Boolean

        ' Staged as in the overload above: EEPROM first, then a single copy into the registers.
        If iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
            bIsUpdateRegister = True
            iStoreInMemory = StoreInMemoryConstants.InEEPROM
        End If
        bRet = SetFrequency(iStoreInMemory, oUHFFrequencyList.ProfileID, DirectCast(oUHFFrequencyList, List(Of UHFFrequency)))
        If bRet Then
            With oUHFFrequencyList
                bRet = SetFrequencyHoppingParameters(iStoreInMemory, .ListeningTime, .MaxAllocationTime, .IdleTime)
            End With
        End If


        If bRet Then
            If bIsUpdateRegister Then
                bRet = UpdateEEPRomToRegister()
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the list that createFrequencyList returns for the profile, using the list's own
    ''' timing properties.
    ''' </summary>
    Public Function SetFrequency(iStoreInMemory As StoreInMemoryConstants, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Boolean
        Dim oFrequencyList As UHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID)
        Dim bRet As Boolean = SetFrequency(iStoreInMemory, oFrequencyList)

        Return bRet

    End Function
    ''' <summary>
    ''' Sends command &amp;H41 with the operation code as the first byte, followed by the
    ''' parameters. For example, 3 parameter bytes give a 4-byte packet: op, p0, p1, p2.
    ''' ReflectPowerRadar uses the same command with selector 2 in that first byte.
    ''' </summary>
    Private Function doFrequencyOperation(ByVal bOperation As FrequencyOperationContstants, _
                                          Optional ByVal bParams() As Byte = Nothing) As Boolean
        Dim bData() As Byte
        Dim bRet As Boolean

        If bParams Is Nothing Then
            ' ReDim bData(0) makes a one-byte array, so the packet is just the operation code.
            ReDim bData(0)
        Else
            ' ReDim bData(n) gives n+1 elements, which leaves room for the operation code at index
            ' 0.
            ReDim bData(bParams.Length)
            Array.Copy(bParams, 0, bData, 1, bParams.Length)
        End If
        bData(0) = bOperation
        bRet = m_oGNetPlus.Query(CByte(&H41), bData, -1, 0, 0, 0, -1)
        bData = Nothing
        Return bRet
    End Function

    ''' <summary>
    ''' Packs three 16-bit timing values into six bytes. Only the low 16 bits of each argument are
    ''' kept.
    ''' </summary>
    Public Function SetFrequencyHoppingParameters(iStoreInMemory As StoreInMemoryConstants, iListeningTime As Integer, iMaxAllocationTime As Integer, iIdleTime As Integer) As Boolean
        Dim bData(5) As Byte
        Dim bRet As Boolean
        ' EEPROM stores each value high byte first, while the register command takes low byte
        ' first. With listening time 300 (&H012C), EEPROM gets 01 2C and the register form gets 2C
        ' 01.
        Dim iHighByteIndex As Integer = 0
        Dim iLowByteIndex As Integer = 1

        If iStoreInMemory = StoreInMemoryConstants.InRegister Then
            iHighByteIndex = 1
            iLowByteIndex = 0
        End If
        bData(0 + iLowByteIndex) = CByte(iListeningTime And &HFF)
        bData(0 + iHighByteIndex) = CByte((iListeningTime >> 8) And &HFF)
        bData(2 + iLowByteIndex) = CByte(iMaxAllocationTime And &HFF)
        bData(2 + iHighByteIndex) = CByte((iMaxAllocationTime >> 8) And &HFF)
        bData(4 + iLowByteIndex) = CByte(iIdleTime And &HFF)
        bData(4 + iHighByteIndex) = CByte((iIdleTime >> 8) And &HFF)

        If iStoreInMemory = StoreInMemoryConstants.InRegister Then
            bRet = doFrequencyOperation(FrequencyOperationContstants.SetFrequencyHoppingParameters, bData)
        Else
            ' The EEPROM copy lives at address 32 and spans 6 bytes.
            bRet = SetEEPROM(32, bData.Length, bData, 0)
            If bRet AndAlso iStoreInMemory = StoreInMemoryConstants.InEEPROMAndRegister Then
                bRet = UpdateEEPRomToRegister()
            End If
        End If
        bData = Nothing

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the profile ID and active-channel count as two bytes at EEPROM address 30, then
    ''' reloads the registers when that write succeeds.
    ''' </summary>
    Private Function SetFrequencyProfile(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, bNumberOfActiveChannels As Byte) As Boolean
        Dim bParams(1) As Byte
        Dim bRet As Boolean

        bParams(0) = bProfileID
        bParams(1) = bNumberOfActiveChannels
        bRet = SetEEPROM(30, bParams.Length, bParams, 0)
        If bRet Then
            bRet = UpdateEEPRomToRegister()
        End If

        bParams = Nothing
        Return bRet
    End Function

    ''' <summary>
    ''' Asks the device at bAddress for a version string with command &amp;H10. Index 0 is the
    ''' firmware and 1 the hardware, as the inline note says. It returns Nothing when the query or
    ''' reply fails.
    ''' </summary>
    Private Function GetDeviceVersion(ByVal bAddress As Byte, ByVal bIndex As DeviceVersionIndexConstants) As String
        Dim szData As String = Nothing
        With m_oGNetPlus

            ' Any index above Hardware is treated as Firmware, so only the two known indices are
            ' ever sent.
            If bIndex > DeviceVersionIndexConstants.Hardware Then
                bIndex = DeviceVersionIndexConstants.Firmware
            End If

            'command code 10H query with 0 get firmware version and 1 get hardward version
            If .QueryEx(bAddress, CByte(&H10), CByte(bIndex)) AndAlso _
               .GetReplyValue(szData) Then
                ' The reply may be padded with null characters, so it is cut at the first one. For
                ' example, "V1.2" followed by two nulls becomes "V1.2".
                Dim iChr As Integer = InStr(szData, vbNullChar)
                If iChr > 0 Then
                    szData = Mid(szData, 1, iChr - 1)
                End If
            End If
        End With

        Return szData
    End Function

    ''' <summary>
    ''' Reads a version through the cached GetDeviceInfo rather than querying directly. It returns
    ''' Nothing when no device info is available.
    ''' </summary>
    Private Function GetDeviceInfoVersion(ByVal bAddress As Byte, ByVal bIndex As DeviceVersionIndexConstants) As String
        Dim szRet As String = Nothing
        Dim oDeviceInfo As DeviceInfo

        oDeviceInfo = GetDeviceInfo(bAddress)
        If oDeviceInfo IsNot Nothing Then
            With oDeviceInfo
                If bIndex = DeviceVersionIndexConstants.Hardware Then
                    szRet = .HardwardVersion
                Else
                    szRet = .ROMFullVersion
                End If
            End With
        End If

        Return szRet
    End Function
    Public Function GetFirmwareVersion(ByVal bAddress As Byte) As String
        Return GetDeviceInfoVersion(bAddress, DeviceVersionIndexConstants.Firmware)
    End Function

    Public Function GetFirmwareVersion() As String
        Return GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, DeviceVersionIndexConstants.Firmware)
    End Function

    Public Function GetHardwareVersion(ByVal bAddress As Byte) As String
        Return GetDeviceInfoVersion(bAddress, DeviceVersionIndexConstants.Hardware)
    End Function

    Public Function GetHardwareVersion() As String
        Return GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, DeviceVersionIndexConstants.Hardware)
    End Function


    ''' <summary>
    ''' Fills both strings from the current address's device info. Both are set to Nothing and False
    ''' is returned when the info cannot be read.
    ''' </summary>
    Public Function GetDeviceInfo(ByRef szFirmware As String, ByRef szHardware As String) As Boolean
        Dim oDeviceInfo As DeviceInfo = GetDeviceInfo()

        If oDeviceInfo IsNot Nothing Then
            With oDeviceInfo
                szFirmware = .ROMFullVersion
                szHardware = .HardwardVersion
            End With
        Else
            szFirmware = Nothing
            szHardware = Nothing
        End If

        Return (oDeviceInfo IsNot Nothing)
    End Function

    Public Function GetDeviceInfo() As DeviceInfo
        Return GetDeviceInfo(m_oGNetPlus.CurrentAddress)
    End Function

    ''' <summary>
    ''' Returns device info for bAddress from a single-entry cache. The cache is dropped when the
    ''' port is closed, when its timeout expires, or when a different address is asked for.
    ''' </summary>
    Public Function GetDeviceInfo(ByVal bAddress As Byte) As DeviceInfo
        Dim oRet As DeviceInfo = Nothing
        Dim szFirmware As String = Nothing
        Dim szHardware As String = Nothing

        If Not m_oGNetPlus.PortOpen Then
            ' With the port closed, no query is made, the cache is cleared and Nothing is
            ' returned.
            m_oDeviceInfo = Nothing
        Else
            If m_oGetDeviceInfoTimeout.IsTimeout OrElse m_iDeviceInfoOfAddress <> bAddress Then
                m_oDeviceInfo = Nothing
            End If

            If m_oDeviceInfo Is Nothing Then
                szFirmware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Firmware)
                ' The hardware version is only requested after the firmware version is obtained.
                ' Both must be present to build a DeviceInfo.
                If szFirmware IsNot Nothing Then
                    szHardware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Hardware)
                End If
                If szFirmware IsNot Nothing AndAlso szHardware IsNot Nothing Then
                    oRet = New DeviceInfo(szFirmware, szHardware)
                End If
                ' A failed read stores Nothing. Because an empty cache triggers a new query, a
                ' failure is retried on the next call rather than served from the cache.
                m_iDeviceInfoOfAddress = bAddress
                m_oDeviceInfo = oRet
                m_oGetDeviceInfoTimeout.Reset()
            Else
                oRet = m_oDeviceInfo
            End If
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Maps a standard rate to the device's one-byte code, stores it at EEPROM address 16, and then
    ''' calls UpdateEEPRomToRegister with the new rate. ToUM800LBaudrate is the reverse mapping.
    ''' </summary>
    Public Function SetUM800LBaudrate(ByVal iBaudrate As Integer) As Boolean
        Dim bRet As Boolean = False
        Dim bBaudrateCode As Byte = 0

        Select Case iBaudrate
            Case 2400
                bBaudrateCode = 4
            Case 4800
                bBaudrateCode = 5
            Case 9600
                bBaudrateCode = 6
            Case 19200
                bBaudrateCode = 7
            Case 38400
                bBaudrateCode = 8
            Case 57600
                bBaudrateCode = 9
            Case 115200
                bBaudrateCode = 255
        End Select
        ' Unsupported rates leave the code at 0, which is False here, so nothing is written and
        ' False is returned. For example, 14400 falls into this case.
        If bBaudrateCode Then
            bRet = SetEEPROM(16, bBaudrateCode)
            If bRet Then
                bRet = UpdateEEPRomToRegister(-1, iBaudrate)
            End If
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Reads a byte as a two's-complement signed value. For example, &amp;HF6 (246) becomes 246 -
    ''' 256 = -10.
    ''' </summary>
    Private Function SByteToInteger(ByVal bValue As Byte) As Integer
        Dim iRet As Integer = bValue
        If iRet > &H7F Then
            iRet -= &H100
        End If
        Return iRet
    End Function


    ''' <summary>
    ''' Reverse of SByteToInteger: -10 becomes 246 (&amp;HF6). The mask keeps only the low 8 bits,
    ''' so 300 becomes 44.
    ''' </summary>
    Private Function IntegerToSByte(ByVal iValue As Integer) As Byte
        If iValue < 0 Then
            iValue += &H100
        End If
        Dim bRet As Byte
        Try
            bRet = CByte(iValue And &HFF)

        Catch ex As Exception

        End Try
        Return bRet
    End Function

    'RF Sensitivity
    Private Function RFSensitivityToRegister(Value As Integer) As Integer
        Return IntegerToSByte(Value)
    End Function
    Private Function RFSensitivityToValue(ByVal RegisterValue As Integer) As Integer
        Return SByteToInteger(RegisterValue)
    End Function
    ''' <summary>
    ''' Finds the sensitivity levels the device accepts by setting values downward from 0 and
    ''' reading back what the device actually applied. The list is cached per firmware version
    ''' string.
    ''' </summary>
    Public Function GetSensitivityList() As List(Of Integer)
        Dim oRet As New List(Of Integer)
        Dim iCurrentSensitivity, iNewSensitivity, iLastSensitivity As Integer
        Dim bRet As Boolean
        Dim szVersion As String = GetFirmwareVersion()

        ' A cache hit requires the same non-Nothing firmware version. When the version cannot be
        ' read, the device is always probed again.
        If m_iLastSensitivitys IsNot Nothing AndAlso szVersion IsNot Nothing AndAlso m_szLastSensitivityDeviceInfo = szVersion Then
            oRet.AddRange(m_iLastSensitivitys)
        Else
            m_iLastSensitivitys = Nothing
            iLastSensitivity = 0
            iNewSensitivity = 1
            ' The current value is read first so that it can be restored after probing. If that
            ' read fails, nothing is probed and an empty list is returned.
            If GetSensitivity(False, iCurrentSensitivity) Then
                Do While iLastSensitivity < iNewSensitivity AndAlso iLastSensitivity >= -128
                    If Not m_oGNetPlus.PortOpen Then
                        Exit Do
                    End If

                    ' iNewSensitivity receives the value the device reports after the set, which
                    ' may differ from the value requested.
                    bRet = SetSensitivity(iLastSensitivity, False, iNewSensitivity)
                    ' Probing stops when the device reports a value above the one requested.
                    ' Suppose the device reported 0, -3 and -6 for requests of 0, -1 and -4, then
                    ' -6 again for -7. The loop would collect those three levels and stop at the
                    ' request of -7.
                    If Not bRet OrElse iLastSensitivity < iNewSensitivity Then
                        Exit Do
                    End If

                    ' Each accepted level is inserted at the front, so the result is in ascending
                    ' order, for example -6, -3, 0.
                    oRet.Insert(0, iNewSensitivity)
                    ' The next request is one below the last reported level. This skips values
                    ' that the device already mapped onto that level.
                    iLastSensitivity = iNewSensitivity - 1
                Loop
                ' Only a probe whose last set succeeded is cached. The original value is
                ' restored in either case, and the restore is tried twice.
                If bRet Then
                    With oRet
                        ' An empty probe result leaves m_iLastSensitivitys as Nothing, so the next
                        ' call probes again.
                        If .Count > 0 Then
                            ReDim m_iLastSensitivitys(.Count - 1)
                            For iNewSensitivity = 0 To .Count - 1
                                m_iLastSensitivitys(iNewSensitivity) = .Item(iNewSensitivity)
                            Next
                        End If
                    End With
                    m_szLastSensitivityDeviceInfo = szVersion
                End If
                bRet = SetSensitivity(iCurrentSensitivity, False, iNewSensitivity)
                If Not bRet Then
                    bRet = SetSensitivity(iCurrentSensitivity, False, iNewSensitivity)
                End If
            End If
        End If

        Return oRet
    End Function
    ''' <summary>
    ''' Reads the sensitivity either from EEPROM address 1 or live through command &amp;H59. The
    ''' live read sends 12 zero bytes and takes byte 11 of the reply. Any exception gives False.
    ''' </summary>
    Public Function GetSensitivity(ByVal bIsFromEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        Dim bRet As Boolean = False
        Try
            With m_oGNetPlus
                If bIsFromEEPRom Then
                    Dim bSettings(0) As Byte

                    bRet = GetEEPROM(1, 1, bSettings, 0)

                    If bRet Then
                        iCurrentSensitivity = RFSensitivityToValue(bSettings(0))
                    End If

                Else
                    Dim bParams(11) As Byte
                    Dim bReply() As Byte
                    bRet = .Query(CByte(&H59), bParams, -1, 0, 0, 0, -1)

                    If bRet Then
                        bRet = False
                        bReply = Nothing
                        If .GetReplyValue(bReply, -1, 0) Then
                            If bReply IsNot Nothing Then
                                ' Replies shorter than 12 bytes are treated as failures rather
                                ' than indexed.
                                If bReply.Length >= 12 Then
                                    iCurrentSensitivity = RFSensitivityToValue(bReply(11))
                                    bRet = True
                                End If
                            End If
                        End If
                    End If

                End If
            End With
        Catch ex As Exception

        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' Sets the sensitivity and reports the value the device applied through iCurrentSensitivity.
    ''' With bIsWriteEEPRom, the byte is first stored at EEPROM address 1, and the live set is
    ''' skipped if that write fails.
    ''' </summary>
    Public Function SetSensitivity(ByVal iNewValue As Integer, ByVal bIsWriteEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        Dim bRet As Boolean = False
        Try
            With m_oGNetPlus
                bRet = True
                iNewValue = RFSensitivityToRegister(iNewValue)

                If bIsWriteEEPRom Then
                    Dim bSettings(0) As Byte
                    bSettings(0) = CByte(iNewValue And &HFF)
                    bRet = SetEEPROM(1, 1, bSettings, 0)
                End If

                If bRet Then

                    Dim bParams(11) As Byte
                    Dim bReply() As Byte

                    ' This packet differs from the read in GetSensitivity only in byte 10 being 1
                    ' and byte 11 carrying the encoded value.
                    bParams(10) = 1
                    bParams(11) = iNewValue And &HFF&
                    bRet = .Query(CByte(&H59), bParams, -1, 0, 0, 0, -1)

                    If bRet Then
                        bRet = False
                        bReply = Nothing
                        If .GetReplyValue(bReply, -1, 0) Then
                            If bReply IsNot Nothing Then
                                If bReply.Length >= 12 Then
                                    ' The reported value can differ from iNewValue.
                                    ' GetSensitivityList relies on this to find the supported
                                    ' levels.
                                    iCurrentSensitivity = RFSensitivityToValue(bReply(11))
                                    bRet = True
                                End If
                            End If
                        End If
                    End If

                End If
            End With
        Catch ex As Exception

        End Try


        Return bRet
    End Function


    ''' <summary>
    ''' Sends the same zero-filled &amp;H59 query as the live sensitivity read, and returns the
    ''' whole reply without interpreting it.
    ''' </summary>
    Public Function GetConfigGen2Settings(ByRef bGen2Settings() As Byte) As Boolean
        Dim bRet As Boolean = False
        Dim bParams(11) As Byte

        ' The output is cleared first, so callers see Nothing whenever the query fails.
        bGen2Settings = Nothing

        With m_oGNetPlus
            If .Query(CByte(&H59), bParams, -1, 0, 0, 0, -1) AndAlso _
               .GetReplyValue(bGen2Settings, -1, 0) Then

                bRet = True
            End If
        End With

        Return bRet
    End Function


    ''' <summary>
    ''' Reads registers 10 and 19 and looks up a value from the low three bits of register 10. It
    ''' returns -1 when either register cannot be read.
    ''' </summary>
    Public Function GetGValue() As Integer
        Dim bfv As Byte
        Dim bpll As Byte
        Dim giValue As Integer = -1 ' G value
        If ReadRegister(10, bfv) AndAlso ReadRegister(19, bpll) Then
            If bfv = 0 Or bpll = 0 Then
                giValue = 0
            End If
            ' The table is chosen by the upper nibble of register 19. For example, register 19 =
            ' &H53 and register 10 = &H0A give index 2 in the first table, which is &H5A.
            If (bpll And &HF0) = &H50 Then
                Select Case bfv And &H7
                    Case 0 : giValue = &H1A
                    Case 1 : giValue = &HA
                    Case 2 : giValue = &H5A
                    Case 3 : giValue = &H1A
                    Case 4 : giValue = &H2E
                    Case 5 : giValue = &H19
                    Case 6 : giValue = &H2E
                    Case 7 : giValue = &H19
                End Select
            Else
                Select Case bfv And &H7
                    Case 0 : giValue = &H17
                    Case 1 : giValue = &H9
                    Case 2 : giValue = &H12
                    Case 3 : giValue = &H7
                    Case 4 : giValue = &H2A
                    Case 5 : giValue = &H17
                    Case 6 : giValue = &H2A
                    Case 7 : giValue = &H17
                End Select
            End If
        End If
        Return giValue
    End Function
    ''' <summary>
    ''' Reads one register with command &amp;H1C and returns the first byte of the reply.
    ''' </summary>
    Private Function ReadRegister(ByVal bRegAddress As Byte, ByRef bReplyValue As Byte) As Boolean
        Dim bRet As Boolean = False
        With m_oGNetPlus
            If .Query(CByte(&H1C), bRegAddress) Then
                bRet = True
            End If
            If bRet Then
                bRet = False
                Dim bReply() As Byte = Nothing
                If .GetReplyValue(bReply, -1, 0) Then
                    bReplyValue = bReply(0)
                    bRet = True
                End If
            End If
        End With
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the register value as 0..255, or -1 on failure. Callers test 0 &lt;= result to tell
    ''' the two apart.
    ''' </summary>
    Private Function GetRFChipRegister(ByVal iAddress As Integer) As Integer
        Dim bRegisterValue As Byte
        Dim iRet As Integer = -1
        If ReadRegister(iAddress And &HFF&, bRegisterValue) Then
            iRet = bRegisterValue
        End If

        Return iRet
    End Function

    ''' <summary>
    ''' Derives the reflect-power G value from radio registers read during a continuous-wave test.
    ''' It returns 26 when the two bytes at &amp;H8000 cannot be read, and otherwise when no listed
    ''' combination matches on the path where bit 2 of register &amp;HD is set.
    ''' </summary>
    Public Function GetReflectPowerGValue() As Integer
        Const ID_DEFAULT_VALUE As Integer = 26
        Const ID_REGISTER_PLL_ADDRESS As Integer = &HA
        Const ID_REGISTER_HF_ADDRESS As Integer = &HD
        Const ID_REGISTER_PA_BIAS_ADDRESS As Integer = &H22

        Dim iRet As Integer = ID_DEFAULT_VALUE
        Dim iPLLHV As Integer = -1
        Dim iHF As Integer
        Dim iPABias As Integer
        Dim bTemp(1) As Byte
        Dim bCMD(1) As Byte

        ' The two bytes at &H8000 are saved first so that they can be written back once the
        ' registers have been read. In GetEEPROM's RAM overload, &H8000 is the address with bit 15
        ' set.
        If GetEEPROM(&H8000, 2, bTemp, 0) Then
            bCMD(0) = &HC
            bCMD(1) = &HA6
            ' Set EEPROM address &H8000 ( and next EEPROM address 8001H )
            SetEEPROM(&H8000, 2, bCMD, 0)

            RadioTestContinuousWave(915)
            iHF = GetRFChipRegister(ID_REGISTER_HF_ADDRESS)
            If 0 <= iHF Then
                iPLLHV = GetRFChipRegister(ID_REGISTER_PLL_ADDRESS)
            End If
            If 0 <= iPLLHV Then
                ' Only the low two bits of the PLL register take part in the match.
                iPLLHV = iPLLHV And 3
                If iHF And 4 Then
                    iPABias = GetRFChipRegister(ID_REGISTER_PA_BIAS_ADDRESS)

                    ' Example: register &H0B gives 3, and a PA bias of &H4C masked to &H0C gives
                    ' &H5A.
                    If 0 <= iPABias Then
                        iPABias = iPABias And &H3F
                        If 0 = iPLLHV AndAlso &H11 = iPABias Then
                            iRet = &H1A
                        ElseIf 1 = iPLLHV AndAlso &HE = iPABias Then
                            iRet = &H32
                        ElseIf 3 = iPLLHV AndAlso &HC = iPABias Then
                            iRet = &H5A
                        ElseIf 3 = iPLLHV AndAlso 0 = iPABias Then
                            iRet = &HA0
                        End If
                    End If

                Else
                    ' On this path the result stays &H11 unless one of the listed combinations
                    ' matches.
                    iRet = &H11
                    Dim iPA_BIAS As Integer = GetRFChipRegister(&H4)
                    If 0 <= iPA_BIAS Then
                        iPA_BIAS = iPA_BIAS And &H40
                        If 1 = iPLLHV AndAlso 0 = iPA_BIAS Then
                            iRet = &H11
                        ElseIf 0 = iPLLHV AndAlso 0 = iPA_BIAS Then
                            iRet = &H28
                        ElseIf 2 = iPLLHV AndAlso 0 = iPA_BIAS Then
                            iRet = &H81
                        ElseIf 2 = iPLLHV AndAlso 0 <> iPA_BIAS Then
                            iRet = &H11E
                        End If
                    End If
                End If
            End If

            ' Reset EEPROM address value = Bytes[0:1]
            SetEEPROM(&H8000, 2, bTemp, 0)
        End If

        Return iRet
    End Function
    Public Function GetReflectPower(ByVal iFrequencyKHz As Integer) As ReflectPowerInfo
        Dim oRet As ReflectPowerInfo = Nothing
        Dim iI As Integer
        Dim iQ As Integer

        If -1 = m_iReflectPowerGValue OrElse m_oReflectPowerGValueTimeout.IsTimeout Then
            m_iReflectPowerGValue = GetReflectPowerGValue()
        End If

        If -1 <> m_iReflectPowerGValue Then
            iI = -1
            iQ = -1
            ' Nothing is returned when the radar query fails.
            If ReflectPowerRadar(iFrequencyKHz, iI, iQ) Then
                oRet = New ReflectPowerInfo(iFrequencyKHz, iI, iQ, CInt(m_iReflectPowerGValue))
            End If
        End If

        Return oRet
    End Function
    ''' <summary>
    ''' Sends selector 2 with the frequency as three little-endian bytes through command &amp;H41.
    ''' For example, 920000 kHz (&amp;H0E09C0) is sent as 02 C0 09 0E. Only the low 24 bits are
    ''' sent.
    ''' </summary>
    Public Function ReflectPowerRadar(ByVal iFrequencyKHz As Integer, ByRef iLevelI As Integer, ByRef iLevelQ As Integer) As Boolean
        Dim bRet As Boolean = False
        Dim bParams(3) As Byte

        With m_oGNetPlus
            bParams(0) = 2
            bParams(1) = (iFrequencyKHz And &HFF)
            bParams(2) = (iFrequencyKHz And &HFF00) >> 8
            bParams(3) = (iFrequencyKHz And &HFF0000) >> 16
            If .Query(CByte(&H41), bParams, -1, 0, 0, 0, -1) Then
                bRet = True
            End If

            If bRet Then
                Dim bReply() As Byte = Nothing
                bRet = False
                If .GetReplyValue(bReply, -1, 0) Then
                    If bReply IsNot Nothing AndAlso 2 <= bReply.Length Then
                        ' Both levels come back as signed bytes, so &HF0 becomes -16.
                        iLevelI = SByteToInteger(bReply(0))
                        iLevelQ = SByteToInteger(bReply(1))
                        bRet = True
                    End If
                End If
            End If

        End With

        Return bRet
    End Function
    ''' <summary>
    ''' Reads one register with command &amp;H1C. bValue is preset to &amp;HFF, so a failed query
    ''' leaves &amp;HFF.
    ''' </summary>
    Public Function GetRegisterValue(ByVal bRegister As Byte, ByRef bValue As Byte) As Boolean
        Const ID_DEFAULT_READ_VALUE As Byte = &HFF

        Dim bRet As Boolean

        bValue = ID_DEFAULT_READ_VALUE
        With m_oGNetPlus
            bRet = .Query(CByte(&H1C), bRegister)
            If bRet Then
                bRet = .GetReplyValue(bValue)
            End If
        End With

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a register with command &amp;H1B, sending the register number followed by the value.
    ''' </summary>
    Public Function SetRegisterValue(ByVal bRegister As Byte, ByVal bValue As Byte) As Boolean
        Dim bData(1) As Byte

        bData(0) = bRegister
        bData(1) = bValue

        Return m_oGNetPlus.Query(CByte(&H1B), bData, -1, 0, 0, 0, -1)
    End Function
    ''' <summary>
    ''' Reads register 22, decodes its divider fields and computes the main frequency. Any
    ''' exception, such as an index outside m_iUHFMainRTable, gives False.
    ''' </summary>
    Public Function GetMainFrequency(ByRef iMainFrequencyKHz As Integer, ByRef iDividerKHz As Integer) As Boolean
        Const ID_GET_MAIN_FREQ_REGISTER_ADDRESS As Byte = 22

        Dim bRet As Boolean = False
        Dim bReply() As Byte = Nothing
        Dim iPll_Temp As Integer
        Dim iDivider_M_Temp As Integer
        Dim iDivider_RTable As Integer

        Try
            With m_oGNetPlus
                If .Query(CByte(&H1C), ID_GET_MAIN_FREQ_REGISTER_ADDRESS) AndAlso _
                   .GetReplyValue(bReply, -1, 0) AndAlso _
                   bReply IsNot Nothing AndAlso _
                   3 <= bReply.Length Then
                    ' A three-byte reply is padded to four so that BitConverter.ToInt32 can read
                    ' it. The added byte is zero and is removed again by the 23-bit mask.
                    If bReply.Length < 4 Then
                        ReDim Preserve bReply(3)
                    End If

                    Dim iRegisterValueTemp As Integer = BitConverter.ToInt32(bReply, 0) And &H7FFFFF

                    ' Bits 0-9 hold the PLL count, bits 10-19 the M divider and bits 20-22 the
                    ' index into m_iUHFMainRTable. Reply bytes 05 0C 10 give the value &H100C05,
                    ' which decodes to PLL 5, M 3 and index 1.
                    iPll_Temp = iRegisterValueTemp And &H3FF
                    iDivider_M_Temp = ((iRegisterValueTemp And &HFFC00) >> 10) And &H3FF&
                    iDivider_RTable = ((iRegisterValueTemp And &H700000) >> 20) And &H7

                    iDivider_RTable = m_iUHFMainRTable(iDivider_RTable)

                    iDividerKHz = iDivider_RTable
                    ' Continuing the example: table(1) * (3 * 32 + 5 * 33) = table(1) * 261.
                    iMainFrequencyKHz = (iDivider_RTable * ((iDivider_M_Temp * 32) + (iPll_Temp * 33)))

                    bRet = True

                End If
            End With
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads 6 bytes from EEPROM address 10 as text, which is cut at the first 0 or &amp;HFF. The
    ''' result is returned and also kept in m_szSecurityCode.
    ''' </summary>
    Public Function GetSecurityCode(ByRef szSecurityCode As String) As Boolean
        Const ID_SECURITY_ADDRESSKEY As Integer = &HA '= 10

        Dim bRet As Boolean = False
        Dim szValue As String = Nothing

        If GetEEPROM(ID_SECURITY_ADDRESSKEY, 6, szValue) Then
            szSecurityCode = szValue
            m_szSecurityCode = szValue
            bRet = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Closes the port and returns True only if the port then reports closed. It returns False when
    ''' there is no GNetPlus object.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Dim bRet As Boolean = False
        If m_oGNetPlus IsNot Nothing Then
            With m_oGNetPlus
                .PortOpen = False
                bRet = Not .PortOpen
            End With
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Opens the port and returns the resulting open state.
    ''' </summary>
    Public Function Reconnect() As Boolean
        Dim bRet As Boolean = False
        If m_oGNetPlus IsNot Nothing Then
            With m_oGNetPlus
                .PortOpen = True
                bRet = .PortOpen
            End With
        End If
        Return bRet
    End Function


    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return m_iBusy <> 0
        End Get
    End Property


    ''' <summary>
    ''' Extracts the rate from a port settings string, ignoring case when looking for "bps". For
    ''' example, "9600,n,8,1" gives 9600 and "115200bps" gives 115200. Unparsable text gives 0
    ''' because TryParse sets 0 on failure.
    ''' </summary>
    Private Function ToBaudrate(ByVal szSettings As String) As Integer
        Dim iRet As Integer
        Dim iChr As Integer = InStr(szSettings, ",")

        If iChr > 0 Then
            szSettings = Left$(szSettings, iChr - 1)
        End If
        iChr = InStr(szSettings, "bps", vbTextCompare)
        If iChr > 0 Then
            szSettings = Left(szSettings, iChr - 1)
        End If
        Int32.TryParse(szSettings, iRet)

        Return iRet
    End Function

    ''' <summary>
    ''' Reverse of the table in SetUM800LBaudrate. Every code outside 4..9, including 255, maps to
    ''' 115200.
    ''' </summary>
    Private Function ToUM800LBaudrate(ByVal bValue As Byte) As Integer
        Dim iBaud As Integer

        Select Case bValue
            Case 4
                iBaud = 2400
            Case 5
                iBaud = 4800
            Case 6
                iBaud = 9600
            Case 7
                iBaud = 19200
            Case 8
                iBaud = 38400
            Case 9
                iBaud = 57600
            Case Else
                iBaud = 115200
        End Select

        Return iBaud

    End Function

    ''' <summary>
    ''' Reads EEPROM into bDatas starting at iOffset, in chunks of iMaxEEPRomReadLen bytes with
    ''' command &amp;H24. A size of 0 or less switches to a two-byte command that reads one byte per
    ''' query.
    ''' </summary>
    Private Function GetEEPROM(ByVal iMaxEEPRomReadLen As Integer, ByVal iAddress As Integer, ByVal iLength As Integer, _
                               ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Const ID_MAX_SIZE_EACH_READ As Integer = 1

        Dim iRet As Integer
        Dim bIsComplete As Boolean = False

        ' The length is clamped to the buffer. With a 4-byte buffer, offset 2 and length 5, the
        ' sum 7 exceeds 4, so only 2 bytes are read. A Nothing buffer gives length 0, and False is
        ' returned without I/O.
        If bDatas IsNot Nothing Then
            iRet = iOffset + iLength
            If iRet > bDatas.Length Then
                iRet = bDatas.Length - iOffset
            Else
                iRet = iLength
            End If
        End If
        iLength = iRet

        If 0 < iLength Then
            Dim iReadLen As Integer
            Dim iReadSize As Integer
            Dim iReadAddress As Integer
            Dim iLastReadAddress As Integer
            Dim bCommand() As Byte

            If 0 < iMaxEEPRomReadLen Then
                ReDim bCommand(2)
                bCommand(2) = ID_MAX_SIZE_EACH_READ
                iReadSize = iMaxEEPRomReadLen
            Else
                ReDim bCommand(1)
                iReadSize = ID_MAX_SIZE_EACH_READ
            End If

            iLastReadAddress = iAddress + iLength - 1
            ' Example: address 100, length 5 and chunk 2 read 2 bytes at 100, 2 at 102 and 1 at
            ' 104, into offsets 0, 2 and 4.
            For iReadAddress = iAddress To iLastReadAddress Step iReadSize
                iReadLen = iLastReadAddress - iReadAddress + 1
                If iReadLen > iReadSize Then
                    iReadLen = iReadSize
                End If

                bCommand(0) = (iReadAddress >> 8) And &HFF&
                bCommand(1) = iReadAddress And &HFF

                If 0 < iMaxEEPRomReadLen Then
                    bCommand(2) = iReadLen
                End If

                With m_oGNetPlus
                    bIsComplete = False
                    ' A reply whose size differs from the requested chunk counts as a failure, and
                    ' the remaining chunks are not read.
                    If .Query(CByte(&H24), bCommand, -1, 0, 0, 0, -1) AndAlso _
                       iReadLen = .GetReplyValueSize() Then
                        bIsComplete = .GetReplyValue(bDatas, iReadLen, iReadAddress - iAddress + iOffset)
                    End If
                End With

                If Not bIsComplete Then
                    Exit For
                End If
            Next
        End If

        Return bIsComplete
    End Function

    ''' <summary>
    ''' Reads with the current chunk size. Until some read has succeeded, a failure halves the size
    ''' and retries, for example 16, 8, 4, 2, 1, then 0 for single-byte mode. The first size that
    ''' works is kept for later calls.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim iSize As Integer = m_iMaxEEPRomReadWriteLen
        Dim bRet As Boolean = GetEEPROM(iSize, iAddress, iLength, bDatas, iOffset)

        If Not bRet AndAlso Not m_bIsSupportEEPRomReadLenChecked Then
            Do While 0 < iSize
                ' A timeout ends the probing, since no smaller size is tried after it.
                If m_oGNetPlus.LastErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT Then
                    Exit Do
                End If
                iSize = iSize >> 1
                bRet = GetEEPROM(iSize, iAddress, iLength, bDatas, iOffset)
                If bRet Then
                    m_iMaxEEPRomReadWriteLen = iSize
                    Exit Do
                End If
            Loop
        End If

        If bRet Then
            ' Once any read succeeds, the size is fixed and later failures no longer trigger
            ' probing.
            m_bIsSupportEEPRomReadLenChecked = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Returns a new array of iLength bytes, or Nothing for a negative address, a non-positive
    ''' length or a failed read.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer) As Byte()
        Dim bDatas() As Byte = Nothing

        If 0 <= iAddress AndAlso 0 < iLength Then

            ReDim bDatas(iLength - 1)
            If Not GetEEPROM(iAddress, iLength, bDatas, 0) Then
                bDatas = Nothing
            End If

        End If

        Return bDatas
    End Function
    ''' <summary>
    ''' Bit 15 selects RAM: the address is masked to 15 bits and then &amp;H8000 is set when
    ''' bIsFromRAM is True. For example, &amp;H10 becomes &amp;H8010 for RAM, and &amp;H8010 becomes
    ''' &amp;H10 otherwise.
    ''' </summary>
    Public Function GetEEPROM(ByVal bIsFromRAM As Boolean, ByVal iAddress As Integer, ByVal iLength As Integer) As Byte()
        iAddress = iAddress And &H7FFF&
        If bIsFromRAM Then
            iAddress = &H8000 Or iAddress
        End If

        Return GetEEPROM(iAddress, iLength)
    End Function


    ''' <summary>
    ''' Reads iLength bytes as an integer, least significant byte first unless bIsBigEndian. For
    ''' example, bytes 12 34 read big-endian give &amp;H1234 = 4660.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef iData As Integer, _
                              Optional ByVal bIsBigEndian As Boolean = False) As Boolean
        Dim bData(iLength - 1) As Byte
        Dim bRet As Boolean = GetEEPROM(iAddress, iLength, bData, 0)

        If bRet Then
            If bIsBigEndian AndAlso 1 < bData.Length Then
                Array.Reverse(bData)
            End If
            ' After any reversal, the buffer is padded with zeros or cut to four bytes, so only
            ' the first four bytes count.
            ReDim Preserve bData(3)
            iData = BitConverter.ToInt32(bData, 0)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Reads bytes as text in the system default encoding and stops at the first 0 or &amp;HFF. A
    ''' buffer that starts with either gives an empty string.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef szData As String) As Boolean
        Dim bData(iLength - 1) As Byte
        Dim iChr As Integer
        Dim iLen As Integer

        szData = Nothing
        Dim bRet As Boolean = GetEEPROM(iAddress, iLength, bData, 0)

        If bRet Then
            iLen = iLength
            For iChr = 0 To iLength - 1
                If bData(iChr) = &HFF OrElse bData(iChr) = 0 Then
                    iLen = iChr
                    Exit For
                End If
            Next
            szData = System.Text.Encoding.Default.GetString(bData, 0, iLen)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Single-byte read that uses the three-byte command form when chunked reads are enabled,
    ''' matching the probed mode of the chunked reader.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByRef bData As Byte) As Boolean
        Dim bRet As Boolean = False
        Dim bParams() As Byte

        With m_oGNetPlus
            If m_iMaxEEPRomReadWriteLen > 0 Then
                ReDim bParams(2)
                bParams(2) = 1
            Else
                ReDim bParams(1)
            End If

            bParams(0) = ((iAddress >> 8) And &HFF&)
            bParams(1) = iAddress And &HFF

            If .Query(CByte(&H24), bParams, -1, 0, 0, 0, -1) AndAlso _
               .GetReplyValue(bData) Then
                bRet = True
            End If

        End With

        Return bRet
    End Function


End Class
