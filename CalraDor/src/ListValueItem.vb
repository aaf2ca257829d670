''' <summary>
''' Adds constructors taking text before value to ComboBoxItem, plus lookups over any IList of these
''' items that fall back on a caller-given value instead of the IsDefault flag.
''' </summary>
<DebuggerNonUserCode()>
<DebuggerDisplay("IsDefault: {IsDefault}, Value: {Value}Text: {Text}")>
Public Class ListValueItem
    Inherits ComboBoxItem
    Public Sub New(ByVal szText As String, ByVal iValue As Integer)
        MyBase.New(iValue, szText)
    End Sub

    Public Sub New(ByVal bIsDefault As Boolean, ByVal szText As String, ByVal iValue As Integer)
        MyBase.New(bIsDefault, iValue, szText)
    End Sub

    ''' <summary>
    ''' Returns the first item whose Value equals iValue, else the last whose Value equals
    ''' iDefaultValue, else Nothing. Example: values 3, 5, 3 with iValue 8 and iDefaultValue 3 give
    ''' the third item. A Nothing list or a non-ListValueItem entry throws, since nothing is caught
    ''' here.
    ''' </summary>
    Public Shared Function FindItem(ByVal oList As System.Collections.IList, ByVal iValue As Integer, ByVal iDefaultValue As Integer) As ListValueItem
        Dim oResult As ListValueItem = Nothing
        Dim intCounter As Integer
        Dim intTemp As Integer
        Dim oListValueItem As ListValueItem
        With oList
            For intCounter = 0 To .Count - 1
                oListValueItem = .Item(intCounter)
                intTemp = oListValueItem.Value
                If intTemp = iValue Then
                    oResult = oListValueItem
                    Exit For
                ElseIf intTemp = iDefaultValue Then
                    oResult = oListValueItem
                End If
            Next
        End With
        Return oResult
    End Function

    ''' <summary>
    ''' Same search as FindItem, returning the index or -1; values 3, 5, 3 with iValue 5 give 1.
    ''' </summary>
    Public Shared Function FindItemIndex(ByVal oList As System.Collections.IList, ByVal iValue As Integer, ByVal iDefaultValue As Integer) As Integer
        Dim iResult As Integer = -1
        Dim intCounter As Integer
        Dim intTemp As Integer
        With oList
            For intCounter = 0 To .Count - 1
                intTemp = DirectCast(.Item(intCounter), ListValueItem).Value
                If intTemp = iValue Then
                    iResult = intCounter
                    Exit For
                ElseIf intTemp = iDefaultValue Then
                    iResult = intCounter
                End If
            Next
        End With
        Return iResult
    End Function
End Class
