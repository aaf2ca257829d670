''' <summary>
''' Event data holding which device and which kind of sensor raised an event; both fields are set
''' once by the constructor and shown in the debugger.
''' </summary>
<Diagnostics.DebuggerNonUserCode()> _
<Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}")> _
Friend Class SersorEventArgsBase
    Inherits EventArgs
    Sub New(ByVal iDeviceID As Integer, ByVal iSensorID As SensorIDConstants)
        DeviceID = iDeviceID
        SensorID = iSensorID
    End Sub
    ''' <summary>
    ''' Covered or uncovered state for an infrared sensor; no field in this class stores it.
    ''' </summary>
    Public Enum SersorIRStatus
        Uncover = 0
        Cover = 1
    End Enum

    Public ReadOnly DeviceID As Integer
    Public ReadOnly SensorID As SensorIDConstants
    Public Enum SensorIDConstants
        IR = 0
        AnalogIR = 1
        LaserRanging = 2
    End Enum

End Class
