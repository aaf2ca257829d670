' Converts among strings, hexadecimal text and byte arrays, using Encoding.Default wherever text
' becomes bytes or bytes become text. The decoders rewrite their working buffer in place, which
' works because the write position never passes the read position, and then trim it. A null input
' yields Nothing, or 0 from the size helpers.
Option Strict On
Option Explicit On
Option Infer Off

<DebuggerNonUserCode()> _
Module modByte

    ''' <summary>
    ''' Decodes backslash escapes: \\ gives a backslash, \n or \N gives 13 (CR), \t gives a tab, and
    ''' \ with two hex digits gives that byte, so "A\41\n" becomes 41 41 0D. Any other character
    ''' after a backslash is kept with the backslash dropped, and an escape still open at the end of
    ''' the string is discarded.
    ''' </summary>
    Public Function TXTToBytes(ByVal szData As String) As Byte()
        Dim bData() As Byte, bIsBinary As Boolean, iIndex As Integer, bByte As Byte
        Dim szNumber As String = "", iPos As Integer, bResults() As Byte = Nothing
        Dim szChar As String

        If LenX(szData) > 0 Then
            bData = System.Text.Encoding.Default.GetBytes(szData)
            bIsBinary = False
            iPos = LBound(bData)
            For iIndex = LBound(bData) To UBound(bData)
                If bIsBinary = False Then
                    If bData(iIndex) = 92 Then 'Backslash
                        bIsBinary = True
                    Else
                        If iIndex <> iPos Then
                            bData(iPos) = bData(iIndex)
                        End If
                        iPos = iPos + 1
                    End If
                Else
                    bByte = bData(iIndex)
                    szChar = Chr(bByte)
                    Select Case UCase(szChar)
                        Case "\"
                            bByte = 92 'Backslash
                            bIsBinary = False
                        Case "N"
                            bByte = 13 'CR
                            bIsBinary = False
                        Case "T"
                            bByte = 9 'Tab
                            bIsBinary = False
                        Case "0" To "9", "A" To "F"
                            szNumber = szNumber & szChar
                            ' Only the second digit completes the byte; the first just waits in
                            ' szNumber.
                            If Len(szNumber) = 2 Then
                                bByte = CByte(Val("&H" & szNumber))
                                szNumber = Nothing
                                bIsBinary = False
                            End If
                        Case Else
                            bIsBinary = False
                    End Select
                    If bIsBinary = False Then
                        ' A single pending hex digit cut short by a non-hex character is emitted
                        ' on its own first, so "\4Z" yields 04 followed by 'Z'.
                        If szNumber <> Nothing Then
                            bData(iPos) = CByte(Val("&H" & Right(szNumber, 2)))
                            iPos = iPos + 1
                            szNumber = Nothing
                        End If

                        bData(iPos) = bByte
                        iPos = iPos + 1
                    End If
                End If
            Next

            If iPos > 0 Then
                ' LBound is 0 here, so the result holds exactly the iPos bytes kept; if nothing
                ' was kept, Nothing is returned.
                ReDim bResults(0 To iPos + LBound(bData) - 1)
                Array.Copy(bData, 0, bResults, 0, iPos)
            End If
        End If

        Return bResults
    End Function

    ''' <summary>
    ''' Counts bytes in Encoding.Default, not characters, and treats Nothing as 0.
    ''' </summary>
    Public Function LenX(ByVal szData As String) As Integer
        Dim iSize As Integer

        iSize = 0
        If szData IsNot Nothing Then
            iSize = System.Text.Encoding.Default.GetByteCount(szData)
        End If
        Return iSize
    End Function

    ''' <summary>
    ''' Decodes hex pairs in either letter case; odd-length input is left-padded with 0, so "ABC"
    ''' gives 0A BC. Decoding stops at the first non-hex character, keeping only complete pairs
    ''' before it, so "1g2" gives just 01, and Nothing when no pair completes.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Function HexToBytes(ByVal szHex As String) As Byte()
        Dim bData() As Byte = Nothing, iSize As Integer, iPos As Integer, iIndex As Integer
        Dim bByte As Byte

        iSize = 0
        If szHex Is Nothing = False Then
            iSize = szHex.Length
        End If

        If iSize > 0 Then
            If (iSize And 1) = 1 Then
                szHex = "0" & szHex
            End If
            bData = System.Text.Encoding.Default.GetBytes(szHex)

            iSize = bData.Length
            For iIndex = 0 To iSize - 1
                ' Byte shifts drop the high bits, so the nibble from two characters back falls out
                ' and the byte needs no reset between pairs.
                bByte = bByte << 4
                Select Case bData(iIndex)
                    Case 48 To 57 'Char "0" - "9"
                        bByte = CByte(bByte Or (bData(iIndex) - 48))
                    Case 65 To 70 'Char "A" - "F"
                        bByte = CByte(bByte Or (bData(iIndex) - 65 + 10))
                    Case 97 To 102 'Char "a" - "f"
                        bByte = CByte(bByte Or (bData(iIndex) - 97 + 10))
                    Case Else
                        Exit For
                End Select

                If (iIndex And 1) <> 0 Then
                    bData(iPos) = bByte
                    iPos = iPos + 1
                End If
            Next

            If iPos > 0 Then
                ReDim Preserve bData(0 To iPos - 1)
            Else
                bData = Nothing
            End If
        End If

        Return bData
    End Function

    Public Function HexToString(ByVal szHex As String) As String
        Dim bData() As Byte, szData As String = Nothing

        bData = HexToBytes(szHex)
        If bData Is Nothing = False Then
            szData = System.Text.Encoding.Default.GetString(bData, 0, bData.Length)
        End If
        Return szData
    End Function

    Public Function BytesSize(ByVal bData() As Byte) As Integer
        Dim iSize As Integer

        If bData Is Nothing = False Then
            iSize = bData.Length
        End If
        Return iSize
    End Function

    Public Function ByteToHex(ByVal bData As Byte) As String
        ' PadLeft makes single-digit values two characters, e.g. 10 gives "0A".
        Return bData.ToString("X").PadLeft(2, "0"c)
    End Function

    Public Function BytesToHex(ByVal bData() As Byte, Optional ByVal Delimiter As String = Nothing) As String
        Dim szData As String = Nothing

        Try
            ' BitConverter separates bytes with dashes, as in "0A-BC"; they are swapped for
            ' Delimiter, or removed when it is Nothing. A null array throws here and Nothing is
            ' returned.
            szData = BitConverter.ToString(bData).Replace("-", Delimiter)
        Catch ex As Exception
        End Try
        Return szData
    End Function

    Public Function BytesToString(ByVal bData() As Byte) As String
        Dim szData As String = Nothing

        If bData Is Nothing = False Then
            szData = System.Text.Encoding.Default.GetString(bData, 0, bData.Length)
        End If
        Return szData
    End Function

    Public Function StringToBytes(ByVal szData As String) As Byte()
        Dim bData() As Byte = Nothing

        If LenX(szData) > 0 Then
            bData = System.Text.Encoding.Default.GetBytes(szData)
        End If
        Return bData
    End Function
End Module
