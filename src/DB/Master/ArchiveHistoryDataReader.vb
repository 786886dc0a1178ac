Imports System.Data
Namespace DB.Master
''' <summary>
''' Typed access to archive history rows. Every column is read with the plain getters and no
''' fallback, unlike the mailbox reader.
''' </summary>
Public Class ArchiveHistoryDataReader
    Inherits CustomDataReader
    ''' <summary>
    ''' Wraps the given reader. Each property reads its named column from the wrapped reader's
    ''' current row.
    ''' </summary>
    Public Sub New(dataReader As IDataReader)
        MyBase.New(dataReader)
    End Sub

    Public ReadOnly Property UserPreferencesId As Integer
        Get
            Return GetInt32(GetOrdinal("UserPreferencesId"))
        End Get
    End Property

    Public ReadOnly Property StartTime As DateTime
        Get
            ' No fallback is passed here. Unlike the mailbox reader's dates, a StartTime with no
            ' value is not replaced by DateTime.MinValue.
            Return GetDateTime(GetOrdinal("StartTime"))
        End Get
    End Property

    Public ReadOnly Property EndTime As DateTime
        Get
            Return GetDateTime(GetOrdinal("EndTime"))
        End Get
    End Property

    Public ReadOnly Property Saved As Integer
        Get
            Return GetInt32(GetOrdinal("Saved"))
        End Get
    End Property

    Public ReadOnly Property Deleted As Integer
        Get
            Return GetInt32(GetOrdinal("Deleted"))
        End Get
    End Property

    ''' <summary>
    ''' Columns are found by name, so the order of these properties need not match the order in
    ''' which the query selects its columns.
    ''' </summary>
    Public ReadOnly Property Id As Integer
        Get
            Return GetInt32(GetOrdinal("Id"))
        End Get
    End Property

    Public ReadOnly Property Errors As Integer
        Get
            ' Errors, Saved and Deleted all go through GetInt32, so the query must return them as
            ' values that this getter accepts.
            Return GetInt32(GetOrdinal("Errors"))
        End Get
    End Property

End Class
End Namespace
