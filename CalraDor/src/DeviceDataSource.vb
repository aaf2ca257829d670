'/*******************************************************************************
' *                                                                             *
' * Device Data Source Object. It handles reading and writing from registers of *
' * the device.                                                                 *
' *   All registers can be read as a series of bytes, a string (with a limited  *
' *   number of characters) and as a single bit.                                *
' *******************************************************************************
' *                                                                             *
' * In order to be displayed the data should be organized in a meaningful way   *
' * so that the software designer can handle system flags.                      *
' *   All system flags will be bits of a few register in the device. So that    *
' *   the software designer will express the bits required by two indexes: The  *
' *   index of the register and the index of the bit in the register.           *
' *   The first index will be an integer equals to the index of the register.   *
' *   The second index will be the index of the bit in the register separated   *
' *   with a decimal point (.). So the index of bit 5 in register 4 will be     *
' *   written like 4.5                                                          *
' *                                                                             *
' *       REGISTERS BUFFER                  INTEGER INDEX  DECIMAL INDEX        *
' *  REGISTER                               REGISTER        BIT                 *
' *  INDEX   B7   B6   B5   B4   B3   B2   B1   B0        B5   B4   B3         *
' *    0    [b]  [b]  [b]  [b]  [b]  [b]  [b]  [b]                              *
' *    1    [b]  [b]  [b]  [b]  [b]  [b]  [b]  [b]         1    1.5  1.4  1.3  *
' *    2    [b]  [b]  [b]  [b]  [b]  [b]  [b]  [b]         2    2.5  2.4  2.3  *
' *    3    [b]  [b]  [b]  [b]  [b]  [b]  [b]  [b]         3    3.5  3.4  3.3  *
' *    4    [b]  [b]  [b]  [b]  [b]  [b]  [b]  [b]                              *
' *    N    [b]  [b]  [b]  [b]  [b]  [b]  [b]  [b]                              *
' *                                                                             *
' * So instead of creating a new structure for every register in memory, a flat *
' * array will be used. Every index of this array will represent the order of   *
' * the register in device. This flat array will be called the registers        *
' * buffer. The register buffer is zero-based.                                  *
' *******************************************************************************
' *  Register Buffer DataSource Events (Useful IF Binding Form Fields)         *
' *                                                                            *
' *  AddHandler SA.OnValueChanged, AddressOf SA_OnValueChanged                 *
' *  RemoveHandler SA.OnValueChanged, AddressOf SA_OnValueChanged              *
' *                                                                            *
' * DEVICE CONTROL FIELDS                                                      *
' * These fields can act as controls for data binding.                         *
' *                                                                            *
' *  DeviceName As String                                                      *
' *  FirmwareIdentity As String                                                *
' *  FirmwareVersion As String                                                 *
' *  ConnectTo As String                                                       *
' *                                                                            *
' ******************************************************************************/

<DebuggerNonUserCode> _
Friend Class DeviceDataSource
    ''' <summary>
    ''' Size used by the constructor, and by the RegisterBufferSize setter whenever it is given zero
    ''' or a negative value.
    ''' </summary>
    Private Const DEFAULT_BUFFER_SIZE As Integer = 256
    ''' <summary>
    ''' These four control values are returned until a setter replaces them. Their setters never
    ''' touch the register buffer or the snapshot.
    ''' </summary>
    Private m_szDeviceName As String = "FL20"
    Private m_szFirmwareIdentity As String = "ROM-TXXXX"
    Private m_szFirmwareVersion As String = "V1.0R0"
    Private m_szConnectTo As String = "COM1"
    ''' <summary>
    ''' Indexed by bit number 0 to 7 to isolate one bit. DoubleToByteBit masks every bit index with
    ''' 7, so lookups in this table and in NOT_BIT_MASK never leave the array.
    ''' </summary>
    Private Shared ReadOnly BIT_MASKS() As Byte = New Byte() {&H1, &H2, _
        &H4, &H8, &H10, &H20, &H40, &H80}
    ''' <summary>
    ''' Each entry is the complement of the matching BIT_MASKS entry. ANDing a register with it
    ''' clears that one bit and keeps the other seven.
    ''' </summary>
    Private Shared ReadOnly NOT_BIT_MASK() As Byte = New Byte() {&HFE _
        , &HFD, &HFB, &HF7, &HEF, &HDF, &HBF, &H7F}
    ''' <summary>
    ''' The register buffer itself. Its length is always a multiple of 16 once sized through
    ''' RegisterBufferSize, and every byte not yet written holds &amp;HFF.
    ''' </summary>
    Private m_bRegisters() As Byte
    ''' <summary>
    ''' Copy made by TakeSnapshot. The IsValueChanged properties compare the register buffer against
    ''' it, and through them it decides whether register writes raise OnValueChanged.
    ''' </summary>
    Private m_bSnapshotBuffer() As Byte

    ''' <summary>
    ''' Setters of the control fields always raise this event. Register writes raise it only while
    ''' the whole buffer differs from the snapshot, so after one real change every later write keeps
    ''' raising it until TakeSnapshot is called again.
    ''' </summary>
    Public Event OnValueChanged(ByVal sender As Object)

    ''' <summary>
    ''' The order matters: the buffer must exist (256 bytes of &amp;HFF) before the snapshot copies
    ''' it, so IsValueChanged starts out False.
    ''' </summary>
    Public Sub New()
        Me.RegisterBufferSize = DEFAULT_BUFFER_SIZE
        Me.TakeSnapshot()
    End Sub

    ''' <summary>
    ''' This starts at True and becomes False only when both buffers exist with equal lengths. For
    ''' example, growing the buffer from 256 to 272 bytes without a new snapshot reports a change
    ''' even if no byte differs.
    ''' </summary>
    Public ReadOnly Property IsValueChanged() As Boolean
        Get
            Dim bResult As Boolean = True
            If Me.m_bRegisters IsNot Nothing AndAlso Me.m_bSnapshotBuffer IsNot Nothing Then
                Dim nLength As Integer = Me.m_bRegisters.Length
                If nLength = Me.m_bSnapshotBuffer.Length Then
                    bResult = False
                    For i As Integer = 0 To nLength - 1

                        If Me.m_bRegisters(i) <> Me.m_bSnapshotBuffer(i) Then
                            bResult = True
                            Exit For
                        End If

                    Next
                End If
            End If
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' This falls back to True in the same way as the whole-buffer check. When the buffers are
    ''' comparable, an index outside the buffer yields False rather than an error.
    ''' </summary>
    Public ReadOnly Property IsValueChanged(ByVal iRegister As Integer) As Boolean
        Get
            Dim bResult As Boolean = True
            If Me.m_bRegisters IsNot Nothing AndAlso Me.m_bSnapshotBuffer IsNot Nothing Then
                Dim nLength As Integer = Me.m_bRegisters.Length
                If nLength = Me.m_bSnapshotBuffer.Length Then
                    bResult = False
                    If iRegister >= 0 AndAlso iRegister <= nLength - 1 AndAlso _
                            Me.m_bRegisters(iRegister) <> Me.m_bSnapshotBuffer(iRegister) Then
                        bResult = True
                    End If
                End If
            End If
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' A forced call skips the snapshot comparison. Any exception thrown by a handler is swallowed
    ''' here, so a failing subscriber never aborts the write that triggered it.
    ''' </summary>
    Private Sub FireOnValueChanged(ByVal bIsForce As Boolean)
        Try
            Dim bFire As Boolean = True
            If bIsForce = False Then bFire = Me.IsValueChanged
            If bFire Then
                RaiseEvent OnValueChanged(Me)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The default form used by register writes; it raises the event only when IsValueChanged
    ''' reports a difference.
    ''' </summary>
    Private Sub FireOnValueChanged()
        Me.FireOnValueChanged(False)
    End Sub

    ''' <summary>
    ''' Call this after loading or saving the device data to mark the current contents as unchanged.
    ''' A missing or empty register buffer clears the snapshot, and IsValueChanged then reports
    ''' True.
    ''' </summary>
    Public Sub TakeSnapshot()
        Dim nLength As Integer = -1
        If Me.m_bRegisters IsNot Nothing Then nLength = Me.m_bRegisters.Length
        If nLength > 0 Then
            ReDim Me.m_bSnapshotBuffer(nLength - 1)
            Array.Copy(Me.m_bRegisters, Me.m_bSnapshotBuffer, nLength)
        Else
            Me.m_bSnapshotBuffer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns a clone, so callers cannot alter the baseline that IsValueChanged compares against.
    ''' </summary>
    Public ReadOnly Property SnapshotBuffer() As Byte()
        Get
            Return CType(Me.m_bSnapshotBuffer.Clone, Byte())
        End Get
    End Property

    ''' <summary>
    ''' The length is clipped so the fill stays inside the buffer. For example, offset 250 with
    ''' length 16 on a 256-byte buffer becomes length 6 and fills indices 250 to 255. A Nothing
    ''' buffer is ignored.
    ''' </summary>
    Private Shared Sub fillValueToBytes(ByVal bValue As Byte, _
                                                  ByVal bBuffer() As Byte, _
                                                  ByVal iOffset As Integer, _
                                                  ByVal iLength As Integer)
        If bBuffer IsNot Nothing Then
            Dim i As Integer
            Dim nLength As Integer = bBuffer.Length
            If iOffset + iLength > nLength Then iLength = nLength - iOffset
            nLength = iOffset + iLength - 1

            For i = iOffset To nLength
                bBuffer(i) = bValue
            Next i

        End If
    End Sub

    ''' <summary>
    ''' The getter returns 0 while no buffer has been allocated.
    ''' </summary>
    Public Property RegisterBufferSize() As Integer
        Get
            Dim nLength As Integer = 0
            If Me.m_bRegisters IsNot Nothing Then
                nLength = Me.m_bRegisters.Length
            End If
            Return nLength
        End Get
        Set(ByVal value As Integer)
            If value <= 0 Then
                value = DEFAULT_BUFFER_SIZE
            Else
                ' Since And binds more loosely than minus, this is (value + 15) And &H7FFFFFF0,
                ' which rounds up to a multiple of 16. For example, 20 becomes 35 And ...F0, which
                ' is 32, while 16 stays 16.
                value = (value + 15) And Integer.MaxValue - 15
            End If
            ' On first allocation every register is filled with &HFF, the value that Register
            ' returns for unknown indices and that RegisterString treats as a terminator.
            If Me.m_bRegisters Is Nothing Then
                ReDim Me.m_bRegisters(value - 1)
                fillValueToBytes(&HFF, Me.m_bRegisters, 0, value)
            Else
                Dim nLength As Integer = Me.m_bRegisters.Length
                ' ReDim Preserve keeps existing bytes and truncates when shrinking; only the newly
                ' added tail is filled with &HFF. Resizing neither raises the event nor refreshes
                ' the snapshot.
                ReDim Preserve Me.m_bRegisters(value - 1)
                If nLength < value Then
                    fillValueToBytes(&HFF, Me.m_bRegisters, nLength, value - nLength)
                End If
            End If

        End Set
    End Property
    '''''''''''''''
    ' REGISTER BUFFER
    ''''''''''''''''
    Public Property RegisterBuffer() As Byte()
        Get
            ' Returns a clone, so edits to the result do not reach the registers without going
            ' through the setter.
            Return CType(Me.m_bRegisters.Clone, Byte())
        End Get
        Set(ByVal value As Byte())
            If value IsNot Nothing Then
                ' The buffer only grows here, rounded up to 16. A shorter array overwrites just
                ' the leading registers and leaves the rest as they were. For example, 300 bytes
                ' grows the buffer to 304, and registers 300 to 303 stay &HFF.
                If Me.m_bRegisters Is Nothing OrElse value.Length > Me.m_bRegisters.Length Then
                    Me.RegisterBufferSize = value.Length
                End If
                Array.Copy(value, Me.m_bRegisters, value.Length)
                ' Not forced, so loading bytes equal to the snapshot raises nothing.
                Me.FireOnValueChanged()
            End If
        End Set
    End Property

    Public Property RegisterBufferHex() As String
        Get
            Dim szResult As String = Nothing
            If Me.m_bRegisters IsNot Nothing Then
                ' BitConverter writes two uppercase hex digits per byte separated by dashes;
                ' removing the dashes gives a string that the setter below can parse back.
                szResult = BitConverter.ToString(Me.m_bRegisters).Replace("-", "")
            End If
            Return szResult
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                ' This rounds up to cover an odd trailing digit: 5 characters give 3 bytes.
                Dim nLength As Integer = (value.Length + 1) >> 1
                Dim bBuffer(nLength - 1) As Byte
                nLength = 0
                ' Mid is 1-based, and a lone last character is parsed by itself, so "ABC" becomes
                ' &HAB, &H0C.
                For i As Integer = 1 To value.Length Step 2
                    ' Parsing stops at the first pair that is not hex, keeping only the bytes
                    ' decoded before it.
                    If Not Byte.TryParse(Mid(value, i, 2), System.Globalization.NumberStyles.HexNumber, Nothing, bBuffer(nLength)) Then
                        Exit For
                    End If

                    nLength += 1
                Next
                ' The buffer is trimmed to the decoded count, so the RegisterBuffer setter
                ' overwrites only that many leading registers.
                If nLength <> bBuffer.Length Then
                    ReDim Preserve bBuffer(nLength - 1)
                End If
                Me.RegisterBuffer = bBuffer
            End If
        End Set
    End Property

    '''''''''''''''''
    ' CONTROL FIELDS
    '''''''''''''''''
    Public Property DeviceName() As String
        Get
            Return m_szDeviceName
        End Get
        Set(ByVal value As String)
            ' The event is forced because nothing in the register buffer changed for
            ' IsValueChanged to detect, and it is raised even when the new value equals the old
            ' one. The other three control setters do the same.
            Me.m_szDeviceName = value
            Me.FireOnValueChanged(True)
        End Set
    End Property

    Public Property FirmwareIdentity() As String
        Get
            Return m_szFirmwareIdentity
        End Get
        Set(ByVal value As String)
            Me.m_szFirmwareIdentity = value
            Me.FireOnValueChanged(True)
        End Set
    End Property

    Public Property FirmwareVersion() As String
        Get
            Return m_szFirmwareVersion
        End Get
        Set(ByVal value As String)
            Me.m_szFirmwareVersion = value
            Me.FireOnValueChanged(True)
        End Set
    End Property

    Public Property ConnectTo() As String
        Get
            Return m_szConnectTo
        End Get
        Set(ByVal value As String)
            Me.m_szConnectTo = value
            Me.FireOnValueChanged(True)
        End Set
    End Property

    ''''''''''''''''
    ' BIT CONVERTER
    ''''''''''''''''
    Private Sub DoubleToByteBit(ByRef dblValue As Double, _
                                ByRef iByte As Integer, _
                                ByRef iBit As Integer)
        ' Int floors the value, so the whole part is the register index. For a negative value it
        ' floors toward minus infinity, giving a negative index that later array access rejects.
        Dim dblWholePart As Double = Int(dblValue)
        iByte = CInt(dblWholePart)
        If dblWholePart = dblValue Then
            iBit = 0
        Else
            ' Only the first decimal digit counts. Adding 0.09 absorbs binary error: 4.3 may store
            ' a fraction of 0.2999..., which becomes 3.899... and yields bit 3. Digits 8 and 9
            ' wrap to bits 0 and 1 through And 7.
            iBit = CInt(Int((dblValue - dblWholePart + 0.09) * 10)) And 7
        End If
    End Sub

    ''''''''
    ' BYTES
    ''''''''
    Public Property Register(ByVal Index As Integer) As Byte
        Get
            Dim bResult As Byte
            Try
                ' An index outside the buffer reads as 255, the same as an unwritten register. The
                ' Try only guards against the buffer being Nothing.
                If Index >= 0 AndAlso Index < Me.m_bRegisters.Length Then
                    bResult = Me.m_bRegisters(Index)
                Else
                    bResult = 255
                End If
            Catch ex As Exception
            End Try
            Return bResult
        End Get
        Set(ByVal bValue As Byte)
            Try
                ' Writes outside the buffer are silently ignored and raise no event.
                If Index >= 0 AndAlso Index < Me.m_bRegisters.Length Then
                    Me.m_bRegisters(Index) = bValue
                    Me.FireOnValueChanged()
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    '''''''''
    ' BIT
    '''''''''
    Public Property RegisterBit(ByVal Index As Double) As Byte
        Get
            Dim bResult As Byte = 0
            Dim byteIndex, bitIndex As Integer
            Try
                ' A register index outside the buffer throws in the next line; the exception is
                ' swallowed and the getter returns 0.
                Me.DoubleToByteBit(Index, byteIndex, bitIndex)
                If (Me.m_bRegisters(byteIndex) And BIT_MASKS(bitIndex)) <> 0 Then
                    bResult = 1
                End If
            Catch ex As Exception
            End Try
            Return bResult
        End Get
        Set(ByVal bValue As Byte)
            Dim byteIndex, bitIndex As Integer
            Try
                Me.DoubleToByteBit(Index, byteIndex, bitIndex)
                ' Only exactly 1 sets the bit. Any other byte, such as 2, clears it.
                If bValue = 1 Then
                    Me.m_bRegisters(byteIndex) = Me.m_bRegisters(byteIndex) Or BIT_MASKS(bitIndex)
                Else
                    Me.m_bRegisters(byteIndex) = Me.m_bRegisters(byteIndex) And NOT_BIT_MASK(bitIndex)
                End If
                ' This is raised even when the bit already had this value, so long as the buffer
                ' as a whole differs from the snapshot.
                Me.FireOnValueChanged()
            Catch ex As Exception
            End Try
        End Set
    End Property

    '''''''''
    ' BOOLEAN
    '''''''''
    Public Property RegisterBoolean(ByVal Index As Double) As Boolean
        Get
            Dim bResult As Boolean = False
            Dim byteIndex, bitIndex As Integer
            Try
                ' Same decoding and error handling as RegisterBit, but typed as Boolean for
                ' binding to check boxes. An invalid index reads as False, and writes to it are
                ' dropped.
                Me.DoubleToByteBit(Index, byteIndex, bitIndex)
                If (Me.m_bRegisters(byteIndex) And BIT_MASKS(bitIndex)) <> 0 Then
                    bResult = True
                End If
            Catch ex As Exception
            End Try
            Return bResult
        End Get
        Set(ByVal bValue As Boolean)
            Dim byteIndex, bitIndex As Integer
            Try
                Me.DoubleToByteBit(Index, byteIndex, bitIndex)
                If bValue Then
                    Me.m_bRegisters(byteIndex) = Me.m_bRegisters(byteIndex) Or BIT_MASKS(bitIndex)
                Else
                    Me.m_bRegisters(byteIndex) = Me.m_bRegisters(byteIndex) And NOT_BIT_MASK(bitIndex)
                End If
                Me.FireOnValueChanged()
            Catch ex As Exception
            End Try
        End Set
    End Property

    '''''''''
    ' BYTES
    '''''''''
    Public Property RegisterBytes(ByVal Index As Integer, ByVal Count As Integer) As Byte()
        Get
            ' The result always has Count elements. Positions past the end of the buffer stay 0,
            ' not &HFF. For example, Index 250 with Count 10 on 256 registers copies 6 bytes and
            ' leaves 4 zeros.
            Dim bResult(Count - 1) As Byte
            Try
                If Index + Count > Me.m_bRegisters.Length Then
                    Count = Me.m_bRegisters.Length - Index
                    If Count < 0 Then Count = 0
                End If
                If Count > 0 Then
                    Array.Copy(Me.m_bRegisters, Index, bResult, 0, Count)
                End If
            Catch ex As Exception
            End Try
            Return bResult
        End Get
        Set(ByVal bValues() As Byte)
            Try
                ' The write is clipped to the end of the buffer in the same way as the read.
                If Index + Count > Me.m_bRegisters.Length Then
                    Count = Me.m_bRegisters.Length - Index
                    If Count < 0 Then Count = 0
                End If
                If Count > 0 Then

                    ' bValues is a local reference, so the padded copy does not affect the
                    ' caller's array. The padding zeros are written into the registers, so writing
                    ' 2 bytes with Count 4 zeroes the last two registers.
                    If bValues.Length < Count Then
                        ReDim Preserve bValues(Count - 1)
                    End If
                    Array.Copy(bValues, 0, Me.m_bRegisters, Index, Count)
                    Me.FireOnValueChanged()
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Bit-addressed block: Index is register.bit, and Count is whole bytes plus extra bits in its
    ''' decimal digit. For example, Count 1.3 means 11 bits. The bits are returned packed from bit 0
    ''' of the first result byte.
    ''' </summary>
    Public Property RegisterBytes(ByVal Index As Double, _
                                  ByVal Count As Double) As Byte()
        Get
            ' New Index
            Dim byteIndex, bitIndex As Integer
            ' Length in bytes and bits
            Dim byteCount, bitCount As Integer
            Dim bResult() As Byte = Nothing

            Me.DoubleToByteBit(Index, byteIndex, bitIndex)
            Me.DoubleToByteBit(Count, byteCount, bitCount)
            ' On the aligned path this is a plain copy. A Count of 0 returns Nothing, and an
            ' out-of-range block leaves the result all zeros.
            If bitIndex = 0 AndAlso bitCount = 0 Then
                If byteCount > 0 Then
                    ReDim bResult(byteCount - 1)
                    Try
                        Array.Copy(Me.m_bRegisters, byteIndex, bResult, 0, byteCount)
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' Byte count
                If bitCount = 0 Then
                    ReDim bResult(byteCount - 1)
                Else
                    ReDim bResult(byteCount)
                End If
                ' MSB in bits
                Dim MSB As Integer
                ' Total BitCount
                Dim totalBitCount As Integer = (byteCount << 3) + bitCount
                ' Masks
                Dim LSBMask, MSBMask As Byte
                ' New Index
                Dim newIndex As Integer
                ' Counters
                Dim i As Integer
                ' MSB is the number of bits from bitIndex to the top of the first register.
                ' LSBMask covers the bits below bitIndex, and MSBMask covers bitIndex and above.
                MSB = 8 - bitIndex
                LSBMask = CByte(1 << bitIndex) - 1
                MSBMask = CByte(&HFF) - LSBMask
                newIndex = byteIndex
                ' The start is byte-aligned but the count has extra bits, so whole registers are
                ' copied and only the last is masked. For example, Index 2.0 with Count 1.3 gives
                ' register 2, then register 3 And &H07.
                If bitIndex = 0 Then
                    For i = 0 To bResult.Length - 1
                        Try
                            If totalBitCount > 7 Then
                                bResult(i) = Me.m_bRegisters(newIndex)
                                totalBitCount -= 8
                                newIndex += 1

                            ElseIf totalBitCount > 0 Then
                                LSBMask = CByte(1 << totalBitCount) - 1
                                bResult(i) = CByte(Me.m_bRegisters(newIndex) And LSBMask)
                            Else
                                Exit For
                            End If
                        Catch ex As Exception
                            Exit For
                        End Try
                    Next
                Else
                    ' Each result byte takes the top MSB bits of one register, shifted down to bit
                    ' 0, then fills its upper bitIndex bits from the low bits of the next
                    ' register. For example, Index 4.5 with Count 0.6 gives register 4 bits 5 to 7
                    ' in result bits 0 to 2, and register 5 bits 0 to 2 in result bits 3 to 5.
                    For i = 0 To bResult.Length - 1
                        Try
                            If totalBitCount < MSB Then
                                ' Fewer bits remain than the first register can supply, so only
                                ' totalBitCount bits starting at bitIndex are taken.
                                MSBMask = CByte((1 << totalBitCount) - 1) << bitIndex
                                bResult(i) = CByte(((Me.m_bRegisters(newIndex) And MSBMask) >> (bitIndex And 7)))
                                totalBitCount = 0
                            Else
                                bResult(i) = CByte(Me.m_bRegisters(newIndex) >> (bitIndex And 7))
                                totalBitCount -= MSB
                            End If
                            newIndex += 1
                            If totalBitCount > 0 Then
                                ' This is the last partial piece from the next register, limited
                                ' to the bits still owed.
                                If totalBitCount < bitIndex Then
                                    LSBMask = CByte((1 << totalBitCount) - 1)
                                    bResult(i) = CByte(bResult(i) Or CByte((Me.m_bRegisters(newIndex) And LSBMask) << (MSB And 7)))
                                    totalBitCount = 0
                                Else
                                    bResult(i) = CByte(bResult(i) Or CByte(Me.m_bRegisters(newIndex) << (MSB And 7)))
                                    totalBitCount -= bitIndex
                                End If
                            End If
                        Catch ex As Exception
                            ' Reading past the end of the buffer stops the loop, and any result
                            ' bytes not yet filled stay 0.
                            Exit For
                        End Try
                    Next
                End If
            End If
            Return bResult
        End Get
        Set(ByVal bValues() As Byte)
            Dim byteIndex, bitIndex As Integer
            ' Length in bytes and bits
            Dim byteCount, bitCount As Integer
            Dim changed As Boolean = False

            Me.DoubleToByteBit(Index, byteIndex, bitIndex)
            Me.DoubleToByteBit(Count, byteCount, bitCount)
            ' The aligned path compares before copying, so the event can fire only when some byte
            ' actually differs. An out-of-range block throws during the compare or in Array.Copy's
            ' bounds check before anything is written, and the error is swallowed.
            If bitIndex = 0 AndAlso bitCount = 0 Then
                If byteCount > 0 Then
                    Try
                        ' A short value array is padded with zeros, and those zeros are written
                        ' like data.
                        If bValues.Length < byteCount Then
                            ReDim Preserve bValues(byteCount - 1)
                        End If
                        For i As Integer = 0 To byteCount - 1
                            If bValues(i) <> Me.m_bRegisters(byteIndex + i) Then
                                changed = True
                                Exit For
                            End If
                        Next

                        Array.Copy(bValues, 0, Me.m_bRegisters, byteIndex, byteCount)
                        If changed Then
                            Me.FireOnValueChanged()
                        End If

                    Catch ex As Exception
                    End Try
                End If
            Else

                Dim LSBMask, MSBMask As Byte
                Dim MSB As Integer
                Dim totalBitCount As Integer = (byteCount << 3) + bitCount
                Dim newIndex As Integer
                Dim i As Integer
                Dim bNewValue As Byte

                MSB = 8 - bitIndex
                LSBMask = CByte(1 << bitIndex) - 1
                MSBMask = CByte(&HFF) - LSBMask
                newIndex = byteIndex
                ' Aligned start with a bit remainder: whole bytes are stored directly, and in the
                ' last register only the low totalBitCount bits are replaced. For example, Count
                ' 0.3 writing &HFF over &H00 yields &H07. MSB is 8 here, so MSB And 7 makes that
                ' shift zero.
                If bitIndex = 0 Then
                    ' Unlike the aligned path, this loop is bounded by bValues, so a value array
                    ' that is too short ends the write early and leaves the remaining bits
                    ' untouched.
                    For i = 0 To bValues.Length - 1
                        Try
                            If totalBitCount > 7 Then
                                If Me.m_bRegisters(newIndex) <> bValues(i) Then
                                    changed = True
                                End If
                                Me.m_bRegisters(newIndex) = bValues(i)
                                totalBitCount -= 8
                                newIndex += 1

                            ElseIf totalBitCount > 0 Then
                                LSBMask = CByte(1 << totalBitCount) - 1
                                MSBMask = CByte(&HFF) - LSBMask
                                bNewValue = CByte((Me.m_bRegisters(newIndex) And MSBMask) Or (CByte(bValues(i) >> (MSB And 7)) And LSBMask))
                                If Me.m_bRegisters(newIndex) <> bNewValue Then
                                    changed = True
                                End If

                                Me.m_bRegisters(newIndex) = bNewValue
                                totalBitCount = 0
                            Else
                                Exit For
                            End If
                        Catch ex As Exception
                            Exit For
                        End Try
                    Next
                Else
                    ' This mirrors the unaligned read. Each value byte's low MSB bits land at
                    ' bitIndex and above in one register, where the initial LSBMask preserves the
                    ' bits below, and its high bitIndex bits land in the low bits of the next
                    ' register. For example, Index 4.5 with Count 0.6 and value &H3F sets register
                    ' 4 bits 5 to 7 and register 5 bits 0 to 2.
                    For i = 0 To bValues.Length - 1
                        If totalBitCount <= 0 Then Exit For
                        Try
                            If totalBitCount < MSB Then
                                ' In the final partial piece the masks are rebuilt to cover just
                                ' totalBitCount bits at bitIndex. The loop then ends, so the
                                ' reassigned masks never reach a later iteration.
                                MSBMask = CByte((1 << totalBitCount) - 1) << bitIndex
                                LSBMask = CByte(&HFF) - MSBMask
                                bNewValue = CByte((Me.m_bRegisters(newIndex) And LSBMask) Or (CByte(bValues(i) << (bitIndex And 7)) And MSBMask))
                                If Me.m_bRegisters(newIndex) <> bNewValue Then
                                    changed = True
                                End If
                                Me.m_bRegisters(newIndex) = bNewValue
                                totalBitCount = 0
                            Else
                                bNewValue = CByte((Me.m_bRegisters(newIndex) And LSBMask) Or CByte(bValues(i) << (bitIndex And 7)))
                                If Me.m_bRegisters(newIndex) <> bNewValue Then
                                    changed = True
                                End If
                                Me.m_bRegisters(newIndex) = bNewValue
                                totalBitCount -= MSB
                            End If
                            newIndex += 1
                            If totalBitCount > 0 Then
                                ' Since And binds tighter than Or, only the value's top bits pass
                                ' through LSBMask, and the register's upper bits survive through
                                ' MSBMask.
                                If totalBitCount < bitIndex Then
                                    LSBMask = CByte((1 << totalBitCount) - 1)
                                    MSBMask = CByte(&HFF) - LSBMask
                                    bNewValue = CByte((Me.m_bRegisters(newIndex) And MSBMask) Or CByte(bValues(i) >> (MSB And 7)) And LSBMask)
                                    If Me.m_bRegisters(newIndex) <> bNewValue Then changed = True
                                    Me.m_bRegisters(newIndex) = bNewValue
                                    totalBitCount = 0
                                Else
                                    bNewValue = CByte((Me.m_bRegisters(newIndex) And MSBMask) Or CByte(bValues(i) >> (MSB And 7)))
                                    If Me.m_bRegisters(newIndex) <> bNewValue Then changed = True
                                    Me.m_bRegisters(newIndex) = bNewValue
                                    totalBitCount -= bitIndex
                                End If
                            End If
                        Catch ex As Exception
                            Exit For
                        End Try
                    Next
                End If
                ' The event is considered only if at least one register byte actually changed
                ' value.
                If changed Then
                    Me.FireOnValueChanged()
                End If
            End If
        End Set
    End Property

    Public Property RegisterByte(ByVal Index As Integer) As Byte
        Get
            ' Integer-index alias of Register, with the same 255 for out-of-range reads.
            Return Me.Register(Index)
        End Get
        Set(ByVal bValue As Byte)
            Me.Register(Index) = bValue
        End Set
    End Property

    Public Property RegisterByte(ByVal Index As Double, _
            Optional ByVal Count As Double = 1) As Byte
        Get
            ' With the default Count of 1 this reads one byte starting at any bit; a Count such as
            ' 0.4 reads just 4 bits. An empty or Nothing result reads as 0 through the swallowed
            ' exception.
            Dim bResult() As Byte = Me.RegisterBytes(Index, Count)
            Dim bValue As Byte
            Try
                bValue = bResult(0)
                bResult = Nothing
            Catch ex As Exception
            End Try
            Return bValue
        End Get
        Set(ByVal bValue As Byte)
            Dim bBuff(0) As Byte
            bBuff(0) = bValue
            ' Only one value byte is supplied, so a Count wider than one byte writes fewer bits on
            ' the unaligned paths and writes zero padding on the aligned path.
            Me.RegisterBytes(Index, Count) = bBuff
            bBuff = Nothing
        End Set
    End Property

    ''''''''''
    ' INTEGER
    ''''''''''
    Public Property RegisterUShort(ByVal Index As Integer, _
            Optional ByVal Count As Integer = 2) As UShort
        Get
            ' The bytes are decoded in BitConverter's machine byte order, which on little-endian
            ' systems makes the register at Index the low byte. With Count 1 the high byte is
            ' padded with 0, and beyond 2 only the first two bytes count.
            Dim bBytes() As Byte = Me.RegisterBytes(Index, Count)
            Dim iResult As Integer
            Try
                If bBytes.Length < 2 Then
                    ReDim Preserve bBytes(1)
                End If
                iResult = BitConverter.ToUInt16(bBytes, 0)
                bBytes = Nothing
            Catch ex As Exception
            End Try
            Return CUShort(iResult)
        End Get
        Set(ByVal nValue As UShort)
            ' GetBytes yields 2 bytes. A larger Count writes zero padding into the following
            ' registers, and Count 1 writes only the first byte.
            Dim bBytes() As Byte = BitConverter.GetBytes(nValue)
            Me.RegisterBytes(Index, Count) = bBytes
            bBytes = Nothing
        End Set
    End Property

    Public Property RegisterUShort(ByVal Index As Double, _
            Optional ByVal Count As Double = 2) As UShort
        Get
            ' Bit-addressed form. For example, Count 1.4 reads 12 bits into the low bits of the
            ' result. A Count of 0 makes RegisterBytes return Nothing, which throws here and reads
            ' as 0.
            Dim bBytes() As Byte = Me.RegisterBytes(Index, Count)
            Dim iResult As Integer
            Try
                If bBytes.Length < 2 Then
                    ReDim Preserve bBytes(1)
                End If
                iResult = BitConverter.ToUInt16(bBytes, 0)
                bBytes = Nothing
            Catch ex As Exception
            End Try
            Return CUShort(iResult)
        End Get
        Set(ByVal nValue As UShort)
            ' The 2 bytes from GetBytes are spread over the bit range, so only as many bits as
            ' Count names are stored.
            Dim bBytes() As Byte = BitConverter.GetBytes(nValue)
            Me.RegisterBytes(Index, Count) = bBytes
            bBytes = Nothing
        End Set
    End Property

    Public Property RegisterInteger(ByVal Index As Integer, _
            Optional ByVal Count As Integer = 4) As Integer
        Get
            ' As with RegisterUShort, but for 4 bytes decoded as a signed Int32. A shorter Count
            ' zero-fills the upper bytes, so the value is never sign-extended.
            Dim bBytes() As Byte = Me.RegisterBytes(Index, Count)
            Dim iResult As Integer
            Try
                If bBytes.Length < 4 Then
                    ReDim Preserve bBytes(3)
                End If
                iResult = BitConverter.ToInt32(bBytes, 0)
                bBytes = Nothing
            Catch ex As Exception
            End Try
            Return iResult
        End Get
        Set(ByVal iValue As Integer)
            ' The 4 bytes from GetBytes are written in BitConverter's byte order; Count decides
            ' how many of them reach the registers.
            Dim bBytes() As Byte = BitConverter.GetBytes(iValue)
            Me.RegisterBytes(Index, Count) = bBytes
            bBytes = Nothing
        End Set
    End Property

    Public Property RegisterInteger(ByVal Index As Double, _
            Optional ByVal Count As Double = 4) As Integer
        Get
            ' Bit-addressed Int32 read. A Count under 4 bytes leaves the upper bits 0, and a
            ' failed read returns 0.
            Dim bBytes() As Byte = Me.RegisterBytes(Index, Count)
            Dim iResult As Integer
            Try
                If bBytes.Length < 4 Then
                    ReDim Preserve bBytes(3)
                End If
                iResult = BitConverter.ToInt32(bBytes, 0)
                bBytes = Nothing
            Catch ex As Exception
            End Try
            Return iResult
        End Get
        Set(ByVal iValue As Integer)
            ' Only the bits covered by Count are written; the rest of the 4 value bytes are
            ' ignored.
            Dim bBytes() As Byte = BitConverter.GetBytes(iValue)
            Me.RegisterBytes(Index, Count) = bBytes
            bBytes = Nothing
        End Set
    End Property

    '''''''
    ' STRING
    '''''''
    Public Property RegisterString(ByVal Index As Integer, _
                                   ByVal Count As Integer, _
                                   Optional ByVal bIsNullString As Boolean = True) As String
        Get
            Dim bBytes() As Byte = Nothing
            Dim szResult As String = Nothing
            Try
                ' Exactly Count bytes are copied. An out-of-range block throws, and the getter
                ' returns Nothing.
                ReDim bBytes(Count - 1)
                Array.Copy(Me.m_bRegisters, Index, bBytes, 0, Count)
                Dim bLength, iPos As Integer

                bLength = bBytes.Length
                ' With bIsNullString the text ends at the first 0 or &HFF byte, so unwritten
                ' registers read as the end of the string.
                If bIsNullString Then
                    For iPos = 0 To Count - 1
                        If bBytes(iPos) = &HFF OrElse _
                            bBytes(iPos) = 0 Then
                            bLength = iPos
                            Exit For
                        End If
                    Next
                End If
                ' An empty result is Nothing, not an empty string. Bytes are decoded with the
                ' platform's default encoding.
                If bLength > 0 Then
                    szResult = System.Text.Encoding.Default().GetString(bBytes, 0, bLength)
                End If
                bBytes = Nothing
            Catch ex As Exception
            End Try
            Return szResult
        End Get
        Set(ByVal szValue As String)
            Dim bBytes() As Byte = Nothing
            Try
                ' A Nothing string makes GetBytes throw, which is swallowed, so nothing is written
                ' and no event is raised.
                bBytes = System.Text.Encoding.Default().GetBytes(szValue)
                Dim i, bLength As Integer

                bLength = bBytes.Length
                ' A short string is padded to Count. With bIsNullString the padding becomes &HFF;
                ' otherwise it stays 0 from ReDim Preserve. For example, Count 8 with "AB" gives
                ' 41 42 FF FF FF FF FF FF.
                If bLength < Count Then
                    ReDim Preserve bBytes(Count - 1)
                End If
                If bIsNullString Then
                    For i = bLength To Count - 1
                        bBytes(i) = &HFF
                    Next
                End If
                ' Only Count bytes are stored, so a longer encoded string is cut at Count bytes.
                Array.Copy(bBytes, 0, Me.m_bRegisters, Index, Count)
                Me.FireOnValueChanged()

                bBytes = Nothing
            Catch ex As Exception
            End Try

        End Set
    End Property

    Public Property RegisterString(ByVal Index As Double, _
                                   ByVal Count As Double, _
                                   Optional ByVal bIsNullString As Boolean = True) As String
        Get
            Dim bBytes() As Byte = Nothing
            Dim szResult As String = Nothing
            Try
                ' Bit-addressed variant: the bytes come from the bit-level RegisterBytes, so a
                ' string may start at any bit. If that read returns Nothing, the exception makes
                ' the result Nothing.
                bBytes = Me.RegisterBytes(Index, Count)
                Dim i, bLength As Integer

                bLength = bBytes.Length
                If bIsNullString Then
                    For i = 0 To bBytes.Length - 1
                        If bBytes(i) = &HFF OrElse _
                            bBytes(i) = 0 Then
                            bLength = i
                            Exit For
                        End If
                    Next
                End If
                If bLength > 0 Then
                    szResult = System.Text.Encoding.Default().GetString(bBytes, 0, bLength)
                End If
                bBytes = Nothing
            Catch ex As Exception
            End Try
            Return szResult
        End Get
        Set(ByVal szValue As String)
            Dim bBytes() As Byte = Nothing
            Try
                bBytes = System.Text.Encoding.Default().GetBytes(szValue)
                Dim i, bLength As Integer

                bLength = bBytes.Length

                If bLength < Count Then
                    ReDim Preserve bBytes(Count - 1)
                End If
                ' The padding rule is the same as in the integer form. The padded bytes then go
                ' through the bit-level setter, which raises the event only if some register
                ' actually changed.
                If bIsNullString Then
                    For i = bLength To Count - 1
                        bBytes(i) = &HFF
                    Next
                End If
                Me.RegisterBytes(Index, Count) = bBytes
                bBytes = Nothing
            Catch ex As Exception
            End Try

        End Set
    End Property
End Class
