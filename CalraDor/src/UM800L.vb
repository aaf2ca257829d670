''' <summary>
''' Component for GNetPlus to control UM800L
''' </summary>
<DebuggerNonUserCodeAttribute()> _
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

    'Commands
    ''' <summary>
    ''' Multi-Read Tag Reply Time-out(ms)
    ''' </summary>
    Private MULTI_READ_TAG_REPLY_TIMEOUT As Integer = 1000
    ''' <summary>
    ''' Multi-Write Tag Reply Time-out(ms)
    ''' </summary>
    Private MULTI_WRITE_TAG_REPLY_TIMEOUT As Integer = 1000

#Region " Parameter Constants"

    ''' <summary>
    ''' It indicates to use previous EPC in reply.<br/>
    ''' Its value is "PREVIOUS EPC".
    ''' </summary>
    Public Const PREVIOUS_EPC As String = "PREVIOUS EPC"

    ''' <summary>
    ''' It indicates to use any EPC in reply.<br/>
    ''' Its value is Nothing.
    ''' </summary>
    Public Const ANY_EPC As String = Nothing

    ''' <summary>
    ''' It indicates to use the previous password.<br/>
    ''' Its value is Nothing.
    ''' </summary>
    Public Const PREVIOUS_PASSWORD As String = Nothing

    ''' <summary>
    ''' It indicates to read to end of memory.<br/>
    ''' Its value is zero.
    ''' </summary>
    Public Const READ_TO_END_OF_MEM_LENGTH As Integer = 0

    ''' <summary>
    ''' GNetPlus EPC flag for previous tag
    ''' </summary>
    Private Const EPCLEN_PREVIOUS_EPC As Byte = &H7FI
    ''' <summary>
    ''' GNetPlus EPC flag for any tag
    ''' </summary>
    Private Const EPCLEN_ANY_EPC As Byte = &H0I
    ''' <summary>
    ''' GNetPlus EPC flag for length mask
    ''' </summary>
    Private Const EPCLEN_LENGTH_MASK As Byte = &H7FI
    ''' <summary>
    ''' GNetPlus EPC flag for password
    ''' </summary>
    Private Const EPCLEN_PASSWORD_FLAG As Byte = &H80I

    'ACK/NAK of GNetPlus command
    ''' <summary>
    ''' GNetPlus NAK message
    ''' </summary>
    Private Const GNET_NAK As Byte = &H15I
    ''' <summary>
    ''' GNetPlus ACK message
    ''' </summary>
    Private Const GNET_ACK As Byte = &H6I

    'Read/Write Tag Memory Bank Commands

    ''' <summary>
    ''' Memory bank flag for filtering tags by the EPC ID
    ''' </summary>
    Private Const MEM_BANK_QUERY_EPC_FLAG As Byte = &H80I
    ''' <summary>
    ''' Memory bank flag for end of data
    ''' </summary>
    Private Const MEM_BANK_END_OF_DATA_FLAG As Byte = &H40I
    ''' <summary>
    ''' Memory bank flag for write access operation. Lock the memory area if the flag specifies the write operation
    ''' </summary>
    Private Const MEM_BANK_LOCK_FLAG As Byte = &H20I

    ''' <summary>
    ''' Memory bank combination flag mask
    ''' </summary>
    Private Const MEM_BANK_FLAGS_MASK As Byte = &HE0I
    ''' <summary>
    ''' Memory bank no mask
    ''' </summary>
    Private Const MEM_BANK_BANKS_MASK As Byte = &H1FI

    ''' <summary>
    ''' Seeds the per-instance m_iMaxEEPRomReadWriteLen. This constant itself always stays 128.
    ''' </summary>
    Private Const MAX_EEPROM_READ_WRITE_LEN As Integer = &H80I '128 bytes

#End Region 'Parameter Constants

#Region " UHF Constants"

    ''' <summary>
    ''' UHF minimum frequency KHz
    ''' </summary>
    Public Const UHF_FREQUENCY_MIN_KHZ As Integer = 840000
    ''' <summary>
    ''' UHF maximum frequency KHz
    ''' </summary>
    Public Const UHF_FREQUENCY_MAX_KHZ As Integer = 960000

    ''' <summary>
    ''' Maximum Protocol-Control Bytes Length 
    ''' </summary>
    Public Const UHF_PC_BYTE_LENGTH As Integer = 2
    ''' <summary>
    ''' Maximum Extensible Product Code Byte Length
    ''' </summary>
    Public Const UHF_EPC_MAX_BYTE_LENGTH As Integer = 62
    ''' <summary>
    ''' Maximum Protocol-Control and Extensible Product Code Byte Length
    ''' </summary>
    Public Const UHF_PC_EPC_MAX_BYTE_LENGTH As Integer = UM800L.UHF_PC_BYTE_LENGTH + UM800L.UHF_EPC_MAX_BYTE_LENGTH

#End Region 'UHF Constants

    ''' <summary>
    ''' Shared by all instances. ReadOnly fixes only the array reference; its elements can still
    ''' be changed, and every instance sees such a change.
    ''' </summary>
    Private Shared ReadOnly m_iUHFMainRTable() As Integer = {500, 250, 125, 0, 200, 100, 50, 25}

#Region " UM800L Error Code "

    ''' <summary>
    ''' Returns display text for an error code. A value with no listed case falls to Case Else
    ''' and gets the same "Unknown" text as UNKNOWN itself, so the text alone cannot tell the
    ''' two apart.
    ''' </summary>
    Public Shared Function UM800LErrorCodeToName(ByVal iErrorCode As UM800LErrorCode) As String
        Select Case iErrorCode
            Case UM800LErrorCode.SUCCESS
                UM800LErrorCodeToName = "Success"

            Case UM800LErrorCode.UNKNOWN
                UM800LErrorCodeToName = "Unknown"

            Case UM800LErrorCode.NO_MEMORY
                UM800LErrorCodeToName = "No Memory"

            Case UM800LErrorCode.BUSY
                UM800LErrorCodeToName = "Busy"

            Case UM800LErrorCode.IO_ERROR
                UM800LErrorCodeToName = "I/O error"

            Case UM800LErrorCode.TIMEOUT
                UM800LErrorCodeToName = "Timeout"

            Case UM800LErrorCode.REQUEST
                UM800LErrorCodeToName = "Invalid request"

            Case UM800LErrorCode.NO_MESSAGE
                UM800LErrorCodeToName = "No message"

            Case UM800LErrorCode.PARAMETER
                UM800LErrorCodeToName = "Protocol Parameter"

            Case UM800LErrorCode.PROTOCOL
                UM800LErrorCodeToName = "Protocol"

            Case UM800LErrorCode.PROTOCOL_CRC
                UM800LErrorCodeToName = "Protocol CRC"

            Case UM800LErrorCode.CHIP_NO_RESPONSE
                UM800LErrorCodeToName = "No response"

            Case UM800LErrorCode.CHIP_HEADER
                UM800LErrorCodeToName = "Header bit"

            Case UM800LErrorCode.CHIP_PREAMBLE
                UM800LErrorCodeToName = "Preamble"

            Case UM800LErrorCode.CHIP_RX_COUNT
                UM800LErrorCodeToName = "Rx Count"

            Case UM800LErrorCode.CHIP_CRC
                UM800LErrorCodeToName = "Response CRC"

            Case UM800LErrorCode.CHIP_FIFO
                UM800LErrorCodeToName = "FIFO overflow"

            Case UM800LErrorCode.CHIP_REFLECTED_POWER
                UM800LErrorCodeToName = "Reflected power"

            Case UM800LErrorCode.CHIP_BUS_PINS
                UM800LErrorCodeToName = "Bus pins"

            Case UM800LErrorCode.CHIP_ENABLE_PIN
                UM800LErrorCodeToName = "Enable Pin"

            Case UM800LErrorCode.CHIP_CRYSTAL
                UM800LErrorCodeToName = "Crystal"

            Case UM800LErrorCode.CHIP_LOCK_PLL
                UM800LErrorCodeToName = "PLL can not lock"

            Case UM800LErrorCode.CHIP_RF_POWER_OFF
                UM800LErrorCodeToName = "RF Power off"

            Case UM800LErrorCode.GEN2_SELECT
                UM800LErrorCodeToName = "Select tag"

            Case UM800LErrorCode.GEN2_ACCESS
                UM800LErrorCodeToName = "Access Tag"

            Case UM800LErrorCode.GEN2_REQRN
                UM800LErrorCodeToName = "Requst RN16"

            Case UM800LErrorCode.GEN2_CHANNEL_TIMEOUT
                UM800LErrorCodeToName = "Channel timeout"

            Case UM800LErrorCode.GEN2_PC_LENGTH_ERROR
                UM800LErrorCodeToName = "PC Length"

            Case UM800LErrorCode.GEN2_WRITE_CHECK_ERROR
                UM800LErrorCodeToName = "Read back data check error after write tag"

            Case UM800LErrorCode.GEN2_HANDLE_ERROR
                UM800LErrorCodeToName = "Handle"

            Case UM800LErrorCode.GEN2_ACK_NO_EPC
                UM800LErrorCodeToName = "Ack no reply EPC"

            Case UM800LErrorCode.GEN2_CANNOT_ACCESS_TAG
                UM800LErrorCodeToName = "Can not access tag after reply EPC"

            Case UM800LErrorCode.GEN2_NOT_COVERED
                UM800LErrorCodeToName = "Not covered"

            Case UM800LErrorCode.GEN2_NO_SUPPORTED
                UM800LErrorCodeToName = "No supported"

            Case UM800LErrorCode.GEN2_PRIVILEGES
                UM800LErrorCodeToName = "Insufficient privileges"

            Case UM800LErrorCode.GEN2_MEMOORY_OVERRUN
                UM800LErrorCodeToName = "Memory overrun"

            Case UM800LErrorCode.GEN2_MEMORY_LOCK
                UM800LErrorCodeToName = "Memory Locked"

            Case UM800LErrorCode.GEN2_CRYPTO
                UM800LErrorCodeToName = "Crypto suite"

            Case UM800LErrorCode.GEN2_NOT_ENCAPSULATED
                UM800LErrorCodeToName = "Not encapsulated"

            Case UM800LErrorCode.GEN2_BUFFER_OVERFLOW
                UM800LErrorCodeToName = "Response buffer overflow"

            Case UM800LErrorCode.GEN2_SECUREITY_TIMEOUT
                UM800LErrorCodeToName = "Security timeout"

            Case UM800LErrorCode.GEN2_ERROR_NO_POWER
                UM800LErrorCodeToName = "Insufficient power"

            Case UM800LErrorCode.GEN2_ERROR_UNKNOWN
                UM800LErrorCodeToName = "Non-specific error"

            Case UM800LErrorCode.SLR900_INVALID_PASSWORD
                UM800LErrorCodeToName = "Invalid password"

            Case UM800LErrorCode.SLR900_BATTERY
                UM800LErrorCodeToName = "Battery"

            Case UM800LErrorCode.SLR900_INVALID_COMMAND
                UM800LErrorCodeToName = "Invalid command"

            Case UM800LErrorCode.SLR900_EEPROM_BUSY
                UM800LErrorCodeToName = "EEPROM Busy"

            Case UM800LErrorCode.GNETPLUS_UNKNOWN
                UM800LErrorCodeToName = "GNetPlus Unknown"

            Case UM800LErrorCode.GNETPLUS_PORTCLOSE
                UM800LErrorCodeToName = "Port is closed"

            Case UM800LErrorCode.GNETPLUS_TIMEOUT
                UM800LErrorCodeToName = "Command is timeout"

            Case UM800LErrorCode.GNETPLUS_LOSTBYTE
                UM800LErrorCodeToName = "Losing bytes on receive data"

            Case UM800LErrorCode.GNETPLUS_OUTOFSIZE
                UM800LErrorCodeToName = "Buffer is out of memory"

            Case UM800LErrorCode.GNETPLUS_GNETCHKERR
                UM800LErrorCodeToName = "GNetPlus CRC16 error"

            Case UM800LErrorCode.GNETPLUS_WAITCMDDONE
                UM800LErrorCodeToName = "Other GNetPlus command is running"

            Case UM800LErrorCode.GNETPLUS_USERCANCEL
                UM800LErrorCodeToName = "User cancel"

            ' Any value not listed above ends here, including integers cast to the enum that
            ' have no member.
            Case Else
                UM800LErrorCodeToName = "Unknown"

        End Select
    End Function

    ''' <summary>
    ''' Maps a raw integer to UM800LErrorCode. With bIsForceToUM800LErrorCode set, a byte-range
    ''' code is first read as a signed byte. Without it the value is looked up as given, so 255
    ''' is tested as 255, not as -1. An undefined value or any exception yields UNKNOWN, so the
    ''' result is always a defined member.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal iErrorCode As Integer, _
                                             ByVal bIsForceToUM800LErrorCode As Boolean) As UM800LErrorCode
        Try
            If bIsForceToUM800LErrorCode Then
                Select Case iErrorCode
                    ' Only codes from 0 to 255 are read as a signed byte here. Any value
                    ' outside that range goes unchanged to the enum check below.
                    Case &H0 To &HFF
                        ' Values above &H7F wrap to negative. For example, &H80 becomes -128,
                        ' &HFE becomes -2 and &HFF becomes -1, while &H7F stays 127.
                        If iErrorCode > &H7F Then
                            iErrorCode = iErrorCode - &H100
                        End If
                End Select
            End If

            ' IsDefined throws when the boxed Integer does not match the enum's underlying
            ' type. The Catch below turns that into UNKNOWN as well.
            If System.Enum.IsDefined(GetType(UM800LErrorCode), iErrorCode) Then
                ToUM800LErrorCode = CType(iErrorCode, UM800LErrorCode)
            Else
                ToUM800LErrorCode = UM800LErrorCode.UNKNOWN
            End If
        Catch ex As Exception
            ToUM800LErrorCode = UM800LErrorCode.UNKNOWN
        End Try
    End Function

    ''' <summary>
    ''' Forcing is always on here, and a Byte never exceeds &amp;HFF. So every byte from
    ''' &amp;H80 to &amp;HFF is looked up as a negative code, and bytes up to &amp;H7F keep
    ''' their value.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal bErrorCode As Byte) As UM800LErrorCode
        ToUM800LErrorCode = UM800L.ToUM800LErrorCode(CInt(bErrorCode), True)
    End Function

#End Region 'UM800L Error Code

    ''' <summary>
    ''' Raise on event of the port is opened or closed. <u><b>It's not GNetPLus Port Open event.</b></u>
    ''' </summary>
    Public Shadows Event OnPort As IMSComm.OnPortEventHandler

    ''' <summary>
    ''' GNetPlus port open event is raised after port have been opened successfully.<br/><br/>
    ''' <b>GNetPlus Plugin</b><br/>
    ''' &lt;CLS ID=&quot;{C9923F64-1800-4d46-8A3D-EA7A18379BAE}&quot; NAME=&quot;UM800L&quot; VER=&quot;1.0&quot;&gt;<br/>
    ''' &lt;EVT NAME=&quot;&lt;PORTOPEN&gt;&quot; SINK=&quot;OnPortOpen&quot; /&gt;<br/>
    ''' &lt;EVT NAME=&quot;&lt;ERROR&gt;&quot; SINK=&quot;OnPortOpen&quot; /&gt;<br/>
    ''' &lt;EVT NAME=&quot;&lt;CONNECTION&gt;&quot; SINK=&quot;OnPortOpen&quot; /&gt;<br/>
    ''' &lt;/CLS&gt;<br/><br/>
    ''' The error text indicates success (0) or failure (other than 0).
    ''' </summary>
    Public Shadows Event OnPortOpen As GNetPlus.OnPortOpenHandler

    ''' <summary>
    ''' The OnMonitor event passes all the information to/from the actuator and the firmware on the reader/writer.<br/><br/>
    ''' <b>GNetPlus Plugin</b><br/>
    ''' &lt;CLS ID=&quot;{C9923F64-1800-4d46-8A3D-EA7A18379BAE}&quot; NAME=&quot;UM800L&quot; VER=&quot;1.0&quot;&gt;<br/>
    ''' &lt;EVT NAME=&quot;&lt;TX&gt;&quot; SINK=&quot;OnMonitor&quot; /&gt;<br/>
    ''' &lt;EVT NAME=&quot;&lt;RX&gt;&quot; SINK=&quot;OnMonitor&quot; /&gt;<br/>
    ''' &lt;/CLS&gt;<br/><br/>
    ''' </summary>
    Public Shadows Event OnMonitor As GNetPlus.OnMonitorEventHandler

    ''' <summary>
    ''' This OnNewTag event is raised when a new tag has been identified by the reader/writer device.
    ''' </summary>
    Public Event OnNewTag As OnNewTagHandler

    ''' <summary>
    ''' This OnRemoveTag event is raised when a tag is no longer within range of the reader/writer device.
    ''' </summary>
    Public Event OnRemoveTag As OnRemoveTagHandler

    ''' <summary>
    ''' This event is used to add tag data or write data to tag function.
    ''' </summary>
    Public Event OnInventoryInfo As OnInventoryInfoHandler

    ''' <summary>
    ''' This OnDevice event is raised when a device sends information to the second tier.
    ''' </summary>
    Public Event OnDeviceEvent As OnDeviceEventHandler

    ''' <summary>
    ''' The OnSensor event is raised when an antenna sends information to the second tier.
    ''' </summary>
    Public Event OnSensorEvent As OnSensorEventHandler

    '----------------------------------------------------------------------------

    ''' <summary>
    ''' GNetPlus and MSComm object
    ''' </summary>
    Protected WithEvents m_oGNetPlus As GNetPlus

    ''' <summary>
    ''' Contains the busy status for preventing re-entering of
    ''' GNetPlus functions. It should be checked and set and released
    ''' for every GNetPlus commands
    ''' </summary>
    Private m_iBusy As Integer

    ''' <summary>
    ''' Contains maximum read write EEPRom data length
    ''' </summary>
    Private m_iMaxEEPRomReadWriteLen As Integer = UM800L.MAX_EEPROM_READ_WRITE_LEN
    Private m_bIsSupportEEPRomReadLenChecked As Boolean = False

    ''' <summary>
    ''' Contains information of whether support OnInventoryInfo event
    ''' </summary>
    Private m_bIsTagEventTypeChecked As Boolean
    Private m_bIsTagEventTypeSupported As Boolean

#Region " Private Attributes and Constants "

    ''' <summary>
    ''' Indicates a tag has been inventoried from the tag list.
    ''' </summary>
    ''' <remarks>
    ''' True - The new tags have just been inventoried, and is added to
    ''' the end of tag list for Multi-Read and Multi-Write Tag Command.
    ''' False - The old tags is being to read tag information and is
    ''' removed from the tag list.
    ''' </remarks>
    Private Const INVENTORY_TAG_RAISE_NEW_TAG_EVENT As Boolean = True

    ''' <summary>
    ''' Timeout to inventory tag
    ''' </summary>
    Private Const INVENTORY_TAG_TIMEOUT As Integer = &H1F4I

    ''' <summary>
    ''' Indicates to check write data of tag after write memory bank
    ''' </summary>
    Private Const MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG As Byte = &H80I

    ''' <summary>
    ''' It indicates to read or write data in Multi-Write Tag Command format
    ''' </summary>
    Private m_bIsCYTERENDevice As Boolean = False

    ''' <summary>
    ''' It indicates to check a tag device is CYTEREN or not
    ''' </summary>
    Private m_bIsCYTERENDeviceChecked As Boolean

    Private m_oGNetPlusReplyWithoutEPC As New ByteBuffer()
    Private m_oCurrentTag As TagInfo 'The current tag is processing

    ''' <summary>
    ''' Generation 2 extra command code
    ''' </summary>
    Private Const GEN2_EXTRA_COMMAND_CODE As Byte = &H69I

    ''' <summary>
    ''' Generation 2 extra command untraceable command code
    ''' </summary>
    Private Const GEN2_UNTRACEABLE_COMMAND_CODE As Integer = &HE200I

    ''' <summary>
    ''' Generation 2 extra command untraceable command byte length
    ''' </summary>
    Private Const GEN2_UNTRACEABLE_COMMAND_BYTE_LENGTH As Integer = &H9I

    ''' <summary>
    ''' Contains information of whether to change to active mode of a device.
    ''' </summary>
    Private m_bIsWaitForActiveMode As Boolean = False

    ''' <summary>
    ''' Contains information of wheher to set active mode of a device
    ''' </summary>
    Private m_bIsSetActiveMode As Boolean

    ''' <summary>
    ''' Contains information of whether to support new set frequency command
    ''' </summary>
    Private m_bIsNewSetFrequencySupported As Boolean = False

    ''' <summary>
    ''' Contains information of whether a get device info command is sent. 
    ''' If it's not the command Timeout, a get device info command cannot
    ''' be allowed to sent tbe reader/writer device.
    ''' </summary>
    Private m_oGetDeviceInfoTimeout As New Timeout(200)


    'Antenna Power
    ''' <summary>
    ''' Device info
    ''' </summary>
    Private m_oDeviceInfo As DeviceInfo = Nothing
    ''' <summary>
    ''' Address of the device info
    ''' </summary>
    Private m_iDeviceInfoOfAddress As Integer = -1

    ''' <summary>
    ''' Contains last described device info for get sensitivity
    ''' </summary>
    Private m_szLastSensitivityDeviceInfo As String

    ''' <summary>
    ''' Last sensitivies value of sensing antennas
    ''' </summary>
    Private m_iLastSensitivitys() As Integer = Nothing

    ''' <summary>
    ''' Contains reflected power G value
    ''' </summary>
    Private m_iReflectPowerGValue As Object = -1

    ''' <summary>
    ''' Contains the Timeout object for getting reflected 
    ''' power gvalue by command "Testing for Presence of an Antenna"
    ''' and "Setting Sensitivity for a specified sensing antenna".
    ''' </summary>
    Private m_oReflectPowerGValueTimeout As New Timeout(INVENTORY_TAG_TIMEOUT)

    ''' <summary>
    ''' Contains security code support by UM800L or not
    ''' </summary>
    Public m_bIsSupportSecurityCode As Boolean = False

    ''' <summary>
    ''' Contains security code string.
    ''' </summary>
    Public m_szSecurityCode As String

    'Test Mode Constants and Variables
    'Commands	UE600 Code	Longer Description
    ''' <summary>
    ''' TEST - TEST SUB COMMANDS - VARIOUS	0xF0
    ''' </summary>
    Private Const UE600_CMD_TEST As Byte = &HF0I

    'TEST MODE - RADIO CARRIER TEST
    'Description: The radio test mode sends pulse to the Reader and Observes the RF output power on Transmit and Receive antennas. 
    'The test is carried out at various sensitivity levels to determine the effects of all these legs of transmitter (in different sensitivity level) and receiver on the RF output power.

    ''' <summary>
    ''' TEST STOP
    ''' </summary>
    Private Const RADIO_TEST_MODE_STOP As Byte = &H0I
    ''' <summary>
    ''' TEST Continuous Wave
    ''' </summary>
    Private Const RADIO_TEST_MODE_CONTINUOUS_WAVE As Byte = &H1I
    ''' <summary>
    ''' TEST Modulation
    ''' </summary>
    Private Const RADIO_TEST_MODE_MODULATION As Byte = &H2I
    ''' <summary>
    ''' TEST Hopping
    ''' </summary>
    Private Const RADIO_TEST_MODE_HOPPING As Byte = &H3I

    ''' <summary>
    ''' GPIO action button - toggle
    ''' </summary>
    ''' <remarks>
    ''' Ignore bit 7 to 5
    ''' </remarks>
    Public Const GPIO_ACTION_TOGGLE_FLAG As Byte = &H20I 'Bit 5

    'UM800B Constants
    Private Const GPIO_DEFAULT_MAX_PINS As Integer = 14
    ''' <summary>
    ''' Start state before any check: flag False, highest pin GPIO0 and count 0. These are kept
    ''' apart from GPIO_DEFAULT_MAX_PINS, which is 14.
    ''' </summary>
    Private m_bIsCheckGPIOMaxPins As Boolean = False
    Private m_bGPIOMaxPinNo As GPIOPinNoConstants = UM800L.GPIOPinNoConstants.GPIO0
    Private m_iGPIOMaxPins As Integer = 0

    'Trigger Extended Command Constants
    Private Const TRIGGER_MAX_SOURCE_COUNT As Integer = 2
    ''' <summary>
    ''' Start state before any check: flag False and count 0. These are kept apart from
    ''' TRIGGER_MAX_SOURCE_COUNT, which is 2.
    ''' </summary>
    Private m_bIsCheckTriggerMaxSourceCount As Boolean = False
    Private m_iTriggerMaxSourceCount As Integer = 0

    'Buzzer
    '-------------+------+----------+-------------+----------+-------+
    'Description  | SOF  |  Source  | Due Address | Data     |  EOF  |
    '-------------+------+----------+-------------+----------+-------+
    'Buzz Off	   |  BD	|  00 00 00| XXXX	      |  B0 00	 |  AC	 |<00 00 00>Current address
    'Buzz On	   |  BD	|  00 00 00| XXXX	      |  B0 01	 |  AC	 |<00 00 00>Current address
    'Default: Beep On
    ''' <summary>
    ''' Default: Buzzer On.<br/>
    ''' Control Buzzer on/off.<br/><br/>
    ''' Buzzer off.<br/>
    ''' &lt;UM800L_BUZZER_CONTROL, 0x00:Buzzer Off | 0x01:Buzzer On&gt;<br/><br/>
    ''' Buzzer on<br/>
    ''' &lt;UM800L_BUZZER_CONTROL, 0x00:Buzzer Off | 0x01:Buzzer On&gt;
    ''' </summary>
    Private Const UM800L_BUZZER_CONTROL As Byte = &HB0I

    ''' <summary>
    ''' Choose the sensing antenna as sensor input.<br/>
    ''' &lt;UM800L_SELECT_ANTENNA_MODE, &lt;Sensing Antenna(0 - 7)&gt;&gt;
    ''' </summary>
    Private Const UM800L_SELECT_ANTENNA_MODE As Byte = &H1EI

    'Read/Write Tag Memory Bank Commands

    'Classification           Command Name                                         Code  Flag  No of variables
    '                                                                                       (Inclusive of Flag(s))
    'Read/Write Tag Data      Write Tag Data                                       128         4 
    '                         Read Tag Data                                        129         1 to 3

    'Command<PREAMBLE>
    '<ADR><LEN><SEQ><RES><CID1><CID2>
    '<WriteTagData><EPCLEN><EPC><FLAGS><Bank No><SA HI><SA LO><WD CNT><Data><CHK SUM><POSTAMBLE>
    'Response<PREAMBLE>
    '<ADR><LEN><SEQ><RES><CID1><CID2>
    '<WriteTagData_WITH_TID><EPCLEN><EPC><TID><FLAGS><Bank No><SA HI><SA LO><WD CNT><Data><CHK SUM><POSTAMBLE>
    ''' <summary>
    ''' This classification of read/write tag data consist of 3 main commands:<br/>
    ''' 1) Write Tag Data<br/>
    ''' 2) Read Tag Data<br/>
    ''' Support EPC length greater or equal and less than or equal to 64 bytes.
    ''' </summary>
    Private Const UM800L_WRITE_TAG_DATA As Byte = &H80I
    ''' <summary>
    ''' Read the memory data from a tag(s).
    ''' </summary>
    ''' <remarks>
    ''' Command&lt;PREAMBLE&gt;
    ''' &lt;ADR&gt;&lt;LEN&gt;&lt;SEQ&gt;&lt;RES&gt;&lt;CID1&gt;&lt;CID2&gt;&lt;ReadTagData&gt;&lt;EPCLEN&gt;&lt;EPC&gt;&lt;FLAGS&gt;&lt;Bank No&gt;&lt;SA HI&gt;&lt;SA LO&gt;&lt;WD CNT&gt;&lt;IND&gt;&lt;CHK SUM&gt;&lt;POSTAMBLE&gt;
    ''' 
    ''' Response&lt;PREAMBLE&gt;
    ''' &lt;ADR&gt;&lt;LEN&gt;&lt;SEQ&gt;&lt;RES&gt;&lt;CID1&gt;&lt;CID2&gt;&lt;EPCLEN&gt;&lt;EPC&gt;&lt;LEN_TID&gt;&lt;TID&gt;&lt;PC&gt;&lt;EPC&gt;&lt;ERR&gt;&lt;WRITE_1&gt;&lt;DATA&gt;...&lt;WRITE_last&gt;&lt;DATA&gt;&lt;CHK SUM&gt;&lt;POSTAMBLE&gt;
    ''' </remarks>
    Private Const UM800L_READ_TAG_DATA As Byte = &H81I

    ''' <summary>
    ''' Has the same value, &amp;H80, as UM800L_WRITE_TAG_DATA, EPCLEN_PASSWORD_FLAG and
    ''' MEM_BANK_QUERY_EPC_FLAG. The byte value alone does not say which meaning applies.
    ''' </summary>
    Private Const REPLY_TAG_DATA_WITH_TID As Byte = &H80I

#End Region 'Private Attributes and Constants

#Region " Device Data Commands "
    'Classification           Command Name                     Flag            Code   CID2  No of variables
    '                                                                                    (Inclusive of Flag(s))
    'DEVICE DATA	           Get Device Data	                Dev_Data_Get     0xDD    08H <avoid 0x00>	    0
    '                         Get Device Data	                Dev_Data_Lock    0xDD	  06H <avoid 0x00>	    1 to n
    '                         Get Device Data	                Dev_Data_Unlock	 0xDD	  04H <avoid 0x00>	    2
    '                         Set Device Data	                Dev_Data_Set	 0xDD	  02H <avoid 0x00>	    1 to n
    '                         Set Device Data	                Dev_Data_Set	 0xDD	  00H <avoid 0x00>	    1 to n
    '                         Initiate Device Data Searching	Dev_Data_Search	 0xDD	  8AH <avoid 0x00>	    0 to 1
    '                         List of Available Commands	    Dev_Data_List	 0xDD  FFH <avoid 0x00> 0


    ''' <summary>
    ''' It's use to get, set or lock up some information from a device.
    ''' </summary>
    Private Const DEVICE_DATA_CMD_CODE As Byte = &HDDI
    ''' <summary>
    ''' Get, lock and unlock payloads start after a 2-byte header, so their data and the unlock
    ''' key sit at index 2.
    ''' </summary>
    Private Const DEVICE_DATA_HEADER_LENGTH As Integer = 2
    Private Const DEVICE_DATA_CMD_DATA_OFFSET As Integer = DEVICE_DATA_HEADER_LENGTH
    ''' <summary>
    ''' Set uses a 3-byte header, so its data starts at index 3. Each offset is defined from its
    ''' header length, so changing a length moves its offset with it.
    ''' </summary>
    Private Const DEVICE_DATA_SET_HEADER_LENGTH As Integer = 3
    Private Const DEVICE_DATA_CMD_SET_DATA_OFFSET As Integer = DEVICE_DATA_SET_HEADER_LENGTH
    Private Const DEVICE_DATA_CMD_UNLOCK_KEY_OFFSET As Integer = DEVICE_DATA_HEADER_LENGTH

#End Region 'Device Data Commands

#Region " Extra Commands "
    'Classification           Command Name                     Flag            Code   CID2  No of variables
    '                                                                                    (Inclusive of Flag(s))
    'EXTRA	                   Extra Commands                   Extra_Cmd      0xEA    00h      4 
    Private Const UM800L_EXTRA_CMD As Byte = &HEAI
#End Region 'Extra Commands

#Region " Initialize Methods"
    ''' <summary>
    ''' MyClass.New runs this class's parameterless constructor, which builds the default link.
    ''' The component is then added to the container so it is disposed with it. A Nothing
    ''' container is allowed and skips that step.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Disconnect runs first, for both values of disposing, including a call with disposing
    ''' False. Its exceptions are dropped so that the container and the base component are still
    ''' disposed.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            Me.Disconnect()
        Catch ex As Exception
        End Try

        Try
            ' Owned components are released only when disposing is True.
            If disposing Then
                If Me.components IsNot Nothing Then
                    Me.components.Dispose()
                End If
            End If
        Finally
            ' This is in Finally, so the base component is disposed even if components.Dispose
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Can be Nothing. Dispose checks it before use.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Component for GNetPlus to control UM800L
    ''' </summary>
    ''' <param name="oMSComm">
    ''' oMSComm - MSComm object(GNetPlus)<br/>
    ''' PortName - "Disconnected"<br/>
    ''' Settings - GNetPlus port communication setting [Default: "115200,8,N,1"]<br/><br/>
    ''' E.g. The following list contains the general options.<br/>
    ''' <list type="bullet">
    ''' <item><term>Disconnected</term>Disconnect from HID.</item>
    ''' <item><term>2</term>Connects to Serial Comm Port 2 [This device has two serial ports. The 2nd port has hardware controlled flow control.]</item>
    ''' <item><term>3</term>Connects to Serial Comm Port 3 [This device has two serial ports. The 3nd port has a GarraTix challenge-response process to communicate with a base-station.]</item>
    ''' </list>
    ''' </param>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>parameter(s) can be one or more MSComm object(GNetPlus) for multicast for connect Comm port.</item>
    ''' </list>
    ''' </remarks>
    Public Sub New(ByVal ParamArray oMSComm() As IMSComm)
        ' An empty list ends in the default HID, serial and TCP set, the same as New().
        Me.New(Nothing, Nothing, oMSComm)
    End Sub

    ''' <summary>
    ''' Component for GNetPlus to control UM800L
    ''' </summary>
    Public Sub New()
        ' Nothing for all three arguments selects the default HID, serial and TCP set.
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Component for GNetPlus to control UM800L
    ''' </summary>
    ''' <param name="szHIDCommPortPrefix">GNetPlus Port Name. If the device is the Spider Duo by GarraTix, then set the Port Name to Nothing or Empty String.</param>
    Public Sub New(ByVal szHIDCommPortPrefix As String)
        ' Nothing, an empty string or a numeric string such as "2" all give the default set.
        ' Only a non-numeric value is used as the HID prefix.
        Me.New(szHIDCommPortPrefix, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Component for GNetPlus to control UM800L
    ''' </summary>
    ''' <param name="oGNetPlus">GNetPlus(or MSComm) object for controlling UM800L device</param>
    Public Sub New(ByVal oGNetPlus As GNetPlus)
        ' The caller's object is used, but its ErrorCodeLength, GNetPlusEventCode and
        ' GNetEvent are overwritten. Passing Nothing creates the default set instead.
        Me.New(Nothing, oGNetPlus, Nothing)
    End Sub

    ''' <summary>
    ''' Component for GNetPlus to control UM800L
    ''' </summary>
    ''' <param name="szHIDCommPortPrefix">GNetPlus Port Name. If the device is the Spider Duo by GarraTix, then set the Port Name to Nothing or Empty String.</param>
    ''' <param name="oGNetPlus">GNetPlus(or MSComm) object for controlling UM800L device</param>
    ''' <param name="oMSComms">GNetPlus(or MSComm) object for controlling UM800L device like "COM3"</param>
    Private Sub New(ByVal szHIDCommPortPrefix As String, ByVal oGNetPlus As GNetPlus, ByVal ParamArray oMSComms As IMSComm())
        ' Precedence is: a supplied GNetPlus first, then a non-empty comm list, then a
        ' non-numeric HID prefix, else the default set. A numeric prefix such as "3" is
        ' ignored and gives the default set without a prefix.
        If oGNetPlus Is Nothing Then
            ' An empty comm list (Length 0) is treated like Nothing and falls through to the
            ' prefix and default branches.
            If oMSComms IsNot Nothing AndAlso oMSComms.Length > 0 Then
                ' The caller's comm objects are wrapped in a new GNetPlus in the order given.
                oGNetPlus = New GNetPlus(oMSComms)
            ElseIf szHIDCommPortPrefix IsNot Nothing AndAlso _
                    szHIDCommPortPrefix.Length > 0 AndAlso _
                    Not IsNumeric(szHIDCommPortPrefix) Then
                ' The HID comm built with the prefix comes first, followed by serial and TCP,
                ' the same order as the default set.
                oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(szHIDCommPortPrefix), New MSComm(), New TCPClientComm()})
            Else
                'Default HID, Serial or TCP connection
                oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(), New MSComm(), New TCPClientComm()})
            End If
        End If

        'Initialize default error code length, GNetPlus event code and GNetPlus event
        oGNetPlus.ErrorCodeLength = 1
        ' These settings are applied to every GNetPlus, including one passed in by the caller.
        ' They overwrite its own error code length, event code and event mode.
        oGNetPlus.GNetPlusEventCode = &H11I
        oGNetPlus.GNetEvent = CalraDor.GNetPlus.GNetEventConstants.GNetEvent_Both

        ' Assigned last, after configuration. Because the field is WithEvents, any Handles
        ' m_oGNetPlus handlers in this class attach at this point. Every path reaches here
        ' with an object that is not Nothing.
        Me.m_oGNetPlus = oGNetPlus
    End Sub

    ''' <summary>
    ''' m_oGNetPlus is never Nothing after any constructor, so this delegates without a check.
    ''' The added comm joins the link of that one object.
    ''' </summary>
    Public Sub AddMSComm(ByVal oMSComm As IMSComm)
        Me.m_oGNetPlus.AddMSComm(oMSComm)
    End Sub

#End Region 'Initialize Methods

#Region " New Tag Info Methods "
    ''' <summary>
    ''' Get and set broadcast new tag type. TagInfo or inherited class only.
    ''' It can be null.
    ''' </summary>
    Public Property NewTagType() As System.Type
        Get
            NewTagType = Me.m_oNewTagType
        End Get
        Set(ByVal value As System.Type)
            ' The value is cleared first. So a type that is Nothing or does not derive from
            ' TagInfo leaves the property Nothing rather than keeping the old value.
            Me.m_oNewTagType = Nothing

            If value IsNot Nothing Then
                ' IsSubclassOf is False for TagInfo itself, so assigning GetType(TagInfo) also
                ' stores Nothing. NewTagInfo then builds a plain TagInfo, which gives the same
                ' result.
                If value.IsSubclassOf(GetType(TagInfo)) Then
                    Me.m_oNewTagType = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' New tag type for broadcasting
    ''' </summary>
    ''' <remarks>
    ''' This new tag type is nothing or need inherit TagInfo
    ''' </remarks>
    Private m_oNewTagType As System.Type

    ''' <summary>
    ''' Create new tag info instance by default TagInfo or inherited class
    ''' </summary>
    ''' <param name="iDeviceID">parameters of the class TagInfo constructor</param>
    ''' <param name="iIndex">parameters of the class TagInfo constructor</param>
    ''' <param name="iRSSI">parameters of the class TagInfo constructor</param>
    ''' <param name="iFrequencyKHz">parameters of the class TagInfo constructor</param>
    ''' <param name="bIsXEPCWithTID">parameters of the class TagInfo constructor</param>
    ''' <param name="bEPCs">parameters of the class TagInfo constructor</param>
    ''' <param name="bTIDs">parameters of the class TagInfo constructor</param>
    ''' <param name="oData">parameters of the class TagInfo constructor</param>
    ''' <param name="iAntenna">parameters of the class TagInfo constructor</param>
    ''' <returns>return new tag info object</returns>
    ''' <remarks>
    ''' The parameters are the same as the TagInfo constructor
    ''' </remarks>
    Private Function NewTagInfo(ByVal iDeviceID As Integer, _
                                ByVal iIndex As Integer, _
                                ByVal iRSSI As Integer, _
                                ByVal iFrequencyKHz As Integer, _
                                ByVal bIsXEPCWithTID As Boolean, _
                                ByVal bEPCs() As Byte, _
                                ByVal bTIDs() As Byte, _
                                ByVal oData As TagData, _
                                ByVal iAntenna As Integer) As TagInfo
        ' Starts as Nothing so the fallback below can tell whether the reflected creation
        ' produced an object.
        NewTagInfo = Nothing

        If Me.m_oNewTagType IsNot Nothing Then
            ' Any failure here is swallowed, such as no matching constructor or an exception
            ' inside it. The plain TagInfo fallback below is used instead.
            Try
                ' Reflection needs a public constructor on the subclass that accepts these
                ' nine arguments in this order and with matching types.
                NewTagInfo = CType(System.Activator.CreateInstance(Me.m_oNewTagType, _
                    New Object() {iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna}), _
                    CalraDor.TagInfo)
            Catch ex As Exception
            End Try
        End If

        ' Reached when no type is set or creation failed. The result of this method is
        ' therefore never Nothing.
        If NewTagInfo Is Nothing Then
            NewTagInfo = New TagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna)
        End If
    End Function

    ''' <summary>
    ''' Create new tag info instance by default TagInfo or inherited class
    ''' </summary>
    ''' <param name="iDeviceID">parameters of the class TagInfo constructor</param>
    ''' <param name="iIndex">parameters of the class TagInfo constructor</param>
    ''' <param name="iRSSI">parameters of the class TagInfo constructor</param>
    ''' <param name="iFrequencyKHz">parameters of the class TagInfo constructor</param>
    ''' <param name="bIsXEPCWithTID">parameters of the class TagInfo constructor</param>
    ''' <param name="bEPCs">parameters of the class TagInfo constructor</param>
    ''' <param name="bTIDs">parameters of the class TagInfo constructor</param>
    ''' <param name="iAntenna">parameters of the class TagInfo constructor</param>
    ''' <returns>return new tag info object</returns>
    ''' <remarks>
    ''' The parameters are the same as the TagInfo constructor
    ''' </remarks>
    Private Function NewTagInfo(ByVal iDeviceID As Integer, _
                                ByVal iIndex As Integer, _
                                ByVal iRSSI As Integer, _
                                ByVal iFrequencyKHz As Integer, _
                                ByVal bIsXEPCWithTID As Boolean, _
                                ByVal bEPCs() As Byte, _
                                ByVal bTIDs() As Byte, _
                                ByVal iAntenna As Integer) As TagInfo
        ' Same as the full overload with oData set to Nothing.
        Return Me.NewTagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, Nothing, iAntenna)

    End Function

#End Region 'New Tag Info Methods

End Class
