''' <summary>
''' Describes one inventoried tag: its EPC and TID bytes, reader device, antenna, signal strength
''' and carrier frequency, plus an optional TagData block. The arrays are kept as passed in. The EPC
''' and TID decoders are built lazily on first access and then cached. The shorter constructors all
''' funnel into the full one and fill unknowns with -1 for IDs, Integer.MinValue for RSSI and 0 for
''' frequency, which IsVaildDeviceID, IsVaildRSSI and IsVaildFrequency then report as False. Parse
''' splits a combined EPC-plus-TID byte string, or its hex text, and can build a derived type
''' through reflection.
''' </summary>
<DebuggerNonUserCode(), DebuggerDisplay("EPC: {EPCHex}, TID: {TIDHex}")> _
Friend Class TagInfo

    Public ReadOnly DeviceID As Integer

    Public ReadOnly Index As Integer

    Public ReadOnly EPCs() As Byte
    Public ReadOnly TIDs() As Byte
    Public ReadOnly Antenna As Integer
    Public ReadOnly RSSI As Integer
    Public ReadOnly FrequencyKHz As Integer
    ''' <summary>
    ''' Set when Parse found bytes beyond the PC+EPC length and moved them into TIDs. XEPCHex reads
    ''' it to decide whether to append the TID.
    ''' </summary>
    Public ReadOnly IsXEPCWithTID As Boolean

    Public ReadOnly Data As TagData

    ''' <summary>
    ''' Free slot for the caller; nothing in this class reads it.
    ''' </summary>
    Public Tag As Object

#Region " FrequencyMHz "

    Public ReadOnly Property FrequencyMHz() As Double
        Get

            ' For example, 920250 kHz gives 920.25 MHz. Zero or negative values, such as the 0
            ' placed by the short constructors, come back unchanged.
            Dim dFrequencyMHz As Double = Me.FrequencyKHz

            If dFrequencyMHz > 0 Then

                dFrequencyMHz /= 1000.0
            End If

            Return dFrequencyMHz
        End Get
    End Property

#End Region

#Region " EPC "

    Public ReadOnly Property EPCHex() As String
        Get

            Dim szEPCHex As String = Nothing

            ' Going through EPCInfo rather than the field makes sure the decoder is built first. A
            ' Nothing EPC array yields Nothing here.
            If Me.EPCInfo IsNot Nothing Then

                szEPCHex = Me.m_oEPCInfo.QueryEPC
            End If

            Return szEPCHex
        End Get
    End Property

    Public ReadOnly Property XEPCHex() As String
        Get

            Dim szEPCHex As String = Nothing

            If Me.EPCInfo IsNot Nothing Then

                szEPCHex = Me.m_oEPCInfo.QueryEPC

                ' The TID hex is appended only when Parse split TID bytes off the input.
                If Me.IsXEPCWithTID Then

                    szEPCHex &= Me.TIDHex
                End If
            End If

            Return szEPCHex
        End Get
    End Property

    Private m_oEPCInfo As Gen2.EPCInfo

    Friend ReadOnly Property EPCInfo() As Gen2.EPCInfo
        Get

            ' Built once from EPCs and cached. It stays Nothing while EPCs is Nothing, so each
            ' access tries again.
            If Me.m_oEPCInfo Is Nothing AndAlso Me.EPCs IsNot Nothing Then

                Me.m_oEPCInfo = New Gen2.EPCInfo(Me.EPCs)
            End If

            Return Me.m_oEPCInfo
        End Get
    End Property

#End Region

#Region " TID "

    Public ReadOnly Property TIDHex() As String
        Get

            Dim strTIDHex As String = Nothing

            If Me.TIDs IsNot Nothing Then

                ' Uses uppercase hex pairs with no separator, so {0xE2,0x00} gives "E200".
                strTIDHex = BitConverter.ToString(Me.TIDs).Replace("-", "")
            End If

            Return strTIDHex
        End Get
    End Property

    Private m_oTIDInfo As Gen2.TIDInfo

    Friend ReadOnly Property TIDInfo() As Gen2.TIDInfo
        Get

            If Me.m_oTIDInfo Is Nothing AndAlso Me.TIDs IsNot Nothing Then

                Me.m_oTIDInfo = New Gen2.TIDInfo(Me.TIDs)
            End If

            Return Me.m_oTIDInfo
        End Get
    End Property

#End Region

#Region " IsVaild.. "

    Public ReadOnly Property IsVaildDeviceID() As Boolean
        Get

            Dim blnIsVaild As Boolean

            ' Valid only within the unsigned byte range 0 to 255, so the -1 set by the short
            ' constructors and by Parse fails.
            Select Case Me.DeviceID

                Case 0 To Byte.MaxValue

                    blnIsVaild = True
            End Select

            Return blnIsVaild
        End Get
    End Property

    Public ReadOnly Property IsVaildRSSI() As Boolean
        Get

            Dim blnIsVaild As Boolean

            ' Valid within the signed byte range -128 to 127. Integer.MinValue, used when no
            ' reading exists, fails.
            Select Case Me.RSSI

                Case SByte.MinValue To SByte.MaxValue

                    blnIsVaild = True
            End Select

            Return blnIsVaild
        End Get
    End Property

    Public ReadOnly Property IsVaildFrequency() As Boolean
        Get

            Return (Me.FrequencyKHz > 0)
        End Get
    End Property

    Public ReadOnly Property IsVaildAntenna() As Boolean
        Get

            Dim blnIsVaild As Boolean

            ' Valid only within 0 to 255, so the -1 passed by Parse fails.
            Select Case Me.Antenna

                Case 0 To Byte.MaxValue

                    blnIsVaild = True
            End Select

            Return blnIsVaild
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New( _
                ByVal iDeviceID As Integer, _
                ByVal iIndex As Integer, _
                ByVal iRSSI As Integer, _
                ByVal iFrequencyKHz As Integer, _
                ByVal bIsXEPCWithTID As Boolean, _
                ByVal bEPCs() As Byte, _
                ByVal bTIDs() As Byte, _
                ByVal oData As TagData, _
                ByVal iAntenna As Integer)

        Me.DeviceID = iDeviceID
        Me.Index = iIndex

        Me.RSSI = iRSSI
        Me.FrequencyKHz = iFrequencyKHz

        Me.EPCs = bEPCs
        Me.TIDs = bTIDs

        Me.Antenna = iAntenna
        Me.IsXEPCWithTID = bIsXEPCWithTID
        Me.Data = oData
    End Sub

    Public Sub New( _
                ByVal iDeviceID As Integer, _
                ByVal iIndex As Integer, _
                ByVal iRSSI As Integer, _
                ByVal iFrequencyKHz As Integer, _
                ByVal bIsXEPCWithTID As Boolean, _
                ByVal bEPCs() As Byte, _
                ByVal bTIDs() As Byte, _
                ByVal iAntenna As Integer)

        Me.New(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, Nothing, iAntenna)
    End Sub

    Public Sub New( _
                ByVal iDeviceID As Integer, _
                ByVal iIndex As Integer, _
                ByVal iRSSI As Integer, _
                ByVal iFrequencyKHz As Integer, _
                ByVal bEPCs() As Byte, _
                ByVal bTIDs() As Byte, _
                ByVal iAntenna As Integer)

        Me.New(iDeviceID, iIndex, iRSSI, iFrequencyKHz, False, bEPCs, bTIDs, Nothing, iAntenna)
    End Sub

    Public Sub New( _
                ByVal iIndex As Integer, _
                ByVal iRSSI As Integer, _
                ByVal iFrequencyKHz As Integer, _
                ByVal bEPCs() As Byte, _
                ByVal oData As TagData, _
                ByVal iAntenna As Integer)

        ' Constructors without a device ID use -1 and carry no TID bytes.
        Me.New(-1, iIndex, iRSSI, iFrequencyKHz, False, bEPCs, Nothing, oData, iAntenna)
    End Sub

    Public Sub New( _
                ByVal iIndex As Integer, _
                ByVal iRSSI As Integer, _
                ByVal iFrequencyKHz As Integer, _
                ByVal bEPCs() As Byte, _
                ByVal iAntenna As Integer)

        Me.New(-1, iIndex, iRSSI, iFrequencyKHz, False, bEPCs, Nothing, Nothing, iAntenna)
    End Sub

    Public Sub New( _
                ByVal iDeviceID As Integer, _
                ByVal bEPCs() As Byte, _
                ByVal bTIDs() As Byte, _
                ByVal oData As TagData, _
                ByVal iAntenna As Integer)

        ' Without a reading, the index is -1, RSSI is Integer.MinValue and the frequency is 0, so
        ' the matching validity checks fail.
        Me.New(iDeviceID, -1, Integer.MinValue, 0, False, bEPCs, bTIDs, oData, iAntenna)
    End Sub

    Public Sub New( _
                ByVal iDeviceID As Integer, _
                ByVal bEPCs() As Byte, _
                ByVal bTIDs() As Byte, _
                ByVal iAntenna As Integer)

        Me.New(iDeviceID, -1, Integer.MinValue, 0, False, bEPCs, bTIDs, Nothing, iAntenna)
    End Sub

#End Region

#Region " Parse(byte[], Type) "

    Public Shared Function Parse(ByVal bXEPCs() As Byte, ByVal oNewTagType As Type) As TagInfo

        Dim oReturn As TagInfo = Nothing

        Dim iXEPCLength As Integer

        If bXEPCs IsNot Nothing Then

            iXEPCLength = bXEPCs.Length
        End If

        Dim bIsXEPCWithTID As Boolean

        ' A Nothing input, a 1-byte input or any odd-length input skips this block and returns
        ' Nothing.
        If iXEPCLength >= 2 AndAlso (iXEPCLength And 1) = 0 Then

            ' The length comes from the first PC byte, and anything past it is treated as TID.
            ' With a 16-byte input and a length of 14, the last 2 bytes become TIDs.
            Dim iPCEPCLength As Integer = Gen2.GetPCEPCByteLength(bXEPCs(0))
            Dim bTIDs() As Byte = Nothing

            If iXEPCLength > iPCEPCLength Then

                Dim iTIDLength As Integer = iXEPCLength - iPCEPCLength

                bIsXEPCWithTID = True
                ReDim bTIDs(0 To iTIDLength - 1)
                Array.Copy(bXEPCs, iPCEPCLength, bTIDs, 0, iTIDLength)
                ' ReDim Preserve gives the local parameter a new, shorter array, so the caller's
                ' array keeps its TID tail.
                ReDim Preserve bXEPCs(0 To iPCEPCLength - 1)
            End If

            If oNewTagType IsNot Nothing Then

                Try

                    ' oNewTagType needs a public constructor taking these eight arguments in this
                    ' order. Any failure, including a result that is not a TagInfo, is caught and
                    ' falls back to a plain TagInfo.
                    oReturn = DirectCast(Activator.CreateInstance(oNewTagType, -1, -1, Integer.MinValue, 0, bIsXEPCWithTID, bXEPCs, bTIDs, -1), TagInfo)

                Catch ex As Exception

                    oReturn = Nothing
                End Try
            End If

            If oReturn Is Nothing Then

                oReturn = New TagInfo(-1, -1, Integer.MinValue, 0, bIsXEPCWithTID, bXEPCs, bTIDs, -1)
            End If
        End If

        Return oReturn
    End Function

    Public Shared Function Parse(ByVal bXEPCs() As Byte) As TagInfo

        Return TagInfo.Parse(bXEPCs, Nothing)
    End Function

#End Region

#Region " Parse(string, Type) "

    Public Shared Function Parse(ByVal szXEPC As String, ByVal oNewTagType As Type) As TagInfo

        ' Converts the hex text with modByte.HexToBytes, then follows the byte path with its
        ' length checks.
        Return TagInfo.Parse(modByte.HexToBytes(szXEPC), oNewTagType)
    End Function

    Public Shared Function Parse(ByVal szXEPC As String) As TagInfo

        Return TagInfo.Parse(modByte.HexToBytes(szXEPC), Nothing)
    End Function

#End Region

#Region " ToString() "

    Public Overrides Function ToString() As String

        Dim strText As String = Nothing

        ' Gives "EPC, TID" when both arrays exist, one of them alone otherwise, and the base type
        ' name when neither is set.
        If Me.EPCs IsNot Nothing Then

            strText = Me.EPCHex
        End If

        If Me.TIDs IsNot Nothing Then

            If strText IsNot Nothing Then

                strText &= ", "
            End If

            strText &= Me.TIDHex
        End If

        If strText Is Nothing Then

            strText = MyBase.ToString
        End If

        Return strText
    End Function

#End Region

End Class
