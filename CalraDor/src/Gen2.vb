Imports System.Text
Imports System.ComponentModel

<DebuggerNonUserCode()> Public Class Gen2

#Region "Const Variables"

    Public Const PC_BYTE_LENGTH As Integer = 2
    Public Const EPC_MAX_BYTE_LENGTH As Integer = 62
    Public Const TID_BYTE_LENGTH As Integer = 4

    Public Const XTID_HEADER_BYTE_LENGTH As Integer = 2
    Public Const XTID_SERIAL_NUMBER_MIN_BYTE_LENGTH As Integer = 6
    Public Const XTID_SERIAL_NUMBER_MAX_BYTE_LENGTH As Integer = 18
    ''' <summary>
    ''' 4 + 2 + 18 = 24 bytes.
    ''' </summary>
    Public Const TID_WITH_XTID_MAX_BYTE_LENGTH As Integer = _
        TID_BYTE_LENGTH + XTID_HEADER_BYTE_LENGTH + XTID_SERIAL_NUMBER_MAX_BYTE_LENGTH

    Public Const NON_XTID_UID_MAX_BYTE_LENGTH As Integer = 8
    ''' <summary>
    ''' 4 + 8 = 12 bytes.
    ''' </summary>
    Public Const TID_WITH_NON_XTID_MAX_BYTE_LENGTH As Integer = _
        TID_BYTE_LENGTH + NON_XTID_UID_MAX_BYTE_LENGTH

    Public Const PASSWORD_WORD_LENGTH As Integer = 2
    ''' <summary>
    ''' The kill password sits at words 0–1 and the access password at words 2–3 of the Reserved
    ''' bank.
    ''' </summary>
    Public Const KILL_PASSWORD_WORD_ADDRESS As Integer = 0
    Public Const ACCESS_PASSWORD_WORD_ADDRESS As Integer = 2
    Public Const NO_PASSWORD As String = "00000000"
    ''' <summary>
    ''' The password properties return this when the words are locked rather than read.
    ''' </summary>
    Public Const LOCKED_PASSWORD As String = "********"

#End Region

    ''' <summary>
    ''' Get PC and EPC Byte Length by PC High Byte
    ''' </summary>
    ''' <param name="bPCHighByte">PC High Byte</param>
    ''' <returns>Byte Length of PC and EPC</returns>
    Friend Shared Function GetPCEPCByteLength(ByVal bPCHighByte As Byte) As Integer
        ' The top five bits of the PC high byte hold the EPC length in words, so masking with 0xF8
        ' and shifting right by 2 gives bytes directly. For high byte 0x30: 0x30 >> 2 = 12 bytes,
        ' plus 2 for the PC gives 14.
        Return PC_BYTE_LENGTH + ((bPCHighByte And &HF8) >> 2)
    End Function

#Region "Gen2 Member"

#Region "Enums"

    Public Enum Session As Byte
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
    End Enum

    Public Enum QueryTarget As Byte
        A = &H0
        B = &H1
    End Enum

    Public Enum QuerySelectFlag As Byte
        UnSel = &H0
        Sel = &H1
    End Enum

    Public Enum SelectTagSession As Byte
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum

    Public Enum SelectTagAction As Byte
        Match_To_SL_A_Else_To_NSL_B = &H0
        Match_To_SL_A
        Not_Match_To_NSL_B
        Match_Negage_SL_A_B
        Match_To_NSL_B_Else_To_SL_A
        Match_To_NSL_B
        Not_Match_To_SL_A
        Not_Match_Negage_SL_A_B
    End Enum

    Public Enum MemBank As Byte
        Reserved = &H0
        EPC = &H1
        TID = &H2
        User = &H3
        ''' <summary>
        ''' Flag bits a reader result carries inside the bank value, and the bank of a result
        ''' that has none.
        ''' </summary>
        Lock = &H20
        EndOfMemBank = &H40
        Invalid = &HFF
    End Enum

    Public Enum LockMemBank As Byte
        Reserved = &H0
        EPC = &H1
        TID = &H2
        User = &H3
        KillPassword = &H4
        AccessPassword = &H5
    End Enum

    Public Enum LockAction As Byte
        Unlock = &H0            ' 0b00 = Unlock
        Lock                    ' 0b01 = Lock
        PermaUnlock             ' 0b10 = PermaUnlock
        PermaLock               ' 0b11 = PermaLock
    End Enum

    ''' <summary>
    ''' The range variants match items whose first or last word falls in the requested range. The
    ''' locked variants also require IsLocked.
    ''' </summary>
    Public Enum FindMemBankTypeConstants As Integer
        MemBankOnly = 0
        MemBankAndRange = 1
        MemBankAndLockedOnly = 2
        MemBankAndLockedAndRagne = 3
    End Enum

#End Region

#Region "SelectTagInfo"

#Region "SelectMemBank Class"

    ''' <summary>
    ''' Select Mask Data Mem Bank Info
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")> _
    Public Class SelectMemBankData

        ''' <summary>
        ''' Mem Bank
        ''' </summary>
        Public ReadOnly MemBank As MemBank

        ''' <summary>
        ''' Mask Start Bit
        ''' </summary>
        Public ReadOnly MaskStartBit As Integer

        ''' <summary>
        ''' Mask Bit Length
        ''' </summary>
        Public ReadOnly MaskBitLength As Byte

        ''' <summary>
        ''' Mask Data Array
        ''' </summary>
        Public Readonly MaskDatas As Byte()

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="iMaskStartBit">Mask Start Bit Address</param>
        ''' <param name="iMaskBitLength">Mask Data Bit Length</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Protected Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal iMaskBitLength As Integer, ByVal bMaskDatas As Byte())
            ' This overload applies defaults. A negative start bit becomes bit 0, or bit 16 in the
            ' EPC bank. A negative length becomes the mask data length in bits.
            Me.MemBank = bMemBank
            If (iMaskStartBit < 0) Then
                iMaskStartBit = 0
                Select Case bMemBank
                    Case MemBank.EPC
                        iMaskStartBit = 16 ' Skip PC Mem Bank
                    Case Else
                End Select
            End If
            Me.MaskStartBit = iMaskStartBit
            If (iMaskBitLength < 0) Then
                iMaskBitLength = 0
                If (bMaskDatas IsNot Nothing) Then
                    ' For example, 12 mask bytes give 96 bits.
                    iMaskBitLength = bMaskDatas.Length << 3
                    ' Masks longer than 255 bits are cut to their first 32 bytes and the length
                    ' set to 255, the largest value MaskBitLength can hold.
                    If (iMaskBitLength > 255) Then
                        iMaskBitLength = 32
                        ReDim Preserve bMaskDatas(iMaskBitLength - 1)
                        iMaskBitLength = 255
                    End If
                End If
            End If
            ' Explicit lengths above 255 keep only their low byte, so 300 becomes 44.
            Me.MaskBitLength = CByte(iMaskBitLength And &HFF)
            Me.MaskDatas = bMaskDatas
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class by SelectMemBankInfo Class
        ''' </summary>
        ''' <param name="oMemBankData">Source Class</param>
        ''' <remarks></remarks>
        Protected Sub New(ByVal oMemBankData As SelectMemBankData)
            ' MaskBitLength is a Byte, so this call binds to the public Byte overload and copies
            ' the values without applying defaults.
            Me.New(oMemBankData.MemBank, oMemBankData.MaskStartBit, oMemBankData.MaskBitLength, oMemBankData.MaskDatas)
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="iMaskStartBit">Mask Start Bit Address</param>
        ''' <param name="bMaskBitLength">Mask Data Bit Length</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskBitLength As Byte, ByVal bMaskDatas As Byte())
            ' The values are stored as given; a negative start bit is kept as is.
            Me.MemBank = bMemBank
            Me.MaskStartBit = iMaskStartBit
            Me.MaskBitLength = bMaskBitLength
            Me.MaskDatas = bMaskDatas
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="iMaskStartBit">Mask Start Bit Address</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas As Byte())
            ' The -1 literal is an Integer, so this binds to the protected overload, which derives
            ' the length from the mask data.
            Me.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
            ' Both -1 values select the defaults for start bit and length.
            Me.New(bMemBank, -1, -1, bMaskDatas)
        End Sub

    End Class

#End Region

#Region "SelectMemBank Class"

    ''' <summary>
    ''' Select Mask Data Mem Bank Info
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Action: {Action}, MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")> _
    Public Class SelectMemBankInfo
        Inherits SelectMemBankData

        ''' <summary>
        ''' Select Action
        ''' </summary>
        Public ReadOnly Action As SelectTagAction

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bAction">Select Action</param>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="iMaskStartBit">Mask Start Bit Address</param>
        ''' <param name="bMaskBitLength">Mask Data Bit Length</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskBitLength As Byte, ByVal bMaskDatas As Byte())
            ' A Byte length binds to the public overload, so start bit and length are stored
            ' exactly as given.
            MyBase.New(bMemBank, iMaskStartBit, bMaskBitLength, bMaskDatas)
            Me.Action = bAction
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bAction">Select Action</param>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="iMaskStartBit">Mask Start Bit Address</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas As Byte())
            ' -1 makes the base derive the bit length from the mask data; the start bit is still
            ' defaulted if negative.
            MyBase.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
            Me.Action = bAction
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class
        ''' </summary>
        ''' <param name="bAction">Select Action</param>
        ''' <param name="bMemBank">Target Bank</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
            MyBase.New(bMemBank, -1, -1, bMaskDatas)
            Me.Action = bAction
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagMemBankInfo Class by SelectMemBankInfo Class
        ''' </summary>
        ''' <param name="bAction">Select Action</param>
        ''' <param name="oMemBankData">Source Class</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bAction As SelectTagAction, ByVal oMemBankData As SelectMemBankData)
            MyBase.New(oMemBankData)
            Me.Action = bAction
        End Sub

    End Class

#End Region

#Region "SelectTagInfo Class"

    ''' <summary>
    ''' Select Tag Info
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Sesstion: {Sesstion}, Target: {Target}, Count: {MemBanks.Length}")> _
    Public Class SelectTagInfo

        ''' <summary>
        ''' Select Tag Sesstion
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Sesstion As SelectTagSession

        ''' <summary>
        ''' Query Target
        ''' </summary>
        Public ReadOnly Target As QueryTarget

        ''' <summary>
        ''' Select Tag Mask Info
        ''' </summary>
        Public ReadOnly MemBanks As SelectMemBankInfo()

        ''' <summary>
        ''' Create A new Uninstanced SelectTagInfo Class
        ''' </summary>
        ''' <param name="bSesstion">Select Tag Sesstion</param>
        ''' <param name="bTarget">Query Target</param>
        ''' <param name="oMemBanks">Select Tag Memory Bank Array or List</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bSesstion As Session, ByVal bTarget As QueryTarget, ByVal ParamArray oMemBanks As SelectMemBankInfo())
            ' S0–S3 have the same numbers in Session and SelectTagSession, so the cast keeps the
            ' session.
            Me.Sesstion = CType(bSesstion, SelectTagSession)
            Me.Target = bTarget
            Me.MemBanks = oMemBanks
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagInfo Class
        ''' </summary>
        ''' <param name="bTarget">Query Select Flag</param>
        ''' <param name="oMemBanks">Select Tag Memory Bank Array or List</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bTarget As QuerySelectFlag, ByVal ParamArray oMemBanks As SelectMemBankInfo())
            Me.Sesstion = SelectTagSession.SL
            ' UnSel (0) maps to A and Sel (1) to B by value; SelectFlag reverses this cast.
            Me.Target = CType(bTarget, QueryTarget)
            Me.MemBanks = oMemBanks
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagInfo Class
        ''' </summary>
        ''' <param name="oMemBanks">Select Tag Memory Bank Array or List</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ParamArray oMemBanks As SelectMemBankData())
            ' Masks built here always target SL with Target B, which SelectFlag reports as Sel.
            Me.Sesstion = SelectTagSession.SL
            Me.Target = QueryTarget.B
            Me.MemBanks = Nothing
            ' A Nothing array leaves MemBanks Nothing, while an empty ParamArray gives an empty
            ' MemBanks.
            If (oMemBanks IsNot Nothing) Then
                Dim iCount As Integer = oMemBanks.Length
                Me.MemBanks = New SelectMemBankInfo(iCount - 1) {}
                ' The first mask sets SL on a match and clears it otherwise. Every later mask only
                ' clears SL on a mismatch, so by the action names SL stays set only on tags that
                ' match every mask.
                Dim bAction As SelectTagAction = SelectTagAction.Match_To_SL_A_Else_To_NSL_B
                For i As Integer = 0 To iCount - 1
                    Me.MemBanks(i) = New SelectMemBankInfo(bAction, oMemBanks(i))
                    bAction = SelectTagAction.Not_Match_To_NSL_B
                Next
            End If
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagInfo Class
        ''' </summary>
        ''' <param name="oMemBankList">Select Tag Memory Bank Array or List</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oMemBankList As List(Of SelectMemBankData))
            ' oMemBankList must not be Nothing.
            Me.New(oMemBankList.ToArray())
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced SelectTagInfo Class
        ''' </summary>
        ''' <param name="bMemBank">Select Tag Memory Bank</param>
        ''' <param name="bMaskDatas">Mask Value Byte Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
            Me.new(New SelectMemBankData() {New SelectMemBankData(bMemBank, bMaskDatas)})
        End Sub

        ''' <summary>
        ''' Get Query Select Flag
        ''' </summary>
        Public ReadOnly Property SelectFlag() As QuerySelectFlag
            Get
                ' Target values 0 and 1 equal UnSel and Sel, so A reads as UnSel and B as Sel.
                Return CType(Me.Target, Gen2.QuerySelectFlag)
            End Get
        End Property

    End Class

#End Region

    ''' <summary>
    ''' Lock Tag Info Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, LockAction: {LockAction}")> _
    Public Class LockTagInfo

        ''' <summary>
        ''' Lock Mem Bank
        ''' </summary>
        Public ReadOnly MemBank As LockMemBank

        ''' <summary>
        ''' Lock Action
        ''' </summary>
        Public ReadOnly LockAction As LockAction

        ''' <summary>
        ''' Create A new Uninstanced LockTagInfo Class
        ''' </summary>
        ''' <param name="bMemBank">Lock Mem Bank</param>
        ''' <param name="bLockAction">Lock Action</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As LockMemBank, ByVal bLockAction As LockAction)
            Me.MemBank = bMemBank
            Me.LockAction = bLockAction
        End Sub

    End Class

#End Region

#Region "MemBankData"

    ''' <summary>
    ''' Query Tag MemBank Data Information Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Address: {WordAddress}, Length: {WordLength}")> _
    Public Class MemBankDataInfo

        ''' <summary>
        ''' Mem Bank Word Start Address
        ''' </summary>
        Public ReadOnly WordAddress As Integer

        ''' <summary>
        ''' Mem Bank Word Length
        ''' </summary>
        Public ReadOnly WordLength As Integer

        ''' <summary>
        ''' Create A new Uninstanced QueryMemBankInfo Class
        ''' </summary>
        ''' <param name="iWordAddress">Mem Bank Word Start Address</param>
        ''' <param name="iWordLength">Mem Bank Word Length</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iWordAddress As Integer, ByVal iWordLength As Integer)
            Me.WordAddress = iWordAddress
            Me.WordLength = iWordLength
        End Sub

        ''' <summary>
        ''' Get Start Byte Address
        ''' </summary>
        Public ReadOnly Property ByteAddress() As Integer
            Get
                ' Word addresses times two give byte addresses.
                Return Me.WordAddress << 1
            End Get
        End Property

        ''' <summary>
        ''' Get Length of Bytes
        ''' </summary>
        Public ReadOnly Property ByteLength() As Integer
            Get
                Return Me.WordLength << 1
            End Get
        End Property

    End Class

#Region "MemBank Class"

    ''' <summary>
    ''' Query Tag MemBank Data Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Public Class MemBankData(Of MemBankType As Structure)
        Inherits MemBankData

        ''' <summary>
        ''' Create A new Uninstanced MemBankData Class
        ''' </summary>
        ''' <param name="bMemBank">MemBank</param>
        ''' <param name="iStartWordAddress">Start Word Address</param>
        ''' <param name="iWordLength">Word Count</param>
        ''' <param name="bBankDatas">MemBank Data Array</param>
        ''' <param name="bIsLocked">Is Locked?</param>
        ''' <param name="bIsEndOfMemBank">Is Ended of MemBank?</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBankType, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas() As Byte, ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            ' The generic bank value goes through Object to MemBank and back, so MemBankType is
            ' expected to share MemBank's values.
            MyBase.New(CType(CObj(bMemBank), Gen2.MemBank), iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced MemBankData Class
        ''' </summary>
        ''' <param name="bMemBank">MemBank</param>
        ''' <param name="bIsValid">Is Vaild(Locked or Check Not pass)</param>
        ''' <param name="iStartWordAddress">Start Word Address</param>
        ''' <param name="iWordLength">Word Count</param>
        ''' <param name="bBankDatas">MemBank Data Array</param>
        ''' <param name="bIsLocked">Is Locked?</param>
        ''' <param name="bIsEndOfMemBank">Is Ended of MemBank?</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBankType, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas() As Byte, ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            MyBase.New(CType(CObj(bMemBank), Gen2.MemBank), bIsValid, iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub

        ''' <summary>
        ''' Get Mem Bank
        ''' </summary>
        Public ReadOnly Property MemBank() As MemBankType
            Get
                Return CType(CObj(MyBase.MemBank), MemBankType)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Query Tag MemBank Data Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Public Class MemBankData

        ''' <summary>
        ''' Mem Bank
        ''' </summary>
        Public ReadOnly MemBank As MemBank

        ''' <summary>
        ''' Is Vaild(Locked or Check Not pass)
        ''' </summary>
        Public ReadOnly IsValid As Boolean

        ''' <summary>
        ''' Start Word Address
        ''' </summary>
        Public ReadOnly StartWordAddress As Integer

        ''' <summary>
        ''' Word Count
        ''' </summary>
        Public ReadOnly WordLength As Integer

        ''' <summary>
        ''' MemBank Data Array
        ''' </summary>
        Public ReadOnly BankDatas() As Byte

        ''' <summary>
        ''' Is Locked?
        ''' </summary>
        Public ReadOnly IsLocked As Boolean

        ''' <summary>
        ''' Is Ended of MemBank?
        ''' </summary>
        Public ReadOnly IsEndOfMemBank As Boolean

        ''' <summary>
        ''' Create A new Uninstanced MemBankData Class
        ''' </summary>
        ''' <param name="bMemBank">MemBank</param>
        ''' <param name="bIsValid">Is Vaild(Locked or Check Not pass)</param>
        ''' <param name="iStartWordAddress">Start Word Address</param>
        ''' <param name="iWordLength">Word Count</param>
        ''' <param name="bBankDatas">MemBank Data Array</param>
        ''' <param name="bIsLocked">Is Locked?</param>
        ''' <param name="bIsEndOfMemBank">Is Ended of MemBank?</param>
        ''' <remarks></remarks>
        Protected Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas() As Byte, ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            ' A word length of 0 with data means the length comes from the data. The byte count is
            ' halved after dropping a trailing odd byte, so 7 bytes give 3 words and a 6-byte
            ' BankDatas. ReDim Preserve allocates a new array, so the caller's array keeps its
            ' length.
            If (iWordLength = 0) AndAlso (bBankDatas IsNot Nothing) Then
                iWordLength = bBankDatas.Length
                If ((iWordLength And 1) = 1) Then
                    Dim iLastIndex As Integer = bBankDatas.Length - 1
                    ' A single byte gives an empty array and WordLength 0.
                    ReDim Preserve bBankDatas(iLastIndex - 1)
                    iWordLength = bBankDatas.Length
                End If
                iWordLength = iWordLength >> 1
            End If

            Me.MemBank = bMemBank
            Me.IsValid = bIsValid
            Me.StartWordAddress = iStartWordAddress
            Me.WordLength = iWordLength
            Me.BankDatas = bBankDatas
            Me.IsLocked = bIsLocked
            Me.IsEndOfMemBank = bIsEndOfMemBank
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced MemBankData Class
        ''' </summary>
        ''' <param name="bMemBank">MemBank</param>
        ''' <param name="iStartWordAddress">Start Word Address</param>
        ''' <param name="iWordLength">Word Count</param>
        ''' <param name="bBankDatas">MemBank Data Array</param>
        ''' <param name="bIsLocked">Is Locked?</param>
        ''' <param name="bIsEndOfMemBank">Is Ended of MemBank?</param>
        ''' <remarks></remarks>
        Protected Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas() As Byte, ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            Me.New(bMemBank, True, iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced MemBankData Class
        ''' </summary>
        ''' <param name="bMemBank">MemBank</param>
        ''' <param name="iStartWordAddress">Start Word Address</param>
        ''' <param name="iWordLength">Word Count</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer)
            ' Gives no data, valid, not locked and not at the end of the bank.
            Me.New(bMemBank, True, iStartWordAddress, iWordLength, Nothing, False, False)
        End Sub

        ''' <summary>
        ''' Create A new Uninstanced MemBankData Class
        ''' </summary>
        ''' <param name="bMemBank">MemBank</param>
        ''' <param name="iStartWordAddress">Start Word Address</param>
        ''' <param name="bBankDatas">MemBank Data Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas() As Byte)
            ' Passing 0 makes the word length come from the data.
            Me.New(bMemBank, True, iStartWordAddress, 0, bBankDatas, False, False)
        End Sub

        ''' <summary>
        ''' Get Start Byte Address
        ''' </summary>
        Public ReadOnly Property StartByteAddress() As Integer
            Get
                Return Me.StartWordAddress << 1
            End Get
        End Property

        ''' <summary>
        ''' Get Length of Bytes
        ''' </summary>
        Public ReadOnly Property ByteLength() As Integer
            Get
                Return Me.WordLength << 1
            End Get
        End Property

    End Class

#End Region

    ''' <summary>
    ''' Tag MemBank Data List Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}")> _
    Public Class TagMemBankList
        Inherits Generic.List(Of CalraDor.Gen2.MemBankData)

        ''' <summary>
        ''' Create a new Uninstanced TagMemBankList Class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Get Array of This List
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Item() As MemBankData()
            Get
                ' Returns a snapshot array; changing it does not change the list.
                Return Me.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Find MemBank From List
        ''' </summary>
        ''' <param name="iFindType">Find Type</param>
        ''' <param name="bMemBank">Mem Bank</param>
        ''' <param name="iStartWordAdress">Start Word Address</param>
        ''' <param name="iWordLength">Word Length</param>
        ''' <returns>MemBank Data List</returns>
        ''' <remarks></remarks>
        Public Function FindMemBanks(ByVal iFindType As FindMemBankTypeConstants, ByVal bMemBank As MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As TagMemBankList
            ' Returns a new list that shares the matching items. Entries that are not valid never
            ' match.
            Dim oFindList As New TagMemBankList()
            Dim itemSource As MemBankData
            Dim bIsEqeual As Boolean
            ' For example, start 4 with length 2 covers words 4–5.
            Dim iEndWordAddress As Integer = iStartWordAdress + iWordLength - 1
            Dim iSessionEndWord As Integer
            For i As Integer = 0 To Me.Count - 1
                bIsEqeual = False
                itemSource = MyBase.Item(i)
                If (itemSource.IsValid) Then
                    If (itemSource.MemBank = bMemBank) Then
                        bIsEqeual = True
                        Select Case iFindType
                            Case FindMemBankTypeConstants.MemBankAndLockedOnly, _
                                FindMemBankTypeConstants.MemBankAndLockedAndRagne
                                bIsEqeual = itemSource.IsLocked
                            Case Else
                        End Select
                        If (bIsEqeual) Then
                            Select Case iFindType
                                Case FindMemBankTypeConstants.MemBankAndRange, FindMemBankTypeConstants.MemBankAndLockedAndRagne
                                    iSessionEndWord = itemSource.StartWordAddress
                                    ' An item matches when its start word or its end word lies in
                                    ' the range. The end is tried only when the start falls
                                    ' outside.
                                    If (iSessionEndWord < iStartWordAdress OrElse iSessionEndWord > iEndWordAddress) Then
                                        iSessionEndWord = itemSource.StartWordAddress + itemSource.WordLength - 1
                                        If (iSessionEndWord < iStartWordAdress OrElse iSessionEndWord > iEndWordAddress) Then
                                            bIsEqeual = False
                                        End If
                                    End If
                                Case Else
                            End Select
                        End If
                    End If
                End If
                itemSource = Nothing
                If (bIsEqeual) Then oFindList.Add(MyBase.Item(i))
            Next
            Return oFindList
        End Function

    End Class

#Region "MemBankRanges"

    ''' <summary>
    ''' Mem Bank Data Range Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("IsValid: {IsValid}, Length: {BankDatas.Length}, Data: {ToHexString()}")> _
    Public Class MemBankRange

        ''' <summary>
        ''' Mem Bank
        ''' </summary>
        Public ReadOnly MemBank As MemBank

        ''' <summary>
        ''' Is Valid This Mem Bank Data Rang?
        ''' </summary>
        Public ReadOnly IsValid As Boolean

        ''' <summary>
        ''' First or Start Word Address
        ''' </summary>
        Public ReadOnly FirstWordAddress As Integer

        ''' <summary>
        ''' Last or End Word Address
        ''' </summary>
        Public ReadOnly LastWordAddress As Integer

        ''' <summary>
        ''' Valid ByteData Info List
        ''' </summary>
        Public ReadOnly VaildDataList As System.Collections.Generic.List(Of Gen2.MemBankDataInfo)

        ''' <summary>
        ''' Locked Byte Info List
        ''' </summary>
        Public ReadOnly LockedList As System.Collections.Generic.List(Of Gen2.MemBankDataInfo)

        ''' <summary>
        ''' Invaild Byte Info List
        ''' </summary>
        Public ReadOnly InvaildDataList As System.Collections.Generic.List(Of Gen2.MemBankDataInfo)

        ''' <summary>
        ''' MemBank Data Array
        ''' </summary>
        Public ReadOnly BankDatas() As Byte

        ''' <summary>
        ''' Create a new Unintalled MemBankDataRang Class
        ''' </summary>
        ''' <param name="bMemBank">Mem Bank</param>
        ''' <param name="bIsValid">Is Valid This Mem Bank Data Rangt?</param>
        ''' <param name="iFirstWordAddress">First or Start Word Address</param>
        ''' <param name="iLastWordAddress">Last or End Word Address</param>
        ''' <param name="oVaildDataList">Valid Byte Data Info List</param>
        ''' <param name="oLockedList">Locked Byte Info List</param>
        ''' <param name="oInvaildDataList">Invaild Byte Info List</param>
        ''' <param name="bBankDatas">MemBank Data Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iFirstWordAddress As Integer, ByVal iLastWordAddress As Integer, ByVal oVaildDataList As List(Of Gen2.MemBankDataInfo), ByVal oLockedList As List(Of Gen2.MemBankDataInfo), ByVal oInvaildDataList As List(Of Gen2.MemBankDataInfo), ByVal bBankDatas() As Byte)
            Me.MemBank = bMemBank
            Me.IsValid = bIsValid
            Me.FirstWordAddress = iFirstWordAddress
            Me.LastWordAddress = iLastWordAddress
            Me.VaildDataList = oVaildDataList
            Me.LockedList = oLockedList
            Me.InvaildDataList = oInvaildDataList
            Me.BankDatas = bBankDatas
        End Sub

        ''' <summary>
        ''' Valid MemBank Byte Length
        ''' </summary>
        Public ReadOnly Property BankDataByteLength() As Integer
            Get
                ' Counts every byte held, regardless of the First/Last range.
                Dim iLength As Integer = 0
                If (Me.BankDatas IsNot Nothing) Then iLength = Me.BankDatas.Length
                Return iLength
            End Get
        End Property

        ''' <summary>
        ''' Valid MemBank Word Length
        ''' </summary>
        Public ReadOnly Property BankDataWordLength() As Integer
            Get
                ' Odd byte counts round up: 5 bytes count as 3 words.
                Return (Me.BankDataByteLength + 1) >> 1
            End Get
        End Property

        ''' <summary>
        ''' Mem Bank Range Data
        ''' </summary>
        Public ReadOnly Property RangeBankData() As Byte()
            Get
                ' Returns Nothing for an empty range. Otherwise BankDatas must reach at least to
                ' LastWordAddress, because the copy starts at byte FirstWordAddress * 2.
                Dim bBankDatas() As Byte = Nothing
                Dim iLength As Integer = Me.RangeByteLength
                If (iLength > 0) Then
                    ReDim bBankDatas(iLength - 1)
                    Dim iOffset As Integer = Me.FirstWordAddress << 1
                    Array.Copy(Me.BankDatas, iOffset, bBankDatas, 0, iLength)
                End If
                Return bBankDatas
            End Get
        End Property

        ''' <summary>
        ''' Range Word Length
        ''' </summary>
        Public ReadOnly Property RangeWordLength() As Integer
            Get
                Dim iLength As Integer = 0
                ' The range is empty when BankDatas is Nothing or LastWordAddress is below
                ' FirstWordAddress.
                If (Me.BankDatas IsNot Nothing AndAlso Me.LastWordAddress >= Me.FirstWordAddress) Then iLength = Me.LastWordAddress - Me.FirstWordAddress + 1
                Return iLength
            End Get
        End Property

        ''' <summary>
        ''' Range Byte Length
        ''' </summary>
        Public ReadOnly Property RangeByteLength() As Integer
            Get
                Return Me.RangeWordLength << 1
            End Get
        End Property

        ''' <summary>
        ''' Mem Bank Data Hex String
        ''' </summary>
        Public Function ToHexString() As String
            ' The default markers are "?" for unread and "*" for locked, over the whole bank.
            Return ToHexString(0, -1, "?"c, "*"c)
        End Function

        ''' <summary>
        ''' Mem Bank Data Hex String
        ''' </summary>
        Public Function ToHexString(ByVal bIsHexStaringOnly As Boolean) As String
            Dim szHex As String = Nothing
            If (Me.BankDatas IsNot Nothing) Then
                ' True returns the plain hex of every byte and ignores the valid and locked lists;
                ' False gives the marked view.
                If (bIsHexStaringOnly) Then
                    szHex = BitConverter.ToString(Me.BankDatas).Replace("-", "")
                Else
                    szHex = Me.ToHexString()
                End If
            End If
            Return szHex
        End Function

        ''' <summary>
        ''' Mem Bank Data Hex String
        ''' </summary>
        Public Function ToHexString(ByVal cUnreadChar As Char, ByVal cLockChar As Char) As String
            Return Me.ToHexString(0, -1, cUnreadChar, cLockChar)
        End Function

        ''' <summary>
        ''' Mem Bank Data Hex String
        ''' </summary>
        Public Function ToHexString(ByVal iWordOffset As Integer, ByVal iWordLength As Integer) As String
            Return Me.ToHexString(iWordOffset, iWordLength, "?"c, "*"c)
        End Function

        ''' <summary>
        ''' Mem Bank Data Hex String
        ''' </summary>
        Public Function ToHexString(ByVal iWordOffset As Integer, ByVal iWordLength As Integer, ByVal cUnreadChar As Char, ByVal cLockChar As Char) As String

            ' Builds a hex view of BankDatas: valid spans show their hex, locked spans show
            ' cLockChar and all other characters show cUnreadChar. Returns Nothing when BankDatas
            ' is Nothing or the requested window is empty.
            Dim szHex As String = Nothing

            If (Me.BankDatas IsNot Nothing) Then

                ' Only the low byte of each marker character's code is kept, so the markers must
                ' be single-byte characters.
                Dim bUnreadChar As Byte = CByte(Asc(cUnreadChar) And &HFF)
                Dim bLockChar As Byte = CByte(Asc(cLockChar) And &HFF)

                szHex = BitConverter.ToString(Me.BankDatas).Replace("-", "")
                ' Hex digits are ASCII, so each character becomes one byte and character positions
                ' equal byte positions in bSessionAsc.
                Dim bSessionAsc() As Byte = Encoding.Default.GetBytes(szHex)

                Dim bSource() As Byte = New Byte(bSessionAsc.Length - 1) {}

                Dim iCharIndex As Integer
                Dim iCharCount As Integer

                Dim iTotalLen As Integer = bSource.Length - 1
                For i As Integer = 0 To iTotalLen
                    bSource(i) = bUnreadChar
                Next

                szHex = Nothing

                ' Unread Char
                For Each oDataInfo As MemBankDataInfo In Me.VaildDataList
                    ' Each data byte is two hex characters, so doubling a byte address gives the
                    ' character index: word 3 is byte 6, which is character 12.
                    iCharIndex = oDataInfo.ByteAddress << 1
                    iCharCount = oDataInfo.ByteLength << 1
                    ' Spans in VaildDataList must lie inside BankDatas, or Array.Copy throws.
                    Array.Copy(bSessionAsc, iCharIndex, bSource, iCharIndex, iCharCount)
                Next

                ' Lock Char
                For Each oLockInfo As MemBankDataInfo In Me.LockedList
                    iCharIndex = oLockInfo.ByteAddress << 1
                    iCharCount = oLockInfo.ByteLength << 1
                    For i As Integer = iCharIndex To iCharIndex + iCharCount - 1
                        bSource(i) = bLockChar
                    Next
                Next

                ' One word is four hex characters, so word offsets and lengths are multiplied by
                ' four. A length of zero or less means up to the end.
                iCharIndex = iWordOffset << 2
                If (iWordLength > 0) Then iCharCount = iWordLength << 2 Else iCharCount = bSource.Length
                ' The window is clamped to the buffer end, and an offset at or past the end leaves
                ' szHex Nothing. For example, 10 bytes are 20 characters; offset 3 with length 4
                ' asks for characters 12–27 and is cut to 12–19.
                If (iCharIndex + iCharCount > bSource.Length) Then iCharCount = bSource.Length - iCharIndex
                If (0 < iCharCount AndAlso iCharIndex + iCharCount <= bSource.Length) Then
                    szHex = Encoding.Default.GetString(bSource, iCharIndex, iCharCount)
                End If

                bSource = Nothing
                bSessionAsc = Nothing
            End If

            Return szHex
        End Function

        ''' <summary>
        ''' Is Valid in the mem bank data range rang
        ''' </summary>
        ''' <param name="iWordOffset">Word Address</param>
        ''' <param name="iWordLength">Word Length</param>
        ''' <returns>Bank Data is valid or not?</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsValidInRange(ByVal iWordOffset As Integer, ByVal iWordLength As Integer) As Boolean
            Get
                ' The result is True only when three things hold. The range itself must be valid.
                ' Both ends of the requested words must lie within
                ' FirstWordAddress..LastWordAddress. No invalid span may start or end inside them.
                ' A length of zero or less is never valid.
                Dim bIsValid As Boolean = Me.IsValid
                If (bIsValid) Then
                    bIsValid = False
                    Dim iSessionLast As Integer
                    Dim iLast As Integer = iWordOffset + iWordLength - 1
                    If (iWordLength > 0) Then
                        iSessionLast = iWordOffset
                        If (iSessionLast >= Me.FirstWordAddress AndAlso iSessionLast <= Me.LastWordAddress) Then
                            iSessionLast = iLast
                            If (iSessionLast >= Me.FirstWordAddress AndAlso iSessionLast <= Me.LastWordAddress) Then
                                bIsValid = True
                            End If
                        End If
                        If (bIsValid) Then
                            For Each oDataInfo As MemBankDataInfo In Me.InvaildDataList
                                iSessionLast = oDataInfo.WordAddress
                                If (iSessionLast >= iWordOffset AndAlso iSessionLast <= iLast) Then
                                    bIsValid = False
                                    Exit For
                                End If
                                iSessionLast = oDataInfo.WordAddress + oDataInfo.WordLength - 1
                                If (iSessionLast >= iWordOffset AndAlso iSessionLast <= iLast) Then
                                    bIsValid = False
                                    Exit For
                                End If
                                ' This early exit assumes InvaildDataList is ordered by word
                                ' address.
                                If (oDataInfo.WordAddress >= iLast) Then Exit For
                            Next
                        End If
                    End If
                End If
                Return bIsValid
            End Get
        End Property

        ''' <summary>
        ''' Is Valid in the mem bank data range rang
        ''' </summary>
        ''' <value>Bank Data is valid or not?</value>
        ''' <remarks></remarks>
        Public ReadOnly Property IsValidInRange() As Boolean
            Get
                ' Checks the whole First..Last span as one request.
                Return Me.IsValidInRange(Me.FirstWordAddress, Me.LastWordAddress - Me.FirstWordAddress + 1)
            End Get
        End Property

    End Class

#End Region

#Region "MemBankRanges"

    ''' <summary>
    ''' Mem Bank Data Range Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("{ToString("", "")}")> _
    Public Class MemBankRanges

        ''' <summary>
        ''' Tag Reserved MemBank Data Range
        ''' </summary>
        Public ReadOnly Reserved As MemBankRange
        ''' <summary>
        ''' Tag EPC MemBank Data Range
        ''' </summary>
        Public ReadOnly EPC As MemBankRange
        ''' <summary>
        ''' Tag TID MemBank Data Range
        ''' </summary>
        Public ReadOnly TID As MemBankRange
        ''' <summary>
        ''' Tag User MemBank Data Range
        ''' </summary>
        Public ReadOnly User As MemBankRange

        ''' <summary>
        ''' Create a new Uninitialized MemBankDataRangCollection Class
        ''' </summary>
        ''' <param name="oReserved">Reserved MemBank Data Range</param>
        ''' <param name="oEPC">EPC MemBank Data Range</param>
        ''' <param name="oTID">TID MemBank Data Range</param>
        ''' <param name="oUser">User MemBank Data Range</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oReserved As MemBankRange, ByVal oEPC As MemBankRange, ByVal oTID As MemBankRange, ByVal oUser As MemBankRange)
            Me.Reserved = oReserved
            Me.EPC = oEPC
            Me.TID = oTID
            Me.User = oUser
        End Sub

        ''' <summary>
        ''' Get MemBank Array
        ''' </summary>
        Public ReadOnly Property MemBanks() As MemBankRange()
            Get
                ' The order is Reserved, EPC, TID, User, which matches MemBank values 0–3.
                Return New MemBankRange() {Me.Reserved, Me.EPC, Me.TID, Me.User}
            End Get
        End Property

        ''' <summary>
        ''' Get MemBank By MemBank ID
        ''' </summary>
        ''' <param name="bMemBank">Mem Bank</param>
        Public ReadOnly Property MemBanks(ByVal bMemBank As MemBank) As MemBankRange
            Get
                Dim oBankRangeInfo As MemBankRange = Nothing
                Select Case bMemBank
                    Case Gen2.MemBank.Reserved
                        oBankRangeInfo = Me.Reserved
                    Case Gen2.MemBank.EPC
                        oBankRangeInfo = Me.EPC
                    Case Gen2.MemBank.TID
                        oBankRangeInfo = Me.TID
                    Case Gen2.MemBank.User
                        oBankRangeInfo = Me.User
                    ' Any other value returns Nothing.
                    Case Else
                End Select
                Return oBankRangeInfo
            End Get
        End Property

        ''' <summary>
        ''' MemBank Data Range Info String
        ''' </summary>
        ''' <param name="szDelimiter">Delimiter</param>
        ''' <remarks></remarks>
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            ' All four ranges must be set. The passwords and the Reserved hex appear only when
            ' Reserved is valid.
            Dim oBuilder As New TextRecordBuilder(szDelimiter)
            With Me.Reserved
                If (.IsValid) Then
                    oBuilder.AppendNewField("Kill Password: ", Me.KillPassword)
                    oBuilder.AppendNewField("Access Password: ", Me.AccessPassword)
                    oBuilder.AppendNewField("Reserved Bank: ", .ToHexString())
                End If
            End With
            With Me.EPC
                If (.IsValid) Then oBuilder.AppendNewField("EPC Bank: ", .ToHexString())
            End With
            With Me.TID
                If (.IsValid) Then oBuilder.AppendNewField("TID Bank: ", .ToHexString())
            End With
            With Me.User
                If (.IsValid) Then oBuilder.AppendNewField("User Bank: ", .ToHexString())
            End With
            Return oBuilder.ToString()
        End Function

        ''' <summary>
        ''' Get MemBank Data Range Info String
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return Me.ToString(Environment.NewLine)
        End Function

        ''' <summary>
        ''' Find Range Info Array Index
        ''' </summary>
        ''' <param name="oInfoList">Info List</param>
        ''' <param name="iStartWordAdress">Start Word Address</param>
        ''' <param name="iWordLength">Word Length</param>
        ''' <remarks></remarks>
        Public Function FindDataInfo(ByVal oInfoList As List(Of Gen2.MemBankDataInfo), ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As Integer
            ' Returns the index of the first entry that contains either the start word or the end
            ' word, or -1 when none does.
            Dim iEnd As Integer
            Dim iEndWordAddress As Integer = iStartWordAdress + iWordLength - 1
            Dim iIndex As Integer = -1

            Dim i As Integer
            With oInfoList
                For i = 0 To .Count - 1
                    With .Item(i)
                        iEnd = .WordAddress + .WordLength - 1
                        If (iStartWordAdress >= .WordAddress AndAlso iStartWordAdress <= iEnd) Then
                            iIndex = i
                        ElseIf (iEndWordAddress >= .WordAddress AndAlso iEndWordAddress <= iEnd) Then
                            iIndex = i
                        End If
                    End With
                    If (iIndex <> -1) Then Exit For
                Next
            End With

            Return iIndex
        End Function

        ''' <summary>
        ''' Get Mem Bank Hex Data
        ''' </summary>
        ''' <param name="oMemBank">Mem Bank data Info</param>
        ''' <param name="iWordAdress">Start Word Address</param>
        ''' <param name="iWordLength">Word Length</param>
        ''' <returns>Invalid is null or empty, Valid Hex String</returns>
        ''' <remarks></remarks>
        Public Function GetMemBankHexData(ByVal oMemBank As MemBankRange, ByVal iWordAdress As Integer, ByVal iWordLength As Integer) As String
            Dim szHex As String = Nothing
            If (oMemBank IsNot Nothing) Then
                Dim iByteAdress As Integer = iWordAdress << 1
                Dim iByteLength As Integer = iWordLength << 1
                ' Returns Nothing when the requested words run past the end of BankDatas.
                ' oMemBank.BankDatas must not be Nothing.
                If (iByteAdress + iByteLength <= oMemBank.BankDatas.Length) Then
                    szHex = BitConverter.ToString(oMemBank.BankDatas, iByteAdress, iByteLength).Replace("-", "")
                End If
            End If
            Return szHex
        End Function

        ''' <summary>
        ''' Is Locked Kill Password?
        ''' </summary>
        ''' <value>Is Locked?</value>
        ''' <remarks></remarks>
        Public ReadOnly Property KillPasswordIsLocked() As Boolean
            Get
                ' Locked means a locked span covers word 0 or word 1.
                Dim iIndex As Integer = -1
                If (Me.Reserved IsNot Nothing AndAlso Me.Reserved.IsValid) Then
                    iIndex = Me.FindDataInfo(Me.Reserved.LockedList, 0, 2)
                End If
                Return (iIndex <> -1)
            End Get
        End Property

        ''' <summary>
        ''' Get Kill Password
        ''' </summary>
        ''' <value>Is Valid or is Locked</value>
        ''' <remarks></remarks>
        Public ReadOnly Property KillPassword() As String
            Get
                ' Returns the hex of words 0–1 when they were read, LOCKED_PASSWORD when they are
                ' only locked, and Nothing otherwise, including when Reserved is invalid.
                Dim szPassword As String = Nothing

                Dim iIndex As Integer = -1

                If (Me.Reserved IsNot Nothing) Then
                    If (Me.Reserved.IsValid) Then
                        iIndex = Me.FindDataInfo(Me.Reserved.VaildDataList, 0, 2)
                    End If
                    If (iIndex <> -1) Then
                        ' The valid list is only checked for presence; the hex still comes from
                        ' BankDatas and is Nothing if it holds fewer than four bytes.
                        szPassword = Me.GetMemBankHexData(Me.Reserved, 0, 2)
                    Else
                        If (Me.KillPasswordIsLocked) Then szPassword = Gen2.LOCKED_PASSWORD
                    End If
                End If

                Return szPassword
            End Get
        End Property

        ''' <summary>
        ''' Is Locked Access Password?
        ''' </summary>
        ''' <value>Is Locked?</value>
        ''' <remarks></remarks>
        Public ReadOnly Property AccessPasswordIsLocked() As Boolean
            Get
                Dim iIndex As Integer = -1
                If (Me.Reserved IsNot Nothing AndAlso Me.Reserved.IsValid) Then
                    iIndex = Me.FindDataInfo(Me.Reserved.LockedList, 2, 2)
                End If
                Return (iIndex <> -1)
            End Get
        End Property

        ''' <summary>
        ''' Get Access Password
        ''' </summary>
        ''' <value>Is Valid or is Locked</value>
        ''' <remarks></remarks>
        Public ReadOnly Property AccessPassword() As String
            Get
                Dim szPassword As String = Nothing

                Dim iIndex As Integer = -1

                If (Me.Reserved IsNot Nothing) Then
                    If (Me.Reserved.IsValid) Then
                        ' Words 2–3, under the same rules as the kill password.
                        iIndex = Me.FindDataInfo(Me.Reserved.VaildDataList, 2, 2)
                    End If
                    If (iIndex <> -1) Then
                        szPassword = Me.GetMemBankHexData(Me.Reserved, 2, 2)
                    Else
                        If (Me.AccessPasswordIsLocked) Then szPassword = Gen2.LOCKED_PASSWORD
                    End If
                End If

                Return szPassword
            End Get
        End Property

    End Class

#End Region

#Region "TagID Info Class"

    ''' <summary>
    ''' Gen2 Tag Info Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("{ToString("", "")}")> _
    Public Class Gen2Tag

        ''' <summary>
        ''' Get EPC Info
        ''' </summary>
        Public ReadOnly EPC As Gen2.EPCInfo

        ''' <summary>
        ''' Get TID Info
        ''' </summary>
        Public ReadOnly TIDInfo As Gen2.TIDInfo

        ''' <summary>
        ''' RFID Tag Mem Bank Collection
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly MemBanks As MemBankRanges

#Region "Info Class Constructor Method"

        ''' <summary>
        ''' Create a new Uninstalled Gen2Tag class
        ''' </summary>
        ''' <param name="oEPC">EPC Info Class</param>
        ''' <param name="oMemBanks">MemBanks Range Data Class</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oEPC As Gen2.EPCInfo, ByVal oMemBanks As MemBankRanges)
            Me.EPC = oEPC
            Me.MemBanks = oMemBanks
            ' oMemBanks and its TID range must be set. TIDInfo stays Nothing when the TID range is
            ' invalid.
            With oMemBanks.TID
                If (.IsValid) Then
                    Me.TIDInfo = New Gen2.TIDInfo(.BankDatas)
                End If
            End With
        End Sub


        ''' <summary>
        ''' Create a new Uninstalled Gen2Tag class
        ''' </summary>
        ''' <param name="szEPC">EPC Info Class</param>
        ''' <param name="oMemBanks">MemBanks Range Data Class</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal szEPC As String, ByVal oMemBanks As Gen2.MemBankRanges)
            Me.new(New Gen2.EPCInfo(szEPC), oMemBanks)
        End Sub

        ''' <summary>
        ''' Create a new Uninstalled Gen2Tag class
        ''' </summary>
        ''' <param name="bEPCs">EPC Bytes</param>
        ''' <param name="oMemBanks">MemBanks Range Data Class</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bEPCs() As Byte, ByVal oMemBanks As Gen2.MemBankRanges)
            Me.new(New Gen2.EPCInfo(bEPCs), oMemBanks)
        End Sub

#End Region

        ''' <summary>
        ''' Tag Memory is contiguous vaild data and have not None Information.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property IsContiguousVaildMemory() As Boolean
            Get
                Dim oMemBanks As MemBankRanges = Me.MemBanks
                Dim bIsVaild As Boolean = True
                With oMemBanks
                    ' Banks that are not valid are skipped, and only valid ones must be fully
                    ' readable. With no valid bank the result is True.
                    For Each oRange As Gen2.MemBankRange In .MemBanks
                        If (bIsVaild AndAlso oRange.IsValid) Then
                            bIsVaild = oRange.IsValidInRange
                            If (bIsVaild = False) Then Exit For
                        End If
                    Next
                End With
                Return bIsVaild
            End Get
        End Property

        ''' <summary>
        ''' Get EPC Hex String
        ''' </summary>
        ''' <value>EPC Code</value>
        ''' <remarks></remarks>
        Public ReadOnly Property EPCHex() As String
            Get
                Dim szEPC As String = Nothing
                If (Me.EPC IsNot Nothing) Then szEPC = Me.EPC.QueryEPC
                Return szEPC
            End Get
        End Property

        ''' <summary>
        ''' Get TID Hex String
        ''' </summary>
        ''' <value>TID Code</value>
        ''' <remarks></remarks>
        Public ReadOnly Property TIDHex() As String
            Get
                Dim szTID As String = Nothing
                If (Me.TIDInfo IsNot Nothing) Then szTID = Me.TIDInfo.TID
                Return szTID
            End Get
        End Property

        ''' <summary>
        ''' Display Tag Data Info String
        ''' </summary>
        ''' <param name="szDelimiter">Delimiter</param>
        ''' <remarks></remarks>
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            Dim oBuilder As New TextRecordBuilder(szDelimiter)
            oBuilder.AppendNewField("EPC: ")
            If (Me.EPC IsNot Nothing) Then
                ' The widening conversion gives QueryEPC, the raw hex including PC and XPC.
                oBuilder.Append(CType(Me.EPC, String))
            Else
                oBuilder.Append("<Empty>")
            End If
            If (Me.TIDInfo IsNot Nothing) Then oBuilder.AppendNewField(Me.TIDInfo.ToString(szDelimiter))
            If (Me.MemBanks IsNot Nothing) Then oBuilder.AppendNewField(Me.MemBanks.ToString(szDelimiter))
            Return oBuilder.ToString()
        End Function

        ''' <summary>
        ''' Tag Data Info String
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return Me.ToString(Environment.NewLine)
        End Function

    End Class

#Region "EPC Info Class"

    ''' <summary>
    ''' EPC Info Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("EPC: {QueryEPC}")> _
    Public Class EPCInfo

        ''' <summary>
        ''' Query Hex String
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly QueryEPC As String

        ''' <summary>
        ''' EPC
        ''' </summary>
        Public ReadOnly EPC As String

        ''' <summary>
        ''' XPC
        ''' </summary>
        Public ReadOnly XPC As String

        ''' <summary>
        ''' User Memory Indicator
        ''' </summary>
        Public ReadOnly UMI As Boolean

        ''' <summary>
        ''' GS1 Application
        ''' </summary>
        Public ReadOnly IsGS1EPCglobalApplication As Boolean

        ''' <summary>
        ''' AFI
        ''' </summary>
        Public ReadOnly AFI As Integer

        ''' <summary>
        ''' Battery Assisted Cataloging
        ''' </summary>
        Public ReadOnly IsBatteryAssisted As Boolean

#Region "Class Explicit or Implicit Operator Method"

        ''' <summary>
        ''' Explicit Converts EPC Info Class to EPC Hex String
        ''' </summary>
        ''' <param name="oEPCInfo">EPC Info</param>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(ByVal oEPCInfo As Gen2.EPCInfo) As String
            ' A Nothing EPCInfo converts to Nothing, which VB string concatenation treats as an
            ' empty string.
            Return GetQueryEPCHex(oEPCInfo)
        End Operator

        ''' <summary>
        ''' Explicit Converts EPC Hex String to EPC Info Class
        ''' </summary>
        ''' <param name="szEPC">EPC Hex String</param>
        ''' <remarks></remarks>
        Public Shared Narrowing Operator CType(ByVal szEPC As String) As Gen2.EPCInfo
            ' Nothing stays Nothing rather than turning into an EPCInfo with every field invalid.
            Dim oInfo As Gen2.EPCInfo = Nothing
            If (szEPC IsNot Nothing) Then
                oInfo = New EPCInfo(szEPC)
            End If
            Return oInfo
        End Operator

        ''' <summary>
        ''' Explicit Converts EPC Bytes to EPC Info Class
        ''' </summary>
        ''' <param name="bEPCs">EPC Hex String</param>
        ''' <remarks></remarks>
        Public Shared Narrowing Operator CType(ByVal bEPCs() As Byte) As Gen2.EPCInfo
            Dim oInfo As Gen2.EPCInfo = Nothing
            If (bEPCs IsNot Nothing) Then
                oInfo = New EPCInfo(bEPCs)
            End If
            Return oInfo
        End Operator

        ''' <summary>
        ''' Explicit Converts EPC Info Class to EPC Hex Code String
        ''' </summary>
        ''' <param name="oEPCInfo">EPC Info</param>
        ''' <remarks></remarks>
        Private Shared Function GetQueryEPCHex(ByVal oEPCInfo As Gen2.EPCInfo) As String
            Dim szEPC As String = Nothing
            If (oEPCInfo IsNot Nothing) Then szEPC = oEPCInfo.QueryEPC
            Return szEPC
        End Function

#End Region

        ''' <summary>
        ''' Both &amp; and + concatenate QueryEPC, the raw hex including PC and XPC, not the EPC
        ''' field.
        ''' </summary>
        Public Shared Operator &(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String


            Return szText & GetQueryEPCHex(oEPCInfo)
        End Operator

        Public Shared Operator &(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String


            Return GetQueryEPCHex(oEPCInfo) + szText
        End Operator

        Public Shared Operator +(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
            Return szText & GetQueryEPCHex(oEPCInfo)
        End Operator

        Public Shared Operator +(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
            Return GetQueryEPCHex(oEPCInfo) & szText
        End Operator

#Region "Class Constructor Method"

        ''' <summary>
        ''' Create a new Uninstalled EPCInfo Class
        ''' </summary>
        ''' <param name="szEPC">EPC Info</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal szEPC As String)
            Me.New(modByte.HexToBytes(szEPC))
        End Sub

        ''' <summary>
        ''' Create a new Uninstalled EPCInfo Class
        ''' </summary>
        ''' <param name="bEPCs">EPC Info</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bEPCs() As Byte)
            ' The input is the PC word, then any XPC words, then the EPC. QueryEPC always keeps
            ' the raw hex of the whole input, even when the rest fails to parse.
            Dim bIsVaild As Boolean = False
            Dim iEPCWordLength As Integer = 0
            Dim iEPCByteLength As Integer
            If (bEPCs IsNot Nothing) Then
                Me.QueryEPC = BitConverter.ToString(bEPCs).Replace("-", "")
            Else
                Me.QueryEPC = Nothing
            End If

            Dim szXPC As String = Nothing
            Dim szEPC As String = Nothing

            ' Nothing for Boolean and Integer is False and 0 in VB.
            Dim bSessionIsUMI As Boolean = Nothing
            Dim bSessionIsGS1EPCglobalApplication As Boolean
            Dim iSessionAFI As Integer = Nothing
            Dim bSessionIsBatteryAssisted As Boolean

            ' An XPC flag combined with a zero length makes bEPCs(2) or bEPCs(3) read past the
            ' end. The Catch turns that into an invalid result instead of an exception.
            Try

                If (bEPCs IsNot Nothing) Then
                    Dim iTotal As Integer = bEPCs.Length
                    If (iTotal >= Gen2.PC_BYTE_LENGTH) Then
                        ' The top five bits of the PC high byte give the length in words of
                        ' everything after the PC, XPC words included. The data is accepted only
                        ' when its size is exactly the PC plus that length. For example, PC high
                        ' byte 0x30 means 6 words and needs exactly 14 bytes.
                        iEPCWordLength = (CInt(bEPCs(0)) And &HF8) >> 3
                        iEPCByteLength = iEPCWordLength << 1
                        If (Gen2.PC_BYTE_LENGTH + iEPCByteLength = iTotal) Then bIsVaild = True
                    End If
                End If

                If (bIsVaild) Then

                    Dim iSessionXPCLen As Integer
                    Dim iPCByte0 As Integer = bEPCs(0)

                    iSessionXPCLen = 0 ' XPC Len Flag
                    ' Bit 0x04 of the PC high byte sets UMI.
                    If ((iPCByte0 And &H4) <> 0) Then ' UMI
                        bSessionIsUMI = True
                    End If

                    ' Bit 0x02 means one XPC word follows the PC. If that word's top bit (byte 2,
                    ' 0x80) is set, a second XPC word follows as well. Byte 3 bit 0x80 sets
                    ' IsBatteryAssisted.
                    If ((iPCByte0 And &H2) <> 0) Then
                        iSessionXPCLen += 1
                        If ((bEPCs(2) And &H80) <> 0) Then
                            iSessionXPCLen += 1
                        End If

                        If ((bEPCs(3) And &H80) <> 0) Then bSessionIsBatteryAssisted = True
                    End If

                    ' Bit 0x01 is the toggle. Clear, IsGS1EPCglobalApplication is set and AFI keeps
                    ' 0; set, the low PC byte is stored as AFI.
                    If ((iPCByte0 And &H1) = 0) Then
                        bSessionIsGS1EPCglobalApplication = True
                    Else
                        iSessionAFI = bEPCs(1)
                    End If

                    ' XPC words are counted in the PC length, so they are subtracted to get the
                    ' EPC word count alone.
                    iEPCWordLength -= iSessionXPCLen

                    ' The PC is rebuilt with its length field set to the EPC-only word count,
                    ' keeping the low three bits of the high byte and the whole low byte. PC
                    ' 0x3200 with one XPC word: length 6 becomes 5, 0x28 Or 0x02 = 0x2A, giving
                    ' "2A00".
                    Dim iSessionIntPC As Integer = ((iEPCWordLength << 3 Or iPCByte0 And 7) And &HFF) << 8 Or bEPCs(1)
                    ' PadLeft keeps four hex digits when the high byte is below 0x10.
                    Dim szPC As String = iSessionIntPC.ToString("X").PadLeft(4, "0"c)

                    If (iSessionXPCLen > 0) Then
                        ' The XPC word count becomes a byte count here, and the XPC hex starts
                        ' right after the PC.
                        iSessionXPCLen = iSessionXPCLen << 1
                        iEPCByteLength = iEPCByteLength - iSessionXPCLen
                        szXPC = BitConverter.ToString(bEPCs, Gen2.PC_BYTE_LENGTH, iSessionXPCLen).Replace("-", "")
                    End If

                    szEPC = szPC

                    ' EPC holds the rebuilt PC followed by the EPC bytes, with XPC left out. If
                    ' the EPC slice does not fit, only the PC hex remains.
                    If (Gen2.PC_BYTE_LENGTH + iSessionXPCLen < bEPCs.Length AndAlso Gen2.PC_BYTE_LENGTH + iSessionXPCLen + iEPCByteLength <= bEPCs.Length) Then _
                                        szEPC = szEPC & BitConverter.ToString(bEPCs, Gen2.PC_BYTE_LENGTH + iSessionXPCLen, iEPCByteLength).Replace("-", "")
                End If
            Catch ex As Exception
                bIsVaild = False
            End Try

            ' On any failure every decoded field goes back to its invalid value. AFI is -1 only
            ' here, so -1 marks a failed parse, while 0 can mean a parsed AFI of 0 or the GS1
            ' case.
            If (bIsVaild = False) Then
                szXPC = Nothing
                szEPC = Nothing
                bSessionIsUMI = False
                bSessionIsGS1EPCglobalApplication = False
                bSessionIsBatteryAssisted = False
                iSessionAFI = -1
            End If

            Me.XPC = szXPC
            Me.EPC = szEPC
            Me.UMI = bSessionIsUMI
            Me.IsGS1EPCglobalApplication = bSessionIsGS1EPCglobalApplication
            Me.AFI = iSessionAFI
            Me.IsBatteryAssisted = bSessionIsBatteryAssisted
        End Sub

#End Region

        ''' <summary>
        ''' EPC Info String, Current is EPC Hex String
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return Me.QueryEPC
        End Function


    End Class

#End Region

#Region "TID Info Class"

    ''' <summary>
    ''' UHF Gen 2(UHFC1G2) Tag Type Identification(TID) Info Class
    ''' </summary>
    <DebuggerNonUserCode(), DebuggerDisplay("Model: {ModelName}, TID: {TID}, S/N: {SerialNumber}")> _
    Public Class TIDInfo

#Region "TID Enum Info"

        ''' <summary>
        ''' Class Identifier Constants
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum ClassIDConstants As Integer
            <Description("APACS (ISO/IEC 7816-6)")> _
            ISO_IEC_7816_6 = &HE0
            <Description("UHF Class 1 Gen 2")> _
            UHFC1G2 = &HE2
        End Enum

#End Region

#Region "Manufacturer ID Info Class"

        ''' <summary>
        ''' Manufacturer Info Class
        ''' </summary>
        <DebuggerNonUserCode()> Private Class ManufacturerInfo

            ''' <summary>
            ''' ManufacturerID
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly ManufacturerID As Integer

            ''' <summary>
            ''' Manufacturer
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Manufacturer As String

            ''' <summary>
            ''' Create new Uninitialized Manufacturer Class
            ''' </summary>
            ''' <param name="iManufacturerID">Manufacturer ID, value is 0 to 255.</param>
            ''' <param name="szManufacturer">Manufacturer Name</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iManufacturerID As Integer, ByVal szManufacturer As String)
                Me.ManufacturerID = iManufacturerID
                Me.Manufacturer = szManufacturer
            End Sub

        End Class

        ''' <summary>
        ''' APACS(ISO/IEC) Manufacturer ID List Class
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}")> _
        Private Class APACSManufacturerInfoList
            Inherits Generic.List(Of ManufacturerInfo)

            ''' <summary>
            ''' Unknown Manufacturer
            ''' </summary>
            Public Shared ReadOnly UnknownManufacturer As New ManufacturerInfo(-1, "Unkonwn")

            ''' <summary>
            ''' Create a new Uninstanced APACSManufacturerInfoList Class
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub New()
                MyBase.New()
                ' The unknown entry with ID -1 is in every list, so Find(-1) returns it rather
                ' than Nothing.
                Me.Add(Gen2.TIDInfo.APACSManufacturerInfoList.UnknownManufacturer)
                Me.Add(1, "Motorola")
                Me.Add(2, "STMicroelectronics SA")
                Me.Add(3, "Hitachi, Ltd")
                Me.Add(4, Gen2.TIDInfo.DesignerNXP)
                Me.Add(5, "Infineon Technologies AG")
                Me.Add(6, "Cylink")
                Me.Add(7, "Texas Instrument")
                Me.Add(8, "Fujitsu Limited")
                Me.Add(9, "Matsushita Electronics Corporation, Semiconductor Company")
                Me.Add(10, "NEC")
                Me.Add(11, "Oki Electric Industry Co. Ltd")
                Me.Add(12, "Toshiba Corp.")
                Me.Add(13, "Mitsubishi Electric Corp.")
                Me.Add(14, "Samsung Electronics Co. Ltd")
                Me.Add(15, "Hynix")
                Me.Add(16, "LG-Semiconductors Co. Ltd")
                Me.Add(17, "Emosyn-EM Microelectronics")
                Me.Add(18, "INSIDE Technology")
                Me.Add(19, "ORGA Kartensysteme GmbH")
                Me.Add(20, "SHARP Corporation")
                Me.Add(21, "ATMEL")
                Me.Add(22, "EM Microelectronic-Marin SA")
                Me.Add(23, "SMARTRAC TECHNOLOGY GmbH")
                Me.Add(24, "ZMD AG")
                Me.Add(25, "XICOR, Inc.")
                Me.Add(26, "Sony Corporation")
                Me.Add(27, "Malaysia Microelectronic Solutions Sdn. Bhd")
                Me.Add(28, "Emosyn")
                Me.Add(29, "Shanghai Fudan Microelectronics Co. Ltd.")
                Me.Add(30, "Magellan Technology Pty Limited")
                Me.Add(31, "Melexis NV BO")
                Me.Add(32, "Renesas Technology Corp.")
                Me.Add(33, "TAGSYS")
                Me.Add(34, "Transcore")
                Me.Add(35, "Shanghai belling corp., ltd.")
                Me.Add(36, "Masktech Germany Gmbh")
                Me.Add(37, "Innovision Research and Technology Plc")
                Me.Add(38, "Hitachi ULSI Systems Co., Ltd.")
                Me.Add(39, "Yubico AB")
                Me.Add(40, "Ricoh")
                Me.Add(41, "ASK")
                Me.Add(42, "Unicore Microsystems, LLC")
                Me.Add(43, "Dallas Semiconductor/Maxim")
                Me.Add(44, "Impinj, Inc.")
                Me.Add(45, "RightPlug Alliance")
                Me.Add(46, "Broadcom Corporation")
                Me.Add(47, "MStar Semiconductor, Inc")
                Me.Add(48, "BeeDar Technology Inc.")
                Me.Add(49, "RFIDsec")
                Me.Add(50, "Schweizer Electronic AG")
                Me.Add(51, "AMIC Technology Corp")
                Me.Add(52, "Mikron JSC")
                Me.Add(53, "Fraunhofer Institute for Photonic Microsystems")
                Me.Add(54, "IDS Microchip AG")
                Me.Add(55, "Kovio")
                Me.Add(56, "HMT Microelectronic Ltd")
                Me.Add(57, "Silicon Craft Technology")
                Me.Add(58, "Advanced Film Device Inc.")
                Me.Add(59, "Nitecrest Ltd")
                Me.Add(60, "Verayo Inc.")
                Me.Add(61, "HID Global")
                Me.Add(62, "Productivity Engineering Gmbh")
                Me.Add(63, "Austriamicrosystems AG (reserved)")
                Me.Add(64, "Gemalto SA")
                Me.Add(65, "Renesas Electronics Corporation")
                Me.Add(66, "3Alogics Inc")
                Me.Add(67, "Top TroniQ Asia Limited")
                Me.Add(68, "Gentag Inc (USA)")
                Me.Add(69, "Invengo Information Technology Co.Ltd")
                Me.Add(70, "Guangzhou Sysur Microelectronics, Inc")
                Me.Add(71, "CEITEC S.A.")
                Me.Add(72, "Shanghai Quanray Electronics Co. Ltd.")
                Me.Add(73, "MediaTek Inc")
                Me.Add(74, "Angstrem PJSC")
                Me.Add(75, "Celisic Semiconductor (Hong Kong) Limited")
                Me.Add(76, "LEGIC Identsystems AG")
                Me.Add(77, "Balluff GmbH")
                Me.Add(78, "Oberthur Technologies")
                Me.Add(79, "Silterra Malaysia Sdn. Bhd.")
                Me.Add(80, "DELTA Danish Electronics, Light & Acoustics")
                Me.Add(81, "Giesecke & Devrient GmbH")
                Me.Add(82, "Shenzhen China Vision Microelectronics Co., Ltd.")
                Me.Add(83, "Shanghai Feiju Microelectronics Co. Ltd.")
                Me.Add(84, "Intel Corporation")
                Me.Add(85, "Microsensys GmbH")
                Me.Add(86, "Sonix Technology Co., Ltd.")
                Me.Add(87, "Qualcomm Technologies Inc")
                Me.Add(88, "Realtek Semiconductor Corp")
                Me.Add(89, "Freevision Technologies Co. Ltd")
                Me.Add(90, "Giantec Semiconductor Inc.")
                Me.Add(91, "JSC Angstrem-T")
                Me.Add(92, "STARCHIP")
                Me.Add(93, "SPIRTECH")
                Me.Add(94, "GANTNER Electronic GmbH")
                Me.Add(95, "Nordic Semiconductor")
                Me.Add(96, "Verisiti Inc")
                Me.Add(97, "Wearlinks Technology Inc.")
                Me.Add(98, "Userstar Information Systems Co., Ltd")
                Me.Add(99, "Pragmatic Printing Ltd.")
                Me.Add(100, "Association of the Laboratory of Integral Technological Systems -LSI-TEC")
                Me.Add(101, "Tendyron Corporation")
                Me.Add(102, "MUTO Smart Co., Ltd.")
                Me.Add(103, "ON Semiconductor")
                Me.Add(104, "TÜBİTAK BİLGEM")
                Me.Add(105, "Huada Semiconductor Co., Ltd")
                Me.Add(106, "SEVENEY")
                Me.Add(107, "ISSM")
                Me.Add(108, "Wisesec Ltd")
                ' Add replaces by ID, so the order of these calls does not affect lookups by ID.
                Me.Add(126, "Holtek")
                Me.Add(125, "SATO Vicinity")
                Me.Add(124, "DB HiTek Co Ltd")
            End Sub

            ''' <summary>
            ''' Create a new Uninstanced APACSManufacturerInfoList Class
            ''' </summary>
            ''' <param name="oManufacturers">Manufacturer Info Array</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal ParamArray oManufacturers() As ManufacturerInfo)
                Me.New()
                Me.Add(oManufacturers)
            End Sub

            ''' <summary>
            ''' Find Manufacturer By Manufacturer ID
            ''' </summary>
            ''' <param name="iManufacturerID">Manufacturer ID</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal iManufacturerID As Integer) As ManufacturerInfo
                Dim oManufacturer As ManufacturerInfo = Nothing
                For Each oItem As ManufacturerInfo In Me
                    oManufacturer = oItem
                    ' Returns the first entry with that ID, or Nothing.
                    If (oManufacturer.ManufacturerID = iManufacturerID) Then Exit For
                    oManufacturer = Nothing
                Next
                Return oManufacturer
            End Function

            ''' <summary>
            ''' Find Manufacturer By Manufacturer
            ''' </summary>
            ''' <param name="szManufacturer">Manufacturer</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal szManufacturer As String) As ManufacturerInfo
                Dim oManufacturer As ManufacturerInfo = Nothing
                If (szManufacturer IsNot Nothing) Then
                    ' Two short forms are mapped to the full names from the constants before
                    ' comparing, and the comparison ignores case.
                    Select Case szManufacturer.ToUpper()
                        Case "ALIEN"
                            szManufacturer = Gen2.TIDInfo.DesignerAlien
                        Case "NXP"
                            szManufacturer = Gen2.TIDInfo.DesignerNXP
                        Case Else
                    End Select
                    For Each oItem As ManufacturerInfo In Me
                        oManufacturer = oItem
                        If (String.Compare(oManufacturer.Manufacturer, szManufacturer, True) = 0) Then Exit For
                        oManufacturer = Nothing
                    Next
                End If
                Return oManufacturer
            End Function

            ''' <summary>
            ''' Find Manufacturer By Manufacturer
            ''' </summary>
            ''' <param name="oManufacturerInfo">Manufacturer Info</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
                Dim oManufacturer As ManufacturerInfo = Nothing
                If (oManufacturerInfo IsNot Nothing) Then oManufacturer = Me.Find(oManufacturerInfo.ManufacturerID)
                Return oManufacturer
            End Function

            ''' <summary>
            ''' Add Or Replacement Manufacturer
            ''' </summary>
            ''' <param name="oManufacturerInfo">Manufacturer ID Info</param>
            ''' <remarks></remarks>
            Public Shadows Function Add(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
                ' An entry with the same ID is removed first and the new one appended at the end,
                ' so IDs stay unique.
                Dim oManufacturer As ManufacturerInfo = Me.Find(oManufacturerInfo)
                If (oManufacturer IsNot Nothing) Then Me.Remove(oManufacturer)
                oManufacturer = oManufacturerInfo
                MyBase.Add(oManufacturer)
                Return oManufacturer
            End Function

            ''' <summary>
            ''' Add Or Replacement Manufacturer
            ''' </summary>
            ''' <param name="iManufacturerID">Manufacturer ID</param>
            ''' <param name="szManufacturer">Manufacturer Name</param>
            ''' <remarks></remarks>
            Public Shadows Function Add(ByVal iManufacturerID As Integer, ByVal szManufacturer As String) As ManufacturerInfo
                Return Me.Add(New ManufacturerInfo(iManufacturerID, szManufacturer))
            End Function

            ''' <summary>
            ''' Add Or Replacement Manufacturer
            ''' </summary>
            ''' <param name="oManufacturerInfos">Manufacturer Info Array</param>
            ''' <remarks></remarks>
            Public Shadows Sub Add(ByVal ParamArray oManufacturerInfos() As ManufacturerInfo)
                ' Nothing or an empty array adds nothing.
                If (oManufacturerInfos IsNot Nothing AndAlso oManufacturerInfos.Length > 0) Then
                    For Each oItem As ManufacturerInfo In oManufacturerInfos
                        Me.Add(oItem)
                    Next
                End If
            End Sub

        End Class


#End Region

#Region "PIC Designer Class"

#Region "Model Number Info Class"

        ''' <summary>
        ''' Model Number Info Class
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")> _
        Public Class ModelNumberInfo

            ''' <summary>
            ''' Model Number
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly ModelNumber As Integer

            ''' <summary>
            ''' Product
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Product As String

            ''' <summary>
            ''' Create new Uninitialized ModelNumberInfo Class
            ''' </summary>
            ''' <param name="iModelNumber">Model Number</param>
            ''' <param name="szProduct">Product Name</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String)
                Me.ModelNumber = iModelNumber
                Me.Product = szProduct
            End Sub

        End Class

        ''' <summary>
        ''' Model Number with Serial Number Info Class
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")> _
        Public Class ModelNumberWithSerialNumberInfo
            Inherits ModelNumberInfo

            ''' <summary>
            ''' Serial Number Info
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly SerialNumber As Gen2.TIDInfo.SerialNumberInfo

            ''' <summary>
            ''' Create new Uninitialized ModelNumberWithSerialNumberInfo Class
            ''' </summary>
            ''' <param name="iModelNumber">Model Number</param>
            ''' <param name="szProduct">Product Name</param>
            ''' <param name="oSerialNumber">Serial Number Info</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String, ByVal oSerialNumber As Gen2.TIDInfo.SerialNumberInfo)
                MyBase.New(iModelNumber, szProduct)
                Me.SerialNumber = oSerialNumber
            End Sub

            ''' <summary>
            ''' Create new Uninitialized ModelNumberWithSerialNumberInfo Class
            ''' </summary>
            ''' <param name="iModelNumber">Model Number</param>
            ''' <param name="szProduct">Product Name</param>
            ''' <param name="iSNWordOffset">Serial Number Word Offset</param>
            ''' <param name="iSNWordLength">Serial Number Word Length</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String, ByVal iSNWordOffset As Integer, ByVal iSNWordLength As Integer)
                Me.New(iModelNumber, szProduct, New SerialNumberInfo(iSNWordOffset, iSNWordLength))
            End Sub

        End Class

        ''' <summary>
        ''' Serial Number Info Class
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("Offset: {Offset}, Length: {Length}")> _
        Public Class SerialNumberInfo

            ''' <summary>
            ''' Serial Number Word Offset
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Offset As Integer

            ''' <summary>
            ''' Serial Number Word Length
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Length As Integer

            ''' <summary>
            ''' Create new Uninitialized SerialNumberInfo Class
            ''' </summary>
            ''' <param name="iWordOffset">Serial Number Word Offset</param>
            ''' <param name="iWordLength">Serial Number Word Length</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iWordOffset As Integer, ByVal iWordLength As Integer)
                ' Offset and length are in words; ByteOffset and ByteLength double them.
                Me.Offset = iWordOffset
                Me.Length = iWordLength
            End Sub

            ''' <summary>
            ''' Serial Number Byte Offset
            ''' </summary>
            ''' <value>Bytes</value>
            ''' <remarks></remarks>
            Public ReadOnly Property ByteOffset() As Integer
                Get
                    Return Me.Offset << 1
                End Get
            End Property

            ''' <summary>
            ''' Serial Number Byte Length
            ''' </summary>
            ''' <value>Bytes</value>
            ''' <remarks></remarks>
            Public ReadOnly Property ByteLength() As Integer
                Get
                    Return Me.Length << 1
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Designer Info Class
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("MDID: {MDID}, Designer: {Designer}, Model Count: {ModelNumberCount}")> _
        Public Class DesignerInfo

            ''' <summary>
            ''' Designer ID
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly MDID As Integer

            ''' <summary>
            ''' Designer
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly Designer As String

            ''' <summary>
            ''' Model Number Info List
            ''' </summary>
            ''' <remarks></remarks>
            Public ReadOnly ModelNumbers As Generic.List(Of ModelNumberInfo)

            ''' <summary>
            ''' Create new Uninitialized Designer Info Class
            ''' </summary>
            ''' <param name="iMDID">MDID(PIC Designer ID)</param>
            ''' <param name="szDesigner">Designer</param>
            ''' <param name="oModelNumbers">Model Number Info Array</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iMDID As Integer, ByVal szDesigner As String, ByVal ParamArray oModelNumbers() As ModelNumberInfo)
                Me.MDID = iMDID
                Me.Designer = szDesigner

                Me.ModelNumbers = New Generic.List(Of ModelNumberInfo)()

                ' Nothing or an empty array leaves ModelNumbers empty.
                Me.Add(oModelNumbers)
            End Sub

            ''' <summary>
            ''' Find Model Info
            ''' </summary>
            ''' <param name="iModelNumber">Model Number</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal iModelNumber As Integer) As ModelNumberInfo
                Dim oModel As ModelNumberInfo = Nothing
                For Each oItem As ModelNumberInfo In Me.ModelNumbers
                    oModel = oItem
                    If (oModel.ModelNumber = iModelNumber) Then Exit For
                    oModel = Nothing
                Next
                Return oModel
            End Function

            ''' <summary>
            ''' Find Model Info
            ''' </summary>
            ''' <param name="szProduct">Product Name</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal szProduct As String) As ModelNumberInfo
                Dim oModel As ModelNumberInfo = Nothing
                For Each oItem As ModelNumberInfo In Me.ModelNumbers
                    oModel = oItem
                    ' Case-insensitive; returns the first match in list order.
                    If (String.Compare(oModel.Product, szProduct, True) = 0) Then Exit For
                    oModel = Nothing
                Next
                Return oModel
            End Function

            ''' <summary>
            ''' Find Model Info
            ''' </summary>
            ''' <param name="oModelNumber">Model Number Info</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
                Dim oModel As ModelNumberInfo = Nothing
                If (oModelNumber IsNot Nothing) Then oModel = Me.Find(oModelNumber.ModelNumber)
                Return oModel
            End Function

            ''' <summary>
            ''' Add Or Replacement Model Info
            ''' </summary>
            ''' <param name="oModelNumber">Model Number Info</param>
            ''' <remarks></remarks>
            Public Function Add(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
                ' A model with the same number is replaced, so the number is the key while product
                ' names may repeat.
                Dim oModel As ModelNumberInfo = Me.Find(oModelNumber)
                If (oModel IsNot Nothing) Then Me.ModelNumbers.Remove(oModel)
                oModel = oModelNumber
                Me.ModelNumbers.Add(oModel)
                Return oModel
            End Function

            ''' <summary>
            ''' Add Or Replacement Model Info
            ''' </summary>
            ''' <param name="iModelNumber">Model Number</param>
            ''' <param name="szProduct">Product Name</param>
            ''' <remarks></remarks>
            Public Function Add(ByVal iModelNumber As Integer, ByVal szProduct As String) As ModelNumberInfo
                Return Me.Add(New ModelNumberInfo(iModelNumber, szProduct))
            End Function

            ''' <summary>
            ''' Add Or Replacement Model Info
            ''' </summary>
            ''' <param name="iModelNumber">Model Number</param>
            ''' <param name="szProduct">Product Name</param>
            ''' <param name="iSNWordOffset">Serial Number Word Offset</param>
            ''' <param name="iSNWordLength">Serial Number Word Length</param>
            ''' <remarks></remarks>
            Public Function Add(ByVal iModelNumber As Integer, ByVal szProduct As String, ByVal iSNWordOffset As Integer, ByVal iSNWordLength As Integer) As ModelNumberInfo
                Return Me.Add(New ModelNumberWithSerialNumberInfo(iModelNumber, szProduct, iSNWordOffset, iSNWordLength))
            End Function

            ''' <summary>
            ''' Add Or Replacement Model Info
            ''' </summary>
            ''' <param name="oModelNumbers">Model Number Info Array</param>
            ''' <remarks></remarks>
            Public Sub Add(ByVal ParamArray oModelNumbers() As ModelNumberInfo)
                If (oModelNumbers IsNot Nothing AndAlso oModelNumbers.Length > 0) Then
                    For Each oItem As ModelNumberInfo In oModelNumbers
                        Me.Add(oItem)
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Get Model Total
            ''' </summary>
            ''' <value>Total</value>
            ''' <remarks></remarks>
            Public ReadOnly Property ModelNumberCount() As Integer
                Get
                    Return Me.ModelNumbers.Count
                End Get
            End Property

        End Class

        ''' <summary>
        ''' PIC Designer List Class
        ''' </summary>
        <DebuggerNonUserCode(), DebuggerDisplay("Count: {Count}")> _
        Public Class DesignerInfoList
            Inherits Generic.List(Of DesignerInfo)

            ''' <summary>
            ''' Unkown Designer
            ''' </summary>
            Public Shared ReadOnly UnknownDesigner As New DesignerInfo(-1, "Unkonwn", New ModelNumberInfo() {New ModelNumberInfo(-1, "Unkonwn")})

            ''' <summary>
            ''' Unkown ModelNumber
            ''' </summary>
            Public Shared ReadOnly Property UnknownModelNumber() As ModelNumberInfo
                Get
                    ' Item 0 of the shared unknown designer, the only model it is created with.
                    Return Gen2.TIDInfo.DesignerInfoList.UnknownDesigner.ModelNumbers.Item(0)
                End Get
            End Property

            ''' <summary>
            ''' Create a new Uninstanced DesignerInfoList Class
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub New()
                MyBase.New()
                ' The unknown designer (MDID -1) is the same object in every list instance.
                Me.Add(Gen2.TIDInfo.DesignerInfoList.UnknownDesigner)
                ' Add returns the new designer so models can be attached in the With block. A
                ' later Add with the same MDID replaces the designer and all its models.
                With Me.Add(1, "Impinj")
                    .Add(368, "Monza R6-P")
                    .Add(369, "Monza S6-C")
                    .Add(352, "Monza R6")
                    .Add(304, "Monza 5")
                    .Add(256, "Monza 4D")
                    .Add(268, "Monza 4E")
                    .Add(261, "Monza 4QT")
                    .Add(276, "Monza 4i")
                    .Add(320, "Monza X-2K Dura")
                    .Add(336, "Monza X-8K Dura")
                    .Add(147, "Monza 3")
                    .Add(113, "Monza 2")
                End With
                Me.Add(2, "Texas Instruments")
                With Me.Add(3, Gen2.TIDInfo.DesignerAlien)
                    .Add(1041, "Higgs-2")
                    ' The serial is at word offset 2 with a length of 4 words (64 bits), which is
                    ' bytes 4–11 of the TID.
                    .Add(1042, "Higgs-3", BitsToWords(32), BitsToWords(64))
                    .Add(1044, "Higgs-4", BitsToWords(32), BitsToWords(64))
                    .Add(2065, "Higgs-EC")
                    .Add(2081, "Higgs-9")
                End With
                Me.Add(4, "Intelleflex")
                Me.Add(5, "Atmel")
                With Me.Add(6, Gen2.TIDInfo.DesignerNXP)
                    .Add(1, "UCODE 2 G2")
                    .Add(2, "UCODE 2 G2X")
                    .Add(3, "UCODE 2 G2XM")
                    .Add(4, "UCODE 2 G2XL")
                    .Add(2054, "UCODE 2 G2iL")
                    ' Several model numbers share one product name. Lookups by name return only
                    ' the first one listed.
                    .Add(2310, "UCODE 2 G2iL")
                    .Add(2822, "UCODE 2 G2iL")
                    .Add(2055, "UCODE 2 G2iL+")
                    .Add(2311, "UCODE 2 G2iL+")
                    .Add(2823, "UCODE 2 G2iL+")
                    .Add(2058, "UCODE 2 G2iM")
                    .Add(2059, "UCODE 2 G2iM+")
                    .Add(2064, "UCODE 7")
                    .Add(2192, "UCODE 7 (V1)")
                    .Add(2065, "UCODE 7m")
                    .Add(2061, "UCODE I2C(SL3S4011)")
                    .Add(2189, "UCODE I2C(SL3S4021)")
                    .Add(2194, "UCODE DNA")
                    .Add(2196, "UCODE 8")
                    .Add(2452, "UCODE 8m")
                    .Add(3346, "UCODE 7xm-1k")
                    .Add(3858, "UCODE 7xm-2k")
                    .Add(3474, "UCODE UCODE 7xm+")
                End With
                Me.Add(7, "ST Microelectronics")
                Me.Add(8, "EP Microelectronics")
                Me.Add(9, "Motorola (formerly Symbol Technologies)")
                Me.Add(10, "Sentech Snd Bhd")
                With Me.Add(11, "EM Microelectronics")
                    .Add(1, "EM4324")
                    .Add(2, "EM4324 (Tamper Detection)")
                    .Add(64, "EM4325")
                    ' Variants 65–71.
                    For i As Integer = 1 To 7
                        .Add(64 + i, "EM4325-" & i)
                    Next
                    .Add(160, "EM4423")
                    .Add(161, "EM4423 (Large EPC Memory)")
                    .Add(192, "EM4126")
                    ' Variants 193–199.
                    For i As Integer = 1 To 7
                        .Add(192 + i, "EM4126-" & i)
                    Next
                    .Add(128, "EM4124")
                    For i As Integer = 1 To 7
                        ' Variants step by eight, from 136 to 184.
                        .Add(128 + (i << 3), "EM4124-" & i)
                    Next
                End With
                Me.Add(12, "Renesas Technology Corp.")
                Me.Add(13, "Mstar")
                Me.Add(14, "Tyco International")
                With Me.Add(15, "Quanray Electronics")
                    .Add(769, "QStar-5")
                    .Add(850, "QStar-35")
                    .Add(1105, "QStar-56")
                    ' This name repeats an earlier entry, so a lookup by this name finds 1105.
                    .Add(2385, "QStar-56")
                End With
                With Me.Add(16, "Fujitsu")
                    .Add(112, "MB97R8050")
                    ' Variants 113–127.
                    For i As Integer = 1 To 15
                        .Add(112 + i, "MB97R8050-" & i)
                    Next
                    .Add(128, "MB97R8110")
                    ' Variants 129–143.
                    For i As Integer = 1 To 15
                        .Add(128 + i, "MB97R8110-" & i)
                    Next
                End With
                Me.Add(17, "LSIS")
                Me.Add(18, "CAEN RFID srl")
                Me.Add(19, "Productivity Engineering Gesellschaft fuer IC Design mbH")
                Me.Add(20, "Federal Electric Corp")
                Me.Add(21, "ON Semiconductor")
                Me.Add(22, "Ramtron")
                Me.Add(23, "Tego")
                Me.Add(24, "Ceitec S.A.")
                Me.Add(25, "CPA Wernher von Braun")
                Me.Add(26, "TransCore")
                Me.Add(27, "Nationz")
                Me.Add(28, "Invengo")
                Me.Add(29, "Kiloway")
                Me.Add(30, "Longjing Microelectronics Co. Ltd.")
                Me.Add(31, "Chipus Microelectronics")
                Me.Add(32, "ORIDAO")
                Me.Add(33, "Maintag")
                Me.Add(34, "Yangzhou Daoyuan Microelectronics Co. Ltd")
                Me.Add(35, "Gate Elektronik")
                Me.Add(36, "RFMicron, Inc.")
                Me.Add(37, "RST-Invent LLC")
                Me.Add(38, "Crystone Technology")
                Me.Add(39, "Shanghai Fudan Microelectronics Group ")
                Me.Add(40, "Farsens")
                Me.Add(41, "Giesecke & Devrient GmbH")
            End Sub

            ''' <summary>
            ''' Create a new Uninstanced DesignerInfoList Class
            ''' </summary>
            ''' <param name="oDesigners">Designer Info Array</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal ParamArray oDesigners() As DesignerInfo)
                Me.New()
                Me.Add(oDesigners)
            End Sub

            ''' <summary>
            ''' Find Designer By MDID
            ''' </summary>
            ''' <param name="iMDID">MDID(PIC Designer ID)</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal iMDID As Integer) As DesignerInfo
                Dim oDesigner As DesignerInfo = Nothing
                For Each oItem As DesignerInfo In Me
                    oDesigner = oItem
                    If (oDesigner.MDID = iMDID) Then Exit For
                    oDesigner = Nothing
                Next
                Return oDesigner
            End Function

            ''' <summary>
            ''' Find Designer By Designer
            ''' </summary>
            ''' <param name="szDesigner">Designer</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal szDesigner As String) As DesignerInfo
                Dim oDesigner As DesignerInfo = Nothing
                If (szDesigner IsNot Nothing) Then
                    Select Case szDesigner.ToUpper()
                        Case "ALIEN"
                            szDesigner = Gen2.TIDInfo.DesignerAlien
                        Case "NXP"
                            szDesigner = Gen2.TIDInfo.DesignerNXP
                        Case Else
                    End Select
                    For Each oItem As DesignerInfo In Me
                        oDesigner = oItem
                        If (String.Compare(oDesigner.Designer, szDesigner, True) = 0) Then Exit For
                        oDesigner = Nothing
                    Next
                End If
                Return oDesigner
            End Function

            ''' <summary>
            ''' Find Designer By Designer
            ''' </summary>
            ''' <param name="oDesignerInfo">Designer Info</param>
            ''' <remarks></remarks>
            Public Function Find(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
                Dim oDesigner As DesignerInfo = Nothing
                If (oDesignerInfo IsNot Nothing) Then oDesigner = Me.Find(oDesignerInfo.MDID)
                Return oDesigner
            End Function

            ''' <summary>
            ''' Add Or Replacement Designer
            ''' </summary>
            ''' <param name="oDesignerInfo">Designer Info</param>
            ''' <remarks></remarks>
            Public Shadows Function Add(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
                ' A designer with the same MDID is removed and the new one appended at the end.
                Dim oDesigner As DesignerInfo = Me.Find(oDesignerInfo)
                If (oDesigner IsNot Nothing) Then Me.Remove(oDesigner)
                oDesigner = oDesignerInfo
                MyBase.Add(oDesigner)
                Return oDesigner
            End Function

            ''' <summary>
            ''' Add Or Replacement Designer
            ''' </summary>
            ''' <param name="iMDID">MDID(PIC Designer ID)</param>
            ''' <param name="szDesigner">Designer</param>
            ''' <remarks></remarks>
            Public Shadows Function Add(ByVal iMDID As Integer, ByVal szDesigner As String) As DesignerInfo
                ' New designers start with no models.
                Return Me.Add(New DesignerInfo(iMDID, szDesigner, New ModelNumberInfo() {}))
            End Function

            ''' <summary>
            ''' Add Or Replacement Designer
            ''' </summary>
            ''' <param name="oDesignerInfos">Designer Info Array</param>
            ''' <remarks></remarks>
            Public Shadows Sub Add(ByVal ParamArray oDesignerInfos() As DesignerInfo)
                If (oDesignerInfos IsNot Nothing AndAlso oDesignerInfos.Length > 0) Then
                    For Each oItem As DesignerInfo In oDesignerInfos
                        Me.Add(oItem)
                    Next
                End If
            End Sub

        End Class

#End Region

#Region "TID Info Class"

        ''' <summary>
        ''' XTID Optional Commands Support Info Class
        ''' </summary>
        <DebuggerNonUserCode()> Public Class OptionalCommandsSupportedInfo

            ''' <summary>
            ''' Defined the maximum EPC word size. Available values range from 0 to 31.
            ''' </summary>
            Public ReadOnly MaxEPCWordSize As Integer

            ''' <summary>
            ''' The Recom bit indicates support for nonauthenticated tag recommissioning commands.
            ''' </summary>
            Public ReadOnly IsRecomSupport As Boolean

            ''' <summary>
            ''' The Access bit indicates support for authenticated tag commands.
            ''' </summary>
            Public ReadOnly IsAccessSupport As Boolean

            ''' <summary>
            ''' The LockEachBank bit indicates that the tag supports locking each memory bank independently.
            ''' </summary>
            Public ReadOnly IsLockEachBankSupport As Boolean

            ''' <summary>
            ''' The AutoUMI bit indicates support for automatic user memory flag setting and management.
            ''' </summary>
            Public ReadOnly IsAutoUserMemoryIndicatorSupport As Boolean

            ''' <summary>
            ''' The PJM bit indicates support for phase jitter modulation.
            ''' </summary>
            Public ReadOnly IsPhaseJitterModulationSupport As Boolean

            ''' <summary>
            ''' The BlockErase bit indicates that the tag implements Block Erase for the USER and reserved memory banks.
            ''' </summary>
            Public ReadOnly IsBlockEraseSupport As Boolean

            ''' <summary>
            ''' The BlockWrite bit indicates that the tag implements Block Write for the User and reserved memory banks.
            ''' </summary>
            Public ReadOnly IsBlockWriteSupport As Boolean

            ''' <summary>
            ''' The BlockPermaLock bit indicates that the tag implements
            ''' </summary>
            Public ReadOnly IsBlockPermaLockSupport As Boolean

            ''' <summary>
            ''' Create new Uninitialized Optional Commands Supported Info Class
            ''' </summary>
            ''' <param name="iValue">Info Value</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iValue As Integer)
                ' Bits 0–4 give the maximum EPC size in words. Each bit from 0x20 to 0x1000 is one
                ' flag, in field order.
                Me.MaxEPCWordSize = iValue And &H1F
                Me.IsRecomSupport = ((iValue And &H20) <> 0)
                Me.IsAccessSupport = ((iValue And &H40) <> 0)
                Me.IsLockEachBankSupport = ((iValue And &H80) <> 0)
                Me.IsAutoUserMemoryIndicatorSupport = ((iValue And &H100) <> 0)
                Me.IsPhaseJitterModulationSupport = ((iValue And &H200) <> 0)
                Me.IsBlockEraseSupport = ((iValue And &H400) <> 0)
                Me.IsBlockWriteSupport = ((iValue And &H800) <> 0)
                Me.IsBlockPermaLockSupport = ((iValue And &H1000) <> 0)
            End Sub

            ''' <summary>
            ''' Get info string
            ''' </summary>
            ''' <remarks></remarks>
            Public Overrides Function ToString() As String
                Dim oTextInfo As New Text.StringBuilder()
                Dim oOptCommandInfo As New Text.StringBuilder()
                Dim szNewLine As String = Environment.NewLine
                oTextInfo.Append("Max EPC Size: ")
                ' Words times 16 gives bits, so the maximum of 31 words shows as 496 bits.
                oTextInfo.Append((Me.MaxEPCWordSize << 4).ToString)
                oTextInfo.Append(" bits")

                If (Me.IsRecomSupport) Then oOptCommandInfo.Append(", Recom")
                If (Me.IsAccessSupport) Then oOptCommandInfo.Append(", Access")
                If (Me.IsLockEachBankSupport) Then oOptCommandInfo.Append(", LockEachBank")
                If (Me.IsAutoUserMemoryIndicatorSupport) Then oOptCommandInfo.Append(", AutoUMI")
                If (Me.IsPhaseJitterModulationSupport) Then oOptCommandInfo.Append(", PJM")
                If (Me.IsBlockEraseSupport) Then oOptCommandInfo.Append(", BlockErase")
                If (Me.IsBlockWriteSupport) Then oOptCommandInfo.Append(", BlockWrite")
                If (Me.IsBlockPermaLockSupport) Then oOptCommandInfo.Append(", BlockPermaLock")

                ' Each flag appends ", name", so the first two characters are dropped. With no
                ' flags the line is left out.
                If (oOptCommandInfo.Length > 2) Then
                    oTextInfo.Append(szNewLine)
                    oTextInfo.Append("Optional Commands Supported: ")
                    oTextInfo.Append(oOptCommandInfo.ToString(2, oOptCommandInfo.Length - 2))
                End If
                oTextInfo.Append(szNewLine)

                Return oTextInfo.ToString()
            End Function

        End Class

        ''' <summary>
        ''' XTID Block Write and Block Erase Info Class
        ''' </summary>
        <DebuggerNonUserCode()> Public Class BlockWriteEraseInfo

            ''' <summary>
            ''' This field has two meanings, the true nature of which is defined by the CnBRvS bit
            ''' </summary>
            Public ReadOnly MaxBlockSize As Integer

            ''' <summary>
            ''' Can Variable Size(Block Size from 1 to Max Blcok Size)
            ''' </summary>
            Public ReadOnly IsCanVariableSize As Boolean

            ''' <summary>
            ''' This field is only meaningful if the tag supports Block Erase for its EPC memory bank (when MB-1b in CnBES
            ''' is set).
            ''' </summary>
            Public ReadOnly EPCFirstWordAddress As Integer

            ''' <summary>
            ''' If this field is set, the starting EDS memory address for BLOCK ERASE, BLOCK WRITE, and BLOCK PERMALOCK must be MaxBlockSize-aligned
            ''' </summary>
            Public ReadOnly EPCIsAddressAlignment As Boolean

            ''' <summary>
            ''' This field is only meaningful if the tag supports Block Erase for its USER (EDS or SL) memory bank (when
            ''' MB-3b in CnBES is set).
            ''' </summary>
            Public ReadOnly UserFirstWordAddress As Integer

            ''' <summary>
            ''' If this field is set, the starting EDS memory address for BLOCK ERASE, BLOCK WRITE, and BLOCK PERMALOCK must be MaxBlockSize-aligned
            ''' </summary>
            Public ReadOnly UserIsAddressAlignment As Boolean


            ''' <summary>
            ''' Create new Uninitialized Block Write Erase Info Class
            ''' </summary>
            ''' <param name="iValue">Info Value</param>
            ''' <remarks></remarks>
            Public Sub New(ByVal iValue As Integer)
                ' Bits 0–7 are the max block size and bit 8 the variable-size flag. Bits 9–16 are
                ' the EPC first word and bit 17 its alignment flag. Bits 18–25 are the user first
                ' word and bit 26 its alignment flag. The value 0x104 gives size 4 with variable
                ' size, printed as 1~4.
                Me.MaxBlockSize = iValue And &HFF
                Me.IsCanVariableSize = ((iValue And &H100) <> 0)
                Me.EPCFirstWordAddress = (iValue >> 9) And &HFF
                Me.EPCIsAddressAlignment = ((iValue And &H20000) <> 0)
                Me.UserFirstWordAddress = (iValue >> 18) And &HFF
                Me.UserIsAddressAlignment = ((iValue And &H4000000) <> 0)
            End Sub


            ''' <summary>
            ''' Get info string
            ''' </summary>
            ''' <remarks></remarks>
            Public Overrides Function ToString() As String
                Dim oTextInfo As New Text.StringBuilder()

                oTextInfo.Append("Block Size: ")
                If (Me.IsCanVariableSize) Then
                    oTextInfo.Append(" 1~")
                    oTextInfo.Append(Me.MaxBlockSize.ToString)
                Else
                    oTextInfo.Append(Me.MaxBlockSize.ToString)
                End If
                oTextInfo.Append(" bits")

                oTextInfo.Append(", EPC First Address: ")
                ' Addresses print as four hex digits.
                oTextInfo.Append(Me.EPCFirstWordAddress.ToString("X").PadLeft(4, "0"c))
                If (Me.EPCIsAddressAlignment) Then oTextInfo.Append("(Alignment)")
                oTextInfo.Append("words")

                oTextInfo.Append(", User First Address: ")
                oTextInfo.Append(Me.UserFirstWordAddress.ToString("X").PadLeft(4, "0"c))
                If (Me.UserIsAddressAlignment) Then oTextInfo.Append("(Alignment)")
                oTextInfo.Append(" words")

                Return oTextInfo.ToString()
            End Function

        End Class

        ''' <summary>
        ''' Convert Bits Length to Words Length
        ''' </summary>
        ''' <param name="iBits">Bits</param>
        ''' <returns>Words</returns>
        Private Shared Function BitsToWords(ByVal iBits As Integer) As Integer
            ' 16 bits per word with fractions dropped: 64 bits give 4 words and 40 bits give 2.
            Return (iBits) >> 4
        End Function

        Private Const DesignerAlien As String = "Alien Technology"
        Private Const DesignerNXP As String = "NXP Semiconductors"

        ''' <summary>
        ''' Designer Info List
        ''' </summary>
        Public Shared ReadOnly TIDInfoList As New DesignerInfoList()
        ''' <summary>
        ''' Both lists are built once per type. TIDInfoList is public and shared, so designers added
        ''' to it affect lookups for every TIDInfo.
        ''' </summary>
        Private Shared ReadOnly m_oAPACSManufacturers As New APACSManufacturerInfoList()

        ''' <summary>
        ''' Enum Description Attribute
        ''' </summary>
        ''' <param name="iValue"></param>
        ''' <returns></returns>
        Private Function GetEnumDescription(ByVal iValue As [Enum]) As String
            ' For a value with no named member, ToString returns the number and GetField finds
            ' nothing.
            Dim szText As String = iValue.ToString
            Dim szDescription As String = Nothing
            Dim oFieldInfo As System.Reflection.FieldInfo = iValue.GetType().GetField(szText)
            If oFieldInfo IsNot Nothing Then
                ' get the DESCRIPTION attribute, ONLY attrib of this member
                Dim attribs As System.ComponentModel.DescriptionAttribute() = DirectCast(oFieldInfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
                If attribs IsNot Nothing AndAlso attribs.Length > 0 Then
                    ' should only be one attrib for this member, get the first
                    szDescription = attribs(0).Description
                End If
            End If
            ' Enum "X" formatting pads to the width of the underlying type (eight digits for
            ' Integer), so Right keeps the last three. An undefined class 0xE3 shows as "0E3
            ' (227D)", and 0 shows as "000 (0D)".
            If (szDescription Is Nothing) Then szDescription = Right(iValue.ToString("X").PadLeft(3, "0"c), 3) + " (" + szText + "D)"
            Return szDescription

        End Function

#Region "Public Shared Methods"

        ''' <summary>
        ''' Get Model Number By Model Name
        ''' </summary>
        ''' <param name="szModelName">Model Name</param>
        ''' <returns>Model Number Info</returns>
        ''' <remarks></remarks>
        Public Shared Function ModelNameToNumber(ByVal szModelName As String) As Integer
            ' Defaults to -1, the unknown model number. Designers are searched in list order and
            ' the first product name match wins, ignoring case.
            Dim iModelNumber As Integer = TIDInfo.DesignerInfoList.UnknownModelNumber.ModelNumber
            Dim oModelNumberInfo As ModelNumberInfo

            For Each oDesignerInfo As DesignerInfo In TIDInfoList
                oModelNumberInfo = oDesignerInfo.Find(szModelName)
                If (oModelNumberInfo IsNot Nothing) Then
                    iModelNumber = oModelNumberInfo.ModelNumber
                    Exit For
                End If
            Next
            Return iModelNumber
        End Function

#End Region

#Region "Class Private Variables and Properteis"

        ''' <summary>
        ''' TID Hex String
        ''' </summary>
        Public ReadOnly TID As String

        Public ReadOnly ClassID As ClassIDConstants

        '1.   TID[27:16]: Designer Manufacturer Identifier
        '- Each manufacturer is required to submit an ID to an industry committee, specifically relating
        '  to the RFID tag for each unique tag designer.
        '- The committee will confirm and assign a 12-bit identifier for that tag designer.
        '- This identifier is stored in TID[27:16]. Standards group at EPCglobal is assigning "State of
        '  Tag Manufacture Code" 0xE2n codes. Required is an (n=0) default code of 0xE2 followed by
        '  a zero padded 2 hex digit designer ID.

        '2.   TID[15:0]: Tag Model Number (assigned by designer)
        '- The 16 bits starting in TID[15:0] represent the tag model number field, which is a unique
        '  number assigned by the designer to a specific model of their tag.
        '- Generally the model number, the designer number, and the user memory size are directly
        '  associated with each other as any change to any one of these values results in a change to
        '  the others.

        Public ReadOnly MDID As Integer

        Public ReadOnly ModelNumber As Integer

        ''' <summary>
        ''' Manufacturer Identifer
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly ManufacturerID As Integer

        ''' <summary>
        ''' Is XTID Support?
        ''' </summary>
        Public ReadOnly IsXTIDSupported As Boolean

        ''' <summary>
        ''' Is Security Support?
        ''' </summary>
        Public ReadOnly IsSecuritySupported As Boolean

        ''' <summary>
        ''' Is File Support?
        ''' </summary>
        Public ReadOnly IsFileSupported As Boolean

        ''' <summary>
        ''' Serial Number Word Length
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly SerialNumberWordLength As Integer

        ''' <summary>
        ''' Primary Serial Number(PSN), 16 ~ 60 bits HEX String
        ''' </summary>
        Public ReadOnly SerialNumber As String

        ''' <summary>
        ''' Is XTID Supported and the TID memory has an extended header?
        ''' </summary>
        Public ReadOnly IsXTIDExtendedHeader As Boolean

        ''' <summary>
        ''' XTID Optional Commands Support
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly OptionalCommands As OptionalCommandsSupportedInfo

        ''' <summary>
        ''' XTID Block Write Info
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly BlcokWriteInfo As Gen2.TIDInfo.BlockWriteEraseInfo

        ''' <summary>
        ''' XTID Block Erase Info
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly BlcokEraseInfo As BlockWriteEraseInfo

        ''' <summary>
        ''' User Msmory Size
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly UserMemoryWordSize As Integer

        ''' <summary>
        ''' Block Perma Lock Block Size
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly BlockPermaLockBlockWordSize As Integer

        Public ReadOnly IsValidTID As Boolean

#End Region

#End Region

#Region "Class Public Variables and Properteis"

        ''' <summary>
        ''' Get Gen2 Designer
        ''' </summary>
        Public ReadOnly Property Designer() As String
            Get
                Dim oDesignerInfo As Gen2.TIDInfo.DesignerInfo
                Dim szDesigner As String = Nothing
                ' The lookup uses MDID as stored, so unlisted IDs and -1 report the unknown
                ' designer's name.
                oDesignerInfo = Gen2.TIDInfo.TIDInfoList.Find(Me.MDID)
                If (oDesignerInfo Is Nothing) Then
                    szDesigner = Gen2.TIDInfo.DesignerInfoList.UnknownDesigner.Designer
                Else
                    szDesigner = oDesignerInfo.Designer
                End If
                Return szDesigner
            End Get
        End Property

        ''' <summary>
        ''' Get Gen2 MDID Hex String
        ''' </summary>
        Public ReadOnly Property MDIDHex() As String
            Get
                Dim szHex As String = Nothing
                ' Three hex digits, so MDID 3 gives "003". Returns Nothing for -1.
                If (Me.MDID <> -1) Then szHex = Me.MDID.ToString("X").PadLeft(3, "0"c)
                Return szHex
            End Get
        End Property

        ''' <summary>
        ''' Get Gen2 Product Name
        ''' </summary>
        Public ReadOnly Property ModelName() As String
            Get
                Dim oModelNumber As Gen2.TIDInfo.ModelNumberInfo
                Dim oDesignerInfo As Gen2.TIDInfo.DesignerInfo
                Dim szName As String = Nothing

                ' A known designer with an unlisted model gives Nothing, while an unknown designer
                ' gives the unknown model's name.
                oDesignerInfo = Gen2.TIDInfo.TIDInfoList.Find(Me.MDID)
                If (oDesignerInfo IsNot Nothing) Then
                    oModelNumber = oDesignerInfo.Find(Me.ModelNumber)
                    If (oModelNumber IsNot Nothing) Then
                        szName = oModelNumber.Product
                    End If
                Else
                    szName = Gen2.TIDInfo.DesignerInfoList.UnknownModelNumber.Product
                End If

                Return szName
            End Get
        End Property

        ''' <summary>
        ''' Get Gen2 Model Number Hex String
        ''' </summary>
        Public ReadOnly Property ModelNumberHex() As String
            Get
                Dim szHex As String = Nothing
                ' Same format as MDIDHex, so 1042 gives "412".
                If (Me.ModelNumber <> -1) Then szHex = Me.ModelNumber.ToString("X").PadLeft(3, "0"c)
                Return szHex
            End Get
        End Property

        ''' <summary>
        ''' Get Gen2 Manufacturer ID Hex String
        ''' </summary>
        Public ReadOnly Property ManufacturerIDHex() As String
            Get
                Dim szHex As String = Nothing
                If (Me.ManufacturerID <> -1) Then szHex = Me.ManufacturerID.ToString("X").PadLeft(2, "0"c)
                Return szHex
            End Get
        End Property

        ''' <summary>
        ''' Get Gen2 Laster Manufacturer
        ''' </summary>
        Public ReadOnly Property Manufacturer() As String
            Get
                Dim oManufacturerInfo As Gen2.TIDInfo.ManufacturerInfo
                Dim szManufacturer As String = Nothing

                ' ID -1 finds the unknown entry in the list. An unlisted ID gives only its hex in
                ' parentheses with a leading space, such as " (7F)".
                oManufacturerInfo = m_oAPACSManufacturers.Find(Me.ManufacturerID)
                If (oManufacturerInfo IsNot Nothing) Then
                    szManufacturer = oManufacturerInfo.Manufacturer
                Else
                    szManufacturer = szManufacturer & " (" & Me.ManufacturerIDHex & ")"
                End If
                Return szManufacturer
            End Get
        End Property

        ''' <summary>
        ''' Get Class Info Description
        ''' </summary>
        Public ReadOnly Property ClassDescription() As String
            Get
                ' ClassID is 0 when fewer than four bytes were given, and 0 has no description.
                Return Me.GetEnumDescription(CType(ClassID, [Enum]))
            End Get
        End Property

#Region "Class Explicit or Implicit Operator Method"

        ''' <summary>
        ''' Explicit Converts TID Info Class to TID Hex String
        ''' </summary>
        ''' <param name="oTIDInfo">TID Info</param>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(ByVal oTIDInfo As Gen2.TIDInfo) As String
            Dim szTID As String = Nothing
            If (oTIDInfo IsNot Nothing) Then szTID = oTIDInfo.TID
            Return szTID
        End Operator

        ''' <summary>
        ''' Explicit Converts TID Hex String to TID Info Class
        ''' </summary>
        ''' <param name="szTID">TID Hex String</param>
        ''' <remarks></remarks>
        Public Shared Narrowing Operator CType(ByVal szTID As String) As Gen2.TIDInfo
            Dim oInfo As Gen2.TIDInfo = Nothing
            If (szTID IsNot Nothing) Then oInfo = New TIDInfo(modByte.HexToBytes(szTID))
            Return oInfo
        End Operator

        ''' <summary>
        ''' Explicit Converts TID Bytes to TID Info Class
        ''' </summary>
        ''' <param name="bTIDs">TID Bytes</param>
        ''' <remarks></remarks>
        Public Shared Narrowing Operator CType(ByVal bTIDs() As Byte) As Gen2.TIDInfo
            Dim oInfo As Gen2.TIDInfo = Nothing
            If (bTIDs IsNot Nothing) Then oInfo = New TIDInfo(bTIDs)
            Return oInfo
        End Operator

        ''' <summary>
        ''' Explicit Converts TID Info Class to TID Hex
        ''' </summary>
        ''' <param name="oTIDInfo">TID Info</param>
        ''' <remarks></remarks>
        Private Shared Function GetTIDCHex(ByVal oTIDInfo As Gen2.TIDInfo) As String
            Dim szTID As String = Nothing
            If (oTIDInfo IsNot Nothing) Then szTID = oTIDInfo.TID
            Return szTID
        End Function

#End Region

        Public Shared Operator &(ByVal szText As String, ByVal oTIDInfo As Gen2.TIDInfo) As String
            Return szText & GetTIDCHex(oTIDInfo)
        End Operator

        Public Shared Operator &(ByVal oTIDInfo As Gen2.TIDInfo, ByVal szText As String) As String
            Return GetTIDCHex(oTIDInfo) + szText
        End Operator

        Public Shared Operator +(ByVal szText As String, ByVal oTIDInfo As Gen2.TIDInfo) As String
            Return szText & GetTIDCHex(oTIDInfo)
        End Operator

        Public Shared Operator +(ByVal oTIDInfo As Gen2.TIDInfo, ByVal szText As String) As String
            Return GetTIDCHex(oTIDInfo) & szText
        End Operator

#End Region

#Region "Class Constructor Method"

        ''' <summary>
        ''' Create a new Uninstalled TIDInfo Class
        ''' </summary>
        ''' <param name="bBankDatas">TID Mem Bank Data Array</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bBankDatas() As Byte)
            ' Every field starts at its "not present" value (-1, False or Nothing), so an early
            ' Exit Sub below still leaves a consistent object. IsValidTID becomes True only where
            ' a branch completes.
            Me.IsValidTID = False
            Me.MDID = -1
            Me.ModelNumber = -1
            Me.ManufacturerID = -1
            Me.IsXTIDSupported = False
            Me.IsSecuritySupported = False
            Me.IsFileSupported = False
            Me.SerialNumberWordLength = -1
            Me.SerialNumber = Nothing
            Me.IsXTIDExtendedHeader = False
            Me.OptionalCommands = Nothing
            Me.BlcokWriteInfo = Nothing
            Me.BlcokEraseInfo = Nothing
            Me.UserMemoryWordSize = -1
            Me.BlockPermaLockBlockWordSize = -1

            Me.TID = Nothing
            Dim bIsUserMemorySupported As Boolean
            Dim bIsXTIDExtendedHeader As Boolean
            Dim bBlocWriteSupport As Boolean
            Dim i As Integer = 0
            Dim iSessionTotal As Integer = 0
            Dim iSessionValue As Integer
            Dim iXTIDHeader As Integer
            Dim oOptionalCommandsSupportedInfo As Gen2.TIDInfo.OptionalCommandsSupportedInfo = Nothing
            Dim oBlockWriteInfo As BlockWriteEraseInfo = Nothing
            Dim oBlockEraseInfo As BlockWriteEraseInfo = Nothing
            Dim iUserMemoryWordSize As Integer = -1
            Dim iBlockPermaLockBlockWordSize As Integer = -1
            Dim szSerialNumberHex As String = Nothing
            Dim iSerialNumberWordLength As Integer = -1

            ' A Nothing array leaves iSessionTotal at 0, so no field past the defaults is read and
            ' TID stays Nothing.
            If (bBankDatas IsNot Nothing) Then
                iSessionTotal = bBankDatas.Length
                Me.TID = BitConverter.ToString(bBankDatas).Replace("-", "")
            End If

            ' Fewer than four bytes cannot hold the class, designer and model fields. ClassID then
            ' keeps the enum default 0, which is not a defined member.
            If (iSessionTotal >= 4) Then

                Me.ClassID = CType(bBankDatas(0), Gen2.TIDInfo.ClassIDConstants)

                Select Case Me.ClassID
                    Case ClassIDConstants.ISO_IEC_7816_6
                        ' For the E0 class, byte 1 is the manufacturer ID and every byte after it
                        ' belongs to the serial number. At least eight bytes are needed; with
                        ' fewer, ManufacturerID is set but IsValidTID stays False.
                        Me.ManufacturerID = bBankDatas(1)
                        If (iSessionTotal < 8) Then Exit Sub
                        iSessionValue = iSessionTotal - 2
                        ' This stores the serial byte count times eight. An 8-byte TID gives 6
                        ' serial bytes and a value of 48.
                        Me.SerialNumberWordLength = iSessionValue << 3
                        Me.SerialNumber = BitConverter.ToString(bBankDatas, 2, iSessionValue).Replace("-", "")
                        Me.IsValidTID = True
                        Exit Sub
                    Case ClassIDConstants.UHFC1G2
                    ' Any other class byte ends parsing with IsValidTID False and only TID and
                    ' ClassID set.
                    Case Else
                        Exit Sub
                End Select


                ' ************************* Class E2 UHFC1G2 TID *************************
                iSessionValue = bBankDatas(1)
                ' The designer ID is 12 bits: all of byte 1, then the high nibble of byte 2. The
                ' model number is the low nibble of byte 2, then byte 3. For E2 00 34 12 this
                ' gives MDID 0x003 and model 0x412 (1042), which the designer table lists under
                ' designer 3 with a serial offset.
                iSessionValue = (iSessionValue << 4) Or (bBankDatas(2) >> 4)
                Me.MDID = iSessionValue
                iSessionValue = bBankDatas(2) And &HF
                iSessionValue = (iSessionValue << 8) Or bBankDatas(3)
                Me.ModelNumber = iSessionValue

                ' The top three MDID bits are flags: 0x200 is file, 0x400 is security and 0x800 is
                ' XTID.
                If ((Me.MDID And &H200) <> 0) Then _
                    Me.IsFileSupported = True
                If ((Me.MDID And &H400) <> 0) Then _
                    Me.IsSecuritySupported = True

                If ((Me.MDID And &H800) <> 0) Then

                    ' ************************* XTID *************************

                    Me.IsXTIDSupported = True
                    ' MDID keeps only its low nine bits once the flags are read.
                    Me.MDID = Me.MDID And &H1FF

                    iXTIDHeader = 0
                    ' The XTID header is the big-endian word in bytes 4–5. With fewer than six
                    ' bytes, iXTIDHeader stays 0 and IsValidTID stays False.
                    If (iSessionTotal >= 6) Then
                        iXTIDHeader = CInt(bBankDatas(4)) << 8 Or bBankDatas(5)
                        bIsXTIDExtendedHeader = ((iXTIDHeader And &H1) <> 0)

                        ' Parsing goes on only when the extended-header bit (bit 0) is clear and
                        ' bits 1–9 are zero. Otherwise IsValidTID stays False and the XTID fields
                        ' are dropped at the end.
                        If (bIsXTIDExtendedHeader = False AndAlso (iXTIDHeader And &H3FE) = 0) Then

                            ' Optional XTID blocks start after the 4-byte TID header and the
                            ' 2-byte XTID header, at byte 6. i tracks the read position through
                            ' each block that follows.
                            i = Gen2.TID_BYTE_LENGTH + Gen2.XTID_HEADER_BYTE_LENGTH
                            ' Header bit 0x400 announces the user memory word and bit 0x800 the
                            ' eight block write/erase bytes. These are read after the
                            ' optional-commands word, block data first.
                            bIsUserMemorySupported = ((iXTIDHeader And &H400) <> 0)
                            bBlocWriteSupport = ((iXTIDHeader And &H800) <> 0)

                            ' The top three header bits encode the serial length: 0 means none,
                            ' and n > 0 means n + 2 words. n = 1 gives 3 words (6 bytes) and n = 7
                            ' gives 9 words (18 bytes), matching the min and max serial constants.
                            iSessionValue = iXTIDHeader >> 13
                            If (iSessionValue > 0) Then
                                iSessionValue = (Gen2.XTID_SERIAL_NUMBER_MIN_BYTE_LENGTH >> 1) _
                                    + iSessionValue - 1
                            End If
                            iSerialNumberWordLength = iSessionValue
                            If (iSessionValue > 0) Then iSessionValue = iSessionValue << 1

                            ' A truncated serial leaves IsValidTID False. Every later stage tests
                            ' IsValidTID, so they are skipped as well.
                            If (iSessionTotal >= (i + iSessionValue)) Then
                                szSerialNumberHex = BitConverter.ToString(bBankDatas, i, iSessionValue).Replace("-", "")
                                i += iSessionValue
                                Me.IsValidTID = True
                            End If

                        End If
                    End If

                    ' The optional-commands word is read whenever any of bits 0x400, 0x800 or
                    ' 0x1000 is set. It comes before the block and user memory data because i
                    ' moves past it.
                    If (Me.IsValidTID AndAlso ((iXTIDHeader And &H1C00) <> 0)) Then
                        Me.IsValidTID = False
                        ' IsValidTID is cleared first and set again only if the two bytes are
                        ' present, so a short buffer invalidates the whole XTID.
                        If iSessionTotal >= (i + 2) Then
                            iSessionValue = CInt(bBankDatas(i)) << 8 Or bBankDatas(i + 1)
                            i += 2
                            oOptionalCommandsSupportedInfo = _
                                New Gen2.TIDInfo.OptionalCommandsSupportedInfo(iSessionValue)
                            Me.IsValidTID = True
                        End If
                    End If

                    If (Me.IsValidTID) Then
                        If (bBlocWriteSupport) Then
                            Me.IsValidTID = False
                            ' The block write/erase part takes eight bytes; fewer leaves
                            ' IsValidTID False.
                            If iSessionTotal >= (i + 8) Then
                                Dim bValues(7) As Byte
                                Array.Copy(bBankDatas, i, bValues, 0, 8)
                                Me.IsValidTID = True
                                i += 8
                                ' After the reversal, on a little-endian machine, offset 0 reads
                                ' original bytes 4–7 as a big-endian value and offset 4 reads
                                ' bytes 0–3. So BlcokWriteInfo comes from the second 32-bit word
                                ' in memory order and BlcokEraseInfo from the first.
                                Array.Reverse(bValues)
                                iSessionValue = BitConverter.ToInt32(bValues, 0)
                                oBlockWriteInfo = New Gen2.TIDInfo.BlockWriteEraseInfo(iSessionValue)
                                iSessionValue = BitConverter.ToInt32(bValues, 4)
                                oBlockEraseInfo = New Gen2.TIDInfo.BlockWriteEraseInfo(iSessionValue)
                            End If
                        End If
                    End If

                    If (Me.IsValidTID) Then
                        If (bIsUserMemorySupported) Then
                            Me.IsValidTID = False
                            If iSessionTotal >= (i + 2) Then
                                iSessionValue = CInt(bBankDatas(i)) << 8 Or bBankDatas(i + 1)
                                i += 2
                                ' The low byte is the user memory size in words and the high byte
                                ' the block permalock block size in words. ToString prints both
                                ' multiplied by 16 as bits.
                                iUserMemoryWordSize = (iSessionValue And &HFF)
                                iBlockPermaLockBlockWordSize = (iSessionValue >> 8) And &HFF
                                Me.IsValidTID = True
                            End If
                        End If
                    End If

                    ' XTID results are published only when every announced block was fully
                    ' present. Otherwise IsXTIDSupported is reset and the XTID fields keep their
                    ' defaults, while MDID and ModelNumber stay set.
                    If (Me.IsValidTID) Then
                        Me.SerialNumberWordLength = iSerialNumberWordLength
                        Me.SerialNumber = szSerialNumberHex
                        Me.IsXTIDExtendedHeader = bIsXTIDExtendedHeader
                        Me.OptionalCommands = oOptionalCommandsSupportedInfo
                        Me.BlcokWriteInfo = oBlockWriteInfo
                        Me.BlcokEraseInfo = oBlockEraseInfo
                        Me.UserMemoryWordSize = iUserMemoryWordSize
                        Me.BlockPermaLockBlockWordSize = iBlockPermaLockBlockWordSize
                    Else
                        Me.IsXTIDSupported = False
                    End If

                Else
                    ' ************************* E2 *************************
                    Me.IsValidTID = True
                    Me.MDID = Me.MDID And &H1FF
                    Dim oModelNumberInfo As Gen2.TIDInfo.ModelNumberInfo
                    Dim oDesignerInfo As Gen2.TIDInfo.DesignerInfo
                    oDesignerInfo = TIDInfoList.Find(Me.MDID)
                    If (oDesignerInfo IsNot Nothing) Then
                        oModelNumberInfo = oDesignerInfo.Find(Me.ModelNumber)
                        If (oModelNumberInfo IsNot Nothing) Then
                            Dim oModelSerialNumberInfo As Gen2.TIDInfo.ModelNumberWithSerialNumberInfo
                            oModelSerialNumberInfo = TryCast(oModelNumberInfo, ModelNumberWithSerialNumberInfo)
                            ' Only models added with a serial offset and length carry one; other
                            ' models leave SerialNumber Nothing.
                            If (oModelSerialNumberInfo IsNot Nothing) Then
                                With oModelSerialNumberInfo.SerialNumber
                                    Me.SerialNumberWordLength = .Length

                                    Dim iOffset As Integer = .ByteOffset
                                    Dim iByteLength As Integer = .ByteLength
                                    ' The serial is read only when it fits inside the data. For
                                    ' model 1042 of designer 3 (offset 2 words, length 4 words)
                                    ' bytes 4–11 are used, so at least 12 bytes are needed.
                                    If (iOffset + iByteLength <= iSessionTotal) Then
                                        Me.SerialNumber = BitConverter.ToString(bBankDatas, iOffset, iByteLength).Replace("-", "")
                                    End If
                                End With
                            End If
                        End If
                    End If
                End If

            End If
        End Sub

#End Region

#Region "Class Public Method"

#Region "Class Public Functions"

        ''' <summary>
        ''' TID Info String
        ''' </summary>
        ''' <param name="szDelimiter">Delimiter</param>
        ''' <remarks></remarks>
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            Dim oBuilder As New TextRecordBuilder(szDelimiter)
            ' Invalid TIDs print only "TID: Invalid". The E0 class prints the manufacturer and
            ' serial, and other classes print designer, model and XTID details.
            If (Me.IsValidTID) Then
                oBuilder.AppendNewField("Tag Class: ", Me.ClassID.ToString)
                If (Me.ClassID = ClassIDConstants.ISO_IEC_7816_6) Then
                    oBuilder.AppendNewField("Manufacturer ID: ", Me.ManufacturerIDHex)
                    oBuilder.AppendNewField("Serial Number: ", Me.SerialNumber)

                Else
                    oBuilder.AppendNewField("Designer: ", Me.Designer)

                    oBuilder.Append(" (")
                    oBuilder.Append(Me.MDIDHex)
                    oBuilder.Append(")")

                    oBuilder.Append(szDelimiter)

                    oBuilder.Append("Model: ")
                    oBuilder.Append(Me.ModelName)
                    oBuilder.Append(" (")
                    oBuilder.Append(Me.ModelNumberHex)
                    oBuilder.Append(")")

                    If (Me.IsXTIDSupported) Then
                        oBuilder.AppendNewField("XTID: Supported")
                        ' The serial is printed only for XTID tags with a serial field;
                        ' SerialNumberWordLength is -1 otherwise.
                        If (Me.SerialNumberWordLength > 0) Then _
                            oBuilder.AppendNewField("Serial Number: ", Me.SerialNumber)
                        If (Me.IsXTIDExtendedHeader) Then _
                            oBuilder.AppendNewField("XTID Extended Header: Supported")
                        If (Me.OptionalCommands IsNot Nothing) Then _
                            oBuilder.AppendNewField(Me.OptionalCommands.ToString())
                        If (Me.BlcokWriteInfo IsNot Nothing) Then _
                            oBuilder.AppendNewField("Block Write: ", Me.BlcokWriteInfo.ToString())
                        If (Me.BlcokEraseInfo IsNot Nothing) Then _
                            oBuilder.AppendNewField("Block Erase: ", Me.BlcokEraseInfo.ToString())

                        If (Me.UserMemoryWordSize <> -1) Then
                            oBuilder.AppendNewField("User Msmory Size: ")
                            ' Word sizes print as bits, times 16.
                            oBuilder.Append(CStr(Me.UserMemoryWordSize << 4))
                            oBuilder.Append(" bits")
                        End If
                        If (Me.BlockPermaLockBlockWordSize <> -1) Then
                            oBuilder.AppendNewField("Block Perma Lock Block Size: ")
                            oBuilder.Append(CStr(Me.BlockPermaLockBlockWordSize << 4))
                            oBuilder.Append(" bits")
                        End If
                    Else
                        oBuilder.AppendNewField("XTID: No Supported")
                    End If

                    Dim oFeatures As New Text.StringBuilder()
                    If (Me.IsSecuritySupported) Then oFeatures.Append("Security")
                    If (Me.IsFileSupported) Then
                        With oFeatures
                            If (.Length > 0) Then .Append(", ")
                            .Append("File")
                        End With
                    End If
                    If (oFeatures.Length > 0) Then oBuilder.AppendNewField("Features: " & oFeatures.ToString())
                End If
            Else
                oBuilder.AppendNewField("TID: Invalid")
            End If
            Return oBuilder.ToString()
        End Function

#End Region

        ''' <summary>
        ''' Get class string.
        ''' </summary>
        ''' <returns>String of class.</returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return Me.ToString(Environment.NewLine)
        End Function

#End Region

    End Class

#End Region

#End Region

#End Region

#End Region

#End Region

End Class
