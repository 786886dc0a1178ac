''' <summary>
''' Class describing options for journal mailboxes
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class JournalMailboxOptions
    Public Property InboxPath As String = "Inbox"
    Public Property SentPath As String = "SentItems"
    Public Property IgnoreInternalMails As Boolean = False
    ''' <summary>
    ''' Each instance starts with its own empty domain list rather than Nothing.
    ''' </summary>
    Public Property InternalDomains As New List(Of String)
    ''' <summary>
    ''' When False, MessageReaderFactory serves non-journal mailboxes with a matching Filter1
    ''' through a JournalMessageReader over this journal mailbox.
    ''' </summary>
    Public Property JournalWithStructure As Boolean = True
    Public Property CleanJournalAfterArchive As Boolean = True
    Public Property DefaultFilter As String = "JournalX"
    Public Property SaveLostItemsMode As SaveLostItemsMode = SaveLostItemsMode.MoveToInbox
End Class
