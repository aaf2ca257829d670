''' <summary>
''' The host's ports, listed and watched through the library's serial (MSComm) and USB HID
''' (GHIDComm) port classes.
''' </summary>
Public Class Host
    Public Enum PortState
        Plug
        Unplug
        ''' <summary>The port went away while it was open.</summary>
        Blocked
    End Enum

    Public Event OnPortStateChanged(ByVal sender As Object, ByVal portName As String, ByVal portState As PortState)

    Private ReadOnly m_oPorts As IMSComm() = {New MSComm(), New GHIDComm("USB (Name)")}
    Private ReadOnly m_oPortNames As New List(Of String)

    Public Sub New()
        For Each oPort As IMSComm In m_oPorts
            AddHandler oPort.OnPort, AddressOf Port_OnPort
        Next
    End Sub

    ''' <summary>Lists the ports anew; GetPortName reads that list.</summary>
    Public Function GetPortCount() As Integer
        m_oPortNames.Clear()
        For Each oPort As IMSComm In m_oPorts
            For i As Integer = 0 To oPort.NumberOfCommPorts - 1
                m_oPortNames.Add(oPort.EnumCommPort(i))
            Next
        Next
        Return m_oPortNames.Count
    End Function

    Public Function GetPortName(ByVal index As Integer) As String
        Return m_oPortNames(index)
    End Function

    Private Sub Port_OnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal szPortName As String)
        Select Case iAction
            Case IMSComm.CommPortEventConstants.comEvPlugin
                RaiseEvent OnPortStateChanged(Me, szPortName, PortState.Plug)
            Case IMSComm.CommPortEventConstants.comEvRemove
                ' The host never opens its ports: a connection holds its port open in another
                ' MSComm, as the reader's does.
                If MSComm.IsPortOpen(szPortName) Then
                    RaiseEvent OnPortStateChanged(Me, szPortName, PortState.Blocked)
                Else
                    RaiseEvent OnPortStateChanged(Me, szPortName, PortState.Unplug)
                End If
            Case IMSComm.CommPortEventConstants.comEvRemoveClosed
                RaiseEvent OnPortStateChanged(Me, szPortName, PortState.Blocked)
        End Select
    End Sub
End Class
