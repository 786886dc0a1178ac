''' <summary>
''' Class describing search options for searching through mailboxes
''' </summary>
''' <remarks>Can be used for adding different search options, i.e. search folder name in mailbox</remarks>
Public Class MailSearchOptions
	''' <summary>
	''' Text matches words in messages; Folder matches folder names.
	''' </summary>
	Enum MailSearchMode
		Text
		Folder
	End Enum
	Public Property SearchMode As MailSearchMode = MailSearchMode.Text
	Dim _words As New List(Of String)
	Public Property Text As List(Of String)
		Get
			Return _words
		End Get
		Set(value As List(Of String))
			' Stores the given list itself, including Nothing.
			_words = value
		End Set
	End Property
	''' <summary>
	''' When False, presumably any one of the words is enough.
	''' </summary>
	Public Property SearchAllWords As Boolean
End Class
