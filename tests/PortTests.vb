Imports System.Runtime.InteropServices
Imports DORROVIKSample

''' <summary>
''' Ports that come and go while frmSample runs, with the stand-in on COM8. Mono sends no
''' WM_DEVICECHANGE, so the tests post the one Windows sends to the host's serial port window.
''' </summary>
Public Class PortTests
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVNODES_CHANGED As Integer = &H7
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure DEV_BROADCAST_PORT
        Public Size As Integer
        Public DeviceType As Integer
        Public Reserved As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public Name As String
    End Structure

    ''' <summary>Posts WM_DEVICECHANGE to the window of frmSample's host's MSComm, naming szPort if given.</summary>
    Private Shared Sub PostDeviceChange(ByVal oForm As frmSample, ByVal iEvent As Integer, Optional ByVal szPort As String = Nothing)
        Const FLAGS As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim oHost As Object = GetType(frmSample).GetProperty("_host", FLAGS).GetValue(oForm)
        Dim oMSComm As Object = GetType(Host).GetField("m_oPorts", FLAGS).GetValue(oHost)(0)
        Dim oWindow As Form = oMSComm.GetType().GetProperty("m_oWinMsg", FLAGS).GetValue(oMSComm)
        Dim oPort As New DEV_BROADCAST_PORT With {.Size = Marshal.SizeOf(GetType(DEV_BROADCAST_PORT)), .DeviceType = 3, .Name = szPort}
        Dim pPort As IntPtr = Marshal.AllocHGlobal(oPort.Size)
        Marshal.StructureToPtr(oPort, pPort, False)
        oWindow.GetType().GetMethod("PostMessage").Invoke(oWindow, New Object() {Message.Create(oWindow.Handle, WM_DEVICECHANGE, New IntPtr(iEvent), pPort)})
        ' The message is handled here; the rescan it may start waits 500 ms.
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do While oWatch.ElapsedMilliseconds < 1000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Marshal.FreeHGlobal(pPort)
    End Sub

    <Fact>
    Public Sub PortListFollowsPlugAndUnplug()
        Using oForm As New frmSample
            oForm.Show()
            Using oReader As New StandIn("--port", "COM8")
                PostDeviceChange(oForm, DBT_DEVNODES_CHANGED)
                Assert.Contains("COM8", oForm.cbxPort.Items.Cast(Of String)())
            End Using
            PostDeviceChange(oForm, DBT_DEVNODES_CHANGED)
            Assert.DoesNotContain("COM8", oForm.cbxPort.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub RemovingTheConnectedPortDisconnects()
        Using oForm As New frmSample
            Using oReader As New StandIn("--port", "COM8")
                oForm.Show()
                oForm.cbxPort.SelectedItem = "COM8"
                oForm.btnConnect.PerformClick()
                Assert.Equal("Disconnect", oForm.btnConnect.Text)
            End Using
            PostDeviceChange(oForm, DBT_DEVICEREMOVECOMPLETE, "COM8")
            Assert.Equal("Connect", oForm.btnConnect.Text)
            Assert.False(oForm.pnlItems.Enabled)
            Assert.True(oForm.cbxPort.Enabled)
            Assert.DoesNotContain("COM8", oForm.cbxPort.Items.Cast(Of String)())
            ' The library still holds the vanished port: closing it ends its receive thread,
            ' which would otherwise outlive the test.
            Const FLAGS As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            Dim oDorrovik As Object = GetType(frmSample).GetProperty("_dorrovik", FLAGS).GetValue(oForm)
            Dim oGNetPlus As Object = GetType(DORROVIK).GetProperty("_gNetPlus", FLAGS).GetValue(oDorrovik)
            oGNetPlus.GetType().GetProperty("PortOpen").SetValue(oGNetPlus, False)
        End Using
    End Sub
End Class
