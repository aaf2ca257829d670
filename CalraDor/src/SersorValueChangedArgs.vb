''' <summary>
''' Carries a changed integer sensor reading: the device and sensor IDs pass to the base
''' constructor, and the read-only Value is fixed at construction.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
<System.Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Value: {Value}")> _
Friend Class SersorValueChangedArgs
    Inherits SersorEventArgsBase

    Public ReadOnly Value As Integer

    Public Sub New(iDeviceID As Integer, iSensorID As SensorIDConstants, iValue As Integer)
        MyBase.New(iDeviceID, iSensorID)
        Me.Value = iValue
    End Sub



End Class
