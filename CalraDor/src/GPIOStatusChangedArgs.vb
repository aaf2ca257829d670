''' <summary>
''' Event arguments that add two read-only integers, Mask and Status, to the device and source IDs
''' held by DeviceEventArgsBase. All four values are set once, in the constructor.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute(), _
System.Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}, Mask: {Mask}, Status: {Status}")> _
Friend Class GPIOStatusChangedArgs
    Inherits DeviceEventArgsBase

    Public ReadOnly Mask As Integer
    Public ReadOnly Status As Integer

    Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceEventArgsBase.DeviceSourceIDConstants, ByVal iMask As Integer, ByVal iStatus As Integer)
        MyBase.New(iDeviceID, iSourceID)
        Mask = iMask
        Status = iStatus
    End Sub
End Class
