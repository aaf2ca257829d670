' Holds the channels of one UHF region profile together with the profile's ListeningTime,
' MaxAllocationTime and IdleTime, and encodes them into the byte block built for the device.
' createFrequencyList picks a profile's start, end, step and RSSI threshold, and
' appendFrequencyToList generates the channels, capped by GetProfileMaxFrequencyCount. The
' profile-only constructor supplies the timing values. UHFFrequenciesToBytes shuffles the channels
' and joins each UHFFrequency's encoding, optionally behind one shared threshold byte. IsEquals
' compares two lists regardless of channel order by sorting copies with SortFrequencyList.
Imports System.ComponentModel

''' <summary>
''' 因為 UHFFrequency 與 BandMode 為個別的 BLE characteristic.
''' 所以須在此定義好頻率群組
''' </summary>
<DebuggerDisplay("Count: {Count}, ProfileID: {ProfileID}, ListeningTime: {ListeningTime}, MaxAllocationTime: {MaxAllocationTime}, IdleTime: {IdleTime}")>
<DebuggerNonUserCode()>
Friend Class UHFFrequencyList
    Inherits List(Of UHFFrequency)
    ''' <summary>
    ''' Several names share a value (Japan and Japan_952_4, China920 and China_920_625, China840 and
    ''' China_840_125, Taiwan and Taiwan_922_25), so a Select Case on either name matches both, and
    ''' Enum.GetName may report either alias.
    ''' </summary>
    Public Enum FrequencyProfileIDConstants As Byte
        SingleFrequency = &H0
        Europe = &H1
        Japan = &H2
        Japan_952_4 = &H2
        USA = &H3
        China920 = &H4
        China_920_625 = &H4
        China840 = &H5
        China_840_125 = &H5
        Korea = &H6

        ''' <summary>
        ''' 頻率請使用 REMO Command SetBandMode 設定，再使用此profile ID
        ''' </summary>
        ''' <remarks></remarks>
        Taiwan = &H7
        Taiwan_922_25 = &H7
        Brazil = &H8
        Uruguay = &H9
        Israel = &HA
        Japan_916_8 = &HB
        Japan_920_4 = &HC

        ''' <summary>
        ''' 日本新頻段 merge
        ''' </summary>
        ''' <remarks></remarks>
        Japan_916_8_923_2 = &HD
        Japan_916_8_922_2 = &HE

        ''' <summary>
        ''' 全頻 下頻段drop 920_25
        ''' </summary>
        ''' <remarks></remarks>
        Taiwan_920_25 = &HF
        ''' <summary>
        ''' Europe_Default is the all-ones byte; the default IsEquals overloads treat it as Europe.
        ''' </summary>
        Europe_Default = &HFF
        ''' <summary>
        ''' UserDefine and SingleFrequency have no range in createFrequencyList, which returns
        ''' Nothing for them, and they take the Case Else timing in the constructor.
        ''' </summary>
        UserDefine = &HFE
    End Enum
    ''' <summary>
    ''' Random shuffles in SortFrequencyList; the other two order by FrequencyMHz.
    ''' </summary>
    Public Enum SortOrderConstants As Integer
        Random = 0
        Ascending = 1
        Descending = 2
    End Enum
    ''' <summary>
    ''' Set only by the constructors; IsEquals compares ProfileID, ListeningTime and IdleTime but
    ''' not MaxAllocationTime.
    ''' </summary>
    Public ReadOnly ProfileID As FrequencyProfileIDConstants
    Public ReadOnly ListeningTime As Integer
    Public ReadOnly MaxAllocationTime As Integer
    Public ReadOnly IdleTime As Integer
    ''' <summary>
    ''' Takes the timing values as given instead of deriving them from the profile.
    ''' </summary>
    Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants, iListeningTime As Integer, iMaxAllocationTime As Integer, iIdleTime As Integer)
        Me.ProfileID = bProfileID
        Me.ListeningTime = iListeningTime
        Me.MaxAllocationTime = iMaxAllocationTime
        Me.IdleTime = iIdleTime
    End Sub
    ''' <summary>
    ''' Derives timing from the profile, and aliases take their partner's branch because they share
    ''' its value. Example: USA gives ListeningTime 1, MaxAllocationTime 400, IdleTime 0;
    ''' SingleFrequency and UserDefine fall to Case Else with 1, 10000, 0.
    ''' </summary>
    Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants)
        Me.ProfileID = bProfileID
        Select Case bProfileID
            Case FrequencyProfileIDConstants.Japan, FrequencyProfileIDConstants.Japan_916_8, FrequencyProfileIDConstants.Japan_920_4, FrequencyProfileIDConstants.Japan_916_8_923_2, FrequencyProfileIDConstants.Japan_916_8_922_2
                Me.ListeningTime = 10
                Me.MaxAllocationTime = 4000
                Me.IdleTime = 100
            Case FrequencyProfileIDConstants.USA
                Me.ListeningTime = 1
                Me.MaxAllocationTime = 400
                Me.IdleTime = 0
            Case FrequencyProfileIDConstants.China920, FrequencyProfileIDConstants.China840, FrequencyProfileIDConstants.Korea, FrequencyProfileIDConstants.Israel
                Me.ListeningTime = 1
                Me.MaxAllocationTime = 10000
                Me.IdleTime = 0
            Case FrequencyProfileIDConstants.Taiwan, FrequencyProfileIDConstants.Taiwan_920_25, FrequencyProfileIDConstants.Brazil, FrequencyProfileIDConstants.Uruguay
                Me.ListeningTime = 1
                Me.MaxAllocationTime = 400
                Me.IdleTime = 0
            Case FrequencyProfileIDConstants.Europe, FrequencyProfileIDConstants.Europe_Default
                Me.ListeningTime = 1
                Me.MaxAllocationTime = 4000
                Me.IdleTime = 100
            Case Else
                Me.ListeningTime = 1
                Me.MaxAllocationTime = 10000
                Me.IdleTime = 0
        End Select
    End Sub
    ''' <summary>
    ''' Returns a new array holding the channels, or Nothing rather than an empty array when the
    ''' list is empty.
    ''' </summary>
    Public ReadOnly Property Item() As UHFFrequency()
        Get
            Dim oResult As UHFFrequency() = Nothing
            If Me.Count > 0 Then
                ReDim oResult(Me.Count - 1)
                Me.CopyTo(oResult)
            End If
            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Encodes with the shared threshold byte at the head.
    ''' </summary>
    Public Function ToBytes(bIsForRegister As Boolean) As Byte()
        Return UHFFrequenciesToBytes(bIsForRegister, Me)
    End Function

    Public Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsRSSIThreshHoldOnHead As Boolean) As Byte()
        Return UHFFrequenciesToBytes(bIsForRegister, bIsRSSIThreshHoldOnHead, Me)
    End Function
    ''' <summary>
    ''' Builds one buffer from a shuffled copy, leaving the caller's list order unchanged, and
    ''' returns Nothing for a Nothing or empty list. Each channel is encoded by
    ''' UHFFrequency.ToBytes, whose second argument is the inverse of bIsRSSIThreshHoldOnHead.
    ''' </summary>
    Public Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal bIsRSSIThreshHoldOnHead As Boolean, ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Byte()
        Dim bytResult As Byte() = Nothing
        If oUHFFrequencyList IsNot Nothing AndAlso oUHFFrequencyList.Count > 0 Then
            Dim oUHFFrequencyListTemp As New List(Of UHFFrequency), bytTemp As Byte()
            Dim iIndex As Integer = 0, iDataLength As Integer = 0
            Dim bIsForRegisterTemp As Boolean
            Dim oUHFFrequency As UHFFrequency
            bytResult = Nothing
            oUHFFrequencyListTemp.AddRange(oUHFFrequencyList)

            '因為打亂順序會改變RSSIThreshHold所以固定是放head
            bIsForRegisterTemp = Not bIsRSSIThreshHoldOnHead

            Do While oUHFFrequencyListTemp.Count > 0
                '隨機挑選每個頻率，將頻率打亂順序
                oUHFFrequency = oUHFFrequencyListTemp(Int(oUHFFrequencyListTemp.Count * Rnd(DateAndTime.Timer)))
                bytTemp = oUHFFrequency.ToBytes(bIsForRegister, bIsForRegisterTemp)
                oUHFFrequencyListTemp.Remove(oUHFFrequency)

                ' The buffer is sized once from the first encoded channel, so every channel must
                ' encode to that same length. Example: 3 channels of 4 bytes with the head flag
                ' give 13 bytes, with the threshold at index 0 and the channels at 1 to 12;
                ' without the flag the result is 12 bytes.
                If bytResult Is Nothing Then
                    iDataLength = bytTemp.Length
                    If bIsRSSIThreshHoldOnHead Then
                        ReDim bytResult(iDataLength * oUHFFrequencyList.Count - 1 + 1)
                        ' The head byte comes from whichever channel was drawn first, so it stands
                        ' for all channels only when they share one threshold, as each
                        ' createFrequencyList range does.
                        bytResult(0) = oUHFFrequency.RSSIThreshHoldToByte
                        iIndex = 1
                    Else
                        ReDim bytResult(iDataLength * oUHFFrequencyList.Count - 1)
                    End If
                End If
                Array.Copy(bytTemp, 0, bytResult, iIndex, iDataLength)
                iIndex = iIndex + iDataLength
                bytTemp = Nothing
            Loop
        End If
        Return bytResult
    End Function

    ''' <summary>
    ''' Defaults to the head layout.
    ''' </summary>
    Public Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Byte()
        Return UHFFrequenciesToBytes(bIsForRegister, True, oUHFFrequencyList)
    End Function

    ''' <summary>
    ''' A Nothing array becomes an empty list, which encodes to Nothing.
    ''' </summary>
    Public Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal oUHFFrequencies As UHFFrequency()) As Byte()
        Dim oUHFFrequencyList As New List(Of UHFFrequency)
        If oUHFFrequencies IsNot Nothing Then
            oUHFFrequencyList.AddRange(oUHFFrequencies)
        End If
        Return UHFFrequenciesToBytes(bIsForRegister, oUHFFrequencyList)
    End Function

    ''' <summary>
    ''' Returns Nothing for profiles without a range, such as SingleFrequency, UserDefine and any
    ''' unnamed value. Aliases equal their partner's value, so Japan_952_4 gets the Japan range.
    ''' </summary>
    Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants) As UHFFrequencyList
        Dim dblStartFrequency As Double, dblEndFrequency As Double, dblIncrementFrequency As Double, iRSSIThreshHold As Integer
        Dim oUHFFrequencyList As UHFFrequencyList = Nothing
        Dim bIsDefined As Boolean = True

        ' Brazil and the two merged Japan profiles join two ranges. Each half is built in a fresh
        ' list, so the cap applies per half, and only the first list's ProfileID and timing are
        ' kept. For Brazil, 902.27 to 906.86 in 0.27 steps gives 18 channels and 915.5 to 927.92
        ' gives 47, 65 in all, the Brazil cap.
        If bProfileID = FrequencyProfileIDConstants.Brazil Then
            dblIncrementFrequency = 0.27
            iRSSIThreshHold = -40

            dblStartFrequency = 902.27
            dblEndFrequency = 906.86
            oUHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)

            dblStartFrequency = 915.5
            dblEndFrequency = 927.92
            Dim oUHFFrequencyListTemp As UHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
            oUHFFrequencyList.AddRange(oUHFFrequencyListTemp)

        ElseIf bProfileID = FrequencyProfileIDConstants.Japan_916_8_923_2 Then
            iRSSIThreshHold = -74
            dblStartFrequency = 916.8
            dblEndFrequency = 919.2
            dblIncrementFrequency = 1.2
            oUHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)

            dblStartFrequency = 920.4
            dblEndFrequency = 923.2
            dblIncrementFrequency = 0.2
            Dim oUHFFrequencyListTemp As UHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
            oUHFFrequencyList.AddRange(oUHFFrequencyListTemp)

        ElseIf bProfileID = FrequencyProfileIDConstants.Japan_916_8_922_2 Then
            iRSSIThreshHold = -74
            dblStartFrequency = 916.8
            dblEndFrequency = 919.2
            dblIncrementFrequency = 1.2
            oUHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)

            dblStartFrequency = 920.4
            dblEndFrequency = 922.2
            dblIncrementFrequency = 0.2
            Dim oUHFFrequencyListTemp As UHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
            oUHFFrequencyList.AddRange(oUHFFrequencyListTemp)
        Else
            Select Case bProfileID
                ' 865.7 to 867.5 in 0.6 steps gives 865.7, 866.3, 866.9 and 867.5.
                Case FrequencyProfileIDConstants.Europe, FrequencyProfileIDConstants.Europe_Default
                    dblStartFrequency = 865.7
                    dblEndFrequency = 867.5
                    dblIncrementFrequency = 0.6
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.Japan
                    dblStartFrequency = 952.4
                    dblEndFrequency = 953.6
                    dblIncrementFrequency = 1.2
                    iRSSIThreshHold = -87
                ' 49 stepped channels plus the end make 50, under the cap of 53.
                Case FrequencyProfileIDConstants.USA
                    dblStartFrequency = 902.75
                    dblEndFrequency = 927.25
                    dblIncrementFrequency = 0.5
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.China920
                    dblStartFrequency = 920.625
                    dblEndFrequency = 924.375
                    dblIncrementFrequency = 0.75
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.China840
                    dblStartFrequency = 840.125
                    dblEndFrequency = 844.875
                    dblIncrementFrequency = 0.25
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.Korea
                    dblStartFrequency = 917.3
                    dblEndFrequency = 920.3
                    dblIncrementFrequency = 0.6
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.Taiwan
                    dblStartFrequency = 922.25
                    dblEndFrequency = 927.75
                    dblIncrementFrequency = 0.5
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.Uruguay
                    dblStartFrequency = 916.25
                    dblEndFrequency = 927.25
                    dblIncrementFrequency = 0.5
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.Israel
                    dblStartFrequency = 915.7
                    dblEndFrequency = 916.1
                    dblIncrementFrequency = 0.2
                    iRSSIThreshHold = -40
                Case FrequencyProfileIDConstants.Japan_916_8
                    dblStartFrequency = 916.8
                    dblEndFrequency = 920.4
                    dblIncrementFrequency = 1.2
                    iRSSIThreshHold = -74
                Case FrequencyProfileIDConstants.Japan_920_4
                    dblStartFrequency = 920.4
                    dblEndFrequency = 923.4
                    dblIncrementFrequency = 0.2
                    iRSSIThreshHold = -74
                Case FrequencyProfileIDConstants.Taiwan_920_25
                    dblStartFrequency = 920.25
                    dblEndFrequency = 927.75
                    dblIncrementFrequency = 0.5
                    iRSSIThreshHold = -40
                Case Else
                    bIsDefined = False
            End Select
            If bIsDefined Then
                oUHFFrequencyList = createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
            End If
        End If

        Return oUHFFrequencyList
    End Function

    ''' <summary>
    ''' Only Brazil gets the head-layout limit; every other profile, aliases included, gets 53.
    ''' </summary>
    Public Shared Function GetProfileMaxFrequencyCount(ByVal bProfileID As FrequencyProfileIDConstants) As Integer
        Return GetProfileMaxFrequencyCount(bProfileID = FrequencyProfileIDConstants.Brazil)
    End Function
    ''' <summary>
    ''' 65 channels when the threshold sits at the head, otherwise 53.
    ''' </summary>
    Public Shared Function GetProfileMaxFrequencyCount(ByVal bIsRSSIThreshHoldOnHead As Boolean) As Integer
        Dim iResult As Integer = 53
        If bIsRSSIThreshHoldOnHead Then
            iResult = 65
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Appends channels from start towards end in increment steps, then adds dblEndFrequency
    ''' itself. The cap counts whatever is already in the list, which is empty when called from
    ''' createFrequencyList.
    ''' </summary>
    Private Shared Sub appendFrequencyToList(ByVal bProfileID As FrequencyProfileIDConstants, ByVal oUHFFrequencyList As UHFFrequencyList, ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, ByVal iRSSIThreshHold As Integer)
        Dim dblTemp As Double
        If oUHFFrequencyList IsNot Nothing Then
            Dim iMaxFrequencyCount As Integer = UHFFrequencyList.GetProfileMaxFrequencyCount(bProfileID)

            ' A zero, negative or negligible step yields just the start and, when it differs, the
            ' end; the cap test always passes, since the cap is 53 or 65.
            If dblIncrementFrequency < 0.00000001 Then
                oUHFFrequencyList.Add(New UHFFrequency(dblStartFrequency, iRSSIThreshHold))
                If iMaxFrequencyCount > 1 AndAlso Math.Abs(dblStartFrequency - dblEndFrequency) >= 0.000001 Then
                    oUHFFrequencyList.Add(New UHFFrequency(dblEndFrequency, iRSSIThreshHold))
                End If
            Else
                ' Stopping half a step short of the end keeps floating-point drift from producing
                ' a channel that duplicates the end added after the loop. A start above the end
                ' skips the loop entirely, leaving only the end.
                For dblTemp = dblStartFrequency To dblEndFrequency - dblIncrementFrequency / 2 Step dblIncrementFrequency
                    ' Stopping at cap minus one leaves room for the end, so the total never
                    ' exceeds the cap; on a long range the end then follows a gap wider than the
                    ' step.
                    If oUHFFrequencyList.Count >= iMaxFrequencyCount - 1 Then
                        Exit For
                    End If
                    oUHFFrequencyList.Add(New UHFFrequency(dblTemp, iRSSIThreshHold))
                Next
                oUHFFrequencyList.Add(New UHFFrequency(dblEndFrequency, iRSSIThreshHold))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Timing comes from the profile-only constructor.
    ''' </summary>
    Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants, ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double, ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
        Dim oUHFFrequencyList As New UHFFrequencyList(bProfileID)
        appendFrequencyToList(bProfileID, oUHFFrequencyList, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, _
                              iRSSIThreshHold)
        Return oUHFFrequencyList
    End Function

    ''' <summary>
    ''' Same generation, with timing given by the caller.
    ''' </summary>
    Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants,
                                               ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer,
                                               ByVal dblStartFrequency As Double, ByVal dblEndFrequency As Double, ByVal dblIncrementFrequency As Double,
                                               ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
        Dim oUHFFrequencyList As New UHFFrequencyList(bProfileID, iListeningTime, iMaxAllocationTime, iIdleTime)
        appendFrequencyToList(bProfileID, oUHFFrequencyList, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, _
                              iRSSIThreshHold)
        Return oUHFFrequencyList
    End Function

    ''' <summary>
    ''' Maps the all-ones ID to Europe on both sides before comparing, so a Europe_Default list can
    ''' match a Europe one.
    ''' </summary>
    Public Shared Function IsFrequencyListEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList) As Boolean
        Return IsEquals(oUHFFrequencyListA, oUHFFrequencyListB, &HFF, _
                        UHFFrequencyList.FrequencyProfileIDConstants.Europe)
    End Function

    Public Shared Function IsFrequencyListEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList, iDefaultProfileIDValue As Integer, iDefaultProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Boolean
        Return IsEquals(oUHFFrequencyListA, oUHFFrequencyListB, iDefaultProfileIDValue, iDefaultProfileID)
    End Function

    Public Shared Function IsEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList) As Boolean
        Return IsEquals(oUHFFrequencyListA, oUHFFrequencyListB, &HFF, _
                        UHFFrequencyList.FrequencyProfileIDConstants.Europe)
    End Function


    ''' <summary>
    ''' True only when both lists are non-Nothing and non-empty, have equal Count, equal ProfileID
    ''' after mapping, and equal ListeningTime and IdleTime, and hold the same channels in any
    ''' order. Example: a Europe_Default list and a Europe list with the same four channels compare
    ''' equal.
    ''' </summary>
    Public Shared Function IsEquals(ByVal oUHFFrequencyListA As UHFFrequencyList, ByVal oUHFFrequencyListB As UHFFrequencyList, iDefaultProfileIDValue As Integer, iDefaultProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Boolean
        Dim bIsEquals As Boolean = False
        If oUHFFrequencyListA IsNot Nothing AndAlso oUHFFrequencyListB IsNot Nothing Then
            '先比count
            Dim iCount As Integer = oUHFFrequencyListA.Count
            If iCount > 0 AndAlso iCount = oUHFFrequencyListB.Count Then
                bIsEquals = True
                '再比praifile id
                Dim bProfileID As UHFFrequencyList.FrequencyProfileIDConstants = oUHFFrequencyListA.ProfileID
                Dim bProfileIDB As UHFFrequencyList.FrequencyProfileIDConstants = oUHFFrequencyListB.ProfileID

                ' The mapping applies only when iDefaultProfileIDValue lies within the byte range
                ' of the enum; any other value turns it off.
                Select Case iDefaultProfileIDValue
                    Case 0 To &HFF
                        If bProfileID = iDefaultProfileIDValue Then
                            bProfileID = iDefaultProfileID
                        End If
                        If bProfileIDB = iDefaultProfileIDValue Then
                            bProfileIDB = iDefaultProfileID
                        End If
                End Select
                If bProfileID <> bProfileIDB Then
                    bIsEquals = False
                    'Listening time
                ElseIf oUHFFrequencyListA.ListeningTime <> oUHFFrequencyListB.ListeningTime Then
                    bIsEquals = False
                    'Idle time
                ElseIf oUHFFrequencyListA.IdleTime <> oUHFFrequencyListB.IdleTime Then
                    bIsEquals = False
                End If
            End If

            ' Sorted copies make the comparison independent of order without touching the inputs.
            If bIsEquals Then
                Dim iIndex As Integer
                Dim oUHFFrequencyA As UHFFrequency, oUHFFrequencyB As UHFFrequency
                Dim oUHFFrequencyCollectionASorted As New List(Of UHFFrequency), oUHFFrequencyCollectionBSorted As New List(Of UHFFrequency)
                bIsEquals = False
                oUHFFrequencyCollectionASorted.AddRange(oUHFFrequencyListA)
                oUHFFrequencyCollectionBSorted.AddRange(oUHFFrequencyListB)
                UHFFrequencyList.SortFrequencyList(oUHFFrequencyCollectionASorted, SortOrderConstants.Ascending)
                UHFFrequencyList.SortFrequencyList(oUHFFrequencyCollectionBSorted, SortOrderConstants.Ascending)
                ' Each pair must match within 0.0001 MHz and have the same RSSIThreshHold; the
                ' first mismatch exits with bIsEquals still False.
                For iIndex = 0 To iCount - 1
                    bIsEquals = False
                    oUHFFrequencyA = oUHFFrequencyCollectionASorted(iIndex)
                    oUHFFrequencyB = oUHFFrequencyCollectionBSorted(iIndex)
                    With oUHFFrequencyA
                        If Math.Abs(.FrequencyMHz - oUHFFrequencyB.FrequencyMHz) > 0.0001 OrElse .RSSIThreshHold <> oUHFFrequencyB.RSSIThreshHold Then
                            Exit For
                        End If
                    End With
                    bIsEquals = True
                Next
            End If
        End If
        Return bIsEquals
    End Function

    ''' <summary>
    ''' Reorders the list in place. Random swaps each position with a randomly drawn one. The
    ''' ordered modes use an exchange sort that swaps positions i and j whenever they are out of
    ''' order, so position i holds the extreme value after its inner pass. Example: ascending on 3,
    ''' 1, 2 gives 1, 3, 2 and then 1, 2, 3.
    ''' </summary>
    Public Shared Sub SortFrequencyList(ByVal oUHFFrequencyList As List(Of UHFFrequency), ByVal iSortOrder As SortOrderConstants)
        If oUHFFrequencyList IsNot Nothing Then
            Dim iGroupIndex1 As Integer, iGroupIndex2 As Integer
            Dim oUHFFrequency1 As UHFFrequency, oUHFFrequency2 As UHFFrequency
            Dim bIsChanged As Boolean
            Dim iCount As Integer
            With oUHFFrequencyList
                iCount = .Count
                If iSortOrder = SortOrderConstants.Random Then
                    For iGroupIndex1 = 0 To iCount - 1
                        iGroupIndex2 = Int(iCount * Rnd(DateAndTime.Timer))
                        ' A self-pick is drawn again once; if it repeats, that position stays as
                        ' it is.
                        If iGroupIndex1 = iGroupIndex2 Then
                            iGroupIndex2 = Int(iCount * Rnd(DateAndTime.Timer))
                        End If

                        If iGroupIndex1 <> iGroupIndex2 Then
                            oUHFFrequency1 = .Item(iGroupIndex1)
                            oUHFFrequency2 = .Item(iGroupIndex2)
                            .Remove(oUHFFrequency1)
                            .Remove(oUHFFrequency2)
                            ' Both items are removed first, so inserting at the lower index before
                            ' the higher one puts each item at the other's old position.
                            If iGroupIndex1 > iGroupIndex2 Then
                                .Insert(iGroupIndex2, oUHFFrequency1)
                                .Insert(iGroupIndex1, oUHFFrequency2)
                            Else
                                .Insert(iGroupIndex1, oUHFFrequency2)
                                .Insert(iGroupIndex2, oUHFFrequency1)
                            End If
                        End If
                    Next
                Else
                    For iGroupIndex1 = 0 To iCount - 2
                        For iGroupIndex2 = iGroupIndex1 + 1 To iCount - 1
                            oUHFFrequency1 = .Item(iGroupIndex1)
                            oUHFFrequency2 = .Item(iGroupIndex2)
                            bIsChanged = False
                            If iSortOrder = SortOrderConstants.Ascending Then
                                If oUHFFrequency1.FrequencyMHz > oUHFFrequency2.FrequencyMHz Then
                                    bIsChanged = True
                                End If
                            Else
                                If oUHFFrequency1.FrequencyMHz < oUHFFrequency2.FrequencyMHz Then
                                    bIsChanged = True
                                End If
                            End If
                            If bIsChanged Then
                                .Remove(oUHFFrequency1)
                                .Remove(oUHFFrequency2)
                                .Insert(iGroupIndex1, oUHFFrequency2)
                                .Insert(iGroupIndex2, oUHFFrequency1)
                            End If
                        Next
                    Next
                End If
            End With
        End If
    End Sub

End Class
