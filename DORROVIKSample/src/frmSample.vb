' Lets a user connect to a reader through the CalraDor library, copy its settings into form
' controls, edit them, write them back, and keep them in a text file of key=value lines. Form load
' builds the option lists, six sentinel boxes and the parsing-rule box, and it creates the host
' and device objects that every later handler uses. Connecting scans one port or all ports, then
' clicks Get so the controls show the device's values. Set writes each control to the device,
' calls UpdateSettingsToRegister and then checks the USB converter baud rate. Save and Load move
' the same control values to and from a Unicode file, using the SETTING_PREFIX strings as keys.
Imports System.Windows.Forms

Public Class frmSample

#Region "--- Constants ---"
    ''' <summary>
    ''' TIME_OUT and RETRY_TIMES go to the DORROVIK constructor. RETRY_TIMES also limits the
    ''' converter baud loop in BtnSet_Click, where "0 To RETRY_TIMES" allows four attempts.
    ''' </summary>
    Private Const TIME_OUT As Integer = 3
    Private Const RETRY_TIMES As Integer = 3
    ''' <summary>
    ''' Target rate for the USB converter. StartConnection warns when the converter reports another
    ''' rate, BtnSet_Click tries to set it, and the combo item carrying this value is the one built
    ''' with the leading True.
    ''' </summary>
    Private Const HID_BAUDRATE As Integer = 9600
#End Region

#Region "---- Members ----"
    ''' <summary>
    ''' WithEvents is what lets _host_OnPortStateChanged use a Handles clause, so plug and unplug
    ''' notices update cbxPort.
    ''' </summary>
    Private WithEvents _host As CalraDor.Host
    ''' <summary>
    ''' Created in frmSample_Load. Only _host_OnPortStateChanged checks it for Nothing; every button
    ''' handler assumes Load has already run.
    ''' </summary>
    Private WithEvents _dorrovik As CalraDor.DORROVIK = Nothing
    ''' <summary>
    ''' Used for the window caption and as the application name when the last COM port is read with
    ''' GetSetting.
    ''' </summary>
    Private _title As String = My.Application.Info.Title
    ''' <summary>
    ''' The order is fixed by frmSample_Load: items 0-2 are the start sentinels of tracks 1-3, and
    ''' items 3-5 are the end sentinels. Get, Set, Save and Load all address the boxes by these
    ''' positions, so reordering the Adds changes every mapping.
    ''' </summary>
    Private m_oAsciiTextBoxList As New List(Of ASCIICharacterBox)
    ''' <summary>
    ''' Held in a field so that one delegate instance is attached to all six sentinel boxes.
    ''' </summary>
    Private m_ASCIICharacterBoxMouseDoubleClick As EventHandler(Of MouseEventArgs) = AddressOf ASCIICharacterBox_MouseDoubleClick

    ''' <summary>
    ''' Each appendLog call takes one of these colours for the text it adds.
    ''' </summary>
    Private ReadOnly TEXT_COLOR_INFORMATION As Color = Color.Black
    Private ReadOnly TEXT_COLOR_SUCCESSFUL As Color = Color.Blue
    Private ReadOnly TEXT_COLOR_FAILED As Color = Color.Red

    ''' <summary>
    ''' Holds the parsing rule bytes in ParsingData. Get, the editor and Load replace them, while
    ''' Set and Save read them. ShowContent is called after each replacement to refresh
    ''' rtbParsingOutput.
    ''' </summary>
    Private m_oParsingOutputRuleBox As ParsingOutputRuleBox
#End Region

#Region "--- Constant string of Setting Prefix ---"
    ''' <summary>
    ''' These strings are the keys of the settings file. Save writes them and Load matches them
    ''' exactly in a Select Case, so changing any text makes older files lose that setting.
    ''' </summary>
    Private ReadOnly SETTING_PREFIX_VOLUME As String = "Volume"
    Private ReadOnly SETTING_PREFIX_SEQUENCE_OF_TRACK As String = "Sequence of Track Output"
    Private ReadOnly SETTING_PREFIX_AUTOMATIC_SHUTDOWN_TIME As String = "Automatic Shutdown Time"
    Private ReadOnly SETTING_PREFIX_START_SENTINEL_OF_TRACK_1 As String = "Start Sentinel of Track 1"
    Private ReadOnly SETTING_PREFIX_START_SENTINEL_OF_TRACK_2 As String = "Start Sentinel of Track 2"
    Private ReadOnly SETTING_PREFIX_START_SENTINEL_OF_TRACK_3 As String = "Start Sentinel of Track 3"
    Private ReadOnly SETTING_PREFIX_END_SENTINEL_OF_TRACK_1 As String = "End Sentinel of Track 1"
    Private ReadOnly SETTING_PREFIX_END_SENTINEL_OF_TRACK_2 As String = "End Sentinel of Track 2"
    Private ReadOnly SETTING_PREFIX_END_SENTINEL_OF_TRACK_3 As String = "End Sentinel of Track 3"
    Private ReadOnly SETTING_PREFIX_DECODE_MODE_OF_TRACK_1 As String = "Decode Mode of Track 1"
    Private ReadOnly SETTING_PREFIX_DECODE_MODE_OF_TRACK_2 As String = "Decode Mode of Track 2"
    Private ReadOnly SETTING_PREFIX_DECODE_MODE_OF_TRACK_3 As String = "Decode Mode of Track 3"
    Private ReadOnly SETTING_PREFIX_PARSING_OUT_RULE As String = "Parsing Out Rule"
#End Region

#Region "--- Last File Name ----"
    ''' <summary>
    ''' Only suggested as the name in the save dialog. It changes after a save is confirmed, and the
    ''' load dialog does not use it.
    ''' </summary>
    Private m_szLastFileName As String = My.Computer.FileSystem.SpecialDirectories.Desktop + "\DORROVIK_BT_Settings"
#End Region


#Region "---- Form Methods ----"
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Opens the character picker modally for the box that was double-clicked. The DirectCast
    ''' requires the event's sender to be the ASCIICharacterBox itself, which holds because the
    ''' handler is attached only to the boxes in m_oAsciiTextBoxList.
    ''' </summary>
    Private Sub ASCIICharacterBox_MouseDoubleClick( _
            ByVal sender As Object, _
            ByVal e As MouseEventArgs)
        Dim nReturn As Integer

        ' Using disposes the picker once its result has been read.
        Using oSelect As New frmInvisibleCharacterSelect
            nReturn = oSelect.ShowWindow(Me)
            ' Only the low byte is kept. ShowWindow returns &HFF when cancelled, which leaves the
            ' current character unchanged.
            nReturn = nReturn And &HFF

            With DirectCast(sender, ASCIICharacterBox)
                ' Example: a return of &H141 is masked to &H41 and stored in Character, while
                ' &H1FF becomes &HFF and leaves the box as it was.
                If nReturn <> &HFF Then
                    .Character = nReturn
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The order matters here. _host must exist before RefreshPortList asks it for ports, and
    ''' _dorrovik must exist before lblSdkVersion is filled and before any button can be used.
    ''' </summary>
    Private Sub frmSample_Load( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles MyBase.Load
        ' Example: a title "Tool" with version 1.2 and revision 7 gives "Tool v1.2 R7". The build
        ' number is not shown.
        Me.Text = _title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & " R" & My.Application.Info.Version.Revision
        _host = New CalraDor.Host
        _dorrovik = New CalraDor.DORROVIK(TIME_OUT, RETRY_TIMES)
        lblSdkVersion.Text = "SDK Version: " + _dorrovik.SdkVersion
        ' The stored port name, or "Auto" when none is stored, becomes the default in
        ' RefreshPortList. A name that matches no current port leaves index 0 ("Auto") selected.
        RefreshPortList(GetSetting(_title, "Comm", "LastCommPort", "Auto"))

        ' The value of the selected item is later read by StartConnection as the baud rate for
        ' Connect. The AUTO entry passes its value 0 just like the numeric entries.
        With cbxBaudrate.Items
            .Clear()
            .Add(New CalraDor.ComboBoxItem(0, "AUTO"))
            .Add(New CalraDor.ComboBoxItem(115200, "115200"))
            .Add(New CalraDor.ComboBoxItem(57600, "57600"))
            .Add(New CalraDor.ComboBoxItem(38400, "38400"))
            .Add(New CalraDor.ComboBoxItem(19200, "19200"))
            .Add(New CalraDor.ComboBoxItem(True, HID_BAUDRATE, "9600"))
            .Add(New CalraDor.ComboBoxItem(4800, "4800"))
            .Add(New CalraDor.ComboBoxItem(2400, "2400"))
            CalraDor.ComboBoxItem.SelectDefaultItem(cbxBaudrate)
        End With

        ' One item in each of these lists is built with a leading True argument, and
        ' SelectDefaultItem is called only after all items are present.
        With cbxVolume.Items
            .Clear()
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.Volume.Mute, "Mute"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.Volume.Low, "Low"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.Volume.Medium, "Medium"))
            .Add(New CalraDor.ComboBoxItem(True, CalraDor.Parameters.Volume.High, "High"))
            CalraDor.ComboBoxItem.SelectDefaultItem(cbxVolume)
        End With

        With cbxSequence.Items
            .Clear()
            .Add(New CalraDor.ComboBoxItem(True, CalraDor.Parameters.OutputSequence.TK1_TK2_TK3, "TK1-TK2-TK3"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.OutputSequence.TK1_TK3_TK2, "TK1-TK3-TK2"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.OutputSequence.TK2_TK1_TK3, "TK2-TK1-TK3"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.OutputSequence.TK2_TK3_TK1, "TK2-TK3-TK1"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.OutputSequence.TK3_TK1_TK2, "TK3-TK1-TK2"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.OutputSequence.TK3_TK2_TK1, "TK3-TK2-TK1"))
            ' The codes are not contiguous. They go to the reader and into saved files unchanged.
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.OutputSequence.Parsing_Output, "Parsing Output"))
            CalraDor.ComboBoxItem.SelectDefaultItem(cbxSequence)
        End With

        ' The three decode lists are built the same way, with Enable as the item carrying the
        ' leading True in each.
        With cbxTrack1Decode.Items
            .Clear()
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.DecodeMode.Disable, "Disable"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.DecodeMode.Required, "Required"))
            .Add(New CalraDor.ComboBoxItem(True, CalraDor.Parameters.DecodeMode.Enable, "Enable"))
            CalraDor.ComboBoxItem.SelectDefaultItem(cbxTrack1Decode)
        End With

        With cbxTrack2Decode.Items
            .Clear()
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.DecodeMode.Disable, "Disable"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.DecodeMode.Required, "Required"))
            .Add(New CalraDor.ComboBoxItem(True, CalraDor.Parameters.DecodeMode.Enable, "Enable"))
            CalraDor.ComboBoxItem.SelectDefaultItem(cbxTrack2Decode)
        End With

        With cbxTrack3Decode.Items
            .Clear()
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.DecodeMode.Disable, "Disable"))
            .Add(New CalraDor.ComboBoxItem(CalraDor.Parameters.DecodeMode.Required, "Required"))
            .Add(New CalraDor.ComboBoxItem(True, CalraDor.Parameters.DecodeMode.Enable, "Enable"))
            CalraDor.ComboBoxItem.SelectDefaultItem(cbxTrack3Decode)
        End With

        ' Each box wraps one rich text box. The Add order below is what later code relies on for
        ' its index mapping.
        With m_oAsciiTextBoxList
            'Add items
            .Add(New ASCIICharacterBox(rtbTrack1SS, &HFF, Asc("%"), Asc("%")))
            .Add(New ASCIICharacterBox(rtbTrack2SS, &HFF, Asc(";"), Asc(";")))
            .Add(New ASCIICharacterBox(rtbTrack3SS, &HFF, Asc("+"), Asc("+")))

            ' End Sentinel default value
            .Add(New ASCIICharacterBox(rtbTrack1ES, &HFF, Asc("?"), Asc("?")))
            .Add(New ASCIICharacterBox(rtbTrack2ES, &HFF, Asc("?"), Asc("?")))
            .Add(New ASCIICharacterBox(rtbTrack3ES, &HFF, Asc("?"), Asc("?")))

            ' Register double click event.
            For Each oTextBox As ASCIICharacterBox In m_oAsciiTextBoxList
                AddHandler oTextBox.MouseDoubleClick, m_ASCIICharacterBoxMouseDoubleClick
            Next
        End With

        ' Created last in Load. It wraps rtbParsingOutput, which shows the rule whenever
        ' ShowContent is called.
        m_oParsingOutputRuleBox = New ParsingOutputRuleBox(rtbParsingOutput)
    End Sub

    ''' <summary>
    ''' With no default given, only the current SelectedText of cbxPort can keep a selection across
    ''' the rebuild.
    ''' </summary>
    Private Sub RefreshPortList()
        RefreshPortList(Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds the port list as "Auto" followed by every port _host reports, in its order, and
    ''' then selects the earlier text or the default if it is still present. Example: empty
    ''' SelectedText, default "COM3", ports COM1 and COM3 give Auto, COM1, COM3 with index 2
    ''' selected.
    ''' </summary>
    Private Sub RefreshPortList(ByVal szDefaultPort As String)
        Dim nPortCount As Integer = _host.GetPortCount
        Dim szPort As String
        Dim i As Integer
        Dim nSelectedIndex As Integer = -1

        With cbxPort
            Dim szSelectedPort As String = .SelectedText

            If szSelectedPort Is Nothing OrElse szSelectedPort.Length = 0 Then
                szSelectedPort = szDefaultPort
            End If

            ' An empty default is turned into Nothing so that it can never be matched against a
            ' port name.
            If szSelectedPort IsNot Nothing AndAlso szSelectedPort.Length = 0 Then
                szSelectedPort = Nothing
            End If

            With .Items
                .Clear()
                .Add("Auto")
                For i = 0 To nPortCount - 1
                    szPort = _host.GetPortName(i)

                    ' String.Equals compares by ordinal and is case-sensitive, so "com3" does not
                    ' match "COM3".
                    If szSelectedPort IsNot Nothing AndAlso _
                            String.Equals(szSelectedPort, szPort) = True Then
                        nSelectedIndex = .Add(szPort)
                    Else
                        .Add(szPort)
                    End If
                Next
            End With

            ' "Auto" is always added, so the count is at least one and an unmatched name falls
            ' back to index 0.
            If nSelectedIndex = -1 AndAlso .Items.Count > 0 Then
                nSelectedIndex = 0
            End If

            ' Any exception raised while changing the selection is caught and ignored.
            Try
                .SelectedIndex = nSelectedIndex
            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Keeps cbxPort in step with port events. Plug adds a port that is not yet listed. Unplug and
    ''' Blocked remove the port and move the selection, and Blocked also disconnects the device.
    ''' </summary>
    Private Sub _host_OnPortStateChanged( _
            ByVal sender As Object, _
            ByVal portName As String, _
            ByVal portState As CalraDor.Host.PortState) _
            Handles _host.OnPortStateChanged
        ' -1 means the port is not listed. Plug uses this to avoid duplicates, and Unplug uses it
        ' to skip removal.
        Dim i As Integer = cbxPort.FindStringExact(portName)

        Select Case portState
            Case CalraDor.Host.PortState.Plug
                If i <> -1 Then
                    Exit Sub
                End If

                i = cbxPort.Items.Add(portName)

                ' A new port takes the selection when nothing is selected, or when a device exists
                ' but is not connected. A live connection keeps its port selected.
                If cbxPort.SelectedIndex = -1 Then
                    cbxPort.SelectedIndex = i
                ElseIf _dorrovik IsNot Nothing AndAlso _dorrovik.IsConnected = False Then
                    cbxPort.SelectedIndex = i
                End If

            Case CalraDor.Host.PortState.Unplug, CalraDor.Host.PortState.Blocked
                If i <> -1 Then
                    cbxPort.Items.RemoveAt(i)

                    ' The selection stays at the same position or moves to the new last item.
                    ' Example: with Auto, COM1, COM3, removing index 2 leaves two items, so index
                    ' 1 (COM1) is selected.
                    If i < cbxPort.Items.Count Then
                        cbxPort.SelectedIndex = i
                    Else
                        cbxPort.SelectedIndex = cbxPort.Items.Count - 1
                    End If
                End If

                If portState = CalraDor.Host.PortState.Blocked Then
                    ' A Blocked event disconnects whichever port is connected, not only the
                    ' blocked one.
                    DisconnectDevice()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Disconnect is called, and the message logged, only while connected. The controls are reset
    ''' to the disconnected state in every case.
    ''' </summary>
    Private Sub DisconnectDevice()
        With _dorrovik
            If .IsConnected Then
                .Disconnect()
                appendLog("Disconnect to reader.", TEXT_COLOR_INFORMATION)
            End If
        End With

        changeDisconnectionStatus()
    End Sub

    ''' <summary>
    ''' Puts the form into its disconnected state. The caption "Connect" set here is what
    ''' btnConnect_Click branches on, and disabling pnlItems blocks settings work until a connection
    ''' exists.
    ''' </summary>
    Private Sub changeDisconnectionStatus()
        cbxPort.Enabled = True
        btnConnect.Text = "Connect"
        lblRomVersion.Text = "ROM Version: "
        pnlItems.Enabled = False
    End Sub

    ''' <summary>
    ''' Any exception from the connection attempt is logged in full with the information colour
    ''' instead of reaching the caller. When the call comes from btnConnect_Click, the cursor is
    ''' reset to Default after it returns.
    ''' </summary>
    Private Sub ConnectDevice()
        Try
            Me.StartConnection()
        Catch ex As Exception
            Me.appendLog(ex.ToString(), Me.TEXT_COLOR_INFORMATION)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a list of candidate ports and tries them in order, with Connect(port, baud) at device
    ''' address 0. The first successful connection ends the scan. An open-port error also ends it,
    ''' with no connection made. Any other failure is logged and the next port is tried.
    ''' </summary>
    Private Sub StartConnection()
        Dim aPortTable As New List(Of Object)
        Dim szBaudrate As String
        Dim bConnected As Boolean = False
        Dim oPort As Object
        Dim szPort As String
        Dim nCount As Integer
        Dim oOldCursor As Cursor

        ' Closing any existing connection first means each attempt starts from the disconnected UI
        ' and device state.
        DisconnectDevice()
        oOldCursor = Cursor
        Cursor = Cursors.WaitCursor

        With cbxPort
            ' Index 0 is always "Auto". The list is refreshed before it is copied so the scan
            ' covers the ports present now, and the refresh may also move the selection.
            If .SelectedIndex = 0 Then
                RefreshPortList()
                ' Starting at 1 leaves the "Auto" entry out of the scan.
                For nIndex As Integer = 1 To .Items.Count - 1
                    aPortTable.Add(.Items(nIndex))
                Next
            Else
                aPortTable.Add(.SelectedItem)
            End If
        End With

        szBaudrate = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxBaudrate)

        ' Example: with candidates COM1 and COM4, a failed Connect on COM1 without an open-port
        ' error logs "Connect Failed! (COM1)" and COM4 is tried next.
        For nCount = 0 To aPortTable.Count - 1
            With _dorrovik
                If .IsConnected Then
                    .Disconnect()
                End If

                .DeviceAddress = 0
                oPort = aPortTable(nCount)
                szPort = oPort.ToString()
                bConnected = False

                If .Connect(szPort, szBaudrate) = True Then
                    lblRomVersion.Text = "ROM Version: " + .GetRomVersion

                    System.Threading.Thread.Sleep(500)

                    Try
                        ' The connected port becomes the selection, so a scan started from "Auto"
                        ' ends showing the actual port. A failure here is ignored.
                        cbxPort.SelectedItem = oPort
                    Catch ex As Exception
                    End Try
                    bConnected = True
                Else
                    ' An open-port error stops the scan at once. The remaining ports are not tried
                    ' and bConnected stays False.
                    If .IsOpenPortError Then
                        Exit For
                    End If
                End If

                ' Both branches exit the loop, so a converter rate other than HID_BAUDRATE only
                ' produces a warning. Changing the rate happens later in BtnSet_Click.
                If bConnected Then
                    appendLog("USB Convert Version is " + .getUsbConverterVersion, TEXT_COLOR_INFORMATION)
                    Dim nConverterBaudrate As Integer = .getUsbConverterBaudrate()
                    If nConverterBaudrate = HID_BAUDRATE Then
                        Exit For
                    Else
                        appendLog("USB Convert Baudrate Setting is " + nConverterBaudrate.ToString() + " now. Please set once to make it to be 9600.", TEXT_COLOR_FAILED)
                        Exit For
                    End If
                ' Connect returned False but the device still reports a connection, so the
                ' connection is closed before the next candidate is tried.
                ElseIf .IsConnected Then
                    appendLog("Open Port Failed! (" + szPort + ")", TEXT_COLOR_INFORMATION)
                    .Disconnect()
                Else
                    appendLog("Connect Failed! (" + szPort + ")", TEXT_COLOR_INFORMATION)
                End If
            End With
        Next

        ' Only a successful connection locks the port list, switches the caption to "Disconnect",
        ' enables the settings panel and then runs Get to fill the controls from the device.
        If bConnected Then
            cbxPort.Enabled = False
            btnConnect.Text = "Disconnect"
            pnlItems.Enabled = True
            appendLog("Connect to reader Successful.", TEXT_COLOR_INFORMATION)
            btnGet.PerformClick()
        End If

        Cursor = oOldCursor
    End Sub

    ''' <summary>
    ''' Chooses the action by the button's current caption, so the caption is the connection state.
    ''' The captions set in StartConnection and changeDisconnectionStatus must match these Case
    ''' strings exactly.
    ''' </summary>
    Private Sub btnConnect_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles btnConnect.Click

        Cursor = Cursors.WaitCursor

        Select Case btnConnect.Text
            Case "Connect"
                ConnectDevice()
            Case "Disconnect"
                DisconnectDevice()
        End Select

        Cursor = Cursors.Default
    End Sub
#End Region


#Region "---- Get and Set ----"
    ''' <summary>
    ''' Reads each setting from the device into its control. A non-negative return is the value
    ''' itself, and a negative return is an error code passed to GetErrorDescription. A failed read
    ''' is logged and the remaining reads still run.
    ''' </summary>
    Private Sub BtnGet_Click(sender As Object, e As EventArgs) Handles btnGet.Click
        Cursor = Cursors.WaitCursor

        Dim returnCode As Double
        Dim szErrorMessage As String = ""
        Dim aData As Byte() = Nothing


        ' ########### Get Volume ###########
        returnCode = _dorrovik.GetVolume()

        If returnCode >= 0 Then
            CalraDor.ComboBoxItem.SelectItemByValue(cbxVolume, CInt(returnCode))
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get volume failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        ' ########### Get Sequence of Track Output ###########
        returnCode = _dorrovik.GetSequenceOfTrackOutput

        If returnCode >= 0 Then
            CalraDor.ComboBoxItem.SelectItemByValue(cbxSequence, CInt(returnCode))
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get sequence of track output failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        ' ########### Get Automatic Shutdown Time ###########
        returnCode = _dorrovik.GetAutomaticShutdownTime()

        ' The device uses 0 to mean it never shuts down. Changing chkNeverShutdown also runs its
        ' CheckStateChanged handler, which enables or disables nudShutdownTime. Assigning a Value
        ' outside the control's Minimum..Maximum raises ArgumentOutOfRangeException, and nothing
        ' here catches it.
        If returnCode = 0 Then
            chkNeverShutdown.Checked = True
        ElseIf returnCode > 0 Then
            chkNeverShutdown.Checked = False
            nudShutdownTime.Value = returnCode
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get automatic shutdown time failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Get decode mode of Track 1 ############
        returnCode = _dorrovik.GetDecodeMode(CalraDor.Parameters.TrackNumber.NO_1)

        If returnCode >= 0 Then
            CalraDor.ComboBoxItem.SelectItemByValue(cbxTrack1Decode, CInt(returnCode))
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get track 1 decode mode failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Get decode mode of Track 2 ############
        returnCode = _dorrovik.GetDecodeMode(CalraDor.Parameters.TrackNumber.NO_2)

        If returnCode >= 0 Then
            CalraDor.ComboBoxItem.SelectItemByValue(cbxTrack2Decode, CInt(returnCode))
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get track 2 decode mode failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Get decode mode of Track 3 ############
        returnCode = _dorrovik.GetDecodeMode(CalraDor.Parameters.TrackNumber.NO_3)

        If returnCode >= 0 Then
            CalraDor.ComboBoxItem.SelectItemByValue(cbxTrack3Decode, CInt(returnCode))
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get track 3 decode mode failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Get Start Sentinel ############
        For i As Integer = 0 To 2
            returnCode = _dorrovik.GetStartSentinel(i)

            If returnCode >= 0 Then
                m_oAsciiTextBoxList.Item(i).Character = CInt(returnCode)
            Else
                szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
                appendLog("Get track " + CStr(i) + " start sentinel failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
            End If
        Next


        '############ Get End Sentinel ############
        For i As Integer = 0 To 2
            returnCode = _dorrovik.GetEndSentinel(i)

            If returnCode >= 0 Then
                m_oAsciiTextBoxList.Item(i + 3).Character = CInt(returnCode)
            Else
                szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
                appendLog("Get track " + CStr(i) + " end sentinel failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
            End If
        Next


        '############ Get Parsing Out Rule ############
        returnCode = _dorrovik.GetParsingOutputRule(aData)

        If returnCode >= 0 Then
            m_oParsingOutputRuleBox.ParsingData = aData
            m_oParsingOutputRuleBox.ShowContent()
        Else
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Get parsing output rule failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        ' szErrorMessage is assigned only in failure branches, so this success line needs every
        ' read to have left it empty.
        If szErrorMessage.Equals("") Then
            appendLog("Get settings successful.", TEXT_COLOR_SUCCESSFUL)
        End If
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Writes every control to the device in a fixed order, where any non-zero return is a failure
    ''' that is logged and does not stop the later writes. UpdateSettingsToRegister follows all of
    ''' them, and the converter baud rate is checked last.
    ''' </summary>
    Private Sub BtnSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSet.Click
        Dim returnCode As Double
        Dim value As Integer
        Dim szErrorMessage As String = ""

        Cursor = Cursors.WaitCursor


        ' ############# Set Volume ###########
        value = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxVolume)
        returnCode = _dorrovik.SetVolume(value)

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set volume failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If

        ' ############# Set Sequence of Track Output ###########
        value = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxSequence)
        returnCode = _dorrovik.SetSequenceOfTrackOutput(value)

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set sequence of track output failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        ' ############# Set Automatic Shutdown Time ###########
        If chkNeverShutdown.Checked Then
            returnCode = _dorrovik.SetAutomaticShutdownTime(0)
        Else
            returnCode = _dorrovik.SetAutomaticShutdownTime(CDbl(nudShutdownTime.Value))
        End If

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set automatic shutdown time failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Set Start Sentinel of Track 1, 2, 3 ############
        For i As Integer = 0 To 2
            returnCode = _dorrovik.SetStartSentinel(i, m_oAsciiTextBoxList.Item(i).Character)

            If returnCode <> 0 Then
                szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
                appendLog("Set track " + CStr(i) + " start sentinel failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
            End If
        Next


        '############ Set End Sentinel of Track 1, 2, 3 ############
        For i As Integer = 0 To 2
            returnCode = _dorrovik.SetEndSentinel(i, m_oAsciiTextBoxList.Item(i + 3).Character)

            If returnCode <> 0 Then
                szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
                appendLog("Set track " + CStr(i) + " end sentinel failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
            End If
        Next


        '############ Set decode mode of Track 1 ############
        value = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxTrack1Decode)
        returnCode = _dorrovik.SetDecodeMode(CalraDor.Parameters.TrackNumber.NO_1, _
                                        value)

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set track 1 decode mode failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Set decode mode of Track 2 ############
        value = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxTrack2Decode)
        returnCode = _dorrovik.SetDecodeMode(CalraDor.Parameters.TrackNumber.NO_2, _
                                          value)

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set track 2 decode mode failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ Set decode mode of Track 3 ############
        value = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxTrack3Decode)
        returnCode = _dorrovik.SetDecodeMode(CalraDor.Parameters.TrackNumber.NO_3, _
                                          value)

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set track 3 decode mode failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ SetParsingOutputRule ############
        returnCode = _dorrovik.SetParsingOutputRule(m_oParsingOutputRuleBox.ParsingData)

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Set parsing output rule failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If


        '############ UpdateSettingsToRegister ############
        returnCode = _dorrovik.UpdateSettingsToRegister()

        If returnCode <> 0 Then
            szErrorMessage = _dorrovik.GetErrorDescription(CInt(returnCode))
            appendLog("Update settings to register failed..." + vbCrLf + "Reason: " + szErrorMessage, TEXT_COLOR_FAILED)
        End If

        ' The success message comes before the baud step, so a converter failure below is logged
        ' after it and does not suppress it.
        If szErrorMessage.Equals("") Then
            appendLog("Set settings successful.", TEXT_COLOR_SUCCESSFUL)
        End If

        '############ USB Convert Baudrate of DORROVIK Board ############
        returnCode = _dorrovik.getUsbConverterBaudrate
        If (Not returnCode = HID_BAUDRATE) Then
            For i = 0 To RETRY_TIMES
                If _dorrovik.setUsbConverterBaudrate(HID_BAUDRATE) Then
                    returnCode = _dorrovik.getUsbConverterBaudrate()
                End If
                If returnCode = HID_BAUDRATE Then
                    appendLog("USB Convert Baudrate Setting has changed to 9600 successful.", TEXT_COLOR_SUCCESSFUL)
                    ' After a confirmed change, the loop pauses 500 ms before ending.
                    System.Threading.Thread.Sleep(500)
                    Exit For
                Else
                    appendLog("Set USB Convert Baudrate Setting to 9600 failed...", TEXT_COLOR_FAILED)
                End If
            Next
        End If

        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Moving the caret to the end and setting SelectionColor first makes the appended entry, and
    ''' only that entry, take the given colour. Each entry ends with CRLF.
    ''' </summary>
    Private Sub appendLog(ByVal szText As String, ByVal oColor As Color)
        With rtbLog
            .SelectionStart = .TextLength
            .SelectionColor = oColor
            .AppendText(szText + vbCrLf)
        End With
    End Sub

    ''' <summary>
    ''' Only enables or disables the numeric box. Its Value stays the same, and Set and Save ignore
    ''' it while the box is checked.
    ''' </summary>
    Private Sub chkNeverShutdown_CheckStateChanged( _
        ByVal sender As Object, ByVal e As EventArgs) _
        Handles chkNeverShutdown.CheckStateChanged

        If chkNeverShutdown.Checked Then
            nudShutdownTime.Enabled = False
        Else
            nudShutdownTime.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Whatever the editor's ShowWindow returns replaces ParsingData, and the display is then
    ''' refreshed from it.
    ''' </summary>
    Private Sub BtnEditParsing_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
            Handles btnEditParsing.Click
        Using oEditor As New frmParsingOutputRuleEditor
            m_oParsingOutputRuleBox.ParsingData = oEditor.ShowWindow(Me, m_oParsingOutputRuleBox.ParsingData)
        End Using

        m_oParsingOutputRuleBox.ShowContent()
    End Sub

    ''' <summary>
    ''' A double-click empties the log.
    ''' </summary>
    Private Sub RtbLog_MouseDoubleClick( _
            ByVal sender As Object, _
            ByVal e As System.Windows.Forms.MouseEventArgs) _
            Handles rtbLog.MouseDoubleClick
        rtbLog.Clear()
    End Sub

    ''' <summary>
    ''' Runs after every AppendText and after Clear, putting the caret at the end and scrolling so
    ''' the newest entry stays in view.
    ''' </summary>
    Private Sub RtbLog_TextChanged( _
            ByVal sender As Object, _
            ByVal e As EventArgs) _
            Handles rtbLog.TextChanged
        rtbLog.SelectionStart = rtbLog.TextLength
        rtbLog.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' False covers both a cancelled dialog and an exception while reading.
    ''' </summary>
    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        If LoadSettingsFromFile() Then
            appendLog("Load setting successful.", TEXT_COLOR_SUCCESSFUL)
        Else
            appendLog("Load setting failed.", TEXT_COLOR_FAILED)
        End If
    End Sub

    ''' <summary>
    ''' False covers both a cancelled dialog and an exception while writing.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If SaveSettingsToFile() Then
            appendLog("Save setting successful.", TEXT_COLOR_SUCCESSFUL)
        Else
            appendLog("Save setting failed.", TEXT_COLOR_FAILED)
        End If
    End Sub

    ''' <summary>
    ''' Writes the two header lines and then one key=value line per setting, in UTF-16
    ''' (Encoding.Unicode). FileMode.Create overwrites an existing file. The loader skips the
    ''' headers because they contain no "=" or their key matches no Case.
    ''' </summary>
    Private Function SaveSettingsToFile() As Boolean
        Dim dlg As New SaveFileDialog

        Try
            With dlg
                ' The dialog starts at the last file name, which has no extension by default, and
                ' filters for .ini and .inf files.
                .FileName = m_szLastFileName
                .Filter = "Info File (*.ini)|*.ini;*.inf"
                If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Using strmFile As New System.IO.FileStream(.FileName, IO.FileMode.Create)
                    Using strmWriter As New System.IO.StreamWriter(strmFile, System.Text.Encoding.Unicode)

                    'Setting variables
                    Dim nValue As Integer
                    Dim tmpString As String = ""

                    'Last File Name 
                    m_szLastFileName = .FileName

                    'Device Name
                    tmpString = String.Format("Device Name: {0}", _dorrovik.GetDeviceName())
                    strmWriter.WriteLine(tmpString)
                    ' ROM Version
                    tmpString = String.Format("{0}", lblRomVersion.Text)
                    strmWriter.WriteLine(tmpString)

                    '
                    ' AP Format
                    '

                    '1. Volume
                    nValue = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxVolume)
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_VOLUME, CStr(nValue))
                    strmWriter.WriteLine(tmpString)


                    '2. Sequence of Track Output
                    nValue = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxSequence)
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_SEQUENCE_OF_TRACK, CStr(nValue))
                    strmWriter.WriteLine(tmpString)


                    '3. Automatic Shutdown time
                    If chkNeverShutdown.Checked Then
                        nValue = 0
                    Else
                        nValue = CInt(nudShutdownTime.Value)
                    End If
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_AUTOMATIC_SHUTDOWN_TIME, CStr(nValue))
                    strmWriter.WriteLine(tmpString)


                    '4. Start Sentinel of Track 1, 2, 3
                    nValue = m_oAsciiTextBoxList.Item(0).Character
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_START_SENTINEL_OF_TRACK_1, CStr(nValue))
                    strmWriter.WriteLine(tmpString)
                    nValue = m_oAsciiTextBoxList.Item(1).Character
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_START_SENTINEL_OF_TRACK_2, CStr(nValue))
                    strmWriter.WriteLine(tmpString)
                    nValue = m_oAsciiTextBoxList.Item(2).Character
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_START_SENTINEL_OF_TRACK_3, CStr(nValue))
                    strmWriter.WriteLine(tmpString)


                    '5. End Sentinel of Track 1, 2, 3
                    nValue = m_oAsciiTextBoxList.Item(3).Character
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_END_SENTINEL_OF_TRACK_1, CStr(nValue))
                    strmWriter.WriteLine(tmpString)
                    nValue = m_oAsciiTextBoxList.Item(4).Character
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_END_SENTINEL_OF_TRACK_2, CStr(nValue))
                    strmWriter.WriteLine(tmpString)
                    nValue = m_oAsciiTextBoxList.Item(5).Character
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_END_SENTINEL_OF_TRACK_3, CStr(nValue))
                    strmWriter.WriteLine(tmpString)


                    '6. Decode mode of Track 1
                    nValue = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxTrack1Decode)
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_DECODE_MODE_OF_TRACK_1, CStr(nValue))
                    strmWriter.WriteLine(tmpString)

                    '7. Decode mode of Track 2
                    nValue = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxTrack2Decode)
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_DECODE_MODE_OF_TRACK_2, CStr(nValue))
                    strmWriter.WriteLine(tmpString)

                    '8. Decode mode of Track 3
                    nValue = CalraDor.ComboBoxItem.GetCurrentItemValue(cbxTrack3Decode)
                    tmpString = String.Format("{0}={1}", SETTING_PREFIX_DECODE_MODE_OF_TRACK_3, CStr(nValue))
                    strmWriter.WriteLine(tmpString)


                    '9. Parsing Output Rule 
                    tmpString = String.Format("{0}=", SETTING_PREFIX_PARSING_OUT_RULE)
                    ' Example: the bytes {1, 20, 3} build "Parsing Out Rule=1,20,3," and trimming
                    ' the final comma gives "Parsing Out Rule=1,20,3".
                    For Each Data As Byte In m_oParsingOutputRuleBox.ParsingData
                        nValue = Data
                        tmpString = String.Format("{0}{1},", tmpString, CStr(nValue))
                    Next
                    'remove the tail ","
                    tmpString = tmpString.Substring(0, tmpString.Length - 1)
                    ' With an empty rule this takes the "=" instead, leaving "Parsing Out Rule",
                    ' which load reads as an empty rule.
                    strmWriter.WriteLine(tmpString)

                    strmWriter.Close()
                    strmFile.Close()
                    End Using
                    End Using

                    ' True is returned only after the file has been written. A cancelled dialog
                    ' reaches the final Return False.
                    Return True
                End If
            End With
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads a file in the format SaveSettingsToFile writes, line by line, with the same Unicode
    ''' encoding. It applies each recognised key to its control and logs values that do not parse.
    ''' An exception at any point, including one from a control assignment, ends the load with
    ''' False, and lines applied before it stay applied.
    ''' </summary>
    Private Function LoadSettingsFromFile() As Boolean
        Dim dlg As New OpenFileDialog
        Dim szFileToBeRead As String
        Dim FileTextLine As String
        Dim tmpKeyword As String = ""
        Dim tmpValue As String
        Dim tmpInt As Integer
        Try
            ' open file
            Using dlg
                With dlg
                    .Filter = "Info File (*.ini)|*.ini;*.inf"
                    If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                        szFileToBeRead = .FileName
                    Else
                        szFileToBeRead = Nothing
                    End If
                End With
            End Using
            dlg.Dispose()

            ' Read file
            If Not szFileToBeRead Is Nothing Then
                Using strmFile As New System.IO.FileStream(szFileToBeRead, IO.FileMode.Open)
                Using strmReader As New System.IO.StreamReader(strmFile, System.Text.Encoding.Unicode)
                Do Until strmReader.EndOfStream
                    FileTextLine = strmReader.ReadLine
                    ' Appending "=" turns the bare key into "Parsing Out Rule=", so it reaches the
                    ' rule Case with an empty value rather than being skipped for lacking "=".
                    If FileTextLine = SETTING_PREFIX_PARSING_OUT_RULE Then FileTextLine &= "="
                    If FileTextLine.Contains("=") Then
                        ' Only the text before the first "=" and between the first and second "="
                        ' is used. Example: "Volume=2=9" gives key "Volume" and value "2". Keys
                        ' must match exactly, so "Volume " with a trailing space matches nothing.
                        tmpKeyword = FileTextLine.Split("=")(0)
                        tmpValue = FileTextLine.Split("=")(1)

                        Select Case tmpKeyword

                            '
                            ' AP Format
                            '

                            '1. Volume
                            Case SETTING_PREFIX_VOLUME
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    CalraDor.ComboBoxItem.SelectItemByValue(cbxVolume, tmpInt)
                                Else
                                    appendLog("Wrong parameter of Volume. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '2. Sequence of Track Output
                            Case SETTING_PREFIX_SEQUENCE_OF_TRACK
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    CalraDor.ComboBoxItem.SelectItemByValue(cbxSequence, tmpInt)
                                Else
                                    appendLog("Wrong parameter of Sequence of Track. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '3. Automatic Shutdown time
                            Case SETTING_PREFIX_AUTOMATIC_SHUTDOWN_TIME
                                ' 0 checks "never". Any other value below 30, negatives included,
                                ' becomes 30. Example: 10 becomes 30. Values of 30 and above are
                                ' assigned unchanged, so one above the control's Maximum throws
                                ' and ends the load through the outer Catch.
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    If tmpInt = 0 Then
                                        chkNeverShutdown.Checked = True
                                    Else
                                        chkNeverShutdown.Checked = False
                                        If tmpInt < 30 Then
                                            nudShutdownTime.Value = 30
                                        Else
                                            nudShutdownTime.Value = tmpInt
                                        End If
                                    End If
                                Else
                                    appendLog("Wrong parameter of Automatic Shutdown Time. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '4. Start Sentinel of Track 1
                            Case SETTING_PREFIX_START_SENTINEL_OF_TRACK_1
                                ' Sentinel values are not range-checked here. Any integer is
                                ' passed straight to the box's Character.
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    m_oAsciiTextBoxList.Item(0).Character = tmpInt
                                Else
                                    appendLog("Wrong parameter of Start Sentinel of Track 1. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '4. Start Sentinel of Track 2
                            Case SETTING_PREFIX_START_SENTINEL_OF_TRACK_2
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    m_oAsciiTextBoxList.Item(1).Character = tmpInt
                                Else
                                    appendLog("Wrong parameter of Start Sentinel of Track 2. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '4. Start Sentinel of Track 3
                            Case SETTING_PREFIX_START_SENTINEL_OF_TRACK_3
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    m_oAsciiTextBoxList.Item(2).Character = tmpInt
                                Else
                                    appendLog("Wrong parameter of Start Sentinel of Track 3. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '5. End Sentinel of Track 1
                            Case SETTING_PREFIX_END_SENTINEL_OF_TRACK_1
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    m_oAsciiTextBoxList.Item(3).Character = tmpInt
                                Else
                                    appendLog("Wrong parameter of End Sentinel of Track 1. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '5. End Sentinel of Track 2
                            Case SETTING_PREFIX_END_SENTINEL_OF_TRACK_2
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    m_oAsciiTextBoxList.Item(4).Character = tmpInt
                                Else
                                    appendLog("Wrong parameter of End Sentinel of Track 2. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '5. End Sentinel of Track 3
                            Case SETTING_PREFIX_END_SENTINEL_OF_TRACK_3
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    m_oAsciiTextBoxList.Item(5).Character = tmpInt
                                Else
                                    appendLog("Wrong parameter of End Sentinel of Track 3. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '6. Decode mode of Track 1
                            Case SETTING_PREFIX_DECODE_MODE_OF_TRACK_1
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    CalraDor.ComboBoxItem.SelectItemByValue(cbxTrack1Decode, tmpInt)
                                Else
                                    appendLog("Wrong parameter of Decode Mode of Track 1. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '7. Decode mode of Track 2 
                            Case SETTING_PREFIX_DECODE_MODE_OF_TRACK_2
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    CalraDor.ComboBoxItem.SelectItemByValue(cbxTrack2Decode, tmpInt)
                                Else
                                    appendLog("Wrong parameter of Decode Mode of Track 2. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '8. Decode mode of Track 3
                            Case SETTING_PREFIX_DECODE_MODE_OF_TRACK_3
                                If Integer.TryParse(tmpValue, tmpInt) Then
                                    CalraDor.ComboBoxItem.SelectItemByValue(cbxTrack3Decode, tmpInt)
                                Else
                                    appendLog("Wrong parameter of Decode Mode of Track 3. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                                '9. Parsing Output Rule 
                            Case SETTING_PREFIX_PARSING_OUT_RULE
                                ' An empty value yields an empty list, so a saved empty rule loads
                                ' as an empty rule. Example: "1,20,3" becomes the bytes {1, 20,
                                ' 3}. A non-numeric entry makes Convert.ToInt32 throw, which the
                                ' outer Catch turns into False.
                                Dim ParsingOutTmpList As New List(Of Byte)
                                Dim ParsingOutStringList As New List(Of String)
                                If tmpValue.Length > 0 Then
                                    ParsingOutStringList.AddRange(tmpValue.Split(","c))
                                End If
                                If Not ParsingOutStringList Is Nothing Then
                                    For Each theValue As String In ParsingOutStringList
                                        ParsingOutTmpList.Add(Convert.ToInt32(theValue))
                                    Next
                                    m_oParsingOutputRuleBox.ParsingData = ParsingOutTmpList.ToArray
                                    m_oParsingOutputRuleBox.ShowContent()
                                Else
                                    appendLog("Wrong parameter of Parsing Out Rule. " + "parameter = " + tmpValue, TEXT_COLOR_FAILED)
                                End If

                        End Select

                    End If

                Loop
                strmReader.Close()
                strmFile.Close()
                End Using
                End Using
                ' True means the whole file was read, even when some lines were logged as wrong
                ' parameters. Cancelling the dialog returns False below.
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

#End Region

    ''' <summary>
    ''' Sets the converter to 19200 and logs only when the result converts to the string "True".
    ''' Because this differs from HID_BAUDRATE, the next connection warns about it and BtnSet_Click
    ''' tries to restore 9600.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim szResult As String
        szResult = _dorrovik.setUsbConverterBaudrate(19200)

        If szResult.Equals("True") Then
            appendLog("Set Baudrate result =  " + szResult, Me.TEXT_COLOR_INFORMATION)
        End If

    End Sub

    ''' <summary>
    ''' Logs the converter rate currently reported by the device without changing it.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim szBaudrate As String
        szBaudrate = _dorrovik.getUsbConverterBaudrate().ToString()
        appendLog("HID Baudrate was " + szBaudrate, Me.TEXT_COLOR_INFORMATION)
    End Sub


End Class
