' Wraps an integer value and display text, with a flag marking an entry as the fallback, so a
' WinForms ComboBox can list the entries and the shared helpers can map between selection and
' value. SetItems fills a box from an enum type and flags and selects the entry named by a default
' value. FindItemIndex is the lookup that FindItem and SelectItemByValue build on, while
' GetCurrentItemValue and SelectDefaultItem read or set the selection. The helpers expect the
' box's items to be ComboBoxItem objects and swallow exceptions, returning -1 or Nothing instead.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms

<DebuggerNonUserCode()>
<DebuggerDisplay("IsDefault: {IsDefault}, Value: {Value}Text: {Text}")>
Public Class ComboBoxItem
    ''' <summary>
    ''' Marks the entry used when no value matches or nothing is selected; nothing stops several
    ''' items from carrying it, so each lookup decides which one wins.
    ''' </summary>
    Public ReadOnly IsDefault As Boolean
    Public ReadOnly Value As Integer
    Public ReadOnly Text As String

    Public Sub New(ByVal bIsDefault As Boolean, ByVal iValue As Integer, ByVal szText As String)
        Me.IsDefault = bIsDefault
        Me.Value = iValue
        Me.Text = szText
    End Sub

    Public Sub New(ByVal iValue As Integer, ByVal szText As String)
        Me.New(False, iValue, szText)
    End Sub

    ''' <summary>
    ''' The ComboBox shows each item's ToString, so the visible text comes from Text rather than
    ''' Value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Text
    End Function

    ''' <summary>
    ''' Returns the selected item's Value, or, when SelectedIndex is -1, the Value of the first
    ''' IsDefault item. It returns -1 for a Nothing box, for no default, or when a non-ComboBoxItem
    ''' entry throws, so an item whose Value is -1 gives the same result.
    ''' </summary>
    Public Shared Function GetCurrentItemValue(ByVal oComboBox As ComboBox) As Integer
        Dim ocbxItem As ComboBoxItem
        Dim iResult As Integer = -1
        If oComboBox IsNot Nothing Then
            Try
                With oComboBox
                    Dim intTemp As Integer = .SelectedIndex
                    If intTemp = -1 Then
                        For intTemp = 0 To .Items.Count - 1
                            ocbxItem = .Items(intTemp)
                            If ocbxItem.IsDefault Then
                                iResult = ocbxItem.Value
                                Exit For
                            End If
                        Next
                    Else
                        iResult = DirectCast(.Items(intTemp), ComboBoxItem).Value
                    End If
                End With
            Catch oEx As Exception

            End Try
        End If

        Return iResult
    End Function
    ''' <summary>
    ''' Selects the index FindItemIndex gives with defaults included, and setting -1 clears the
    ''' selection. Example: values 1 (default), 2, 3 with iValue 5 select index 0 and return 0.
    ''' </summary>
    Public Shared Function SelectItemByValue(ByVal oComboBox As ComboBox, ByVal iValue As Integer) As Integer
        Dim iResult As Integer = -1
        If oComboBox IsNot Nothing Then
            With oComboBox
                Try
                    iResult = ComboBoxItem.FindItemIndex(oComboBox, iValue, True)
                    .SelectedIndex = iResult
                Catch ex As Exception

                End Try
            End With
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Selects the first IsDefault item and returns its index; with no default the selection is
    ''' left as it was and -1 is returned. FindItemIndex instead settles on the last default, which
    ''' differs only when several items are flagged.
    ''' </summary>
    Public Shared Function SelectDefaultItem(ByVal oComboBox As ComboBox) As Integer
        Dim iResult As Integer = -1
        If oComboBox IsNot Nothing Then
            With oComboBox
                Dim intCounter As Integer
                Try
                    For intCounter = 0 To .Items.Count - 1
                        If DirectCast(.Items(intCounter), ComboBoxItem).IsDefault Then
                            iResult = intCounter
                            .SelectedIndex = iResult
                            Exit For
                        End If
                    Next

                Catch ex As Exception

                End Try
            End With
        End If
        Return iResult
    End Function

    Public Shared Function FindItemIndex(ByVal oComboBox As ComboBox, ByVal iValue As Integer) As Integer
        Return FindItemIndex(oComboBox, iValue, True)
    End Function
    ''' <summary>
    ''' The first Value match ends the scan, and each default seen before a match overwrites the
    ''' result, so a miss returns the last default's index or -1. Example: values 4 (default), 7, 9
    ''' (default) give 1 for iValue 7 and 2 for iValue 8. A non-ComboBoxItem entry throws and stops
    ''' the scan with whatever was found so far.
    ''' </summary>
    Public Shared Function FindItemIndex(ByVal oComboBox As ComboBox, ByVal iValue As Integer, ByVal bIsIncludeDefault As Boolean) As Integer
        Dim iResult As Integer = -1
        If oComboBox IsNot Nothing Then
            With oComboBox
                Dim oComboBoxItem As ComboBoxItem
                Dim intCounter As Integer
                Try
                    For intCounter = 0 To .Items.Count - 1
                        oComboBoxItem = .Items(intCounter)
                        If iValue = oComboBoxItem.Value Then
                            iResult = intCounter
                            Exit For
                        ElseIf bIsIncludeDefault AndAlso oComboBoxItem.IsDefault Then
                            iResult = intCounter
                        End If
                    Next
                Catch ex As Exception

                End Try
            End With
        End If
        Return iResult
    End Function

    Public Shared Function FindItem(ByVal oComboBox As ComboBox, ByVal iValue As Integer) As ComboBoxItem
        Return FindItem(oComboBox, iValue, True)
    End Function
    ''' <summary>
    ''' Returns the item at the index FindItemIndex reports, or Nothing when it reports -1.
    ''' </summary>
    Public Shared Function FindItem(ByVal oComboBox As ComboBox, ByVal iValue As Integer, ByVal bIsIncludeDefault As Boolean) As ComboBoxItem
        Dim oResult As ComboBoxItem = Nothing
        If oComboBox IsNot Nothing Then
            With oComboBox
                Dim intSelectIndex As Integer = FindItemIndex(oComboBox, iValue, bIsIncludeDefault)
                If intSelectIndex >= 0 Then
                    oResult = .Items(intSelectIndex)
                End If
            End With
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Replaces the items with one entry per enum name. DefaultValue may be an enum value, an
    ''' underlying number or a member name; only a defined member gets its entry flagged default and
    ''' selected.
    ''' </summary>
    Public Shared Sub SetItems(ByVal oComboBox As ComboBox, ByVal oEnumType As Type, ByVal DefaultValue As Object)
        If oComboBox IsNot Nothing AndAlso oEnumType IsNot Nothing Then
            Dim szDefaultItemName As String = Nothing
            Dim oEnumValues As Array, oEnumNames As String(), szEnumName As String, szComboBoxItemText As String = Nothing
            Dim intCounter As Integer, intValue As Integer
            Try
                If DefaultValue IsNot Nothing Then
                    ' IsDefined throws for a non-enum type or a value of the wrong type, and the
                    ' Catch then leaves both arrays Nothing, so the box is only cleared.
                    If [Enum].IsDefined(oEnumType, DefaultValue) Then
                        If TypeOf DefaultValue Is String Then
                            ' A name is parsed back to its value so GetName returns the name
                            ' compared below; for members sharing a value that name can be a
                            ' different alias from the one passed.
                            DefaultValue = [Enum].Parse(oEnumType, DirectCast(DefaultValue, String))
                        End If
                        szDefaultItemName = [Enum].GetName(oEnumType, DefaultValue)
                    End If
                End If
                oEnumNames = [Enum].GetNames(oEnumType)
                oEnumValues = [Enum].GetValues(oEnumType)
            Catch ex As Exception
                oEnumNames = Nothing
                oEnumValues = Nothing
            End Try

            With oComboBox.Items
                ' Clearing comes before the array check, so any failure above leaves the box
                ' empty.
                .Clear()
                '完全相同才加入
                If oEnumNames IsNot Nothing AndAlso oEnumValues.Length = oEnumNames.Length Then
                    Dim oFieldInfo As FieldInfo, oDescriptionAttribute As Object
                    For intCounter = 0 To oEnumNames.Length - 1
                        szEnumName = oEnumNames(intCounter)
                        szComboBoxItemText = szEnumName
                        If szEnumName IsNot Nothing Then
                            oFieldInfo = oEnumType.GetField(szEnumName)
                            If oFieldInfo IsNot Nothing Then
                                ' A DescriptionAttribute on the field replaces the member name as
                                ' shown text; the name itself is still what the default match
                                ' uses.
                                oDescriptionAttribute = System.Attribute.GetCustomAttribute(oFieldInfo, GetType(DescriptionAttribute))
                                If oDescriptionAttribute IsNot Nothing Then
                                    szComboBoxItemText = DirectCast(oDescriptionAttribute, DescriptionAttribute).Description
                                End If
                            End If
                        End If
                        Try
                            ' The boxed enum value is converted to Integer; a value that does not
                            ' fit throws and that member is skipped.
                            intValue = oEnumValues(intCounter)
                            ' Matching is by name, ignoring case, so aliases sharing a value each
                            ' get an entry but only the one named by GetName is flagged. Add
                            ' returns the new index, which becomes the selection.
                            If szDefaultItemName IsNot Nothing AndAlso String.Compare(szEnumName, szDefaultItemName, True) = 0 Then
                                oComboBox.SelectedIndex = .Add(New ComboBoxItem(True, intValue, szComboBoxItemText))
                            Else
                                .Add(New ComboBoxItem(intValue, szComboBoxItemText))
                            End If

                        Catch ex As Exception
                        End Try
                    Next
                End If
            End With
        End If
    End Sub


End Class
