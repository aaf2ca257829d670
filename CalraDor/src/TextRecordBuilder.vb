' Builds one delimited text record field by field in a StringBuilder, using ", " when no delimiter
' is given. Append adds text to the current field, while AppendNewField starts a new one. The
' delimiter goes only between fields, never before the first.
Imports System.Text

Friend Class TextRecordBuilder

    Public ReadOnly TextBuilder As New StringBuilder
    Public ReadOnly FieldDelimiter As String

    Public Sub New(ByVal szFieldDelimiter As String)

        If szFieldDelimiter Is Nothing Then

            szFieldDelimiter = ", "
        End If

        Me.FieldDelimiter = szFieldDelimiter
    End Sub

    Public Sub Append(ByVal ParamArray szFieldTexts() As String)

        If szFieldTexts IsNot Nothing Then

            For i As Integer = 0 To szFieldTexts.Length - 1

                Me.TextBuilder.Append(szFieldTexts(i))
            Next
        End If
    End Sub

    Public Sub AppendNewField()

        With Me.TextBuilder

            If .Length > 0 Then .Append(Me.FieldDelimiter)
        End With
    End Sub

    Public Sub AppendNewField(ByVal ParamArray szFieldTexts() As String)

        Dim iTextLength As Integer = 0

        If szFieldTexts IsNot Nothing Then

            For i As Integer = 0 To szFieldTexts.Length - 1

                If szFieldTexts(i) IsNot Nothing Then

                    iTextLength += szFieldTexts(i).Length
                End If
            Next
        End If

        ' Fields whose parts are all Nothing or empty are skipped entirely and add no delimiter.
        If iTextLength > 0 Then

            Me.AppendNewField()
            Me.Append(szFieldTexts)
        End If
    End Sub

    Public Overrides Function ToString() As String

        Return Me.TextBuilder.ToString
    End Function

End Class
