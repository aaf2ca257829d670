''' <summary>
''' Lets the user pick one invisible (control) character, listed as &lt;NAME&gt;.
''' </summary>
Public Class frmInvisibleCharacterSelect
    Inherits Form

    Friend WithEvents lstCharacters As New ListBox
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Public Sub New()
        Text = "Select Character"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(200, 260)
        lstCharacters.SetBounds(8, 8, 184, 212)
        ' Items 0 to 31 are added in code order, so a list index equals the character code it
        ' names; the one item after them, at index 32, is DEL.
        For i As Integer = 0 To &H1F
            lstCharacters.Items.Add("<" & ParsingOutputRuleBox.GetASCIIName(CByte(i)) & ">")
        Next
        lstCharacters.Items.Add("<DEL>")
        lstCharacters.SelectedIndex = 0
        btnOK.Text = "OK"
        btnOK.SetBounds(8, 228, 88, 24)
        btnOK.DialogResult = DialogResult.OK
        btnCancel.Text = "Cancel"
        btnCancel.SetBounds(104, 228, 88, 24)
        btnCancel.DialogResult = DialogResult.Cancel
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {lstCharacters, btnOK, btnCancel})
    End Sub

    ''' <summary>
    ''' Returns the character picked, or &amp;HFF when the dialog is cancelled.
    ''' </summary>
    Public Function ShowWindow(ByVal owner As IWin32Window) As Integer
        ' No selection is treated like a cancel and also yields &HFF.
        If ShowDialog(owner) <> DialogResult.OK OrElse lstCharacters.SelectedIndex < 0 Then Return &HFF
        ' Index 32 is the only index above &H1F, the "<DEL>" entry, so it maps to &H7F instead of
        ' 32.
        If lstCharacters.SelectedIndex > &H1F Then Return &H7F
        Return lstCharacters.SelectedIndex
    End Function

    Private Sub lstCharacters_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstCharacters.DoubleClick
        ' Setting DialogResult closes the modal dialog, so a double-click works like OK and
        ' ShowWindow then reads the clicked index.
        DialogResult = DialogResult.OK
    End Sub
End Class
