''' <summary>
''' Immutable pair of start and end times with an inclusive InRange test. Range is End minus Start,
''' except that the full MinValue to MaxValue span reports TimeSpan.MaxValue, which is what
''' IsMaxRange checks. A default instance has both times at MinValue and a zero Range.
''' </summary>
Public Structure DateTimeRange
    Private _start As DateTime
    Private _end As DateTime
    Public ReadOnly Property Start As DateTime
        Get
            Return _start
        End Get
    End Property
    Public ReadOnly Property [End] As DateTime
        Get
            Return _end
        End Get
    End Property
    Public ReadOnly Property IsMaxRange As Boolean
        Get
            Return Range = TimeSpan.MaxValue
        End Get
    End Property
    Public ReadOnly Property Range As TimeSpan
        Get
            If _start = DateTime.MinValue AndAlso _end = DateTime.MaxValue Then
                Return TimeSpan.MaxValue
            Else
                Return _end.Subtract(_start)
            End If
        End Get
    End Property
    Public Sub New(start As DateTime, [end] As DateTime)
        Me._start = start
        Me._end = [end]
    End Sub
    Public Function InRange(dateTime As DateTime) As Boolean
        Return dateTime >= Start AndAlso dateTime <= [End]
    End Function
    Public Shared Function IsIntersects(from1 As DateTime, to1 As DateTime, from2 As DateTime, to2 As DateTime) As Boolean
        ' Closed intervals overlap unless one starts after the other ends, so touching ends count:
        ' 1..5 and 5..9 intersect.
        Return Not (from1 > to2 OrElse from2 > to1)
    End Function
End Structure
