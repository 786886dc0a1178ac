' Holds one failed message record as plain properties, with MessageId and Description clipped to
' 255 characters on assignment. Id and UserPreferencesId start at -1, and LastAttemptTime starts
' at the moment the object is built. A fresh object carries these values until FailedMessagesTable
' fills it from a row or inserts it.
Namespace DB.Master

    Public Class FailedMessagesData

        Private _userPreferencesId As Integer = -1
        Public Property UserPreferencesId As Integer
            Get
                Return _userPreferencesId
            End Get
            Set(ByVal value As Integer)
                _userPreferencesId = value
            End Set
        End Property

        Private _messageId As String = String.Empty
        Public Property MessageId() As String
            Get
                Return _messageId
            End Get
            Set(ByVal value As String)
                ' The null-or-empty test runs first, so Length is never read on Nothing. A
                ' 300-character value is cut to its first 255 characters. A value of exactly 255
                ' passes through Substring unchanged.
                If Not String.IsNullOrEmpty(value) AndAlso value.Length >= 255 Then _
                    value = value.Substring(0, 255)
                _messageId = value
            End Set
        End Property

        Private _url As String = String.Empty
        ''' <summary>
        ''' URL is stored with no length limit, unlike MessageId and Description.
        ''' </summary>
        Public Property URL() As String
            Get
                Return _url
            End Get
            Set(ByVal value As String)
                _url = value
            End Set
        End Property

        ''' <summary>
        ''' Stays -1 until FailedMessagesTable.InsertItem sets it from the database after a
        ''' successful insert.
        ''' </summary>
        Private _id As Integer = -1
        Public Property Id As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        Private _description As String = String.Empty
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                ' Applies the same 255-character clip as MessageId. Nothing and empty values are
                ' stored exactly as given.
                If Not String.IsNullOrEmpty(value) AndAlso value.Length >= 255 Then _
                    value = value.Substring(0, 255)
                _description = value
            End Set
        End Property

        Private _attemptsCount As Integer = 0
        Public Property AttemptsCount As Integer
            Get
                Return _attemptsCount
            End Get
            Set(ByVal value As Integer)
                _attemptsCount = value
            End Set
        End Property

        ''' <summary>
        ''' Evaluated per instance at construction, so an object that has not been loaded or updated
        ''' reports its creation time.
        ''' </summary>
        Private _lastAttemptTime As Date = Date.Now
        Public Property LastAttemptTime As Date
            Get
                Return _lastAttemptTime
            End Get
            Set(ByVal value As Date)
                _lastAttemptTime = value
            End Set
        End Property

    End Class

End Namespace
