Imports System.Windows.Forms
Imports System.Drawing

Public Class ParsingOutputRuleBox

    ''' <summary>
    ''' The caller supplies the rich text box; this class writes the rendered rule into it and reads
    ''' the text back.
    ''' </summary>
    Private WithEvents m_oRichTextBox As RichTextBox
    Private m_listParsingOutputRule As List(Of Byte)
    ''' <summary>
    ''' Thirty-two names indexed directly by byte value 0 through 31, so a byte can serve as the
    ''' array index.
    ''' </summary>
    Private Shared ReadOnly ASCII_TABLE As String() = {"NUL", "SOH", "STX", "ETX", "EOT", "ENQ", "ACK", "BEL", _
                                                "BS", "TAB", "LF", "VT", "FF", "CR", "SO", "SI", _
                                                "DLE", "DC1", "DC2", "DC3", "DC4", "NAK", "SYN", "ETB", _
                                                "CAN", "EM", "SUB", "ESC", "FS", "GS", "RS", "US"}

    Public Property ParsingData As Byte()
        Get
            ' ToArray returns a new array, so changes a caller makes to it do not alter the stored
            ' rule.
            Return m_listParsingOutputRule.ToArray
        End Get
        Set(ByVal value As Byte())
            ' Clearing before AddRange makes each assignment replace the rule instead of appending
            ' to it.
            m_listParsingOutputRule.Clear()
            m_listParsingOutputRule.AddRange(value)
        End Set
    End Property

    Public Sub New(ByVal oRichTextBox As RichTextBox)
        m_oRichTextBox = oRichTextBox
        m_listParsingOutputRule = New List(Of Byte)
    End Sub

    ''' <summary>
    ''' 制御コード名称を取得する
    ''' </summary>
    Friend Shared Function GetASCIIName(ByVal bChar As Byte) As String
        ' This stays Nothing only for 0xFF, because every other byte value is handled by one of
        ' the branches below.
        Dim strASCII As String = Nothing
        ' Bytes 0–31 fall within the table's 32 entries, so 13 returns "CR".
        If bChar < ASCII_TABLE.Length Then
            strASCII = ASCII_TABLE(bChar)
        Else
            If &H7F = bChar Then
                strASCII = "DEL"
            ElseIf &HFF > bChar Then
                ' Bytes 0x20–0x7E and 0x80–0xFE come back as the character from Chr, so 0x41 gives
                ' "A".
                strASCII = Chr(bChar)
            End If
        End If
        Return strASCII
    End Function

    Public Function GetParsingFormat() As String
        ' Rendering first makes the returned text match the current rule bytes rather than earlier
        ' box content.
        ShowFormatText()
        ' SelectAll followed by SelectedText returns the rendered string without colours, and it
        ' leaves the whole box selected.
        m_oRichTextBox.SelectAll()
        Return m_oRichTextBox.SelectedText
    End Function

    Public Sub ShowContent()
        ShowFormatText()
    End Sub

    Private Sub ShowFormatText()
        m_oRichTextBox.Text = ""

        Dim i As Int32 = 0
        Dim bChar As Byte
        Dim strText As String = Nothing
        Dim colorText As Color
        With m_listParsingOutputRule
            For i = 0 To .Count - 1
                bChar = .Item(i)
                ' A 0x25 ('%') byte starts a two-byte escape only when another byte follows it, so
                ' a trailing '%' is drawn as an ordinary character below.
                If bChar = &H25 AndAlso (i < .Count - 1) Then
                    Select Case .Item(i + 1)
                        ' Only these second bytes form an escape; with any other, the '%' is drawn
                        ' alone and the next byte gets its own iteration.
                        Case &H1, &H2, &H3, &H10, &H11, &H12, &H20, &H21, &H22, &H25, &H30, &H31, &H32, &HFF
                            colorText = Color.Purple
                            Select Case .Item(i + 1)
                                Case &H1 : strText = "[PAD]"
                                Case &H2 : strText = "[EXD]"
                                Case &H3 : strText = "[CHN]"
                                Case &H10 : strText = "[TK1]"
                                Case &H11 : strText = "[TK1-1]"
                                Case &H12 : strText = "[TK1-2]"
                                Case &H20 : strText = "[TK2]"
                                Case &H21 : strText = "[TK2-1]"
                                Case &H22 : strText = "[TK2-2]"
                                Case &H30 : strText = "[TK3]"
                                Case &H31 : strText = "[TK3-1]"
                                Case &H32 : strText = "[TK3-2]"
                                ' "%%" collapses to a single black '%'.
                                Case &H25 : colorText = Color.Black
                                    strText = Chr(bChar)
                                Case &HFF : colorText = Color.Blue
                                    ' In this branch the second byte is always 0xFF, so the text
                                    ' is a blue "{FFh}".
                                    strText = "{" & .Item(i + 1).ToString("X").PadLeft(2, "0") & "h}"
                            End Select
                            ' Advancing the loop variable skips the escape's second byte, so the
                            ' bytes 25 10 41 render as "[TK1]A".
                            i += 1
                            With m_oRichTextBox
                                ' The caret moves to the end and SelectionColor is set before
                                ' AppendText, so the appended text takes that colour.
                                .SelectionStart = .TextLength
                                .SelectionColor = colorText
                                .AppendText(strText)
                            End With
                            Continue For
                    End Select
                End If


                Try
                    colorText = Color.Blue
                    strText = "<Disabled>"
                    Select Case bChar
                        ' Control bytes appear in blue as bracketed names, so 0x0D shows "<CR>".
                        Case &H0 To &H1F
                            '   制御コード
                            strText = "<" & GetASCIIName(bChar) & ">"
                        Case &H20 To &H7E
                            '   ASCII文字
                            colorText = Color.Black
                            strText = Chr(bChar)
                        Case &H7F
                            '   制御コード(DEL)
                            strText = "<DEL>"
                        Case &H80 To &HFE
                            colorText = Color.Black
                            strText = Chr(bChar)
                        ' Only 0xFF reaches this branch, and it shows in blue as "{FFh}".
                        Case Else
                            strText = "{" & bChar.ToString("X").PadLeft(2, "0") & "h}"
                    End Select
                    With m_oRichTextBox
                        .SelectionStart = .TextLength
                        .SelectionColor = colorText
                        .AppendText(strText)
                    End With
                Catch ex As Exception
                End Try
            Next
        End With
    End Sub

End Class
