' Lists one-byte report identifiers for the requests and replies of a device protocol, kept in a
' module so they can be used without qualification. Most requests named OUT_ pair with a reply
' named IN_ that is one greater, as &H10 and &H11, while some have no reply ID listed.
Imports CalraDor.Parameters

Module modAMS
    ''' <summary>
    ''' Declared As Byte so each value fits a single report-ID byte; any new value must stay within
    ''' &amp;H00 to &amp;HFF.
    ''' </summary>
    Public Enum REPORT_ID As Byte
        OUT_FIRM_HARDW_ID = &H10                'Get Firmware and Hardware version.  size:1
        IN_FIRM_HARDW_ID = &H11
        OUT_ACTIVE_MODE = &H12
        IN_ACTIVE_MODE = &H13
        IN_WRITE_ANTENNA_OUTPUT_POWER = &H14
        OUT_CPU_RESET = &H16
        OUT_ANTENNA_POWER = &H18             'Turn Off/On Antenna Power (request).  size:1 + 1
        IN_ANTENNA_POWER = &H19
        OUT_CONTROL_DIDO = &H20
        IN_CONTROL_DIDO = &H21
        OUT_WRITE_REG = &H1A
        IN_WRITE_REG = &H1B
        OUT_READ_REG = &H1C
        IN_READ_REG = &H1D
        OUT_ANTENNA_CHANNEL_SELECT = &H1E
        IN_ANTENNA_CHANNEL_SELECT = &H1F
        OUT_INVENTORY = &H31
        IN_INVENTORY = &H32
        OUT_SELCET_TAG = &H33
        IN_SELCET_TAG = &H34
        OUT_WRITE_TO_TAG = &H35
        IN_WRITE_TO_TAG = &H36
        OUT_READ_FROM_TAG = &H37
        IN_READ_FROM_TAG = &H38
        OUT_MULTI_WRITE_TAG = &H39
        OUT_MULTI_READ_TAG = &H3B
        OUT_SEARCH_TAG = &H3D
        OUT_INVENTORY_6B_ID = &H3F
        IN_INVENTORY_6B_ID = &H40
        OUT_CHANGE_FREQ = &H41
        IN_CHANGE_FREQ = &H42
        OUT_INVENTORY_RSSI = &H43
        IN_INVENTORY_RSSI = &H44
        OUT_NXP_COMMAND = &H45
        IN_NXP_COMMAND = &H46
        OUT_REGS_COMPLETE = &H57     ' allow user write all registers.
        IN_REGS_COMPLETE = &H58
        OUT_GEN2_CONFIG = &H59
        IN_GEN2_CONFIG = &H5A
        IN_AUNTENNA_TUNER = &H5B
        OUT_AUTO_SCAN = &H5D
        OUT_MULTI_LOCK_TAG = &H61
        OUT_KILL_TAG = &H63
        OUT_DIRECT_COMMAND = &H65
        ''' <summary>
        ''' Values are not in numeric order, since &amp;H22 and &amp;H24 fall between &amp;H21 and
        ''' &amp;H31, so check the whole list for clashes before adding an ID.
        ''' </summary>
        OUT_EEP_WRITE = &H22
        OUT_EEP_READ = &H24
        OUT_TEST_COMMANDS = &HF0
    End Enum

End Module
