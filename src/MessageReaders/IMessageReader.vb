' Declares the contract for reaching a mail store. A reader opens and closes a session, resolves
' well-known folders, finds messages and fills in their properties, writes message content to a
' stream, and restores, deletes, marks or sends messages. FindMessages yields MessageInfo items,
' and ReadMessage returns whether the content it wrote is MIME or MSG. The asynchronous variant
' adds only a searching flag.
Imports System.IO

Namespace MessageReaders

    ''' <summary>
    ''' GetFolderPath maps each of these to a store folder path; the explicit numbers keep each
    ''' member's value fixed.
    ''' </summary>
    Public Enum FolderType
        Sent = 0
        Junk = 1
        Inbox = 2
        Drafts = 3
        Deleted = 4
    End Enum

    Public Interface IAsyncMessageReader
        Inherits IMessageReader
        Property IsSearching() As Boolean
    End Interface

    Public Interface IMessageReader
        Sub Open()
        Sub GetToken(webCode As String, customerID As String)
        Sub Close()
        Sub RuleWorker()
        Function GetFolderPath(folderType As FolderType) As String
        ''' <summary>
        ''' Capability flags for the send, delete and restore operations declared below.
        ''' </summary>
        ReadOnly Property CanSendMessage() As Boolean
        ReadOnly Property CanDeleteMessage() As Boolean
        ReadOnly Property CanRestoreMessage() As Boolean
        ReadOnly Property SentFolder() As String
        ReadOnly Property JunkFolder() As String
        ReadOnly Property InboxFolder() As String
        ReadOnly Property DraftFolder() As String
        ReadOnly Property DeletedFolder() As String
        Function Exist(entryId As String, path As String) As Boolean
        Function FindMessages(options As SearchOptions) As IEnumerable(Of MessageInfo)
        Property FindMessagesCounter() As Integer
        Sub FillMessageProperties(info As MessageInfo)
        Function GetMessageInfoByMessageId(messageId As String) As MessageInfo
        Function GetMessageInfoByEntryId(entryId As String) As MessageInfo
        Function ReadMessage(info As MessageInfo, stream As Stream) As MessageType
        ''' <summary>
        ''' Takes the archived record together with the stored content and the format it is in,
        ''' matching what ReadMessage reports; the Boolean result gives the outcome.
        ''' </summary>
        Function RestoreMessage(archiveInfo As GALVENO.Archive.DB.Mailbox.ArchiveData, messageStream As Stream, messageType As MessageType, overwrite As Boolean) As Boolean
        Function DeleteMessage(info As MessageInfo) As Boolean
        Function MarkMessageAsDeleted(info As MessageInfo) As Boolean
        Sub CreateArchiveCopyMessage(archiveMessageFolder As String, archiveInfo As GALVENO.Archive.DB.Mailbox.ArchiveData, message As Independentsoft.Email.Mime.Message, storageInfo As GALVENO.Archive.DB.Master.StoragesData)
        Sub DeleteFolder(folder As String)
        Sub SendMessage([to] As String(), subject As String, body As String)
        Property Logger() As ILog
        Function ListFolders() As List(Of String)
        Property ArchiveOptions() As ArchiveOptions
    End Interface

    ''' <summary>
    ''' Marked as flags, so members combine bitwise; Address has the value zero, which is also the
    ''' empty combination and cannot be tested as a set bit.
    ''' </summary>
    <Flags>
    Public Enum MessageInfoFields
        Address = 0
    End Enum

End Namespace
