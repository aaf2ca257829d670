' Defines the codes the UM800L component uses for GNetPlus commands and sub-commands, GPIO and
' trigger settings, search and antenna modes, error results and tag data formats. It also defines
' two small result classes with read-only fields and the delegate signatures for its events. Most
' enums are declared As Byte, so each member converts to a single byte. Several enums declare
' aliases that share a value with another member, so one number can map to more than one name.
' Because the class is partial, these nested types are visible to every other part of UM800L.
Imports System.IO.Ports
Imports System.Threading
Imports System.ComponentModel

Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region "API Enum Constants"

#Region "Cmd SubCmd"
    ''' <summary>
    ''' GNetPlus command codes. GPIO (&amp;HDC) is the code GPIOConfig sends; its payloads start
    ''' with two selector bytes.
    ''' </summary>
    Private Enum UM800LCommandConstants As Byte
        ''' <summary>
        ''' Each code after GPIO takes its value from a constant of this class, so it changes
        ''' whenever that constant changes; GPIO alone is a literal.
        ''' </summary>
        SetSelectAntenna = UM800L_SELECT_ANTENNA_MODE
        WriteTagData = UM800L_WRITE_TAG_DATA
        ReadTagData = UM800L_READ_TAG_DATA
        BuzzerControl = UM800L_BUZZER_CONTROL
        GPIO = &HDC
        DeviceData = DEVICE_DATA_CMD_CODE
        ExtraCommand = UM800L_EXTRA_CMD
    End Enum

    Private Enum DeviceDataCmdSubCmdConstants As Byte
        GetData = &H0
        SetData = &H1
        Unlock = &H2
    End Enum

    Private Enum DeviceDataIndexConstants As Byte
        ManufacturerName = &H0
        ''' <summary>
        ''' A member without a value is one more than the member before it, so ProductName is 1 and
        ''' ProductSerialNumber 2, and the explicit Key = 3 continues the run.
        ''' </summary>
        ProductName
        ProductSerialNumber
        Key = &H3
    End Enum

    Public Enum BuzzerControlTypeConstants
        DefaultBeeps = 0
    End Enum

    Public Enum DefaultBeepActionConstants As Byte
        Success = &H0
        Failure = &H1
        ''' <summary>
        ''' Auto and Disable sit at the top of the byte range, away from the 0 and 1 result codes.
        ''' </summary>
        Auto = &HFF
        Disable = &HFE
    End Enum

    Private Enum DeviceVersionIndexConstants As Byte
        Firmware = &H0
        Hardware
    End Enum

    Private Enum FrequencyOperationContstants As Byte
        RSSIScan = &H1
        ReflectedPowerScan
        AddToFrequencyList = &H4
        CreateFrequencyList = &H8
        SetFrequencyHoppingParameters = &H10
        ''' <summary>
        ''' This is the implicit next value after &amp;H10, that is &amp;H11, so unlike the
        ''' single-bit values above it shares its low bit with RSSIScan and must be compared whole
        ''' rather than bit-tested.
        ''' </summary>
        GetFrequencyHoppingParameters
    End Enum

    Private Enum SelectAntennaModes As Byte
        ''' <summary>
        ''' Values run 0 to 4 in order, and the public SelectAntennaModeConstants repeats the first
        ''' four.
        ''' </summary>
        Auto = &H0
        FirstAntenna
        NextAntenna
        SetAntenna
        SetAntennaWithAuto
    End Enum

    Public Enum SearchTagMode As Byte
        ''' <summary>
        ''' StopSearch and StartSearch have the same values 0 and 1 as the first two
        ''' SearchTagCommand members, so a cast between the two enums keeps them.
        ''' </summary>
        StopSearch
        StartSearch
    End Enum

    Private Enum TestCommandConstants As Byte
        SupportDevice = &H0
        RadioReguation
    End Enum

    Public Enum TagDataTypeConstants As Byte
        Barcode = &H0
        DataWithHeader
    End Enum

    Public Enum InventoryInfoTypeConstants As Byte
        TagCount = &H0
    End Enum

    Public Enum DirectGen2CommandCode As Byte
        CommandWithCRC = &H90
        CommandWithCRCExpectingHeaderBit = &H91
        CommandWithoutCRC = &H92
    End Enum

    Public Enum EncryptTypeConstants As Byte
        AES = &H0
    End Enum

#End Region

    Public Enum InvetoryTagModeConstants As Byte
        ''' <summary>
        ''' EPC, TID and DATA are single bits and every other member is a sum of them, so And 4
        ''' tells whether data follows: XEPC_DATA gives 7 And 4 = 4, XEPC gives 3 And 4 = 0. XEPC
        ''' has the same bits as EPC plus TID, so bit 2 alone does not mean TID.
        ''' </summary>
        EPC = 1
        TID = 2
        DATA = 4
        XEPC = 3      '255.255 + EPC(96)
        EPC_DATA = 5  'EPC + DATA
        TID_DATA = 6  'TID + DATA
        XEPC_DATA = 7 '255.255 + EPC(96) + DATA
    End Enum

    Public Enum DeviceDataEncryptionTypeConstants As Byte
        Unencrypted = &H0
        DefaultEncryption = &HFF
    End Enum

    Public Enum UpdateEEPRomOptions As Byte
        All = &H0       'All: updates all of ePC etc. for the Sirit attributable data
        ExcludeActiveMode = &H1 'Exclude EPC mode, ISO-mode, Inventory mode
    End Enum

#End Region

#Region "Generic Interface and structure "

    ''' <summary>
    ''' Represents the errors code for UM800L
    ''' </summary>
    Public Enum UM800LErrorCode
        ''' <summary>
        ''' Zero is success and the device and chip codes are negative, but the GNetPlus group is
        ''' positive, so a sign test alone does not separate success from failure.
        ''' </summary>
        SUCCESS = &H0
        UNKNOWN = -&H1
        NO_MEMORY = -&H2
        BUSY = -&H3
        IO_ERROR = -&H4
        TIMEOUT = -&H5
        REQUEST = -&H6
        NO_MESSAGE = -&H7
        PARAMETER = -&H8
        PROTOCOL = -&H9
        PROTOCOL_CRC = -&HA

        CHIP_NO_RESPONSE = -&H10
        CHIP_HEADER = -&H11
        CHIP_PREAMBLE = -&H12
        CHIP_RX_COUNT = -&H13
        CHIP_CRC = -&H14
        CHIP_FIFO = -&H15
        CHIP_REFLECTED_POWER = -&H16
        CHIP_BUS_PINS = -&H17
        CHIP_ENABLE_PIN = -&H18
        CHIP_CRYSTAL = -&H19
        CHIP_LOCK_PLL = -&H1A
        CHIP_RF_POWER_OFF = -&H1B

        ''' <summary>
        ''' These reuse -6 and -8, the values of REQUEST and PARAMETER, so a returned number cannot
        ''' tell the groups apart and ToString may give either name.
        ''' </summary>
        GEN2_REQUEST = -&H6
        GEN2_PARAM = -&H8

        GEN2_SELECT = -&H21
        GEN2_ACCESS = -&H22
        GEN2_REQRN = -&H23
        GEN2_CHANNEL_TIMEOUT = -&H24
        GEN2_PC_LENGTH_ERROR = -&H25
        GEN2_WRITE_CHECK_ERROR = -&H26
        GEN2_HANDLE_ERROR = -&H27
        GEN2_ACK_NO_EPC = -&H28
        GEN2_CANNOT_ACCESS_TAG = -&H29

        ''' <summary>
        ''' The members below count up by one from -128: GEN2_NO_SUPPORTED is -127 and
        ''' GEN2_SECUREITY_TIMEOUT is -120, still below GEN2_ERROR_NO_POWER at -117.
        ''' </summary>
        GEN2_NOT_COVERED = -&H80
        GEN2_NO_SUPPORTED
        GEN2_PRIVILEGES
        GEN2_MEMOORY_OVERRUN
        GEN2_MEMORY_LOCK
        GEN2_CRYPTO
        GEN2_NOT_ENCAPSULATED
        GEN2_BUFFER_OVERFLOW
        GEN2_SECUREITY_TIMEOUT

        GEN2_ERROR_NO_POWER = -&H75
        GEN2_ERROR_UNKNOWN = -&H71

        SLR900_INVALID_PASSWORD = -&H70
        SLR900_BATTERY = -&H6E
        SLR900_INVALID_COMMAND = -&H6D
        SLR900_EEPROM_BUSY = -&H6A

        ''' <summary>
        ''' These count up from 512: GNETPLUS_PORTCLOSE is 513 and GNETPLUS_USERCANCEL is 519.
        ''' </summary>
        GNETPLUS_UNKNOWN = &H200
        GNETPLUS_PORTCLOSE
        GNETPLUS_TIMEOUT
        GNETPLUS_LOSTBYTE
        GNETPLUS_OUTOFSIZE
        GNETPLUS_GNETCHKERR
        GNETPLUS_WAITCMDDONE
        GNETPLUS_USERCANCEL

    End Enum


    Public Enum TagEventTypeConstants
        ''' <summary>
        ''' -1 lies outside the byte range 0 to 255 that holds the GNetPlus kinds (&amp;HFC to
        ''' &amp;HFF), so it cannot equal any of them.
        ''' </summary>
        Unsupported = -1
        GNetPlus = &HFF
        GNetPlusWithTID = &HFE
        GNetPlusWithTagData = &HFD
        GNetPlusWithTIDAndData = &HFC
    End Enum

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over these members, and the display string also
    ''' names members of the base class.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode>
    <System.Diagnostics.DebuggerDisplay("ErrorCode: {ErrorCode}, Type: {DataType}, Header: {Header}, TID: {TID}, Data: {Datas}")>
    Public Class TagDataWithHeaderResult : Inherits TagDataResult
        ''' <summary>
        ''' The error constructor stores this sentinel, and any negative header, this one included,
        ''' makes IsWithHeader False.
        ''' </summary>
        Public Const WithoutHeader As Integer = -1
        Public ReadOnly DataType As UM800L.TagDataTypeConstants
        Public ReadOnly Header As Integer
        Public ReadOnly ExpandedDatas As Byte()

        ''' <summary>
        ''' For an error result the base receives only the code, Header becomes WithoutHeader and
        ''' ExpandedDatas is Nothing, so callers check IsWithHeader before reading the header data.
        ''' </summary>
        Public Sub New(ByVal bDataType As UM800L.TagDataTypeConstants, ByVal iErrorCode As UM800L.UM800LErrorCode)
            MyBase.New(iErrorCode)
            Me.DataType = bDataType
            Me.Header = WithoutHeader
            Me.ExpandedDatas = Nothing
        End Sub

        ''' <summary>
        ''' The header and both arrays are stored as given, so a negative iHeader also reads as
        ''' without header.
        ''' </summary>
        Public Sub New(ByVal bDataType As UM800L.TagDataTypeConstants, ByVal iHeader As Integer, ByVal bDatas As Byte(), ByVal bExpandedDatas As Byte(), ByVal szTID As String)
            MyBase.New(bDatas, szTID)
            Me.DataType = bDataType
            Me.Header = iHeader
            Me.ExpandedDatas = bExpandedDatas
        End Sub

        Public ReadOnly Property IsWithHeader() As Boolean
            Get
                ' Header 0 counts as present; only values below zero mean there is no header.
                Return 0 <= Header
            End Get
        End Property

    End Class

    <System.Diagnostics.DebuggerNonUserCode>
    <System.Diagnostics.DebuggerDisplay("DataIndex: {DataIndex}, Crypto:{CryptoType}")>
    Public Class DeviceData
        Public ReadOnly DataIndex As Integer
        Public ReadOnly CryptoType As UM800L.DeviceDataEncryptionTypeConstants
        Public ReadOnly Datas As Byte()

        ''' <summary>
        ''' Form with no payload, so Datas stays Nothing.
        ''' </summary>
        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As UM800L.DeviceDataEncryptionTypeConstants)
            DataIndex = bDataIndex
            CryptoType = bCryptoType
            Datas = Nothing
        End Sub

        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As UM800L.DeviceDataEncryptionTypeConstants,
                       ByVal bDatas As Byte())
            DataIndex = bDataIndex
            CryptoType = bCryptoType
            Datas = bDatas
        End Sub

        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As UM800L.DeviceDataEncryptionTypeConstants,
            ByVal szData As String)
            ' Converts the text with UM800L.TextToBytes and passes the result to the array
            ' constructor, so both forms fill the same field.
            Me.New(bDataIndex, bCryptoType, UM800L.TextToBytes(szData))
        End Sub
    End Class

#End Region

#Region "GPIO"

    ''' <summary>
    ''' Codes 0 to 23 name fixed functions, with four select bits for each antenna line; 61 to 63
    ''' stand apart as general output, input and disable.
    ''' </summary>
    Public Enum GPIOFeatureConstants As Byte
        PowerLED = &H0
        AutoModeLED = &H1
        Buzzer = &H2
        PWMBuzzer = &H3
        RXLED = &H4
        TXLED = &H5
        ReadLED = &H6
        WriteLED = &H7
        AntennaL0SelBit0 = &H8
        AntennaL0SelBit1 = &H9
        AntennaL0SelBit2 = &HA
        AntennaL0SelBit3 = &HB
        AntennaL1SelBit0 = &HC
        AntennaL1SelBit1 = &HD
        AntennaL1SelBit2 = &HE
        AntennaL1SelBit3 = &HF
        RS485TxEn = &H10
        IRLED = &H11
        IRSensor = &H12
        TriggerA = &H13
        TriggerB = &H14
        TriggerC = &H15
        TriggerD = &H16
        TriggerE = &H17
        GPIOOutput = 61
        GPIOInput = 62
        Disable = 63
    End Enum

    Public Enum GPIOStatusConstants As Byte
        Low = 0
        High = 1
    End Enum

    Public Enum GPIODirectionConstants As Byte
        Output = 0
        Input = 1
    End Enum

    Public Enum GPIOConfigModeConstants As Byte
        SetToRegister = &H0
        SetToRegisterAndEEPROM = &H1
        GetFromRegister = &H2
        GetFromEEPROM = &H3
        ''' <summary>
        ''' GPIOConfig reads back with the set mode plus 2: Reset with GetMaxPinNo, Config with
        ''' GetAllPinConfig.
        ''' </summary>
        Reset = SetToRegister
        Config = SetToRegisterAndEEPROM
        ''' <summary>
        ''' Because of these aliases, each value from 0 to 3 has two names, and Enum.ToString on
        ''' such a value may return either one.
        ''' </summary>
        GetMaxPinNo = GetFromRegister
        GetAllPinConfig = GetFromEEPROM
    End Enum

    Public Enum GPIOInputCircuitOptionConstants As Byte
        Floating = &H0
        PullUp = &H1
    End Enum

    Public Enum GPIOOutputCircuitOptionConstants As Byte
        PushPull = &H0
        OpenDrain = &H1
    End Enum

    Public Enum GPIOCircuitOptionConstants As Byte
        ''' <summary>
        ''' Input and output options share 0 and 1, so InputFloating equals OutputPushPull and
        ''' InputPullUp equals OutputOpenDrain; only a known pin direction separates them.
        ''' </summary>
        InputFloating = GPIOInputCircuitOptionConstants.Floating
        InputPullUp = GPIOInputCircuitOptionConstants.PullUp

        OutputPushPull = GPIOOutputCircuitOptionConstants.PushPull
        OutputOpenDrain = GPIOOutputCircuitOptionConstants.OpenDrain
    End Enum

    Public Enum GPIOActionConstants As Byte
        Low = 0
        High = 1
        ''' <summary>
        ''' Toggle is 33, well away from the 0 and 1 levels, which match GPIOStatusConstants.
        ''' </summary>
        Toggle = 33
    End Enum

    Public Enum GPIOPinNoConstants As Byte
        GPIO0 = 0
        GPIO1 = 1
        GPIO2 = 2
        GPIO3 = 3
        GPIO4 = 4
        GPIO5 = 5
        GPIO6 = 6
        GPIO7 = 7
        GPIO8 = 8
        GPIO9 = 9
        GPIO10 = 10
        GPIO11 = 11
        GPIO12 = 12
        GPIO13 = 13
        GPIO14 = 14
        GPIO15 = 15
    End Enum
#End Region

#Region "Extra"

    Public Enum ExtraIdConstants As Byte
        WiFi = &H0
        BLE = &H1
    End Enum

    Public Enum ExtraCommandType As Byte
        DirectCommand = &H0
        OneToOne = &H1
    End Enum

#End Region

#Region "Trigger"

    Public Enum TriggerIDConstants As Byte
        TriggerA = &H0
        TriggerB = &H1
    End Enum

    Public Enum TriggerSourceIDConstants As Byte
        Command = 0
        TriggerPin = &H1
        CoverSensor = &H2
    End Enum

    Public Enum TriggerActionConstants As Byte
        Clear = 0
        [Set] = 1
    End Enum

    Public Enum TriggerConfigModeConstants As Byte
        SetToRegister = &H0
        SetToRegisterAndEEPROM = &H1
        GetFromRegister = &H2
        GetFromEEPROM = &H3
        ''' <summary>
        ''' TriggerSourceConfig reads back with the set mode plus 2: OnlyApplyThisSetting with
        ''' GetFromRegister, OverwriteEEPROMAndApply with GetOnlyApplySetting.
        ''' </summary>
        OnlyApplyThisSetting = SetToRegister
        OverwriteEEPROMAndApply = SetToRegisterAndEEPROM
        GetOnlyApplySetting = GetFromEEPROM
    End Enum

#End Region

    Public Enum StoreInMemoryConstants
        ''' <summary>
        ''' Unlike the config modes, where 1 means register and EEPROM, here 1 is EEPROM only and 2
        ''' is both; this enum is also Integer rather than Byte.
        ''' </summary>
        InRegister = &H0
        InEEPROM = &H1
        InEEPROMAndRegister = &H2
    End Enum

    Public Enum UntraceableRangeConstants As Byte
        Normal
        ''' <summary>
        ''' The Description attribute from System.ComponentModel gives only this member the display
        ''' text "Toggle Temporarily".
        ''' </summary>
        <Description("Toggle Temporarily")> ToggleTemporarily
        Reduced
        RFU
    End Enum

    Public Enum UntraceableHideTIDConstants As Byte
        ''' <summary>
        ''' The UI suffix makes each literal a UInteger, which is narrowed to the Byte base type; 0
        ''' to 3 fit.
        ''' </summary>
        None = &H0UI
        Some = &H1UI
        All = &H2UI
        RFU = &H3UI
    End Enum

    Public Enum ActiveMode As Integer
        Auto
        Command
    End Enum


    ''' <summary>
    ''' Same values as the first four private SelectAntennaModes, so a cast maps them directly;
    ''' Specify is SetAntenna, and SetAntennaWithAuto has no public member.
    ''' </summary>
    Public Enum SelectAntennaModeConstants As Integer
        Auto = &H0
        FirstAntenna = &H1
        NextAntenna = &H2
        Specify = &H3
    End Enum

    Public Enum SearchTagCommand As Byte
        StopSearch
        StartSearch
        NewSearch
        AddSearch
        ''' <summary>
        ''' SearchStatus is 255, apart from the consecutive values 0 to 3 above it.
        ''' </summary>
        SearchStatus = 255
    End Enum

    Public Enum ResultMemBank As Byte
        Reserved = &H0
        EPC = &H1
        TID = &H2
        User = &H3
        KillPassword = &H4
        AccessPassword = &H5
        ''' <summary>
        ''' The two password results again, which GetErrorDescriptions writes without "Bank".
        ''' User_2 is the highest of the values 0 to 5 it keeps one text for.
        ''' </summary>
        AccessKill = &H4
        G2X19 = &H5
        User_2 = &H5

        ''' <summary>
        ''' Invalid is &amp;HFF, outside the bank and password values 0 to 5.
        ''' </summary>
        Invalid = &HFF
    End Enum

#Region "Public Event"

    ''' <summary>
    ''' The new-tag and removed-tag handlers share one signature, each taking the sender and a
    ''' TagInfo.
    ''' </summary>
    Public Delegate Sub OnNewTagHandler(ByVal sender As Object, ByVal oTagInfo As TagInfo)
    Public Delegate Sub OnRemoveTagHandler(ByVal sender As Object, ByVal oTagInfo As TagInfo)

    Public Delegate Sub OnInventoryInfoHandler(ByVal sender As Object, ByVal oInfo As InventoryInfoBase)

    Public Delegate Sub OnDeviceEventHandler(ByVal sender As Object, ByVal oDeviceEvent As DeviceEventArgsBase)

    Public Delegate Sub OnSensorEventHandler(ByVal sender As Object, ByVal oSersorEvent As SersorEventArgsBase)

#End Region

End Class
