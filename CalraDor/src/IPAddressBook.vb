' Keeps a list of network endpoints that can be saved as text and shown in a ListView. Each
' IPAddressItem is a ListView row that wraps a NetCommPortWritable, and its property setters
' update both the endpoint and the matching column of the row. The book's ToString writes one
' endpoint per CRLF-separated line, and Parse reads that format back, dropping lines that don't
' parse. NetCommPortWritable shadows the base endpoint's members with setters, so edits only take
' effect through a reference typed as that class.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class IPAddressBook
    Inherits List(Of IPAddressBook.IPAddressItem)

    ''' <summary>
    ''' Joins each item's text with CRLF. The separator is added only once the builder already holds
    ''' text, so there is no leading or trailing break, and an empty book gives an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim oText As System.Text.StringBuilder = New System.Text.StringBuilder(), _
            szText As String, _
            oIPAddressItem As IPAddressItem

        For Each oIPAddressItem In Me
            szText = oIPAddressItem.ToString()
            With oText
                If .Length > 0 Then .Append(vbCrLf)
                .Append(szText)
            End With
        Next
        Return oText.ToString()
    End Function

    ''' <summary>
    ''' Reverses ToString by splitting on CRLF and keeping only the lines that IPAddressItem.Parse
    ''' turns into items. A Nothing input gives an empty book rather than an error.
    ''' </summary>
    Public Shared Function Parse(ByVal szListText As String) As IPAddressBook
        Dim oList As IPAddressBook = New IPAddressBook()
        If (szListText IsNot Nothing) Then
            Dim vtLines As String() = Split(szListText, vbCrLf),
                oIPAddressItem As IPAddressItem

            For iIdx As Integer = 0 To vtLines.Length - 1
                oIPAddressItem = IPAddressItem.Parse(vtLines(iIdx))
                If oIPAddressItem IsNot Nothing Then oList.Add(oIPAddressItem)

            Next
        End If
        Return oList
    End Function

    ''' <summary>
    ''' A ListView row for one endpoint. Column 0 is the item's own Text (the protocol), so the
    ''' SubItems added in the constructor land at indices 1 to 3, which is why the ITEM_IDX
    ''' constants put the address at 1.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{ToString()}")> _
    Public Class IPAddressItem
        Inherits System.Windows.Forms.ListViewItem

        ''' <summary>
        ''' Typed as the writable class so that calls reach the shadowing setters; a
        ''' NetCommPort-typed reference would bind to the base members instead.
        ''' </summary>
        Private m_oCommPort As NetCommPortWritable

        Private Const ITEM_IDX_TYPE As Integer = 0
        Private Const ITEM_IDX_ADDRESS As Integer = 1
        Private Const ITEM_IDX_PORT As Integer = 2
        Private Const ITEM_IDX_MAC_ADDRESS As Integer = 3

        ''' <summary>
        ''' A NetCommPortWritable argument is kept by reference, so later edits through this item
        ''' also change the caller's object. Any other NetCommPort is copied field by field into a
        ''' new writable one. The three SubItems must be added in this order to match the ITEM_IDX
        ''' constants, and the MAC column holds Nothing when there is no MAC address.
        ''' </summary>
        Public Sub New(ByVal oCommPort As NetCommPort)
            If TypeOf oCommPort Is NetCommPortWritable Then
                m_oCommPort = CType(oCommPort, NetCommPortWritable)
            Else
                With oCommPort
                    m_oCommPort = New NetCommPortWritable(.NetworkInterfaceIndex, .Name, .IP, .Port, .MACAddress, .Protocol)
                End With
            End If
            Me.Text = m_oCommPort.ProtocolName
            With Me.SubItems
                .Add(m_oCommPort.AddressName)
                .Add(m_oCommPort.Port.ToString())
                Dim szMACAddress As String = Nothing
                If m_oCommPort.MACAddress IsNot Nothing Then
                    szMACAddress = m_oCommPort.MACAddress.ToString()
                End If
                .Add(szMACAddress)
            End With

        End Sub

        ''' <summary>
        ''' Default row with any IP address and TCP, plus the default port and invalid interface
        ''' index set by the matching NetCommPortWritable constructor.
        ''' </summary>
        Public Sub New()
            MyClass.New(New NetCommPortWritable(IPAddress.Any, System.Net.Sockets.ProtocolType.Tcp))
        End Sub

        ''' <summary>
        ''' The address text is split into a name and an IP by NetCommPort.IPAndName, and the MAC
        ''' text goes through ParseToMACAddress.
        ''' </summary>
        Public Sub New(ByVal szAddressName As String, ByVal iPort As Integer, ByVal szMACAddress As String, iProtocol As ProtocolType)
            MyClass.New(New NetCommPortWritable(szAddressName, iPort, NetCommPort.ParseToMACAddress(szMACAddress), iProtocol))
        End Sub

        Public ReadOnly Property CommPort() As NetCommPort
            Get
                Return m_oCommPort
            End Get
        End Property

        Public Property ProtocolType() As ProtocolType
            Get
                Return m_oCommPort.Protocol
            End Get
            Set(ByVal iProtocol As ProtocolType)
                ' Writes only on a real change; column 0 then shows the enum name of the new
                ' protocol.
                If iProtocol <> m_oCommPort.Protocol Then
                    m_oCommPort.Protocol = iProtocol
                    Me.Text = iProtocol.ToString()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Prefers the host name, falls back to the IP text, and gives Nothing when neither is set.
        ''' </summary>
        Public Property Address() As String
            Get
                With m_oCommPort
                    Dim szAddressName As String = .Name
                    If szAddressName Is Nothing Then
                        If .IP IsNot Nothing Then szAddressName = .IP.ToString()
                    End If
                    Return szAddressName
                End With
            End Get
            Set(ByVal szAddress As String)
                Dim oOldIPAddress As IPAddress,
                    szOldAddress As String
                Dim szNewAddress As String = Nothing
                With m_oCommPort
                    szOldAddress = .Name
                    If szOldAddress Is Nothing Then
                        szOldAddress = Nothing
                        If .IP IsNot Nothing Then szOldAddress = .IP.ToString()
                    End If
                End With
                ' Convert Value
                Try
                    oOldIPAddress = IPAddress.Parse(szAddress)
                Catch oEx As Exception
                    oOldIPAddress = Nothing
                End Try
                If oOldIPAddress IsNot Nothing Then
                    szNewAddress = oOldIPAddress.ToString()
                Else
                    szNewAddress = szAddress
                End If
                ' If the values are different it has changed
                If szOldAddress <> szNewAddress Then
                    ' AddressName re-parses the text into an IP and a name, while the column shows
                    ' the text exactly as given.
                    m_oCommPort.AddressName = szAddress
                    Me.SubItems(ITEM_IDX_ADDRESS).Text = szAddress
                End If
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return m_oCommPort.Port
            End Get
            Set(ByVal iPort As Integer)
                ' The writable Port setter ignores values outside 0 to 65535, so the column is
                ' refreshed from the stored port. Setting 70000 on a port of 80 leaves 80 in both
                ' places.
                If iPort <> m_oCommPort.Port Then
                    m_oCommPort.Port = iPort
                    Me.SubItems(ITEM_IDX_PORT).Text = m_oCommPort.Port.ToString()
                End If
            End Set
        End Property

        Public Property MACAddress() As String
            Get
                Return m_oCommPort.MACAddressHex
            End Get
            Set(ByVal szMACAddress As String)
                ' The new text comes from PhysicalAddress.ToString and is compared with
                ' MACAddressHex. VB's <> treats Nothing and an empty string as equal, so clearing
                ' an already empty MAC writes nothing.
                Dim oMACAddress As Net.NetworkInformation.PhysicalAddress,
                    szOldMACAddress As String = MACAddress,
                    szNewMACAddress As String = Nothing

                oMACAddress = NetCommPort.ParseToMACAddress(szMACAddress)
                If oMACAddress IsNot Nothing Then
                    szNewMACAddress = oMACAddress.ToString()
                ElseIf (szMACAddress IsNot Nothing) AndAlso (szMACAddress.Length > 0) Then
                    Throw New FormatException("Error Mac Address Format")
                End If

                ' If the address has changed, update the text
                If szOldMACAddress <> szNewMACAddress Then
                    ' Update the Address Value
                    m_oCommPort.MACAddress = oMACAddress
                    ' Update the Listview Value
                    Me.SubItems(ITEM_IDX_MAC_ADDRESS).Text = szNewMACAddress
                End If
            End Set
        End Property

        ''' <summary>
        ''' Delegates to the endpoint, so this is the text the book's ToString joins and its Parse
        ''' must read back.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_oCommPort.ToString()
        End Function

        ''' <summary>
        ''' Returns Nothing for text that NetCommPortWritable.Parse can't read; IPAddressBook.Parse
        ''' relies on that to skip lines.
        ''' </summary>
        Public Shared Function Parse(ByVal szCommPort As String) As IPAddressItem
            Dim oCommPort As IPAddressItem = Nothing,
                oNCP As NetCommPort = NetCommPortWritable.Parse(szCommPort)

            If oNCP IsNot Nothing Then
                oCommPort = New IPAddressItem(oNCP)
            End If
            Return oCommPort
        End Function
    End Class

    ''' <summary>
    ''' Exposes setters over the base's protected fields by shadowing its members. These setters are
    ''' reached only through a reference of this type.
    ''' </summary>
    Private Class NetCommPortWritable
        Inherits NetCommPort
        Public Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal szEndPointName As String, ByVal oIPAddress As System.Net.IPAddress, ByVal iPort As Integer, ByVal oMACAddress As System.Net.NetworkInformation.PhysicalAddress, ByVal iProtocol As System.Net.Sockets.ProtocolType)
            MyBase.New(iNetworkInterfaceIndex, szEndPointName, oIPAddress, iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New(ByVal iNetworkInterfaceIndex As Integer, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            MyBase.New(iNetworkInterfaceIndex, Nothing, Nothing, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            MyBase.New(Integer.MaxValue, Nothing, Nothing, iPort, Nothing, iProtocol)
        End Sub

        ''' <summary>
        ''' Constructors without an interface index pass INTERFACE_INDEX_INVALID, and those without
        ''' a port pass DEFAULT_PORT.
        ''' </summary>
        Public Sub New(ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, Nothing, oIPAddress, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, iPort, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iPort As Integer, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New(ByVal oIPAddress As IPAddress, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, Nothing, oIPAddress, DEFAULT_PORT, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, DEFAULT_PORT, Nothing, iProtocol)
        End Sub

        Public Sub New(ByVal szEndPointName As String, ByVal oIPAddress As IPAddress, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, szEndPointName, oIPAddress, DEFAULT_PORT, oMACAddress, iProtocol)
        End Sub

        ''' <summary>
        ''' Takes the name and the IP from an already split IPAndName.
        ''' </summary>
        Protected Sub New(ByVal oIPAndName As NetCommPort.IPAndName, ByVal iPort As Integer, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            MyBase.New(INTERFACE_INDEX_INVALID, oIPAndName.Name, oIPAndName.IP, iPort, oMACAddress, iProtocol)
        End Sub

        ''' <summary>
        ''' The address text may be a host name or an IP; IPAndName splits it before the protected
        ''' overload stores both parts.
        ''' </summary>
        Public Sub New(ByVal szAddressName As String, ByVal iPort As Integer, ByVal oMACAddress As PhysicalAddress, ByVal iProtocol As ProtocolType)
            Me.New(New NetCommPort.IPAndName(szAddressName), iPort, oMACAddress, iProtocol)
        End Sub

        Public Sub New()
            ' Parameterless default: loopback, default port and TCP.
            MyBase.New(INTERFACE_INDEX_INVALID, Nothing, IPAddress.Loopback, DEFAULT_PORT, Nothing, ProtocolType.Tcp)
        End Sub

        Public Shadows Property Name() As String
            Get
                Return m_szName
            End Get
            Set(ByVal szName As String)
                m_szName = szName
            End Set
        End Property

        Public Shadows Property AddressName() As String
            Get
                Return MyBase.AddressName
            End Get
            Set(ByVal szName As String)
                ' Replaces both the IP and the stored name with the values IPAndName parses from
                ' the text, so the two stay consistent with one input.
                Dim oName As New NetCommPort.IPAndName(szName)
                IPAndPort.Address = oName.IP
                m_szName = oName.Name
            End Set
        End Property

        ''' <summary>
        ''' Reads through the base's IPAndPort. The setter silently keeps the old port for values
        ''' outside 0 to 65535.
        ''' </summary>
        Public Shadows Property Port() As Integer
            Get
                If Not IPAndPort Is Nothing Then
                    Return IPAndPort.Port
                End If
            End Get
            Set(ByVal iPort As Integer)
                If (iPort >= 0) AndAlso (iPort <= 65535) Then IPAndPort.Port = iPort
            End Set
        End Property

        <System.Diagnostics.DebuggerDisplayAttribute("MacAddress: {MACAddressHex}")> _
        Public Shadows Property MACAddress() As PhysicalAddress
            Get
                Return m_oMACAddress
            End Get
            Set(ByVal oMACAddress As PhysicalAddress)
                m_oMACAddress = oMACAddress
            End Set
        End Property


        Public Shadows Property NetworkInterfaceIndex() As Integer
            Get
                Return m_iNetworkInterfaceIndex
            End Get
            Set(ByVal iNetworkInterfaceIndex As Integer)
                m_iNetworkInterfaceIndex = iNetworkInterfaceIndex
            End Set
        End Property

        Public Shadows Property Protocol() As ProtocolType
            Get
                Return m_iProtocol
            End Get
            Set(ByVal iProtocol As ProtocolType)
                m_iProtocol = iProtocol
            End Set
        End Property

        Public Shadows Shared Function Parse(ByVal szCommPort As String) As NetCommPortWritable
            ' The typed Nothing binds this call to the two-argument overload, meaning no default
            ' endpoint is given.
            Return Parse(szCommPort, CType(Nothing, NetCommPort))
        End Function

        ''' <summary>
        ''' Lets the base parser read the text, then copies its fields into a writable instance.
        ''' Gives Nothing whenever the base parser does.
        ''' </summary>
        Public Shadows Shared Function Parse(ByVal szCommPort As String, ByVal oDefault As NetCommPort) As NetCommPortWritable
            Dim oCommPort As NetCommPortWritable = Nothing,
                oTmp As NetCommPort = NetCommPort.Parse(szCommPort, oDefault)

            If oTmp IsNot Nothing Then
                With oTmp
                    oCommPort = New NetCommPortWritable(.NetworkInterfaceIndex, .Name, .IP, .Port, .MACAddress, .Protocol)
                End With
            End If
            Return oCommPort
        End Function
    End Class


End Class
