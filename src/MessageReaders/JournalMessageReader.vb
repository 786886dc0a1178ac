' Provides a read-only message reader over journal storages. Open loads the storages linked to
' JournalUserPreferences and keeps each one that can be opened. FindMessages searches each kept
' storage's archive index for mail where UserMail is a recipient or the sender within a date
' range, drops duplicates and can skip internal mail. Each returned MessageInfo carries the
' storage record and a "myGuid" key, which ReadMessage uses to copy the raw bytes into a stream.
' Close force-closes the storages, and the delete, send, restore and copy operations throw
' NotSupportedException.
Imports System.Text.RegularExpressions

Namespace MessageReaders
Public Class JournalMessageReader
    Implements GALVENO.Archive.MessageReaders.IMessageReader

    Private _ArchiveOptions As ArchiveOptions

    ''' <summary>
    ''' Running total of unique messages returned by FindMessages; it grows on each call and this
    ''' class never resets it.
    ''' </summary>
    Private _FindMessagesCounter As Integer
    ''' <summary>
    ''' Defaults to console output until a caller assigns Logger; all diagnostics in this class go
    ''' through it.
    ''' </summary>
    Private _logger As ILog = New ConsoleLog()

    Private _userMail As String
    ''' <summary>
    ''' Filled only by Open and read by FindMessages and Close, so Open must run first or searches
    ''' find nothing.
    ''' </summary>
    Private ReadOnly _journalStoragesToSearch As List(Of DB.Master.StoragesData) = New List(Of DB.Master.StoragesData)
    ''' <summary>
    ''' Nothing by default; it must be assigned before Open, FindMessages or IsInternalMail, which
    ''' all dereference it.
    ''' </summary>
    Private _journalUserPreferences As DB.Master.UserPreferencesData = Nothing

#Region "Propertys"

    Public Property ArchiveOptions() As ArchiveOptions Implements IMessageReader.ArchiveOptions
        Get
            Return _ArchiveOptions
        End Get
        Set(value As ArchiveOptions)
            _ArchiveOptions = value
        End Set
    End Property

    Public Property FindMessagesCounter() As Integer Implements IMessageReader.FindMessagesCounter
        Get
            Return _FindMessagesCounter
        End Get

        Set(value As Integer)
            _FindMessagesCounter = value
        End Set
    End Property

    ''' <summary>
    ''' These capability flags all return False, matching the delete, restore and send members that
    ''' throw NotSupportedException.
    ''' </summary>
    Public ReadOnly Property CanDeleteMessage() As Boolean Implements IMessageReader.CanDeleteMessage
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanRestoreMessage() As Boolean Implements IMessageReader.CanRestoreMessage
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSendMessage() As Boolean Implements IMessageReader.CanSendMessage
        Get
            Return False
        End Get
    End Property

    Public Sub Close() Implements IMessageReader.Close
        ' Each storage is closed in its own Try, so one failure is logged and the remaining
        ' storages are still closed.
        For Each storageInfo As DB.Master.StoragesData In JournalStoragesToSearch
            Try
                MailStorage.ForceClose(storageInfo.Path, storageInfo.Name)
            Catch ex As Exception
                Logger.Error(ex, "Error on closing journal storage {0} is not exist or not available.", storageInfo.FullPath)
            End Try
        Next
    End Sub

    Public Sub CreateArchiveCopyMessage(archiveMessageFolder As String, archiveInfo As GALVENO.Archive.DB.Mailbox.ArchiveData, message As Independentsoft.Email.Mime.Message, storageInfo As GALVENO.Archive.DB.Master.StoragesData) Implements GALVENO.Archive.MessageReaders.IMessageReader.CreateArchiveCopyMessage
        Throw New NotSupportedException("JournalMessageReader can't create archive copy message")
    End Sub

    Public ReadOnly Property DeletedFolder() As String Implements IMessageReader.DeletedFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Sub DeleteFolder(folder As String) Implements IMessageReader.DeleteFolder
        Throw New NotSupportedException("JournalMessageReader can't delete folders")
    End Sub

    Public Function DeleteMessage(info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage
        Throw New NotSupportedException("JournalMessageReader can't delete messages")
    End Function

    Public Function MarkMessageAsDeleted(info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted

    End Function

    Public ReadOnly Property DraftFolder() As String Implements IMessageReader.DraftFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Function Exist(entryId As String, path As String) As Boolean Implements IMessageReader.Exist

    End Function

    Private Shared Function GetMessageInfo(data As GALVENO.Archive.DB.Mailbox.ArchiveData) As MessageInfo
        ' The three dates are all taken from RecievedDate, and Unread is always False for
        ' journaled results.
        Dim info As MessageInfo = New MessageInfo() With {.DateRecieved = data.RecievedDate, .DateSent = data.RecievedDate, .EntryId = data.EntryId, .Filename = data.Filename, .LastModified = data.RecievedDate, .MessageClass = data.MessageClass, .MessageID = data.MessageID, .Path = data.Path, .SenderName = data.SenderName, .SenderEmailAddress = data.SenderEmailAddress, .Subject = data.Subject, .ToHeader = data.ToHeader, .CcHeader = data.CcHeader, .AttachmentCount = data.Attachments, .AttachmentNames = data.AttachmentNames, .Unread = False}
        ' This key is what ReadMessage later uses to fetch the message bytes and type from the
        ' storage.
        info.Properties.Add("myGuid", data.myGuid)
        Return info
    End Function
    ''' <summary>
    ''' Find messages in all storages for a user of type Inbox or Sent
    ''' </summary>
    ''' <param name="options"></param>
    ''' <returns></returns>
    Public Function FindMessages(options As SearchOptions) As IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages
        ' Passed to both index queries below, so recipient and sender hits share the same time
        ' window.
        Dim range = New DateTimeRange(options.FromTime, options.ToTime)
        ' Keyed by lowercased MessageID so a message found twice appears once; the first hit wins,
        ' so an Inbox hit beats a SentItems hit in the same storage and an earlier storage beats a
        ' later one.
        Dim result As Dictionary(Of String, MessageInfo) = New Dictionary(Of String, MessageInfo)

        For Each storageInfo In JournalStoragesToSearch
            ' Opens the storage for the search; it is left open here and released by Close.
            Dim storage = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
            Logger.Verbose("Searching storage {0} ({1} items)", storage.Name, storage.Index.ArchiveTable.GetRecordsCount())

            ''user of type Inbox
            For Each data As DB.Mailbox.ArchiveData In storage.Index.ArchiveTable.GetItemByEmailRecipient(UserMail, range)
                ' The duplicate check runs before the internal-mail filter, so an ID already kept
                ' is never tested again.
                If Not result.ContainsKey(data.MessageID.ToLower()) Then
                    ' Ignore internal Mail from Inbox

                    ' Has this internal Mail been journaled double (from and to internal user)?
                    If JournalUserPreferences.JournalMailboxOptions.IgnoreInternalMails AndAlso IsInternalMail(data) Then
                        Logger.Verbose("Message ""{0}"" ignored as internal.", data.Subject)
                        ' A skipped message is not added to the dictionary, so a later hit on the
                        ' same ID is tested again with the same outcome.
                        Continue For
                    End If
                    Dim messageInfo As MessageInfo = GetMessageInfo(data)
                    ' Lets ReadMessage reopen the exact storage this record came from.
                    messageInfo.Properties.Add("StoragesData", storageInfo)
                    result.Add(data.MessageID.ToLower(), messageInfo)
                    ' Added after the insert, but the dictionary holds this same object, so the
                    ' returned entry still carries FolderType.
                    messageInfo.Properties.Add("FolderType", "Inbox")
                End If
            Next
            'user Of type Sent
            For Each data As DB.Mailbox.ArchiveData In storage.Index.ArchiveTable.GetItemsByEmailSender(UserMail, range)
                If Not result.ContainsKey(data.MessageID.ToLower()) Then
                    ' Ignore internal Mail from SentItem
                    If JournalUserPreferences.JournalMailboxOptions.IgnoreInternalMails AndAlso IsInternalMail(data) Then
                            Logger.Verbose("Message ""{0}"" ignored as internal.", data.Subject)
                            Continue For
                        End If
                    Dim messageInfo As MessageInfo = GetMessageInfo(data)
                    messageInfo.Properties.Add("StoragesData", storageInfo)
                    result.Add(data.MessageID.ToLower(), messageInfo)
                    messageInfo.Properties.Add("FolderType", "SentItems")
                End If
            Next
        Next

        ' Counts only unique, non-filtered messages from this call.
        FindMessagesCounter += result.Values.Count

        Return New List(Of MessageInfo)(result.Values)
    End Function
    Private Shared EmailRegex As New Regex("[-!#$%&'*+/0-9=?A-Z^_a-z{|}~](\.?[-!#$%&'*+/0-9=?A-Z^_a-z{|}~])*@[a-zA-Z](-?[a-zA-Z0-9])*(\.[a-zA-Z](-?[a-zA-Z0-9])*)+", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    Private Function IsInternalMail(archive As DB.Mailbox.ArchiveData) As Boolean
        ' With no internal domains configured, no message counts as internal.
        If JournalUserPreferences.JournalMailboxOptions.InternalDomains.Count = 0 Then Return False
        Dim addresses = New List(Of String)
        ' liefert es einen gültigen Eintrag aus dem Header "TO|CC"?
        For Each adr As Match In EmailRegex.Matches(archive.ToHeader)
            addresses.Add(adr.Groups(0).Value)
        Next
        For Each adr As Match In EmailRegex.Matches(archive.CcHeader)
            addresses.Add(adr.Groups(0).Value)
        Next
        For Each adr As Match In EmailRegex.Matches(archive.SenderEmailAddress)
            addresses.Add(adr.Groups(0).Value)
        Next
        ' A message with no recognizable address is treated as external.
        If addresses.Count = 0 Then
            Return False
        Else
            ' Every pooled address must match some internal domain; a single external address
            ' makes the whole message external.
            For Each adr As String In addresses
                Dim hit = False
                For Each domain As String In JournalUserPreferences.JournalMailboxOptions.InternalDomains
                    If adr.EndsWith(domain, StringComparison.InvariantCultureIgnoreCase) AndAlso (domain.StartsWith("@", StringComparison.Ordinal) OrElse domain.StartsWith(".", StringComparison.Ordinal) OrElse adr.Length = domain.Length OrElse "@.".IndexOf(adr(adr.Length - domain.Length - 1)) >= 0) Then
                        hit = True
                    End If
                Next

                ' Exits early on the first address that matched no domain.
                If Not hit Then Return False
            Next
            Return True

        End If

    End Function

    Public Function GetFolderPath(folderType As FolderType) As String Implements IMessageReader.GetFolderPath
    End Function

    Public ReadOnly Property InboxFolder() As String Implements IMessageReader.InboxFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property JunkFolder() As String Implements IMessageReader.JunkFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Function ListFolders() As List(Of String) Implements IMessageReader.ListFolders
        Return New List(Of String)(New String() {InboxFolder, SentFolder})
    End Function

    Public Property Logger() As ILog Implements IMessageReader.Logger
        Get
            Return _logger
        End Get
        Set(value As ILog)
            _logger = value
        End Set
    End Property

    ''' <summary>
    ''' The address FindMessages matches as recipient for Inbox results and as sender for SentItems
    ''' results.
    ''' </summary>
    Public Property UserMail As String
        Get
            Return _userMail
        End Get
        Set(value As String)
            _userMail = value
        End Set
    End Property

    Private ReadOnly Property JournalStoragesToSearch As List(Of DB.Master.StoragesData)
        Get
            Return _journalStoragesToSearch
        End Get
    End Property

    Public Sub Open() Implements IMessageReader.Open
        ' Cleared first so calling Open again does not add the same storage twice.
        JournalStoragesToSearch.Clear()

        ''Add storage folders to local storage collection
        For Each storageInfo In modBase.MasterDB.Storages.GetItemsByUserPreferencesId(JournalUserPreferences.Id)
            Try

                ' A missing storage is only logged here; the GetStorage call below decides whether
                ' it is kept.
                If Not MailStorage.Exist(storageInfo.Path, storageInfo.Name) Then Logger.Error(Nothing, "Journal storage {0} is not exist or not available.", storageInfo.FullPath)

                ' Opening and then force-closing checks that the storage is reachable without
                ' holding it open; only storages that pass without an exception are added.
                MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
                MailStorage.ForceClose(storageInfo.Path, storageInfo.Name)
                JournalStoragesToSearch.Add(storageInfo)

            Catch ex As Exception
                ' A failing storage is logged and left out, so one bad entry does not stop Open
                ' from loading the rest.
                Logger.Error(ex, "Journal storage {0} is not exist or not available.", storageInfo.FullPath)
            End Try
        Next
    End Sub

    Public Sub GetToken(webCode As String, customerID As String) Implements IMessageReader.GetToken

    End Sub

    Public Sub RuleWorker() Implements IMessageReader.RuleWorker
        Logger.Info("RuleWork not available in Journal")
    End Sub

    Public Function ReadMessage(info As MessageInfo, stream As IO.Stream) As MessageType Implements IMessageReader.ReadMessage
        ' Expects a MessageInfo produced by FindMessages; without the "StoragesData" and "myGuid"
        ' entries the dictionary lookup throws.
        Dim userStorageInfo As DB.Master.StoragesData = CType(info.Properties("StoragesData"), DB.Master.StoragesData)
        Dim storage = MailStorage.GetStorage(userStorageInfo.Path, userStorageInfo.Name)
        ' The whole message is loaded into memory, then written at the stream's current position;
        ' the position is not reset afterwards.
        Dim byteArray As Byte() = storage.GetMessageBytes(CStr(info.Properties("myGuid")))
        stream.Write(byteArray, 0, byteArray.Length)
        ' The message type is looked up with the same key used for the bytes.
        Return storage.GetMessageType(CStr(info.Properties("myGuid")))
    End Function

    Public Function RestoreMessage(archiveInfo As DB.Mailbox.ArchiveData, messageStream As IO.Stream, messageType As MessageType, overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage
        Throw New NotSupportedException("JournalMessageReader can't send messages")
    End Function

    Public Sub SendMessage([to] As String(), subject As String, body As String) Implements IMessageReader.SendMessage
        Throw New NotSupportedException("JournalMessageReader can't send messages")
    End Sub
    Public ReadOnly Property SentFolder() As String Implements IMessageReader.SentFolder
        Get

        End Get
    End Property

    ''' <summary>
    ''' Supplies the Id that Open uses to choose storages and the options that decide internal-mail
    ''' filtering.
    ''' </summary>
    Public Property JournalUserPreferences As DB.Master.UserPreferencesData
        Get
            Return _journalUserPreferences
        End Get
        Set(value As DB.Master.UserPreferencesData)
            _journalUserPreferences = value
        End Set
    End Property

    Public Sub FillMessageProperties(info As MessageInfo) Implements IMessageReader.FillMessageProperties

    End Sub

    Public Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId

    End Function

    Public Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId

    End Function
#End Region

End Class
End Namespace
