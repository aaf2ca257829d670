''' <summary>
''' Describes the settings of a UM800L-type device for the shared base class. Both constructors hand
''' the base an optional data source together with the type of the nested enum, whose member values
''' serve as setting ids and whose attributes describe how each setting's value is handled.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode>
Friend Class UM800LDeviceSettings
    Inherits UHFDeviceSettingsBase

    Public Sub New(oDataSource As DeviceDataSource)
        MyBase.New(oDataSource, GetType(UM800LSettingsConstants))
    End Sub

    Public Sub New()
        ' Builds the settings description with no data source.
        MyBase.New(Nothing, GetType(UM800LSettingsConstants))
    End Sub

    Public Enum UM800LSettingsConstants
        ''' <summary>
        ''' Marks an invalid or unrecognised setting id.
        ''' </summary>
        UNDEFINE = -1 'used to indidicate invalid id or other

        <SettingValueInfo(1, -15, -19, 27)>
        <SByteConverter()>
        RF_POWER = 0                            '1💶
        ''' <summary>
        ''' Unnumbered members continue from the previous value, so RF_SENSITIVITY is 1 and
        ''' GEN2_BEGIN_Q is 8; ids 9 to 12 are not listed.
        ''' </summary>
        <SByteConverter()>
        RF_SENSITIVITY                          '1, signed, 0 to Disable
        GEN2_RX_DECODE                          '1💶
        GEN2_SESSION                            '1💶
        GEN2_LINK_FREQUENCY                     '1💶
        TRIGGER_A_SOURCE                        '1💶
        TRIGGER_B_SOURCE                        '1💶
        GEN2_TREXT                              '1💶
        GEN2_BEGIN_Q                            '1💶
        DEVICE_EVENT_MASK = 13                  '1💶
        TAG_EVENT_TYPE                          '1💶
        ''' <summary>
        ''' The converter's pairs map raw codes to displayed rates: raw 9 shows 57600 and &amp;HFF
        ''' shows 115200.
        ''' </summary>
        <PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")>
        BAUDRATE = 16                           '1💶, &HFF=115200, 9=57600, 8=38400...4=2400
        DEVICE_ADDRESS                          '1💶
        ACTIVE_MODE                             '1💶
        TIME_TO_REMOVE                          '1💶
        REPEAT_INTERVAL                         '1💶
        HOPPING_DELAY_TIME                      '1💶
        OUTPUT_INTERFACE                        '1💶
        <SettingValueInfo(1, 0, 0, 127)>
        WIEGAND_START_BIT                       '1💶
        <SettingValueInfo(1, 26, 1, 128)>
        WIEGAND_BITS                            '1💶
        SCAN_TAG_MODE                           '1💶
        <SettingValueInfo(1, 5000, 0, 13106800, False, False)>
        <StepValueConverter(200)>
        <SettingMergeInfo(SCAN_TAG_TIMEOUT_HIGHBYTE)>
        SCAN_TAG_TIMEOUT = 26 '1💶
        SCAN_TAG_TIMEOUT_HIGHBYTE = 29 '1💶
        UHF_FREQUENCY_PROFILE_ID = 30           '1💶
        UHF_NUMBER_OF_FREQUENCY = 31            '1💶
        ''' <summary>
        ''' Ids advance by two after each member marked SettingValueInfo(2): 32, 34, 36.
        ''' </summary>
        <SettingValueInfo(2)>
        UHF_FREQUENCY_LISTEN_TIME = 32          '2 Hi
        <SettingValueInfo(2)>
        UHF_FREQUENCY_MAX_ALLOCATION = 34       '2 Hi
        <SettingValueInfo(2)>
        UHF_FREQUENCY_IDLE = 36                 '2 Hi
        <SByteConverter()>
        UHF_FREQUENCY_RSSI = 39                 '1
        <SettingValueInfo(3)>
        <SettingArrayInfo(70, 3)>
        UHF_FIRST_FREQUENCY = 40                'Clps: Freq(et)
        <SettingReadOnlyValueInfo(6)>
        DEVICE_SERIAL_NUMBER = &HFA             '6, not settable
        ''' <summary>
        ''' &amp;HFA is 250 and &amp;H100 is 256, well past the other ids.
        ''' </summary>
        <SettingValueInfo(16, False)>
        GPIO_CONFIGURES = &H100                 '16 (Default values: FF, FF, FF, FC, FF, FF,...)
    End Enum

End Class
