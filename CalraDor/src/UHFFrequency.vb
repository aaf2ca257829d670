' Holds an immutable UHF frequency in MHz with a signed one-byte RSSI threshold, and converts it
' to and from a three-byte kilohertz field. Register layouts store that field least significant
' byte first, other layouts most significant first. A fourth byte carries the threshold as a
' two's-complement byte, and for register writes with a profile a fifth byte carries the profile
' ID. The public ToBytes overloads all funnel into one private builder, and CreateFromBytes
' reverses it.
Option Strict On
Option Explicit On
Option Infer Off


<DebuggerDisplay("FrequencyMHz: {FrequencyMHz}, RSSI: {RSSIThreshHold}")> _
<DebuggerNonUserCode()> _
Friend Class UHFFrequency

    Public Const MinimumMHz As Double = 840
    Public Const MaximumMHz As Double = 960

    Public ReadOnly FrequencyMHz As Double
    Public ReadOnly RSSIThreshHold As Integer

    ''' <summary>
    ''' Sign-extends a raw byte: values above 127 get every higher bit set, so 200 (&amp;HC8)
    ''' becomes -56.
    ''' </summary>
    Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer
        Dim iValue As Integer

        iValue = bValue
        If iValue > Byte.MaxValue \ 2 Then
            iValue = iValue Or Not (Byte.MaxValue \ 2)
        End If
        Return iValue
    End Function

    ''' <summary>
    ''' Reverses SByteToInteger by adding 256 to negatives (-56 gives 200); anything still outside
    ''' 0–255 makes CByte throw, which is caught, so 0 is returned.
    ''' </summary>
    Private Shared Function IntegerToSByte(ByVal iValue As Integer) As Byte
        Dim bIsDone As Boolean, bValue As Byte

        If iValue < 0 Then
            iValue = iValue + (Byte.MaxValue + 1)
        End If

        Try
            bValue = CByte(iValue)
            bIsDone = True

        Catch ex As Exception

        End Try
        Return bValue
    End Function

    Public Sub New(ByVal dblFrequencyMHz As Double, ByVal iRSSIThreshHold As Integer)
        ' Int floors, keeping at most six decimal places of MHz, so 915.2500009 becomes 915.25.
        dblFrequencyMHz = Int(dblFrequencyMHz * 1000000) / 1000000
        Me.FrequencyMHz = dblFrequencyMHz

        ' Clamping to the signed byte range keeps IntegerToSByte away from its fallback.
        If iRSSIThreshHold > 127 Then
            iRSSIThreshHold = 127
        ElseIf iRSSIThreshHold < -128 Then
            iRSSIThreshHold = -128
        End If
        Me.RSSIThreshHold = iRSSIThreshHold
    End Sub

    Public Function RSSIThreshHoldToByte() As Byte
        Return IntegerToSByte(Me.RSSIThreshHold)
    End Function

    ''' <summary>
    ''' Reads three kHz bytes at iOffset: for register data the byte at iOffset+2 is most
    ''' significant, otherwise the byte at iOffset is; register bytes 10 F7 0D give &amp;H0DF710 =
    ''' 915216 kHz, i.e. 915.216 MHz.
    ''' </summary>
    Public Shared Function CreateFromBytes(ByVal bIsFromRegister As Boolean, ByVal iRSSIThreshHold As Integer,
                                    ByVal bBuffer() As Byte, ByVal iOffset As Integer) As UHFFrequency
        Dim dblFrequencyMHz As Double
        Dim iFrequencyKHz As Integer, iIndex As Integer

        iFrequencyKHz = 0
        If bIsFromRegister = True Then
            iIndex = 2
            Do
                iFrequencyKHz = (iFrequencyKHz << 8) Or bBuffer(iOffset + iIndex)
                iIndex = iIndex - 1
            Loop While iIndex >= 0
        Else
            iIndex = 0
            Do
                iFrequencyKHz = (iFrequencyKHz << 8) Or bBuffer(iOffset + iIndex)
                iIndex = iIndex + 1
            Loop While iIndex <= 2
        End If

        dblFrequencyMHz = iFrequencyKHz / 1000
        Return New UHFFrequency(dblFrequencyMHz, iRSSIThreshHold)
    End Function

    Public Shared Function CreateFromBytes(ByVal bIsFromRegister As Boolean, ByVal bBuffer() As Byte, ByVal iOffset As Integer) As UHFFrequency
        ' The threshold comes from the byte right after the frequency, sign-extended.
        Return CreateFromBytes(bIsFromRegister, SByteToInteger(bBuffer(iOffset + 3)), bBuffer, iOffset)
    End Function

    ''' <summary>
    ''' A profile ID outside 0–255, such as the -1 passed by the public overloads, leaves bIsDone
    ''' False, so no fifth byte is written and the layout falls back to four or three bytes.
    ''' </summary>
    Private Function ToBytes(ByVal bIsBigEndian As Boolean, ByVal bIsForRegister As Boolean,
                            ByVal bIsWithRSSIThreshHold As Boolean, ByVal iProfileID As Integer) As Byte()
        Dim iFrequencyKHz As Integer, iIndex As Integer, bProfileID As UHFFrequencyList.FrequencyProfileIDConstants
        Dim bBuffer() As Byte = Nothing

        Try
            Dim bIsDone As Boolean

            Select Case iProfileID
                Case 0 To 255
                    bProfileID = CType(CByte(iProfileID), UHFFrequencyList.FrequencyProfileIDConstants)
                    bIsDone = True
            End Select

            If bIsForRegister = True AndAlso bIsDone = True Then
                ReDim bBuffer(0 To 4)
                bIsWithRSSIThreshHold = True
                bBuffer(4) = bProfileID
                bBuffer(3) = IntegerToSByte(Me.RSSIThreshHold)

            ElseIf bIsWithRSSIThreshHold = True Then
                ReDim bBuffer(0 To 3)
                bBuffer(3) = IntegerToSByte(Me.RSSIThreshHold)

            Else
                ReDim bBuffer(0 To 2)
            End If

            ' CInt rounds to whole kHz; 915.25 MHz gives 915250 = &H0DF732, written 32 F7 0D
            ' little-endian or 0D F7 32 big-endian.
            iFrequencyKHz = CInt(Me.FrequencyMHz * 1000)
            If bIsForRegister = True AndAlso bIsBigEndian = False Then
                For iIndex = 0 To 2
                    bBuffer(iIndex) = CByte(iFrequencyKHz And Byte.MaxValue)
                    iFrequencyKHz = iFrequencyKHz >> 8
                Next
            Else
                For iIndex = 2 To 0 Step -1
                    bBuffer(iIndex) = CByte(iFrequencyKHz And Byte.MaxValue)
                    iFrequencyKHz = iFrequencyKHz >> 8
                Next
            End If

        Catch ex As Exception

        End Try

        Return bBuffer
    End Function

    Private Function ToBytes(ByVal bIsForRegister As Boolean,
                            ByVal bIsWithRSSIThreshHold As Boolean, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Byte()
        ' Register layouts are little-endian and all others big-endian.
        Return Me.ToBytes(Not (bIsForRegister), bIsForRegister, bIsWithRSSIThreshHold, bProfileID)
    End Function

    Public Function ToBytes(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Byte()
        ' Register form, little-endian, with the threshold, plus the profile byte when the ID is
        ' in 0–255.
        Return Me.ToBytes(False, True, True, bProfileID)
    End Function

    Public Function ToBytes(ByVal bIsForRegister As Boolean) As Byte()
        Return Me.ToBytes(Not (bIsForRegister), bIsForRegister, True, -1)
    End Function

    Public Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsWithRSSIThreshHold As Boolean) As Byte()
        Return Me.ToBytes(Not (bIsForRegister), bIsForRegister, bIsWithRSSIThreshHold, -1)
    End Function
End Class
