' Wraps tag-level commands for the UM800L reader over the m_oGNetPlus link: lock, kill and
' untraceable commands, tag search and selection, active-mode control and reading the frequency
' table from EEPROM. Command methods build a byte payload, usually starting with the password/EPC
' header from MakePasswordWithEPCHeader, and send it through QueryWithReplyEPC. That call splits
' the reply into the tag EPC, stored in m_oCurrentTag, and the data after it, stored in
' m_oGNetPlusReplyWithoutEPC. Callers read those afterwards through CurrentTag, CurrentEPC and the
' GetReplyWithoutEPCValue overloads, so they reflect the most recent command that set them.
' Active-mode calls share guard flags that make a reentrant call return at once, and cache whether
' the reader reports a tag event type.
Imports CalraDor.Gen2
Imports CalraDor.UHFFrequency
Imports System.Threading
Imports System.Collections.Generic
Imports CalraDor.UHFFrequencyList
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region " -- Member Variables --- "

#End Region


#Region " -- G-Net Plus Functions Parser --- "

    ''' <summary>
    ''' Returns the value of the last G-Net Plus reply as a string, straight from m_oGNetPlus; the
    ''' Never browsable attribute hides it from IntelliSense but it stays callable.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

    ''' <summary>
    ''' Size of the last reply value as m_oGNetPlus reports it; it is not reduced by the EPC split
    ''' done in QueryExWithReplyEPC, for which GetReplyWithoutEPCValueSize exists.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValueSize() As Int32
        Return m_oGNetPlus.GetReplyValueSize()
    End Function

    ''' <summary>
    ''' Sends a command that can produce several replies within iMultiReplayTimeout and walks every
    ''' reply in order. A NAK ends the walk and fails the call. When the request asks for a new tag
    ''' rather than the previous EPC, the current tag is cleared and the call succeeds only if some
    ''' ACK carried an EPC; the first such ACK sets m_oCurrentTag and later ones are ignored.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Int32 = -1, Optional ByVal iOffset As Int32 = 0, Optional ByVal iMultiReplayTimeout As Int32 = 1000) As Boolean
        Dim bResult As Boolean
        Dim bReplyValue() As Byte
        Dim bReplyCode As Byte
        Dim i As Int32
        Dim bIsCheckTagEPC As Boolean

        ' Stays False for a Nothing Params, so commands without parameters never require an EPC in
        ' the reply.
        bIsCheckTagEPC = False
        If Params IsNot Nothing Then
            ' A non-Nothing Params must hold at least one byte: its first byte, masked with
            ' EPCLEN_LENGTH_MASK, decides whether the reader reuses the previous EPC or must
            ' report a fresh one.
            If (Params(0) And EPCLEN_LENGTH_MASK) <> EPCLEN_PREVIOUS_EPC Then
                m_oCurrentTag = Nothing
                bIsCheckTagEPC = True
            End If
        End If

        With m_oGNetPlus
            bResult = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, 0, Nothing, iMultiReplayTimeout)
            If bResult Then
                For i = 0 To .GetReplyValuesCount() - 1
                    bReplyValue = Nothing
                    ' Each reply yields its code and value separately; a reply that cannot be read
                    ' is skipped.
                    If .GetReplyValues(i, bReplyCode, bReplyValue, -1, 0) Then
                        Select Case bReplyCode
                            Case GNET_NAK
                                bResult = False
                                Exit For

                            Case GNET_ACK
                                If bIsCheckTagEPC Then
                                    Dim bNewTag() As Byte

                                    ' An EPC-bearing ACK is recognised by a leading &H81 and at
                                    ' least four bytes; the marker and the next two bytes are
                                    ' dropped, so for a 15-byte reply the EPC is the last 12
                                    ' bytes.
                                    If bReplyValue IsNot Nothing AndAlso bReplyValue.Length >= 4 _
                                    AndAlso bReplyValue(0) = &H81 Then
                                        Dim iEPCLen As Int32
                                        iEPCLen = bReplyValue.Length - 3
                                        ReDim bNewTag(iEPCLen - 1)
                                        'Skip RFU Flag
                                        Array.Copy(bReplyValue, 3, bNewTag, 0, iEPCLen)
                                        m_oCurrentTag = TagInfo.Parse(bNewTag, m_oNewTagType)
                                        bNewTag = Nothing
                                        ' Clearing the flag both marks the requirement as met and
                                        ' stops later ACKs from replacing the tag.
                                        bIsCheckTagEPC = False
                                    End If
                                End If


                            Case Else
                                'pass
                        End Select
                    End If
                Next
            End If
        End With

        ' A fresh EPC was required but no ACK supplied one, so the call fails even if the
        ' transport succeeded, and m_oCurrentTag stays Nothing.
        If bIsCheckTagEPC Then
            bResult = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Parameterless form: Params is Nothing, so no EPC is demanded from the replies.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Dim bParams() As Byte = Nothing
        Return QueryExMultiReply(bAddress, bFunction, bParams)
    End Function

    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParams(0) As Byte
        bParams(0) = Param
        Return QueryExMultiReply(bAddress, bFunction, bParams)
    End Function

    ''' <summary>
    ''' BitConverter lays the integer out in machine byte order, so on a little-endian host the low
    ''' byte comes first and is the one tested against EPCLEN_LENGTH_MASK.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int16) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int32) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    ''' <summary>
    ''' The string is encoded with Encoding.Default, so its bytes depend on the platform's default
    ''' encoding.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryExMultiReply(bAddress, bFunction, System.Text.Encoding.Default.GetBytes(Param))
    End Function

    ''' <summary>
    ''' The QueryMultiReply overloads behave like QueryExMultiReply but address whichever device
    ''' m_oGNetPlus currently targets.
    ''' </summary>
    Private Function QueryMultiReply(ByVal bFunction As Byte) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Int16) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Int32) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Int32 = -1, Optional ByVal iOffset As Int32 = 0, Optional ByVal iMultiReplayTimeout As Int32 = 1000) As Boolean
        Return QueryExMultiReply(m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iMultiReplayTimeout)
    End Function

    ''' <summary>
    ''' Sends one command and splits its reply into a tag EPC and the remaining payload.
    ''' m_oGNetPlusReplyWithoutEPC and m_oCurrentTag are reset first, so a failed or malformed reply
    ''' leaves them empty rather than holding the previous command's data. The Boolean result is
    ''' only the status from QueryEx; parsing problems never change it.
    ''' </summary>
    Public Function QueryExWithReplyEPC(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Int32 = -1, Optional ByVal iOffset As Int32 = 0, Optional ByVal iTimeout As Int32 = 0, Optional ByVal iReSendCmdTimeout As Int32 = 0) As Boolean
        Dim bResult As Boolean
        Dim bValue() As Byte, iTotalLen As Int32, iOrgOffset As Int32
        Dim iEPCLen As Int32, oTagInfo As TagInfo
        Dim iTagInfoLen As Int32

        m_oGNetPlusReplyWithoutEPC.Clear()
        m_oCurrentTag = Nothing

        With m_oGNetPlus
            bResult = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, -1)
            iOrgOffset = 0
            ' The first byte of a failed reply is skipped, so parsing of the EPC length starts one
            ' byte later.
            If Not bResult Then iOrgOffset = 1
            'Ex : ERR, BBH, 9999 = Timeout
            'Ex : ERR, LOBYTE, HIBYTE = Reply LOBYTE, HIBYTE
            'OK, GPI, TopPriority, EPC Length, EPC
            bValue = Nothing
            oTagInfo = Nothing
            ' At least one byte past the start offset, the EPC length byte, must exist before
            ' anything is parsed.
            If .GetReplyValueSize() > iOrgOffset Then
                If .GetReplyValue(bValue, -1, 0) Then

                    iEPCLen = bValue(iOrgOffset)
                    iOrgOffset += 1
                    If iEPCLen > 0 Then
                        Dim bNewTag() As Byte
                        ' An EPC length that runs past the reply leaves oTagInfo Nothing while the
                        ' offset still advances, which makes the remaining length negative, so
                        ' nothing below is stored.
                        If iOrgOffset + iEPCLen <= bValue.Length Then
                            ReDim bNewTag(iEPCLen - 1)
                            Array.Copy(bValue, iOrgOffset, bNewTag, 0, iEPCLen)
                            oTagInfo = TagInfo.Parse(bNewTag, m_oNewTagType)
                        End If
                        iOrgOffset += iEPCLen
                    End If

                    'EPC 2 Bytes Protocol-Control (i.e. PC) bits contain the embedded length of the EPC in 1-word units (i.e. 16-bit units)
                    iTagInfoLen = bValue.Length - iOrgOffset
                    If iTagInfoLen >= 2 Then
                        ' The next two bytes are read as a big-endian bit count, and the rest of
                        ' the reply must be exactly that many bits rounded up to whole bytes: for
                        ' &H00 &H10 (16 bits) exactly 2 bytes must follow. Any other count
                        ' discards both the data and the tag.
                        iEPCLen = (CInt(bValue(iOrgOffset)) << 8) Or bValue(iOrgOffset + 1)
                        iOrgOffset += 2
                        iTagInfoLen = bValue.Length - iOrgOffset
                        If iTagInfoLen <> (iEPCLen + 7) >> 3 Then
                            iTagInfoLen = -1
                        End If
                    End If

                    ' Zero or one byte after the EPC skips the bit-count check: a single byte is
                    ' stored as it is, and with none the tag is still kept.
                    If iTagInfoLen >= 0 Then
                        If iTagInfoLen > 0 Then
                            m_oGNetPlusReplyWithoutEPC.Append(bValue, iOrgOffset, iTagInfoLen)
                        End If
                        m_oCurrentTag = oTagInfo
                    End If

                End If
            End If
        End With

        Return bResult
    End Function

    Public Function QueryWithReplyEPC(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Int32 = -1, Optional ByVal iOffset As Int32 = 0, Optional ByVal iTimeout As Int32 = 0, Optional ByVal iReSendCmdTimeout As Int32 = 0) As Boolean
        Return QueryExWithReplyEPC(m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout)
    End Function

    ''' <summary>
    ''' Exposes m_oGNetPlusReplyWithoutEPC, the data that followed the EPC in the last
    ''' QueryExWithReplyEPC reply.
    ''' </summary>
    Friend Function GetReplyWithoutEPCValue() As ByteBuffer
        Return m_oGNetPlusReplyWithoutEPC
    End Function

    ''' <summary>
    ''' Each typed overload reports success when CopyTo copied a nonzero amount, so an empty buffer
    ''' gives False.
    ''' </summary>
    Public Function GetReplyWithoutEPCValue(ByRef Value As Byte) As Boolean
        Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value) <> 0
    End Function

    ''' <summary>
    ''' CopyTo takes the offset before the length, the reverse of this method's parameter order.
    ''' </summary>
    Public Function GetReplyWithoutEPCValue(ByRef Value() As Byte, Optional ByVal iLength As Int32 = -1, Optional ByVal iOffset As Int32 = 0) As Boolean
        Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value, iOffset, iLength) <> 0
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As Int16) As Boolean
        Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value) <> 0
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As Int32) As Boolean
        Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value) <> 0
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As String) As Boolean
        Return m_oGNetPlusReplyWithoutEPC.CopyTo(Value) <> 0
    End Function

    Public Function GetReplyWithoutEPCValueSize() As Int32
        Return m_oGNetPlusReplyWithoutEPC.GetSize()
    End Function

#End Region

#Region " -- UM800L Properties --- "

    ''' <summary>
    ''' Nothing until a command has stored a tag; it follows m_oCurrentTag, which both reply parsers
    ''' reset.
    ''' </summary>
    Public ReadOnly Property CurrentEPC() As Gen2.EPCInfo
        Get
            Dim EPC As Gen2.EPCInfo = Nothing
            If m_oCurrentTag IsNot Nothing Then
                EPC = m_oCurrentTag.EPCInfo
            End If
            Return EPC
        End Get
    End Property

    Public ReadOnly Property CurrentTag() As TagInfo
        Get
            Return m_oCurrentTag
        End Get
    End Property

#End Region

#Region " -- UM800L Functions --- "

    ''' <summary>
    ''' Builds a lock request: the password/EPC header, then one MemBank byte and one LockAction
    ''' byte per entry, sent as command 97. With a header of h bytes and two entries, the payload is
    ''' h + 4 bytes. It fails without sending anything when the list is empty, a value is not a
    ''' defined enum member, or the same memory bank appears twice.
    ''' </summary>
    Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal ParamArray LockInfos() As LockTagInfo) As Boolean
        Dim bResult As Boolean, bTemp() As Byte, iLen As Int32

        bTemp = Nothing
        iLen = 0
        ' bResult keeps its default of False when there are no entries, so the rest is skipped.
        If LockInfos IsNot Nothing AndAlso LockInfos.Length > 0 Then
            bResult = MakePasswordWithEPCHeader(bTemp, iLen, szAccessPassword, szEPC)
        End If

        If bResult Then
            Dim LockInfo As LockTagInfo, iIndex As Int32, LockBankMask As Int32 = 0, iBankBit As Int32

            ' Makes room for two bytes per entry after the header, which ends at iLen.
            ReDim Preserve bTemp(((LockInfos.Length << 1) + iLen) - 1)
            For iIndex = 0 To LockInfos.Length - 1
                LockInfo = LockInfos(iIndex)
                bResult = [Enum].IsDefined(GetType(LockMemBank), LockInfo.MemBank)
                If bResult Then
                    bResult = bResult And [Enum].IsDefined(GetType(LockAction), LockInfo.LockAction)
                End If
                If Not bResult Then Exit For
                ' One bit per bank in LockBankMask detects repeats: bank 1 listed twice gives
                ' iBankBit 2 both times, and the second pass finds the bit already set.
                iBankBit = 1 << LockInfo.MemBank
                If (LockBankMask And iBankBit) = 0 Then
                    bTemp(iLen) = LockInfo.MemBank
                    bTemp(iLen + 1) = LockInfo.LockAction
                    iLen += 2
                    LockBankMask = LockBankMask Or iBankBit
                Else    'Invalid Same Lock Memory Bank
                    bResult = False
                    Exit For
                End If
            Next

            If bResult Then
                ' Trims the buffer to the bytes actually written before sending.
                If bTemp.Length <> iLen Then
                    ReDim Preserve bTemp(iLen - 1)
                End If
                ' The EPC in the reply ends up in CurrentTag and any trailing data in the
                ' without-EPC buffer.
                bResult = QueryWithReplyEPC(97, bTemp, , , 0, 0)
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' TagInfo overloads pass the tag's EPC string obtained from GetTagXEPC.
    ''' </summary>
    Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray LockInfos() As LockTagInfo) As Boolean
        Return LockTag(szAccessPassword, GetTagXEPC(oTag), LockInfos)
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        Return LockTag(szAccessPassword, szEPC, LockInfoList.ToArray())
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        Return LockTag(szAccessPassword, GetTagXEPC(oTag), LockInfoList.ToArray())
    End Function

    ''' <summary>
    ''' A Nothing list skips the call and returns the default False.
    ''' </summary>
    Public Function LockTag(ByVal AccessPassword As String, ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        If LockInfoList IsNot Nothing Then
            Return LockTag(AccessPassword, CStr(Nothing), LockInfoList.ToArray())
        End If
    End Function

    ''' <summary>
    ''' Without a password or an EPC, both reach MakePasswordWithEPCHeader as Nothing, and it
    ''' decides how to fill the header.
    ''' </summary>
    Public Function LockTag(ParamArray LockInfos() As LockTagInfo) As Boolean
        Return LockTag(CStr(Nothing), CStr(Nothing), LockInfos)
    End Function

    Public Function LockTag(ByVal LockInfoList As List(Of LockTagInfo)) As Boolean
        If LockInfoList IsNot Nothing Then
            Return LockTag(CStr(Nothing), CStr(Nothing), LockInfoList.ToArray())
        End If
    End Function

    Public Function LockTag(ByVal AccessPassword As String, ByVal MemBank As LockMemBank, ByVal LockAction As LockAction) As Boolean
        Return LockTag(AccessPassword, CStr(Nothing), New LockTagInfo(MemBank, LockAction))
    End Function

    ''' <summary>
    ''' Passes a fixed access password string and no EPC.
    ''' </summary>
    Public Function KillTag(ByVal KillPassword As String) As Boolean
        Return KillTag("00000000", CStr(Nothing), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal KillPassword As String) As Boolean
        Return KillTag(AccessPassword, CStr(Nothing), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal KillPassword As String) As Boolean
        Return KillTag(AccessPassword, GetTagXEPC(oTag), KillPassword)
    End Function

    ''' <summary>
    ''' Sends command 99 with the password/EPC header, then the four kill-password bytes and one
    ''' more byte left at zero by ReDim, five bytes in all after the header. A KillPassword that is
    ''' Nothing or does not decode through HexToBytes to exactly four bytes fails before anything is
    ''' sent.
    ''' </summary>
    Public Function KillTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal KillPassword As String) As Boolean
        Dim bResult As Boolean, bTemp() As Byte, iLen As Int32
        Dim bKill() As Byte

        bTemp = Nothing
        iLen = 0

        bResult = False
        If KillPassword IsNot Nothing Then
            bKill = HexToBytes(KillPassword)
            If bKill IsNot Nothing AndAlso bKill.Length = 4 Then
                bResult = MakePasswordWithEPCHeader(bTemp, iLen, AccessPassword, EPC)
                If bResult Then
                    ' Size iLen + 5: four password bytes plus the trailing zero byte.
                    ReDim Preserve bTemp(iLen + 4 + 1 - 1)
                    Array.Copy(bKill, 0, bTemp, iLen, bKill.Length)
                    iLen += 5
                    bResult = QueryWithReplyEPC(99, bTemp, , , 0, 0)
                End If
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Appends nine bytes after the password/EPC header: two fixed leading bytes, then RFU, the
    ''' XPC-flag, the hide-EPC flag, the new EPC word length, HideTID, the hide-user-bank flag and
    ''' Range, with each Boolean sent as 1 or 0. The request is sent as command 105, written as 103
    ''' + 2.
    ''' </summary>
    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal oUntraceableInfo As UntraceableInfo) As Boolean
        Dim bResult As Boolean, bTemp() As Byte, iLen As Int32

        bTemp = Nothing
        ' iLen starts at its default of 0 and comes back as the header length, which the nine
        ' bytes are placed after.
        bResult = MakePasswordWithEPCHeader(bTemp, iLen, AccessPassword, EPC)


        If bResult Then
            ReDim Preserve bTemp(iLen + 9 - 1)
            bTemp(iLen + 0) = &HE2
            bTemp(iLen + 1) = 0

            ' oUntraceableInfo must not be Nothing, since its fields are read directly.
            With oUntraceableInfo
                bTemp(iLen + 2) = .RFU
                bTemp(iLen + 3) = IIf(.IsAssertXPCFlagU, 1, 0)
                bTemp(iLen + 4) = IIf(.IsHideEPC, 1, 0)
                bTemp(iLen + 5) = .NewEPCWordLength
                bTemp(iLen + 6) = .HideTID
                bTemp(iLen + 7) = IIf(.IsHideUserBank, 1, 0)
                bTemp(iLen + 8) = .Range
            End With

            bResult = QueryWithReplyEPC(103 + 2, bTemp, , , 0, 0)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Overloads without an EPC or password pass Nothing for them; those taking separate values
    ''' first build an UntraceableInfo, with or without an explicit RFU byte.
    ''' </summary>
    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal oUntraceableInfo As UntraceableInfo) As Boolean
        Return UntraceableTag(AccessPassword, Nothing, oUntraceableInfo)
    End Function

    Public Function UntraceableTag(ByVal oUntraceableInfo As UntraceableInfo) As Boolean
        Return UntraceableTag(Nothing, Nothing, oUntraceableInfo)
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, EPC, New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, Nothing, New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(Nothing, Nothing, New UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, EPC, New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(AccessPassword, Nothing, New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants) As Boolean
        Return UntraceableTag(Nothing, Nothing, New UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    ''' <summary>
    ''' Asks the reader for its search status with the SearchStatus command and casts the first
    ''' reply byte to SearchTagMode; iSearchTagMode is StopSearch whenever the call returns False.
    ''' </summary>
    Public Function GetSearchTagMode(ByRef iSearchTagMode As SearchTagMode) As Boolean
        Dim bResult As Boolean, bValue() As Byte

        bResult = False
        iSearchTagMode = UM800L.SearchTagMode.StopSearch

        If SearchTag(SearchTagCommand.SearchStatus, Nothing) Then
            bValue = Nothing
            If m_oGNetPlus.GetReplyValue(bValue, -1, 0) AndAlso bValue IsNot Nothing AndAlso bValue.Length > 0 Then
                iSearchTagMode = CType(bValue(0), SearchTagMode)
                bResult = True
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Stop, start and status send a one-byte request holding the command value, as command 61. New
    ''' and added searches pack each SelectMemBankInfo as seven bytes (action, bank, start bit as
    ''' four big-endian bytes, low byte of the bit length) followed by the mask bytes, so a 96-bit
    ''' mask adds 7 + 12 = 19 bytes. A Nothing selection or MemBanks, an empty MemBanks, or any
    ''' other command value returns False.
    ''' </summary>
    Protected Function SearchTag(ByVal bSearchTagCommand As SearchTagCommand, ByVal oSelectTagInfo As SelectTagInfo) As Boolean
        Dim bResult As Boolean

        bResult = False
        Select Case bSearchTagCommand
            Case SearchTagCommand.StopSearch, SearchTagCommand.StartSearch, SearchTagCommand.SearchStatus
                Dim bRequestMode() As Byte
                ReDim bRequestMode(0)
                bRequestMode(0) = bSearchTagCommand
                bResult = m_oGNetPlus.Query(61, bRequestMode, -1, 0, 0, 0, -1)

            Case SearchTagCommand.NewSearch, SearchTagCommand.AddSearch
                If oSelectTagInfo IsNot Nothing AndAlso oSelectTagInfo.MemBanks IsNot Nothing Then
                    Dim iInfoLen As Byte, iTotalDataLen As Byte, i As Int32, bData() As Byte
                    Dim bReqInfo() As Byte, iIndex As Int32, iBitLen As Int32, iByteLen As Int32, iStartBit As Int32

                    ReDim bReqInfo(255)
                    iIndex = 0
                    iInfoLen = 0
                    With oSelectTagInfo
                        For i = 0 To .MemBanks.Length - 1
                            iBitLen = .MemBanks(i).MaskBitLength
                            ' Mask bytes are the bit length rounded up: 1 to 8 bits give 1 byte, 9
                            ' give 2. A zero-length mask aborts with iIndex cleared so no final
                            ' packet is sent, though packets already flushed for earlier entries
                            ' stay sent.
                            iByteLen = (iBitLen + 7) >> 3
                            If iByteLen = 0 Then
                                iIndex = 0
                                bResult = False
                                Exit For
                            End If
                            'Max 2 Byte = 255
                            If iIndex + iByteLen + 7 >= 255 Then
                                ' When the next entry would bring the packet to 255 bytes or more,
                                ' the packet so far is sent and a new one is started; a failed
                                ' send ends the loop with False.
                                ReDim Preserve bReqInfo(iIndex - 1)
                                bResult = m_oGNetPlus.Query(61, bReqInfo, -1, 0, 0, 0, -1)
                                iIndex = 0
                                'Ask Fail Then End
                                If Not bResult Then Exit For
                                ReDim bReqInfo(255)
                            End If
                            ' Each packet starts with the command byte; a NewSearch packet also
                            ' carries Sesstion and Target, three bytes in all, and the command
                            ' then switches to AddSearch so later packets extend the selection
                            ' instead of restarting it.
                            If iIndex = 0 Then
                                bReqInfo(0) = bSearchTagCommand
                                iIndex = 1
                                If bSearchTagCommand = SearchTagCommand.NewSearch Then
                                    With oSelectTagInfo
                                        bReqInfo(1) = .Sesstion
                                        bReqInfo(2) = .Target
                                    End With
                                    iIndex = 3
                                    'First Search just use NewSearch
                                    bSearchTagCommand = SearchTagCommand.AddSearch
                                End If
                            End If
                            With .MemBanks(i)
                                bReqInfo(iIndex + 0) = .Action
                                bReqInfo(iIndex + 1) = .MemBank
                                iStartBit = .MaskStartBit
                                ' The start bit is sent big-endian, so 32 becomes 00 00 00 20, and
                                ' only the low byte of the bit length is sent.
                                bReqInfo(iIndex + 2) = (iStartBit >> 24) And &HFF
                                bReqInfo(iIndex + 3) = (iStartBit >> 16) And &HFF
                                bReqInfo(iIndex + 4) = (iStartBit >> 8) And &HFF
                                bReqInfo(iIndex + 5) = (iStartBit And &HFF)
                                bReqInfo(iIndex + 6) = (iBitLen And &HFF)
                                iIndex += 7
                                ' MaskDatas must hold at least iByteLen bytes, or Array.Copy
                                ' throws.
                                Array.Copy(.MaskDatas, 0, bReqInfo, iIndex, iByteLen)
                                iIndex += iByteLen
                            End With
                        Next i

                        ' Sends the last, partly filled packet; its result is what the method
                        ' returns.
                        If iIndex > 0 Then
                            ReDim Preserve bReqInfo(iIndex - 1)
                            bResult = m_oGNetPlus.Query(61, bReqInfo, -1, 0, 0, 0, -1)
                        End If

                    End With
                End If
        End Select

        Return bResult
    End Function

    ''' <summary>
    ''' Relies on SearchTagMode values matching the SearchTagCommand values they are cast to.
    ''' </summary>
    Public Function SearchTag(ByVal bNewMode As SearchTagMode) As Boolean
        Return SearchTag(CType(bNewMode, SearchTagCommand), Nothing)
    End Function

    ''' <summary>
    ''' Passing False adds the selection to the existing one through AddSearch instead of replacing
    ''' it.
    ''' </summary>
    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal oSelectTagInfo As SelectTagInfo) As Boolean
        Dim bSearchTagCommand As SearchTagCommand
        bSearchTagCommand = SearchTagCommand.NewSearch
        If Not bIsNewSearch Then
            bSearchTagCommand = SearchTagCommand.AddSearch
        End If
        Return SearchTag(bSearchTagCommand, oSelectTagInfo)
    End Function

    Public Function SearchTag(ByVal oSelectTagInfo As SelectTagInfo) As Boolean
        Return SearchTag(True, oSelectTagInfo)
    End Function

    ''' <summary>
    ''' Builds the selection from the tag through GetSelectTagInfo and always starts a new search.
    ''' </summary>
    Public Function SearchTag(ByVal oTagInfo As TagInfo) As Boolean
        Return SearchTag(True, GetSelectTagInfo(oTagInfo))
    End Function

    ''' <summary>
    ''' Wraps one mask in a SelectTagInfo with the Sel flag. A new search uses the match-to-A-else-B
    ''' action and an added mask uses the not-match action; iMaskStartBit is passed through
    ''' unchanged.
    ''' </summary>
    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Int32, ByVal bMaskDatas() As Byte) As Boolean
        Dim Action As SelectTagAction

        If bIsNewSearch Then
            Action = SelectTagAction.Match_To_SL_A_Else_To_NSL_B
        Else
            Action = SelectTagAction.Not_Match_To_NSL_B
        End If
        'Non multiple reply TagAction
        Return SearchTag(bIsNewSearch, New SelectTagInfo(QuerySelectFlag.Sel, New SelectMemBankInfo() {New SelectMemBankInfo(Action, bMemBank, iMaskStartBit, bMaskDatas)}))
    End Function

    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As MemBank, ByVal bMaskDatas() As Byte) As Boolean
        Return SearchTag(bIsNewSearch, bMemBank, -1, bMaskDatas)
    End Function

    Public Function SearchTag(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Int32, ByVal bMaskDatas() As Byte) As Boolean
        Return SearchTag(True, bMemBank, iMaskStartBit, bMaskDatas)
    End Function

    Public Function SearchTag(ByVal bMemBank As MemBank, ByVal bMaskDatas() As Byte) As Boolean
        Return SearchTag(True, bMemBank, -1, bMaskDatas)
    End Function

    ''' <summary>
    ''' Sends command 18 with the mode byte and succeeds only if the reply carries a value.
    ''' m_bIsWaitForActiveMode blocks a reentrant call, which returns False at once. The flag is
    ''' cleared after the Try, and because every exception is caught and logged, it is cleared on
    ''' failure too.
    ''' </summary>
    Public Function SetActiveMode(ByVal ActiveMode As ActiveMode) As Boolean
        Dim bResult As Boolean, bReplyValue() As Byte

        bResult = False
        If Not m_bIsWaitForActiveMode Then
            m_bIsWaitForActiveMode = True
            Try
                With m_oGNetPlus
                    bResult = .Query(18, CByte(ActiveMode))
                    If bResult Then
                        bResult = False
                        bReplyValue = Nothing
                        If .GetReplyValue(bReplyValue, -1, 0) AndAlso bReplyValue IsNot Nothing Then
                            bResult = True
                        End If
                    End If
                End With

            Catch ex As Exception
                DisplayException("UM800L.SetActiveMode - ", ex)
            End Try
            m_bIsWaitForActiveMode = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Writes the settings when they are given and otherwise only reads them, both with command 18.
    ''' It returns the settings the reader reports, or Nothing on failure or on a reentrant call.
    ''' The reply's first byte is the mode and an optional second byte the tag event type; without
    ''' that byte the type is Unsupported.
    ''' </summary>
    Public Function SetActiveMode(ByVal oSettings As ActiveModeSettings) As ActiveModeSettings
        Dim oResultSettings As ActiveModeSettings, oTagEventTypeConstants As TagEventTypeConstants
        Dim bReplyValue() As Byte, iRequestLen As Int32, bIsGetTagEventType As Boolean
        Dim bQueryResult As Boolean

        oResultSettings = Nothing
        If Not m_bIsSetActiveMode Then
            m_bIsSetActiveMode = True
            bIsGetTagEventType = False
            Try
                With m_oGNetPlus
                    iRequestLen = 0
                    If oSettings IsNot Nothing Then
                        Dim bRequest() As Byte
                        bRequest = oSettings.ToBytes()
                        iRequestLen = bRequest.Length
                        bQueryResult = .Query(18, bRequest, -1, 0, 0, 0, -1)
                    Else
                        bQueryResult = .Query(18)
                    End If

                    If bQueryResult Then
                        bReplyValue = Nothing
                        ' A one-byte request, mode only, does not count as probing tag event
                        ' support; a plain read or a request carrying the event type does, so
                        ' IsTagEventTypeSupported will not query again.
                        If iRequestLen <> 1 Then
                            m_bIsTagEventTypeChecked = True
                        End If
                        bQueryResult = .GetReplyValue(bReplyValue, -1, 0)
                        If bQueryResult Then
                            If bReplyValue IsNot Nothing AndAlso bReplyValue.Length > 0 Then
                                Dim oActiveMode As ActiveMode

                                oActiveMode = CType(bReplyValue(0), ActiveMode)
                                oTagEventTypeConstants = TagEventTypeConstants.Unsupported
                                If bReplyValue.Length >= 2 Then
                                    bIsGetTagEventType = True
                                    oTagEventTypeConstants = CType(bReplyValue(1), TagEventTypeConstants)
                                End If
                                oResultSettings = New ActiveModeSettings(oActiveMode, oTagEventTypeConstants)
                            Else
                                bQueryResult = False
                            End If
                        End If
                    End If
                End With

            Catch ex As Exception
                DisplayException("UM800L.SetActiveMode - ", ex)
            End Try
            ' Recorded after every attempt that passed the guard: True only if the reply had a
            ' second byte, so a failure or an exception sets it False.
            m_bIsTagEventTypeSupported = bIsGetTagEventType
            m_bIsSetActiveMode = False
        End If

        Return oResultSettings
    End Function


    Public Function SetActiveMode(ByVal iActiveMode As ActiveMode, ByVal iTagEventType As TagEventTypeConstants) As ActiveModeSettings
        Dim oActiveModeSettings As New ActiveModeSettings(iActiveMode, iTagEventType)
        Return SetActiveMode(oActiveModeSettings)
    End Function

    ''' <summary>
    ''' The typed Nothing variable selects the ActiveModeSettings overload, which then sends a read
    ''' with no parameters.
    ''' </summary>
    Public Function GetActiveMode() As ActiveModeSettings
        Dim oSettings As ActiveModeSettings = Nothing
        Return SetActiveMode(oSettings)
    End Function

    ''' <summary>
    ''' Queries the reader on first use, and again on each later read until a query gets through and
    ''' sets m_bIsTagEventTypeChecked.
    ''' </summary>
    Public ReadOnly Property IsTagEventTypeSupported() As Boolean
        Get
            If Not m_bIsTagEventTypeChecked Then
                GetActiveMode()
            End If
            Return m_bIsTagEventTypeSupported
        End Get
    End Property

#End Region

#Region " Member Variables "

#End Region

#Region " Properties "

    Public Property IsNewSetFrequencySupported() As Boolean
        Get
            Return m_bIsNewSetFrequencySupported
        End Get
        Set(ByVal Value As Boolean)
            m_bIsNewSetFrequencySupported = Value
        End Set
    End Property

#End Region

#Region " Functions "

    ''' <summary>
    ''' Reads the table in the layout without a shared RSSI threshold byte.
    ''' </summary>
    Public Function GetFrequency() As UHFFrequencyList
        Return GetFrequency( _
            False _
        )
    End Function

    ''' <summary>
    ''' Reads an eight-byte header from EEPROM address 30: a profile byte, the entry count, then
    ''' minimum, maximum and fixed frequency as big-endian 16-bit values. Entries follow at four
    ''' bytes each or, when bIsRSSIThreshHoldOnHead is set, as one shared threshold byte and then
    ''' three bytes per entry. It returns Nothing if the header read fails, and a list with no
    ''' entries if the entry read fails.
    ''' </summary>
    Public Function GetFrequency(ByVal bIsRSSIThreshHoldOnHead As Boolean) As UHFFrequencyList
        Dim bResult As Boolean, oFrequencyList As UHFFrequencyList, bData() As Byte, iIndex As Int32, iLength As Int32
        Dim oProfileConst As UHFFrequencyList.FrequencyProfileIDConstants, iFrequencys As Byte
        Dim iMinFrequency As Int32, iMaxFrequency As Int32, iFixFrequency As Int32

        oFrequencyList = Nothing

        ReDim bData(7)
        bResult = GetEEPROM(30, bData.Length, bData, 0)
        If bResult Then
            ' A profile byte of &HFF falls back to Europe; any other value is cast without a range
            ' check.
            If bData(0) = &HFF Then
                oProfileConst = UHFFrequencyList.FrequencyProfileIDConstants.Europe
            Else
                oProfileConst = CType(bData(0), UHFFrequencyList.FrequencyProfileIDConstants)
            End If
            iFrequencys = bData(1)
            iMinFrequency = (CInt(bData(2)) << 8) Or bData(3)
            iMaxFrequency = (CInt(bData(4)) << 8) Or bData(5)
            iFixFrequency = (CInt(bData(6)) << 8) Or bData(7)

            bData = Nothing

            ' A field of &HFFFF takes a default: minimum 1, maximum 10000, fixed 0.
            If iMinFrequency = &HFFFF Then
                iMinFrequency = 1
            End If

            If iMaxFrequency = &HFFFF Then
                iMaxFrequency = 10000
            End If

            If iFixFrequency = &HFFFF Then
                iFixFrequency = 0
            End If

            ' The list is built from the header values after unset values take their defaults.
            oFrequencyList = New UHFFrequencyList(oProfileConst, iMinFrequency, iMaxFrequency, iFixFrequency)

            Dim iFrequencySize As Int32
            If bIsRSSIThreshHoldOnHead Then
                iFrequencySize = 3
            Else
                iFrequencySize = 4
            End If
            ' Example: 5 entries give 20 bytes read from address 38, or 5 * 3 + 1 = 16 bytes from
            ' address 39 with the threshold byte first.
            iLength = iFrequencys * iFrequencySize

            If bIsRSSIThreshHoldOnHead Then
                iLength += 1
            End If
            ' An entry count of 0 without the threshold skips the second read and leaves the list
            ' empty.
            If iLength > 0 Then
                ReDim bData(iLength - 1)
                If bIsRSSIThreshHoldOnHead Then
                    bResult = GetEEPROM(30 + 9, bData.Length, bData, 0)
                Else
                    bResult = GetEEPROM(30 + 8, bData.Length, bData, 0)
                End If

                If bResult Then
                    Dim bFrequency As UHFFrequency, iRSSIThreshHold As Int32?

                    iIndex = 0
                    iRSSIThreshHold = Nothing
                    If bIsRSSIThreshHoldOnHead Then
                        iRSSIThreshHold = bData(0)
                        iIndex = 1
                    End If

                    ' Steps through entries from index 0, or from 1 past the threshold byte,
                    ' giving 1, 4, 7, 10 and 13 in the 16-byte example.
                    For iIndex = iIndex To iLength - 1 Step iFrequencySize
                        If iRSSIThreshHold.HasValue Then
                            bFrequency = UHFFrequency.CreateFromBytes(False, iRSSIThreshHold.Value, bData, iIndex)
                        Else
                            bFrequency = UHFFrequency.CreateFromBytes(False, bData, iIndex)
                        End If
                        ' Stops at the first entry CreateFromBytes rejects and keeps the entries
                        ' already added.
                        If bFrequency Is Nothing Then
                            Exit For
                        Else
                            oFrequencyList.Add(bFrequency)
                        End If
                    Next iIndex
                End If
            End If
        End If

        Return oFrequencyList

    End Function

#End Region

End Class
