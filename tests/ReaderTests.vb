Imports DORROVIKSample

''' <summary>Connect, Get, Set and Disconnect, through frmSample with the stand-in reader.</summary>
Public Class ReaderTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh form, and Dispose runs
    ''' after it.
    ''' </summary>
    Private ReadOnly oForm As New frmSample
    Private oReader As StandIn

    ''' <summary>
    ''' Disconnects before the stand-in stops, so that no receive thread outlives the test. Once
    ''' the stand-in has gone, MSComm closes the failed port itself, the reader no longer reads as
    ''' connected, and Disconnect leaves GNetPlus's receive thread running.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The button toggles, so it is clicked only while connected; clicking it in the "Connect"
        ' state would start a connection instead.
        If oForm.btnConnect.Text = "Disconnect" Then oForm.btnConnect.PerformClick()
        oForm.Dispose()
        If oReader IsNot Nothing Then oReader.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the form so a call can chain onto it, as the Disconnect test does with a second
    ''' click.
    ''' </summary>
    Private Shared Function Connect(ByVal oForm As frmSample, ByVal szPort As String) As frmSample
        ' Shows the form only if it is hidden, so a test may show it and change a field before
        ' connecting.
        If oForm.Visible = False Then oForm.Show()
        oForm.cbxPort.SelectedItem = szPort
        oForm.btnConnect.PerformClick()
        ' Handles messages queued by the connect before the test reads the log and labels.
        Application.DoEvents()
        Return oForm
    End Function

    <Fact>
    Public Sub ConnectAutoShowsVersionAndReadsSettings()
        oReader = New StandIn()
        oForm.Show()
        ' Volume is set to "Mute" first, so reading "High" afterwards proves the setting came from
        ' the reader.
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
    End Sub

    <Fact>
    Public Sub DisconnectClosesThePortAndDisablesSettings()
        oReader = New StandIn()
        ' The second click on the returned form disconnects.
        Connect(oForm, "COM7").btnConnect.PerformClick()
        Assert.Contains("Disconnect to reader.", oForm.rtbLog.Text)
        Assert.Equal("Connect", oForm.btnConnect.Text)
        ' The label keeps its prefix while the version text is cleared.
        Assert.Equal("ROM Version: ", oForm.lblRomVersion.Text)
        Assert.False(oForm.pnlItems.Enabled)
        Assert.True(oForm.cbxPort.Enabled)
    End Sub

    <Fact>
    Public Sub SetKeepsEverySettingAcrossReconnect()
        oReader = New StandIn()
        Connect(oForm, "COM7")
        oForm.cbxVolume.Text = "Low"
        oForm.cbxSequence.Text = "TK3-TK2-TK1"
        oForm.nudShutdownTime.Value = 45.5D
        oForm.cbxTrack2Decode.Text = "Required"
        oForm.btnSet.PerformClick()
        Assert.Contains("Set settings successful.", oForm.rtbLog.Text)
        oForm.btnConnect.PerformClick()
        ' Volume is changed to "High" after disconnecting, so the reconnect must read "Low" back
        ' from the reader rather than keep the form's value.
        oForm.cbxVolume.Text = "High"
        Connect(oForm, "COM7")
        ' InvariantCulture makes 45.5 print with a point in any culture.
        Assert.Equal({"Low", "TK3-TK2-TK1", "45.5", "Required"}, {oForm.cbxVolume.Text, oForm.cbxSequence.Text, oForm.nudShutdownTime.Value.ToString(Globalization.CultureInfo.InvariantCulture), oForm.cbxTrack2Decode.Text})
    End Sub

    <Fact>
    Public Sub SetBringsTheConverterTo9600()
        oReader = New StandIn("--baud", "19200")
        Connect(oForm, "Auto")
        Assert.Contains("USB Convert Baudrate Setting is 19200 now. Please set once to make it to be 9600.", oForm.rtbLog.Text)
        oForm.btnSet.PerformClick()
        Assert.Contains("USB Convert Baudrate Setting has changed to 9600 successful.", oForm.rtbLog.Text)
        oForm.btnConnect.PerformClick()
        ' The log is cleared so the old warning cannot satisfy the check after reconnecting.
        oForm.rtbLog.Clear()
        Connect(oForm, "COM7")
        Assert.DoesNotContain("USB Convert Baudrate Setting is", oForm.rtbLog.Text)
    End Sub

    <Fact>
    Public Sub ConnectFailsWhenNoReaderAnswers()
        ' The port exists, but no reader answers on it.
        oReader = New StandIn("--answer", "no")
        Connect(oForm, "COM7")
        Assert.Contains("Connect Failed! (COM7)", oForm.rtbLog.Text)
        Assert.Equal("Connect", oForm.btnConnect.Text)
        Assert.False(oForm.pnlItems.Enabled)
    End Sub
    <Fact>
    Public Sub SaveWritesTheSettingsFile()
        ' A unique temp name keeps runs apart. The file is read and then deleted before the
        ' asserts, so a failing assert leaves no file behind.
        Dim szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini")
        oReader = New StandIn()
        Connect(oForm, "COM7")
        ' The dialog is modal and the click blocks until it closes, so the answer must be
        ' registered before the click; its timer runs inside the dialog's own message loop.
        ChooseFile("Save As", szPath, "Save")
        oForm.btnSave.PerformClick()
        ' Read as Unicode, the encoding the save writes in.
        Dim szLines As String() = IO.File.ReadAllLines(szPath, Text.Encoding.Unicode)
        IO.File.Delete(szPath)
        Assert.Contains("Save setting successful.", oForm.rtbLog.Text)
        ' Values are stored as character codes: 37 is "%", the default Track 1 start sentinel.
        Assert.Equal({"Device Name: DORROVIK", "ROM Version: DORROVIK STAND-IN 1.00", "Volume=3", "Sequence of Track Output=0", "Automatic Shutdown Time=300"}, szLines.Take(5))
        Assert.Contains("Start Sentinel of Track 1=37", szLines)
        Assert.Contains("Decode Mode of Track 3=2", szLines)
    End Sub

    <Fact>
    Public Sub LoadAppliesGoodLinesAndLogsBadOnes()
        Dim szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini")
        ' A bad Volume value sits among good lines: load logs it, applies the rest and still
        ' reports success.
        IO.File.WriteAllLines(szPath, {"Device Name: DORROVIK", "Volume=x", "Sequence of Track Output=2", "Start Sentinel of Track 1=2", "Parsing Out Rule=65,37,16"}, Text.Encoding.Unicode)
        oReader = New StandIn()
        Connect(oForm, "COM7")
        ChooseFile("Open", szPath, "Open")
        oForm.btnLoad.PerformClick()
        Assert.Contains("Wrong parameter of Volume. parameter = x", oForm.rtbLog.Text)
        Assert.Contains("Load setting successful.", oForm.rtbLog.Text)
        ' Sentinel code 2 shows as the name <STX> rather than the raw character.
        Assert.Equal({"High", "TK2-TK1-TK3", "<STX>", "A[TK1]"}, {oForm.cbxVolume.Text, oForm.cbxSequence.Text, oForm.rtbTrack1SS.Text, oForm.rtbParsingOutput.Text})
        ' "%" then FF is an escaped FF byte, shown as such.
        IO.File.WriteAllLines(szPath, {"Parsing Out Rule=37,255"}, Text.Encoding.Unicode)
        ChooseFile("Open", szPath, "Open")
        oForm.btnLoad.PerformClick()
        Assert.Equal("{FFh}", oForm.rtbParsingOutput.Text)
        ' Save writes an empty rule as the key alone.
        IO.File.WriteAllLines(szPath, {"Parsing Out Rule"}, Text.Encoding.Unicode)
        ChooseFile("Open", szPath, "Open")
        oForm.btnLoad.PerformClick()
        IO.File.Delete(szPath)
        ' Deleted before the assert, so the file goes even if the assert fails.
        Assert.Equal("", oForm.rtbParsingOutput.Text)
    End Sub

    <Fact>
    Public Sub EditedParsingRuleIsSetAndReadBack()
        oReader = New StandIn()
        Connect(oForm, "COM7")
        ' Registered before the click because the editor is modal and the click returns only after
        ' OK is pressed.
        WhenShown("Parsing Output Rule",
            Sub(oDialog)
                Dim oEditor As frmParsingOutputRuleEditor = oDialog
                ' The text holds "%", which the rule format uses as an escape; the round trip
                ' below shows it comes back as a literal character.
                oEditor.txtText.Text = "A%"
                oEditor.btnAddText.PerformClick()
                oEditor.cbxToken.SelectedItem = "[TK2-1]"
                oEditor.btnInsertToken.PerformClick()
                oEditor.btnOK.PerformClick()
            End Sub)
        oForm.btnEditParsing.PerformClick()
        Assert.Equal("A%[TK2-1]", oForm.rtbParsingOutput.Text)
        WhenShown("Parsing Output Rule",
            Sub(oDialog)
                Dim oEditor As frmParsingOutputRuleEditor = oDialog
                oEditor.btnClear.PerformClick()
                ' Clearing and then cancelling must leave the form's rule unchanged.
                oEditor.btnCancel.PerformClick()
            End Sub)
        oForm.btnEditParsing.PerformClick()
        Assert.Equal("A%[TK2-1]", oForm.rtbParsingOutput.Text)
        oForm.btnSet.PerformClick()
        ' The box is cleared so that the text after Get comes from the reader, not from what was
        ' left in the box.
        oForm.rtbParsingOutput.Clear()
        oForm.btnGet.PerformClick()
        Assert.Equal("A%[TK2-1]", oForm.rtbParsingOutput.Text)
    End Sub

    <Fact>
    Public Sub SentinelsTakeTypedAndSelectedCharacters()
        ' Both handlers are protected, so reflection calls them to simulate typing and a
        ' double-click without real input.
        Dim oOnKeyPress = GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim oOnDoubleClick = GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        oReader = New StandIn()
        Connect(oForm, "COM7")
        oOnKeyPress.Invoke(oForm.rtbTrack1ES, {New KeyPressEventArgs("#"c)})
        Assert.Equal("#", oForm.rtbTrack1ES.Text)
        WhenShown("Select Character",
            Sub(oDialog)
                Dim oSelect As frmInvisibleCharacterSelect = oDialog
                ' Index 2 is the entry that yields <STX>, as asserted below.
                oSelect.lstCharacters.SelectedIndex = 2
                oSelect.btnOK.PerformClick()
            End Sub)
        oOnDoubleClick.Invoke(oForm.rtbTrack2SS, {New MouseEventArgs(MouseButtons.Left, 2, 1, 1, 0)})
        Assert.Equal("<STX>", oForm.rtbTrack2SS.Text)
        ' Cancelling the picker leaves the sentinel as it was.
        WhenShown("Select Character", Sub(oDialog) DirectCast(oDialog, frmInvisibleCharacterSelect).btnCancel.PerformClick())
        oOnDoubleClick.Invoke(oForm.rtbTrack2SS, {New MouseEventArgs(MouseButtons.Left, 2, 1, 1, 0)})
        Assert.Equal("<STX>", oForm.rtbTrack2SS.Text)
        ' Set, disconnect and reconnect prove both the typed and the picked sentinels were stored
        ' in the reader.
        oForm.btnSet.PerformClick()
        oForm.btnConnect.PerformClick()
        Connect(oForm, "COM7")
        Assert.Equal({"#", "<STX>"}, {oForm.rtbTrack1ES.Text, oForm.rtbTrack2SS.Text})
    End Sub
End Class
