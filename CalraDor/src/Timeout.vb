''' <summary>
''' A millisecond time-out counter: it runs from its construction or the last Reset, and
''' IsTimeout turns True once more than dwTimeoutValue milliseconds have passed.
''' </summary>
Friend Class Timeout
    Public dwTimeoutValue As Integer
    Private m_iStartTicks As Integer

    Public Sub New()
        Reset()
    End Sub

    Public Sub New(ByVal iTimeout As Integer)
        dwTimeoutValue = iTimeout
        Reset()
    End Sub

    ''' <summary>
    ''' The time-out in milliseconds; setting it also restarts the counter.
    ''' </summary>
    Public Property Interval As Integer
        Get
            Return dwTimeoutValue
        End Get
        Set(ByVal value As Integer)
            dwTimeoutValue = value
            Reset()
        End Set
    End Property

    Public Sub Reset()
        m_iStartTicks = Environment.TickCount
    End Sub

    Public ReadOnly Property IsTimeout As Boolean
        Get
            Return Math.Abs(Environment.TickCount - m_iStartTicks) > dwTimeoutValue
        End Get
    End Property
End Class
