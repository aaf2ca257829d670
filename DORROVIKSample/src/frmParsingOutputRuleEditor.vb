''' <summary>
''' Edits a parsing output rule: typed text and the tokens that ParsingOutputRuleBox renders, each
''' token stored as '%' and its code.
''' </summary>
Public Class frmParsingOutputRuleEditor
    Inherits Form

    ''' <summary>
    ''' TOKEN_NAMES and TOKEN_CODES are parallel arrays indexed by the combo's SelectedIndex, so
    ''' both must keep the same order and length; the last entry "%" has code &amp;H25, so inserting
    ''' it stores "%%", the same bytes a typed '%' gives.
    ''' </summary>
    Private Shared ReadOnly TOKEN_NAMES As String() = {"[PAD]", "[EXD]", "[CHN]", "[TK1]", "[TK1-1]", "[TK1-2]", "[TK2]", "[TK2-1]", "[TK2-2]", "[TK3]", "[TK3-1]", "[TK3-2]", "%"}
    Private Shared ReadOnly TOKEN_CODES As Byte() = {&H1, &H2, &H3, &H10, &H11, &H12, &H20, &H21, &H22, &H30, &H31, &H32, &H25}

    Friend WithEvents rtbRule As New RichTextBox
    Friend WithEvents txtText As New TextBox
    Friend WithEvents btnAddText As New Button
    Friend WithEvents cbxToken As New ComboBox
    Friend WithEvents btnInsertToken As New Button
    Friend WithEvents btnClear As New Button
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button
    ''' <summary>
    ''' Field initializers run in declaration order, so rtbRule already exists when it is passed
    ''' here.
    ''' </summary>
    Private m_oRuleBox As New ParsingOutputRuleBox(rtbRule)
    ''' <summary>
    ''' m_listRule is the rule being edited; every handler changes it and then calls ShowRule to
    ''' redraw the whole rule.
    ''' </summary>
    Private m_listRule As New List(Of Byte)

    Public Sub New()
        Text = "Parsing Output Rule"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(440, 200)
        rtbRule.SetBounds(8, 8, 424, 80)
        rtbRule.ReadOnly = True
        txtText.SetBounds(8, 96, 328, 24)
        btnAddText.SetBounds(344, 96, 88, 24)
        btnAddText.Text = "Add Text"
        cbxToken.SetBounds(8, 128, 328, 24)
        cbxToken.DropDownStyle = ComboBoxStyle.DropDownList
        cbxToken.Items.AddRange(TOKEN_NAMES)
        cbxToken.SelectedIndex = 0
        btnInsertToken.SetBounds(344, 128, 88, 24)
        btnInsertToken.Text = "Insert"
        btnClear.SetBounds(8, 168, 88, 24)
        btnClear.Text = "Clear"
        btnOK.SetBounds(248, 168, 88, 24)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnCancel.SetBounds(344, 168, 88, 24)
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        CancelButton = btnCancel
        Controls.AddRange(New Control() {rtbRule, txtText, btnAddText, cbxToken, btnInsertToken, btnClear, btnOK, btnCancel})
    End Sub

    ''' <summary>
    ''' Returns the edited rule, or bRule itself when the dialog is cancelled.
    ''' </summary>
    Public Function ShowWindow(ByVal owner As IWin32Window, ByVal bRule As Byte()) As Byte()
        ' Clearing first drops bytes left from an earlier ShowWindow on the same form instance; a
        ' Nothing rule starts empty.
        m_listRule.Clear()
        If bRule IsNot Nothing Then m_listRule.AddRange(bRule)
        ShowRule()
        If ShowDialog(owner) <> DialogResult.OK Then Return bRule
        Return m_listRule.ToArray
    End Function

    Private Sub ShowRule()
        ' Each redraw hands the box a fresh array copy of the full list.
        m_oRuleBox.ParsingData = m_listRule.ToArray
        m_oRuleBox.ShowContent()
    End Sub

    ''' <summary>A typed '%' is stored as "%%", the form ParsingOutputRuleBox shows as '%'.</summary>
    Private Sub btnAddText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddText.Click
        ' The typed text is converted with the system's default encoding, one rule byte per
        ' encoded byte; for example "5%" is stored as &H35 &H25 &H25.
        For Each bChar As Byte In System.Text.Encoding.Default.GetBytes(txtText.Text)
            m_listRule.Add(bChar)
            If bChar = &H25 Then m_listRule.Add(bChar)
        Next
        txtText.Clear()
        ShowRule()
    End Sub

    Private Sub btnInsertToken_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInsertToken.Click
        m_listRule.Add(&H25)
        ' For example, choosing "[TK2-1]" (index 7) appends &H25 &H21.
        m_listRule.Add(TOKEN_CODES(cbxToken.SelectedIndex))
        ShowRule()
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClear.Click
        ' Only the list is emptied: OK then returns an empty array, while Cancel still returns the
        ' original bRule.
        m_listRule.Clear()
        ShowRule()
    End Sub
End Class
