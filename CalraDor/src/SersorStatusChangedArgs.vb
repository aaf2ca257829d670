''' <summary>
''' Carries a sensor status change: the device and sensor IDs pass to the base constructor, and the
''' read-only Status is fixed at construction.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
<System.Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Status: {Status}")> _
Friend Class SersorStatusChangedArgs
    Inherits SersorEventArgsBase

    Public ReadOnly Status As SersorIRStatus

    Public Sub New(iDeviceID As Integer, iSensorID As SensorIDConstants, iStatus As SersorIRStatus)
        MyBase.New(iDeviceID, iSensorID)
        Status = iStatus
    End Sub
End Class
