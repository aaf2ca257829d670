Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Text

#Region "NetCommPort"
<DebuggerNonUserCode()> _
<DebuggerDisplayAttribute("{ToString()}")> _
Friend Class NetCommPort
	<DebuggerNonUserCode()> _
	Protected Class IPAndName

		''' <summary>
		''' Text that parses as a literal IP keeps that address and leaves Name as Nothing. Any
		''' other text, such as a host name, is kept as Name with IP set to IPAddress.Any, so the
		''' parse failure is absorbed rather than thrown.
		''' </summary>
		Public Sub New(ByVal szAddressName As String)
			Dim oIPAddress As IPAddress
			Try
				oIPAddress = IPAddress.Parse(szAddressName)
			Catch oEX As Exception
				oIPAddress = Nothing
			End Try
			If (oIPAddress IsNot Nothing) Then
				Me.IP = oIPAddress
				Me.Name = Nothing
			Else
				Me.IP = IPAddress.Any
				Me.Name = szAddressName
			End If
		End Sub
		Public ReadOnly Name As String
		Public ReadOnly IP As IPAddress
	End Class
	Public Const DEFAULT_PORT As Integer = 1001
	''' <summary>
	''' Stored as the interface index by the listen-mode constructors that take no index.
	''' IsListeneMode treats it, like any value other than INTERFACE_INDEX_INVALID, as listen mode.
	''' </summary>
	Public Const INTERFACE_INDEX_ALL As Integer = Integer.MaxValue
	Public Const INTERFACE_INDEX_INVALID As Integer = -1 'All other values have no meaning

	Public ReadOnly IPAndPort As IPEndPoint '.NET object
	''' <summary>
	''' Holds only the most recent successful Parse result; each successful parse replaces it.
	''' </summary>
	Private Shared ms_oParseCache As ParseCache = Nothing
	Protected Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
		Me.m_iProtocol = iProtocol
		Me.m_szName = szEndPointName
		Me.m_oMACAddress = oMACAddress
		' A Nothing address becomes Any, so IPAndPort always has an address and Address can treat
		' Any as "no address".
		If (oIPAddress Is Nothing) Then
			oIPAddress = IPAddress.Any
		End If
		Me.IPAndPort = New IPEndPoint(oIPAddress, iPort)
		Me.m_iNetworkInterfaceIndex = iNetworkInterfaceIndex
	End Sub
	'listen mode
	Public Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
		Me.New(iNetworkInterfaceIndex, Nothing, IPAddress.Loopback, iPort, Nothing, iProtocol)
	End Sub
	'valid network interface index, IPAddress.Loopback
	Public Sub New(ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_ALL, Nothing, IPAddress.Loopback, iPort, Nothing, iProtocol)
	End Sub
	'valid network interface index, IPAddress.Loopback, DEFAULT_PORT
	Public Sub New(ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_ALL, Nothing, IPAddress.Loopback, DEFAULT_PORT, Nothing, iProtocol)
	End Sub
	'valid oIPAddress
	Public Sub New(ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_INVALID, Nothing, oIPAddress, iPort, Nothing, iProtocol)
	End Sub
	'valid szEndPointName
	Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, iPort, Nothing, iProtocol)
	End Sub
	Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, iPort, oMACAddress, iProtocol)
	End Sub
	'valid oIPAddress, DEFAULT_PORT
	Public Sub New(ByVal oIPAddress As IPAddress, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_INVALID, Nothing, oIPAddress, DEFAULT_PORT, Nothing, iProtocol)
	End Sub
	'valid szEndPointName, DEFAULT_PORT
	Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, DEFAULT_PORT, Nothing, iProtocol)
	End Sub
	Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
		Me.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, DEFAULT_PORT, oMACAddress, iProtocol)
	End Sub
	Public Sub New()
		Me.New(INTERFACE_INDEX_INVALID, Nothing, IPAddress.Any, DEFAULT_PORT, Nothing, ProtocolType.Tcp)
	End Sub
	Protected m_szName As String 'human readable endpoint name
	Protected m_oMACAddress As PhysicalAddress
	Protected m_iNetworkInterfaceIndex As Integer
	Protected m_iProtocol As ProtocolType '.NET Socket protocol TCP or UDP
	Public Overridable ReadOnly Property Name() As String
		Get
			Return Me.m_szName
		End Get
	End Property

	Public Overridable ReadOnly Property IP() As IPAddress
		Get
			Return Me.IPAndPort.Address
		End Get
	End Property
	Public Overridable ReadOnly Property Port() As Integer
		Get
			Return Me.IPAndPort.Port
		End Get
	End Property
	''' <summary>
	''' Returns Nothing when the address is IPAddress.Any, so text built from it omits the wildcard
	''' address.
	''' </summary>
	Public Overridable ReadOnly Property Address() As String
		Get
			Dim szRet As String
			Dim oIPAddress As IPAddress
			szRet = Nothing
			oIPAddress = Me.IPAndPort.Address
			If (oIPAddress IsNot Nothing) Then
				If (Not Object.Equals(oIPAddress, IPAddress.Any)) Then
					szRet = oIPAddress.ToString
				End If
			End If
			Return szRet
		End Get
	End Property
	''' <summary>
	''' Prefers the stored name and falls back to the address text. An unnamed endpoint bound to Any
	''' gives Nothing.
	''' </summary>
	Public Overridable ReadOnly Property AddressName() As String
		Get
			Dim szRet As String
			szRet = Me.m_szName
			If (Me.m_szName Is Nothing) Then
				szRet = Me.Address
			End If
			Return szRet
		End Get
	End Property
	<DebuggerDisplayAttribute("MacAddress: {MACAddressHex}")> _
	Public Overridable ReadOnly Property MACAddress As PhysicalAddress
		Get
			Return Me.m_oMACAddress
		End Get
	End Property
	Public Overridable ReadOnly Property MACAddressHex() As String
		Get
			Dim szRet As String
			szRet = Nothing
			If (Me.m_oMACAddress IsNot Nothing) Then
				szRet = Me.m_oMACAddress.ToString
			End If
			Return szRet
		End Get
	End Property
	Public Overridable ReadOnly Property NetworkInterfaceIndex() As Integer
		Get
			Return Me.m_iNetworkInterfaceIndex
		End Get
	End Property
	Public Overridable ReadOnly Property Protocol() As ProtocolType
		Get
			Return Me.m_iProtocol
		End Get
	End Property
	''' <summary>
	''' Every index other than INTERFACE_INDEX_INVALID counts as listen mode, including
	''' INTERFACE_INDEX_ALL and whatever index the caller passes. Parse always stores INVALID, so
	''' parsed ports report False.
	''' </summary>
	Public Overridable ReadOnly Property IsListeneMode() As Boolean
		Get
			Dim bRet As Boolean
			bRet = False
			If (INTERFACE_INDEX_INVALID <> Me.m_iNetworkInterfaceIndex) Then
				bRet = True
			End If
			Return bRet
		End Get
	End Property
	''' <summary>
	''' Only named endpoints can report True here. An endpoint with no name gives False even when
	''' its address is Any.
	''' </summary>
	Public Overridable ReadOnly Property IsAnyAddress() As Boolean
		Get
			Dim bRet As Boolean
			bRet = False
			If (Me.m_szName IsNot Nothing) Then
				bRet = Object.Equals(Me.IPAndPort.Address, IPAddress.Any)
			End If
			Return bRet
		End Get
	End Property
	''' <summary>
	''' Follows the same rule as IsAnyAddress: without a name the result is False, even for
	''' 127.0.0.1.
	''' </summary>
	Public Overridable ReadOnly Property IsLoopbackAddress() As Boolean
		Get
			Dim bRet As Boolean
			bRet = False
			If (Me.m_szName IsNot Nothing) Then
				bRet = Object.Equals(Me.IPAndPort.Address, IPAddress.Loopback)
			End If
			Return bRet
		End Get
	End Property
	Public Overridable ReadOnly Property ProtocolName() As String
		Get
			Return Me.m_iProtocol.ToString.ToUpper
		End Get
	End Property
	''' <summary>
	''' Shorter byte arrays sort first, so a 4-byte IPv4 address comes before a 16-byte IPv6 one.
	''' Equal lengths compare byte by byte, and the first differing byte decides the sign. When A is
	''' Nothing the result stays 0 whatever B is; a Nothing B after a non-null A gives -1.
	''' </summary>
	Private Shared Function CompareIPAddress(ByVal oIPAddressA As IPAddress, ByVal oIPAddressB As IPAddress) As Integer
		Dim iComp As Integer
		iComp = 0
		If (oIPAddressA IsNot Nothing) Then
			If (oIPAddressB IsNot Nothing) Then
				Dim abA() As Byte
				Dim abB() As Byte
				Dim nIPAddresses As Integer
				Dim nIP As Integer
				abA = oIPAddressA.GetAddressBytes
				abB = oIPAddressB.GetAddressBytes
				If (abA.Length < abB.Length) Then
					iComp = -1
				ElseIf (abA.Length > abB.Length) Then
					iComp = 1
				Else
					nIPAddresses = abA.Length - 1
					For nIP = 0 To nIPAddresses Step +1
						iComp = CInt(abA(nIP)) - CInt(abB(nIP))
						If (0 < iComp) Then
							iComp = 1
							Exit For
						ElseIf (0 > iComp) Then
							iComp = -1
							Exit For
						End If
					Next
				End If
			Else
				iComp = -1
			End If
		End If
		Return iComp
	End Function
	''' <summary>
	''' A non-null port sorts before Nothing, and two Nothing ports compare equal. The protocol and
	''' port steps return raw differences, not just -1/0/1. For example, Tcp (6) against Udp (17)
	''' gives -11, and ports 1001 and 1003 give -2.
	''' </summary>
	Public Shared Function Compare(ByVal oPortA As NetCommPort, ByVal oPortB As NetCommPort) As Integer
		Dim iComp As Integer
		iComp = 0
		If (oPortA IsNot Nothing) Then
			If (oPortB IsNot Nothing) Then
				iComp = CInt(oPortA.Protocol) - CInt(oPortB.Protocol)
				If (iComp = 0) Then
					iComp = oPortA.NetworkInterfaceIndex.CompareTo(oPortB.NetworkInterfaceIndex)
					If (iComp = 0) Then
						iComp = oPortA.Port - oPortB.Port
						If (iComp = 0) Then
							iComp = CompareIPAddress(oPortA.IP, oPortB.IP)
						End If
					End If
				End If
			Else
				iComp = -1
			End If
		ElseIf (oPortB IsNot Nothing) Then
			iComp = 1
		End If
		Return iComp
	End Function

	Private Function GetCommPortInfo(ByVal bIsAllInfo As Boolean) As String
		Dim sbAddition As New StringBuilder
		Dim sbRet As New StringBuilder
		Dim szRet As String
		Dim szAddressName As String
		Dim szAddress As String
		szRet = Nothing
		szAddressName = Me.m_szName
		' Whitespace-only names and addresses are treated as absent.
		If (szAddressName IsNot Nothing) Then
			szAddressName = szAddressName.Trim
			If (0 = szAddressName.Length) Then
				szAddressName = Nothing
			End If
		End If
		szAddress = Me.Address 'IP Address
		If (szAddress IsNot Nothing) Then
			szAddress = szAddress.Trim
			If (0 = szAddress.Length) Then
				szAddress = Nothing
			End If
		End If
		With sbRet
			If (szAddressName IsNot Nothing) OrElse (szAddress IsNot Nothing) Then
				Select Case Me.m_iProtocol
					Case ProtocolType.Tcp
						.Append("TCP:")
					Case ProtocolType.Udp
						.Append("UDP:")
				End Select
			End If
			' A non-empty builder at this point means a TCP or UDP prefix was written.
			If (0 < .Length) Then
				If (szAddress IsNot Nothing) OrElse (szAddressName IsNot Nothing) Then
					If (szAddressName IsNot Nothing) Then
						.Append(szAddressName)
					Else
						.Append(szAddress)
						' The address is already shown in the head, so it is cleared to keep it
						' out of the bracketed extra part.
						szAddress = Nothing
					End If
					If (0 <= Me.Port) Then
						.Append(":")
						.Append(CStr(Me.Port))
					End If
					If (szAddress IsNot Nothing) Then
						With sbAddition
							.Append("IP:")
							.Append(szAddress)
						End With
					End If
					If (bIsAllInfo AndAlso m_oMACAddress IsNot Nothing) Then
						With sbAddition
							If (0 < .Length) Then
								.Append(", ")
							End If
							.Append("MAC:")
							' Replace runs on the whole sbAddition builder that Append returns. It
							' strips the dashes BitConverter puts between bytes, giving twelve hex
							' digits.
							.Append(BitConverter.ToString(m_oMACAddress.GetAddressBytes)).Replace("-", "")
						End With
					End If
					If (0 < sbAddition.Length) Then
						.Append(" [")
						.Append(sbAddition.ToString)
						.Append("]")
					End If
					szRet = .ToString
				End If
			End If
		End With
		Return szRet
	End Function

	Public ReadOnly Property CommPort() As String
		Get
			Return GetCommPortInfo(False)
		End Get
	End Property

	Public ReadOnly Property CommPortEx() As String
		Get
			Return GetCommPortInfo(True)
		End Get
	End Property
	Public Overrides Function ToString() As String
		Return GetCommPortInfo(False)
	End Function
	''' <summary>
	''' Accepts 12 hex digits with no separators, or 17 characters with dash or colon separators;
	''' colons are turned into dashes before PhysicalAddress.Parse. Any other length, and any text
	''' that Parse rejects, gives Nothing.
	''' </summary>
	Public Shared Function ParseToMACAddress(ByVal szMACAddress As String) As PhysicalAddress
		Dim oMAC As PhysicalAddress
		Try
			oMAC = Nothing
			If (szMACAddress IsNot Nothing) Then
				szMACAddress = szMACAddress.ToUpper
				If (szMACAddress.Length = 12) Then
					oMAC = PhysicalAddress.Parse(szMACAddress)
				ElseIf (szMACAddress.Length = 17) Then
					If (0 < szMACAddress.IndexOf(":"c)) Then
						szMACAddress = szMACAddress.Replace(":"c, "-"c)
					End If
					oMAC = PhysicalAddress.Parse(szMACAddress)
				End If
			End If
		Catch oEX As Exception
			oMAC = Nothing
		End Try
		Return oMAC
	End Function
	''' <summary>
	''' Prefix matching ignores case, so "tcp:" also matches. Text with neither prefix gives
	''' Unknown, which makes Parse fall back to its default.
	''' </summary>
	Public Shared Function ParseToProtocolType(ByVal szCommPort As String) As ProtocolType
		Dim iNetProtocol As ProtocolType
		iNetProtocol = ProtocolType.Unknown
		If (szCommPort IsNot Nothing) Then
			If (szCommPort.StartsWith("TCP:", True, Nothing)) Then
				iNetProtocol = ProtocolType.Tcp
			ElseIf (szCommPort.StartsWith("UDP:", True, Nothing)) Then
				iNetProtocol = ProtocolType.Udp
			End If
		End If
		Return iNetProtocol
	End Function

	Private Class ParseCache
		Public Sub New(ByVal szCommPort As String, ByVal oNetCommPort As NetCommPort)
			Me.ParseText = szCommPort
			Me.CommPort = oNetCommPort
		End Sub
		Public ReadOnly ParseText As String
		Public ReadOnly CommPort As NetCommPort
	End Class

	Public Shared Function Parse(ByVal szCommPort As String) As NetCommPort
		Return Parse(szCommPort, Nothing)
	End Function
	'UDP:Any:1003
	'10.35.10.77
	'localhost:1001

	Public Shared Function Parse(ByVal szCommPort As String, ByVal oDefault As NetCommPort) As NetCommPort
		Dim oNetCommPort As NetCommPort
		Dim szSource As String
		Dim oParseCache As ParseCache
		oNetCommPort = Nothing
		szSource = szCommPort
		oParseCache = ms_oParseCache
		If (oParseCache IsNot Nothing) Then
			With oParseCache
				' szCommPort can be Nothing here. The cached text is never Nothing, because only
				' non-null input reaches the caching step, so Nothing never produces a cache hit.
				If (0 = String.Compare(.ParseText, szCommPort)) Then
					oNetCommPort = .CommPort
				End If
			End With
		End If
		If (oNetCommPort Is Nothing) Then
			oNetCommPort = oDefault
			If (szCommPort IsNot Nothing) Then
				Dim iPort As Integer
				Dim iNetProtocol As ProtocolType
				Dim oAddress As PhysicalAddress
				Dim oIPAddress As IPAddress
				Dim szAddressName As String
				Dim szAddress As String
				Dim iPortStart As Integer
				Dim iInterfaceIndex As Integer
				Dim szParseAddition As String
				Dim nAddition As Integer

				iPort = DEFAULT_PORT
				oIPAddress = IPAddress.Any
				oAddress = Nothing
				szAddressName = Nothing
				iInterfaceIndex = INTERFACE_INDEX_INVALID
				iNetProtocol = ProtocolType.Unknown
				nAddition = 0
				' The head ends at the first CR, else at the first space or "[" whichever
				' comes first, else the end of the text. With no break the tail is an empty string; it
				' splits to one empty item and yields no tags.
				iPortStart = szCommPort.IndexOf(vbCr) 'CR/LF
				If (iPortStart = -1) Then
					iPortStart = szCommPort.IndexOf(" "c)
					nAddition = szCommPort.IndexOf("["c)
					If (iPortStart = -1) OrElse ((nAddition >= 0) AndAlso (nAddition < iPortStart)) Then
						iPortStart = nAddition
					End If
					If (iPortStart = -1) Then
						iPortStart = szCommPort.Length
					End If
				End If
				' The tail keeps its leading space or bracket; the bracket search below finds the
				' content inside it.
				szParseAddition = szCommPort.Substring(iPortStart)
				szCommPort = szCommPort.Substring(0, iPortStart)
				If (szParseAddition IsNot Nothing) Then
					'UDP:Any:1003[IP:10.35.10.22,NAME:hostname,MAC:001A4D6EF73A] (optional)
					'UDP:Any:1003[IP:10.35.10.22,NAME:hostname]
					'UDP:Any:1003[IP:10.35.10.22,NAME:hostname]?V1
					'UDP:Any:1003[IP:10.35.10.22,MAC:001A4D6EF73A]
					nAddition = szParseAddition.IndexOf("["c)
					If (nAddition >= 0) Then
						iPortStart = szParseAddition.LastIndexOf("]"c)
						nAddition += 1
						If (iPortStart > nAddition) Then
							szParseAddition = szParseAddition.Substring(nAddition, (iPortStart - nAddition))
						End If
					End If
					Dim aszAdditionals() As String
					Dim szAddition As String
					Dim szTag As String
					Dim iAddition As Integer
					aszAdditionals = Split(szParseAddition, ",")
					For iAddition = 0 To (aszAdditionals.Length - 1) Step +1
						szAddition = aszAdditionals(iAddition)
						nAddition = szAddition.IndexOf(":"c)
						' Items with no colon, or with the colon first, are skipped. Tags that are
						' not IP, NAME or MAC are ignored.
						If (nAddition > 0) Then
							szTag = szAddition.Substring(0, nAddition).Trim.ToUpper
							szAddition = szAddition.Substring(nAddition + 1).Trim
							Select Case szTag
								Case "IP"
									Try
										oIPAddress = IPAddress.Parse(szAddition)
									Catch oEX As Exception
										' A bad IP tag sets the address to Nothing, which the
										' constructor later turns into Any.
										oIPAddress = Nothing
									End Try
								Case "NAME"
									szAddressName = szAddition
								Case "MAC"
									oAddress = ParseToMACAddress(szAddition)
							End Select
						End If
					Next
				End If
				iNetProtocol = ParseToProtocolType(szCommPort)
				If (ProtocolType.Unknown <> iNetProtocol) Then
					'TCP:10.35.10.77:1001[IP:10.35.10.22]
					'TCP:localhost:1001[IP:10.35.10.22]
					szAddress = szCommPort.Substring(4) 'TCP: / UDP:
					nAddition = szAddress.LastIndexOf(":"c)
					If (0 < nAddition) Then
						If (Integer.TryParse(szAddress.Substring(nAddition + 1), iPort)) AndAlso (iPort >= IPEndPoint.MinPort) AndAlso (iPort <= IPEndPoint.MaxPort) Then
							szAddress = szAddress.Substring(0, nAddition)
						Else
							iPort = DEFAULT_PORT
						End If
					End If
					Dim oParsedIPAddress As IPAddress
					Try
						oParsedIPAddress = IPAddress.Parse(szAddress)
					Catch oEX As Exception
						oParsedIPAddress = Nothing
					End Try
					If (oParsedIPAddress IsNot Nothing) Then
						oIPAddress = oParsedIPAddress
					ElseIf (szAddressName Is Nothing) OrElse (0 = szAddressName.Length) Then
						szAddressName = szAddress
					End If
					oNetCommPort = New NetCommPort(iInterfaceIndex, szAddressName, oIPAddress, iPort, oAddress, iNetProtocol)
					' The key is the original input, head and tail together, so only an identical
					' string produces a cache hit.
					ms_oParseCache = New ParseCache(szSource, oNetCommPort)
				End If
			End If
		End If
		Return oNetCommPort
	End Function

End Class
#End Region
