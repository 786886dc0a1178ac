' Records one archive run linked to a user's preferences: its start and end times and how many
' items were saved, deleted or failed. The ids start at -1 until assigned, the counters start at
' zero, and the times hold DateTime's default, the minimum value, until they are set.
Namespace DB.Master
Public Class ArchiveHistoryData
    ''' <summary>
    ''' Stays -1 until the run is linked to a preferences record.
    ''' </summary>
    Private _userPreferencesId As Integer = -1
    Private _id As Integer = -1
    Private _startTime As DateTime
    Private _endTime As DateTime
    Private _saved As Integer = 0
    Private _deleted As Integer = 0
    Private _errors As Integer = 0

    Public Property UserPreferencesId As Integer
        Get
            Return _userPreferencesId
        End Get
        Set(value As Integer)
            _userPreferencesId = value
        End Set
    End Property

    Public Property Id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Public Property StartTime As DateTime
        Get
            Return _startTime
        End Get
        Set(value As DateTime)
            _startTime = value
        End Set
    End Property

    Public Property EndTime As DateTime
        Get
            Return _endTime
        End Get
        Set(value As DateTime)
            _endTime = value
        End Set
    End Property
    Public Property Saved As Integer
        Get
            Return _saved
        End Get
        Set(value As Integer)
            _saved = value
        End Set
    End Property
    Public Property Deleted As Integer
        Get
            Return _deleted
        End Get
        Set(value As Integer)
            _deleted = value
        End Set
    End Property
    Public Property Errors As Integer
        Get
            Return _errors
        End Get
        Set(value As Integer)
            _errors = value
        End Set
    End Property
End Class
End Namespace
