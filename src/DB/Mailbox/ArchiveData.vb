' Holds one archived mail item in memory, with defaults that match the Archive table: a fresh
' GUID, the archive time taken when the object is created, empty strings for text fields and
' ipm.note as the message class. Two read-only properties derive their values from stored ones:
' the file name comes from CompleteName, and a pipe-joined string comes from AttachmentNames.
' Subject cuts overlong input when it is assigned.
Namespace DB.Mailbox
Public Class ArchiveData
	''' <summary>
	''' Stays -1 until the id of a stored row is assigned.
	''' </summary>
	Private _id As Integer = -1
	''' <summary>
	''' Each new instance gets its own 36-character GUID text, which fits the unique varchar(64)
	''' myGuid column.
	''' </summary>
	Private _myGuid As String = System.Guid.NewGuid.ToString
	Private _entryId As String = String.Empty
	Private _messageID As String = String.Empty
	Private _path As String = String.Empty
	Private _completeName As String = String.Empty
	''' <summary>
	''' Set when the object is constructed, not when it is saved.
	''' </summary>
	Private _archiveDate As Date = DateTime.Now
	''' <summary>
	''' Assigning Nothing to a Date gives its default, the minimum date, so an unset mail, received
	''' or deleted date reads as that value.
	''' </summary>
	Private _mailDate As Date = Nothing
	Private _receivedDate As Date = Nothing
	Private _body As String = String.Empty
	Private _subject As String = String.Empty
	Private _senderEmailAddress As String = String.Empty
	Private _senderName As String = String.Empty
	Private _attachments As Int32 = 0
	Private _attachmentNames As New List(Of String)
	Private _toHeader As String = String.Empty
	Private _ccHeader As String = String.Empty
	Private _dateDeleted As Date = Nothing
	''' <summary>
	''' Matches the column default that patch 4 sets for MessageClass.
	''' </summary>
	Private _messageClass As String = "ipm.note"

	Public Property Id As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property

	Public Property myGuid As String
		Get
			Return _myGuid
		End Get
		Set(value As String)
			_myGuid = value
		End Set
	End Property

	Public Property EntryId As String
		Get
			Return _entryId
		End Get
		Set(value As String)
			_entryId = value
		End Set
	End Property

	Public Property MessageID As String
		Get
			Return _messageID
		End Get
		Set(value As String)
			_messageID = value
		End Set
	End Property

	Public Property Path As String
		Get
			Return _path
		End Get
		Set(value As String)
			_path = value
		End Set
	End Property

	Public ReadOnly Property Filename As String
		Get
			' Returns the text after the last slash, so CompleteName "inbox/sub/a.msg" gives
			' "a.msg"; a name with no slash gives an empty string rather than the whole name.
			If CompleteName.LastIndexOf("/") < 0 Then
				Return String.Empty
			Else
				Return CompleteName.Substring(CompleteName.LastIndexOf("/") + 1)
			End If
		End Get
	End Property

	Public Property CompleteName As String
		Get
			Return _completeName
		End Get
		Set(value As String)
			_completeName = value
		End Set
	End Property

	Public Property ArchiveDate As Date
		Get
			Return _archiveDate
		End Get
		Set(value As Date)
			_archiveDate = value
		End Set
	End Property

	Public Property MailDate As Date
		Get
			Return _mailDate
		End Get
		Set(value As Date)
			_mailDate = value
		End Set
	End Property

	Public Property RecievedDate As Date
		Get
			Return _receivedDate
		End Get
		Set(value As Date)
			_receivedDate = value
		End Set
	End Property

	Public Property Body As String
		Get
			Return _body
		End Get
		Set(value As String)
            _body = value
		End Set
	End Property

	Public Property Subject As String
		Get
			Return _subject
		End Get
		Set(value As String)
			' Only strings over 255 characters are cut, and then to 250: a 300-character subject
			' keeps 250 characters, while one of exactly 255 is kept whole. Null and empty values
			' pass through unchanged.
			If Not String.IsNullOrEmpty(value) AndAlso value.Length > 255 Then
				value = value.Substring(0, 250)
			End If
			_subject = value
		End Set
	End Property

	Public Property SenderEmailAddress As String
		Get
			Return _senderEmailAddress
		End Get
		Set(value As String)
			_senderEmailAddress = value
		End Set
	End Property

	Public Property SenderName As String
		Get
			Return _senderName
		End Get
		Set(value As String)
			_senderName = value
		End Set
	End Property

	Public Property Attachments As Int32
		Get
			Return _attachments
		End Get
		Set(value As Int32)
			_attachments = value
		End Set
	End Property

	Public ReadOnly Property AttachmentNamesString As String
		Get
			' Joins the names with a pipe, so {"a.pdf", "b.doc"} gives "a.pdf|b.doc" and an empty
			' list gives an empty string.
			Return String.Join("|", AttachmentNames.ToArray)
		End Get
	End Property

	Public Property AttachmentNames As List(Of String)
		Get
			Return _attachmentNames
		End Get
		Set(value As List(Of String))
			_attachmentNames = value
		End Set
    End Property

    Public Property ToHeader As String
        Get
            Return _toHeader
        End Get
        Set(value As String)
            _toHeader = value
        End Set
    End Property

    Public Property CcHeader As String
        Get
            Return _ccHeader
        End Get
        Set(value As String)
            _ccHeader = value
        End Set
    End Property

    Public Property DateDeleted As Date
        Get
            Return _dateDeleted
        End Get
        Set(value As Date)
            _dateDeleted = value
        End Set
    End Property

    Public Property MessageClass As String
        Get
            Return _messageClass
        End Get
        Set(value As String)
            _messageClass = value
        End Set
    End Property

End Class
End Namespace
