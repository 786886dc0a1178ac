Imports GALVENO.Archive.DB.OleDb
Namespace DB.Mailbox
''' <summary>
''' Typed access to Archive rows. Each property looks up its column by name, so it only works when
''' the query selected that column. The body-optimise query, for example, selects just Id and Body.
''' </summary>
Public Class TArchiveDataReader
    Inherits CustomDataReader
    ''' <summary>
    ''' Wraps the given reader. Every property below reads the current row of that reader and caches
    ''' nothing, so each access repeats the column-name lookup through GetOrdinal.
    ''' </summary>
    Public Sub New(dataReader As IDataReader)
        MyBase.New(dataReader)
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            ' Id and Attachments use GetInt32 with no fallback. The string properties pass "" as
            ' the fallback and the dates pass DateTime.MinValue.
            Return GetInt32(GetOrdinal("Id"))
        End Get
    End Property

    Public ReadOnly Property EntryID As String
        Get
            ' The second argument is the value used in place of a missing one, so a caller gets an
            ' empty string both for an empty EntryID and for an absent one.
            Return GetSafeString(GetOrdinal("EntryID"), "")
        End Get
    End Property

    Public ReadOnly Property MessageID As String
        Get
            Return GetSafeString(GetOrdinal("MessageID"), "")
        End Get
    End Property

    Public ReadOnly Property myGuid As String
        Get
            ' The looked-up name is the column's own spelling, myGuid, so renaming that column in
            ' a query means changing this string as well.
            Return GetSafeString(GetOrdinal("myGuid"), "")
        End Get
    End Property

    Public ReadOnly Property AttachmentNames As String
        Get
            Return GetSafeString(GetOrdinal("AttachmentNames"), "")
        End Get
    End Property

    Public ReadOnly Property Attachments As Integer
        Get
            ' Like Id, this count is read with no fallback, so no substitute value is supplied
            ' when the column holds none.
            Return GetInt32(GetOrdinal("Attachments"))
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return GetSafeString(GetOrdinal("Path"), "")
        End Get
    End Property

    Public ReadOnly Property ToHeader As String
        Get
            Return GetSafeString(GetOrdinal("ToHeader"), "")
        End Get
    End Property

    Public ReadOnly Property CcHeader As String
        Get
            Return GetSafeString(GetOrdinal("CcHeader"), "")
        End Get
    End Property

	Public ReadOnly Property CompleteName As String
		Get
			Return GetSafeString(GetOrdinal("CompleteName"), "")
		End Get
	End Property

	Public ReadOnly Property ArchiveDate As Date
		Get
			' A row whose ArchiveDate has no value reads as DateTime.MinValue, the earliest
			' representable date, rather than as Nothing.
			Return GetSafeDateTime(GetOrdinal("ArchiveDate"), DateTime.MinValue)
		End Get
	End Property

    Public ReadOnly Property MailDate As Date
        Get
            Return GetSafeDateTime(GetOrdinal("MailDate"), DateTime.MinValue)
        End Get
    End Property

    Public ReadOnly Property RecievedDate As Date
        Get
            ' The lookup uses the spelling RecievedDate, so the query's column must carry that
            ' same name for this property to find it.
            Return GetSafeDateTime(GetOrdinal("RecievedDate"), DateTime.MinValue)
        End Get
    End Property

    Public ReadOnly Property DateDeleted As Date
        Get
            ' Because of the DateTime.MinValue fallback, a row with no DateDeleted reads as the
            ' earliest date. A test such as DateDeleted > cutoff is therefore false for it, and
            ' callers must compare with DateTime.MinValue to tell such rows apart.
            Return GetSafeDateTime(GetOrdinal("DateDeleted"), DateTime.MinValue)
        End Get
    End Property

    Public ReadOnly Property Body As String
        Get
            Return GetSafeString(GetOrdinal("Body"), "")
        End Get
    End Property

    Public ReadOnly Property Subject As String
        Get
            Return GetSafeString(GetOrdinal("Subject"), "")
        End Get
    End Property

    Public ReadOnly Property SenderEmailAddress As String
        Get
            Return GetSafeString(GetOrdinal("SenderEmailAddress"), "")
        End Get
    End Property

    Public ReadOnly Property SenderName As String
        Get
            Return GetSafeString(GetOrdinal("SenderName"), "")
        End Get
    End Property

    Public ReadOnly Property MessageClass As String
        Get
            Return GetSafeString(GetOrdinal("MessageClass"), "")
        End Get
	End Property

End Class
End Namespace
