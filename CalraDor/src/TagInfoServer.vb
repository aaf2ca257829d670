' Decodes one tag report from a reader's byte buffer into its parts: reader address, RSSI,
' frequency, PC, optional XPC words, EPC, extra bytes, a typed data block and an antenna number.
' Parse reads a fixed 6-byte header and measures the PC+EPC content from the PC word. It then
' pulls out a trailing length-prefixed data block and an antenna byte, and hands the pieces to the
' full constructor. The constructor splits PC, XPC and EPC once more. Any exception while parsing
' yields Nothing rather than a partial object, and the hex properties render each array without
' separators.
Imports System.Text

<DebuggerDisplay("{ToString()}")> _
Friend Class TagInfoServer

#Region " *** Fields *** "

#Region " Response "

    Public ReadOnly Address As Integer
    Public ReadOnly RSSI As Integer
    Public ReadOnly FrequencyKHz As Integer

    Public ReadOnly PCBytes() As Byte
    Public ReadOnly XPCBytes() As Byte
    Public ReadOnly EPCBytes() As Byte
    Public ReadOnly TIDBytes() As Byte

    ''' <summary>
    ''' Forced to Empty whenever DataBytes is Nothing or zero length, whatever type was passed in.
    ''' </summary>
    Public ReadOnly DataType As DataTypeConstants
    Public ReadOnly DataBytes() As Byte

    Public ReadOnly Antenna As Integer

    ''' <summary>
    ''' Free slot for the caller; the constructor resets it to Nothing.
    ''' </summary>
    Public Tag As Object

#Region " DataType "

    ''' <summary>
    ''' Empty and Undefined are negative, so they cannot collide with bank numbers read from a
    ''' single byte.
    ''' </summary>
    Public Enum DataTypeConstants
        Empty = -2
        Undefined = -1
        Reserved = 0
        EPCBank = 1
        TIDBank = 2
        UserBank = 3
    End Enum

#End Region

#End Region

#End Region

#Region " Constructors "

#Region " New(iAddress, iRSSI, iFrequencyKHz, bPCAndEPCBytes, bTIDBytes, iDataType, bDataBytes, iAntenna) "

    Public Sub New(
            ByVal iAddress As Integer,
            ByVal iRSSI As Integer,
            ByVal iFrequencyKHz As Integer,
            ByVal bPCAndEPCBytes() As Byte,
            ByVal bTIDBytes() As Byte,
            ByVal iDataType As DataTypeConstants,
            ByVal bDataBytes() As Byte,
            ByVal iAntenna As Integer)

        Me.Address = iAddress
        Me.RSSI = iRSSI
        Me.FrequencyKHz = iFrequencyKHz

        '+ PC, EPC:
        Dim bPCBytes() As Byte = Nothing
        Dim bXPCBytes() As Byte = Nothing
        Dim bEPCBytes() As Byte = Nothing

        Dim iPCAndEPCLength As Integer

        If bPCAndEPCBytes IsNot Nothing Then

            iPCAndEPCLength = bPCAndEPCBytes.Length

            ' Only a non-empty, even-length array is split. Otherwise PC, XPC and EPC all stay
            ' Nothing.
            If (iPCAndEPCLength And 1) = 0 AndAlso
                    0 < iPCAndEPCLength Then

                Dim iOffset As Integer = 0

                If 2 <= iPCAndEPCLength Then

                    Dim iXPCLen As Integer = 0

                    ReDim bPCBytes(0 To 1)

                    Array.Copy(bPCAndEPCBytes, 0, bPCBytes, 0, 2)

                    ' Bit 1 of the first PC byte flags XPC words: one 2-byte word, plus a second
                    ' when bit 7 of the fourth byte is also set.
                    If (bPCBytes(0) And 2) <> 0 Then

                        iXPCLen += 2

                        If iPCAndEPCLength >= 4 AndAlso (bPCAndEPCBytes(3) And &H80) <> 0 Then iXPCLen += 2

                        ' If the array is too short for PC plus the flagged XPC, the PC is dropped
                        ' and the whole array, from offset 0, becomes the EPC.
                        If (iXPCLen + 2) <= iPCAndEPCLength Then

                            ReDim bXPCBytes(0 To iXPCLen - 1)

                            Array.Copy(bPCAndEPCBytes, 2, bXPCBytes, 0, iXPCLen)

                        Else

                            bPCBytes = Nothing
                        End If
                    End If

                    If bPCBytes IsNot Nothing Then

                        iOffset = 2 + iXPCLen
                    End If
                End If

                ' For example, 14 bytes with no XPC flag give a 2-byte PC and a 12-byte EPC.
                ' Exactly 2 bytes give a PC and no EPC.
                If iOffset < iPCAndEPCLength Then

                    Dim iEPCLen As Integer = iPCAndEPCLength - iOffset

                    ReDim bEPCBytes(0 To iEPCLen - 1)

                    Array.Copy(bPCAndEPCBytes, iOffset, bEPCBytes, 0, iEPCLen)
                End If
            End If
        End If

        Me.PCBytes = bPCBytes
        Me.XPCBytes = bXPCBytes
        Me.EPCBytes = bEPCBytes

        '+ TID:

        Me.TIDBytes = bTIDBytes


        '+ Data:
        If bDataBytes Is Nothing OrElse bDataBytes.Length = 0 Then

            iDataType = DataTypeConstants.Empty
        End If

        Me.DataType = iDataType
        Me.DataBytes = bDataBytes

        Me.Antenna = iAntenna
        Me.Tag = Nothing
    End Sub

#End Region

#Region " New() "

    Public Sub New()
        Me.New(-1, -1, -1, Nothing, Nothing, DataTypeConstants.Empty, Nothing, -1)
    End Sub

#End Region

#End Region

#Region " Common functions "

    Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer

        Dim iValue As Integer = bValue

        ' Reads the byte as two's complement, so 0xC5 (197) becomes -59.
        If iValue > &H7F Then iValue -= &H100

        Return iValue
    End Function

    Private Shared Function GetPCEPCByteLength(
                ByVal bPCHighByte As Byte) As Integer
        ' The top five bits of the PC's first byte give the EPC word count, doubled to bytes: 0x30
        ' holds 6 words, so 12 bytes.
        Return (bPCHighByte And &HF8) >> 3 << 1
    End Function

#End Region

#Region " -------------------------------------------------------------------------------- "
#Region " *** Properties *** "


#Region " IsEmpty "

    Public ReadOnly Property IsEmpty() As Boolean
        Get

            Dim bIsEmpty As Boolean = True

            ' XPCBytes is not checked, but the constructor only fills it when PCBytes is kept.
            If Me.PCBytes IsNot Nothing AndAlso _
                    Me.PCBytes.Length > 0 Then

                bIsEmpty = False

            ElseIf Me.EPCBytes IsNot Nothing AndAlso _
                    Me.EPCBytes.Length > 0 Then

                bIsEmpty = False

            ElseIf Me.TIDBytes IsNot Nothing AndAlso _
                    Me.TIDBytes.Length > 0 Then

                bIsEmpty = False

            ElseIf Me.DataBytes IsNot Nothing AndAlso _
                    Me.DataBytes.Length > 0 Then

                bIsEmpty = False
            End If

            Return bIsEmpty
        End Get
    End Property

#End Region

#Region " EPC, TID, Data (string, hex) "

    Private Shared Function ToHex(ByVal bDatas() As Byte) As String

        Dim szHex As String = Nothing

        If bDatas IsNot Nothing Then

            szHex = BitConverter.ToString(bDatas).Replace("-", "")
        End If

        Return szHex
    End Function

    Public ReadOnly Property PC() As String
        Get

            Return ToHex(Me.PCBytes)
        End Get
    End Property

    Public ReadOnly Property XPC() As String
        Get

            Return ToHex(Me.XPCBytes)
        End Get
    End Property

    Public ReadOnly Property EPC() As String
        Get

            Return ToHex(Me.EPCBytes)
        End Get
    End Property

    Public ReadOnly Property ID(
            ByVal szDelimiter As String) As String
        Get
            ' ToHex returns Nothing for a missing array, which & treats as an empty string, so a
            ' missing part leaves two delimiters side by side.
            Return ToHex(Me.PCBytes) & szDelimiter &
                    ToHex(Me.XPCBytes) & szDelimiter &
                    ToHex(Me.EPCBytes)
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return ToHex(Me.PCBytes) & ToHex(Me.XPCBytes) & ToHex(Me.EPCBytes)
        End Get
    End Property

    Public ReadOnly Property TID() As String
        Get

            Return ToHex(Me.TIDBytes)
        End Get
    End Property

    Public ReadOnly Property DataHex() As String
        Get

            Return ToHex(Me.DataBytes)
        End Get
    End Property

#End Region

#End Region
#End Region

#Region "-------------------------------------------------------------------------------"
#Region " *** Functions *** "

    Public Shared Function Parse(
            ByVal iAddress As Integer,
            ByVal bBuffer() As Byte,
            ByVal iOffset As Integer) As TagInfoServer

        Dim oTagInfoServer As TagInfoServer = Nothing

        Try

            ' Needs at least 7 bytes from iOffset: header, signed RSSI, three frequency bytes,
            ' content length and at least one content byte.
            If bBuffer IsNot Nothing AndAlso
                    bBuffer.Length - iOffset > 6 Then

                Dim iContentLen As Integer = bBuffer(iOffset + 5)

                If iContentLen > 0 Then

                    Dim iTagHeader As Integer = bBuffer(iOffset)
                    Dim iTagRSSI As Integer = SByteToInteger(bBuffer(iOffset + 1))
                    ' The frequency is big-endian across offsets 2 to 4, so bytes 0x0D 0x3E 0x28
                    ' give 867880 kHz.
                    Dim iTagFrequencyKHz As Integer = (CInt(bBuffer(iOffset + 4)) _
                                                Or CInt(bBuffer(iOffset + 3)) << 8 _
                                                Or CInt(bBuffer(iOffset + 2)) << 16)
                    Dim iTagPCAndEPCLen As Integer
                    Dim iTagXPCLen As Integer
                    Dim iTagDataLen As Integer
                    Dim bTagPCAndEPCBytes() As Byte = Nothing
                    Dim bTagXPCBytes() As Byte = Nothing
                    Dim iTagDataType As DataTypeConstants = DataTypeConstants.Empty
                    Dim bTagDataBytes() As Byte = Nothing
                    Dim bAntenna As Integer = -1

                    iOffset += 6

                    If iContentLen > 0 Then

                        iTagXPCLen = 0
                        iTagDataLen = 0

                        ' This is the expected PC+EPC size, the 2-byte PC, any XPC words it
                        ' flags, plus the EPC words declared in it.
                        iTagPCAndEPCLen = 2 + GetPCEPCByteLength(bBuffer(iOffset))
                        ' When the PC sets the XPC flag, adds 2 bytes for one XPC word, or 4 when
                        ' the content is long enough and bit 7 of its fourth byte is set. This
                        ' matches the constructor's split.
                        If (bBuffer(iOffset) And 2) <> 0 Then iTagPCAndEPCLen += If(iContentLen >= 4 AndAlso (bBuffer(iOffset + 3) And &H80) <> 0, 4, 2)

                        ' Counts the bytes left after the declared content. One byte or none means
                        ' there is no data block, and a single leftover byte is then read as the
                        ' antenna.
                        iTagDataLen = bBuffer.Length - (iOffset + iContentLen)
                        If iTagDataLen <= 1 Then

                            iTagDataLen = 0

                        Else

                            Dim iKnowDataLen As Integer = bBuffer(iOffset + iContentLen)

                            ' A declared data length shorter than what remains is accepted.
                            ' Otherwise the content is stretched to the end of the buffer and
                            ' trimmed to an even count, and all but its last 2 bytes are taken as
                            ' PC+EPC.
                            If iKnowDataLen < iTagDataLen Then

                                iTagDataLen = iKnowDataLen
                            Else

                                iContentLen = (bBuffer.Length - iOffset)

                                If (iContentLen And 1) <> 0 Then

                                    iContentLen -= 1
                                End If

                                iTagPCAndEPCLen = iContentLen - 2
                            End If
                        End If

                        ' Content longer than the expected PC+EPC leaves the surplus as extra
                        ' bytes, which go to the constructor in the TID slot. Shorter content cuts
                        ' the PC+EPC copy down to the declared size.
                        If iContentLen > iTagPCAndEPCLen Then

                            iTagXPCLen = iContentLen - iTagPCAndEPCLen
                        ElseIf iContentLen < iTagPCAndEPCLen Then

                            iTagPCAndEPCLen = iContentLen
                        End If

                        ReDim bTagPCAndEPCBytes(0 To iTagPCAndEPCLen - 1)
                        Array.Copy(bBuffer, iOffset, bTagPCAndEPCBytes, 0, iTagPCAndEPCLen)
                        iOffset += iTagPCAndEPCLen

                        If iTagXPCLen > 0 Then

                            ReDim bTagXPCBytes(0 To iTagXPCLen - 1)
                            Array.Copy(bBuffer, iOffset, bTagXPCBytes, 0, iTagXPCLen)
                            iOffset += iTagXPCLen
                        End If

                        ' The length byte also counts the type byte. For example, length 5 with 7
                        ' bytes remaining means the type byte, 4 data bytes, then the antenna
                        ' byte.
                        If iTagDataLen > 1 Then

                            iOffset += 1
                            iTagDataType = CType(bBuffer(iOffset), DataTypeConstants)
                            iOffset += 1
                            iTagDataLen -= 1

                            ReDim bTagDataBytes(0 To iTagDataLen - 1)
                            Array.Copy(bBuffer, iOffset, bTagDataBytes, 0, iTagDataLen)
                        ElseIf iTagDataLen > 0 Then

                            ' A declared length of 1 holds only the type byte, so adding 1 steps
                            ' over both the length byte and the type byte without storing data.
                            iTagDataLen += 1
                        End If

                        iOffset += iTagDataLen
                    End If

                    ' Any byte left after the data block is the antenna; with none left, Antenna
                    ' stays -1.
                    If iOffset < bBuffer.Length Then

                        bAntenna = bBuffer(iOffset)
                    End If

                    oTagInfoServer = New TagInfoServer(iAddress, iTagRSSI, iTagFrequencyKHz,
                                    bTagPCAndEPCBytes, bTagXPCBytes, iTagDataType, bTagDataBytes, bAntenna)
                End If
            End If

        Catch ex As Exception

            ' An out-of-range index from a malformed buffer lands here and gives Nothing.
            oTagInfoServer = Nothing
        End Try

        Return oTagInfoServer
    End Function

    Public Shared Function Parse(ByVal oGNetPlusEvent As GNetTCPClient.GNetPlusEventArgs) As TagInfoServer

        Dim oTagInfoServer As TagInfoServer = Nothing

        If oGNetPlusEvent IsNot Nothing Then

            With oGNetPlusEvent

                ' Event payloads are parsed from offset 0 using the event's address.
                oTagInfoServer = TagInfoServer.Parse(
                        .Address, .Datas, 0)
            End With
        End If

        Return oTagInfoServer
    End Function

    Public Overrides Function ToString() As String

        If Me.IsEmpty = False Then

            Dim sb As New StringBuilder
            sb.Append(Me.ID)

            If Me.TIDBytes IsNot Nothing Then

                sb.Append(":")
                sb.Append(Me.TID)
            ElseIf Me.DataBytes IsNot Nothing Then

                sb.Append(":")
            End If

            If Me.DataBytes IsNot Nothing Then

                sb.Append(":")
                sb.Append(Me.DataHex)
            End If

            sb = Nothing
        End If

        ' Returns ID, TID and data hex joined by colons, with blank fields for missing parts, so a
        ' report with no TID and no data ends in "::".
        Return Me.ID & ":" & Me.TID & ":" & Me.DataHex
    End Function


#End Region
#End Region

End Class
