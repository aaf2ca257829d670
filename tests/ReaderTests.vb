Imports DORROVIKSample

''' <summary>Connect, Get, Set and Disconnect, through frmSample with the stand-in reader.</summary>
Public Class ReaderTests
    Implements IDisposable

    Private ReadOnly oForm As New frmSample

    ''' <summary>Leaves the reader disconnected, so that no receive thread outlives the test.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If oForm.btnConnect.Text = "Disconnect" Then oForm.btnConnect.PerformClick()
        oForm.Dispose()
    End Sub

    Private Shared Function Connect(ByVal oForm As frmSample, ByVal szPort As String) As frmSample
        If oForm.Visible = False Then oForm.Show()
        oForm.cbxPort.SelectedItem = szPort
        oForm.btnConnect.PerformClick()
        Application.DoEvents()
        Return oForm
    End Function

    <Fact>
    Public Sub ConnectAutoShowsVersionAndReadsSettings()
        Using oReader As New StandIn()
            oForm.Show()
            oForm.cbxVolume.Text = "Mute"
            Connect(oForm, "Auto")
            Assert.Equal("ROM Version: DORROVIK STAND-IN 1.00", oForm.lblRomVersion.Text)
            Assert.Contains("USB Convert Version is", oForm.rtbLog.Text)
            Assert.Contains("Connect to reader Successful.", oForm.rtbLog.Text)
            Assert.Contains("Get settings successful.", oForm.rtbLog.Text)
            Assert.DoesNotContain("USB Convert Baudrate Setting is", oForm.rtbLog.Text)
            Assert.Equal("High", oForm.cbxVolume.Text)
            Assert.Equal("Disconnect", oForm.btnConnect.Text)
            Assert.True(oForm.pnlItems.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectClosesThePortAndDisablesSettings()
        Using oReader As New StandIn()
            Connect(oForm, "COM7").btnConnect.PerformClick()
            Assert.Contains("Disconnect to reader.", oForm.rtbLog.Text)
            Assert.Equal("Connect", oForm.btnConnect.Text)
            Assert.Equal("ROM Version: ", oForm.lblRomVersion.Text)
            Assert.False(oForm.pnlItems.Enabled)
            Assert.True(oForm.cbxPort.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SetKeepsEverySettingAcrossReconnect()
        Using oReader As New StandIn()
            Connect(oForm, "COM7")
            oForm.cbxVolume.Text = "Low"
            oForm.cbxSequence.Text = "TK3-TK2-TK1"
            oForm.nudShutdownTime.Value = 45.5D
            oForm.cbxTrack2Decode.Text = "Required"
            oForm.btnSet.PerformClick()
            Assert.Contains("Set settings successful.", oForm.rtbLog.Text)
            oForm.btnConnect.PerformClick()
            oForm.cbxVolume.Text = "High"
            Connect(oForm, "COM7")
            Assert.Equal({"Low", "TK3-TK2-TK1", "45.5", "Required"}, {oForm.cbxVolume.Text, oForm.cbxSequence.Text, oForm.nudShutdownTime.Value.ToString(Globalization.CultureInfo.InvariantCulture), oForm.cbxTrack2Decode.Text})
        End Using
    End Sub

    <Fact>
    Public Sub SetBringsTheConverterTo9600()
        Using oReader As New StandIn("--baud", "19200")
            Connect(oForm, "Auto")
            Assert.Contains("USB Convert Baudrate Setting is 19200 now. Please set once to make it to be 9600.", oForm.rtbLog.Text)
            oForm.btnSet.PerformClick()
            Assert.Contains("USB Convert Baudrate Setting has changed to 9600 successful.", oForm.rtbLog.Text)
            oForm.btnConnect.PerformClick()
            oForm.rtbLog.Clear()
            Connect(oForm, "COM7")
            Assert.DoesNotContain("USB Convert Baudrate Setting is", oForm.rtbLog.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectFailsWhenNoReaderAnswers()
        Using oReader As New StandIn("--answer", "no")
            Connect(oForm, "COM7")
            Assert.Contains("Connect Failed! (COM7)", oForm.rtbLog.Text)
            Assert.Equal("Connect", oForm.btnConnect.Text)
            Assert.False(oForm.pnlItems.Enabled)
        End Using
    End Sub
End Class
