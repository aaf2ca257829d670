' Holds the data records that the UM800L reader component uses to report results and carry
' settings: per-bank results from a multi-bank read, the list that collects them, and records for
' untraceable options, active mode, reflected power, GPIO, triggers, antennas and tag reads.
' MultiResultItem objects are gathered in a MultiResultList, which can filter them by error code,
' format their errors as text, or turn them into a Gen2Tag. That conversion goes through
' ToMemBankRange, once per bank, to merge contiguous successful word ranges into locked and
' unlocked ranges, a gap list and one byte buffer. Most records expose ReadOnly fields set once in
' a constructor, which clamps or replaces out-of-range input.
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region "GEN2 Data Structure"

#Region "Operations Inventory Type"
    Partial Public Class MultiResultItem
        Inherits Gen2.MemBankData(Of ResultMemBank)

        ''' <summary>
        ''' Immutable record of one returned memory bank result, with its location, data, lock and
        ''' end-of-bank flags and the reader error code; the constructor normalizes everything it is
        ''' given.
        ''' </summary>
        <DebuggerNonUserCode()>
        Protected Class MultiResultItemData
            ''' <summary>
            ''' 取回來的MemBank資料, 包含數值是錯誤的併入此欄位萃取 <see cref="UM800LErrorCode"/>
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly MemBank As Gen2.MemBank
            ''' <summary>
            ''' Sets the flag to indicating whether the memory bank is Inventory successful or not.
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly IsValid As Boolean
            ''' <summary>
            ''' 取回來的MemBank資料起始Word Address
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly StartWordAddress As Integer
            ''' <summary>
            ''' 取回來的MemBank資料Word長度
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly WordLength As Integer
            ''' <summary>
            ''' 取回來的實際MemBank資料 <seealso cref="WordLength"/>
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly BankDatas As Byte()
            ''' <summary>
            ''' True when the caller passed True or when the Lock flag bit was set inside the
            ''' MemBank argument.
            ''' </summary>
            Public ReadOnly IsLocked As Boolean
            ''' <summary>
            ''' True when the caller passed True or when the EndOfMemBank flag bit was set inside
            ''' the MemBank argument.
            ''' </summary>
            Public ReadOnly IsEndOfMemBank As Boolean
            ''' <summary>
            ''' 萃取自 <see cref="MemBank"/> 如果為錯誤就會帶出錯誤代碼
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly ErrorCode As UM800LErrorCode

            ''' <summary>
            ''' Arguments are adjusted before any field is assigned, so the ReadOnly fields always
            ''' hold the normalized values rather than the raw ones.
            ''' </summary>
            Public Sub New(ByVal bMemBank As Gen2.MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, _
                           ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, _
                           ByVal bIsEndOfMemBank As Boolean, ByVal iErrorCode As UM800LErrorCode)
                ' An Invalid bank carries no location or data: the start address becomes -1 and
                ' the length 0, the data is dropped and both flags are cleared, whatever the
                ' caller passed.
                If (bMemBank = Gen2.MemBank.Invalid) Then
                    iStartWordAddress = -1
                    iWordLength = 0
                    bBankDatas = Nothing
                    bIsLocked = False
                    bIsEndOfMemBank = False
                Else
                    ' The reader can fold the Lock flag into the bank value; it is moved into
                    ' IsLocked and cleared so MemBank holds only the bank identity and can be
                    ' compared with plain bank values.
                    If (bMemBank And Gen2.MemBank.Lock) <> 0 Then
                        bIsLocked = True
                        bMemBank = bMemBank And (Not Gen2.MemBank.Lock)
                    End If
                    ' EndOfMemBank is split out the same way, after Lock, so a value carrying both
                    ' flags ends up with both cleared.
                    If (bMemBank And Gen2.MemBank.EndOfMemBank) <> 0 Then
                        bIsEndOfMemBank = True
                        bMemBank = bMemBank And (Not Gen2.MemBank.EndOfMemBank)
                    End If

                    ' When data is present the word length comes from the byte count and the
                    ' argument is ignored; an odd byte count is padded with one zero byte first,
                    ' e.g. 5 bytes grow to 6 and give 3 words.
                    If (bBankDatas IsNot Nothing) Then
                        iWordLength = 0
                        Dim iByteLength As Integer = bBankDatas.Length()
                        If (iByteLength And 1) <> 0 Then
                            iByteLength += 1
                            ReDim Preserve bBankDatas(iByteLength - 1)
                        End If
                        iWordLength = (iByteLength >> 1)
                    End If
                    ' Negative start addresses and lengths are clamped to 0, but only for a real
                    ' bank; the Invalid branch keeps its -1 marker.
                    If (iStartWordAddress < 0) Then
                        iStartWordAddress = 0
                    End If
                    If (iWordLength < 0) Then
                        iWordLength = 0
                    End If
                End If
                ' Any error code other than SUCCESS forces IsValid to False; on SUCCESS the
                ' caller's IsValid is kept as passed.
                If (iErrorCode <> UM800LErrorCode.SUCCESS) Then
                    bIsValid = False
                End If
                Me.MemBank = bMemBank
                Me.IsValid = bIsValid
                Me.StartWordAddress = iStartWordAddress
                Me.WordLength = iWordLength
                Me.BankDatas = bBankDatas
                Me.IsLocked = bIsLocked
                Me.IsEndOfMemBank = bIsEndOfMemBank
                Me.ErrorCode = iErrorCode
            End Sub
        End Class

        ''' <summary>
        ''' Builds a result for a bank read, handing a word length of zero to the five-argument
        ''' overload together with the data bytes.
        ''' </summary>
        Public Sub New(ByVal bMemBank As ResultMemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte(), ByVal iErrorCode As UM800LErrorCode)
            Me.New(bMemBank, iStartWordAddress, 0, bBankDatas, iErrorCode)
        End Sub

        ''' <summary>
        ''' Error-only result: the Invalid bank, address 0, no data, with just the reader's error
        ''' code.
        ''' </summary>
        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            Me.New(ResultMemBank.Invalid, 0, 0, Nothing, iErrorCode)
        End Sub
    End Class

    ''' <summary>
    ''' 儲存多筆取回來的MEM BANK資料與錯誤代碼, 資訊由 <see cref="MultiResultItem"/> 儲存.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerNonUserCode()>
    Public Class MultiResultList
        Inherits Generic.List(Of MultiResultItem)

        ''' <summary>
        ''' Identity of the tag these results belong to; it stays Nothing when the parameterless
        ''' constructor is used, and EPC then returns Nothing as well.
        ''' </summary>
        Public ReadOnly TagInfo As TagInfo = Nothing
        Public Sub New()

        End Sub

        Public Sub New(ByVal oTagInfo As TagInfo)
            Me.TagInfo = oTagInfo
        End Sub

        ''' <summary>
        ''' Parses the EPC text through TagInfo.Parse and stores the resulting tag identity.
        ''' </summary>
        Public Sub New(ByVal szEPC As String)
            Me.New(TagInfo.Parse(szEPC))

        End Sub

        ''' <summary>
        ''' Same as the string overload, but parses raw EPC bytes.
        ''' </summary>
        Public Sub New(ByVal bEPCs As Byte())
            Me.New(TagInfo.Parse(bEPCs))
        End Sub

        ''' <summary>
        ''' Returns a new array copied from the list, so changing the array does not change the
        ''' list.
        ''' </summary>
        Public ReadOnly Property Item() As MultiResultItem()
            Get
                Return Me.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' 取EPC
        ''' </summary>
        Public ReadOnly Property [EPC]() As Gen2.EPCInfo
            Get
                ' Stays Nothing when no TagInfo was supplied, so callers must check for Nothing
                ' before using the EPC.
                Dim oEPC As Gen2.EPCInfo = Nothing
                If (Me.TagInfo IsNot Nothing) Then
                    oEPC = Me.TagInfo.EPCInfo
                End If
                Return oEPC
            End Get
        End Property

        ''' <summary>
        ''' An empty list counts as a failure; otherwise the result is True only when every item
        ''' reports SUCCESS, and the scan stops at the first item that does not.
        ''' </summary>
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Dim bIsSuccess As Boolean
                If (Me.Count > 0) Then
                    bIsSuccess = True
                    For Each oResultItem As MultiResultItem In Me
                        If (oResultItem.ErrorCode <> UM800LErrorCode.SUCCESS) Then
                            bIsSuccess = False
                            Exit For
                        End If
                    Next
                End If
                Return bIsSuccess
            End Get
        End Property

        ''' <summary>
        ''' Collects every item whose error code equals the argument exactly, in list order. The
        ''' items go into the TagMemBankList as they are, since each MultiResultItem is a
        ''' Gen2.MemBankData. An empty list is returned, never Nothing, when nothing matches.
        ''' </summary>
        Public Function [GetErrorList](ByVal ErrorCode As UM800LErrorCode) As Gen2.TagMemBankList
            Dim oMemBanks As New Gen2.TagMemBankList()
            If (Me.Count > 0) Then
                For Each oResult As MultiResultItem In Me
                    If (oResult.ErrorCode = ErrorCode) Then
                        oMemBanks.Add(oResult)
                    End If
                Next
            End If

            Return oMemBanks
        End Function

        ''' <summary>
        ''' Builds one text line from all failed items, grouped by bank. Errors of items without a
        ''' bank are written straight into the main buffer and so come first; each bank's errors
        ''' follow in ResultMemBank order. Example: two Reserved-bank errors, a lock error and an
        ''' overrun at word 4 with length 2, with the default delimiters give "Reserved Bank
        ''' GEN2_MEMORY_LOCK, GEN2_MEMOORY_OVERRUN(4~5)".
        ''' </summary>
        Public Function [GetErrorDescriptions](ByVal szMemBankDelimiter As String, ByVal szErrorDelimiter As String) As String
            Dim oMsgBuff As New System.Text.StringBuilder()
            If (Me.Count > 0) Then
                ' Six buffers, indices 0 to 5. Both loops index them by the ResultMemBank value,
                ' so Reserved through User_2 must map into that range, and so must the bank of
                ' every failed item.
                Dim oMsgBuffs As System.Text.StringBuilder() = New System.Text.StringBuilder(5) {}
                For iResultMemBank As ResultMemBank = ResultMemBank.Reserved To ResultMemBank.User_2
                    oMsgBuffs(iResultMemBank) = New System.Text.StringBuilder()
                Next

                For Each oResult As MultiResultItem In Me
                    If (oResult.ErrorCode <> UM800LErrorCode.SUCCESS) Then
                        Dim oDefaultBuff As System.Text.StringBuilder
                        ' Items with no valid bank have no group of their own, so their errors
                        ' share the main buffer with the grouped text that is added later.
                        If (oResult.MemBank = ResultMemBank.Invalid) Then
                            oDefaultBuff = oMsgBuff
                        Else
                            oDefaultBuff = oMsgBuffs(CType(oResult.MemBank, Integer))
                        End If
                        ' The error delimiter goes only between entries in the same buffer, never
                        ' before the first one.
                        If (oDefaultBuff.Length > 0) Then
                            oDefaultBuff.Append(szErrorDelimiter)
                        End If
                        ' A defined code is written by its enum name. The two address-range errors
                        ' also show the inclusive word range from start to start plus length minus
                        ' one, e.g. start 4 and length 2 give "(4~5)". An undefined code falls
                        ' back to the item's ErrorCodeName.
                        If ([Enum].IsDefined(GetType(UM800LErrorCode), oResult.ErrorCode)) Then
                            oDefaultBuff.Append(oResult.ErrorCode.ToString())
                            Select Case oResult.ErrorCode
                                Case UM800LErrorCode.GEN2_NO_SUPPORTED, UM800LErrorCode.GEN2_MEMOORY_OVERRUN
                                    oDefaultBuff.Append("(")
                                    oDefaultBuff.Append((oResult.StartWordAddress).ToString())
                                    oDefaultBuff.Append("~")
                                    oDefaultBuff.Append((oResult.StartWordAddress + oResult.WordLength - 1).ToString())
                                    oDefaultBuff.Append(")")
                            End Select
                        Else
                            oDefaultBuff.Append("Error Code " + oResult.ErrorCodeName)
                        End If
                    End If
                Next

                ' Appends each bank buffer that holds text, in enum order, separated by the bank
                ' delimiter and prefixed with the bank's name.
                For iResultMemBank As ResultMemBank = ResultMemBank.Reserved To ResultMemBank.User_2
                    Dim oResultMemBankBuff As System.Text.StringBuilder = oMsgBuffs(iResultMemBank)
                    If (oResultMemBankBuff.Length > 0) Then
                        If (oMsgBuff.Length > 0) Then
                            oMsgBuff.Append(szMemBankDelimiter)
                        End If
                        ' AccessKill and G2X19 are written without the word "Bank" after their
                        ' name; every other bank gets it.
                        Select Case iResultMemBank
                            Case ResultMemBank.AccessKill, ResultMemBank.G2X19
                                oMsgBuff.Append(iResultMemBank.ToString() + " " + oResultMemBankBuff.ToString())
                            Case Else
                                oMsgBuff.Append(iResultMemBank.ToString() + " Bank " + oResultMemBankBuff.ToString())
                        End Select
                    End If
                Next
            End If

            ' Returns Nothing rather than an empty string when the list is empty or every item
            ' succeeded, so callers can test for Nothing to mean "no errors".
            Dim szMsg As String = Nothing
            If (oMsgBuff.Length() > 0) Then
                szMsg = oMsgBuff.ToString()
            End If
            Return szMsg
        End Function

        ''' <summary>
        ''' Default layout: "; " between bank groups and ", " between errors within one bank.
        ''' </summary>
        Public Function [GetErrorDescriptions]() As String
            Return [GetErrorDescriptions]("; ", ", ")
        End Function

        ''' <summary>
        ''' 取回OK的Mem bank清單
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property SuccessMemBanks() As Gen2.TagMemBankList
            Get
                ' Success counts as just another code here, so this is the same filter as the
                ' error lists, applied to SUCCESS.
                Return [GetErrorList](UM800LErrorCode.SUCCESS)
            End Get
        End Property

        ''' <summary>
        ''' 取回Locked Mem Bank List
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LockMemBanks() As Gen2.TagMemBankList
            Get
                Return [GetErrorList](UM800LErrorCode.GEN2_MEMORY_LOCK)
            End Get
        End Property

        ''' <summary>
        ''' 取回Overrun Mem Bank List .
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property OverrunMemBanks() As Gen2.TagMemBankList
            Get
                Return [GetErrorList](UM800LErrorCode.GEN2_MEMOORY_OVERRUN)
            End Get
        End Property

        ''' <summary>
        ''' Merges the successful results for one bank into a MemBankRange. Matching items are taken
        ''' in list order. Each one extends the pending range of its own lock state when it starts
        ''' exactly where that range ends; otherwise the pending range is committed and a new one
        ''' begins. Gaps between items are recorded as invalid ranges, and every item's bytes are
        ''' copied into one growing buffer. Example: unlocked (0,2), unlocked (2,2), locked (6,1)
        ''' give non-lock range (0,4), lock range (6,1) and gap (4,2).
        ''' </summary>
        Public Shared Function [ToMemBankRange](ByVal bMemBank As Gen2.MemBank, ByVal oResultList As Generic.List(Of MultiResultItem)) As Gen2.MemBankRange
            Dim oInvalidDataList As New Generic.List(Of Gen2.MemBankDataInfo)()
            Dim oLockRanges As New Generic.List(Of Gen2.MemBankDataInfo)()
            Dim oNonLockRanges As New Generic.List(Of Gen2.MemBankDataInfo)()
            Dim iHiRangeAddress As Integer
            Dim iFirstWordAddress As Integer

            Dim oPrevNonLockRange As Gen2.MemBankDataInfo = Nothing
            Dim oPrevLockRange As Gen2.MemBankDataInfo = Nothing
            Dim oRange As Gen2.MemBankDataInfo
            Dim iIdx As Integer
            Dim iLen As Integer
            Dim iPrevIdx As Integer
            Dim iPrevLen As Integer
            Dim bIsExistsMemBank As Boolean = False
            Dim iLastWordAddress As Integer
            Dim oInternalDatas As Byte() = Nothing
            If (oResultList IsNot Nothing) Then
                iHiRangeAddress = 0
                ' Starts at Integer.MaxValue so the first matching item always sets the lowest
                ' start address; the value is reset to -1 after the loop when nothing matched.
                iFirstWordAddress = Integer.MaxValue
                For Each oItem As MultiResultItem In oResultList
                    ' Failed items and items of other banks are ignored entirely: they neither
                    ' move the ranges nor add bytes.
                    If (oItem.IsSuccess) AndAlso (oItem.[MemBank] = bMemBank) Then
                        iIdx = oItem.StartWordAddress
                        iLen = oItem.WordLength
                        If (iFirstWordAddress > iIdx) Then
                            iFirstWordAddress = iIdx
                        End If

                        ' A gap is measured from the end of the item handled just before, so
                        ' results are expected in ascending, non-overlapping order. An item that
                        ' starts earlier records no gap and moves the end mark back.
                        If (iHiRangeAddress < iIdx) Then
                            oInvalidDataList.Add(New Gen2.MemBankDataInfo(iHiRangeAddress, iIdx - iHiRangeAddress))
                        End If
                        iHiRangeAddress = iIdx + iLen

                        ' Locked and unlocked results keep separate pending ranges, so an unlocked
                        ' item between two locked ones does not stop those locked ranges from
                        ' merging.
                        If (oItem.IsLocked) Then
                            oRange = oPrevLockRange
                        Else
                            oRange = oPrevNonLockRange
                        End If

                        If (oRange IsNot Nothing) Then
                            With oRange
                                iPrevIdx = .WordAddress
                                iPrevLen = .WordLength
                            End With
                            ' Adjacent to the pending range: the new range takes over the pending
                            ' range's start and adds its length, e.g. pending (0,2) and item (2,2)
                            ' become (0,4).
                            If (iPrevIdx + iPrevLen = iIdx) Then
                                iIdx = iPrevIdx
                                iLen += iPrevLen
                            Else
                                ' Not adjacent: the pending range is complete and is committed to
                                ' the list for its lock state before a new one is started.
                                If (oItem.IsLocked) Then
                                    oLockRanges.Add(oRange)
                                Else
                                    oNonLockRanges.Add(oRange)
                                End If
                                oRange = Nothing
                            End If
                        End If

                        ' The new or merged range becomes the pending range for its lock state; it
                        ' reaches the output lists only when it is displaced or flushed after the
                        ' loop.
                        oRange = New Gen2.MemBankDataInfo(iIdx, iLen)
                        If (oItem.IsLocked) Then
                            oPrevLockRange = oRange
                        Else
                            oPrevNonLockRange = oRange
                        End If

                        ' Bytes are placed at the item's byte address. ReDim Preserve creates the
                        ' buffer on the first call and afterwards resizes it so it ends at this
                        ' item's last byte; bytes in gaps, or of items without data, stay zero.
                        With oItem
                            iIdx = .StartByteAddress
                            iLen = .ByteLength
                            ReDim Preserve oInternalDatas(iIdx + iLen - 1)
                            If (.BankDatas IsNot Nothing) Then
                                System.Array.Copy(.BankDatas, 0, oInternalDatas, iIdx, iLen)
                            End If
                        End With
                        bIsExistsMemBank = True
                    End If
                Next

                ' Flushes the last pending range of each lock state, which the loop never commits
                ' on its own.
                If (oPrevLockRange IsNot Nothing) Then
                    oLockRanges.Add(oPrevLockRange)
                End If
                If (oPrevNonLockRange IsNot Nothing) Then
                    oNonLockRanges.Add(oPrevNonLockRange)
                End If
            End If

            ' -1 tells callers that no successful result exists for this bank.
            If (iFirstWordAddress = Integer.MaxValue) Then
                iFirstWordAddress = -1
            End If

            ' The last word address comes from the buffer size, e.g. 14 bytes give 7 words and a
            ' last address of 6; for an odd byte count the last half word is dropped.
            If (oInternalDatas IsNot Nothing) Then
                iLastWordAddress = ((oInternalDatas.Length >> 1) - 1)
            Else
                iLastWordAddress = -1
            End If

            ' With a Nothing list or no matches, the range reports no bank and holds empty range
            ' lists, a -1 first and last address and a Nothing buffer.
            Return New Gen2.MemBankRange(bMemBank, bIsExistsMemBank, iFirstWordAddress, iLastWordAddress, oNonLockRanges, oLockRanges, oInvalidDataList, oInternalDatas)
        End Function

        ''' <summary>
        ''' Runs the single-bank merge for Reserved, EPC, TID and User; each call scans the whole
        ''' list again, and the results are passed in that fixed order.
        ''' </summary>
        Public Shared Function [ToMemBankRanges](ByVal oResultList As Generic.List(Of MultiResultItem)) As Gen2.MemBankRanges
            Dim oReservedMemBankRange As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.Reserved, oResultList)
            Dim oEPCMemBankRange As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.EPC, oResultList)
            Dim oTIDMemBankRange As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.TID, oResultList)
            Dim oUserMemBankRange As Gen2.MemBankRange = ToMemBankRange(Gen2.MemBank.User, oResultList)
            Return New Gen2.MemBankRanges(oReservedMemBankRange, oEPCMemBankRange, oTIDMemBankRange, oUserMemBankRange)
        End Function

        ''' <summary>
        ''' With a Nothing result list the tag is built with Nothing for its bank ranges instead of
        ''' empty ranges.
        ''' </summary>
        Public Shared Function [ToGen2Tag](ByVal oEPC As Gen2.EPCInfo, ByVal oResultList As Generic.List(Of MultiResultItem)) As Gen2.Gen2Tag
            Dim oMemBankRanges As Gen2.MemBankRanges = Nothing
            If (oResultList IsNot Nothing) Then
                oMemBankRanges = ToMemBankRanges(oResultList)
            End If
            Return New Gen2.Gen2Tag(oEPC, oMemBankRanges)
        End Function

        ''' <summary>
        ''' Wraps the EPC text in a Gen2.EPCInfo and builds the tag with the general overload.
        ''' </summary>
        Public Shared Function [ToGen2Tag](ByVal szEPC As String, ByVal oResultList As Generic.List(Of MultiResultItem)) As Gen2.Gen2Tag
            Return ToGen2Tag(New Gen2.EPCInfo(szEPC), oResultList)
        End Function

        ''' <summary>
        ''' Wraps the raw EPC bytes in a Gen2.EPCInfo and builds the tag with the general overload.
        ''' </summary>
        Public Shared Function [ToGen2Tag](ByVal bEPCs As Byte(), ByVal oResultList As Generic.List(Of MultiResultItem)) As Gen2.Gen2Tag
            Return ToGen2Tag(New Gen2.EPCInfo(bEPCs), oResultList)
        End Function

        ''' <summary>
        ''' Takes the EPC from the list's own TagInfo; for a Nothing list both the EPC and the
        ''' ranges end up Nothing.
        ''' </summary>
        Public Shared Function [ToGen2Tag](ByVal oResultList As MultiResultList) As Gen2.Gen2Tag
            Dim oEPC As Gen2.EPCInfo = Nothing
            If (oResultList IsNot Nothing) Then
                oEPC = oResultList.EPC
            End If
            Return ToGen2Tag(oEPC, oResultList)
        End Function

        ''' <summary>
        ''' Builds a Gen2Tag from this list's own results and tag identity.
        ''' </summary>
        Public Function [ToGen2Tag]() As Gen2.Gen2Tag
            Return ToGen2Tag(Me)
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Base of the inventory info records; it only carries the info type, which tells callers which
    ''' subclass to expect.
    ''' </summary>
    Public MustInherit Class InventoryInfoBase
        Public ReadOnly InfoType As InventoryInfoTypeConstants
        Public Sub New(ByVal bInfoType As InventoryInfoTypeConstants)
            Me.InfoType = bInfoType
        End Sub
    End Class

    ''' <summary>
    ''' Inventory info carrying a tag count together with the reader's antenna count.
    ''' </summary>
    Public Class InventoryTagCountInfo
        Inherits InventoryInfoBase

        Public ReadOnly TagCount As Integer
        Public ReadOnly MaxAntennas As Integer
        Public Sub New(ByVal bInfoType As InventoryInfoTypeConstants, ByVal iTagCount As Integer, ByVal iMaxAntennas As Integer)
            MyBase.New(bInfoType)
            Me.TagCount = iTagCount
            Me.MaxAntennas = iMaxAntennas
        End Sub
    End Class
#End Region

#Region "Untraceable"
    ''' <summary>
    ''' Untraceable settings, held as decoded fields. The constructor replaces values that cannot be
    ''' used: the new EPC length is limited to 31 words, and undefined TID or range values become
    ''' All and Reduced.
    ''' </summary>
    <DebuggerNonUserCode(), _
    DebuggerDisplay("Assert U: {IsAssertXPCFlagU}, Hide EPC: {IsHideEPC}, New EPC Length: {NewEPCWordLength}, Hide TID: {HideTID}, Hide User Bank: {IsHideUserBank}, Range: {Range}")> _
    Public Class UntraceableInfo
        Public ReadOnly RFU As Byte
        Public ReadOnly IsAssertXPCFlagU As Boolean
        Public ReadOnly IsHideEPC As Boolean
        Public ReadOnly NewEPCWordLength As Byte
        Public ReadOnly HideTID As UntraceableHideTIDConstants
        Public ReadOnly IsHideUserBank As Boolean
        Public ReadOnly Range As UntraceableRangeConstants

        Public Sub New(ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, _
                       ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, _
                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants)
            Me.RFU = bRFU
            Me.IsAssertXPCFlagU = bIsAssertXPCFlagU
            Me.IsHideEPC = bIsHideEPC
            ' Limits the new EPC word length to 0..31, e.g. 40 becomes 31.
            If (bNewEPCWordLength > 31) Then
                bNewEPCWordLength = 31
            ElseIf (bNewEPCWordLength < 0) Then
                bNewEPCWordLength = 0
            End If
            Me.NewEPCWordLength = bNewEPCWordLength
            ' A HideTID value that is not a defined enum member is replaced by All rather than
            ' rejected.
            If (Not [Enum].IsDefined(GetType(UntraceableHideTIDConstants), bHideTID)) Then
                bHideTID = UntraceableHideTIDConstants.All
            End If
            Me.HideTID = bHideTID
            Me.IsHideUserBank = bIsHideUserBank
            ' An undefined range value falls back to Reduced.
            If (Not [Enum].IsDefined(GetType(UntraceableRangeConstants), bRange)) Then
                bRange = UntraceableRangeConstants.Reduced
            End If
            Me.Range = bRange
        End Sub

        Public Sub New(ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, _
                       ByVal bNewEPCWordLength As Byte, ByVal bHideTID As UntraceableHideTIDConstants, _
                       ByVal bIsHideUserBank As Boolean, ByVal bRange As UntraceableRangeConstants)
            ' Same settings with the RFU byte set to 0.
            Me.New(CByte(0), bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange)
        End Sub
    End Class
#End Region

#Region "Active Mode"

    ''' <summary>
    ''' Reader active-mode setting with an optional tag event type, which can be turned into the
    ''' bytes the reader expects.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Mode: {Mode}, TagEventType: {TagEventType}")>
    Public Class ActiveModeSettings

        Public ReadOnly Mode As ActiveMode
        ''' <summary>
        ''' Set a tag event type of tags to which the filter is applied.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly TagEventType As TagEventTypeConstants

        ''' <summary>
        ''' Only Command is kept as given; every other mode value, undefined ones included, becomes
        ''' Auto.
        ''' </summary>
        Public Sub New(ByVal iMode As ActiveMode, ByVal iTagEventType As TagEventTypeConstants)
            Select Case iMode
                Case ActiveMode.Command
                Case Else
                    iMode = ActiveMode.Auto
            End Select

            ' Event types outside the byte range 0..255 cannot be sent in one byte and are marked
            ' Unsupported.
            Select Case iTagEventType
                Case Byte.MinValue To Byte.MaxValue
                Case Else
                    iTagEventType = TagEventTypeConstants.Unsupported
            End Select
            Me.Mode = iMode
            Me.TagEventType = iTagEventType
        End Sub

        ''' <summary>
        ''' Mode without a tag event type; ToBytes then writes only the mode byte.
        ''' </summary>
        Public Sub New(ByVal iMode As ActiveMode)
            Me.New(iMode, TagEventTypeConstants.Unsupported)
        End Sub

        Public ReadOnly Property IsTagEventTypeSupported() As Boolean
            Get
                Return Me.TagEventType <> TagEventTypeConstants.Unsupported
            End Get
        End Property

        ''' <summary>
        ''' Writes the mode byte, followed by the event type byte only when an event type is set,
        ''' e.g. Command with Unsupported gives a single byte and Auto with a supported type gives
        ''' two.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Dim iLength As Integer = 1
            If (Me.TagEventType <> TagEventTypeConstants.Unsupported) Then
                iLength = 2
            End If

            Dim oSeqDatas(iLength - 1) As Byte
            oSeqDatas(0) = Me.Mode
            If (iLength >= 2) Then
                oSeqDatas(1) = Me.TagEventType
            End If
            Return oSeqDatas
        End Function

    End Class

#End Region

#Region "GPI/GPO"

    ''' <summary>
    ''' Reflected-power sample built from in-phase and quadrature readings at one frequency; the
    ''' constructor works out its level and phase angle.
    ''' </summary>
    Public Class ReflectPowerInfo
        Public ReadOnly FrequencyKHz As Integer
        Public ReadOnly Inphase As Integer
        Public ReadOnly Quadrature As Integer
        Public ReadOnly GValue As Integer
        Public ReadOnly ReflectPower As Double
        Public ReadOnly Angle As Double

        Public Sub New(ByVal iFrequencyKHz As Integer, ByVal iInphase As Integer, ByVal iQuadrature As Integer, ByVal iGValue As Integer)
            Me.FrequencyKHz = iFrequencyKHz
            Me.Inphase = iInphase
            Me.Quadrature = iQuadrature
            Me.GValue = iGValue
            ' Level is 20·log10(√(I²+Q²)/G), e.g. I=30, Q=40, G=5 gives 50/5 = 10 and so 20. A
            ' zero vector skips the log, which would be undefined, and leaves the level at 0.
            Dim dReflectPower As Double = iInphase * iInphase + iQuadrature * iQuadrature
            If (dReflectPower <> 0) Then
                dReflectPower = (20 * Math.Log10(Math.Sqrt(dReflectPower) / Me.GValue))
            End If
            Me.ReflectPower = dReflectPower
            ' Atan2 gives -π..π; negative angles are moved up by 2π and the result is turned into
            ' degrees in 0..360, e.g. I=0, Q=-1 gives -π/2, then 3π/2, then 270.
            Dim dAngle As Double = Math.Atan2(iQuadrature, iInphase)
            If (dAngle < 0) Then
                dAngle += (2 * Math.PI)
            End If
            Me.Angle = (dAngle / (2 * Math.PI) * 360)
        End Sub

        ''' <summary>
        ''' Converts the stored kilohertz value, e.g. 915250 kHz gives 915.25 MHz.
        ''' </summary>
        Public ReadOnly Property FrequencyMHz() As Double
            Get
                Return Me.FrequencyKHz / 1000
            End Get
        End Property
    End Class

    ' GPIO_INPUT_WITH_PULL_UP represent an GPIO circuit input with pull up (default)
    ' GPIO_INPUT_FLOATING represent an GPIO circuit input without pull up
    ' GPIO_OUTPUT_PUSH_PULL represent an GPIO circuit output with VCC or Gnd
    ' GPIO_OUTPUT_PULL_DOWN represent an GPIO circuit output with Gnd or floating
    ' ref. Table 8.3 Circuit Options
    <DebuggerNonUserCode(), _
    DebuggerDisplay("PinNo: {PinNo}, {CircuitOption}, {Level}, {Feature}")> _
    Public Class GPIOConfigItem
        Public Const DISABLE_CONFIG As Byte = &HFF
        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly NormalLevel As GPIOStatusConstants
        ''' <summary>
        ''' Specifies the direction and nature of the GPIO pin .
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Feature As GPIOFeatureConstants
        Public ReadOnly CircuitOption As GPIOCircuitOptionConstants
        ''' <summary>
        ''' Packed form of the settings: bit 7 is the circuit option, bits 1 to 6 the feature and
        ''' bit 0 the normal level.
        ''' </summary>
        Public ReadOnly Config As Byte

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bNormalLevel As GPIOStatusConstants, _
                       ByVal bFeature As GPIOFeatureConstants, ByVal bCircuitOption As GPIOCircuitOptionConstants)
            Me.PinNo = bPinNo
            Me.NormalLevel = bNormalLevel
            Me.Feature = bFeature
            Me.CircuitOption = bCircuitOption
            ' Each part is masked to its field width before shifting so it cannot spill into the
            ' others, e.g. circuit 1, feature 5, level 1 give &H80 Or &H0A Or &H01 = &H8B.
            Me.Config = (((bCircuitOption And &H1) << 7) Or ((bFeature And &H3F) << 1) Or (bNormalLevel And &H1))
        End Sub

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bDirection As GPIODirectionConstants)
            ' Feature code is 61 plus the low bit of the direction value, so 61 or 62, and the
            ' normal level is High. The Input direction gets the pull-up circuit; any other value
            ' gets InputFloating.
            Me.New(bPinNo, GPIOStatusConstants.High, CByte(61 + (bDirection And 1)), CByte(IIf(bDirection = GPIODirectionConstants.Input, GPIOCircuitOptionConstants.InputPullUp, GPIOCircuitOptionConstants.InputFloating)))
        End Sub

        ''' <summary>
        ''' Reverses the packing and keeps the raw byte as Config unchanged, e.g. &amp;H8B gives
        ''' level 1, feature 5 and circuit 1.
        ''' </summary>
        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bConfig As Byte)
            Me.PinNo = bPinNo
            Me.NormalLevel = CType((bConfig And &H1), GPIOStatusConstants)
            Me.Feature = CType(((bConfig >> 1) And &H3F), GPIOFeatureConstants)
            Me.CircuitOption = CType(((bConfig >> 7) And &H1), GPIOCircuitOptionConstants)
            Me.Config = bConfig
        End Sub

    End Class

    <DebuggerNonUserCode()>
    <DebuggerDisplay("Count: {Count}, Config: {Description}")>
    Public Class GPIOConfigList
        Inherits Generic.List(Of GPIOConfigItem)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Returns Nothing for an empty list, not an empty array, so callers must test for Nothing.
        ''' </summary>
        Public ReadOnly Property Item() As GPIOConfigItem()
            Get
                Dim oItem As GPIOConfigItem() = Nothing
                If (Me.Count > 0) Then
                    ReDim oItem(Me.Count - 1)
                    Me.CopyTo(oItem)
                End If
                Return oItem
            End Get
        End Property

        Public ReadOnly Property Description() As Object
            Get
                Dim szMsg As String = Nothing
                For iIdx As Integer = 0 To (Me.Count - 1)
                    With MyBase.Item(iIdx)
                        Dim szMessage As String
                        Dim szCirOpt As String

                        Dim oPinDir As GPIODirectionConstants = GPIODirectionConstants.Output
                        Select Case .Feature
                            ' Pins whose feature is GPIOInput, IRSensor or a value from 19 to 23
                            ' are shown as inputs; every other feature counts as an output.
                            Case GPIOFeatureConstants.GPIOInput, GPIOFeatureConstants.IRSensor, 19 To 23
                                oPinDir = GPIODirectionConstants.Input
                        End Select
                        If (oPinDir = GPIODirectionConstants.Input) Then
                            szMessage = "I"
                            Select Case .CircuitOption
                                Case GPIOCircuitOptionConstants.InputFloating
                                    szCirOpt = "FL"
                                Case Else ' (GPIOCircuitOptionConstants.InputPullUp)
                                    szCirOpt = "PU"
                            End Select
                        Else
                            szMessage = "O"
                            ' For outputs the circuit value equal to InputPullUp is shown as "OD"
                            ' and any other value as "PP".
                            Select Case .CircuitOption
                                Case GPIOCircuitOptionConstants.InputPullUp
                                    szCirOpt = "OD"
                                Case Else ' GPIOCircuitOptionConstants.OutputPushPull
                                    szCirOpt = "PP"
                            End Select
                        End If

                        szMessage &= Format(iIdx, "00")
                        If (.NormalLevel = GPIOStatusConstants.High) Then
                            szMessage &= "H"
                        Else
                            szMessage &= "L"
                        End If
                        szMessage &= Format(CInt(.Feature), "00")
                        szMsg &= "," + szMessage + szCirOpt
                    End With
                Next

                szMsg = Mid(szMsg, 2)
                Return szMsg
            End Get
        End Property
    End Class

    <DebuggerNonUserCode(), _
    DebuggerDisplay("PinNo: {PinNo}, {Status}")> _
    Public Class GPIOStatus
        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Status As GPIOStatusConstants

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bLevel As GPIOStatusConstants)
            Me.PinNo = bPinNo
            Me.Status = bLevel
        End Sub
    End Class
    <DebuggerNonUserCode(), _
    DebuggerDisplay("PinNo: {PinNo}, {Action}")> _
    Public Class GPIOAction
        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Action As GPIOActionConstants

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants)
            Me.PinNo = bPinNo
            Me.Action = bAction
        End Sub
    End Class

    ''' <summary>
    ''' Pin action with a timeout and a normal level; the shorter constructors use a Low normal
    ''' level and a timeout of 0.
    ''' </summary>
    <DebuggerNonUserCode(), _
    DebuggerDisplay("PinNo: {PinNo}, {NormalLevel}, {Action}, {Timeout}")> _
    Public Class GPIOTimeoutAction
        Inherits GPIOAction

        Public ReadOnly Timeout As Integer
        Public ReadOnly NormalLevel As GPIOStatusConstants

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bNormalLevel As GPIOStatusConstants, ByVal bAction As GPIOActionConstants, ByVal iTimeout As Integer)
            MyBase.New(bPinNo, bAction)
            Me.NormalLevel = bNormalLevel
            Me.Timeout = iTimeout
        End Sub

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants, ByVal iTimeout As Integer)
            Me.New(bPinNo, GPIOStatusConstants.Low, bAction, iTimeout)
        End Sub

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants)
            Me.New(bPinNo, GPIOStatusConstants.Low, bAction, 0)
        End Sub
    End Class

    <DebuggerNonUserCode(), _
    DebuggerDisplay("Count: {Count}, Status: {AllStatus}({AllStatusBits}b)")> _
    Public Class GPIOStatusList
        Inherits Generic.List(Of GPIOStatus)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Splits a bit mask into 16 entries, bit n giving the status of pin n, e.g. 5 gives status
        ''' 1 for pins 0 and 2 and 0 for the rest.
        ''' </summary>
        Public Sub New(ByVal iAllStatus As Integer)
            Dim iPinNo As Integer
            For iPinNo = 0 To 15
                Me.Add(New GPIOStatus(iPinNo, (iAllStatus >> iPinNo) And &H1))
            Next
        End Sub

        ''' <summary>
        ''' Copies the list into a new array; an empty list gives a zero-length array here, unlike
        ''' the GPIO config list.
        ''' </summary>
        Public ReadOnly Property Item() As GPIOStatus()
            Get
                Dim oItem(Me.Count - 1) As GPIOStatus
                Me.CopyTo(oItem, 0)
                Return oItem
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the bit mask by shifting each status to its PinNo. Statuses are expected to be
        ''' 0 or 1, since a larger value would set neighbouring bits.
        ''' </summary>
        Public ReadOnly Property AllStatus() As Integer
            Get
                Dim iStatus As Integer = 0
                For iIdx As Integer = 0 To Me.Count - 1
                    With MyBase.Item(iIdx)
                        iStatus = (iStatus Or (CInt(.Status) << .PinNo))
                    End With
                Next
                Return iStatus
            End Get
        End Property

        ''' <summary>
        ''' Writes 16 binary digits with pin 15 first, e.g. 5 gives "0000000000000101"; bits above
        ''' 15 are not shown.
        ''' </summary>
        Public ReadOnly Property AllStatusBits() As String
            Get
                Dim iStatus As Integer = Me.AllStatus()
                Dim bAllStatus As String = ""
                For iPinNo As Integer = 0 To 15
                    bAllStatus = (iStatus And &H1) & bAllStatus
                    iStatus = iStatus >> 1
                Next
                Return bAllStatus
            End Get
        End Property

        ''' <summary>
        ''' Statuses in list order, indexed by position rather than by pin number.
        ''' </summary>
        Public ReadOnly Property Status() As GPIOStatusConstants()
            Get
                Dim bAllStatus(Me.Count - 1) As GPIOStatusConstants
                For i As Integer = 0 To Me.Count - 1
                    bAllStatus(i) = MyBase.Item(i).Status
                Next
                Return bAllStatus
            End Get
        End Property

        ''' <summary>
        ''' Returns High for a pin that is not in the list; if a pin appears more than once, the
        ''' last entry wins because the loop does not stop at the first match.
        ''' </summary>
        Public ReadOnly Property Status(ByVal bPinNo As GPIOPinNoConstants) As GPIOStatusConstants
            Get
                Dim bStatus As GPIOStatusConstants = GPIOStatusConstants.High
                For iIdx As Integer = 0 To Me.Count - 1
                    With MyBase.Item(iIdx)
                        If (.PinNo = bPinNo) Then
                            bStatus = .Status
                        End If
                    End With
                Next
                Return bStatus
            End Get
        End Property

    End Class
#End Region

#Region "Trigger"
    ''' <summary>
    ''' Trigger source configuration, where each set bit of the mask enables the trigger source
    ''' whose ID equals that bit number.
    ''' </summary>
    <DebuggerNonUserCode(), _
      DebuggerDisplay("Trigger: {TriggerID}, Mask: {SourceMask}")> _
    Public Class TriggerSourceConfigInfo
        Public ReadOnly TriggerID As TriggerIDConstants
        Public ReadOnly SourceMask As Integer

        Public Sub New(ByVal bTriggerID As TriggerIDConstants, ByVal iSourceMask As Integer)
            Me.TriggerID = bTriggerID
            Me.SourceMask = iSourceMask
        End Sub

        ''' <summary>
        ''' Tests the bit numbered by the source ID, e.g. a mask of 5 (binary 101) enables sources 0
        ''' and 2.
        ''' </summary>
        Private ReadOnly Property IsTrigger(ByVal bTriggerSource As TriggerSourceIDConstants) As Boolean
            Get
                Return (((Me.SourceMask >> bTriggerSource) And &H1) <> 0)
            End Get
        End Property

        Public ReadOnly Property IsCommandToTrigger() As Boolean
            Get
                Return Me.IsTrigger(TriggerSourceIDConstants.Command)
            End Get
        End Property

        Public ReadOnly Property IsTriggerPinToTrigger() As Boolean
            Get
                Return Me.IsTrigger(TriggerSourceIDConstants.TriggerPin)
            End Get
        End Property

        Public ReadOnly Property IsCoverSensorToTrigger() As Boolean
            Get
                Return Me.IsTrigger(TriggerSourceIDConstants.CoverSensor)
            End Get
        End Property
    End Class

    <DebuggerNonUserCode(), _
      DebuggerDisplay("Trigger: {TriggerID}, Action: {Action}")> _
    Public Class TriggerAction
        Public ReadOnly TriggerID As TriggerIDConstants
        Public ReadOnly Action As TriggerActionConstants

        Public Sub New(ByVal bTriggerID As TriggerIDConstants, ByVal bTriggerAction As TriggerActionConstants)
            Me.TriggerID = bTriggerID
            Me.Action = bTriggerAction
        End Sub
    End Class
#End Region

#Region "Antenna"
    <DebuggerNonUserCode(), _
    DebuggerDisplay("Current: {CurrentAntenna}, MaxAntennas: {MaxAntennas}")> _
    Public Class AntennaInfo
        Public ReadOnly CurrentAntenna As Integer
        Public ReadOnly MaxAntennas As Integer

        Public Sub New(ByVal iCurrentAntenna As Integer, ByVal iMaxAntennas As Integer)
            Me.CurrentAntenna = iCurrentAntenna
            Me.MaxAntennas = iMaxAntennas
        End Sub
    End Class
#End Region

#Region "READ/WRITE"

    ''' <summary>
    ''' Result of a tag read or write: either only an error code, or SUCCESS with the data bytes and
    ''' a TID.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("ErrorCode: {ErrorCode}, TID: {TID}, Data: {Datas}")>
    Public Class TagDataResult
        Public ReadOnly ErrorCode As UM800LErrorCode
        Public ReadOnly Datas As Byte()
        Public ReadOnly TID As String

        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            Me.ErrorCode = iErrorCode
            Me.Datas = Nothing
            Me.TID = Nothing
        End Sub

        Public Sub New(ByVal bDatas As Byte(), ByVal szTID As String)
            Me.ErrorCode = UM800LErrorCode.SUCCESS
            Me.Datas = bDatas
            Me.TID = szTID
        End Sub

        Public ReadOnly Property DataText() As String
            Get
                Dim szData As String = Nothing
                If (Me.Datas IsNot Nothing) Then
                    ' Decodes the raw bytes with the platform's default text encoding; Nothing
                    ' when there is no data.
                    szData = System.Text.Encoding.Default.GetString(Me.Datas)
                End If
                Return szData
            End Get
        End Property

        Public ReadOnly Property DataHex() As String
            Get
                Dim szData As String = Nothing
                If (Me.Datas IsNot Nothing) Then
                    ' Upper-case hex with no separators, e.g. bytes &H0A and &HFF give "0AFF";
                    ' Nothing when there is no data.
                    szData = BitConverter.ToString(Me.Datas).Replace("-", "")
                End If
                Return szData
            End Get
        End Property

        ''' <summary>
        ''' True only when the code is SUCCESS, which is always the case for results built with
        ''' data.
        ''' </summary>
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Return (Me.ErrorCode = UM800LErrorCode.SUCCESS)
            End Get
        End Property

    End Class
#End Region

End Class
