' Exposes the current row of a wrapped IDataReader as typed properties named after the
' FailedMessages columns. Each getter resolves its column by name with GetOrdinal on every call.
' As a result, column order in the query does not matter, but every named column that is read must
' be present in the result set.
Namespace DB.Master

    Public Class FailedMessagesDataReader
        Inherits CustomDataReader

        Public Sub New(ByVal dataReader As IDataReader)
            MyBase.New(dataReader)
        End Sub

        Public ReadOnly Property UserPreferencesId As Integer
            Get
                Return GetInt32(GetOrdinal("UserPreferencesId"))
            End Get
        End Property

        Public ReadOnly Property MessageId() As String
            Get
                ' String columns go through GetSafeString with a fallback argument, while the
                ' integer and date columns are read directly with GetInt32 and GetDateTime.
                Return GetSafeString(GetOrdinal("MessageId"), "")
            End Get
        End Property

        Public ReadOnly Property URL() As String
            Get
                Return GetSafeString(GetOrdinal("URL"), "")
            End Get
        End Property

        Public ReadOnly Property Id As Integer
            Get
                Return GetInt32(GetOrdinal("Id"))
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetSafeString(GetOrdinal("Description"), "")
            End Get
        End Property

        ''' <summary>
        ''' Read as a 32-bit value and widened to Long. FailedMessagesTable.Fetch narrows it back
        ''' with CInt.
        ''' </summary>
        Public ReadOnly Property AttemptsCount() As Long
            Get
                Return GetInt32(GetOrdinal("AttemptsCount"))
            End Get
        End Property

        Public ReadOnly Property IndexSize() As Long
            Get
                Return GetInt32(GetOrdinal("IndexSize"))
            End Get
        End Property

        Public ReadOnly Property LastAttemptTime As Date
            Get
                Return GetDateTime(GetOrdinal("LastAttemptTime"))
            End Get
        End Property

    End Class

End Namespace
