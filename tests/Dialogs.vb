''' <summary>
''' Answers the program's modal dialogs from a test: a timer, running in the dialog's own message
''' loop, hands the dialog to the test once it is shown.
''' </summary>
Friend Module Dialogs
    Public Sub WhenShown(ByVal szTitle As String, ByVal oAnswer As Action(Of Form))
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick,
            Sub()
                For Each oDialog As Form In Application.OpenForms
                    If oDialog.Text = szTitle AndAlso oDialog.Visible Then
                        oTimer.Dispose()
                        oAnswer(oDialog)
                        Exit For
                    End If
                Next
            End Sub
        oTimer.Start()
    End Sub

    ''' <summary>Types a path into a file dialog and presses its button (Save or Open).</summary>
    Public Sub ChooseFile(ByVal szTitle As String, ByVal szPath As String, ByVal szButton As String)
        WhenShown(szTitle,
            Sub(oDialog)
                oDialog.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.Contains("*")).Text = szPath
                oDialog.Controls.OfType(Of Button).First(Function(b) b.Text = szButton).PerformClick()
            End Sub)
    End Sub
End Module
