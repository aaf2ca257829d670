''' <summary>
''' Exercises the program's helper library directly, without the main form. It covers the
''' ComboBoxItem and ListValueItem lookups, the NumberFilterBox digit control, the TrackBarEx value
''' stepper, and the Gen2 classes that parse tag replies, build select masks and read password
''' fields. Each test builds its inputs in place and asserts on the results, so the expected values
''' show the rules these helpers keep. Only the NumberFilterBox test shows a form.
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' One member has a Description attribute and one does not, and the values 1 and 5 differ from
    ''' the indexes, so item text, member name, index and value can all be told apart.
    ''' </summary>
    Public Enum Speed
        <Description("Slow speed")> Slow = 1
        Fast = 5
    End Enum

    <Fact>
    Public Sub ComboBoxItemsFromEnumSelectByValueOrDefault()
        Using oBox As New ComboBox()
            ' The third argument picks the initial selection: Fast, the second item, lands at
            ' index 1.
            ComboBoxItem.SetItems(oBox, GetType(Speed), Speed.Fast)
            Assert.Equal({"Slow speed", "Fast"}, oBox.Items.Cast(Of ComboBoxItem).Select(Function(o) o.Text).ToArray())
            Assert.Equal(1, oBox.SelectedIndex)
            ' SelectItemByValue returns an index: value 1 finds Slow at index 0.
            Assert.Equal(0, ComboBoxItem.SelectItemByValue(oBox, 1))
            ' A value no item holds, 99, does not fail: the call returns index 1, and the next
            ' line shows the selected value is then 5 (Fast).
            Assert.Equal(1, ComboBoxItem.SelectItemByValue(oBox, 99))
            Assert.Equal(5, ComboBoxItem.GetCurrentItemValue(oBox))
            ' The initial selection can also be given as the member name: "Slow" lands on index 0.
            ComboBoxItem.SetItems(oBox, GetType(Speed), "Slow")
            Assert.Equal(0, oBox.SelectedIndex)
        End Using
        Dim oList As New List(Of ListValueItem) From {New ListValueItem("a", 1), New ListValueItem("b", 2)}
        ' With 99 absent, FindItem returns the item whose value is the second number, 2, so "b".
        Assert.Equal("b", ListValueItem.FindItem(oList, 99, 2).Text)
        ' Here value 1 is present, so its own index 0 comes back and the second number is not
        ' used.
        Assert.Equal(0, ListValueItem.FindItemIndex(oList, 1, 2))
    End Sub

    <Fact>
    Public Sub NumberFilterBoxSelectsDigitsOnAForm()
        Using oForm As New Form()
            Dim oBox As New NumberFilterBox()
            oForm.Controls.Add(oBox)
            ' The form gives the control a live window before its PictureBox children are checked.
            oForm.Show()
            Assert.All(oBox.Controls.OfType(Of PictureBox)(), Sub(p) Assert.NotNull(p.Image))
            ' MaxLength matches the 20-digit number assigned next.
            oBox.MaxLength = 20
            oBox.Number = "98765432109876543210"
            Dim iChanged As Integer = 0
            ' The handler is attached after Number is set, so only the two selection changes below
            ' are counted.
            AddHandler oBox.OnSelectChanged, Sub() iChanged += 1
            oBox.SelectStart = 3
            oBox.SelectLength = 5
            ' Setting SelectStart and then SelectLength raises OnSelectChanged once, not twice.
            Assert.Equal(1, iChanged)
            Assert.Equal(3, oBox.SelectStart)
            Assert.Equal(5, oBox.SelectLength)
            ' 0 lays out 32 digits.
            oBox.MaxLength = 0
            ' No assert follows: selecting after the 32-digit relayout must simply not throw.
            oBox.SelectStart = 0
        End Using
    End Sub

    <Fact>
    Public Sub TrackBarExStepsThroughSortedDistinctValues()
        Using oTrackBar As New TrackBar()
            Dim oEx As New TrackBarEx(Of Integer)(oTrackBar)
            ' The input is unsorted and repeats 20, and stepping visits 10, 20 and 30 once each.
            oEx.AddRange({30, 10, 20, 20})
            Dim oSeen As New List(Of Integer)
            oEx.MoveFirstValue()
            ' Each value is recorded before moving, so 30 is kept before IsEndOfValues ends the
            ' loop.
            Do
                oSeen.Add(oEx.Value)
                oEx.MoveNextValue()
            Loop Until oEx.IsEndOfValues
            Assert.Equal({10, 20, 30}, oSeen)
            ' 25 is not a held value; assigning it yields 30, the next higher one, not the lower
            ' 20.
            oEx.Value = 25
            Assert.Equal(30, oEx.Value)
        End Using
    End Sub

    <Fact>
    Public Sub EPCInfoFromPCAndEPCReply()
        ' PC 3200: 6 words after the PC, one of them XPC, toggle bit clear (a GS1 EPCglobal tag).
        Dim oInfo As New Gen2.EPCInfo("3200" & "0000" & "E2000011223344556677")
        Assert.Equal("2A00E2000011223344556677", oInfo.EPC)
        Assert.Equal("0000", oInfo.XPC)
        Assert.True(oInfo.IsGS1EPCglobalApplication)
        ' Toggle bit set: the low PC byte is an ISO AFI.
        oInfo = New Gen2.EPCInfo("31A1" & "E20000112233445566778899")
        Assert.False(oInfo.IsGS1EPCglobalApplication)
        Assert.Equal(&HA1, oInfo.AFI)
        ' With only two bytes after the PC, the reply gives no EPC (Nothing) rather than a partial
        ' one.
        Assert.Null(New Gen2.EPCInfo("3000E200").EPC)
    End Sub

    <Fact>
    Public Sub TIDInfoFindsDesignerModelAndSerial()
        ' The four header bytes are followed by eight more, which SerialNumber returns as hex.
        Dim oTID As New Gen2.TIDInfo(New Byte() {&HE2, &H0, &H34, &H12, 1, 2, 3, 4, 5, 6, 7, 8})
        Assert.True(oTID.IsValidTID)
        Assert.Equal("Alien Technology", oTID.Designer)
        Assert.Equal("Higgs-3", oTID.ModelName)
        Assert.Equal("0102030405060708", oTID.SerialNumber)
        ' The security flag is no part of the designer ID.
        oTID = New Gen2.TIDInfo(New Byte() {&HE2, &H40, &H34, &H12})
        Assert.True(oTID.IsSecuritySupported)
        Assert.Equal("Higgs-3", oTID.ModelName)
        ' Three bytes are too few for a valid TID: TID still returns the raw bytes as hex, and
        ' MDID reports -1.
        oTID = New Gen2.TIDInfo(New Byte() {&HE2, &H0, &H34})
        Assert.False(oTID.IsValidTID)
        Assert.Equal("E20034", oTID.TID)
        Assert.Equal(-1, oTID.MDID)
    End Sub

    <Fact>
    Public Sub SelectTagInfoChainsMasks()
        Dim oSelect As New Gen2.SelectTagInfo(New Gen2.SelectMemBankData(Gen2.MemBank.EPC, {&HE2, &H0}),
                                              New Gen2.SelectMemBankData(Gen2.MemBank.TID, {&HE2}))
        ' The first mask sets matching tags to SL/A and others to NSL/B, and the second moves only
        ' non-matches to NSL/B, so a tag keeps SL only if it matches both masks.
        Assert.Equal(Gen2.QuerySelectFlag.Sel, oSelect.SelectFlag)
        Assert.Equal(Gen2.SelectTagAction.Match_To_SL_A_Else_To_NSL_B, oSelect.MemBanks(0).Action)
        ' The EPC-bank mask starts at bit 16, skipping the bank's first 16-bit word; the TID mask
        ' starts at 0. Lengths are in bits: two bytes give 16 and one byte gives 8.
        Assert.Equal(16, oSelect.MemBanks(0).MaskStartBit)
        Assert.Equal(16, oSelect.MemBanks(0).MaskBitLength)
        Assert.Equal(Gen2.SelectTagAction.Not_Match_To_NSL_B, oSelect.MemBanks(1).Action)
        Assert.Equal(0, oSelect.MemBanks(1).MaskStartBit)
        Assert.Equal(8, oSelect.MemBanks(1).MaskBitLength)
    End Sub

    <Fact>
    Public Sub MemBankRangesPasswordsReadOrLocked()
        ' The first list covers words 0-1 and the second covers words 2-3. The asserts show the
        ' second list marks locked words: the access password there reads as LOCKED_PASSWORD
        ' whatever the buffer holds.
        Dim oReserved As New Gen2.MemBankRange(Gen2.MemBank.Reserved, True, 0, 3,
            New List(Of Gen2.MemBankDataInfo) From {New Gen2.MemBankDataInfo(0, 2)},
            New List(Of Gen2.MemBankDataInfo) From {New Gen2.MemBankDataInfo(2, 2)},
            New List(Of Gen2.MemBankDataInfo),
            New Byte() {1, 2, 3, 4, 0, 0, 0, 0})
        ' Only the Reserved bank is supplied; the password properties read nothing from the other
        ' banks.
        Dim oRanges As New Gen2.MemBankRanges(oReserved, Nothing, Nothing, Nothing)
        Assert.Equal("01020304", oRanges.KillPassword)
        Assert.False(oRanges.KillPasswordIsLocked)
        Assert.Equal(Gen2.LOCKED_PASSWORD, oRanges.AccessPassword)
        Assert.True(oRanges.AccessPasswordIsLocked)
        ' Each locked byte prints as two asterisks: the four locked bytes give eight.
        Assert.Equal("01020304********", oReserved.ToHexString())
    End Sub

End Class
