' Maps named reader settings onto a byte-addressed register store and converts between raw
' register bytes and typed values. Each typed property on UHFDeviceSettingsBase builds a
' UHFDeviceSetting descriptor for a UHFSettingsConstants member. The descriptor finds the member
' of the same name in DeviceSettingsType, uses that member's numeric value as the address, and
' reads the SettingValueInfo, SettingArrayInfo, SettingMergeInfo and converter attributes placed
' on it. A read goes from DataSource through merge and array addressing, byte-order reversal,
' BitConverter, the converter and a range check; a write runs the same chain backwards. All
' descriptors use the one DataSource owned by the settings object, so TakeSnapshot and
' IsValueChanged act on the same store that every property writes into.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Text

''' <summary>
''' Base for a device-specific settings class: the constructor receives the enum type whose members,
''' carrying the attributes declared below, give each setting's address and layout.
''' </summary>
<DebuggerNonUserCode()> _
Friend MustInherit Class UHFDeviceSettingsBase
    ''' <summary>
    ''' Raw value &amp;HFF; the same number appears as the _DEFAULT members of
    ''' LinkFrequencyConstants and RxDecodeConstants.
    ''' </summary>
    Public Const DEFAULT_VALUE As Byte = &HFF
    ''' <summary>
    ''' Register store used by every UHFDeviceSetting built from this object; never Nothing after
    ''' construction.
    ''' </summary>
    Public ReadOnly DataSource As DeviceDataSource
    ''' <summary>
    ''' Enum whose member names mirror UHFSettingsConstants and whose numeric values are the
    ''' addresses passed to DataSource; its fields carry the layout attributes.
    ''' </summary>
    Public ReadOnly DeviceSettingsType As System.Type
    ''' <summary>
    ''' Enum used only to turn an incoming setting number into a name before that name is looked up
    ''' in DeviceSettingsType.
    ''' </summary>
    Public ReadOnly UHFSettingsType As System.Type
    Protected Sub New(ByVal oDataSource As DeviceDataSource, ByVal oDeviceSettingsType As System.Type, ByVal oUHFSettingsType As System.Type)
        Me.UHFSettingsType = oUHFSettingsType
        Me.DeviceSettingsType = oDeviceSettingsType
        ' A missing store is replaced by a fresh DeviceDataSource, so accessors never have to test
        ' DataSource for Nothing.
        If oDataSource Is Nothing Then
            oDataSource = New DeviceDataSource
        End If
        Me.DataSource = oDataSource
    End Sub
    ''' <summary>
    ''' Uses UHFSettingsConstants itself as the name source, which matches callers that pass members
    ''' of that enum.
    ''' </summary>
    Protected Sub New(ByVal oDataSource As DeviceDataSource, ByVal DeviceSettingsType As System.Type)
        Me.New(oDataSource, DeviceSettingsType, GetType(UHFDeviceSettingsBase.UHFSettingsConstants))
    End Sub
    ''' <summary>
    ''' TakeSnapshot and IsValueChanged both delegate straight to the DataSource, which holds their
    ''' behaviour.
    ''' </summary>
    Public Sub TakeSnapshot()
        Me.DataSource.TakeSnapshot()
    End Sub
    Public ReadOnly Property IsValueChanged() As Boolean
        Get
            Return Me.DataSource.IsValueChanged
        End Get
    End Property
    <DebuggerNonUserCode()> _
    Protected Function HexToBytes(ByVal szHex As String) As Byte()
        Dim oBytes As Byte() = Nothing
        Dim iCount As Integer
        If Not szHex Is Nothing Then
            ' Odd-length input gets a leading zero so every byte has two digits: "ABC" becomes
            ' "0ABC" and parses to {&H0A, &HBC}.
            If (szHex.Length And 1) = 1 Then
                szHex = "0" & szHex
            End If
            ' The character bytes double as the output buffer: output index iCount never passes
            ' iPos, so decoded bytes overwrite only characters already consumed.
            oBytes = System.Text.Encoding.Default.GetBytes(szHex)
            Dim iHigh As Integer
            For iPos As Integer = 0 To oBytes.Length - 1 Step 2
                iHigh = oBytes(iPos)
                ' Character codes 48-57, 65-70 and 97-102 are '0'-'9', 'A'-'F' and 'a'-'f';
                ' subtracting 48, 55 or 87 gives the digit value 0-15.
                Select Case iHigh
                    Case 48 To 57
                        iHigh -= 48
                    Case 65 To 70
                        iHigh -= 55
                    Case 97 To 102
                        iHigh -= 87
                    Case Else
                        Exit For
                End Select
                Select Case oBytes(iPos + 1)
                    Case 48 To 57
                        ' High digit shifted four bits, then ORed with the low digit: "B7" gives
                        ' (11 << 4) Or 7 = &HB7.
                        oBytes(iCount) = CByte((iHigh << 4) Or (oBytes(iPos + 1) - 48))
                    Case 65 To 70
                        oBytes(iCount) = CByte((iHigh << 4) Or (oBytes(iPos + 1) - 55))
                    Case 97 To 102
                        oBytes(iCount) = CByte((iHigh << 4) Or (oBytes(iPos + 1) - 87))
                    Case Else
                        Exit For
                End Select
                iCount += 1
            Next
            ' Cuts the buffer to the decoded length, dropping the leftover character bytes.
            If iCount > 0 Then
                ReDim Preserve oBytes(0 To iCount - 1)
            Else
                oBytes = Nothing
            End If
        End If
        Return oBytes
    End Function
    ''' <summary>
    ''' Builds a new descriptor on every call, so each property access repeats the enum-name and
    ''' attribute lookups; nothing is cached between calls.
    ''' </summary>
    Protected Function GetDeviceSetting(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As UHFDeviceSettingsBase.UHFDeviceSetting
        Return New UHFDeviceSettingsBase.UHFDeviceSetting(Me, iSetting)
    End Function
    ''' <summary>
    ''' Default indexer: the element count declared by the setting's SettingArrayInfo, or 0 when the
    ''' setting is not an array or is not defined for this device.
    ''' </summary>
    Default Public ReadOnly Property SettingArrayCount(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As Integer
        Get
            Return Me.GetDeviceSetting(iSetting).SettingArrayCount
        End Get
    End Property
    ''' <summary>
    ''' Raw bytes of element 0, at the setting's declared length and with big-endian settings
    ''' already reversed; Nothing when the setting is not defined here, and assigning Nothing writes
    ''' nothing.
    ''' </summary>
    Public Property SettingBytes(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As Byte()
        Get
            Return Me.GetDeviceSetting(iSetting).Bytes(0)
        End Get
        Set(ByVal Value As Byte())
            Me.GetDeviceSetting(iSetting).Bytes(0) = Value
        End Set
    End Property
    ''' <summary>
    ''' Same for element iIndex; an index at or beyond the declared count reads Nothing and drops
    ''' writes, while a setting without SettingArrayInfo ignores iIndex and uses its single element.
    ''' </summary>
    Public Property SettingBytes(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants, ByVal iIndex As Integer) As Byte()
        Get
            Return Me.GetDeviceSetting(iSetting).Bytes(iIndex)
        End Get
        Set(ByVal Value As Byte())
            Me.GetDeviceSetting(iSetting).Bytes(iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' Single register byte after the converter and range check; an undefined setting reads as 0
    ''' and drops writes.
    ''' </summary>
    Public Property SettingByte(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As Byte
        Get
            Return Me.GetDeviceSetting(iSetting).[Byte](0)
        End Get
        Set(ByVal Value As Byte)
            Me.GetDeviceSetting(iSetting).[Byte](0) = Value
        End Set
    End Property
    Public Property SettingByte(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants, ByVal iIndex As Integer) As Byte
        Get
            Return Me.GetDeviceSetting(iSetting).[Byte](iIndex)
        End Get
        Set(ByVal Value As Byte)
            Me.GetDeviceSetting(iSetting).[Byte](iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' 16-bit view: the setting's bytes are padded or cut to two before decoding, so a one-byte
    ''' setting reads as its byte value zero-extended on a little-endian host.
    ''' </summary>
    Public Property SettingShort(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As Short
        Get
            Return Me.GetDeviceSetting(iSetting).[Short](0)
        End Get
        Set(ByVal Value As Short)
            Me.GetDeviceSetting(iSetting).[Short](0) = Value
        End Set
    End Property
    Public Property SettingShort(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants, ByVal iIndex As Integer) As Short
        Get
            Return Me.GetDeviceSetting(iSetting).[Short](iIndex)
        End Get
        Set(ByVal Value As Short)
            Me.GetDeviceSetting(iSetting).[Short](iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' 32-bit view used by most named properties below. With no range limits, a one-byte register
    ''' holding 5 reads as 5, and writing 300 to it keeps only the low byte, 44.
    ''' </summary>
    Public Property SettingInteger(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As Integer
        Get
            Return Me.GetDeviceSetting(iSetting).[Integer](0)
        End Get
        Set(ByVal Value As Integer)
            Me.GetDeviceSetting(iSetting).[Integer](0) = Value
        End Set
    End Property
    Public Property SettingInteger(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants, ByVal iIndex As Integer) As Integer
        Get
            Return Me.GetDeviceSetting(iSetting).[Integer](iIndex)
        End Get
        Set(ByVal Value As Integer)
            Me.GetDeviceSetting(iSetting).[Integer](iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' 64-bit view: eight bytes are decoded, so a declared length of up to eight is significant.
    ''' </summary>
    Public Property SettingLong(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants) As Long
        Get
            Return Me.GetDeviceSetting(iSetting).[Long](0)
        End Get
        Set(ByVal Value As Long)
            Me.GetDeviceSetting(iSetting).[Long](0) = Value
        End Set
    End Property
    Public Property SettingLong(ByVal iSetting As UHFDeviceSettingsBase.UHFSettingsConstants, ByVal iIndex As Integer) As Long
        Get
            Return Me.GetDeviceSetting(iSetting).[Long](iIndex)
        End Get
        Set(ByVal Value As Long)
            Me.GetDeviceSetting(iSetting).[Long](iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' Each named property below passes one UHFSettingsConstants member to a typed accessor; being
    ''' Overridable, any one of them can be replaced in a derived device class without touching the
    ''' addressing code.
    ''' </summary>
    Public Overridable Property Baudrate() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.BAUDRATE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.BAUDRATE) = Value
        End Set
    End Property
    Public Overridable Property DeviceAddress() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.DEVICE_ADDRESS)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.DEVICE_ADDRESS) = Value
        End Set
    End Property
    Public Overridable Property TagEventType() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TAG_EVENT_TYPE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TAG_EVENT_TYPE) = Value
        End Set
    End Property
    Public Overridable Property ActiveMode() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.ACTIVE_MODE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.ACTIVE_MODE) = Value
        End Set
    End Property
    Public Overridable Property RFPower() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.RF_POWER)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.RF_POWER) = Value
        End Set
    End Property
    Public Overridable Property RFSensitivity() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.RF_SENSITIVITY)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.RF_SENSITIVITY) = Value
        End Set
    End Property
    ''' <summary>
    ''' Assembles a UHFFrequencyList from the profile, timing and count settings plus the frequency
    ''' and RSSI arrays.
    ''' </summary>
    Public Overridable Property FrequencyList() As UHFFrequencyList
        Get
            Dim oList As UHFFrequencyList
            ' CByte throws OverflowException when the stored profile ID lies outside 0-255.
            Dim iProfileID As UHFFrequencyList.FrequencyProfileIDConstants = CType(CByte(Me.FrequencyProfileID), UHFFrequencyList.FrequencyProfileIDConstants)
            Dim iListeningTime As Integer = Me.FrequencyListeningTime
            Dim iMaxAllocationTime As Integer = Me.FrequencyMaxAllocationTime
            Dim iIdleTime As Integer = Me.FrequencyIdleTime
            Dim iNumberOfFrequency As Integer = Me.NumberOfFrequency
            oList = New UHFFrequencyList(iProfileID, iListeningTime, iMaxAllocationTime, iIdleTime)
            Dim iFrequency As Integer
            Dim iRSSI As Integer
            ' Element counts come from the default indexer; 0 means the setting is not an array
            ' here.
            Dim iFrequencyCount As Integer = Me(UHFSettingsConstants.UHF_FIRST_FREQUENCY)
            Dim iRSSICount As Integer = Me(UHFSettingsConstants.UHF_FREQUENCY_RSSI)
            ' The stored count is trusted only up to the frequency array's capacity: a count of 12
            ' with an 8-element array yields 8 entries.
            If iNumberOfFrequency > iFrequencyCount Then
                iNumberOfFrequency = iFrequencyCount
            End If
            ' A non-array RSSI setting holds one threshold, which every entry in the list shares.
            If iRSSICount = 0 Then
                iRSSI = Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_RSSI)
            End If
            For iCount As Integer = 0 To iNumberOfFrequency - 1
                iFrequency = Me.SettingInteger(UHFSettingsConstants.UHF_FIRST_FREQUENCY, iCount)
                If iRSSICount > 0 Then
                    iRSSI = Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_RSSI, iCount)
                End If
                ' / is floating-point division, so a stored 902750 becomes 902.75 in the list.
                oList.Add(New UHFFrequency(iFrequency / 1000, iRSSI))
            Next
            Return oList
        End Get
        Set(ByVal Value As UHFFrequencyList)
            ' Writes the list back; Value must not be Nothing, because its Count is read straight
            ' away.
            Dim iFrequencyCount As Integer = Me(UHFSettingsConstants.UHF_FIRST_FREQUENCY)
            Dim iRSSICount As Integer = Me(UHFSettingsConstants.UHF_FREQUENCY_RSSI)
            Dim iNumberOfFrequency As Integer
            With Value
                iNumberOfFrequency = .Count
                ' Entries beyond the frequency array's capacity are dropped, and the stored count
                ' is the number actually written.
                If iNumberOfFrequency > iFrequencyCount Then
                    iNumberOfFrequency = iFrequencyCount
                End If
                ' CByte throws OverflowException for a ProfileID outside 0-255, before any setting
                ' has been written.
                Me.FrequencyProfileID = CByte(.ProfileID)
                Me.FrequencyListeningTime = .ListeningTime
                Me.FrequencyMaxAllocationTime = .MaxAllocationTime
                Me.FrequencyIdleTime = .IdleTime
                Me.NumberOfFrequency = iNumberOfFrequency
                If iNumberOfFrequency > 0 Then
                    For iCount As Integer = 0 To iNumberOfFrequency - 1
                        With Value(iCount)
                            ' CInt rounds to nearest with halves to even: 915.25 is stored as
                            ' 915250.
                            Me.SettingInteger(UHFSettingsConstants.UHF_FIRST_FREQUENCY, iCount) = CInt(.FrequencyMHz * 1000)
                            ' When RSSI is not an array its count is 0, so only the first entry's
                            ' threshold is written, into the single shared value that the getter
                            ' reads.
                            If iCount <= iRSSICount Then
                                Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_RSSI, iCount) = .RSSIThreshHold
                            End If
                        End With
                    Next
                End If
            End With
        End Set
    End Property
    ''' <summary>
    ''' Profile, timing and count settings form the scalar header that FrequencyList reads and
    ''' writes together with the arrays.
    ''' </summary>
    Public Overridable Property FrequencyProfileID() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_PROFILE_ID)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_PROFILE_ID) = Value
        End Set
    End Property
    Public Overridable Property FrequencyIdleTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_IDLE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_IDLE) = Value
        End Set
    End Property
    Public Overridable Property FrequencyListeningTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_LISTEN_TIME)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_LISTEN_TIME) = Value
        End Set
    End Property
    Public Overridable Property FrequencyMaxAllocationTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_MAX_ALLOCATION)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_FREQUENCY_MAX_ALLOCATION) = Value
        End Set
    End Property
    Public Overridable Property NumberOfFrequency() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.UHF_NUMBER_OF_FREQUENCY)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.UHF_NUMBER_OF_FREQUENCY) = Value
        End Set
    End Property
    Public Overridable Property GEN2BeginQ() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_BEGIN_Q)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_BEGIN_Q) = Value
        End Set
    End Property
    Public Overridable Property GEN2LinkFrequency() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_LINK_FREQUENCY)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_LINK_FREQUENCY) = Value
        End Set
    End Property
    Public Overridable Property GEN2RxDecode() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_RX_DECODE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_RX_DECODE) = Value
        End Set
    End Property
    Public Overridable Property GEN2Session() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_SESSION)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_SESSION) = Value
        End Set
    End Property
    Public Overridable Property GEN2Trext() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.GEN2_TREXT)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.GEN2_TREXT) = Value
        End Set
    End Property
    Public Overridable Property ScanTagMode() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_MODE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_MODE) = Value
        End Set
    End Property
    Public Overridable Property ScanTagTimeout() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_TIMEOUT)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_TIMEOUT) = Value
        End Set
    End Property
    Public Overridable Property ScanTagDetectableType() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_DETECTABLE_TYPE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.SCAN_TAG_DETECTABLE_TYPE) = Value
        End Set
    End Property
    ''' <summary>
    ''' Raw bytes of the security code at the setting's declared length; assigning Nothing leaves
    ''' the stored code unchanged.
    ''' </summary>
    Public Overridable Property SecurityCode() As Byte()
        Get
            Return Me.SettingBytes(UHFSettingsConstants.SECURITY_CODE)
        End Get
        Set(ByVal Value As Byte())
            Me.SettingBytes(UHFSettingsConstants.SECURITY_CODE) = Value
        End Set
    End Property
    Public Overridable Property SecurityCodeHex() As String
        Get
            Dim szResult As String = Nothing
            Dim oBytes As Byte() = Me.SecurityCode
            If Not oBytes Is Nothing Then
                ' BitConverter.ToString yields "AB-01"; removing the dashes gives "AB01".
                szResult = System.BitConverter.ToString(oBytes).Replace("-", "")
            End If
            Return szResult
        End Get
        Set(ByVal Value As String)
            ' Invalid or empty hex yields Nothing, which the byte setter ignores, so the stored
            ' code stays as it was; a valid result is padded or cut to the declared length.
            Me.SecurityCode = Me.HexToBytes(Value)
        End Set
    End Property
    Public Overridable Property SecurityCodeText() As String
        Get
            Dim szResult As String = Nothing
            Dim oBytes As Byte() = Me.SecurityCode
            If Not oBytes Is Nothing Then
                ' Decodes with the system default encoding, the same one the setter uses; zero
                ' bytes padded in on write come back as NUL characters.
                szResult = System.Text.Encoding.Default.GetString(oBytes)
            End If
            Return szResult
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                ' Nothing is passed through, and the byte setter treats it as no write.
                Me.SecurityCode = Nothing
            Else
                Me.SecurityCode = System.Text.Encoding.Default.GetBytes(Value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read through the 64-bit accessor, so up to eight register bytes form the number.
    ''' </summary>
    Public Overridable Property SerialNumber() As Long
        Get
            Return Me.SettingLong(UHFSettingsConstants.DEVICE_SERIAL_NUMBER)
        End Get
        Set(ByVal Value As Long)
            Me.SettingLong(UHFSettingsConstants.DEVICE_SERIAL_NUMBER) = Value
        End Set
    End Property
    ''' <summary>
    ''' Antenna order is packed as two 4-bit entries per byte across two settings; the getter
    ''' unpacks each byte high nibble first, giving one entry per result byte.
    ''' </summary>
    Public Overridable Property ScanAntennas() As Byte()
        Get
            ' Fixed order: entries from the 1To4 setting come before those from the 5To8 setting.
            Dim oSettings As UHFSettingsConstants() = {UHFSettingsConstants.SCAN_ANTENNA_1To4_SEQUENCE, UHFSettingsConstants.SCAN_ANTENNA_5To8_SEQUENCE}
            Dim oResult As Byte() = Nothing
            Dim oBytes As Byte()
            Dim iOffset As Integer = 0
            For iSetting As Integer = 0 To 1
                oBytes = Me.SettingBytes(oSettings(iSetting))
                If Not oBytes Is Nothing Then
                    ' Grows the result by two entries per source byte; a setting that reads
                    ' Nothing contributes nothing, and the result is Nothing if both do.
                    ReDim Preserve oResult(0 To iOffset + (oBytes.Length << 1) - 1)
                    For iCount As Integer = 0 To oBytes.Length - 1
                        ' Byte &H21 unpacks to entries 2, then 1.
                        oResult(iOffset) = CByte((oBytes(iCount) >> 4) And &HF)
                        iOffset += 1
                        oResult(iOffset) = CByte(oBytes(iCount) And &HF)
                        iOffset += 1
                    Next
                    oBytes = Nothing
                End If
            Next
            Return oResult
        End Get
        Set(ByVal Value As Byte())
            ' Packs entries back into the bytes currently stored, so the setting lengths decide
            ' how many entries fit; empty or Nothing input writes nothing.
            If (Not Value Is Nothing) AndAlso (Value.Length > 0) Then
                Dim oSettings As UHFSettingsConstants() = {UHFSettingsConstants.SCAN_ANTENNA_1To4_SEQUENCE, UHFSettingsConstants.SCAN_ANTENNA_5To8_SEQUENCE}
                Dim oBytes As Byte()
                Dim iPos As Integer = 0
                For iSetting As Integer = 0 To 1
                    oBytes = Me.SettingBytes(oSettings(iSetting))
                    ' A setting that reads Nothing, such as one not defined for this device, ends
                    ' packing.
                    If oBytes Is Nothing Then
                        Exit For
                    End If
                    For iCount As Integer = 0 To oBytes.Length - 1
                        If iPos >= Value.Length Then
                            Exit For
                        End If
                        ' Only the low four bits of each entry are used: entries 1 then 2 give
                        ' &H12, while an odd final entry replaces only the high nibble and keeps
                        ' the stored low one.
                        oBytes(iCount) = CByte(((Value(iPos) << 4) And &HF0) Or (oBytes(iCount) And &HF))
                        iPos += 1
                        If iPos >= Value.Length Then
                            Exit For
                        End If
                        oBytes(iCount) = CByte((Value(iPos) And &HF) Or (oBytes(iCount) And &HF0))
                        iPos += 1
                    Next
                    ' Each setting is written back whole, even when only part of it changed.
                    Me.SettingBytes(oSettings(iSetting)) = oBytes
                    oBytes = Nothing
                    If iPos >= Value.Length Then
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property
    Public Overridable Property RepeatInterval() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.REPEAT_INTERVAL)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.REPEAT_INTERVAL) = Value
        End Set
    End Property
    Public Overridable Property TimeToRemove() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TIME_TO_REMOVE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TIME_TO_REMOVE) = Value
        End Set
    End Property
    Public Overridable Property OutputInterface() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_INTERFACE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_INTERFACE) = Value
        End Set
    End Property
    Public Overridable Property OutputWiegandStartBit() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_START_BIT)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_START_BIT) = Value
        End Set
    End Property
    Public Overridable Property OutputWiegandBits() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_BITS)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_WIEGAND_BITS) = Value
        End Set
    End Property
    Public Overridable Property OutputEPCHalfByteStart() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_START)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_START) = Value
        End Set
    End Property
    Public Overridable Property OutputEPCHalfByteLength() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_LENGTH)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.OUTPUT_EPC_HALF_BYTE_LENGTH) = Value
        End Set
    End Property
    Public Overridable Property HoppingDelayTime() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.HOPPING_DELAY_TIME)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.HOPPING_DELAY_TIME) = Value
        End Set
    End Property
    ''' <summary>
    ''' Raw bytes whose size and order come entirely from the device enum's attributes for this
    ''' member.
    ''' </summary>
    Public Overridable Property GPIOConfigures() As Byte()
        Get
            Return Me.SettingBytes(UHFSettingsConstants.GPIO_CONFIGURES)
        End Get
        Set(ByVal Value As Byte())
            Me.SettingBytes(UHFSettingsConstants.GPIO_CONFIGURES) = Value
        End Set
    End Property
    Public Overridable Property TriggerASource() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TRIGGER_A_SOURCE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TRIGGER_A_SOURCE) = Value
        End Set
    End Property
    Public Overridable Property TriggerBSource() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.TRIGGER_B_SOURCE)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.TRIGGER_B_SOURCE) = Value
        End Set
    End Property
    Public Overridable Property DeviceEventMask() As Integer
        Get
            Return Me.SettingInteger(UHFSettingsConstants.DEVICE_EVENT_MASK)
        End Get
        Set(ByVal Value As Integer)
            Me.SettingInteger(UHFSettingsConstants.DEVICE_EVENT_MASK) = Value
        End Set
    End Property
    Public Enum LinkFrequencyConstants As Byte
        LF40KHZ = &H0
        LF80KHZ = &H3
        LF160KHZ = &H6
        LF213K3HZ = &H8
        LF256KHZ = &H9
        ''' <summary>
        ''' As with Miller2_DEFAULT in RxDecodeConstants, this _DEFAULT member uses &amp;HFF, the
        ''' same number as DEFAULT_VALUE, rather than a code in the sequence of the others.
        ''' </summary>
        LF256KHZ_DEFAULT = &HFF
        LF320KHZ = &HC
        LF640KHZ = &HF
    End Enum
    Public Enum RxDecodeConstants As Byte
        FM0 = &H0
        Miller2 = &H1
        Miller2_DEFAULT = &HFF
        Miller4 = &H2
        Miller8 = &H3
    End Enum
    Public Enum SessionConstants As Byte
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum
    ''' <summary>
    ''' Two naming sets share the same three codes: UnSel, Sel and Exchange_UnSel_Sel equal A, B and
    ''' Exchange_A_B, so turning a value back into a name can yield either set.
    ''' </summary>
    Public Enum TargetConstants As Byte
        A = &H0
        B = &H1
        Exchange_A_B = &H2

        UnSel = &H0
        Sel = &H1
        Exchange_UnSel_Sel = &H2
    End Enum
    ''' <summary>
    ''' Device-independent setting names. Only the names matter to the addressing code: each is
    ''' looked up by name in DeviceSettingsType, and that enum's value, not the value here, is the
    ''' address.
    ''' </summary>
    Public Enum UHFSettingsConstants
        ''' <summary>
        ''' Explicitly -1, so the members that follow are numbered from 0.
        ''' </summary>
        UNDEFINE = -1
        DEVICE_ADDRESS
        ACTIVE_MODE
        SECURITY_CODE
        TAG_EVENT_TYPE
        DEVICE_EVENT_MASK
        BAUDRATE
        OUTPUT_INTERFACE
        OUTPUT_WIEGAND_START_BIT
        OUTPUT_WIEGAND_BITS
        OUTPUT_EPC_HALF_BYTE_START
        OUTPUT_EPC_HALF_BYTE_LENGTH
        RF_POWER
        RF_SENSITIVITY
        TIME_TO_REMOVE
        REPEAT_INTERVAL
        HOPPING_DELAY_TIME
        GEN2_RX_DECODE
        GEN2_SESSION
        GEN2_LINK_FREQUENCY
        GEN2_TREXT
        GEN2_BEGIN_Q
        SCAN_ANTENNA_1To4_SEQUENCE
        SCAN_ANTENNA_5To8_SEQUENCE
        SCAN_TAG_MODE
        SCAN_TAG_TIMEOUT
        SCAN_TAG_DETECTABLE_TYPE

        UHF_FREQUENCY_PROFILE_ID
        UHF_NUMBER_OF_FREQUENCY
        UHF_FREQUENCY_LISTEN_TIME
        UHF_FREQUENCY_MAX_ALLOCATION
        UHF_FREQUENCY_IDLE
        UHF_FREQUENCY_RSSI
        UHF_FIRST_FREQUENCY
        TRIGGER_A_SOURCE
        TRIGGER_B_SOURCE
        DEVICE_SERIAL_NUMBER
        GPIO_CONFIGURES
    End Enum
    ''' <summary>
    ''' Converter attached to a device enum member as an attribute: ToValue turns a stored
    ''' (original) number into the value callers see, and ToOriginal reverses it. [Byte] uses the
    ''' Byte overloads, [Short] and [Integer] use the Integer ones, and [Long] uses the Long ones.
    ''' </summary>
    Public MustInherit Class ValueConverterBase
        Inherits Attribute
        Public MustOverride Function ToValue(ByVal Original As Byte) As Byte
        Public MustOverride Function ToValue(ByVal Original As Integer) As Integer
        Public MustOverride Function ToValue(ByVal Original As Long) As Long
        Public MustOverride Function ToOriginal(ByVal Value As Byte) As Byte
        Public MustOverride Function ToOriginal(ByVal Value As Integer) As Integer
        Public MustOverride Function ToOriginal(ByVal Value As Long) As Long
    End Class
    ''' <summary>
    ''' Identity converter; UHFDeviceSetting falls back to one shared instance when a member carries
    ''' no converter attribute.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class BypassValueConverter
        Inherits ValueConverterBase
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Return Value
        End Function
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Return Original
        End Function
    End Class
    ''' <summary>
    ''' Treats the stored low byte as a signed 8-bit number: stored 200 is seen as -56, and -56 is
    ''' stored as 200.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SByteConverter
        Inherits ValueConverterBase
        ''' <summary>
        ''' Values 128-255 map to -128..-1 by subtracting 256.
        ''' </summary>
        Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer
            Dim iValue As Integer = CInt(bValue)
            If iValue > SByte.MaxValue Then
                iValue -= CInt(Byte.MaxValue) + 1
            End If
            Return iValue
        End Function
        ''' <summary>
        ''' Negative values get 256 added, then only the low eight bits are kept.
        ''' </summary>
        Private Shared Function IntegerToSByte(ByVal iValue As Integer) As Byte
            If iValue < 0 Then
                iValue += CInt(Byte.MaxValue) + 1
            End If
            Dim bValue As Byte
            Try
                bValue = CByte((iValue And Byte.MaxValue))
            Catch ex As Exception
            End Try
            Return bValue
        End Function
        ''' <summary>
        ''' The Byte overload converts and then masks back to a byte, so it returns its input
        ''' unchanged.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Return CByte(SByteToInteger(Original) And Byte.MaxValue)
        End Function
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            ' CByte accepts only 0-255 and throws OverflowException beyond it; a one-byte setting
            ' read as Integer is zero-padded and so always lies in that range.
            Return SByteToInteger(CByte(Original))
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Return SByteToInteger(CByte(Original))
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Return IntegerToSByte(Value)
        End Function
        ''' <summary>
        ''' Returns the stored form in 0-255: -56 becomes 200, and 300 keeps its low byte, 44.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Return IntegerToSByte(Value)
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Return IntegerToSByte(CInt(Value))
        End Function
    End Class
    ''' <summary>
    ''' One entry of a PairedValueConverter: Original is the stored number, Value is the number
    ''' callers see, and DisplayName is optional text.
    ''' </summary>
    <DebuggerNonUserCode(), _
    DebuggerDisplay("Value: {Value}, Original: {Original}, DisplayName: {DisplayName}")> _
    Public Class PairedValue
        Public ReadOnly DisplayName As String
        Public ReadOnly Original As Integer
        Public ReadOnly Value As Integer
        Public Sub New(ByVal iOriginal As Integer, ByVal iValue As Integer, ByVal szDisplayName As String)
            Me.DisplayName = szDisplayName
            Me.Original = iOriginal
            Me.Value = iValue
        End Sub
        Public Sub New(ByVal iOriginal As Integer, ByVal iValue As Integer)
            Me.New(iOriginal, iValue, Nothing)
        End Sub
        ''' <summary>
        ''' Falls back to the Value number as text when no display name was given.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim szText As String = Me.DisplayName
            If szText Is Nothing Then
                szText = CStr(Me.Value)
            End If
            Return szText
        End Function
    End Class
    ''' <summary>
    ''' List of PairedValue entries; the debugger display shows the count and the comma-joined
    ''' display names.
    ''' </summary>
    <DebuggerDisplay("Count: {Count}, Config: {Description}")> _
    Public Class PairedValueList
        Inherits System.Collections.Generic.List(Of UHFDeviceSettingsBase.PairedValue)
        ''' <summary>
        ''' Copy of the entries as an array, or Nothing when the list is empty; changing the array
        ''' does not change the list.
        ''' </summary>
        Public ReadOnly Property Item() As UHFDeviceSettingsBase.PairedValue()
            Get
                Dim oArray As UHFDeviceSettingsBase.PairedValue() = Nothing
                If Me.Count > 0 Then
                    ReDim oArray(0 To Me.Count - 1)
                    Me.CopyTo(oArray)
                End If
                Return oArray
            End Get
        End Property
        ''' <summary>
        ''' Display names joined with commas in list order; an entry without a name leaves an empty
        ''' slot between commas.
        ''' </summary>
        Public ReadOnly Property Description() As Object
            Get
                Dim szDescription As String = Nothing
                Dim oItem As UHFDeviceSettingsBase.PairedValue
                For iCount As Integer = 0 To Me.Count - 1
                    oItem = Me(iCount)
                    szDescription += ("," & oItem.DisplayName)
                    oItem = Nothing
                Next
                ' Each name was appended with a leading comma, so dropping the first character
                ' removes the extra one: ",Low,High" becomes "Low,High".
                szDescription = Mid$(szDescription, 2)
                Return szDescription
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Converter backed by a table of original/value pairs; numbers not in the table pass through
    ''' unchanged.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class PairedValueConverter
        Inherits ValueConverterBase
        Public ReadOnly Items As UHFDeviceSettingsBase.PairedValueList
        ''' <summary>
        ''' Sorts the array in place by Value, ascending, using pairwise swaps. This makes Default
        ''' the entry with the smallest Value and decides which entry a search finds first when two
        ''' share a Value or an Original.
        ''' </summary>
        Private Function SortItems(ByVal oItems As UHFDeviceSettingsBase.PairedValue()) As UHFDeviceSettingsBase.PairedValue()
            If Not oItems Is Nothing Then
                Dim oTemp As UHFDeviceSettingsBase.PairedValue
                For i1 As Integer = 0 To (oItems.Length - 2)
                    For i2 As Integer = (i1 + 1) To (oItems.Length - 1)
                        If (oItems(i1).Value > oItems(i2).Value) Then
                            oTemp = oItems(i1)
                            oItems(i1) = oItems(i2)
                            oItems(i2) = oTemp
                        End If
                    Next
                Next
            End If
            Return oItems
        End Function
        ''' <summary>
        ''' Called with no arguments, the ParamArray is an empty array, giving an empty Items list;
        ''' only an explicit Nothing leaves Items as Nothing.
        ''' </summary>
        Public Sub New(ByVal ParamArray oItems As UHFDeviceSettingsBase.PairedValue())
            If Not oItems Is Nothing Then
                Me.Items = New UHFDeviceSettingsBase.PairedValueList
                Me.Items.AddRange(SortItems(oItems))
            Else
                Me.Items = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Parses entries of the form original=value[:name] separated by szDelimiter; for example
        ''' "0=10:Low,1=20:High" gives (0, 10, Low) and (1, 20, High).
        ''' </summary>
        Public Sub New(ByVal szPairedValueList As String, ByVal szDelimiter As String)
            Dim oItems As UHFDeviceSettingsBase.PairedValue() = Nothing
            ' Text with no "=" at all leaves Items as Nothing, so the converter then passes every
            ' number through.
            If (Not szPairedValueList Is Nothing) AndAlso _
                    (InStr(szPairedValueList, "=") > 0) Then
                Dim oValueList As String() = Split(szPairedValueList, szDelimiter)
                Dim iLength As Integer = (oValueList.Length - 1)
                ReDim oItems(0 To iLength)
                Dim iCount As Integer = 0
                Dim iPos As Integer
                Dim iValue As Integer
                Dim iOriginal As Integer
                Dim szValue As String
                Dim szDisplayName As String
                For Each szItem As String In oValueList
                    szValue = szItem
                    szDisplayName = Nothing
                    iValue = 0
                    iOriginal = 0
                    iPos = InStr(szValue, "=")
                    ' Entries without "=", or with nothing before it, are skipped rather than
                    ' treated as errors.
                    If (iPos > 1) Then
                        Try
                            iOriginal = CInt(Mid$(szValue, 1, iPos - 1).Trim())
                            szValue = Mid$(szValue, iPos + 1).Trim()
                            iPos = InStr(szValue, ":")
                            If (iPos > 0) Then
                                szDisplayName = Mid$(szValue, iPos + 1).Trim()
                                szValue = Mid$(szValue, 1, iPos - 1).Trim()
                            End If
                            iValue = CInt(szValue)
                        Catch ex As Exception
                            ' The first entry whose numbers do not parse ends parsing; entries
                            ' before it are kept and the rest are dropped.
                            Exit For
                        End Try
                        oItems.SetValue(New UHFDeviceSettingsBase.PairedValue(iOriginal, iValue, szDisplayName), iCount)
                        iCount += 1
                    End If
                Next
                ' Shrinks the array to the entries actually parsed; if none were parsed it becomes
                ' empty, and Items ends up as an empty list.
                If (iCount <> oItems.Length) Then
                    ReDim Preserve oItems(0 To iCount - 1)
                End If
            End If
            If Not oItems Is Nothing Then
                Me.Items = New UHFDeviceSettingsBase.PairedValueList
                Me.Items.AddRange(SortItems(oItems))
            Else
                Me.Items = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Comma-delimited form of the parsing constructor.
        ''' </summary>
        Public Sub New(ByVal szValueList As String)
            Me.New(szValueList, ",")
        End Sub
        ''' <summary>
        ''' Entry with the smallest Value after sorting, or Nothing when there are no entries.
        ''' </summary>
        Public ReadOnly Property [Default]() As UHFDeviceSettingsBase.PairedValue
            Get
                Dim oItem As UHFDeviceSettingsBase.PairedValue = Nothing
                If Not Me.Items Is Nothing Then
                    If Me.Items.Count > 0 Then
                        oItem = Me.Items(0)
                    End If
                End If
                Return oItem
            End Get
        End Property
        ''' <summary>
        ''' Linear search that returns the first match in sorted order, or Nothing.
        ''' </summary>
        Protected Function FindItemByValue(ByVal iValue As Integer) As UHFDeviceSettingsBase.PairedValue
            Dim oResultItem As UHFDeviceSettingsBase.PairedValue = Nothing
            If Not Me.Items Is Nothing Then
                If Me.Items.Count > 0 Then
                    For Each oItem As UHFDeviceSettingsBase.PairedValue In Me.Items
                        If oItem.Value = iValue Then
                            oResultItem = oItem
                            Exit For
                        End If
                    Next
                End If
            End If
            Return oResultItem
        End Function
        Protected Function FindItemByOriginal(ByVal iOriginal As Integer) As UHFDeviceSettingsBase.PairedValue
            Dim oResultItem As UHFDeviceSettingsBase.PairedValue = Nothing
            If Not Me.Items Is Nothing Then
                If Me.Items.Count > 0 Then
                    For Each oItem As UHFDeviceSettingsBase.PairedValue In Me.Items
                        If oItem.Original = iOriginal Then
                            oResultItem = oItem
                            Exit For
                        End If
                    Next
                End If
            End If
            Return oResultItem
        End Function
        ''' <summary>
        ''' The Byte and Long overloads delegate to the Integer mapping and keep only the low eight
        ''' bits; for Long, an unmatched 300 comes back as 44.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            Return CByte(Me.ToOriginal(CInt(Value)) And Byte.MaxValue)
        End Function
        ''' <summary>
        ''' Maps a caller value to its stored original: with the example table, 20 becomes 1 and an
        ''' unknown 25 stays 25.
        ''' </summary>
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Dim iResult As Integer = Value
            Dim oItem As UHFDeviceSettingsBase.PairedValue = Me.FindItemByValue(Value)
            If Not oItem Is Nothing Then
                iResult = oItem.Original
            End If
            Return iResult
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Return (Me.ToOriginal(CInt(Value)) And Byte.MaxValue)
        End Function
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            Return CByte(Me.ToValue(CInt(Original)) And Byte.MaxValue)
        End Function
        ''' <summary>
        ''' Reverse mapping: with the example table, stored 0 becomes 10, and an unknown original is
        ''' returned as is.
        ''' </summary>
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Dim iResult As Integer = Original
            Dim oItem As UHFDeviceSettingsBase.PairedValue = Me.FindItemByOriginal(Original)
            If Not oItem Is Nothing Then
                iResult = oItem.Value
            End If
            Return iResult
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Return (Me.ToValue(CInt(Original)) And Byte.MaxValue)
        End Function
    End Class
    ''' <summary>
    ''' Scales by a fixed step, where stored = value / step and value = stored × step. With step 5,
    ''' value 25 is stored as 5 and read back as 25.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class StepValueConverter
        Inherits ValueConverterBase
        Public ReadOnly StepValue As Integer
        Public Sub New(ByVal iStepValue As Integer)
            ' A zero step becomes 1, so division cannot fail; negative steps are kept.
            If iStepValue = 0 Then
                iStepValue = 1
            End If
            Me.StepValue = iStepValue
        End Sub
        Public Overrides Function ToOriginal(ByVal Value As Byte) As Byte
            ' / yields a Double, and CByte, CInt and CLng round to nearest with halves to even:
            ' with step 5, value 12 stores 2 and value 13 stores 3.
            Value = CByte(Value / Me.StepValue)
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Integer) As Integer
            Value = CInt(Value / Me.StepValue)
            Return Value
        End Function
        Public Overrides Function ToOriginal(ByVal Value As Long) As Long
            Value = CLng(Value / Me.StepValue)
            Return Value
        End Function
        Public Overrides Function ToValue(ByVal Original As Byte) As Byte
            ' CByte throws OverflowException when the product exceeds 255, for example stored 60
            ' with step 5.
            Original = CByte(Original * Me.StepValue)
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Integer) As Integer
            Original = (Original * Me.StepValue)
            Return Original
        End Function
        Public Overrides Function ToValue(ByVal Original As Long) As Long
            Original = (Original * Me.StepValue)
            Return Original
        End Function
    End Class
    ''' <summary>
    ''' Layout and limits of one setting, placed on its device enum member: Length in bytes, byte
    ''' order, a MinValue..MaxValue range that the typed accessors check, and the DefaultValue they
    ''' use in place of out-of-range numbers.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SettingValueInfo
        Inherits Attribute
        Public ReadOnly Length As Integer
        Public ReadOnly DefaultValue As Long
        Public ReadOnly MaxValue As Long
        Public ReadOnly MinValue As Long
        Public ReadOnly IsBigEndian As Boolean
        Public ReadOnly IsReadOnly As Boolean
        Public Sub New(ByVal iLength As Integer, ByVal lDefaultValue As Long, _
                ByVal lMinValue As Long, ByVal lMaxValue As Long, ByVal bIsReadOnly As Boolean, _
                ByVal bIsBigEndian As Boolean)
            ' Settings of one byte or less cannot be big-endian; a negative length becomes 1,
            ' while 0 stays 0, which is the length undefined settings get.
            If iLength <= 1 Then
                If iLength < 0 Then
                    iLength = 1
                End If
                bIsBigEndian = False
            End If
            ' The default is clamped into the range: a default of 50 with range 0..10 becomes 10.
            If lDefaultValue > lMaxValue Then
                lDefaultValue = lMaxValue
            ElseIf lDefaultValue < lMinValue Then
                lDefaultValue = lMinValue
            End If
            Me.Length = iLength
            Me.MaxValue = lMaxValue
            Me.MinValue = lMinValue
            Me.DefaultValue = lDefaultValue
            Me.IsBigEndian = bIsBigEndian
            Me.IsReadOnly = bIsReadOnly
        End Sub
        ''' <summary>
        ''' This form and the length-only form default to big-endian; one-byte settings are still
        ''' forced to little-endian by the main constructor.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer, ByVal lDefaultValue As Long, _
                ByVal lMinValue As Long, ByVal lMaxValue As Long)
            Me.New( _
                iLength, lDefaultValue, lMinValue, lMaxValue, _
                False, True)
        End Sub
        ''' <summary>
        ''' No range limits and a default of -1.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer)
            Me.New( _
                iLength, -1, Long.MinValue, Long.MaxValue, _
                False, True)
        End Sub
        Public Sub New(ByVal iLength As Integer, ByVal bIsBigEndian As Boolean)
            Me.New( _
                iLength, -1, Long.MinValue, Long.MaxValue, _
                False, bIsBigEndian)
        End Sub
    End Class
    ''' <summary>
    ''' Variant that sets IsReadOnly to True and uses big-endian order.
    ''' </summary>
    Public Class SettingReadOnlyValueInfo
        Inherits SettingValueInfo
        Public Sub New(ByVal iLength As Integer, ByVal lDefaultValue As Long, _
                ByVal lMinValue As Long, ByVal lMaxValue As Long)
            MyBase.New( _
                iLength, lDefaultValue, lMinValue, lMaxValue, _
                True, True)
        End Sub
        ''' <summary>
        ''' A minimum of 0 makes the default of -1 clamp to 0.
        ''' </summary>
        Public Sub New(ByVal iLength As Integer)
            MyBase.New( _
                iLength, -1, 0, Long.MaxValue, _
                True, True)
        End Sub
    End Class
    ''' <summary>
    ''' Lists further addresses whose bytes are joined to the setting's own; each address
    ''' contributes Length bytes, in the listed order.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SettingMergeInfo
        Inherits Attribute
        Private ReadOnly MergeAddressList As System.Collections.Generic.List(Of Integer)
        Public Sub New(ByVal ParamArray iAddresses As Integer())
            Dim oItemList As System.Collections.Generic.List(Of Integer)
            If Not iAddresses Is Nothing Then
                oItemList = New System.Collections.Generic.List(Of Integer)
                oItemList.AddRange(iAddresses)
            Else
                oItemList = Nothing
            End If
            Me.MergeAddressList = oItemList
        End Sub
        ''' <summary>
        ''' Counts the setting's own address too, so two merge addresses give 3; no addresses give
        ''' 0.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Dim iCount As Integer
                If Not Me.MergeAddressList Is Nothing Then
                    iCount = Me.MergeAddressList.Count
                    If (iCount > 0) Then
                        iCount = (iCount + 1)
                    End If
                End If
                Return iCount
            End Get
        End Property
        ''' <summary>
        ''' Returns offsets relative to iBaseAddress, starting with 0 for the base itself: base 10
        ''' with merge addresses 20 and 30 gives {0, 10, 20}. Returns Nothing when there are no
        ''' merge addresses.
        ''' </summary>
        Public Function GetAddressList(ByVal iBaseAddress As Integer) As System.Collections.Generic.List(Of Integer)
            Dim oItemList As System.Collections.Generic.List(Of Integer) = Nothing
            If ((Not Me.MergeAddressList Is Nothing) AndAlso (Me.MergeAddressList.Count > 0)) Then
                Dim iValue As Integer
                oItemList = New System.Collections.Generic.List(Of Integer)
                oItemList.Add(0)
                For Each iItem As Integer In Me.MergeAddressList
                    iValue = (iItem - iBaseAddress)
                    oItemList.Add(iValue)
                Next
            End If
            Return oItemList
        End Function
    End Class
    ''' <summary>
    ''' Marks a setting as Count consecutive elements; NextOffset is the address step between
    ''' elements when it is at least Length, and otherwise elements are packed Length apart.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class SettingArrayInfo
        Inherits Attribute
        Public ReadOnly Count As Integer
        Public ReadOnly NextOffset As Integer
        Public Sub New(ByVal iCount As Integer)
            Me.Count = iCount
            Me.NextOffset = 0
        End Sub
        Public Sub New(ByVal iCount As Integer, ByVal iNextOffset As Integer)
            Me.Count = iCount
            Me.NextOffset = iNextOffset
        End Sub
    End Class
    ''' <summary>
    ''' Resolves one UHFSettingsConstants member against the device enum and reads or writes its
    ''' value through the shared DataSource. UHFDeviceSettingsBase builds a new one for each
    ''' property access.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Protected Class UHFDeviceSetting
        Public ReadOnly UHFDeviceSettings As UHFDeviceSettingsBase
        Public ReadOnly ValueInfo As UHFDeviceSettingsBase.SettingValueInfo
        Public ReadOnly SettingValue As Integer
        Public ReadOnly IsDefined As Boolean
        Private ReadOnly DataSource As DeviceDataSource
        Protected ReadOnly ArrayInfo As UHFDeviceSettingsBase.SettingArrayInfo
        Protected ReadOnly MergeInfo As UHFDeviceSettingsBase.SettingMergeInfo
        Protected ReadOnly ValueConverter As UHFDeviceSettingsBase.ValueConverterBase
        ''' <summary>
        ''' One identity converter, used by every descriptor whose member has no converter
        ''' attribute.
        ''' </summary>
        Private Shared m_oBypassValueConverter As New UHFDeviceSettingsBase.BypassValueConverter
        ''' <summary>
        ''' Attribute lookup is skipped for undefined settings, which get Length 0, no array or
        ''' merge info, the identity converter and address -1; their reads then give 0 or Nothing,
        ''' and their writes are dropped.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Public Sub New(ByVal oUHFDeviceSettings As UHFDeviceSettingsBase, ByVal iValue As UHFSettingsConstants)
            Me.UHFDeviceSettings = oUHFDeviceSettings
            Me.DataSource = oUHFDeviceSettings.DataSource
            ' Translation by name: the resulting number is the device-specific address, or -1 when
            ' the device enum has no member of that name.
            Me.SettingValue = Me.ToDeviceSettingValue(iValue)
            Dim oEnumCustomAttribute As New EnumCustomAttribute(oUHFDeviceSettings.DeviceSettingsType, Me.SettingValue)
            Me.IsDefined = oEnumCustomAttribute.IsDefined
            Dim oSettingValueInfo As UHFDeviceSettingsBase.SettingValueInfo = oEnumCustomAttribute.GetCustomAttribute(Of UHFDeviceSettingsBase.SettingValueInfo)()
            ' A defined member without SettingValueInfo defaults to one byte with no range limits
            ' and a default of -1.
            If oSettingValueInfo Is Nothing Then
                If Me.IsDefined Then
                    oSettingValueInfo = New UHFDeviceSettingsBase.SettingValueInfo(1)
                Else
                    oSettingValueInfo = New UHFDeviceSettingsBase.SettingValueInfo(0)
                End If
            End If
            Me.ValueInfo = oSettingValueInfo
            Dim oValueConverter As UHFDeviceSettingsBase.ValueConverterBase
            If Me.IsDefined Then
                Me.ArrayInfo = oEnumCustomAttribute.GetCustomAttribute(Of UHFDeviceSettingsBase.SettingArrayInfo)()
                Me.MergeInfo = oEnumCustomAttribute.GetCustomAttribute(Of UHFDeviceSettingsBase.SettingMergeInfo)()
                oValueConverter = oEnumCustomAttribute.GetCustomAttribute(Of UHFDeviceSettingsBase.ValueConverterBase)()
            Else
                Me.ArrayInfo = Nothing
                Me.MergeInfo = Nothing
                oValueConverter = Nothing
            End If
            If oValueConverter Is Nothing Then
                oValueConverter = m_oBypassValueConverter
            End If
            Me.ValueConverter = oValueConverter
        End Sub
        ''' <summary>
        ''' Name-based mapping; any failure, such as a number that has no name in UHFSettingsType,
        ''' yields -1 instead of an exception.
        ''' </summary>
        Private Function ToDeviceSettingValue(ByVal iSetting As UHFSettingsConstants) As Integer
            Dim iResult As Integer = -1
            Try
                Dim oEnumType As System.Type = Me.UHFDeviceSettings.DeviceSettingsType
                Dim szSetting As String = System.Enum.GetName(Me.UHFDeviceSettings.UHFSettingsType, iSetting)
                If System.Enum.IsDefined(oEnumType, szSetting) Then
                    iResult = CInt(System.Enum.Parse(oEnumType, szSetting))
                End If
            Catch ex As Exception
            End Try
            Return iResult
        End Function
        ''' <summary>
        ''' Pair table of the converter when it is a PairedValueConverter; Nothing otherwise.
        ''' </summary>
        Public ReadOnly Property PairedValues() As UHFDeviceSettingsBase.PairedValueList
            Get
                Dim oPairedValues As UHFDeviceSettingsBase.PairedValueList = Nothing
                If TypeOf (Me.ValueConverter) Is UHFDeviceSettingsBase.PairedValueConverter Then
                    oPairedValues = CType(Me.ValueConverter, UHFDeviceSettingsBase.PairedValueConverter).Items
                End If
                Return oPairedValues
            End Get
        End Property
        ''' <summary>
        ''' Turns an element index into an address. Index 0, a negative index, or a setting without
        ''' SettingArrayInfo gives the base address; an index at or past Count gives -1, which every
        ''' accessor treats as no such element.
        ''' </summary>
        Private Function getArrayOffset(ByVal Index As Integer) As Integer
            Dim iSettingValue As Integer = Me.SettingValue
            If (Index > 0) AndAlso Not Me.ArrayInfo Is Nothing Then
                With Me.ArrayInfo
                    If Index < .Count Then
                        Dim iDataLength As Integer = Me.ValueInfo.Length
                        ' Example with base 40 and Length 4: NextOffset 0 puts element 2 at 48,
                        ' while NextOffset 6 puts it at 52.
                        If .NextOffset < iDataLength Then
                            iSettingValue += (Index * iDataLength)
                        Else
                            iSettingValue += (Index * .NextOffset)
                        End If
                    Else
                        iSettingValue = -1
                    End If
                End With
            End If
            Return iSettingValue
        End Function
        ''' <summary>
        ''' Nothing unless the setting carries SettingMergeInfo with at least one address.
        ''' </summary>
        Private Function getMergeAddressList(ByVal iBaseAddress As Integer) As System.Collections.Generic.List(Of Integer)
            Dim oItemList As System.Collections.Generic.List(Of Integer)
            If Not Me.MergeInfo Is Nothing Then
                oItemList = Me.MergeInfo.GetAddressList(iBaseAddress)
            Else
                oItemList = Nothing
            End If
            Return oItemList
        End Function
        ''' <summary>
        ''' 0 for non-array settings; this is what the base class's default indexer returns.
        ''' </summary>
        Public ReadOnly Property SettingArrayCount() As Integer
            Get
                Dim iResult As Integer = 0
                If Not Me.ArrayInfo Is Nothing Then
                    iResult = Me.ArrayInfo.Count
                End If
                Return iResult
            End Get
        End Property
        ''' <summary>
        ''' Variable-length form: the setting's own length decides the size.
        ''' </summary>
        Default Public Property Bytes(ByVal iIndex As Integer) As Byte()
            Get
                Return Me.Bytes(iIndex, 0)
            End Get
            Set(ByVal Value As Byte())
                Me.Bytes(iIndex, 0) = Value
            End Set
        End Property
        ''' <summary>
        ''' An iFixLength above 0 forces the returned array to that many bytes, cut or zero-padded
        ''' after byte-order reversal; the setter ignores it and always writes the setting's own
        ''' length.
        ''' </summary>
        Default Public Property Bytes(ByVal iIndex As Integer, ByVal iFixLength As Integer) As Byte()
            Get
                Dim oResult As Byte() = Nothing
                Dim iSettingValue As Integer = Me.getArrayOffset(iIndex)
                If (iSettingValue <> -1) Then
                    Dim oAddressList As System.Collections.Generic.List(Of Integer) = Nothing
                    Dim iDataLength As Integer = Me.ValueInfo.Length
                    Dim oAddressItem As Integer
                    oAddressList = Me.getMergeAddressList(iSettingValue)
                    If Not oAddressList Is Nothing Then
                        Dim iAddressCount As Integer = oAddressList.Count
                        ' Each address supplies Length bytes: Length 2 with offsets {0, 10} reads
                        ' two bytes at the base and two at base+10 into a four-byte result.
                        Dim iNeed As Integer = iDataLength * iAddressCount
                        oResult = Nothing
                        ReDim oResult(0 To iNeed - 1)
                        Dim iOffset As Integer = 0
                        Dim iStep As Integer
                        For iCount As Integer = 0 To iAddressCount - 1
                            iStep = iNeed - iOffset
                            If iStep <= 0 Then
                                Exit For
                            ElseIf iStep > iDataLength Then
                                iStep = iDataLength
                            End If
                            oAddressItem = oAddressList(iCount)
                            Array.Copy(Me.DataSource.RegisterBytes(iSettingValue + oAddressItem, iStep), 0, oResult, iOffset, iStep)
                            iOffset += iStep
                        Next
                    Else
                        ' Single-address read of exactly Length bytes.
                        oResult = Me.DataSource.RegisterBytes(iSettingValue, iDataLength)
                    End If
                    ' Big-endian settings are stored most significant byte first; reversing them
                    ' gives BitConverter the least significant byte first on a little-endian host.
                    If (Not oResult Is Nothing) AndAlso Me.ValueInfo.IsBigEndian Then
                        Array.Reverse(oResult)
                    End If
                End If
                ' For an invalid address oResult is still Nothing here, so a fixed-length read
                ' yields zeros.
                If (iFixLength > 0) Then
                    If Not oResult Is Nothing Then
                        If (oResult.Length <> iFixLength) Then
                            ReDim Preserve oResult(0 To iFixLength - 1)
                        End If
                    Else
                        ReDim oResult(0 To iFixLength - 1)
                    End If
                End If
                Return oResult
            End Get
            Set(ByVal Value As Byte())
                Dim oAddressList As System.Collections.Generic.List(Of Integer) = Nothing
                Dim iSettingValue As Integer = getArrayOffset(iIndex)
                ' Nothing, or an invalid element address, makes the write a no-op.
                If (Not Value Is Nothing) AndAlso (iSettingValue <> -1) Then
                    Dim iDataLength As Integer = Me.ValueInfo.Length
                    Dim iMergeCount As Integer
                    Dim iValueLength As Integer = iDataLength
                    oAddressList = Me.getMergeAddressList(iSettingValue)
                    iMergeCount = 0
                    If (Not oAddressList Is Nothing) AndAlso (oAddressList.Count > 0) _
                            Then
                        iMergeCount = oAddressList.Count
                        If iMergeCount > 0 Then
                            ' Merged settings take Length bytes per address, the base included.
                            iValueLength = (iDataLength * iMergeCount)
                        End If
                    End If
                    ' The input is cut or zero-padded at its end to the exact stored size before
                    ' reversal, so for big-endian settings any padding lands in the most
                    ' significant bytes.
                    If (Value.Length <> iValueLength) Then
                        ReDim Preserve Value(0 To iValueLength - 1)
                    End If
                    If Me.ValueInfo.IsBigEndian Then
                        Array.Reverse(Value)
                    End If
                    If (Not oAddressList Is Nothing) Then
                        Dim iOffset As Integer = 0
                        Dim iDataToSet As Integer
                        Dim oDataToSet As Byte()
                        ' Splits the value into Length-byte pieces, one per address, in the same
                        ' order in which the getter reassembles them.
                        For iItem As Integer = 0 To iMergeCount - 1
                            iDataToSet = Value.Length - iOffset
                            If iDataToSet <= 0 Then
                                Exit For
                            End If
                            If iDataToSet > iDataLength Then
                                iDataToSet = iDataLength
                            End If
                            ReDim oDataToSet(0 To iDataToSet - 1)
                            Array.Copy(Value, iOffset, oDataToSet, 0, iDataToSet)
                            Me.DataSource.RegisterBytes(iSettingValue + oAddressList(iItem), iDataLength) = oDataToSet
                            iOffset += iDataToSet
                            oDataToSet = Nothing
                        Next
                    Else
                        ' Plain setting: the whole value goes to one address.
                        Me.DataSource.RegisterBytes(iSettingValue, iDataLength) = Value
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Reads or writes one byte directly at the element address, ignoring Length, merge
        ''' addresses and byte order.
        ''' </summary>
        Public Property [Byte](ByVal iIndex As Integer) As Byte
            Get
                Dim bResult As Byte = 0
                Dim iSettingValue As Integer = getArrayOffset(iIndex)
                If iSettingValue <> -1 Then
                    bResult = Me.DataSource.RegisterByte(iSettingValue)
                End If
                ' Conversion happens before the range check, so MinValue and MaxValue are in
                ' caller terms; an out-of-range value is replaced by the low byte of the default.
                bResult = Me.ValueConverter.ToValue(bResult)
                With Me.ValueInfo
                    If CULng(bResult) < .MinValue OrElse CULng(bResult) > .MaxValue Then
                        bResult = CByte(.DefaultValue And Byte.MaxValue)
                    End If
                End With
                Return bResult
            End Get
            Set(ByVal Value As Byte)
                Dim iSettingValue As Integer = getArrayOffset(iIndex)
                If (iSettingValue <> -1) Then
                    With Me.ValueInfo
                        ' Mirrors the getter: the range check runs in caller terms first, then
                        ' conversion to the stored form; an invalid element address drops the
                        ' write.
                        If CULng(Value) < .MinValue OrElse CULng(Value) > .MaxValue Then
                            Value = CByte(.DefaultValue And Byte.MaxValue)
                        End If
                    End With
                    Value = Me.ValueConverter.ToOriginal(Value)
                    Me.DataSource.RegisterByte(iSettingValue) = Value
                End If
            End Set
        End Property
        Public Property [Short](ByVal iIndex As Integer) As Short
            Get
                Dim iResult As Short
                With Me
                    ' Two bytes are decoded in host order: a big-endian two-byte register holding
                    ' &H01,&H02 reads as 258 on a little-endian host.
                    iResult = BitConverter.ToInt16(.Bytes(iIndex, 2), 0)
                End With
                iResult = CShort(Me.ValueConverter.ToValue(CInt(iResult)))
                With Me.ValueInfo
                    If (iResult < .MinValue) OrElse (iResult > .MaxValue) Then
                        ' The low two bytes of the default are used, so -1 stays -1.
                        iResult = BitConverter.ToInt16(BitConverter.GetBytes(.DefaultValue), 0)
                    End If
                End With
                Return iResult
            End Get
            Set(ByVal Value As Short)
                With Me.ValueInfo
                    If (Value < .MinValue) OrElse (Value > .MaxValue) Then
                        Value = BitConverter.ToInt16(BitConverter.GetBytes(.DefaultValue), 0)
                    End If
                End With
                ' The converter's Integer overloads serve Short as well, here and in the getter;
                ' CShort throws OverflowException if the converter returns a number outside the
                ' Short range.
                Value = CShort(Me.ValueConverter.ToOriginal(CInt(Value)))
                Dim oBytes As Byte() = System.BitConverter.GetBytes(Value)
                ' Passes two bytes; the Bytes setter resizes them to the setting's own length.
                Me.Bytes(iIndex, oBytes.Length) = oBytes
            End Set
        End Property
        Public Property [Integer](ByVal iIndex As Integer) As Integer
            Get
                Dim iResult As Integer
                With Me
                    ' Four bytes are decoded: shorter settings were zero-padded, and longer ones
                    ' were cut to their first four bytes after reversal.
                    iResult = BitConverter.ToInt32(.Bytes(iIndex, 4), 0)
                End With
                iResult = Me.ValueConverter.ToValue(iResult)
                With Me.ValueInfo
                    If (iResult < .MinValue) OrElse (iResult > .MaxValue) Then
                        iResult = BitConverter.ToInt32(BitConverter.GetBytes(.DefaultValue), 0)
                    End If
                End With
                Return iResult
            End Get
            Set(ByVal Value As Integer)
                With Me.ValueInfo
                    If (Value < .MinValue) OrElse (Value > .MaxValue) Then
                        Value = BitConverter.ToInt32(BitConverter.GetBytes(.DefaultValue), 0)
                    End If
                End With
                ' The converter produces the stored form, BitConverter turns it into host-order
                ' bytes, and the Bytes setter cuts or pads them to the declared length.
                Value = Me.ValueConverter.ToOriginal(Value)
                Dim oBytes As Byte() = System.BitConverter.GetBytes(Value)
                Me.Bytes(iIndex, oBytes.Length) = oBytes
            End Set
        End Property
        ''' <summary>
        ''' Same read, check and write sequence on eight bytes; DefaultValue is used directly, with
        ''' no narrowing.
        ''' </summary>
        Public Property [Long](ByVal iIndex As Integer) As Long
            Get
                Dim lResult As Long
                With Me
                    lResult = BitConverter.ToInt64(.Bytes(iIndex, 8), 0)
                End With
                lResult = Me.ValueConverter.ToValue(lResult)
                With Me.ValueInfo
                    If (lResult < .MinValue) OrElse (lResult > .MaxValue) Then
                        lResult = .DefaultValue
                    End If
                End With
                Return lResult
            End Get
            Set(ByVal Value As Long)
                With Me.ValueInfo
                    If (Value < .MinValue) OrElse (Value > .MaxValue) Then
                        Value = .DefaultValue
                    End If
                End With
                Value = Me.ValueConverter.ToOriginal(Value)
                Dim oBytes As Byte() = System.BitConverter.GetBytes(Value)
                Me.Bytes(iIndex, oBytes.Length) = oBytes
            End Set
        End Property
        ''' <summary>
        ''' Finds the enum field for a number, so that attributes placed on that member can be read.
        ''' </summary>
        <DebuggerNonUserCode()> _
        Private Class EnumCustomAttribute
            Public ReadOnly IsDefined As Boolean
            Private ReadOnly m_oField As FieldInfo
            Public Sub New(ByVal oEnumType As System.Type, ByVal iValue As Integer)
                Dim oResult As FieldInfo = Nothing
                ' A number shared by several members resolves to whichever name Enum.GetName
                ' returns.
                Me.IsDefined = [Enum].IsDefined(oEnumType, iValue)
                If Me.IsDefined Then
                    Dim szName As String = [Enum].GetName(oEnumType, iValue)
                    If Not szName Is Nothing Then
                        oResult = oEnumType.GetField(szName)
                    End If
                End If
                Me.m_oField = oResult
            End Sub
            ''' <summary>
            ''' Returns the member's attribute of the requested type or of a type derived from it,
            ''' or Nothing when there is none or the number is undefined.
            ''' </summary>
            Public Function GetCustomAttribute(Of AttributeType)() As AttributeType
                Dim oCustomAttribute As AttributeType = Nothing
                If Not Me.m_oField Is Nothing Then
                    ' Attribute.GetCustomAttribute throws AmbiguousMatchException when a member
                    ' carries more than one matching attribute, so each member may have at most
                    ' one converter and at most one of each info attribute.
                    Dim oAttribute As Object = Attribute.GetCustomAttribute(Me.m_oField, GetType(AttributeType))
                    If Not oAttribute Is Nothing Then
                        oCustomAttribute = CType(oAttribute, AttributeType)
                    End If
                End If
                Return oCustomAttribute
            End Function
        End Class
    End Class
End Class
