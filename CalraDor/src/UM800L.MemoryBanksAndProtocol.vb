Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography
Imports System.ComponentModel

Partial Friend Class UM800L
    Inherits Component

    ' Multiple Tags Read - Reply timeout for 1 loop (ms)
    ' Multiple Tags Write - Reply timeout for 1 loop (ms)

#Region "0.4 READ TAG MEMORY BANK"

    ''' <summary>
    ''' Builds one request that reads several memory-bank ranges of the tag selected by
    ''' AccessPassword and EPC, then turns every reply into MultiResultItem entries. Data chunks
    ''' that continue the same bank and address are joined into one item. Per-range errors and
    ''' overall errors become separate items. Items are added in the order the replies arrive, and
    ''' every item belongs to the list that is returned.
    ''' </summary>
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Dim bIsSuccess As Boolean = False
        Dim oResult As UM800L.MultiResultList = Nothing

        Dim bReplyCode As Byte
        Dim bIndex As Integer

        Dim oGNetPlus As GNetPlus = m_oGNetPlus

        ' Init values
        bIndex = 0
        ' MakePasswordWithEPCHeader allocates bParams, writes the password and EPC header into it,
        ' and leaves bIndex at the first free byte. Each range descriptor is appended after that
        ' point.
        Dim bParams() As Byte = Nothing

        bIsSuccess = MakePasswordWithEPCHeader(bParams, bIndex, AccessPassword, EPC)
        If bIsSuccess = True AndAlso TagMemBankList IsNot Nothing Then
            Dim iCount As Integer = TagMemBankList.Length
            If iCount > 0 Then
                ' Sizes the buffer for the header plus 5 bytes per range. For example, a 10-byte
                ' header with 2 ranges gives an array of 10 + 2*5 = 20 bytes, indexes 0..19.
                ReDim Preserve bParams(bIndex + iCount * 5 - 1) ' Bank, SaH, SaL, LnH, LnL = 5 bytes / Tag

                For Each TagBank As Gen2.MemBankData In TagMemBankList
                    ' One bad range (a bank outside 0..3, or a negative address or length) fails
                    ' the whole call. No request is sent, and the result then holds a single item
                    ' built from LastErrorCode.
                    If CInt(TagBank.MemBank) < 0 OrElse CInt(TagBank.MemBank) > 3 Then
                        bIsSuccess = False
                        Exit For
                    End If
                    If TagBank.StartWordAddress < 0 OrElse TagBank.WordLength < 0 Then
                        bIsSuccess = False
                        Exit For
                    End If
                    bParams(bIndex) = CByte(TagBank.MemBank)
                    ' Only the low 16 bits of the address and length go out, high byte first. A
                    ' StartWordAddress of &H0102 becomes the bytes 1 and 2, and anything above
                    ' &HFFFF is cut down to its low 16 bits.
                    bParams(bIndex + 1) = CByte((TagBank.StartWordAddress >> 8) And &HFF)
                    bParams(bIndex + 2) = CByte((TagBank.StartWordAddress) And &HFF)
                    bParams(bIndex + 3) = CByte((TagBank.WordLength >> 8) And &HFF)
                    bParams(bIndex + 4) = CByte((TagBank.WordLength) And &HFF)
                    bIndex += 5
                    TagBank = Nothing
                Next
            End If
        End If

        If bIsSuccess = True Then
            ' Shrinks the buffer to the bytes actually written, so no zero padding is sent after
            ' the last descriptor.
            If bIndex <> bParams.Length Then
                ReDim Preserve bParams(bIndex - 1)
            End If
            ' Sends function 59 and collects several replies within MULTI_READ_TAG_REPLY_TIMEOUT.
            ' The replies stay in m_oGNetPlus and are read back by index in the loop below.
            bIsSuccess = QueryMultiReply(59, bParams, -1, 0, MULTI_READ_TAG_REPLY_TIMEOUT)
        End If

        ' The list is created before the outcome is known, so a failed call still returns a list
        ' tied to m_oCurrentTag, holding one error item.
        oResult = New UM800L.MultiResultList(m_oCurrentTag)

        If bIsSuccess = False Then
            oResult.Add(New UM800L.MultiResultItem(LastErrorCode))
        Else

            Dim rBank As Integer
            Dim rSaH As Integer

            ' rCurBank = -1 means no data run is open. Its low 5 bits (31) differ from banks 0..3,
            ' so the first data chunk always opens a new run.
            Dim rCurBank As Integer = -1
            Dim rCurSaH As Integer = 0
            Dim iCurDataLen As Integer = 0

            Dim rCurData() As Byte = Nothing

            ' Replies are walked in arrival order. The join logic depends on that order, because a
            ' chunk is merged only into the run that directly precedes it.
            For i As Integer = 0 To oGNetPlus.GetReplyValuesCount() - 1
                bParams = Nothing

                bReplyCode = 21
                ' bReplyCode is passed ByRef and read after the call to pick a branch. Replies
                ' that cannot be read, or that carry no bytes, are skipped.
                If oGNetPlus.GetReplyValues(i, bReplyCode, bParams, -1, 0) = False OrElse bParams Is Nothing Then
                    Continue For
                End If

                If bReplyCode = 6 Then
                    If bParams.Length >= 5 Then
                        ' Layout of reply code 6: byte 0 is the bank, bytes 1-2 are the start word
                        ' address (high byte first), and from byte 3 on come either two length
                        ' bytes or the data itself.
                        rSaH = (CInt(bParams(1)) << 8) Or bParams(2)
                        rBank = CInt(bParams(0))

                        ' When bit &H20 is set in the bank byte, bytes 3-4 hold a word length
                        ' instead of data. The entry becomes its own item with that length, not
                        ' part of any run.
                        If (rBank And &H20) <> 0 Then
                            ' Error
                            Dim rLn As Integer = (CInt(bParams(3)) << 8) Or bParams(4)

                            ' Any open data run is written out first, so items keep the same order
                            ' as the replies.
                            If rCurBank <> -1 AndAlso rCurData IsNot Nothing Then
                                oResult.Add(New UM800L.MultiResultItem(CType(rCurBank, Byte), rCurSaH, rCurData))
                                rCurBank = -1
                                rCurSaH = 0
                                iCurDataLen = 0
                                rCurData = Nothing
                            End If

                            oResult.Add(New UM800L.MultiResultItem(CType(rBank, Byte), rSaH, rLn))

                        ElseIf bParams(0) <> &H81 Then
                            ' Everything after the 3 header bytes is data. A reply with bank byte
                            ' &H81 is ignored here.
                            Dim rLn As Integer = bParams.Length - 3
                            ' A chunk joins the open run only if its bank matches in the low 5
                            ' bits and its start is the next word after the run. For example, a
                            ' run of bank 3 from word 0 holding 8 bytes ends at word 0 + (8 >> 1)
                            ' = 4, so a chunk of bank 3 starting at word 4 is appended, while one
                            ' starting at word 5 opens a new item.
                            If (rCurBank And &H1F) <> (rBank And &H1F) OrElse rSaH <> rCurSaH + (iCurDataLen >> 1) Then
                                If rCurBank <> -1 AndAlso rCurData IsNot Nothing Then
                                    oResult.Add(New UM800L.MultiResultItem(CType(rCurBank, Byte), rCurSaH, rCurData))
                                End If
                                rCurData = Nothing
                                rCurBank = rBank
                                rCurSaH = rSaH
                                iCurDataLen = 0
                            End If

                            ' Grows the run buffer by the chunk length, keeping the bytes already
                            ' collected, and then copies the chunk to its end.
                            ReDim Preserve rCurData(iCurDataLen + rLn - 1)
                            Array.Copy(bParams, 3, rCurData, iCurDataLen, rLn)
                            iCurDataLen += rLn
                        End If
                    End If
                ElseIf bReplyCode = 21 Then
                    ' RESPONSE
                    If iCurDataLen > 0 Then
                        ' A reply with code 21 closes any open run before its status is handled,
                        ' so data never merges across it.
                        oResult.Add(New UM800L.MultiResultItem(CType(rCurBank, Byte), rCurSaH, rCurData))
                        rCurData = Nothing
                        iCurDataLen = 0
                        rCurBank = -1
                    End If

                    ' A reply of 6 or more bytes gives bank, address, length and a status in byte
                    ' 5. Only statuses other than SUCCESS become items, so successful ranges show
                    ' up only through their data items.
                    If bParams.Length >= 6 Then
                        rBank = CInt(bParams(0))
                        rSaH = (CInt(bParams(1)) << 8) Or bParams(2)
                        Dim rLn As Integer = (CInt(bParams(3)) << 8) Or bParams(4)
                        Dim eErrorCode As UM800L.UM800LErrorCode = ToUM800LErrorCode(bParams(5))
                        If eErrorCode <> UM800L.UM800LErrorCode.SUCCESS Then
                            oResult.Add(New UM800L.MultiResultItem(CType(rBank, Byte), rSaH, rLn, eErrorCode))
                        End If
                    ElseIf bParams.Length = 1 Then
                        ' A one-byte reply carries a single overall status, not tied to any range.
                        oResult.Add(New UM800L.MultiResultItem(ToUM800LErrorCode(bParams(0))))
                    End If
                End If
            Next

            ' Writes out the last open run, which no later reply closed.
            If rCurData IsNot Nothing Then
                oResult.Add(New UM800L.MultiResultItem(CType(rCurBank, Byte), rCurSaH, rCurData))
            End If
        End If

        oGNetPlus = Nothing

        Return oResult
    End Function

    ''' <summary>
    ''' Each shorter overload wraps its arguments into a Gen2.MemBankData array and forwards to the
    ''' full overload with IsWriteCheckMode False. A missing password or EPC is passed on as
    ''' Nothing.
    ''' </summary>
    Public Function MultiWriteTag(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return (MultiWriteTag(False, Nothing, CStr(Nothing), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)}))
    End Function
    Public Function MultiWriteTag(ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(False, Nothing, CStr(Nothing), TagMemBankList))
    End Function
    Public Function MultiWriteTag(ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return (MultiWriteTag(False, Nothing, CStr(Nothing), TagMemBankList.ToArray))
    End Function


    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return (MultiWriteTag(False, AccessPassword, CStr(Nothing), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)}))
    End Function
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(False, AccessPassword, CStr(Nothing), TagMemBankList))
    End Function
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return (MultiWriteTag(False, AccessPassword, CStr(Nothing), TagMemBankList.ToArray))
    End Function

    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return MultiWriteTag(False, AccessPassword, EPC, New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)})
    End Function
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiWriteTag(False, AccessPassword, EPC, TagMemBankList.ToArray)
    End Function
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(False, AccessPassword, EPC, TagMemBankList))
    End Function

    ''' <summary>
    ''' These overloads take the EPC from a TagInfo through GetTagXEPC and otherwise forward like
    ''' the EPC-string forms.
    ''' </summary>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)})
    End Function
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), TagMemBankList))
    End Function

    ' Write Check Mode
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        ' Same forwarding as the overloads above, but IsWriteCheckMode is passed through, so it
        ' ends up in the bank byte of every chunk.
        Return (MultiWriteTag(IsWriteCheckMode, Nothing, CStr(Nothing), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)}))
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(IsWriteCheckMode, Nothing, CStr(Nothing), TagMemBankList))
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return (MultiWriteTag(IsWriteCheckMode, Nothing, CStr(Nothing), TagMemBankList.ToArray))
    End Function


    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return (MultiWriteTag(IsWriteCheckMode, AccessPassword, CStr(Nothing), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)}))
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(IsWriteCheckMode, AccessPassword, CStr(Nothing), TagMemBankList))
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return (MultiWriteTag(IsWriteCheckMode, AccessPassword, CStr(Nothing), TagMemBankList.ToArray))
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, EPC, New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)})
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, EPC, TagMemBankList.ToArray)
    End Function

    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas As Byte()) As UM800L.MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData() {New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas)})
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Return (MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList))
    End Function

    ''' <summary>
    ''' Splits the write data of every range into chunks, then fills one or more packets so that
    ''' none grows past m_oGNetPlus.MaxPackageDataSize. Only the first packet carries the password
    ''' and EPC header. Each packet is sent with function 57, and its replies are decoded into
    ''' items. Successful items that follow one another in the same bank are then joined.
    ''' </summary>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList As Gen2.MemBankData()) As UM800L.MultiResultList
        Dim lsTagMemBankList As New List(Of Byte())
        Dim bIsSuccess As Boolean = False

        Dim bIndex As Integer
        Dim bParams() As Byte
        Dim bReplyCode As Byte
        Dim iReplyValuesCount As Integer
        Dim iLoop As Integer

        Dim oGNetPlus As GNetPlus = m_oGNetPlus

        ' Init values
        bIndex = 0
        bParams = Nothing

        bIsSuccess = MakePasswordWithEPCHeader(bParams, bIndex, AccessPassword, EPC)
        If bIsSuccess = True Then
            If TagMemBankList IsNot Nothing Then
                ' Read once, it sets the limit that every packet in the list is split against.
                Dim iMaxPackageDataSize As Integer = oGNetPlus.MaxPackageDataSize
                For iTypeBank As Integer = 0 To TagMemBankList.Length - 1
                    Dim nextTagBank As Gen2.MemBankData = TagMemBankList(iTypeBank)
                    ' A range is skipped without any error when its start is negative, its
                    ' WordLength is not positive, or it has no data. Beyond that check WordLength
                    ' is not used: the number of words written comes from BankDatas.Length.
                    If nextTagBank.StartWordAddress >= 0 AndAlso nextTagBank.WordLength > 0 AndAlso nextTagBank.BankDatas IsNot Nothing Then
                        Dim iBankDatasOffset As Integer
                        Dim iBankDatasOffsetAbs As Integer

                        iBankDatasOffset = 0
                        iBankDatasOffsetAbs = nextTagBank.StartWordAddress
                        ' The loop runs while at least two data bytes are left. Data is written in
                        ' whole 2-byte words, so a final odd byte is not sent.
                        While iBankDatasOffset + 1 < nextTagBank.BankDatas.Length
                            Dim iCurrentLength As Integer

                            ' The chunk size is the 5 header bytes plus all remaining data, cut to
                            ' the room left in the packet. For example, with bIndex 10, a limit of
                            ' 64 and 100 data bytes: 105 is cut to 54 and then made odd as 53,
                            ' giving 48 data bytes (24 words). On the next pass bIndex is 63, so
                            ' only 1 byte is free and a new packet begins.
                            iCurrentLength = 5 + (nextTagBank.BankDatas.Length - iBankDatasOffset)
                            If bIndex + iCurrentLength >= iMaxPackageDataSize Then
                                iCurrentLength = iMaxPackageDataSize - bIndex
                            End If
                            ' An odd total leaves an even data part once the 5 header bytes are
                            ' taken off, so every chunk holds whole words.
                            If (iCurrentLength And 1) = 0 Then
                                iCurrentLength -= 1
                            End If
                            ' Big enought
                            If iCurrentLength < 7 Then
                                ' With fewer than 7 bytes free (header plus one word), the current
                                ' packet is closed. A new one starts with the single byte
                                ' EPCLEN_PREVIOUS_EPC instead of a header, and the same data
                                ' offset is tried again in it.
                                lsTagMemBankList.Add(bParams)
                                ReDim bParams(0)
                                bIndex = 1
                                bParams(0) = EPCLEN_PREVIOUS_EPC
                            Else
                                ' Grows the packet to take this chunk's header and data, keeping
                                ' the bytes already written.
                                ReDim Preserve bParams(bIndex + iCurrentLength - 1)

                                iCurrentLength -= 5
                                Dim iWordLength As Integer = iCurrentLength >> 1

                                If IsWriteCheckMode = True Then
                                    ' In write-check mode the flag is ORed into the bank byte of
                                    ' this chunk.
                                    bParams(bIndex) = CByte(MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG Or CByte(nextTagBank.MemBank))
                                Else
                                    bParams(bIndex) = CByte(nextTagBank.MemBank)
                                End If

                                ' The address sent is the range start plus the words already
                                ' written. A range split into 24 and 26 words starting at word 2
                                ' therefore sends starts 2 and 26.
                                bParams(bIndex + 1) = CByte((iBankDatasOffsetAbs >> 8) And &HFF)
                                bParams(bIndex + 2) = CByte((iBankDatasOffsetAbs) And &HFF)
                                bParams(bIndex + 3) = CByte((iWordLength >> 8) And &HFF)
                                bParams(bIndex + 4) = CByte((iWordLength) And &HFF)
                                bIndex += 5

                                System.Array.Copy(nextTagBank.BankDatas, iBankDatasOffset, bParams, bIndex, iCurrentLength)
                                bIndex += iCurrentLength

                                ' Moves both the byte offset in BankDatas and the absolute word
                                ' address past the chunk just written.
                                iBankDatasOffset += iCurrentLength
                                iBankDatasOffsetAbs += iWordLength
                            End If
                        End While
                    End If
                    nextTagBank = Nothing
                Next

                ' Adds the last packet, which was never closed by a full buffer.
                If bIndex > 0 Then
                    lsTagMemBankList.Add(bParams)
                End If
            End If
            bReplyCode = CByte(lsTagMemBankList.Count > 0)
        End If

        If bIsSuccess = True Then
            Dim oResult As New UM800L.MultiResultList

            ' Each packet is a separate request. Its replies are read right after it is sent and
            ' before the next packet goes out.
            For Each nextBank As Byte() In lsTagMemBankList
                bParams = nextBank

                bIsSuccess = QueryMultiReply(57, bParams, -1, 0, MULTI_WRITE_TAG_REPLY_TIMEOUT)

                iReplyValuesCount = oGNetPlus.GetReplyValuesCount()
                ' If a packet gets no reply and the query failed, one UNKNOWN item is added and
                ' the remaining packets are not sent. A query that succeeds with no replies adds
                ' nothing.
                If iReplyValuesCount = 0 Then
                    If bIsSuccess = False Then
                        oResult.Add(New UM800L.MultiResultItem(UM800L.UM800LErrorCode.UNKNOWN))
                        Exit For
                    End If
                Else
                    bReplyCode = 21
                    For iLoop = 0 To iReplyValuesCount - 1
                        bParams = Nothing
                        If oGNetPlus.GetReplyValues(iLoop, bReplyCode, bParams, -1, 0) = True AndAlso bParams IsNot Nothing Then
                            Try
                                ' A one-byte reply with code 21 is an overall status. Any other
                                ' reply is read as bank, start, a 16-bit value and, for codes
                                ' other than 6, a status byte.
                                If bParams.Length = 1 AndAlso bReplyCode = 21 Then
                                    oResult.Add(New UM800L.MultiResultItem(ToUM800LErrorCode(bParams(0))))
                                Else
                                    ' A reply shorter than the bytes read here throws an index
                                    ' exception. The Catch turns that into an UNKNOWN item, and
                                    ' the loop goes on with the next reply.
                                    Dim eLockMemBank As Gen2.LockMemBank = CType(bParams(0), Gen2.LockMemBank)
                                    Dim iStartAddress As Integer = (CInt(bParams(1)) << 8) Or bParams(2)
                                    Dim iLockCode As Integer = (CInt(bParams(3)) << 8) Or bParams(4)

                                    If bReplyCode = 6 Then
                                        If bParams(0) <> &H81 Then
                                            ' When bit &H20 is set and the low 5 bits are zero,
                                            ' the entry is renamed by its start address: words 0-1
                                            ' become KillPassword and words 2-3 become
                                            ' AccessPassword. Any other address keeps the value
                                            ' read.
                                            If (CInt(eLockMemBank) And &H20) <> 0 AndAlso (CInt(eLockMemBank) And &H1F) = 0 Then
                                                Select Case iStartAddress
                                                    Case 0 To 1
                                                        eLockMemBank = Gen2.LockMemBank.KillPassword
                                                    Case 2 To 3
                                                        eLockMemBank = Gen2.LockMemBank.AccessPassword
                                                End Select
                                            End If
                                            oResult.Add(New UM800L.MultiResultItem(CType(eLockMemBank, UM800L.ResultMemBank), iStartAddress, iLockCode))
                                        End If
                                    Else
                                        ' Every reply code other than 6, including 21 with more
                                        ' than one byte, becomes an item with the status taken
                                        ' from byte 5.
                                        oResult.Add(New UM800L.MultiResultItem(CType(eLockMemBank, UM800L.ResultMemBank), iStartAddress, iLockCode, ToUM800LErrorCode(bParams(5))))
                                    End If
                                End If
                            Catch ex As Exception
                                oResult.Add(New UM800L.MultiResultItem(UM800L.UM800LErrorCode.UNKNOWN))
                            End Try
                        End If
                    Next
                End If
                bParams = Nothing
            Next

            ' Rebuilds the result in one pass over the raw items, joining each successful item
            ' into the previous one when both are in the same bank and the second starts where the
            ' first ends.
            MultiWriteTag = New UM800L.MultiResultList(m_oCurrentTag)
            If oResult.Count > 0 Then
                ' Optimize
                Dim rLastRead As UM800L.MultiResultItem
                Dim rCurrRead As UM800L.MultiResultItem
                Dim bIsFinalReadItem As Boolean
                rLastRead = oResult(0)
                For iLoop = 1 To oResult.Count - 1
                    rCurrRead = oResult(iLoop)
                    bIsFinalReadItem = True
                    If rLastRead.IsSuccess = True Then
                        With rCurrRead
                            ' For example, bank 1 from word 2 with 24 words, followed by bank 1
                            ' from word 26 with 26 words, becomes bank 1 from word 2 with 50
                            ' words. A failed item always stays separate and closes the previous
                            ' item.
                            If .IsSuccess = True AndAlso .MemBank = rLastRead.MemBank AndAlso rLastRead.StartWordAddress + rLastRead.WordLength = .StartWordAddress Then
                                Dim iStartWordAddress As Integer = rLastRead.StartWordAddress
                                Dim iWordLength As Integer = rLastRead.WordLength + .WordLength
                                rLastRead = New UM800L.MultiResultItem(.MemBank, iStartWordAddress, iWordLength)
                                bIsFinalReadItem = False
                            End If
                        End With
                    End If
                    If bIsFinalReadItem = True Then
                        MultiWriteTag.Add(rLastRead)
                        rLastRead = rCurrRead
                    End If
                Next
                If rLastRead IsNot Nothing Then
                    ' The last open item is added after the loop, because no later item ever
                    ' closed it.
                    MultiWriteTag.Add(rLastRead)
                End If
            End If
        Else
            ' A header or parameter failure returns a list without m_oCurrentTag that holds one
            ' item from LastErrorCode.
            MultiWriteTag = New UM800L.MultiResultList()
            MultiWriteTag.Add(New UM800L.MultiResultItem(Me.LastErrorCode))
        End If

        oGNetPlus = Nothing
        Return MultiWriteTag
    End Function

#End Region

#Region "Check UM800L Sercurity Device"

    ''' <summary>
    ''' Device IsCYTERENDevice Authenticationv1.0 
    ''' </summary>
    Public ReadOnly Property IsCYTERENDevice() As Boolean
        Get
            ' While no check has been recorded, every read runs the full challenge; after that the
            ' stored answer is returned.
            Dim ret As Boolean = False
            If m_bIsCYTERENDeviceChecked = False Then
                ' Check again
                ret = CheckIsCYTERENDevice()
            Else
                ret = m_bIsCYTERENDevice
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Sends 16 random bytes to the device and expects them back AES-encrypted with a key made from
    ''' the device ROM number. Decrypting the answer must give back the exact challenge. Nothing is
    ''' sent while the port is closed.
    ''' </summary>
    Private Function CheckIsCYTERENDevice() As Boolean
        Dim bAuthen As Boolean = False
        If m_oGNetPlus.PortOpen = True Then
            ' A new challenge is sent when no check has been recorded, or when
            ' m_oGetDeviceInfoTimeout reports a timeout.
            If m_bIsCYTERENDeviceChecked = False OrElse m_oGetDeviceInfoTimeout.IsTimeout Then
                Dim bParams() As Byte = New Byte(17) {}
                Dim oDevice As DeviceInfo
                Dim sROMNumber As String
                Dim i As Integer

                Dim oGNetPlus As GNetPlus = m_oGNetPlus

                ' Init values
                sROMNumber = Nothing
                oDevice = GetDeviceInfo()
                If oDevice IsNot Nothing Then
                    sROMNumber = oDevice.ROMNumber
                End If
                If sROMNumber IsNot Nothing Then
                    ' Repeats the ROM number and keeps the first 16 characters. For example, a
                    ' 10-character ROM number gives 20 characters cut to 16, which GetBytes turns
                    ' into 16 ASCII bytes, a 128-bit key.
                    sROMNumber = Mid(sROMNumber & sROMNumber, 1, 16)
                    bParams(0) = &H0
                    bParams(1) = &H0

                    ' Bytes 0-1 of the request stay zero, and bytes 2-17 hold a fresh 16-byte
                    ' random challenge. These are the bytes the decrypted answer is compared with.
                    Using oRandom As New RNGCryptoServiceProvider()
                        Dim bChallenge(15) As Byte
                        oRandom.GetBytes(bChallenge)
                        For i = 2 To 17
                            bParams(i) = bChallenge(i - 2)
                        Next
                    End Using
                    ' Sends function &HF0 with all 18 bytes. The single reply is then read with
                    ' GetReplyValue.
                    bAuthen = m_oGNetPlus.Query(&HF0, bParams, -1, 0, 0, 0, -1)
                    If bAuthen = True Then
                        Dim bOuput() As Byte = Nothing
                        bAuthen = oGNetPlus.GetReplyValue(bOuput, -1, 0)
                        If bAuthen = True Then
                            ' Only an answer of exactly one 16-byte AES block is accepted. Any
                            ' other length counts as failed.
                            If bOuput IsNot Nothing AndAlso bOuput.Length = 16 Then
                                Dim bDataDecrypt() As Byte
                                ' Compares the decrypted block byte by byte with the challenge and
                                ' stops at the first byte that differs.
                                bDataDecrypt = DecryptAES(bOuput, sROMNumber)
                                For i = 0 To 15
                                    If bDataDecrypt(i) <> bParams(2 + i) Then
                                        bAuthen = False
                                        Exit For
                                    End If
                                Next
                            Else
                                bAuthen = False
                            End If
                        End If
                    End If
                End If

                oGNetPlus = Nothing

                ' The outcome is stored so that later calls can return it without sending a new
                ' challenge.
                m_bIsCYTERENDevice = bAuthen
            Else
                'Has valid authentication
            End If
        End If

        ' Once a check has been recorded, the stored result is returned instead of the local one.
        ' This also covers the closed-port path and the path taken while no timeout has occurred.
        If m_bIsCYTERENDeviceChecked = True Then
            bAuthen = m_bIsCYTERENDevice
        End If

        Return bAuthen
    End Function

    Public ReadOnly Property IsCYTERENDeviceChecked() As Boolean
        Get
            Return m_bIsCYTERENDeviceChecked
        End Get
    End Property

#End Region

#Region "AES Processing"

    ''' <summary>
    ''' The string is converted to bytes with modByte, encrypted by the byte overload, and converted
    ''' back to a string with modByte.
    ''' </summary>
    Private Function EncryptAES(ByVal Input As String, ByVal Key As String) As String
        Return modByte.BytesToString(EncryptAES(modByte.StringToBytes(Input), Key))
    End Function

    ''' <summary>
    ''' AES in ECB mode with no padding, keyed by the ASCII bytes of Key. The input must be a whole
    ''' number of 16-byte blocks, and the key must be 16, 24 or 32 bytes long.
    ''' </summary>
    Private Function EncryptAES(ByVal Input() As Byte, ByVal Key As String) As Byte()
        Dim r As New RijndaelManaged()

        Try
            r.Key = System.Text.Encoding.ASCII.GetBytes(Key)
            ' ECB does not use an IV, so this assignment does not change the output.
            r.IV = r.Key
            r.Mode = Security.Cryptography.CipherMode.ECB
            r.Padding = Security.Cryptography.PaddingMode.None
            Return r.CreateEncryptor().TransformFinalBlock(Input, 0, Input.Length)
        Catch ex As Exception
            ' On any exception, such as a bad key length or an input that is not block-aligned,
            ' the input array is returned unchanged.
            Return Input
        End Try
    End Function

    ''' <summary>
    ''' The string is converted with modByte, decrypted by the byte overload, and converted back
    ''' with modByte.
    ''' </summary>
    Private Function DecryptAES(ByVal Input As String, ByVal Key As String) As String
        Return modByte.BytesToString(DecryptAES(modByte.StringToBytes(Input), Key))
    End Function
    ''' <summary>
    ''' The decrypting counterpart of EncryptAES, using the same key rules, ECB mode and no padding.
    ''' It also returns the input unchanged on any exception.
    ''' </summary>
    Private Function DecryptAES(ByVal Input() As Byte, ByVal Key As String) As Byte()
        Dim r As RijndaelManaged
        Try
            r = New RijndaelManaged() With
                {
                    .Key = System.Text.Encoding.ASCII.GetBytes(Key)
                }
            r.IV = r.Key
            r.Mode = Security.Cryptography.CipherMode.ECB
            r.Padding = Security.Cryptography.PaddingMode.None
            Return r.CreateDecryptor().TransformFinalBlock(Input, 0, Input.Length)
        Catch ex As Exception
            Return Input
        End Try
    End Function

#End Region

    Public ReadOnly Property LastErrorCode() As UM800L.UM800LErrorCode
        Get
            ' Reads the last error recorded by m_oGNetPlus each time it is called and maps it with
            ' ToUM800LErrorCode. The MultiReadTag and MultiWriteTag failure items are built from
            ' this value.
            Return ToUM800LErrorCode(CInt(m_oGNetPlus.LastErrorCode), True)
        End Get
    End Property

    Public ReadOnly Property LastErrorCodeName() As String
        Get
            ' The name is looked up from the current LastErrorCode, so it always matches the code
            ' read at the same moment.
            Return UM800LErrorCodeToName(Me.LastErrorCode)
        End Get
    End Property

    ' Protocol
    Public Property WaitMultipleReplyTimeout() As Integer
        Get
            ' Passes straight through to m_oGNetPlus, so a change affects every later query that
            ' relies on its multiple-reply wait.
            Return m_oGNetPlus.WaitMultipleReplyTimeout
        End Get
        Set(ByVal value As Integer)
            m_oGNetPlus.WaitMultipleReplyTimeout = value
        End Set
    End Property

#Region "-  Protocol"

    ''' <summary>
    ''' Raw Query pass-throughs to m_oGNetPlus, hidden from editor lists. Each sends a function code
    ''' with an optional parameter on the shared channel.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte) As Boolean
        Return m_oGNetPlus.Query(bFunction)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte, Param As Byte) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte, Param As Short) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte, Param As Integer) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte, Param As Long) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte, Param As String) As Boolean
        Return m_oGNetPlus.Query(bFunction, Param)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function Query(ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return m_oGNetPlus.Query(bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function

    ''' <summary>
    ''' QueryEx forms take a device address before the function code, and otherwise pass their
    ''' arguments unchanged to m_oGNetPlus.QueryEx.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Param)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return m_oGNetPlus.QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function

    ''' <summary>
    ''' The reply getters read the reply state held by the shared m_oGNetPlus, the same object
    ''' MultiReadTag and MultiWriteTag decode their replies from. They should be called after the
    ''' Query whose replies they read.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValuesCount() As Integer
        Return m_oGNetPlus.GetReplyValuesCount()
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
        Return m_oGNetPlus.GetReplyValuesSize(iIndex)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Friend Function GetReplyValues() As List(Of GNetBuffer)
        Return m_oGNetPlus.GetReplyValues()
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value, iLength, iOffset)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value, iLength, iOffset)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Short) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Short) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
        Return m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function

    ''' <summary>
    ''' The single-reply getters mirror GetReplyValues without an index. CheckIsCYTERENDevice reads
    ''' its 16-byte answer through the m_oGNetPlus form of this call.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValue() As ByteBuffer
        Return m_oGNetPlus.GetReplyValue()
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value, iLength, iOffset)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return m_oGNetPlus.GetReplyValue(Value)
    End Function

#End Region

End Class
