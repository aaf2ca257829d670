''' <summary>
''' Parses a device's ROM version string into read-only facts (name, type, ROM number, numeric
''' version, build date) and answers capability questions from them. The main constructor slices the
''' string in order: the leading word goes through ToDeviceType, the ROM- or PGM- token goes through
''' a shared ROM-to-type table that AddROMNumberToTypeList can extend for every instance built
''' afterwards, and the V token goes through ToVersion. ToVersion packs text such as V1.05R4 into a
''' Double so the capability properties can compare versions numerically, and GetVersionDate reads a
''' parenthesised stamp on demand. Parts that cannot be parsed fall back to Unknown, UNKNOWN, -1 or
''' DateTime.MinValue.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode>
<System.Diagnostics.DebuggerDisplay("{DeviceType}: {ROMFullVersion}")>
Friend Class DeviceInfo

    'Family HHHHHH=HiSeries or ModuleSeries, 
    '          HHHH=MajorSeries, 
    '       LLLLLL=SubType, DeviceType
    Public Enum DeviceSeriesConstants
        ''' <summary>
        ''' Each series value equals the type values of its series with the low 16 bits cleared,
        ''' which is what GetDeviceSeries relies on.
        ''' </summary>
        OhterSeries = &H0
        UM800LSeries = &H100000      'UM800L series
        UHF860Series = &H200000    'UHF860
        UHF867Series = &H300000
        AMSSeries = &H400000
        PR9000Series = &H500000
    End Enum

    'Module type defination: 
    '   H=family 
    '   M= Series +1, 
    '   L=Sub type 
    '16 bit for each layer
    Public Enum DeviceTypeConstants
        ''' <summary>
        ''' UNKNOWN (zero) is the fallback of every lookup in this class and is refused by
        ''' ROMNumberTypeList.AddItem.
        ''' </summary>
        UNKNOWN = &H000000

        'UHF860 series
        UHF860 = &H200000
        ''' <summary>
        ''' The low 16 bits number the model within a series; the high part must match a series
        ''' constant for GetDeviceSeries to place the model.
        ''' </summary>
        UM860 = &H200001 'UM860
        UM800 = &H200002
        PCR800 = &H200003
        UM864 = &H200004
        AIO800 = &H200005
        MUM808 = &H200006
        AMP800 = &H200007
        UHF870 = &H200008
        SLR800 = &H200009

        'PR9000 series
        PR9000 = &H500000

        'AMS series
        AMS = &H400000

        'UHF867 series
        UHF867 = &H300000

        'UM800L series
        UE600 = &H100000
        TA500 = &H100001
        PWD100 = &H100002
        UM800L = &H100003
        UM800C = &H100004
        UHF890 = &H100005
        RF385 = &H100006
        TS800 = &H100007
        UD100 = &H100008
        MU400C = &H100009
        MU400U = &H10000A
        MU400 = &H10000B
        TS100 = &H10000C
        SLR810 = &H10000D
    End Enum

    ''' <summary>
    ''' Every field is set once by a constructor; HardwardVersion is stored as given and never
    ''' parsed.
    ''' </summary>
    Public ReadOnly HardwardVersion As String
    Public ReadOnly ROMFullVersion As String
    Public ReadOnly DeviceName As String
    ''' <summary>
    ''' Type taken from the leading name, falling back to the ROM table when the name is not an enum
    ''' member; the capability properties below switch on this one.
    ''' </summary>
    Public ReadOnly DeviceType As DeviceTypeConstants
    ''' <summary>
    ''' Prefers the ROM table over the name, so a ROM registered as another model overrides the name
    ''' here; DeviceSeries derives from it. It stays UNKNOWN when no ROM number is found, because
    ''' only the ROM branch assigns it.
    ''' </summary>
    Public ReadOnly DeviceRealType As DeviceTypeConstants
    ''' <summary>
    ''' The ROM- or PGM- token, the literal Unknown when none is found, or Nothing from the
    ''' parameterless constructor.
    ''' </summary>
    Public ReadOnly ROMNumber As String
    ''' <summary>
    ''' Packed by ToVersion; -1 when not parsable, so every version gate below yields False then.
    ''' </summary>
    Public ReadOnly Version As Double

    ''' <summary>
    ''' Shared by all instances and filled once by the ROMNumberTypeList constructor; later
    ''' AddROMNumberToTypeList calls affect every DeviceInfo constructed afterwards.
    ''' </summary>
    Private Shared m_oROMNumberTypeList As New ROMNumberTypeList

    <System.Diagnostics.DebuggerNonUserCode>
    <System.Diagnostics.DebuggerDisplay("ROMCount: {Count}")>
    Private Class ROMNumberTypeList
        Inherits List(Of ROMNumberTypeItem)

        ''' <summary>
        ''' Skips UNKNOWN types and ROM numbers already present, so a later registration never
        ''' overrides an earlier one and each ROM number has at most one entry.
        ''' </summary>
        Public Sub AddItem(szROMNumber As String, iDeviceType As DeviceTypeConstants)
            If iDeviceType <> DeviceTypeConstants.UNKNOWN AndAlso ROMNumberToType(szROMNumber) = DeviceTypeConstants.UNKNOWN Then
                Add(New ROMNumberTypeItem(szROMNumber, iDeviceType))
            End If
        End Sub

        ''' <summary>
        ''' Seeds the built-in table; several ROM numbers share a type (ROM-T1438, ROM-T1724 and
        ''' ROM-T1898 all map to UM800L), so lookups go by ROM number alone.
        ''' </summary>
        Public Sub New()
            AddItem("ROM-T1438", DeviceTypeConstants.UM800L)
            AddItem("ROM-T1724", DeviceTypeConstants.UM800L)
            AddItem("ROM-T1637", DeviceTypeConstants.UM800C)
            AddItem("ROM-T1628", DeviceTypeConstants.UE600)
            AddItem("ROM-T1725", DeviceTypeConstants.UE600)
            AddItem("ROM-T1631", DeviceTypeConstants.TA500)
            AddItem("ROM-T1791", DeviceTypeConstants.RF385)
            AddItem("ROM-T1784", DeviceTypeConstants.RF385)
            AddItem("ROM-T1800", DeviceTypeConstants.TS800)
            AddItem("ROM-T1836", DeviceTypeConstants.UD100)
            AddItem("ROM-T1870", DeviceTypeConstants.MU400)
            AddItem("ROM-T1849", DeviceTypeConstants.TS100)
            AddItem("ROM-T1826", DeviceTypeConstants.TA500)
            AddItem("ROM-T1873", DeviceTypeConstants.SLR810)
            AddItem("ROM-T1876", DeviceTypeConstants.SLR810)
            AddItem("ROM-T1898", DeviceTypeConstants.UM800L)
        End Sub

        ''' <summary>
        ''' Linear scan returning the type of the first entry equal under String.Compare, which is
        ''' case-sensitive; Nothing or no match gives UNKNOWN.
        ''' </summary>
        Public Function ROMNumberToType(szROMNumber As String) As DeviceTypeConstants
            Dim iResult = DeviceTypeConstants.UNKNOWN
            If szROMNumber IsNot Nothing Then
                Dim i As Integer
                For i = 0 To Count - 1
                    With Item(i)
                        If String.Compare(.ROMNumber, szROMNumber) = 0 Then
                            iResult = .DeviceType
                            Exit For
                        End If
                    End With
                Next
            End If
            ROMNumberToType = iResult
        End Function

    End Class

    <System.Diagnostics.DebuggerNonUserCode>
    <System.Diagnostics.DebuggerDisplay("{ROMNumber}: {DeviceType}")>
    Private Class ROMNumberTypeItem
        Public ReadOnly ROMNumber As String
        Public ReadOnly DeviceType As DeviceTypeConstants

        Public Sub New(szROMNumber As String, iDeviceType As DeviceTypeConstants)
            ROMNumber = szROMNumber
            DeviceType = iDeviceType
        End Sub
    End Class

    ''' <summary>
    ''' Type resolution happens only in the constructor, so register extra ROM numbers before
    ''' creating the DeviceInfo objects that should see them.
    ''' </summary>
    Public Shared Sub AddROMNumberToTypeList(szROMNumber As String, iDeviceType As DeviceTypeConstants)
        m_oROMNumberTypeList.AddItem(szROMNumber, iDeviceType)
    End Sub

    ''' <summary>
    ''' Parses in a fixed order (name, type, ROM number, version) because the ROM lookup fills in
    ''' for a name-based type that came out UNKNOWN. Example: "UM800L ROM-T1438 V1.05R4" gives
    ''' DeviceName UM800L, DeviceType UM800L, ROMNumber ROM-T1438 and Version 1.005004.
    ''' </summary>
    Public Sub New(szROMFullVersion As String, szHardwareVersion As String)
        Dim i, j As Integer
        ' Cuts the string at its first NUL so a NUL-padded string keeps only its text; InStr is
        ' 1-based, so i - 1 is the kept length.
        i = InStr(1, szROMFullVersion, vbNullChar)
        If i > 0 Then
            szROMFullVersion = Mid(szROMFullVersion, 1, i - 1)
        End If
        ROMFullVersion = szROMFullVersion
        HardwardVersion = szHardwareVersion
        '-------------------------------------------------------------------------------------
        i = InStr(szROMFullVersion, "-", CompareMethod.Text)
        j = InStr(szROMFullVersion, " ", CompareMethod.Text)
        If i = 0 OrElse j < i Then
            i = j
        End If
        If i > 0 Then
            DeviceName = Left(szROMFullVersion, i - 1)
        Else
            DeviceName = "Unknown"
        End If
        '------------------------------------------------------
        Dim nDeviceType = ToDeviceType(DeviceName)
        '-------------------------------------------------------------------------------------
        i = InStr(szROMFullVersion, "ROM-", CompareMethod.Text)
        ' Falls back to a PGM- token when no ROM- token exists; both searches ignore case.
        If i = 0 Then
            i = InStr(szROMFullVersion, "PGM-", CompareMethod.Text)
        End If
        If i > 0 Then
            ' The token runs to the next space, so a ROM number at the very end of the string,
            ' with nothing after it, is not found and ROMNumber becomes Unknown.
            j = InStr(i + 1, szROMFullVersion, " ", CompareMethod.Binary)
        End If
        If i > 0 AndAlso j > i Then
            ROMNumber = Mid(szROMFullVersion, i, j - i)
            ' A name that is not an enum member lets the ROM table supply DeviceType.
            If nDeviceType = DeviceTypeConstants.UNKNOWN Then
                nDeviceType = m_oROMNumberTypeList.ROMNumberToType(ROMNumber)
            End If
            ' The real type prefers the table and falls back to the type already chosen.
            Dim nDeviceRealType = m_oROMNumberTypeList.ROMNumberToType(ROMNumber)
            If nDeviceRealType = DeviceTypeConstants.UNKNOWN Then
                nDeviceRealType = nDeviceType
            End If
            DeviceRealType = nDeviceRealType
        Else
            ROMNumber = "Unknown"
        End If
        DeviceType = nDeviceType
        '-------------------------------------------------------------------------------------
        Dim szVersion As String
        ' The first V or v anywhere in the string starts the version token.
        i = InStr(szROMFullVersion, "V", CompareMethod.Text)
        ' The token normally ends at the next space after the V.
        j = InStr(i + 1, szROMFullVersion, " ", CompareMethod.Binary)
        If j = 0 Then
            ' With no space after the V, the token may run to the end only when everything after
            ' the next R is numeric: in "V1.05R4" the tail after R is 4, so all of it is kept,
            ' while a tail such as "R4(...)" sets j to zero and the version to Unknown.
            j = InStr(i + 1, szROMFullVersion, "R", CompareMethod.Binary)
            If j > 0 Then
                If IsNumeric(Mid(szROMFullVersion, j + 1)) Then
                    j = Len(szROMFullVersion) + 1
                Else
                    j = 0
                End If
            End If
        End If
        If i > 0 AndAlso j > i Then
            szVersion = Mid(szROMFullVersion, i, j - i)
        Else
            szVersion = "Unknown"
        End If
        ' ToVersion turns Unknown into -1.
        Version = ToVersion(szVersion)
    End Sub

    Public Sub New(szROMFullVersion As String)
        Me.New(szROMFullVersion, Nothing)
    End Sub

    ''' <summary>
    ''' Placeholder for an unidentified device: Version is -1, so every version gate fails, and
    ''' VersionDate is DateTime.MinValue because ROMFullVersion is Nothing.
    ''' </summary>
    Public Sub New()
        HardwardVersion = Nothing
        ROMFullVersion = Nothing
        DeviceName = "Unkonwn"
        DeviceType = DeviceTypeConstants.UNKNOWN
        DeviceRealType = DeviceTypeConstants.UNKNOWN
        ROMNumber = Nothing
        Version = -1
    End Sub

    ''' <summary>
    ''' Uses DeviceRealType, not DeviceType, so it follows the ROM table when the two differ.
    ''' </summary>
    Public ReadOnly Property DeviceSeries As DeviceSeriesConstants
        Get
            Return GetDeviceSeries(DeviceRealType)
        End Get
    End Property

    ''' <summary>
    ''' The literal &amp;HFFFF0000 is a negative Integer, and And with it clears the low 16 bits:
    ''' UM864 (&amp;H200004) gives &amp;H200000, which is UHF860Series.
    ''' </summary>
    Public Shared Function GetDeviceSeries(iDeviceType As DeviceTypeConstants) As DeviceSeriesConstants
        Return iDeviceType And &HFFFF0000
    End Function

    ''' <summary>
    ''' Returns the member name, or Nothing for a value that is not a defined member.
    ''' </summary>
    Public Shared Function GetDeviceTypeName(oModuleName As DeviceTypeConstants) As String
        Return System.Enum.GetName(oModuleName.GetType, oModuleName)
    End Function

    ''' <summary>
    ''' Packs "VM.mRb" into M + m/1000 + b/1000000; "V1.05R4" gives 1 + 0.005 + 0.000004 = 1.005004.
    ''' This number sorts like the version only while the minor and build parts stay below 1000.
    ''' Nothing, no V, no dot after the V, no R after the dot, or any failed CDbl gives -1.
    ''' </summary>
    Public Shared Function ToVersion(szValue As String) As Double
        Dim dblVersion As Double = -1
        Try
            If szValue IsNot Nothing Then
                '"V(*).*R*"
                Dim i, j As Integer
                i = InStr(1, szValue, "V", CompareMethod.Text)
                If i > 0 Then
                    i += 1
                    j = InStr(i, szValue, ".")
                    If j > i Then
                        dblVersion = CDbl(Mid(szValue, i, j - i))
                        i = j + 1
                        j = InStr(i, szValue, "R", CompareMethod.Text)
                        If j > i Then
                            dblVersion += CDbl(Mid(szValue, i, j - i)) / 1000
                            dblVersion += CDbl(Mid(szValue, j + 1)) / 1000000
                        Else
                            dblVersion = -1
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            dblVersion = -1
        End Try
        ToVersion = dblVersion
    End Function

    ''' <summary>
    ''' Parse current ROM version into date(Local time of device).
    ''' </summary>
    ''' <param name="szROMVersion"></param>
    ''' <returns>Minvalue if failed.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVersionDate(szROMVersion As String) As DateTime
        Dim dtResult As DateTime = DateTime.MinValue
        Try
            If szROMVersion IsNot Nothing Then
                '(YYMMDD[seconds])

                Const START_CH = "("c
                Const STOP_CH = ")"c
                Const LEN_YEAR = 2
                Const LEN_MON = 2
                Const LEN_DAY = 2
                Dim iYear, iMonth, iDay, iSecond As Integer
                ' The opening parenthesis must follow at least one character; a string starting
                ' with it counts as undated.
                Dim i = szROMVersion.IndexOf(START_CH)
                If i > 0 Then
                    i += 1
                    ' A missing closing parenthesis makes IndexOf return -1, so iLen is negative
                    ' and the string counts as undated.
                    Dim iLen = szROMVersion.IndexOf(STOP_CH, i) - i
                    If iLen >= LEN_YEAR + LEN_MON + LEN_DAY Then
                        Dim szYear = szROMVersion.Substring(i, LEN_YEAR)
                        Dim szMonth = szROMVersion.Substring(i + LEN_YEAR, LEN_MON)
                        Dim szDay = szROMVersion.Substring(i + LEN_YEAR + LEN_MON, LEN_DAY)
                        Dim szSecond As String
                        ' Digits after YYMMDD are seconds since midnight; none means midnight.
                        If iLen > LEN_YEAR + LEN_MON + LEN_DAY Then
                            szSecond = szROMVersion.Substring(i + LEN_YEAR + LEN_MON + LEN_DAY, iLen - (LEN_YEAR + LEN_MON + LEN_DAY))
                        Else
                            szSecond = "0"
                        End If
                        If Integer.TryParse(szYear, iYear) AndAlso
                           Integer.TryParse(szMonth, iMonth) AndAlso
                           Integer.TryParse(szDay, iDay) AndAlso
                           Integer.TryParse(szSecond, iSecond) Then
                            ' The year is 2000 + YY, and the seconds split into hours, minutes and
                            ' seconds (3725 gives 1:02:05); 86400 or more wraps the hour without
                            ' moving the day. An impossible month or day makes the constructor
                            ' throw, and the Catch turns that into MinValue.
                            dtResult = New DateTime(2000 + iYear, iMonth, iDay,
                                                    Int(iSecond / 3600) Mod 24,
                                                    Int(iSecond / 60) Mod 60,
                                                    iSecond Mod 60)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            dtResult = DateTime.MinValue
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Compares only the first word, trimmed and upper-cased, with each upper-cased member name, so
    ''' "um800l rev" maps to UM800L. GetNames and GetValues return their arrays in the same order,
    ''' which lets index i pair a name with its value; no match gives UNKNOWN.
    ''' </summary>
    Public Shared Function ToDeviceType(szDeviceName As String) As DeviceTypeConstants
        szDeviceName = Trim(szDeviceName)
        Dim i = InStr(szDeviceName, " ", CompareMethod.Binary)
        If i > 0 Then
            szDeviceName = Left(szDeviceName, i - 1)
        End If
        szDeviceName = szDeviceName.ToUpper()
        Dim szTypeName As String
        Dim aszTypeName As String() = System.Enum.GetNames(GetType(DeviceTypeConstants))
        Dim aoTypeValue As DeviceTypeConstants() = System.Enum.GetValues(GetType(DeviceTypeConstants))
        ToDeviceType = DeviceTypeConstants.UNKNOWN
        For i = 0 To aszTypeName.Length - 1
            szTypeName = UCase(aszTypeName(i))
            If szTypeName = szDeviceName Then
                ToDeviceType = aoTypeValue(i)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True for the listed ROM numbers unconditionally and for ROM-T1543 from V1.05R4 onward; it
    ''' goes by ROM string, so ROMNumber Unknown gives False.
    ''' </summary>
    Public ReadOnly Property IsRSSIThreshHoldOnHead As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case ROMNumber
                Case "ROM-T1543"
                    bResult = (Version >= ToVersion("V1.05R4"))
                Case "ROM-T1628", "ROM-T1644", "ROM-T1631", "ROM-T1630", "ROM-T1438", "ROM-T1724", "ROM-T1791"
                    bResult = True
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportAntennaMultiplexer As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860
                    If Version >= ToVersion("V1.05R4") Then
                    End If
                Case DeviceTypeConstants.UM864
                Case DeviceTypeConstants.MUM808
            End Select
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Four only for the UHF860 type itself, not for the other UHF860-series models; eight for
    ''' ROM-T1591 on any other type; otherwise one.
    ''' </summary>
    Public ReadOnly Property MaxAntennas As Integer
        Get
            Dim iResult As Integer = 1
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860
                    iResult = 4
                Case Else
                    Select Case ROMNumber
                        Case "ROM-T1591"
                            iResult = 8
                    End Select
            End Select
            Return iResult
        End Get
    End Property

    ''' <summary>
    ''' True only for UHF860, UM864, MUM808 and UHF870.
    ''' </summary>
    Public ReadOnly Property IsSupportScanAntenna As Boolean
        Get
            Dim bResult = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860,
                     DeviceTypeConstants.UM864,
                     DeviceTypeConstants.MUM808,
                     DeviceTypeConstants.UHF870
                    bResult = True
                Case DeviceTypeConstants.AIO800,
                     DeviceTypeConstants.AMP800
            End Select
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' If FALSE, EXTENDED TAG FIELD is not be supported.
    ''' TAG EVENT TYPE is not supported.
    ''' DEVICE ID(32 bits) is supported.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSupportScanTagSettings As Boolean
        Get
            ' Defaults to True, so unlisted types, UNKNOWN included, report support; UM800L and
            ' UM800C need V1.00R1 (1.000001) or later.
            Dim bResult As Boolean = True
            Select Case DeviceType
                Case DeviceTypeConstants.UE600,
                     DeviceTypeConstants.TA500,
                     DeviceTypeConstants.PWD100,
                     DeviceTypeConstants.RF385
                    bResult = False
                Case DeviceTypeConstants.UM800L,
                     DeviceTypeConstants.UM800C
                    If Version < ToVersion("V1.00R1") Then
                        bResult = False
                    End If
            End Select
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' If true, device can only report in BASIC tag type.
    ''' and class1 tag type can be detected based on bank data or tag length (class1 tag length is 03/07 words).
    ''' 
    ''' FALSE if TYPE==TA500, PWD100.
    ''' TRUE if DateOfVersion is on or after 2017/11/1 if TYPE==UE600, UM800L, UM800C, RF385
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSupportReportTagSettings As Boolean
        Get
            Dim bResult As Boolean = True
            Select Case DeviceType
                Case DeviceTypeConstants.TA500,
                     DeviceTypeConstants.PWD100
                    Return False
                Case DeviceTypeConstants.UE600,
                     DeviceTypeConstants.UM800C,
                     DeviceTypeConstants.UM800L,
                     DeviceTypeConstants.RF385
                    ' For these four types the build date decides; an undated string gives
                    ' MinValue, which falls before the cutoff, so they report False.
                    Dim dtNewVersion = New DateTime(2017, 11, 1)
                    If VersionDate < dtNewVersion Then
                        Return False
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupport6BTag As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case ROMNumber
                Case "ROM-T1556" 'For E510, M500
                    ' V1.00R0 packs to exactly 1.0.
                    If Version >= ToVersion("V1.00R0") Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' True if TID was included in REPORT.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSupportAutoWithTID As Boolean
        Get
            ' Only the UHF860 type qualifies: the two listed ROMs always, any other ROM from
            ' V1.06R0 (1.006).
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860
                    Select Case ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            If Version >= ToVersion("V1.06R0") Then
                                bResult = True
                            End If
                    End Select
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportSecurityCode As Boolean
        Get
            Dim bResult As Boolean = False
            ' Goes by ROM number, so any type carrying ROM-T1543 qualifies from V1.05R4
            ' (1.005004).
            Select Case ROMNumber
                Case "ROM-T1543" 'For UM800L, UM800C, UE600, TA500
                    If Version >= ToVersion("V1.05R4") Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportAutoWithDeviceID As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860
                    Select Case ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            ' V1.06R4 packs to 1.006004, later than the V1.06R0 cutoff of
                            ' IsSupportAutoWithTID.
                            If Version >= ToVersion("V1.06R4") Then
                                bResult = True
                            End If
                    End Select
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportRS232 As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860,
                     DeviceTypeConstants.UM800,
                     DeviceTypeConstants.UHF867,
                     DeviceTypeConstants.UM864,
                     DeviceTypeConstants.AIO800,
                     DeviceTypeConstants.MUM808,
                     DeviceTypeConstants.AMP800,
                     DeviceTypeConstants.SLR800
                    bResult = True
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportWiegand As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860
                    Select Case ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            ' Strictly greater, so a UHF860 at exactly V1.02R7 (1.002007) reports
                            ' False; a UHF870 qualifies only with ROM-T1640.
                            If Version > ToVersion("V1.02R7") Then
                                bResult = True
                            End If
                    End Select
                Case DeviceTypeConstants.UM800,
                     DeviceTypeConstants.UM864,
                     DeviceTypeConstants.AIO800,
                     DeviceTypeConstants.MUM808
                    bResult = True
                Case DeviceTypeConstants.UHF870
                    If ROMNumber = "ROM-T1640" Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportMulti485 As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.UHF860
                    Select Case ROMNumber
                        Case "ROM-T1696", "ROM-T1689"
                            bResult = True
                        Case Else
                            ' The same shape as IsSupportWiegand, with a strict V1.03R4 cutoff and
                            ' ROM-T1608 for UHF870.
                            If Version > ToVersion("V1.03R4") Then
                                bResult = True
                            End If
                    End Select
                Case DeviceTypeConstants.UM800,
                     DeviceTypeConstants.UM864,
                     DeviceTypeConstants.AIO800,
                     DeviceTypeConstants.MUM808
                    bResult = True
                Case DeviceTypeConstants.UHF870
                    If ROMNumber = "ROM-T1608" Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    Public ReadOnly Property IsSupportReadBankWithPassword As Boolean
        Get
            Dim bResult As Boolean = False
            Select Case DeviceType
                Case DeviceTypeConstants.AMP800
                    If Version >= ToVersion("V1.00R2") Then
                        bResult = True
                    End If
            End Select
            Return bResult
        End Get
    End Property

    ''' <summary>
    ''' Parsed again on every read from ROMFullVersion; DateTime.MinValue when the string has no
    ''' usable parenthesised YYMMDD stamp.
    ''' </summary>
    Public ReadOnly Property VersionDate As DateTime
        Get
            Return GetVersionDate(ROMFullVersion)
        End Get
    End Property

End Class
