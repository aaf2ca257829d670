''' <summary>
''' Shows a string of characters under a two-row column ruler (tens digit and ones digit) and lets
''' the user mark a range of columns by dragging two handle pictures, picLeft and picRight.
''' MakeNumberView lays out the labels and handles and works out the pixel geometry that every other
''' member converts through: start x, end x and width per character. Dragging moves the handles
''' freely. On mouse-up, CheckSelectControlPos snaps both handles to column boundaries, refreshes
''' the overlaid selected text and raises OnSelectChanged. The public properties convert between
''' handle pixels and column indexes, optionally counting from the right (LSB first) and from one.
''' </summary>
Public Class NumberFilterBox

    ''' <summary>
    ''' Handle being dragged with the left button. It is set on mouse-down and cleared on mouse-up,
    ''' and the move handlers act only while it is the sender.
    ''' </summary>
    Private m_oMouseDownCtrl As PictureBox = Nothing
    ''' <summary>
    ''' Pointer position inside the grabbed handle at mouse-down. It is subtracted from the pointer
    ''' while moving, so the handle keeps the same grab offset.
    ''' </summary>
    Private m_tPoint As Point

    Private m_bIsLSBFirst As Boolean
    Private m_iMaxLength As Integer = 32

    ''' <summary>
    ''' Text as assigned through Number, or the generated placeholder. m_szNumberFixLen is its copy
    ''' left-padded with spaces to the column count, and ShowSelectText slices that copy by column
    ''' index.
    ''' </summary>
    Private m_szNumber As String
    Private m_szNumberFixLen As String

    ''' <summary>
    ''' Geometry set by MakeNumberView. Columns are measured at picLeft.Left + m_iWidth (the left
    ''' handle's edge) and at picRight.Left, both kept between m_iStartX and m_iEndX.
    ''' </summary>
    Private m_iStartX As Integer
    Private m_iWidth As Integer
    Private m_iEndX As Integer

    Private m_dblCharWidth As Double

    Private m_bIsNumberInOneBase As Boolean

#Region "Event"

    Event OnSelectChanged()

#End Region

#Region "Init"

    ''' <summary>
    ''' Rebuilds the ruler and number labels, resizes and places the handles and recomputes the
    ''' geometry fields. With bIsKeepSelected, the old handle pixels are clamped into the new range
    ''' and snapped to columns.
    ''' </summary>
    Private Sub MakeNumberView(ByVal bIsKeepSelected As Boolean)

        Dim iSaveLeft As Integer = Me.picLeft.Left
        Dim iSaveRight As Integer = Me.picRight.Left

        Dim iMaxLength As Integer = m_iMaxLength
        ' Lengths below 2 lay out 32 columns only locally. m_iMaxLength keeps the assigned value,
        ' which the column-position and SelectStart code still use.
        If iMaxLength < 2 Then iMaxLength = 32
        Dim szNumber As String = m_szNumber
        ' With no Number assigned, a repeating 1234567890 placeholder of exactly the column count
        ' is generated and stored, so Number then returns it.
        If szNumber Is Nothing AndAlso iMaxLength > 0 Then
            szNumber = "1234567890"
            For J As Integer = 10 To iMaxLength - 1 Step 10
                szNumber = szNumber & "1234567890"
            Next
            szNumber = szNumber.Substring(0, iMaxLength)
            m_szNumber = szNumber
        End If

        Dim iNumberLen As Integer = 0
        If Not szNumber Is Nothing Then iNumberLen = szNumber.Length

        ' Shorter text is right-aligned by left-padding with spaces.
        If iNumberLen < iMaxLength Then
            szNumber = szNumber.PadLeft(iMaxLength, " "c)
        End If

        m_szNumberFixLen = szNumber

        Dim szOneBase As String
        Dim szTenBase As String

        ' Ruler rows are built one block of 10 columns at a time. Zero-based, the tens row shows
        ' 0, 1, 2, 3 above columns 0, 10, 20, 30. One-based, it shows 0 above column 1 and 1, 2, 3
        ' above columns 10, 20, 30. In both cases tens digits wrap modulo 10.
        If m_bIsNumberInOneBase Then
            szOneBase = "1234567890"
            szTenBase = "0        1"
        Else
            szOneBase = "0123456789"
            szTenBase = "0         "
        End If

        For J As Integer = 10 To iMaxLength - 1 Step 10
            If m_bIsNumberInOneBase Then
                szOneBase = szOneBase & "1234567890"
                szTenBase = szTenBase & "         " & CStr((Int(J / 10) + 1) Mod 10)
            Else
                szOneBase = szOneBase & "0123456789"
                szTenBase = szTenBase & CStr((Int(J / 10)) Mod 10) & "         "
            End If
        Next

        ' Blocks come in whole tens, so 32 columns trims both 40-character rows to 32.
        If szOneBase.Length > iMaxLength Then
            szTenBase = szTenBase.Substring(0, iMaxLength)
            szOneBase = szOneBase.Substring(0, iMaxLength)
        End If

        If szNumber.Length > iMaxLength Then
            szNumber = szNumber.Substring(0, iMaxLength)
        End If

        ' LSB first mirrors only the ruler rows. The number text and handle pixels stay as they
        ' are, and SelectStart does the index mirroring.
        If m_bIsLSBFirst Then
            szTenBase = StrReverse(szTenBase)
            szOneBase = StrReverse(szOneBase)
        End If

        ' AutoSize goes off before the text change and back on after it, so the label is resized
        ' to the new text and its Width can set m_iEndX.
        With Me.labTen
            .AutoSize = False
            .Text = szTenBase
            .AutoSize = True
        End With

        With Me.labOne
            .AutoSize = False
            .Text = szOneBase
            .AutoSize = True
        End With

        With Me.labNumber
            .AutoSize = False
            .Text = szNumber
            .AutoSize = True
        End With

        With Me.labSelNumber
            .AutoSize = False
            .Text = szNumber
            .AutoSize = True
        End With

        ' Handles span the three stacked rows, which overlap by a few pixels. For example, three
        ' 13-pixel labels give a height of 33 and a width of 33 >> 2 - 1 = 7.
        Dim iHeight As Integer = Me.labTen.Height + Me.labOne.Height + Me.labNumber.Height - 6
        m_iWidth = (iHeight >> 2) - 1

        Me.picLeft.Size = New Size(m_iWidth, iHeight)
        Me.picRight.Size = New Size(m_iWidth, iHeight)
        Me.picLeft.Location = New Point(0, 0)

        ' From here on, m_iWidth is 2 less than the drawn handle (5 for a 7-pixel handle). It
        ' serves both as the label start x and as the offset from picLeft.Left to its edge.
        Me.m_iWidth -= 2

        m_iStartX = m_iWidth
        labTen.Location = New Point(m_iStartX, 0)
        With labOne
            .Location = New Point(m_iStartX, labTen.Top + labTen.Height - 1)
        End With
        With labNumber
            .Location = New Point(m_iStartX, labOne.Top + labOne.Height - 2)
        End With

        With labSelNumber
            .Location = New Point(m_iStartX, labOne.Top + labOne.Height - 3)
            .BringToFront()
        End With

        m_iEndX = labOne.Left + labOne.Width - 5
        Me.picRight.Location = New Point(m_iEndX, 0)

        ' For example, start 5, end 229 and 32 columns give 7 pixels per column.
        Me.m_dblCharWidth = (m_iEndX - m_iStartX) / iMaxLength

        ' Saved pixels are clamped as dragging clamps them: picLeft's edge within start..end, and
        ' picRight between that edge and end.
        If bIsKeepSelected Then
            Dim iLeft As Integer = iSaveLeft
            Dim iRight As Integer = iSaveRight
            If iLeft + m_iWidth < m_iStartX Then
                iLeft = m_iStartX - m_iWidth
            ElseIf iLeft + m_iWidth > m_iEndX Then
                iLeft = m_iEndX - m_iWidth
            End If
            Me.picLeft.Left = iLeft
            iLeft = iLeft + m_iWidth
            If iRight < iLeft Then
                iRight = iLeft
            ElseIf iRight > m_iEndX Then
                iRight = m_iEndX
            End If
            Me.picRight.Left = iRight
            CheckSelectControlPos()
        End If
        Me.picLeft.BringToFront()
        Me.picRight.BringToFront()

    End Sub

    Private Sub NumberFilterBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MakeNumberView(False)
    End Sub

#End Region

#Region "Method"

    ''' <summary>
    ''' Only a left-button press starts a drag.
    ''' </summary>
    Private Sub picLeftAndRight_MouseDown(ByVal sender As Object, _
                                          ByVal e As MouseEventArgs) Handles picLeft.MouseDown, _
                                                                             picRight.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_oMouseDownCtrl = CType(sender, PictureBox)
            m_tPoint = New Point(e.X, e.Y)
        End If
    End Sub

    Private Sub picLeft_MouseMove(ByVal sender As Object, _
                                  ByVal e As MouseEventArgs) Handles picLeft.MouseMove
        If Not m_oMouseDownCtrl Is Nothing AndAlso m_oMouseDownCtrl Is sender Then
            With m_oMouseDownCtrl
                ' The new Left is the pointer in this control's coordinates minus the grab offset.
                Dim tPoint As Point = PointToClient(MousePosition)
                Dim iLeft As Integer = tPoint.X - m_tPoint.X
                If iLeft + m_iWidth < m_iStartX Then
                    iLeft = m_iStartX - m_iWidth
                ElseIf iLeft + m_iWidth > m_iEndX Then
                    iLeft = m_iEndX - m_iWidth
                End If
                If iLeft < 0 Then iLeft = 0
                .Left = iLeft

                ' The left handle pushes the right one ahead of it, so the selection length does
                ' not go negative.
                With picRight
                    If .Left < (iLeft + m_iWidth) Then
                        iLeft = iLeft + m_iWidth
                        If iLeft < m_iStartX Then
                            iLeft = m_iStartX
                        ElseIf iLeft > m_iEndX Then
                            iLeft = m_iEndX
                        End If
                        .Left = iLeft
                        picRight.BringToFront()
                    End If
                End With


                m_oMouseDownCtrl.BringToFront()
                .Invalidate()
                ShowSelectText()

            End With

        End If
    End Sub

    Private Sub picRight_MouseMove(ByVal sender As Object, _
                                   ByVal e As MouseEventArgs) Handles picRight.MouseMove
        If Not m_oMouseDownCtrl Is Nothing AndAlso m_oMouseDownCtrl Is sender Then
            With m_oMouseDownCtrl
                Dim tPoint As Point = PointToClient(MousePosition)
                Dim iLeft As Integer = tPoint.X - m_tPoint.X
                ' The right handle's own Left is its reference point, so it is clamped straight to
                ' start..end.
                If iLeft < m_iStartX Then
                    iLeft = m_iStartX
                ElseIf iLeft > m_iEndX Then
                    iLeft = m_iEndX
                End If
                .Left = iLeft

                With picLeft
                    ' Dragging into the left handle pushes it back, keeping its edge at or left of
                    ' picRight.
                    If (.Left + m_iWidth) > iLeft Then
                        iLeft = iLeft - m_iWidth
                        If iLeft < m_iStartX Then
                            iLeft = m_iStartX - m_iWidth
                        ElseIf iLeft > m_iEndX Then
                            iLeft = m_iEndX - m_iWidth
                        End If
                        .Left = iLeft
                        picLeft.BringToFront()
                    End If
                End With


                m_oMouseDownCtrl.BringToFront()
                .Invalidate()
                ShowSelectText()

            End With

        End If
    End Sub


    ''' <summary>
    ''' Snaps both handles to whole columns, keeps left at or before right, refreshes the selected
    ''' text and raises OnSelectChanged. It is skipped before the first layout (zero column width)
    ''' and while it is already running.
    ''' </summary>
    Private Sub CheckSelectControlPos()
        If m_iMaxLength > 0 AndAlso m_dblCharWidth > 0 AndAlso Not m_bIsCheckSelectControlPos Then
            m_bIsCheckSelectControlPos = True
            Try
                ' Reading a column position rounds the pixels to a column, and writing it back
                ' places the handle exactly on that column. For example, with start 5, offset 5
                ' and 7 pixels per column, picLeft.Left 14 reads 15/7 = 2 and is rewritten as 13.
                LeftCharPos = LeftCharPos
                RightCharPos = RightCharPos

                If LeftCharPos > RightCharPos Then LeftCharPos = RightCharPos

                ShowSelectText()
                RaiseEvent OnSelectChanged()
            Catch ex As Exception

            End Try
            m_bIsCheckSelectControlPos = False
        End If
    End Sub

    ''' <summary>
    ''' Set while CheckSelectControlPos runs, so a nested call, for example from an OnSelectChanged
    ''' handler setting SelectLength, returns at once.
    ''' </summary>
    Private m_bIsCheckSelectControlPos As Boolean

    Private Sub picLeftAndRight_MouseUp(ByVal sender As Object, _
                                        ByVal e As MouseEventArgs) Handles picLeft.MouseUp, _
                                                                           picRight.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Releasing the dragged handle ends the drag and snaps the selection. OnSelectChanged
            ' fires only here, not while moving.
            If Not m_oMouseDownCtrl Is Nothing AndAlso m_oMouseDownCtrl Is sender Then
                m_tPoint = New Point(e.X, e.Y)
                m_oMouseDownCtrl = Nothing
                CheckSelectControlPos()
            End If
        End If
    End Sub

#End Region

#Region "Property"

    Public Property MaxLength() As Integer
        Get
            Return m_iMaxLength
        End Get
        Set(ByVal Value As Integer)
            m_iMaxLength = Value
            MakeNumberView(True)
        End Set
    End Property

    Public Property IsLSBFirst() As Boolean
        Get
            Return m_bIsLSBFirst
        End Get
        Set(ByVal Value As Boolean)
            m_bIsLSBFirst = Value
            MakeNumberView(True)
        End Set
    End Property

    ''' <summary>
    ''' Column index at picLeft's edge. The division is rounded by the Integer assignment, and the
    ''' +1 here cancels the -1 in the setter, so column 2 is set as Left 13 and reads back as 2.
    ''' </summary>
    Private Property LeftCharPos() As Integer
        Get
            Dim iValue As Integer
            If Me.m_dblCharWidth <> 0 Then
                iValue = (picLeft.Left + m_iWidth - m_iStartX + 1) / m_dblCharWidth
            End If
            Return iValue
        End Get
        Set(ByVal iValue As Integer)
            If iValue < 0 Then
                iValue = 0
            ElseIf iValue > m_iMaxLength Then
                iValue = m_iMaxLength - 1
            End If
            Dim iLeft As Integer = m_iStartX + CInt(Int(iValue * m_dblCharWidth)) - m_iWidth - 1
            If iLeft + m_iWidth < m_iStartX Then
                iLeft = m_iStartX - m_iWidth
            ElseIf iLeft + m_iWidth > m_iEndX Then
                iLeft = m_iEndX - m_iWidth
            End If
            Me.picLeft.Left = iLeft
            ShowSelectText()
        End Set
    End Property

    ''' <summary>
    ''' Column at picRight.Left, which is the exclusive end of the selection. With start 5 and 7
    ''' pixels per column, Left 41 reads (41-5-1)/7 = 5, and setting 5 gives 5+35+1 = 41.
    ''' </summary>
    Private Property RightCharPos() As Integer
        Get
            Dim iValue As Integer
            If Me.m_dblCharWidth <> 0 Then
                iValue = (picRight.Left - m_iStartX - 1) / m_dblCharWidth
            End If
            Return iValue
        End Get
        Set(ByVal iValue As Integer)
            If iValue < 0 Then
                iValue = 0
            ElseIf iValue > m_iMaxLength Then
                iValue = m_iMaxLength
            End If
            Dim iX As Integer = m_iStartX + CInt(Int(iValue * m_dblCharWidth)) + 1
            Dim iLeft As Integer = picLeft.Left + m_iWidth
            ' The right handle is never set left of picLeft's edge, so a value that is too small
            ' becomes an empty selection.
            If iX < iLeft Then
                iX = iLeft
            ElseIf iX > m_iEndX Then
                iX = m_iEndX
            End If
            Me.picRight.Left = iX
            ShowSelectText()
        End Set
    End Property

    ''' <summary>
    ''' First selected column in the user's numbering. With LSB first it is derived from the right
    ''' handle: 32 columns with RightCharPos 30 give 2, or 3 when one-based. The setter does not run
    ''' CheckSelectControlPos.
    ''' </summary>
    Public Property SelectStart() As Integer
        Get
            Dim iSelectStart As Integer
            If m_bIsLSBFirst Then
                iSelectStart = m_iMaxLength - RightCharPos
            Else
                iSelectStart = LeftCharPos
            End If
            If m_bIsNumberInOneBase Then iSelectStart += 1
            Return iSelectStart
        End Get
        Set(ByVal iValue As Integer)
            If m_bIsNumberInOneBase Then iValue -= 1
            If m_bIsLSBFirst Then
                RightCharPos = m_iMaxLength - iValue
            Else
                LeftCharPos = iValue
            End If
        End Set
    End Property

    Public Property SelectLength() As Integer
        Get
            Return RightCharPos - LeftCharPos
        End Get
        Set(ByVal iValue As Integer)
            ' The start end stays fixed: with LSB first the left handle moves, otherwise the right
            ' handle moves.
            If m_bIsLSBFirst Then
                LeftCharPos = RightCharPos - iValue
            Else
                RightCharPos = LeftCharPos + iValue
            End If
            CheckSelectControlPos()

        End Set
    End Property

#End Region

    ''' <summary>
    ''' Mid is one-based, hence iStart + 1, and an empty selection shows no text. The label is moved
    ''' to picLeft's edge, over the same columns of labNumber.
    ''' </summary>
    Private Sub ShowSelectText()
        If Not Me.m_szNumberFixLen Is Nothing Then
            Dim iStart As Integer = LeftCharPos
            Dim iLength As Integer = RightCharPos - iStart
            Dim szSelectText As String = Nothing
            If iLength > 0 Then
                szSelectText = Mid(Me.m_szNumberFixLen, iStart + 1, iLength)
            End If
            labSelNumber.Text = szSelectText
            labSelNumber.Left = picLeft.Left + m_iWidth
        End If
    End Sub

    Public Property Number() As String
        Get
            Return m_szNumber
        End Get
        Set(ByVal szValue As String)
            ' Assigning Nothing brings back the generated placeholder during this layout.
            m_szNumber = szValue
            MakeNumberView(True)
        End Set
    End Property

    Public Property IsNumberInOneBase() As Boolean
        Get
            Return m_bIsNumberInOneBase
        End Get
        Set(ByVal bValue As Boolean)
            m_bIsNumberInOneBase = bValue
            MakeNumberView(True)
        End Set
    End Property
End Class
