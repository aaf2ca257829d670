''' <summary>
''' Describes the UHF860 reader's settings by handing the UHF860SettingsConstants enum type, and
''' optionally a data source, to the shared settings base. Attributes on each enum member attach
''' value, array, merge and converter details. The nested converter maps the RF power level between
''' a value from -19 to 0 and its register byte.
''' </summary>
<DebuggerNonUserCode()> _
Friend Class UHF860DeviceSettings
    Inherits UHFDeviceSettingsBase

    Public Sub New(ByVal oDataSource As DeviceDataSource)

        MyBase.New(oDataSource, GetType(UHF860SettingsConstants))
    End Sub

    Public Sub New()

        MyBase.New(Nothing, GetType(UHF860SettingsConstants))
    End Sub

    <DebuggerNonUserCode()> _
    Public Class UHF860RFPowerConverter
        Inherits UHFDeviceSettingsBase.ValueConverterBase

        Public Sub New()

        End Sub

        Public Overrides Function ToOriginal( _
                    ByVal Value As Byte) As Byte

            Return CByte( _
                        Me.ToOriginal(CInt(Value)) _
                        And &HFF)
        End Function

        Public Overrides Function ToValue( _
                    ByVal RegisterValue As Byte) As Byte

            ' The negative result is masked to its low byte, so register 0x13 gives -15, returned
            ' as 0xF1.
            Return CByte( _
                            Me.ToValue(CInt(RegisterValue)) _
                            And &HFF)
        End Function

        Public Overrides Function ToOriginal( _
                    ByVal Value As Integer) As Integer

            ' Clamps the value to -19..0 and negates it. The magnitude is then split into a coarse
            ' step of 6, at most 2, in bits 3-4, with the remainder in bits 0-2. -15 gives 2 and
            ' 3, so register 0x13; -19 gives 2 and 7, so register 0x17.
            If Value < -19 Then

                Value = -19
            ElseIf Value > 0 Then

                Value = 0
            End If

            Value = -Value

            Dim bString As Byte

            bString = Int(Value / 6)

            If bString > 2 Then

                bString = 2
            End If

            bString = CByte((bString << 3) + (Value - (bString * 6)))

            Return bString
        End Function

        Public Overrides Function ToValue( _
                    ByVal RegisterValue As Integer) As Integer

            Dim iValue As Integer
            Dim bString As Byte

            bString = CByte(RegisterValue)

            ' Reverses the split: the bits 3-4 value times -6, minus the bits 0-2 value, so 0x13
            ' gives -15. A coarse value of 3 is read as the floor of -19.
            iValue = (bString >> 3) And &H3
            bString = CByte(bString And 7)

            If iValue = &H3 Then

                iValue = &H2
                bString = 7
            End If

            iValue = (iValue * -6) - bString

            Return iValue
        End Function

        Public Overrides Function ToOriginal( _
                    ByVal Value As Long) As Long

            Return Me.ToOriginal(CInt(Value))
        End Function

        Public Overrides Function ToValue( _
                    ByVal RegisterValue As Long) As Long

            Return Me.ToValue(CInt(RegisterValue))
        End Function

    End Class

    Public Enum UHF860SettingsConstants
        UNDEFINE = -1

        ''' <summary>
        ''' The -19 and 0 here match the converter's clamp range.
        ''' </summary>
        <SettingValueInfo(1, -15, -19, 0)> _
        <UHF860RFPowerConverter()> _
        RF_POWER = &H0S
        <SByteConverter()> _
        RF_SENSITIVITY = &H1S               ' = Cuong do tin hieu thu vao cua dau doc.
        GEN2_RX_DECODE = &H2S               ' = Tan so ma hoa & toc do truyen du lieu.
        GEN2_SESSION = &H3S                 ' = Phuong phap doc.
        GEN2_LINK_FREQUENCY = &H4S

        <SettingValueInfo(2)> _
        SCAN_ANTENNA_1To4_SEQUENCE = &H5S
        GEN2_TREXT = &H7S
        GEN2_BEGIN_Q = &H8S
        <SettingValueInfo(2)> _
        SCAN_ANTENNA_5To8_SEQUENCE = &H9S
        <SettingValueInfo(6)> _
        SECURITY_CODE = &HAS
        SCAN_TAG_DETECTABLE_TYPE = &HBS

        ''' <summary>
        ''' Maps register codes to baud rates; for example, 6 means 9600 and &amp;HFF means 115200.
        ''' </summary>
        <PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")> _
        BAUDRATE = &H10S
        DEVICE_ADDRESS = &H11S
        ACTIVE_MODE = &H12S
        TIME_TO_REMOVE = &H13S
        REPEAT_INTERVAL = &H14S
        HOPPING_DELAY_TIME = &H15S
        OUTPUT_INTERFACE = &H16S

        <SettingValueInfo(1, 0, 0, &H7FS)> _
        OUTPUT_WIEGAND_START_BIT = &H17S

        <SettingValueInfo(1, 26, 1, 128)> _
        OUTPUT_WIEGAND_BITS = &H18S

        SCAN_TAG_MODE = &H19S

        ''' <summary>
        ''' The merge argument 29 equals the value of SCAN_TAG_TIMEOUT_HIGHBYTE (&amp;H1D).
        ''' </summary>
        <SettingValueInfo(1, 5000, 0, 13106800L, False, False)> _
        <StepValueConverter(200)> _
        <SettingMergeInfo(29)> _
        SCAN_TAG_TIMEOUT = &H1AS                ' Scan Tag Timeout for EACH TAG
        OUTPUT_EPC_HALF_BYTE_START = &H1BS
        OUTPUT_EPC_HALF_BYTE_LENGTH = &H1CS

        SCAN_TAG_TIMEOUT_HIGHBYTE = &H1DS
        UHF_FREQUENCY_PROFILE_ID = &H1ES
        UHF_NUMBER_OF_FREQUENCY = &H1FS

        <SettingValueInfo(2)> _
        UHF_FREQUENCY_LISTEN_TIME = &H20S

        <SettingValueInfo(2)> _
        UHF_FREQUENCY_MAX_ALLOCATION = &H22S

        <SettingValueInfo(2)> _
        UHF_FREQUENCY_IDLE = &H24S

        ''' <summary>
        ''' This member and UHF_FREQUENCY_RSSI share the same array arguments. With
        ''' SettingValueInfo(3) at &amp;H26, the RSSI follows at &amp;H29, three values later.
        ''' </summary>
        <SettingValueInfo(3)> _
        <SettingArrayInfo(53, 4)> _
        UHF_FIRST_FREQUENCY = &H26S

        <SettingArrayInfo(53, 4)> _
        <SByteConverter()> _
        UHF_FREQUENCY_RSSI = &H29S

        <SByteConverter()> _
        UHF_FREQUENCY_RSSI_ON_HEAD = &H27S

        <SettingValueInfo(3)> _
        <SettingArrayInfo(70, 3)> _
        UHF_RSSI_ON_HEAD_FIRST_FREQUENCY = &H28S

        <SettingReadOnlyValueInfo(6)> _
        DEVICE_SERIAL_NUMBER = &HFAS
    End Enum

End Class
