''' <summary>
''' Wraps a RichTextBox that holds one character: a control character shows as &lt;NAME&gt; (the
''' names ParsingOutputRuleBox uses), and a printable character typed into the box becomes the
''' Character.
''' </summary>
Public Class ASCIICharacterBox

    Private WithEvents m_oRichTextBox As RichTextBox
    Private ReadOnly m_iMaxCharacter As Integer
    Private ReadOnly m_iDefaultCharacter As Integer
    Private m_iCharacter As Integer

    ''' <summary>Raised with this ASCIICharacterBox as sender.</summary>
    Public Event MouseDoubleClick As EventHandler(Of MouseEventArgs)

    ''' <summary>
    ''' A Character above iMaxCharacter, or below 0, is taken as iDefaultCharacter.
    ''' </summary>
    Public Sub New(ByVal oRichTextBox As RichTextBox, ByVal iMaxCharacter As Integer, ByVal iDefaultCharacter As Integer, ByVal iCharacter As Integer)
        m_oRichTextBox = oRichTextBox
        m_iMaxCharacter = iMaxCharacter
        m_iDefaultCharacter = iDefaultCharacter
        Character = iCharacter
    End Sub

    Public Property Character As Integer
        Get
            Return m_iCharacter
        End Get
        Set(ByVal value As Integer)
            If value < 0 OrElse value > m_iMaxCharacter Then value = m_iDefaultCharacter
            m_iCharacter = value
            If value < &H20 OrElse value = &H7F Then
                m_oRichTextBox.Text = "<" & ParsingOutputRuleBox.GetASCIIName(CByte(value)) & ">"
            Else
                m_oRichTextBox.Text = Chr(value)
            End If
        End Set
    End Property

    Private Sub m_oRichTextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles m_oRichTextBox.KeyPress
        e.Handled = True
        If Not Char.IsControl(e.KeyChar) AndAlso AscW(e.KeyChar) <= m_iMaxCharacter Then
            Character = AscW(e.KeyChar)
        End If
    End Sub

    Private Sub m_oRichTextBox_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_oRichTextBox.MouseDoubleClick
        RaiseEvent MouseDoubleClick(Me, e)
    End Sub
End Class
