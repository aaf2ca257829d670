' Discovers network devices by broadcasting a fixed UDP search datagram from every local IPv4
' address and gathering the parsed replies into a shared device list. One NetDeviceManager,
' reached through Searcher, owns one NetDeviceFinder per local address, and a threading timer
' periodically rescans interfaces, re-broadcasts and ages out devices not heard from within
' TimeToLive. Each finder's asynchronous receive loop parses replies with
' NetDeviceInfo.ParseCommandXInfo and raises OnNewDevice. The manager merges these by MAC-derived
' ID and re-raises first sightings as OnDeviceEvent, and it reports aged-out devices with
' IsRemoved set. The manager starts paused (Breaked is True), so the timer runs but does nothing
' until Breaked is cleared. The device list and the finder list each serve as their own lock
' across the timer thread, the socket callbacks and callers.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Instances come from Searcher, which creates one on first access and returns the same one
''' afterwards; the constructor is Protected.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Friend Class NetDeviceManager

    ''' <summary>
    ''' Win32 ARP lookup used by GetMacAddress: it takes the destination IPv4 address packed into an
    ''' Int32, a source address (0 here), a buffer for the physical address and its length, which it
    ''' overwrites with the bytes written; 0 means success.
    ''' </summary>
    Private Declare Function SendARP Lib "iphlpapi.dll" (ByVal iIPAddress As Int32, ByVal iSourceIPAddress As Int32, ByVal bMacAddressBuffer() As Byte, ByRef iPhysicalAddressLength As Int32) As Int32

    Private Shared m_oCurrentManager As NetDeviceManager
    ''' <summary>
    ''' The same array instance is handed to every NetDeviceFinder and sent unchanged in each
    ''' broadcast.
    ''' </summary>
    Private Shared m_bSearchXCommands() As Byte = New Byte() {&H47, &H58}     ' "GX"

    Public Shared ReadOnly DefaultBindIPEndpoint As New IPEndPoint(IPAddress.Any, 0)
    ''' <summary>
    ''' Endpoint passed to every BeginReceiveFrom; the sender address the parser uses is read into a
    ''' fresh endpoint in UdpReceiveBuffer.EndReceiveFrom instead.
    ''' </summary>
    Public Shared ReadOnly ReceiveEndpoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
    ''' <summary>
    ''' Every search goes to the limited broadcast address on port 65535, from whichever local
    ''' address the sending finder's socket is bound to.
    ''' </summary>
    Public Shared ReadOnly BroadcastIPEndpoint As New IPEndPoint(IPAddress.Broadcast, BROADCAST_PORT)
    Public Const BROADCAST_PORT As Integer = 65535
    ''' <summary>
    ''' Default timer period and first-fire delay in milliseconds; also the floor for TimeToLive and
    ''' the period given to the two Timeout objects below.
    ''' </summary>
    Private Const SEARCH_DEVICE_INTERVAL As Integer = 1000
    ''' <summary>
    ''' Lower bound applied to any computed timer period in Start, e.g. Start(500, 10) computes 50
    ''' ms, which is raised to 100.
    ''' </summary>
    Private Const SEARCH_DEVICE_MIN_INTERVAL As Integer = 100
    ''' <summary>
    ''' A device not heard from for more than this many milliseconds (5000 by default) is dropped by
    ''' CheckDeviceChanged.
    ''' </summary>
    Private Const SEARCH_DEVICE_TIME_TO_LIVE As Integer = 5 * 1000
    ''' <summary>
    ''' Stored once so the very same delegate is passed to AddHandler and RemoveHandler on each
    ''' finder.
    ''' </summary>
    Private m_oOnNewDeviceHandler As EventHandler(Of DeviceEventArg) = AddressOf Finder_OnNewDevice
    ''' <summary>
    ''' -1 (NET_DEVICE_DETECT_COUNT_INFINITE) means the timer keeps searching until Stop; any other
    ''' value is read through TimerSearchArgs.Timeout on each tick.
    ''' </summary>
    Private m_iSearchTimeout As Integer = -1
    Private m_iSearchInterval As Integer = SEARCH_DEVICE_INTERVAL
    Private m_iTimeToLive As Integer = SEARCH_DEVICE_TIME_TO_LIVE
    ''' <summary>
    ''' Rate-limits interface rescans requested by SendSearchCommand; CheckNetDeviceFinderList
    ''' resets it after each scan.
    ''' </summary>
    Private m_oCheckNetDeviceInterval As New Timeout(SEARCH_DEVICE_INTERVAL)
    ''' <summary>
    ''' While m_bIsReCheckDeviceList is set, CheckDeviceChanged skips aging until this reports
    ''' IsTimeout; setting Breaked re-arms both.
    ''' </summary>
    Private m_oReCheckDeviceTimeout As New Timeout(SEARCH_DEVICE_INTERVAL)
    Private m_bIsReCheckDeviceList As Boolean
    ''' <summary>
    ''' Starts True: the timer callback, the interface scan and search sending all return early
    ''' while it is set, so nothing is sent until Breaked is set to False.
    ''' </summary>
    Private m_bIsBreaked As Boolean = True
    Private Const NO_ERROR As Integer = 0
    Private Const ERROR_BAD_NET_NAME As Integer = 67
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111
    Private Const ERROR_GEN_FAILURE As Integer = 31
    Private Const ERROR_INVALID_PARAMETER As Integer = 87
    Private Const ERROR_INVALID_USER_BUFFER As Integer = 1784
    Private Const ERROR_NOT_FOUND As Integer = 1168
    Private Const ERROR_NOT_SUPPORTED As Integer = 50
    Public Event OnDeviceEvent As EventHandler(Of DeviceEventArg)
    ''' <summary>
    ''' Also used as its own lock object, the same one NetDeviceInfoList takes with SyncLock Me.
    ''' </summary>
    Private m_oDeviceList As New NetDeviceInfoList
    ''' <summary>
    ''' Created on the first Start, disposed and set to Nothing by Stop; its callback runs on a
    ''' thread-pool thread.
    ''' </summary>
    Private m_oSearchTimer As System.Threading.Timer
    Private m_oSearchTimerHandler As New TimerCallback(AddressOf TimerSearchDevices)
    Private m_oSearchTimerArgs As TimerSearchArgs

    Private Const NET_DEVICE_DETECT_COUNT_INFINITE As Integer = -1
    ''' <summary>
    ''' One finder per local IPv4 address; this list is also the lock for finder changes, broadcasts
    ''' and timer restarts.
    ''' </summary>
    Private m_oNetDeviceFinders As List(Of NetDeviceFinder) = New List(Of NetDeviceFinder)

    ''' <summary>
    ''' Start() runs while still paused, so its forced interface scan returns at once; it only
    ''' creates the timer, whose ticks do nothing until Breaked is cleared.
    ''' </summary>
    Protected Sub New()
        m_bIsBreaked = True
        Start()
    End Sub

    Public Property Breaked() As Boolean
        Get
            Return m_bIsBreaked
        End Get
        Set(ByVal value As Boolean)
            ' Any assignment arms the recheck suppression, so devices are not aged out right after
            ' the state changes, before new searches could refresh them.
            m_oReCheckDeviceTimeout.Reset()
            m_bIsReCheckDeviceList = True
            m_bIsBreaked = value
        End Set
    End Property

    Public Shared ReadOnly Property Searcher() As NetDeviceManager
        Get
            ' The first access also creates the paused timer through the constructor.
            If m_oCurrentManager Is Nothing Then
                m_oCurrentManager = New NetDeviceManager
            End If
            Return m_oCurrentManager
        End Get
    End Property

    Public ReadOnly Property Interval() As Integer
        Get
            Return m_iSearchInterval
        End Get
    End Property

    Public ReadOnly Property Timeout() As Integer
        Get
            Return m_iSearchTimeout
        End Get
    End Property

    Public Property TimeToLive() As Integer
        Get
            Return m_iTimeToLive
        End Get
        Set(ByVal value As Integer)
            ' Values below 1000 ms are raised to 1000, e.g. 300 becomes 1000, so TimeToLive is
            ' never shorter than the default search period.
            If SEARCH_DEVICE_INTERVAL > value Then
                value = SEARCH_DEVICE_INTERVAL
            End If
            m_iTimeToLive = value
        End Set
    End Property

    Public ReadOnly Property DeviceCount() As Integer
        Get
            Return m_oDeviceList.Count
        End Get
    End Property

    Public ReadOnly Property Devices() As NetDeviceInfo()
        Get
            ' A fresh array snapshot taken under the list lock, which callers can iterate while
            ' the timer and socket threads change the list.
            Return m_oDeviceList.Devices
        End Get
    End Property

    Public ReadOnly Property Devices(ByVal Index As Integer) As NetDeviceInfo
        Get
            ' Out-of-range indexes give Nothing rather than an exception.
            Return m_oDeviceList.Devices(Index)
        End Get
    End Property

    ''' <summary>
    ''' Handler for every finder's OnNewDevice, running on a socket callback thread. Devices are
    ''' matched by Compare, that is by their MAC-derived ID. A match is replaced by the new
    ''' NetDeviceInfo, whose TimeTicks is its construction time, which is how each reply keeps a
    ''' device from aging out.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub Finder_OnNewDevice(ByVal sender As Object, ByVal e As DeviceEventArg)
        Dim bIsExists As Boolean = False
        Dim oDevice As NetDeviceInfo

        If m_oDeviceList IsNot Nothing Then
            SyncLock m_oDeviceList
            ' The list changes inside this loop, but Exit For follows at once, so enumeration does
            ' not continue over the changed list.
            For Each oDevice In m_oDeviceList
                If 0 = NetDeviceInfo.Compare(oDevice, e.DeviceInfo) Then
                    SyncLock m_oDeviceList
                        With m_oDeviceList
                            If .Contains(oDevice) Then
                                .Remove(oDevice)
                            End If
                            .Add(e.DeviceInfo)
                        End With
                    End SyncLock
                    bIsExists = True
                    Exit For
                End If
            Next
            If Not bIsExists Then m_oDeviceList.Add(e.DeviceInfo)
            End SyncLock
        End If

        ' OnDeviceEvent fires only for a first sighting and outside the lock; refreshes of known
        ' devices are silent, and exceptions from subscribers are swallowed.
        If Not bIsExists Then
            Try
                RaiseEvent OnDeviceEvent(sender, e)
            Catch oEx As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Timer callback: each tick either sends one round of searches or, once a finite Timeout has
    ''' run out, suspends the timer and does a final aging pass; Start resumes it.
    ''' </summary>
    Private Sub TimerSearchDevices(ByVal stateInfo As Object)
        Dim bIsSearchStop As Boolean
        Dim iTimeout As Integer
        Dim oArgs As TimerSearchArgs

        ' Paused ticks skip the timeout check too, so a finite search can expire on the first tick
        ' after resuming.
        If m_bIsBreaked Then Exit Sub

        oArgs = TryCast(stateInfo, TimerSearchArgs)
        If oArgs Is Nothing Then Exit Sub
        With oArgs
            bIsSearchStop = False
            iTimeout = .Timeout
            ' Timeout -1 means search until Stop. Otherwise searching ends once more than
            ' Timeout ms have passed since the search was last started.
            If NET_DEVICE_DETECT_COUNT_INFINITE <> iTimeout AndAlso Math.Abs(Environment.TickCount - .Ticks) > iTimeout Then
                ' For Start(3000, 3) the timer fires every 1000 ms, and this is reached on the
                ' first tick where more than 3000 ms have passed since Ticks.
                bIsSearchStop = True
            End If
            Try
                With .NetDeviceMgr
                    If bIsSearchStop Then
                        ' Suspends rather than disposes, so m_oSearchTimer stays set and the next
                        ' Start takes the restart branch.
                        m_oSearchTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                        .CheckDeviceChanged()
                    Else
                        .SendSearchCommand()
                    End If
                End With
            Catch oEx As Exception

            End Try
        End With
    End Sub

    ''' <summary>
    ''' Reconciles the finders with the machine's current IPv4 unicast addresses. Existing finders
    ''' are copied into a removal list, and each address with a matching finder strikes it from that
    ''' list, while each address without one gets a new finder. Leftovers belong to addresses that
    ''' disappeared and are stopped and unhooked. New finders are added and started only if their
    ''' interface was Up when they were created.
    ''' </summary>
    Private Sub CheckNetDeviceFinderList(ByVal bIsForce As Boolean)
        If m_bIsBreaked Then Exit Sub
        ' bIsForce skips the rate limit; Start passes True and SendSearchCommand passes False.
        If Not bIsForce AndAlso Not m_oCheckNetDeviceInterval.IsTimeout Then Exit Sub
        Dim oNetDeviceFinder As NetDeviceFinder
        Dim oNewNetDeviceFinders As New List(Of NetDeviceFinder)
        Dim oRemoveNetDeviceFinders As New List(Of NetDeviceFinder)
        Dim oInterfaces() As NetworkInterface
        Dim oIPProperties As IPInterfaceProperties

        SyncLock m_oNetDeviceFinders
            oRemoveNetDeviceFinders = New List(Of NetDeviceFinder)(m_oNetDeviceFinders)
        End SyncLock
        oInterfaces = NetworkInterface.GetAllNetworkInterfaces
        If oInterfaces IsNot Nothing Then
            Dim oInterface As NetworkInterface
            For Each oInterface In oInterfaces
                oIPProperties = oInterface.GetIPProperties
                Dim oAddressInfo As UnicastIPAddressInformation
                Dim oAddress As IPAddress

                For Each oAddressInfo In oIPProperties.UnicastAddresses
                    oAddress = oAddressInfo.Address
                    ' Loopback and non-IPv4 addresses, such as IPv6, get no finder.
                    If IPAddress.IsLoopback(oAddress) OrElse AddressFamily.InterNetwork <> oAddress.AddressFamily Then Continue For
                    Dim bIsFind As Boolean = False
                    Dim oEndPoint As IPEndPoint

                    For Each oNetDeviceFinder In oRemoveNetDeviceFinders
                        If Object.Equals(oNetDeviceFinder.IP, oAddress) Then
                            oRemoveNetDeviceFinders.Remove(oNetDeviceFinder)
                            bIsFind = True
                            Exit For
                        End If
                    Next
                    If Not bIsFind Then
                        ' Port 0 lets the socket take any free port on that address.
                        oEndPoint = New System.Net.IPEndPoint(oAddress, 0)
                        ' Status is captured only here; a kept finder's Status is not refreshed by
                        ' later scans.
                        oNetDeviceFinder = New NetDeviceFinder(oEndPoint, m_bSearchXCommands, oInterface.OperationalStatus)
                        AddHandler oNetDeviceFinder.OnNewDevice, m_oOnNewDeviceHandler
                        oNewNetDeviceFinders.Add(oNetDeviceFinder)
                    End If
                Next
            Next

            ' Removals and additions happen under one lock, so SendSearchCommand and Stop never
            ' see a half-updated list.
            SyncLock m_oNetDeviceFinders
                While 0 < oRemoveNetDeviceFinders.Count
                    oNetDeviceFinder = oRemoveNetDeviceFinders(0)
                    oRemoveNetDeviceFinders.Remove(oNetDeviceFinder)
                    ' Closing the socket ends the finder's receive loop, since BeginRead does
                    ' nothing once its socket is Nothing.
                    oNetDeviceFinder.StopSearching()
                    RemoveHandler oNetDeviceFinder.OnNewDevice, m_oOnNewDeviceHandler
                    With m_oNetDeviceFinders
                        If .Contains(oNetDeviceFinder) Then .Remove(oNetDeviceFinder)
                    End With
                End While
                While 0 < oNewNetDeviceFinders.Count
                    oNetDeviceFinder = oNewNetDeviceFinders(0)
                    oNewNetDeviceFinders.Remove(oNetDeviceFinder)
                    m_oNetDeviceFinders.Add(oNetDeviceFinder)
                    If OperationalStatus.Up = oNetDeviceFinder.Status Then
                        oNetDeviceFinder.StartSearching()
                    End If
                End While
            End SyncLock
        End If
        ' Reset even when no interfaces were returned, so the next unforced scan waits a full
        ' interval.
        m_oCheckNetDeviceInterval.Reset()
    End Sub

    ''' <summary>
    ''' An iDetectCount above 1 spreads iTimeout over that many searches: Start(3000, 3) gives a
    ''' 1000 ms period that ends after 3000 ms, and Start(5000, 10) gives 500 ms. With iDetectCount
    ''' 1 or less, iTimeout is taken as the period and searching never ends: Start() becomes
    ''' Start(1000, -1), a 1000 ms period with no end.
    ''' </summary>
    Public Sub Start(ByVal iTimeout As Integer, ByVal iDetectCount As Integer)
        Dim iTimeInterval As Integer

        ' find network interfaces
        CheckNetDeviceFinderList(True)
        If 1 < iDetectCount Then
            iTimeInterval = SEARCH_DEVICE_INTERVAL
            ' CInt rounds the quotient, e.g. 1000 / 3 gives 333; a non-positive iTimeout keeps the
            ' 1000 ms default period.
            If 0 < iTimeout Then iTimeInterval = CInt(iTimeout / iDetectCount)
        Else
            iTimeInterval = iTimeout
            iTimeout = NET_DEVICE_DETECT_COUNT_INFINITE
        End If
        ' Also catches zero or negative periods from the single-count branch, e.g. Start(0) runs
        ' every 100 ms.
        If SEARCH_DEVICE_MIN_INTERVAL > iTimeInterval Then iTimeInterval = SEARCH_DEVICE_MIN_INTERVAL
        m_iSearchTimeout = iTimeout
        m_iSearchInterval = iTimeInterval
        If m_oSearchTimer Is Nothing Then
            ' first start
            m_oSearchTimerArgs = New TimerSearchArgs(Me)
            ' The first tick comes after 1000 ms whatever the period; Ticks was taken in the
            ' TimerSearchArgs constructor.
            m_oSearchTimer = New System.Threading.Timer(m_oSearchTimerHandler, m_oSearchTimerArgs, SEARCH_DEVICE_INTERVAL, m_iSearchInterval)
        Else
            ' restart
            SyncLock m_oNetDeviceFinders
                If m_oSearchTimer IsNot Nothing Then
                    ' Restarting renews the reference time for the Timeout check and resumes a
                    ' timer that TimerSearchDevices may have suspended.
                    m_oSearchTimerArgs.Ticks = Environment.TickCount
                    m_oSearchTimer.Change(SEARCH_DEVICE_INTERVAL, m_iSearchInterval)
                End If
            End SyncLock
        End If
    End Sub

    Public Sub Start(ByVal iInterval As Integer)
        Start(iInterval, NET_DEVICE_DETECT_COUNT_INFINITE)
    End Sub

    Public Sub Start()
        Start(SEARCH_DEVICE_INTERVAL)
    End Sub

    ''' <summary>
    ''' Ages out devices whose last reply is older than TimeToLive: each one is removed, marked
    ''' disconnected and reported through OnDeviceEvent with IsRemoved True. The check runs over a
    ''' copy, so the list lock is not held while subscribers run. Example: with TimeToLive 5000, a
    ''' device stored at tick 10000 and checked at tick 15200 gives 5200 &gt; 5000, so it is
    ''' removed.
    ''' </summary>
    Private Sub CheckDeviceChanged()
        If 0 >= m_oDeviceList.Count Then Exit Sub
        ' After Breaked changes, aging is skipped until the recheck timeout passes, and the flag
        ' then stays cleared until the next change.
        If m_bIsReCheckDeviceList Then
            If m_oReCheckDeviceTimeout.IsTimeout Then
                m_bIsReCheckDeviceList = False
            End If
        End If
        If m_bIsReCheckDeviceList Then Exit Sub

        With New NetDeviceInfoList
            SyncLock m_oDeviceList
                .AddRange(m_oDeviceList)
            End SyncLock
            While 0 < .Count
                Dim oDevice As NetDeviceInfo = .Devices(0)

                .Remove(oDevice)
                If Math.Abs(Environment.TickCount - oDevice.TimeTicks) > m_iTimeToLive Then
                    SyncLock m_oDeviceList
                        m_oDeviceList.Remove(oDevice)
                    End SyncLock
                    ' Exceptions from Disconnect or from subscribers are swallowed inside the
                    ' loop, so the remaining devices are still checked.
                    Try
                        oDevice.Disconnect()
                        RaiseEvent OnDeviceEvent(Me, New DeviceEventArg(oDevice, True))
                    Catch oEx As Exception

                    End Try
                End If
            End While
        End With
    End Sub

    ''' <summary>
    ''' One search round: a rate-limited interface rescan, a broadcast from every finder under the
    ''' finder lock, then an aging pass.
    ''' </summary>
    Private Sub SendSearchCommand()
        If m_bIsBreaked Then Exit Sub
        With New List(Of NetDeviceFinder)
            CheckNetDeviceFinderList(False)
            SyncLock m_oNetDeviceFinders
                For Each oFinder As NetDeviceFinder In m_oNetDeviceFinders
                    oFinder.SendBroadcastSearchCommand()
                Next
            End SyncLock
            CheckDeviceChanged()
        End With
    End Sub

    ''' <summary>
    ''' Disposes the timer and closes every finder's socket. Devices stay in the list, and only
    ''' those already past TimeToLive are removed by the final aging pass. A later Start builds a
    ''' new timer and, when not paused, new finders.
    ''' </summary>
    Public Sub [Stop]()
        SyncLock m_oNetDeviceFinders
            If m_oSearchTimer IsNot Nothing Then
                With m_oSearchTimer
                    .Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                    .Dispose()
                End With
                m_oSearchTimer = Nothing
            End If
            While 0 < m_oNetDeviceFinders.Count
                Dim oNetDeviceFinder As NetDeviceFinder = m_oNetDeviceFinders(0)
                m_oNetDeviceFinders.Remove(oNetDeviceFinder)
                oNetDeviceFinder.StopSearching()
                RemoveHandler oNetDeviceFinder.OnNewDevice, m_oOnNewDeviceHandler
            End While
        End SyncLock
        CheckDeviceChanged()

    End Sub

    ''' <summary>
    ''' Resolves an IPv4 address to a MAC through SendARP, with the address bytes packed in their
    ''' network order into the Int32 by BitConverter and a source of 0. Returns Nothing for a
    ''' Nothing address, a failing call, a length other than 6 or any exception.
    ''' </summary>
    Public Shared Function GetMacAddress(ByVal oIPAddress As IPAddress) As PhysicalAddress
        Dim oMac As PhysicalAddress = Nothing
        Dim iAddressLen As Integer = 6
        Dim bMacAddress() As Byte = New Byte(5) {}
        Dim iIPAddress As Int32
        Dim iErrorCode As Int32

        If oIPAddress IsNot Nothing Then
            Try
                iIPAddress = BitConverter.ToInt32(oIPAddress.GetAddressBytes, 0)
                iErrorCode = NetDeviceManager.SendARP(iIPAddress, 0, bMacAddress, iAddressLen)
                If 0 = iErrorCode AndAlso 6 = iAddressLen Then
                    oMac = New PhysicalAddress(bMacAddress)
                End If
            Catch oEx As Exception
                oMac = Nothing
            End Try
        End If

        Return oMac
    End Function

    ''' <summary>
    ''' Unlike the IPAddress overload, an unparsable string gives PhysicalAddress.None, while a
    ''' parsed address whose lookup fails still gives Nothing.
    ''' </summary>
    Public Shared Function GetMacAddress(ByVal szIPAddress As String) As PhysicalAddress
        Dim oIPAddress As IPAddress = IPAddress.None
        Dim oMacAddress As PhysicalAddress = PhysicalAddress.None

        If IPAddress.TryParse(szIPAddress, oIPAddress) Then
            oMacAddress = GetMacAddress(oIPAddress)
        End If
        Return oMacAddress
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("{ToString()}")> _
    Public Class NetDeviceInfo

        ''' <summary>
        ''' Uses the sender address when the endpoint is an IPEndPoint; otherwise the device is
        ''' parsed with a Nothing address.
        ''' </summary>
        Public Shared Function ParseCommandXInfo(ByVal oEndPoint As EndPoint, ByVal szInfo As String) As NetDeviceInfo
            Dim oIPEndPoint As IPEndPoint = TryCast(oEndPoint, IPEndPoint)
            Dim oIPAddress As IPAddress = Nothing

            If oIPEndPoint IsNot Nothing Then oIPAddress = oIPEndPoint.Address
            Return NetDeviceInfo.ParseCommandXInfo(oIPAddress, szInfo)
        End Function

        ''' <summary>
        ''' Parses a reply of GA followed by '/'-separated fields: field 0 a MAC as six
        ''' '.'-separated hex octets, field 1 the port, field 2 a flag string of at least 5
        ''' characters, field 4 the ROM number and field 5 the device name. Any failed check returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function ParseCommandXInfo(ByVal oIPAddress As IPAddress, ByVal szInfo As String) As NetDeviceInfo
            Const COMMAND_X_INFO_SPLITER As String = "/"
            Const COMMAND_X_INFO_LENGTH_MIN As Integer = 6
            Const COMMAND_X_INFO_MAC_SPLITER As String = "."
            Const COMMAND_X_INFO_MAC_LENGTH As Integer = 6
            Const COMMAND_X_INFO_MAC_OCTET_MIN_VALUE As Integer = 0
            Const COMMAND_X_INFO_MAC_OCTET_MAX_VALUE As Integer = &HFF

            Dim Result As Boolean
            Dim oNetDeviceInfo As NetDeviceInfo = Nothing

            If szInfo Is Nothing OrElse Not szInfo.StartsWith("GA") Then Return oNetDeviceInfo

            Dim szInfos() As String = Split(szInfo.Substring(2), COMMAND_X_INFO_SPLITER)
            Dim i, j As Integer
            Dim oMacValues() As String
            Dim oMacBuilder As New StringBuilder
            Dim szROMNumber, szDeviceName, szIPConfig As String
            Dim oMacAddress As PhysicalAddress
            Dim bIsIPFromDhcp As Boolean
            Dim iPort As Integer = 0
            Dim iProtocolType As ProtocolType = ProtocolType.Tcp
            Dim bIsConnected As Boolean
            If COMMAND_X_INFO_LENGTH_MIN > szInfos.Length Then Return oNetDeviceInfo
            oMacValues = Split(szInfos(0), COMMAND_X_INFO_MAC_SPLITER)

            If COMMAND_X_INFO_MAC_LENGTH <> oMacValues.Length Then Return oNetDeviceInfo
            Result = True
            bIsIPFromDhcp = False
            bIsConnected = False
            iProtocolType = ProtocolType.Tcp

            For i = 0 To COMMAND_X_INFO_MAC_LENGTH - 1
                ' HexNumber accepts up to eight digits, so 'FFFFFFFF' parses as -1 and '100' as
                ' 256; the range check below rejects both, leaving 0 to FF per octet.
                Result = Int32.TryParse(oMacValues(i), Globalization.NumberStyles.HexNumber, Nothing, j)
                If Not Result Then Exit For
                If (COMMAND_X_INFO_MAC_OCTET_MIN_VALUE > j) OrElse (COMMAND_X_INFO_MAC_OCTET_MAX_VALUE < j) Then
                    Result = False
                    Exit For
                End If
                With oMacBuilder
                    If 0 < i Then .Append("-")
                    ' Octets are rebuilt as two upper-case hex digits joined by '-', e.g. 'a'
                    ' becomes '0A', the hyphenated form that PhysicalAddress.Parse accepts.
                    .Append(j.ToString("X").PadLeft(2, "0"c))
                End With
            Next
            If Result Then
                Result = Int32.TryParse(szInfos(1), iPort)
            End If
            If Result Then
                szIPConfig = szInfos(2)
                If 5 > szIPConfig.Length Then
                    Result = False
                Else
                    ' 'U' at character 3 selects UDP, and any character there other than '*' marks
                    ' DHCP, so 'U' sets both; character 4 marks connected when it is not '*'.
                    If "U"c = szIPConfig.Chars(3) Then iProtocolType = ProtocolType.Udp
                    If "*"c <> szIPConfig.Chars(3) Then bIsIPFromDhcp = True
                    If "*"c <> szIPConfig.Chars(4) Then bIsConnected = True
                End If
            End If
            If Result Then
                szROMNumber = szInfos(4)
                szDeviceName = szInfos(5)
                Try
                    ' A parse failure leaves the MAC Nothing, which gives the device ID 0.
                    oMacAddress = PhysicalAddress.Parse(oMacBuilder.ToString)
                Catch oEx As Exception
                    oMacAddress = Nothing
                End Try
                oNetDeviceInfo = New NetDeviceInfo(oMacAddress, szROMNumber, szDeviceName, bIsIPFromDhcp, bIsConnected, iProtocolType, oIPAddress, iPort, szInfo)
            End If
            Return oNetDeviceInfo
        End Function

        ''' <summary>
        ''' MAC-derived key used by Compare; 0 when there is no MAC.
        ''' </summary>
        Public ReadOnly ID As Long
        Public ReadOnly ROMNumber As String
        Public ReadOnly DeviceName As String
        Public ReadOnly IsIPFromDhcp As Boolean
        Public ReadOnly InfoData As String
        ''' <summary>
        ''' Environment.TickCount at construction; since each reply builds a new instance, this is
        ''' when the device was last heard from.
        ''' </summary>
        Public ReadOnly TimeTicks As Integer
        Public ReadOnly CommPort As NetCommPort

        Private m_bIsConnected As Boolean

        Public Sub New(ByVal oMACAddress As PhysicalAddress, ByVal szROMNumber As String, ByVal szDeviceName As String,
                       ByVal bIsIPFromDhcp As Boolean, ByVal bIsConnected As Boolean,
                       ByVal iProtocolType As ProtocolType, ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal szInfoData As String)
            Dim lID As Long = 0
            Dim bID() As Byte

            ' Set Infomation
            Me.ROMNumber = szROMNumber
            Me.DeviceName = szDeviceName
            Me.IsIPFromDhcp = bIsIPFromDhcp
            m_bIsConnected = bIsConnected
            Me.InfoData = szInfoData
            ' Calculate ID
            If oMACAddress IsNot Nothing Then
                ' The six MAC bytes are zero-padded to eight and read as an Int64 in machine byte
                ' order; on a little-endian machine 00-1A-2B-3C-4D-5E gives 0x00005E4D3C2B1A00.
                bID = oMACAddress.GetAddressBytes
                ReDim Preserve bID(7)
                lID = BitConverter.ToInt64(bID, 0)
            End If
            ' Set ID
            Me.ID = lID
            ' Build Commport
            CommPort = New NetCommPort(szDeviceName, oIPAddress, iPort, oMACAddress, iProtocolType)
            ' Setting Ticks
            TimeTicks = Environment.TickCount
        End Sub

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return Me.m_bIsConnected
            End Get
        End Property

        ''' <summary>
        ''' Only clears the flag that IsConnected reads; CheckDeviceChanged calls it before
        ''' reporting a removal.
        ''' </summary>
        Public Sub Disconnect()
            m_bIsConnected = False
        End Sub

        Private Const COMPARE_ALL_NOTHING As Integer = 0
        Private Const COMPARE_A_IS_NOTHING As Integer = -1
        Private Const COMPARE_B_IS_NOTHING As Integer = 1
        Private Const COMPARE_ALL_NOT_NOTHING As Integer = 2

        ''' <summary>
        ''' Orders Nothing before non-Nothing and returns 2 only when both are present, which tells
        ''' Compare to go on to the IDs.
        ''' </summary>
        Private Shared Function CompareNothing(ByVal oObjA As Object, ByVal oObjB As Object) As Integer
            Dim iResult As Integer = COMPARE_ALL_NOTHING

            If oObjA Is Nothing Then
                If oObjB IsNot Nothing Then
                    iResult = COMPARE_A_IS_NOTHING
                End If
            ElseIf oObjB Is Nothing Then
                iResult = COMPARE_B_IS_NOTHING
            Else
                iResult = COMPARE_ALL_NOT_NOTHING
            End If
            Return iResult
        End Function

        ''' <summary>
        ''' Two Nothing values compare equal (0), a Nothing A gives -1 and a Nothing B gives 1;
        ''' otherwise the sign of the ID difference. Devices without a MAC share ID 0 and so compare
        ''' equal to each other.
        ''' </summary>
        Public Shared Function Compare(ByVal oNetDeviceInfoA As NetDeviceInfo, ByVal oNetDeviceInfoB As NetDeviceInfo) As Integer
            Dim iResult As Integer = CompareNothing(oNetDeviceInfoA, oNetDeviceInfoB)
            Dim iDiff As Long

            If COMPARE_ALL_NOT_NOTHING = iResult Then
                iDiff = oNetDeviceInfoA.ID - oNetDeviceInfoB.ID
                iResult = 0
                If 0 < iDiff Then
                    iResult = 1
                ElseIf 0 > iDiff Then
                    iResult = -1
                End If
            End If
            Return iResult
        End Function

        ''' <summary>
        ''' Starts from the comm port text and, when bIsAllInfo is set and DHCP or Connected
        ''' applies, adds those flags in brackets. If the port text already ends in ']', that
        ''' bracket is reopened: 'A[B]' becomes 'A[B, DHCP, Connected]', while 'A' becomes 'A[DHCP,
        ''' Connected]'.
        ''' </summary>
        Public Overloads Function ToString(ByVal bIsAllInfo As Boolean) As String
            Dim oBuilder As New StringBuilder
            Dim oInfoBuilder As New StringBuilder
            Dim oCommport As NetCommPort = Me.CommPort
            Dim iLen As Integer

            If bIsAllInfo Then
                With oBuilder
                    If IsIPFromDhcp Then .Append("DHCP")
                    If IsConnected Then
                        If 0 < .Length Then .Append(", ")
                        .Append("Connected")
                    End If
                End With
            End If
            With oInfoBuilder
                .Append(oCommport.CommPort)
                If 0 < oBuilder.Length Then
                    iLen = .Length - 1
                    If ("]"c = .Chars(iLen)) Then
                        .Remove(iLen, 1)
                        .Append(", ")
                    Else
                        .Append("["c)
                    End If
                    .Append(oBuilder)
                    .Append("]"c)
                End If
            End With

            Return oInfoBuilder.ToString
        End Function

        ''' <summary>
        ''' The plain form shows only the comm port text, and the debugger display uses it too.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString(False)
        End Function

    End Class

    ''' <summary>
    ''' Locks on itself, the same object the manager locks as m_oDeviceList, so these reads don't
    ''' interleave with its changes.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Class NetDeviceInfoList
        Inherits List(Of NetDeviceInfo)

        Public ReadOnly Property Devices() As NetDeviceInfo()
            Get
                Dim oDevices() As NetDeviceInfo

                SyncLock Me
                    Try
                        oDevices = Me.ToArray
                    Catch oEx As Exception
                        ' A failure is reported as Nothing rather than as an empty array.
                        oDevices = Nothing
                    End Try
                End SyncLock
                Return oDevices
            End Get
        End Property

        Public ReadOnly Property Devices(ByVal Index As Integer) As NetDeviceInfo
            Get
                Dim oDevice As NetDeviceInfo = Nothing

                SyncLock Me
                    Try
                        If 0 <= Index AndAlso Me.Count > Index Then
                            oDevice = MyBase.Item(Index)
                        End If
                    Catch oEx As Exception
                        oDevice = Nothing
                    End Try
                End SyncLock
                Return oDevice
            End Get
        End Property

    End Class

    ''' <summary>
    ''' IsRemoved is False when a finder reports a device and True when CheckDeviceChanged ages it
    ''' out.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Class DeviceEventArg
        Inherits EventArgs

        Public ReadOnly IsRemoved As Boolean
        Public ReadOnly DeviceInfo As NetDeviceInfo

        Public Sub New(ByVal oDeviceInfo As NetDeviceInfo, ByVal bIsRemoved As Boolean)
            Me.IsRemoved = bIsRemoved
            Me.DeviceInfo = oDeviceInfo
        End Sub

    End Class

    ''' <summary>
    ''' Binds one UDP socket to one local address, broadcasts the search command from it and reads
    ''' replies in a chain of asynchronous receives, raising OnNewDevice for each reply that parses.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class NetDeviceFinder

        Public Event OnNewDevice As EventHandler(Of DeviceEventArg)

        Public ReadOnly BindIPEndpoint As IPEndPoint
        ''' <summary>
        ''' Interface status when the finder was created; sending is skipped unless it is Up.
        ''' </summary>
        Public Status As OperationalStatus

        Private m_bCommands() As Byte
        Private m_oUdpSocket As Socket
        Private m_oUdpReceiveHandler As AsyncCallback = AddressOf UdpAsyncReceiver
        Private m_oReceiveBuffer As UdpReceiveBuffer = Nothing

        Public Sub New(ByVal oBindIPEndPoint As IPEndPoint, ByVal bSearchCommands() As Byte, ByVal iStatus As OperationalStatus)
            m_bCommands = bSearchCommands
            BindIPEndpoint = oBindIPEndPoint
            Status = iStatus
        End Sub

        Public ReadOnly Property IP() As IPAddress
            Get
                Return BindIPEndpoint.Address
            End Get
        End Property

        ''' <summary>
        ''' Creates and binds the socket only once, setting ReuseAddress before Bind and enabling
        ''' broadcast after. Returns True only when this call created the socket. On any failure the
        ''' partly built socket is closed and m_oUdpSocket stays Nothing, so no read or send
        ''' follows.
        ''' </summary>
        Public Function StartSearching() As Boolean
            Dim bResult As Boolean = False

            If NetworkInterface.GetIsNetworkAvailable Then
                If m_oUdpSocket Is Nothing AndAlso BindIPEndpoint IsNot Nothing Then
                    Dim oUdpSocket As Socket = Nothing

                    Try
                        oUdpSocket = New Socket(BindIPEndpoint.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                        oUdpSocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.ReuseAddress, True)
                        oUdpSocket.Bind(BindIPEndpoint)
                        oUdpSocket.EnableBroadcast = True
                        ' Replies are read into a 512-byte buffer, which keeps the socket as its
                        ' Owner.
                        m_oReceiveBuffer = New UdpReceiveBuffer(oUdpSocket, 512)
                        m_oUdpSocket = oUdpSocket
                        bResult = True
                    Catch oEx As Exception
                        If oUdpSocket IsNot Nothing Then oUdpSocket.Close()
                    End Try
                End If
                If m_oUdpSocket IsNot Nothing Then
                    BeginRead()
                    SendBroadcastSearchCommand()
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Closing ends the receive loop: the pending callback either exits on its Nothing check or
        ''' fails in EndReceiveFrom, and BeginRead then does nothing.
        ''' </summary>
        Public Sub StopSearching()
            If m_oUdpSocket Is Nothing Then Exit Sub
            m_oUdpSocket.Close()
            m_oUdpSocket = Nothing
        End Sub

        Public Sub SendBroadcastSearchCommand()
            Try
                If m_oUdpSocket Is Nothing Then Exit Sub
                If m_bCommands Is Nothing Then Exit Sub
                If OperationalStatus.Up <> Status Then Exit Sub
                ' Send errors are swallowed; the next timer tick sends again.
                m_oUdpSocket.SendTo(m_bCommands, NetDeviceManager.BroadcastIPEndpoint)
            Catch oEx As Exception

            End Try
        End Sub

        Private Sub BeginRead()
            If m_oUdpSocket Is Nothing OrElse m_oReceiveBuffer Is Nothing Then Exit Sub

            Try
                With m_oReceiveBuffer
                    ' The buffer is zeroed before each read, and the same UdpReceiveBuffer is the
                    ' state object of every receive.
                    .Clear()
                    m_oUdpSocket.BeginReceiveFrom(.Buffer, 0, .Length, SocketFlags.None, NetDeviceManager.ReceiveEndpoint, m_oUdpReceiveHandler, m_oReceiveBuffer)
                End With
            Catch oEx As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Completion callback for each receive. The reply is decoded with the system default
        ''' encoding and parsed with the sender's IP. A new read is always started afterwards, even
        ''' when decoding, parsing or a subscriber throws.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Sub UdpAsyncReceiver(ByVal ar As IAsyncResult)
            Dim iLen As Integer
            Dim szInfo As String
            Dim oDeviceInfo As NetDeviceInfo

            If m_oUdpSocket Is Nothing Then Exit Sub

            Try
                With DirectCast(ar.AsyncState, UdpReceiveBuffer)
                    ' A failed end of receive returns 0, so nothing is parsed but the loop still
                    ' continues.
                    iLen = .EndReceiveFrom(m_oUdpSocket, ar)
                    If 0 < iLen Then
                        szInfo = System.Text.Encoding.Default.GetString(.Buffer, 0, iLen)
                        oDeviceInfo = NetDeviceInfo.ParseCommandXInfo(.IP, szInfo)
                        If oDeviceInfo IsNot Nothing Then
                            RaiseEvent OnNewDevice(Me, New DeviceEventArg(oDeviceInfo, False))
                        End If
                    End If
                End With
            Catch oEx As Exception

            End Try

            BeginRead()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Class UdpReceiveBuffer

            Public ReadOnly Owner As Object
            Public ReadOnly Buffer() As Byte
            Private m_oRemoteIPEndPoint As IPEndPoint

            Public Sub New(ByVal oOwner As Object, ByVal iLength As Integer)
                Me.Owner = oOwner
                Me.Buffer = New Byte(iLength - 1) {}
            End Sub

            Public Function EndReceiveFrom(ByVal oUdpSocket As Socket, ByVal ar As IAsyncResult) As Integer
                Dim iLen As Integer = 0
                ' A fresh endpoint per receive takes the sender's address, which IP then passes to
                ' the parser.
                Dim oRemoteEndPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)

                Try
                    If oUdpSocket IsNot Nothing Then
                        iLen = oUdpSocket.EndReceiveFrom(ar, oRemoteEndPoint)
                        m_oRemoteIPEndPoint = DirectCast(oRemoteEndPoint, IPEndPoint)
                    End If
                Catch oEx As Exception
                    iLen = 0
                End Try
                Return iLen
            End Function

            Public ReadOnly Property Length() As Integer
                Get
                    Dim iLen As Integer = 0

                    If Buffer IsNot Nothing Then iLen = Buffer.Length
                    Return iLen
                End Get
            End Property

            Public ReadOnly Property RemoteIPEndPoint() As IPEndPoint
                Get
                    Return m_oRemoteIPEndPoint
                End Get
            End Property

            Public ReadOnly Property IP() As IPAddress
                Get
                    Dim oIP As IPAddress = Nothing

                    If RemoteIPEndPoint IsNot Nothing Then
                        oIP = RemoteIPEndPoint.Address
                    End If
                    Return oIP
                End Get
            End Property

            Public Sub Clear()
                Dim iLen As Integer = Me.Length

                If (0 < iLen) Then
                    Array.Clear(Buffer, 0, iLen)
                End If
            End Sub

        End Class

    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class TimerSearchArgs

        Public NetDeviceMgr As NetDeviceManager
        ''' <summary>
        ''' The start time for the Timeout check, taken when the timer is created and again on each restart.
        ''' </summary>
        Public Ticks As Integer

        Public Sub New(ByVal oNetDeviceMgr As NetDeviceManager)
            Me.NetDeviceMgr = oNetDeviceMgr
            Ticks = Environment.TickCount
        End Sub

        ''' <summary>
        ''' Reads the manager's current timeout on every tick, so a later Start with a different
        ''' timeout changes when the running timer stops.
        ''' </summary>
        Public ReadOnly Property Timeout() As Integer
            Get
                Return NetDeviceMgr.Timeout
            End Get
        End Property

    End Class

End Class
