Imports DORROVIKSample

''' <summary>The program's jobs, through frmSample as the program shows it.</summary>
Public Class ProgramTests
    <Fact>
    Public Sub StartShowsDefaultsWithSettingsDisabled()
        Using oForm As New frmSample
            oForm.Show()
            ' Lets anything queued while the form was shown be processed before the controls are
            ' read.
            Application.DoEvents()
            ' The patterns fix only the shape of the version text, such as " v1.2 R3", not its
            ' numbers.
            Assert.Matches(" v\d+\.\d+ R\d+$", oForm.Text)
            Assert.Matches("^SDK Version: v\d+\.\d+ R\d+$", oForm.lblSdkVersion.Text)
            Assert.Equal("Auto", oForm.cbxPort.Items(0))
            Assert.Equal("9600", oForm.cbxBaudrate.Text)
            Assert.False(oForm.cbxBaudrate.Enabled)
            Assert.Equal("High", oForm.cbxVolume.Text)
            Assert.Equal("TK1-TK2-TK3", oForm.cbxSequence.Text)
            Assert.Equal({"Enable", "Enable", "Enable"}, {oForm.cbxTrack1Decode.Text, oForm.cbxTrack2Decode.Text, oForm.cbxTrack3Decode.Text})
            Assert.Equal({"%", ";", "+", "?", "?", "?"}, {oForm.rtbTrack1SS.Text, oForm.rtbTrack2SS.Text, oForm.rtbTrack3SS.Text, oForm.rtbTrack1ES.Text, oForm.rtbTrack2ES.Text, oForm.rtbTrack3ES.Text})
            ' Defaults are already shown, but with no reader connected the settings panel stays
            ' disabled.
            Assert.False(oForm.pnlItems.Enabled)
        End Using
    End Sub
End Class
