' Wraps a TrackBar so that its integer positions select items of a sorted list without duplicates.
' Add and AddRange insert values in order and widen the slider to one position per item, while
' Clear empties the list and disables the slider. Value converts between a slider position and an
' item, mirroring the index for Descending. The Move methods step the slider, and IsEndOfValues
' reports when a step ran past the last position.
Option Explicit On
Imports System.Windows.Forms

''' <summary>
''' Ties a TrackBar to an always-ascending list of distinct values. Slider position N is item N when
''' Ascending and item Count-1-N when Descending. ItemValueType is ordered by its default Comparer.
''' </summary>
Public Class TrackBarEx(Of ItemValueType)


    ''' <summary>
    ''' The caller's slider. This class sets its Minimum, Maximum, Value and Enabled.
    ''' </summary>
    Private m_oTrackBar As TrackBar

    Private m_oItemValueList As New List(Of ItemValueType)

    ''' <summary>
    ''' Set only by MoveNextValue when it is already at Maximum. Each Move call clears it first.
    ''' </summary>
    Private m_bIsEndOfValues As Boolean

    Private m_iSortOrder As SortOrder = Windows.Forms.SortOrder.Ascending

    Sub New(ByVal oTrackBar As TrackBar, ByVal iSortOrder As SortOrder)
        m_oTrackBar = oTrackBar
        m_iSortOrder = iSortOrder
        Me.Clear()
    End Sub

    Sub New(ByVal oTrackBar As TrackBar)
        m_oTrackBar = oTrackBar
        m_iSortOrder = Windows.Forms.SortOrder.Ascending
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Insertion sort: the value goes before the first larger item, is ignored when an equal item
    ''' exists, and is appended when it is the largest, so adding 20 to {10, 30} gives {10, 20, 30}.
    ''' Maximum becomes Count - 1, but Value is not moved, so inserting can change which item the
    ''' current position shows.
    ''' </summary>
    Public Sub Add(ByVal NewValue As ItemValueType)
        Dim bIsFind As Boolean = False
        With m_oItemValueList
            Dim iCount As Integer = .Count
            For J As Integer = 0 To iCount - 1
                If Comparer(Of ItemValueType).Default.Compare(NewValue, .Item(J)) = 0 Then
                    bIsFind = True
                    Exit For
                ElseIf Comparer(Of ItemValueType).Default.Compare(NewValue, .Item(J)) < 0 Then
                    bIsFind = True
                    .Insert(J, NewValue)
                    Exit For
                End If
            Next
            If Not bIsFind Then .Add(NewValue)

            iCount = .Count
            If iCount > 0 Then
                With m_oTrackBar
                    .Maximum = iCount - 1
                    .Enabled = True
                End With
            End If
        End With
    End Sub

    Public Sub AddRange(ByVal NewValues As ItemValueType())
        If Not NewValues Is Nothing Then
            With NewValues
                For J As Integer = 0 To .Length - 1
                    Add(NewValues(J))
                Next
            End With
        End If
    End Sub

    Public Sub AddRange(ByVal NewValueList As List(Of ItemValueType))
        If Not NewValueList Is Nothing Then
            With NewValueList
                For J As Integer = 0 To .Count - 1
                    Add(.Item(J))
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' With no items, the slider keeps range 0..1 at 0 and is disabled. Add sets Maximum to Count -
    ''' 1 only once there are items.
    ''' </summary>
    Public Sub Clear()
        m_oItemValueList.Clear()
        m_oTrackBar.Minimum = 0
        m_oTrackBar.Maximum = 1
        m_oTrackBar.Value = 0
        m_oTrackBar.Enabled = False
    End Sub

    ''' <summary>
    ''' Smallest item, or the default of ItemValueType when the list is empty. SortOrder is ignored.
    ''' </summary>
    Public ReadOnly Property FirstValue() As ItemValueType
        Get
            Dim tValue As ItemValueType = Nothing
            If Not m_oItemValueList Is Nothing AndAlso m_oItemValueList.Count > 0 Then
                tValue = m_oItemValueList.Item(0)
            End If
            Return tValue
        End Get
    End Property

    Public ReadOnly Property LastValue() As ItemValueType
        Get
            Dim tValue As ItemValueType = Nothing
            If Not m_oItemValueList Is Nothing AndAlso m_oItemValueList.Count > 0 Then
                With m_oItemValueList
                    Dim iCount As Integer = .Count
                    tValue = .Item(iCount - 1)
                End With
            End If
            Return tValue
        End Get
    End Property

    Public Sub MoveFirstValue()
        m_bIsEndOfValues = False
        m_oTrackBar.Value = m_oTrackBar.Minimum
    End Sub

    ''' <summary>
    ''' Stepping from Maximum leaves the slider there and sets the end flag. A loop that reads and
    ''' then calls MoveNextValue until IsEndOfValues therefore visits each position once.
    ''' </summary>
    Public Sub MoveNextValue()
        m_bIsEndOfValues = False
        With m_oTrackBar
            Dim iValue As Integer = .Value
            iValue += 1
            If iValue > .Maximum Then
                iValue = .Maximum
                m_bIsEndOfValues = True
            End If
            .Value = iValue
        End With
    End Sub

    Public Sub MoveLastValue()
        m_bIsEndOfValues = False
        m_oTrackBar.Value = m_oTrackBar.Maximum
    End Sub

    Public ReadOnly Property IsEndOfValues() As Boolean
        Get
            ' An empty list counts as the end.
            If Not m_bIsEndOfValues AndAlso (m_oItemValueList Is Nothing OrElse m_oItemValueList.Count = 0) Then
                m_bIsEndOfValues = True
            End If
            Return m_bIsEndOfValues
        End Get
    End Property

    Public ReadOnly Property SortOrder() As SortOrder
        Get
            Return m_iSortOrder
        End Get
    End Property

    ''' <summary>
    ''' Descending maps position P to item Count - 1 - P, so 3 items at position 0 give the largest.
    ''' With no items, the getter returns the default of ItemValueType.
    ''' </summary>
    Public Property Value() As ItemValueType
        Get
            Dim tValue As ItemValueType
            Dim iIndex As Integer = m_oTrackBar.Value
            With m_oItemValueList
                Dim iCount As Integer = .Count
                If iCount > 0 Then
                    If m_iSortOrder = Windows.Forms.SortOrder.Descending Then
                        iIndex = iCount - iIndex - 1
                        If iIndex < 0 Then iIndex = 0
                    End If
                    tValue = m_oItemValueList.Item(iIndex)
                End If
            End With
            Return tValue
        End Get
        Set(ByVal tValue As ItemValueType)
            With m_oItemValueList
                Dim iCount As Integer = .Count
                If iCount > 0 Then
                    Dim iIndex As Integer
                    Dim bIsFind As Boolean

                    For iIndex = 0 To iCount - 1
                        ' Picks the first item not less than the value: with {10, 20, 30}, 15
                        ' selects 20 at position 1 in either order. A value above every item falls
                        ' back to Minimum, which is the smallest item ascending and the largest
                        ' descending.
                        If Comparer(Of ItemValueType).Default.Compare(tValue, .Item(iIndex)) <= 0 Then
                            bIsFind = True
                            Exit For
                        End If
                    Next

                    If bIsFind Then
                        If m_iSortOrder = Windows.Forms.SortOrder.Descending Then
                            iIndex = iCount - iIndex - 1
                            If iIndex < 0 Then iIndex = 0
                        End If
                        If iIndex > 0 Then
                            m_oTrackBar.Value = iIndex
                        Else
                            m_oTrackBar.Value = 0
                        End If
                    Else
                        m_oTrackBar.Value = m_oTrackBar.Minimum
                    End If
                End If
            End With
        End Set
    End Property

End Class
