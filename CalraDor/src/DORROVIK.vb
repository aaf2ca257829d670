' Wraps a GNetPlus link to a reader device, reachable over a serial channel or a USB HID channel,
' in typed getters and setters. Connect opens the port, trying fixed baud rates when the given
' rate is not numeric, and probes the device with "F". Every device operation then goes through
' SendGNetCommand, and each reply becomes an ExcutedResult. Most settings live in device EEPROM
' registers, read with "B" and written with "C". Setters return SETTING_RESPOND_SET_SUCCESSFUL or
' a negative error code, and getters return the value or that code. The USB300 region reads and
' rewrites a 16-byte converter register block, guarded by the shared m_bIsSendCommand busy flag.
Imports System.Threading

Public Class DORROVIK
#Region "DORROVIK Constant"
    Public Const SETTING_RESPOND_SET_SUCCESSFUL As Integer = 0
#End Region

#Region "DORROVIK variable"
    ''' <summary>
    ''' Every command in this class goes through this one link; WithEvents lets _gNetPlus_OnMonitor
    ''' receive its OnMonitor events.
    ''' </summary>
    Private WithEvents _gNetPlus As GNetPlus
    ''' <summary>
    ''' Kept apart from the channel list handed to GNetPlus, so the USB300 code can test with
    ''' IsMyCommPort whether the open port is this HID channel and call its GHIDIO register methods
    ''' directly.
    ''' </summary>
    Private _oGHIDIOComm As GHIDComm
    ''' <summary>
    ''' Baud rates that Connect tries in this order, fastest first, when it is given a rate that is
    ''' not numeric.
    ''' </summary>
    Private _baudrateList As List(Of String)
    ''' <summary>
    ''' Assembly version of this library, read once per instance; only Major, Minor and Revision
    ''' feed SdkVersion.
    ''' </summary>
    Private VERSION_NUMBER As System.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    Private _SdkVersion As String = "v" & VERSION_NUMBER.Major & "." & VERSION_NUMBER.Minor & " R" & VERSION_NUMBER.Revision
    Public ReadOnly Property SdkVersion As String
        Get
            Return _SdkVersion
        End Get
    End Property
#End Region

#Region "DORROVIK Constructor"
    ''' <summary>
    ''' timeout is given in seconds and stored in milliseconds, so 3 becomes 3000; retryTimes is
    ''' passed on unchanged. The port stays closed until Connect is called.
    ''' </summary>
    Public Sub New(ByVal timeout As Integer, ByVal retryTimes As Integer)
        _oGHIDIOComm = New GHIDComm("USB (Name)")
        ' GNetPlus receives both a serial channel and the HID channel held in _oGHIDIOComm.
        _gNetPlus = New GNetPlus(New IMSComm() {New MSComm(), _oGHIDIOComm})
        _gNetPlus.Timeout = timeout * 1000
        _gNetPlus.GNetRetry = retryTimes
        _baudrateList = New List(Of String)
        With _baudrateList
            .Add("115200")
            .Add("57600")
            .Add("38400")
            .Add("19200")
            .Add("9600")
            .Add("4800")
            .Add("2400")
        End With
    End Sub
#End Region

#Region "General Methods"
    ''' <summary> 取得或設定是否已與MSR連線的布林值。</summary>
    ''' <value>若設定為 true，則嘗試與MSR通訊，若為 fasle，則關閉通訊Port。</value>
    ''' <returns>是否已連線的布林值。</returns>
    ''' <remarks>一般情況下，應用程式以 Connect/Disconnect 方法設定此屬性，而不使用設定PortOpen屬性的方式建立連線。</remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Reports only the port state; because Connect closes the port again when its probe
            ' fails, True right after Connect means the device answered at that moment.
            Return _gNetPlus.PortOpen()
        End Get
    End Property

    ''' <summary> 取得或設定MSR設備位置的整數值。</summary>
    ''' <returns>設備位置的整數值。</returns>
    ''' <value> MSR設備位置的整數值，預設值為 0，合法值範圍為 0 到 255。</value>
    ''' <remarks> 在應用程式與多部 DORROVIK 設備溝通時，設定 DeviceAddress 屬性將使針對該設備的命令指令被傳送到指定位置。<p/>
    ''' 在應用程式只與一個設備溝通，可以使用預設值 0，多數的 心/悠遊卡設備之位置為 1。<br/>
    ''' 可 使用 Read Configuration 獲得個別設備編號，建議在建立通訊連結前先取得此編號。</remarks>
    Public Property DeviceAddress() As Byte
        Get
            Return _gNetPlus.CurrentAddress
        End Get

        Set(ByVal value As Byte)
            _gNetPlus.CurrentAddress = value
        End Set
    End Property

    ''' <summary>獲得 設定 Timeout 的 Int 型別物件。</summary>
    ''' <value>設定 timeout 的 Int 型別物件（秒）。</value>
    ''' <remarks> 使用 Timeout 設定指定 GNetPlus 等待使用者逾時時間的秒數。 若逾時時間承以一個 GNet 控制指令，而未收到接收端的回應，則 GNetPlus 會嘗試重置 指令。</remarks>
    Public Property Timeout() As Integer
        Get
            ' Uses floating division and then CInt, which rounds half to even: 2500 ms reads back
            ' as 2, and 3500 ms reads back as 4.
            Return CInt(_gNetPlus.Timeout() / 1000)
        End Get

        Set(ByVal value As Integer)
            ' Stored in milliseconds, so 5 becomes 5000.
            _gNetPlus.Timeout() = value * 1000
        End Set
    End Property

    ''' <summary> 獲得並設定GNetPlus重送指令次數的 Int 型別物件</summary>
    ''' <value> Int 型別物件，以設定重送指令的總次數。 合法值範圍為0 到 32767，預設值為3。</value>
    ''' <remarks> 使用 retry 設定 GNetPlus 在逾時前重送指令的次數，當指令多次重送亦無法收到 接收端的回應，則 GNetPlus 會傳送 GNetPlus_Error 事件。</remarks>
    Public Property RetryTimes() As Integer
        Get
            Return _gNetPlus.GNetRetry
        End Get

        Set(ByVal value As Integer)
            _gNetPlus.GNetRetry = value
        End Set
    End Property

    ''' <summary>取得是否有Port開啟失敗的布林值，只有在PortOpen為true時回傳值才有效</summary>
    ''' <value>設定是否Port失敗的布林值(只讀)</value>
    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            ' Passed through from GNetPlus; Connect's baud-rate scan uses it to reject a rate
            ' whose port opened with an error.
            Return _gNetPlus.IsOpenPortError
        End Get
    End Property
#End Region

#Region "【Connection】"
    ''' <summary> 開啟通訊連線</summary>
    ''' <param name="portName">備電腦連接至裝置端的Port名稱，例：COM1</param>
    ''' <param name="baudrate"> 傳送速率表示每秒鐘傳送的bit數，如baudrate 傳送一個bit所需的時間即可計算為約9600分之一秒</param>
    Public Function Connect(portName As String, baudrate As String) As Boolean
        Dim isOpen As Boolean = False
        With _gNetPlus
            '不論舊的_gNetPlus有無再連線，直接重新設定屬性，GNetPlus會自動對設定作適當處理
            If (IsNumeric(baudrate) = True) Then
                .PortName = portName
                .Settings = baudrate
                .PortOpen = True
                isOpen = .PortOpen
            Else
                ' If no rate succeeds, the port is left as the 2400 attempt left it, and isOpen
                ' reflects only that last attempt.
                For iBaudrate As Integer = 0 To _baudrateList.Count - 1
                    .PortName = portName
                    .Settings = _baudrateList(iBaudrate)
                    .PortOpen = True
                    isOpen = .PortOpen

                    If (isOpen = True AndAlso .IsOpenPortError() = False) Then
                        Exit For
                    End If
                Next
            End If

            ' 設定通訊行為
            .CommMonitorType = 5
            ' Set even when no port opened; DumpToRead saves this event mode and restores it
            ' around its raw exchange.
            .GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both
        End With

        ' The port counts as connected only when the reader answers on it; otherwise it is closed
        ' again. IsOpenPortError has to be checked separately.
        If isOpen AndAlso Not SendGNetCommand("F").IsSuccessful Then
            Disconnect()
            isOpen = False
        End If
        Return isOpen
    End Function
#End Region

#Region "【Disconnection】"

    ''' <summary> 關閉通訊連線</summary>
    Public Sub Disconnect()
        Dim netPlus = _gNetPlus

        ' The 250 ms pause happens only when a port was actually closed; calling Disconnect on a
        ' closed port returns at once.
        If (netPlus.PortOpen) Then
            netPlus.PortOpen = False

            Thread.Sleep(250)
        End If
    End Sub
#End Region

#Region "Common functions"
    ''' <summary> 傳送控制函式庫指令動作，僅處理傳入應有參數</summary>
    ''' <param name="commandCode">代表控制函式庫的操作指令。</param>
    ''' <param name="parameter">所有操的 GNet 指令中傳送至 UDC2B 上的參數。</param>
    ''' <param name="includeRxChecksum">檢查收到的資料之Checksum</param>
    ''' <param name="includeTxChecksum">在傳送的資料中加入Checksum</param>
    ''' <returns>以ExcutedResult的資料結構，回傳此指令的執行結果。</returns>
    Private Function SendGNetCommand(ByVal commandCode As String, ByVal parameter As String, _
                              Optional ByVal includeRxChecksum As Boolean = False, Optional ByVal includeTxChecksum As Boolean = False) As Parameters.ExcutedResult
        ' The command code and the parameter are sent as one string, so "B" and "0039" become
        ' "B0039". ExcutedResult turns a Nothing reply into the timeout code.
        Dim replyTxt As String = _gNetPlus.SendGNetCMD(commandCode & parameter, includeRxChecksum, includeTxChecksum)
        Return New Parameters.ExcutedResult(replyTxt)
    End Function

    ''' <summary> 傳送能獨立表示功能的控制函式庫指令動作</summary>
    ''' <param name="commandCode">代表控制函式庫的操作指令。</param>
    ''' <returns>以ExcutedResult的資料結構，回傳此指令的執行結果。</returns>
    Private Function SendGNetCommand(commandCode As String) As Parameters.ExcutedResult
        ' Used for bare codes such as "F" and "R", with no checksum in either direction.
        Return SendGNetCommand(commandCode, "", False, False)
    End Function
#End Region


#Region "Read/Set private EEPROM"
    '''<summary> 獲得由UDC2B Read EEPROM 指令獲得的EEPROM連續紀錄</summary>
    ''' <param name="address">為要讀取的資料位址。</param>
    ''' <returns>以ExcutedResult的資料結構，回傳此指令的執行結果。</returns>
    Private Function GetEEPROM(address As Integer) As Parameters.ExcutedResult
        ' Formats the address as four upper-case hex digits, so GetEEPROM(&H100) sends "B0100".
        ' The reply parameter holds one register value in hex, which callers parse with base 16.
        Return SendGNetCommand("B", address.ToString("X").PadLeft(4, "0"c), False, False)
    End Function

    ''' <summary> Write EEPROM 指令將指定的值寫入至UDC2B 的EEPROM 中。值儲存於UDC2B的特定記憶體位址中，可用於 儲存認證字串、裝置認證碼或其他應用程式資訊。EEPROM 內容不會受 Reset 或斷電的影響。</summary>
    ''' <param name="address"> 要設定資料的位址</param>
    ''' <param name="value">指定之10進位資料值，以位址（address）來決定所要設定資料記憶位置</param>
    ''' <returns>以ExcutedResult的資料結構，回傳此指令的執行結果。</returns>
    Private Function SetEEPROM(address As Integer, value As Integer) As Parameters.ExcutedResult
        ' Sends "C", a four-digit hex address, a comma and a two-digit hex value, with a transmit
        ' checksum; SetEEPROM(&H39, 2) sends "C0039,02". PadLeft only pads and never trims, so the
        ' value is expected to fit in one byte.
        Return SendGNetCommand("C", address.ToString("X").PadLeft(4, "0"c) & "," & value.ToString("X").PadLeft(2, "0"c), False, True)
    End Function
#End Region

#Region "Function Code"
    ''' <summary> 執行設定資料</summary>
    ''' <returns>成功時回傳 SETTING_RESPOND_SET_SUCCESSFUL，失敗時回傳錯誤代碼。</returns>
    Public Function UpdateSettingsToRegister() As Integer
        ' Sends the bare "R" command and returns 0 on success, otherwise the negative code from
        ' ExcutedResult.
        Dim excutedResult As Parameters.ExcutedResult = SendGNetCommand("R")
        If (excutedResult.IsSuccessful) Then
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function


    ''' <summary>
    ''' The numeric value is sent as text right after "Q", so Device_Name goes out as "2".
    ''' </summary>
    Private Enum AccessType As Integer
        WiFi_SSID = 0
        Device_Name = 2
    End Enum

    Private Function AccessEEPROMbyFunction(type As AccessType, paramter As String) As Parameters.ExcutedResult
        ' The parameter is appended with no separator: GetDeviceName sends "Q2" alone, and
        ' SetDeviceName("Gate1") sends "Q2Gate1".
        Return SendGNetCommand("Q", CStr(CInt(type)) & paramter, False, False)
    End Function

#End Region
#Region "【1.1 Get Firmware Version】"
    ''' <summary> 回傳 韌體版本 </summary>
    Public Function GetRomVersion() As String
        ' Returns the text after the leading "A", or Nothing when the reply is "A" alone. On
        ' failure the negative code comes back as text, such as "-258", so callers can tell the
        ' two cases apart only by their content.
        Dim excutedResult As Parameters.ExcutedResult = SendGNetCommand("F")
        If (excutedResult.IsSuccessful) Then
            Return excutedResult.ReplyParameter
        Else
            Return excutedResult.ErrorCode.ToString()
        End If
    End Function
#End Region
#Region "【4.3 Device Name】"
    ''' <summary> 獲得儲存Device名稱</summary>
    Public Function GetDeviceName() As String
        ' Follows the same pattern as GetRomVersion: the name on success, or the error code as
        ' text on failure.
        Dim excutedResult As Parameters.ExcutedResult = AccessEEPROMbyFunction(AccessType.Device_Name, "")
        If (excutedResult.IsSuccessful) Then
            Return excutedResult.ReplyParameter
        Else
            Return excutedResult.ErrorCode.ToString()
        End If
    End Function

    ''' <summary> 設定 Device 名稱 </summary>
    ''' <param name="deviceName">設定 Device 名稱</param>
    Public Function SetDeviceName(ByVal deviceName As String) As Integer
        Dim excutedResult As Parameters.ExcutedResult = AccessEEPROMbyFunction(AccessType.Device_Name, deviceName)
        If (excutedResult.IsSuccessful) Then
            '注意，後續再呼叫Function code 'R'指令會執行儲存動作。
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function
#End Region
#Region "【4.13 Beep Volume】"
    ''' <summary>
    ''' The volume is stored in EEPROM register 0; the enum's Integer value is formatted as two hex
    ''' digits and must fit in one byte.
    ''' </summary>
    Public Function SetVolume(ByVal volume As Parameters.Volume) As Integer
        Dim excutedResult As Parameters.ExcutedResult = SetEEPROM(0, volume)
        If excutedResult.IsSuccessful = True Then
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function

    Public Function GetVolume() As Integer
        Dim excutedResult As Parameters.ExcutedResult = GetEEPROM(0)
        If (excutedResult.IsSuccessful) Then
            ' The register value arrives as hex text; any value not defined in Parameters.Volume
            ' is reported as 3.
            Dim volume As Integer = Convert.ToInt32(excutedResult.ReplyParameter, 16)
            If (System.Enum.IsDefined(GetType(Parameters.Volume), volume) = False) Then
                volume = 3 '若不符合定義的值，則回傳預設值
            End If

            Return volume
        Else
            Return excutedResult.ErrorCode
        End If
    End Function
#End Region
#Region "【4.4 Automatic Shutdown Time】"

    ''' <summary>
    ''' Registers 1 (high byte) and 2 (low byte) hold twice the number of seconds. A negative value
    ''' or one above 32767 is rejected as Wrong_Parameter, 0 is kept as it is, and anything between
    ''' 0 and 30 is raised to 30.
    ''' </summary>
    Public Function SetAutomaticShutdownTime(seconds As Double) As Integer
        If (seconds < 0 OrElse seconds > Short.MaxValue) Then
            Return Parameters.ErrorCode.Wrong_Parameter
        End If

        If (seconds > 0 AndAlso seconds < 30) Then
            seconds = 30
        End If

        ' CInt rounds half to even, so half-second steps survive: 45 gives 90 (0x005A, high byte
        ' 0x00, low byte 0x5A), and 32767 gives 65534, which still fits in 16 bits.
        Dim value As Integer = CInt(seconds * 2)

        Dim highByte As Integer = value >> 8 And 255
        Dim lowByte As Integer = value And 255

        Dim excutedResult As Parameters.ExcutedResult
        ' The high byte is written first; if the low-byte write then fails, register 1 already
        ' holds its new value.
        excutedResult = SetEEPROM(1, highByte)
        If (excutedResult.IsSuccessful = False) Then
            Return excutedResult.ErrorCode
        End If
        excutedResult = SetEEPROM(2, lowByte)

        If (excutedResult.IsSuccessful = False) Then
            Return excutedResult.ErrorCode
        End If

        Return SETTING_RESPOND_SET_SUCCESSFUL
    End Function

    ''' <summary> 獲得MSR設備的自動關機時間（秒） 。 </summary>
    ''' <returns>自動關機的時間。(秒)</returns>
    ''' <remarks> 當MSR設備在指定時間內沒有被啟動，設備會自動關機以達到省電節能的目的，這個方法，可以用來獲得目前設定的值。 <br/>
    ''' 若傳回值為0表示設備永不關機；設定值為0xFFFF時表示300秒，小於等於60時表示30秒，其餘為設定值的一半（秒）。</remarks>
    Public Function GetAutomaticShutdownTime() As Double

        ' Register 2 is read only after register 1 succeeds; a failure on either read returns its
        ' negative error code, converted to Double by the function's return type.
        Dim excutedResult As Parameters.ExcutedResult = GetEEPROM(1)
        Dim highByte As Integer, lowByte As Integer
        If (excutedResult.IsSuccessful = True) Then
            highByte = Convert.ToInt32(excutedResult.ReplyParameter, 16)
            excutedResult = GetEEPROM(2)
            If (excutedResult.IsSuccessful = True) Then
                lowByte = Convert.ToInt32(excutedResult.ReplyParameter, 16)
                ' The high byte comes from register 1 and the low byte from register 2: 0x00 and
                ' 0x5A give 90, which the halving branch turns into 45.
                GetAutomaticShutdownTime = (highByte << 8) Or lowByte
                If (GetAutomaticShutdownTime <> 0) Then
                    If (GetAutomaticShutdownTime = 65535) Then
                        GetAutomaticShutdownTime = 300
                    ElseIf (GetAutomaticShutdownTime <= 60) Then
                        GetAutomaticShutdownTime = 30
                    Else
                        GetAutomaticShutdownTime = GetAutomaticShutdownTime / 2
                    End If

                End If
            Else
                GetAutomaticShutdownTime = excutedResult.ErrorCode
            End If
        Else
            GetAutomaticShutdownTime = excutedResult.ErrorCode
        End If
    End Function
#End Region
#Region "【6.1 Decode Mode】"
    ''' <summary> 設定每個賽道的解碼模式設置。</summary>
    Public Function SetDecodeMode(trackNo As Parameters.TrackNumber, decodeMode As Parameters.DecodeMode) As Integer
        If (System.Enum.IsDefined(GetType(Parameters.TrackNumber), trackNo) = False) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        ' VB evaluates And before Or, so this is &H10 Or (trackNo And 255): the track's
        ' decode-mode register is 0x10 combined with the low byte of the track number.
        Dim regPosition As Integer = &H10 Or trackNo And 255
        Dim excutedResult As Parameters.ExcutedResult = SetEEPROM(regPosition, decodeMode)

        If excutedResult.IsSuccessful = True Then
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function
    ''' <summary> 獲得賽道解碼模式的設置</summary>
    ''' <returns>賽道的解碼模式設置</returns>
    Public Function GetDecodeMode(trackNo As Parameters.TrackNumber) As Integer
        If (System.Enum.IsDefined(GetType(Parameters.TrackNumber), trackNo) = False) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        Dim registerPosition As Integer = &H10 Or trackNo And 255
        Dim excutedResult As Parameters.ExcutedResult = GetEEPROM(registerPosition)
        If (excutedResult.IsSuccessful) Then
            Dim decodeMode As Integer = Convert.ToInt32(excutedResult.ReplyParameter, 16)
            If (Not System.Enum.IsDefined(GetType(Parameters.DecodeMode), decodeMode)) Then
                decodeMode = 2 '若不符合定義的值，則回傳預設值
            End If
            Return decodeMode
        Else
            Return excutedResult.ErrorCode
        End If
    End Function
#End Region

#Region "【6.2 Start Sentinel】"
    ''' <summary> 設定每個賽道的開始字元</summary>
    ''' <returns>成功時回傳 SETTING_RESPOND_SET_SUCCESSFUL，失敗時回傳錯誤代碼。</returns>
    ''' <remarks>ascii 數值正常使用為0x02</remarks>
    Public Function SetStartSentinel(trackNo As Parameters.TrackNumber, ascii As Integer) As Integer
        If (System.Enum.IsDefined(GetType(Parameters.TrackNumber), trackNo) = False) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        Dim regPosition As Integer

        ' Start sentinels use the even registers 0x20, 0x22 and 0x24 for tracks 1 to 3,
        ' interleaved with the end sentinels at 0x21, 0x23 and 0x25.
        Select Case trackNo

            Case Parameters.TrackNumber.NO_1
                regPosition = &H20
            Case Parameters.TrackNumber.NO_2
                regPosition = &H22
            Case Parameters.TrackNumber.NO_3
                regPosition = &H24
        End Select

        ' Only the low byte is kept, so &H102 stores 0x02.
        Dim buffer As Integer = ascii And 255
        Dim excutedResult As Parameters.ExcutedResult = SetEEPROM(regPosition, buffer)

        If (excutedResult.IsSuccessful) Then
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function

    ''' <summary> 獲得賽道開始字元的設定</summary>
    ''' <returns>目前賽道的開始字元</returns>
    Public Function GetStartSentinel(trackNo As Parameters.TrackNumber) As Integer
        If (System.Enum.IsDefined(GetType(Parameters.TrackNumber), trackNo) = False) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        Dim registerPosition As Integer

        ' Uses the same register map as SetStartSentinel; the two must be changed together.
        Select Case trackNo

            Case Parameters.TrackNumber.NO_1
                registerPosition = &H20
            Case Parameters.TrackNumber.NO_2
                registerPosition = &H22
            Case Parameters.TrackNumber.NO_3
                registerPosition = &H24
        End Select

        Dim excutedResult As Parameters.ExcutedResult = GetEEPROM(registerPosition)
        If (excutedResult.IsSuccessful) Then
            ' Returns the raw byte with no check against a set of defined values.
            Return Convert.ToInt32(excutedResult.ReplyParameter, 16)
        Else
            Return excutedResult.ErrorCode
        End If
    End Function
#End Region

#Region "【6.3 End Sentinel】"

    ''' <summary> 設定每個賽道的結束字元</summary>
    ''' <returns>成功時回傳 SETTING_RESPOND_SET_SUCCESSFUL，失敗時回傳錯誤代碼。</returns>
    ''' <remarks>ascii 數值正常使用為0x03</remarks>
    Public Function SetEndSentinel(trackNo As Parameters.TrackNumber, ascii As Integer) As Integer
        If (System.Enum.IsDefined(GetType(Parameters.TrackNumber), trackNo) = False) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        Dim regPosition As Integer

        ' Each track's end sentinel sits one register above its start sentinel.
        Select Case trackNo

            Case Parameters.TrackNumber.NO_1
                regPosition = &H21
            Case Parameters.TrackNumber.NO_2
                regPosition = &H23
            Case Parameters.TrackNumber.NO_3
                regPosition = &H25
        End Select

        Dim buffer As Integer = ascii And 255
        Dim excutedResult As Parameters.ExcutedResult = SetEEPROM(regPosition, buffer)

        If (excutedResult.IsSuccessful) Then
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function

    ''' <summary> 獲得賽道結束字元的設定</summary>
    ''' <returns>目前賽道的結束字元設定</returns>
    Public Function GetEndSentinel(trackNo As Parameters.TrackNumber) As Integer
        If (System.Enum.IsDefined(GetType(Parameters.TrackNumber), trackNo) = False) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        Dim registerPosition As Integer

        Select Case trackNo

            Case Parameters.TrackNumber.NO_1
                registerPosition = &H21
            Case Parameters.TrackNumber.NO_2
                registerPosition = &H23
            Case Parameters.TrackNumber.NO_3
                registerPosition = &H25
        End Select

        Dim excutedResult As Parameters.ExcutedResult = GetEEPROM(registerPosition)

        If (excutedResult.IsSuccessful) Then
            Return Convert.ToInt32(excutedResult.ReplyParameter, 16)
        Else
            Return excutedResult.ErrorCode
        End If
    End Function

#End Region

#Region "【6.5 Sequence of Track Output】"
    ''' <summary> 設定賽道資料輸出順序 </summary>
    ''' <returns>成功時回傳 SETTING_RESPOND_SET_SUCCESSFUL，失敗時回傳錯誤代碼。</returns>
    Public Function SetSequenceOfTrackOutput(sequence As Parameters.OutputSequence) As Integer
        ' Register 0x39 holds the track output order; the enum value is sent as two hex digits.
        Dim excutedResult As Parameters.ExcutedResult = SetEEPROM(&H39, sequence)

        If (excutedResult.IsSuccessful = True) Then
            Return SETTING_RESPOND_SET_SUCCESSFUL
        Else
            Return excutedResult.ErrorCode
        End If
    End Function

    ''' <summary> 獲得目前設定資料讀取順序</summary>
    ''' <returns>賽道資料的讀取順序</returns>
    Public Function GetSequenceOfTrackOutput() As Integer
        Dim excutedResult As Parameters.ExcutedResult = GetEEPROM(&H39)

        If (excutedResult.IsSuccessful) Then
            Dim sequence As Integer = Convert.ToInt32(excutedResult.ReplyParameter, 16)

            ' Any stored value not defined in OutputSequence reads back as 0.
            If (System.Enum.IsDefined(GetType(Parameters.OutputSequence), sequence) = False) Then
                sequence = 0
            End If

            Return sequence
        Else
            Return excutedResult.ErrorCode
        End If
    End Function

#End Region

#Region "【6.4 Parsing Output Rule】"

    ''' <summary>
    ''' 0x7F is 127: SetParsingOutputRule accepts at most 126 rule bytes plus one 0xFF terminator,
    ''' and GetParsingOutputRule scans 128 registers, offsets 0 to 127.
    ''' </summary>
    Private Const MAX_LENGTH_OF_PARSING_OUT_RULE As Integer = &H7F


    ''' <summary>
    ''' Writes each rule byte to its own register from 0x100 upward and then 0xFF after the last
    ''' one: {&amp;H41, &amp;H42} becomes 0x100=41, 0x101=42, 0x102=FF. An empty array writes only
    ''' the terminator at 0x100.
    ''' </summary>
    Public Function SetParsingOutputRule(buffer As Byte()) As Integer
        If (buffer.Length > MAX_LENGTH_OF_PARSING_OUT_RULE - 1) Then
            Return Parameters.ErrorCode.Illegal_Data
        End If

        SetParsingOutputRule = SETTING_RESPOND_SET_SUCCESSFUL
        Dim regPosition As Integer
        Dim excutedResult As Parameters.ExcutedResult
        For i As Integer = 0 To buffer.Length
            regPosition = &H100 Or i

            If (i = buffer.Length) Then
                excutedResult = SetEEPROM(regPosition, &HFF)
            Else
                excutedResult = SetEEPROM(regPosition, buffer(i))
            End If

            ' Each byte is a separate "C" command; a failure stops the loop and returns that code,
            ' leaving the registers already written changed and no terminator after them.
            If (excutedResult.IsSuccessful = False) Then
                Return excutedResult.ErrorCode
            End If
        Next
    End Function

    ''' <summary>
    ''' Reads registers from 0x100 until an unescaped 0xFF and returns 0 with the bytes read, or an
    ''' error code with buffer set to Nothing.
    ''' </summary>
    Public Function GetParsingOutputRule(ByRef buffer As Byte()) As Integer
        Dim isEscaped As Boolean = False
        Dim iData As Byte
        GetParsingOutputRule = 0 '代表無錯誤，能正確讀到所需資料
        Dim regPosition As Integer
        Dim excutedResult As Parameters.ExcutedResult

        Dim bytesLst As New List(Of Byte)
        ' Makes at most 128 reads; if no terminator is found, all 128 bytes are returned.
        For i As Integer = 0 To MAX_LENGTH_OF_PARSING_OUT_RULE
            regPosition = &H100 Or i
            excutedResult = GetEEPROM(regPosition)
            If (excutedResult.IsSuccessful = False) Then
                GetParsingOutputRule = excutedResult.ErrorCode
                Exit For
            End If

            iData = Convert.ToByte(excutedResult.ReplyParameter, 16)
            ' '%' (37) toggles the escape state, so "%%" leaves it off; a 0xFF right after a
            ' single '%' is kept as data and ends the escape, and any other byte clears it. For
            ' example, 41 25 FF 42 FF yields {41, 25, FF, 42}, stopping at the last FF, which is
            ' not added.
            Select Case iData
                Case 37 '%
                    If (isEscaped = True) Then
                        isEscaped = False
                    Else
                        isEscaped = True
                    End If
                Case 255
                    If (isEscaped = False) Then
                        Exit For
                    Else
                        isEscaped = False
                    End If
                Case Else
                    isEscaped = False
            End Select

            bytesLst.Add(iData)
        Next


        ' On a read error the bytes gathered so far are discarded.
        If (GetParsingOutputRule = 0) Then
            'No Error
            buffer = bytesLst.ToArray()
        Else
            buffer = Nothing

        End If


    End Function

#End Region


#Region "Error Code Description"

    ''' <summary> 獲得MSR控制函式庫產生錯誤的錯誤訊息</summary>
    ''' <param name="errorCode"> SendGNetCommand 指令錯誤所產生的整數類型錯誤代碼</param>
    ''' <returns>代表錯誤的文字敘述</returns>
    Public Function GetErrorDescription(errorCode As Integer) As String
        ' Maps the negative codes returned by the getters and setters; any code not listed falls
        ' to "Unknown error".
        Select Case errorCode
            Case Parameters.ErrorCode.Access_Level_Error '存取權限等級錯誤
                GetErrorDescription = "Access level error"
            Case Parameters.ErrorCode.Package_Error '封包錯誤
                GetErrorDescription = "Package error"
            Case Parameters.ErrorCode.Password_Error '密碼錯誤
                GetErrorDescription = "Password error"
            Case Parameters.ErrorCode.Illegal_Command '非法命令
                GetErrorDescription = "Illegal command"
            Case Parameters.ErrorCode.Illegal_Data '數值/資料錯誤
                GetErrorDescription = "Illegal data"
            Case Parameters.ErrorCode.Register_Number_Is_Out_Of_Range '暫存器編號超出範圍
                GetErrorDescription = "Register number is out of range"
            Case Parameters.ErrorCode.Record_Number_Is_Out_Of_Range '記錄編號指定的值超過範圍
                GetErrorDescription = "Record number is out of range"
            Case Parameters.ErrorCode.Checksum_Error 'checksum錯誤
                GetErrorDescription = "Checksum error"
            Case Parameters.ErrorCode.Record_Is_Not_Empty '記錄編號所在位置的值不為空
                GetErrorDescription = "Record is not empty"
            Case Parameters.ErrorCode.System_Error '系統錯誤
                GetErrorDescription = "System error"
            Case Parameters.ErrorCode.Illegal_Operate '非法操作
                GetErrorDescription = "Illegal operate"
            Case Parameters.ErrorCode.Record_Write_Error '紀錄寫入失敗
                GetErrorDescription = "Record write error"
            Case Parameters.ErrorCode.Timeout
                GetErrorDescription = "Timeout"
            Case Parameters.ErrorCode.Wrong_Parameter
                GetErrorDescription = "Wrong parameter"
            Case Else
                GetErrorDescription = "Unknown error"
        End Select
    End Function
#End Region

#Region "GNetPlus"
    Private Sub _gNetPlus_OnMonitor(sender As Object, iType As GNetPlus.CommMonitorTypeConstants, iEvent As GNetPlus.CommMonitorEventConstants, bBuffer() As Byte) Handles _gNetPlus.OnMonitor

        Select Case iType
            Case GNetPlus.CommMonitorTypeConstants.comMonitorGNet
        End Select
    End Sub
#End Region

#Region "UsbConverter"
    ''' <summary>
    ''' Lazily filled copy of the converter's 16-byte settings block, shared by
    ''' getUsbConverterBaudrate, setUsbConverterBaudrate and SetToDevice; it is cleared after a
    ''' failed write so the next call rereads the device.
    ''' </summary>
    Private _usb300Setting As USB300CtrlSetting

    ''' <summary>
    ''' Converter registers are moved in packets of this size, and this many bytes make up the
    ''' settings block.
    ''' </summary>
    Private Const USB300_REGISTER_PACKAGE_SIZE As Integer = 16
    Private Const USB300_HID_BAUDRATE As Integer = 9600

    ''' <summary>
    ''' Holds the first 16 bytes of a register dump as an editable list; ToByteArray hands out an
    ''' array for comparing with the device and writing to it.
    ''' </summary>
    Public Class USB300CtrlSetting

        ''' <summary>
        ''' Byte offsets within the block: offset 0 is Is_Use_Enabled, and offsets 3 to 6 hold a
        ''' baud rate, most significant byte first.
        ''' </summary>
        Enum Address As Integer
            Is_Use_Enabled = 0
            Baudrate_First_Byte = 3
        End Enum

        Private Const MAX_BUFFER_LENGTH As Integer = 16
        Private m_settingBuffer As List(Of Byte)

        Public Sub New(buffer As Byte())
            Dim data(USB300_REGISTER_PACKAGE_SIZE - 1) As Byte
            ' Only the first 16 bytes are kept; Array.Copy throws if the buffer is shorter than
            ' that.
            Array.Copy(buffer, 0, data, 0, USB300_REGISTER_PACKAGE_SIZE)
            m_settingBuffer = New List(Of Byte)(data)

        End Sub

        ''' <summary>
        ''' List.ToArray returns a new array, so edits to the result do not reach the stored list.
        ''' </summary>
        Public Function ToByteArray()
            Return m_settingBuffer.ToArray()
        End Function

        Public Function setParameter(index As Address, value As Byte) As Boolean
            setParameter = False
            ' The Address value is cast for the bound check, so any offset below 16 is accepted
            ' even when it is not a named member, as with Baudrate_First_Byte + i.
            If (index < USB300_REGISTER_PACKAGE_SIZE) Then
                m_settingBuffer(index) = value
                setParameter = True
            End If
        End Function


        Public Function getParameter(index As Address) As Integer
            If (index < USB300_REGISTER_PACKAGE_SIZE) Then
                getParameter = m_settingBuffer(index)
            Else
                ' -1 marks an offset outside the 16-byte block.
                getParameter = -1
            End If
        End Function

    End Class

    ''' <summary> 獲得 USB300型號自訂的設定結構</summary>
    ''' <returns> USB300型號自訂的設定結構</returns>
    ''' <remarks> 若無法讀取設定，則傳回 Nothing</remarks>
    Private Function getUSB300Setting() As USB300CtrlSetting

        Dim bRegisters() As Byte = Nothing

        ' Returns Nothing when the dump fails; callers treat Nothing as meaning the converter
        ' could not be read.
        If DumpToReadEx(bRegisters) Then
            getUSB300Setting = New USB300CtrlSetting(bRegisters)
        Else
            getUSB300Setting = Nothing
        End If
    End Function

#Region "USB300 And HID initialization"
    ''' <summary>
    ''' Busy flag shared by DumpToRead and SetRegister. Both pump Windows messages with DoEvents
    ''' while they wait, so a second call arriving from the message loop finds the flag set and
    ''' fails instead of interleaving traffic on the port.
    ''' </summary>
    Private m_bIsSendCommand As Boolean
    ''' <summary>
    ''' Checked by DumpToRead's wait loop and by DumpToReadEx's retry loop; DumpToReadEx clears it
    ''' at the start.
    ''' </summary>
    Private m_bIsCancel As Boolean
    ''' <summary>
    ''' Sends a raw dump request (STX, "Y", CR) with GNet events switched off, then collects the
    ''' reply until 1000 ms pass with no new bytes. It succeeds only when the reply is a non-zero
    ''' multiple of 256 bytes, so 256 or 512 pass and 300 fails, and it returns False at once if the
    ''' busy flag is already set.
    ''' </summary>
    Private Function DumpToRead(ByRef bRegisters() As Byte) As Boolean

        bRegisters = Nothing
        DumpToRead = False

        If Me.m_bIsSendCommand = False Then

            With _gNetPlus

                'Replace the GNetEvent_Off to GNetEvent_None
                Me.m_bIsSendCommand = True
                ' The previous event mode is saved and restored at the end, so the mode Connect
                ' set is back afterwards.
                Dim gnetEvent As GNetPlus.GNetEventConstants = .GNetEvent
                .GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_None

                Dim dwPrevInBuff As Integer = 0, dwCurInBuff As Integer
                Dim dwLastRxTicks As Integer

                ' Clears stale input so that only the dump reply is counted.
                .InBufferCount() = 0
                .Output = Chr(&H2) + "Y" + Chr(&HD)

                dwLastRxTicks = Environment.TickCount()

                ' The 1000 ms window restarts each time the buffer grows; the loop also leaves
                ' early once the count holds still at 256 or more, or when a cancel is requested.
                While (Math.Abs(Environment.TickCount - dwLastRxTicks) < 1000)
                    Threading.Thread.Sleep(5)
                    System.Windows.Forms.Application.DoEvents()

                    dwCurInBuff = .InBufferCount

                    If dwPrevInBuff <> dwCurInBuff Then

                        dwLastRxTicks = Environment.TickCount
                        dwPrevInBuff = dwCurInBuff

                    ElseIf dwPrevInBuff >= 256 Then
                        Exit While
                    End If

                    If Me.m_bIsCancel Then
                        Exit While
                    End If
                End While

                If (dwCurInBuff > 0) Then
                    bRegisters = .Input
                    dwCurInBuff = bRegisters.Length()
                    ' And 255 = 0 tests for a whole multiple of 256.
                    If (dwCurInBuff >= 256 AndAlso (dwCurInBuff And 255) = 0) Then
                        DumpToRead = True
                    End If
                End If

                .GNetEvent = gnetEvent
                Me.m_bIsSendCommand = False

            End With

        End If
    End Function

    ''' <summary>
    ''' On the HID channel, reads 256 registers directly in 16 calls of 16 bytes (starting at 0, 16
    ''' and so on up to 240) and fails on the first refused call. On other channels, makes up to two
    ''' attempts, each dumping twice through DumpToRead and accepting only two identical dumps, with
    ''' a 50 ms pause between attempts; on failure that path leaves bRegisters as it was passed in.
    ''' </summary>
    Private Function DumpToReadEx(ByRef bRegisters() As Byte) As Boolean
        If _oGHIDIOComm.IsMyCommPort(_gNetPlus.CommPort) Then
            ReDim bRegisters(255)
            Dim iCount As Integer
            Dim dwStart As Integer = 0

            Do
                iCount = 256 - dwStart
                If USB300_REGISTER_PACKAGE_SIZE < iCount Then
                    iCount = USB300_REGISTER_PACKAGE_SIZE
                End If

                If Not _oGHIDIOComm.GHIDIO.USB300GetRegister(dwStart, bRegisters, dwStart, iCount) Then
                    Return False
                End If

                dwStart += USB300_REGISTER_PACKAGE_SIZE
                If (dwStart > 255) Then
                    Exit Do
                End If
            Loop

            Return True

        End If

        Dim bRegisters1() As Byte = Nothing
        Dim bRegisters2() As Byte = Nothing
        Dim i As Integer

        Me.m_bIsCancel = False

        For Index As Integer = 1 To 2
            DumpToReadEx = Me.DumpToRead(bRegisters1)
            If DumpToReadEx Then
                DumpToReadEx = Me.DumpToRead(bRegisters2)
            End If

            If DumpToReadEx Then
                DumpToReadEx = False
                If bRegisters1.Length() > 0 Then

                    DumpToReadEx = True
                    ' Indexing bRegisters2 past its end throws when it is the shorter dump, and
                    ' the Catch counts that as a mismatch.
                    Try
                        For i = 0 To bRegisters1.Length() - 1
                            If bRegisters1(i) <> bRegisters2(i) Then
                                DumpToReadEx = False
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                        DumpToReadEx = False
                    End Try
                End If
            End If

            ' Stops after the first matching pair, or as soon as a cancel is requested.
            If (DumpToReadEx Or Me.m_bIsCancel) Then
                Exit For
            End If

            Thread.Sleep(50) '用來釋放工作排程，這樣後續才執行
            System.Windows.Forms.Application.DoEvents()
        Next Index

        ' Only the first dump is returned, and only once it has matched the second.
        If (DumpToReadEx) Then
            bRegisters = bRegisters1
        End If

    End Function
    ''' <summary> 獲得 USB300 版本</summary>
    ''' <returns></returns>
    Public Function getUsbConverterVersion() As String
        ' Queries the HID channel object directly, whichever port is open.
        Return _oGHIDIOComm.GHIDIO.GetHIDVersion()
    End Function

    ''' <summary> 獲得 USB300 Registr 設定值</summary>
    ''' <returns>型號為 4byte，數值大於0。</returns>
    Public Function getUsbConverterBaudrate() As Integer
        Dim baudrate As Integer = 0
        Dim partBaudrate As Integer = 0
        Dim iByte As Integer = 0

        ' The converter block is read once and cached; later calls use the cache until a failed
        ' write clears it.
        If (_usb300Setting Is Nothing) Then
            _usb300Setting = getUSB300Setting()
        End If

        If (_usb300Setting IsNot Nothing) Then
            ' Offsets 3 to 6 are combined most significant byte first, so bytes 00 00 25 80 give
            ' 0x2580 = 9600; -1 is returned when the block cannot be read.
            For i As Integer = 3 To 0 Step -1
                iByte = _usb300Setting.getParameter(USB300CtrlSetting.Address.Baudrate_First_Byte + i)
                iByte = iByte << (3 - i) * 8
                partBaudrate = partBaudrate Or iByte
            Next

            baudrate = partBaudrate
        Else
            baudrate = -1
        End If

        Return baudrate
    End Function

    ''' <summary> 設定 USB300 Registr 設定值</summary>
    ''' <param name="iBaudrate">型號為 4byte，數值大於0。</param>
    ''' <returns>是否設定成功</returns>
    ''' <remarks>先判斷 Converter 的設定值是否能讀取</remarks>
    Public Function setUsbConverterBaudrate(ByVal iBaudrate As Integer) As Boolean
        If (_usb300Setting Is Nothing) Then
            _usb300Setting = getUSB300Setting()
        End If

        ' Returns False without writing anything when the block cannot be read.
        If (_usb300Setting IsNot Nothing) Then
            Dim tmp As Integer = iBaudrate
            _usb300Setting.setParameter(USB300CtrlSetting.Address.Is_Use_Enabled, CByte(0)) '不用儲存，改用預設使用FTDI所設定的值

            ' Fills offsets 6 down to 3 with successively higher bytes, giving big-endian order:
            ' 115200 = 0x0001C200 is stored as 00 01 C2 00.
            For i As Integer = 3 To 0 Step -1
                _usb300Setting.setParameter(USB300CtrlSetting.Address.Baudrate_First_Byte + i, CByte(tmp And 255))
                tmp >>= 8
            Next

            ' On failure the cache is dropped, so the next call rereads the device instead of
            ' reusing edits that were not saved.
            setUsbConverterBaudrate = SetToDevice()
            If (Not setUsbConverterBaudrate) Then
                _usb300Setting = Nothing
            End If

        End If
    End Function

    '===============================================
    'with USB300
    '===============================================

    ''' <summary> 設定USB轉COM的Device。包含Convert的設定值</summary>
    ''' <returns>Boolean. 回傳是否有設定成功 </returns>
    Private Function SetToDevice() As Boolean

        ' Compares the cached block with a fresh read and writes only if some byte differs, so an
        ' unchanged block counts as success with no write at all. Returns False when there is no
        ' cached block or the fresh read fails.
        SetToDevice = True
        If (_usb300Setting IsNot Nothing) Then

            Dim bIsChange As Boolean = False, i As Integer, iSize As Integer
            Dim oSettingOld As USB300CtrlSetting = getUSB300Setting()
            If (oSettingOld Is Nothing) Then
                Return False
            End If
            Dim bRegistersOld() As Byte = oSettingOld.ToByteArray()

            Dim bRegistersNew() As Byte = _usb300Setting.ToByteArray()

            For i = 0 To bRegistersNew.Length - 1
                If (bRegistersNew(i) <> bRegistersOld(i)) Then
                    bIsChange = True
                    Exit For
                End If
            Next

            If (bIsChange) Then

                ' On the HID channel: erase, write the block in 16-byte packets (a single packet
                ' for 16 bytes), then drop and raise RTS. On other channels: erase with "E", then
                ' write each of the 16 bytes with SetRegister, stopping at the first failure.
                If _oGHIDIOComm.IsMyCommPort(_gNetPlus.CommPort) Then
                    With _oGHIDIOComm
                        With .GHIDIO

                            'Write all registers
                            SetToDevice = .USB300EraseFlash(0)
                            If (SetToDevice) Then
                                For i = 0 To bRegistersNew.Length() - 1 Step USB300_REGISTER_PACKAGE_SIZE

                                    iSize = bRegistersNew.Length() - i
                                    If (USB300_REGISTER_PACKAGE_SIZE < iSize) Then
                                        iSize = USB300_REGISTER_PACKAGE_SIZE
                                    End If

                                    SetToDevice = .USB300SetRegister(i, bRegistersNew, i, iSize)
                                    If Not SetToDevice Then
                                        Exit For
                                    End If
                                Next i
                            End If
                        End With

                        ' RTS is toggled even when the erase or the write failed.
                        .RTSEnable = False
                        .RTSEnable = True
                    End With
                Else
                    SetToDevice = EraseEEPROM()
                    If SetToDevice Then
                        For i = 0 To bRegistersNew.Length - 1
                            SetToDevice = SetRegister(i, bRegistersNew(i))
                            If (Not SetToDevice) Then
                                Exit For
                            End If
                            bRegistersOld(i) = bRegistersNew(i)

                        Next i
                    End If
                End If

            End If

        Else
            SetToDevice = False
        End If

    End Function

    ''' <summary>將USB300內的Record刪除</summary>
    ''' <returns>是否有成功執行</returns>
    Private Function EraseEEPROM() As Boolean
        ' Counts as success only when the reply starts with "A"; no checksum is used in either
        ' direction.
        Return _gNetPlus.SendGNetCMD("E", False, False).StartsWith("A")
    End Function

    ''' <summary> 設定USB300 Register的值</summary>
    ''' <param name="iRegister">USB300內部用傳輸層能接受的Register數目</param>
    ''' <param name="bData">設定USB300內部用數值，範圍從0到255</param>
    ''' <returns>是否有成功執行設定</returns>
    Private Function SetRegister(ByVal iRegister As Integer, ByVal bData As Byte) As Boolean
        SetRegister = False
        ' Returns False at once when the busy flag is set or the port is closed.
        If (Me.m_bIsSendCommand = True OrElse _gNetPlus.PortOpen() = False) Then
            Return SetRegister
        End If

        Dim sData As String

        Me.m_bIsSendCommand = True

        ' Register numbers up to 255 use two hex digits and larger ones use four: SetRegister(5,
        ' &H80) sends "C05,80", and SetRegister(&H100, 1) sends "C0100,01".
        If (iRegister > 255) Then
            sData = iRegister.ToString("X").PadLeft(4, "0"c)
        Else
            sData = iRegister.ToString("X").PadLeft(2, "0"c)
        End If

        sData = "C" & sData & "," & bData.ToString("X").PadLeft(2, "0"c)
        Dim sTmp As String

        ' Makes up to three attempts, each followed by a 50 ms pause with DoEvents. "A" succeeds
        ' at once; "N" fails but is retried until the third try; any other reply, including an
        ' empty one, is retried and leaves the result False if all three attempts give it.
        For Index As Integer = 1 To 3
            sTmp = _gNetPlus.SendGNetCMD(sData, False, True)
            Thread.Sleep(50)
            System.Windows.Forms.Application.DoEvents()
            Select Case (Mid(sTmp, 1, 1))
                Case "A"
                    SetRegister = True
                    Exit For
                Case "N"
                    SetRegister = False
                    If (Index > 2) Then
                        Exit For
                    End If
                Case Else
            End Select
        Next Index

        ' Reached on every path after the busy check, because the loop has no early Return.
        Me.m_bIsSendCommand = False

    End Function


#End Region

#End Region


End Class

#Region "Append Enum Define"

Namespace Parameters

    ''' <summary> 捷克設備輪詢結構</summary>
    ''' <remarks></remarks>
    Public Class PollingResult
        Public ReadOnly Property ProductName As String
        Public ReadOnly Property SecureState As SecureState
        Public ReadOnly Property RandomKey As Byte()
        Public ReadOnly Property RandomKeyHexString As String

        ''' <summary>
        ''' Expects ReplyParameter in the form "name,state,key" with at least three comma-separated
        ''' fields. States "0", "1" and "2" map to Logout, Login and Non_Secure; any other text
        ''' leaves SecureState at its default.
        ''' </summary>
        Friend Sub New(ByVal excutedResult As ExcutedResult)
            Dim lstStr As String() = excutedResult.ReplyParameter.Split(","c)
            _ProductName = lstStr(0)
            Select Case lstStr(1)
                Case "0"
                    _SecureState = Parameters.SecureState.Logout
                Case "1"
                    _SecureState = Parameters.SecureState.Login
                Case "2"
                    _SecureState = Parameters.SecureState.Non_Secure
            End Select

            _RandomKeyHexString = lstStr(2)
            ' RandomKey holds the ASCII codes of the hex text rather than decoded bytes, so "1F"
            ' becomes 0x31, 0x46.
            _RandomKey = System.Text.Encoding.ASCII.GetBytes(Me.RandomKeyHexString)
        End Sub
    End Class
End Namespace

#End Region
