' Implements the Exchange Web Services side of a message reader: it reads mailbox items as MIME or
' MSG streams, restores archived messages into folders, writes archive stub copies, and marks or
' deletes items. Derived classes supply Open, Close, token handling, searching and lookups, and
' must set _ewsService and _rootFolderId and fill _folderTable, for example through
' SearchFolderStructure, before the folder and restore methods run. Folder paths are built by
' walking ParentId links through _folderTable, with reserved characters encoded. EnsureFolderExist
' resolves or creates such a path and returns the id that indexes the table. Reads fall back
' across several EWS calls and retry once, while deletes and marks retry up to three times.
Imports GALVENO.Archive.DB.Mailbox
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.Timers
Imports GALVENO.Archive.DB
Imports HtmlAgilityPack
Imports Independentsoft.Email.Mime
Imports Utils.Logging.Utils.DebugLog
Imports Independentsoft.Exchange
Imports GALVENO.Archive.Core.Extensions

Namespace MessageReaders
    Partial Public MustInherit Class WebserviceMessageReaderBase
        Implements IMessageReader

        ''' <summary>
        ''' Named string property in the public-strings set. CreateArchiveCopyMessage stamps it on
        ''' each stub copy with the value "storage name|GUID", which links the copy back to its
        ''' archived original.
        ''' </summary>
        Public Shared P_ArchiveMessageProperty As New PropertyName("ci-archive:ArchiveMessage", StandardPropertySet.PublicStrings, Independentsoft.Exchange.MapiPropertyType.String)
        ''' <summary>
        ''' Named string property written by DeleteMessage and MarkMessageAsDeleted. The two methods
        ''' store different values, so a reader of the property can tell a deleted item's mark from
        ''' a skip mark.
        ''' </summary>
        Public Shared P_AlreadyInCIArchive As New PropertyName("ci-archive:IsInArchive", StandardPropertySet.PublicStrings, Independentsoft.Exchange.MapiPropertyType.String)


        Public Property ArchiveOptions As ArchiveOptions Implements IMessageReader.ArchiveOptions
        Public Property FindMessagesCounter As Integer Implements IMessageReader.FindMessagesCounter
        ''' <summary>
        ''' Defaults to a console logger, so the class can log before a caller assigns its own
        ''' logger.
        ''' </summary>
        Public Property Logger As ILog = New ConsoleLog Implements IMessageReader.Logger
        Public Property Server As String
        Public Property Username As String
        Public Property UserMail As String
        Public Property sToken As String
        Public Property sTokenExpires As String
        Public Property Password As String
        Public Property Domain As String
        Public Property UseSSL As Boolean
        Public Property UseFBA As Boolean

        ''' <summary>
        ''' The five folder fields back the read-only properties below. Nothing in this class
        ''' assigns them, so a derived class must set them.
        ''' </summary>
        Protected _deletedFolder As String
        Protected _draftFolder As String
        Protected _inboxFolder As String
        Protected _junkFolder As String
        Protected _sentFolder As String
        ''' <summary>
        ''' Starts as an empty string rather than Nothing.
        ''' </summary>
        Protected _mailbox As String = ""

        Protected _webserviceUrl As String
        Protected _ewsService As Independentsoft.Exchange.Service
        ''' <summary>
        ''' Root of the path scheme. GetFolderPath stops when it reaches this id, and
        ''' EnsureFolderExist starts every lookup here, so the root folder itself must also be
        ''' present in _folderTable.
        ''' </summary>
        Protected _rootFolderId As FolderId
        ''' <summary>
        ''' Cache of known folders keyed by EWS folder id string. SearchFolderStructure and
        ''' EnsureFolderExist add to it, and DeleteFolder removes from it. Every path lookup and
        ''' folder search scans it, so a folder missing from the table is invisible to this class.
        ''' </summary>
        Protected _folderTable As New Dictionary(Of String, Folder)

        Public MustOverride Sub Close() Implements IMessageReader.Close

        Public MustOverride Sub Open() Implements IMessageReader.Open

        Public MustOverride Sub GetToken(webCode As String, customerID As String) Implements IMessageReader.GetToken

        Public MustOverride Sub RuleWorker() Implements IMessageReader.RuleWorker

        Public MustOverride Function GetFolderPath(folderType As FolderType) As String Implements IMessageReader.GetFolderPath

        Public MustOverride Function FindMessages(searchOptions As SearchOptions) As IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages

        Public MustOverride Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId

        Public MustOverride Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId


        Public ReadOnly Property DeletedFolder As String Implements IMessageReader.DeletedFolder
            Get
                Return _deletedFolder
            End Get
        End Property

        Public ReadOnly Property DraftFolder As String Implements IMessageReader.DraftFolder
            Get
                Return _draftFolder
            End Get
        End Property

        Public ReadOnly Property InboxFolder As String Implements IMessageReader.InboxFolder
            Get
                Return _inboxFolder
            End Get
        End Property

        Public ReadOnly Property JunkFolder As String Implements IMessageReader.JunkFolder
            Get
                Return _junkFolder
            End Get
        End Property

        Public ReadOnly Property SentFolder As String Implements IMessageReader.SentFolder
            Get
                Return _sentFolder
            End Get
        End Property

        ''' <summary>
        ''' Encodes characters that would break the slash-separated path scheme or are unsafe in
        ''' names. "%" is replaced first so the percent signs added by later replacements are not
        ''' encoded again. For example, "50%?" becomes "50%25%3F", and "a/b" becomes "a_xf8ff_b", so
        ''' a slash inside a folder name is not taken as a separator.
        ''' </summary>
        Private Shared Function ConvertFolderSymbolsToASCII(data As String) As String
            data = data.Replace("%", "%25")
            data = data.Replace("*", "%2A")
            data = data.Replace("?", "%3F")
            data = data.Replace("/", "_xf8ff_")
            data = data.Replace(":", "%3A")
            data = data.Replace("|", "%7C")
            data = data.Replace("\", "_xf8fe_")
            data = data.Replace("<", "%3C")
            data = data.Replace(">", "%3E")

            Return data
        End Function

        ''' <summary>
        ''' Reverses ConvertFolderSymbolsToASCII in the opposite order, decoding "%25" last so no
        ''' newly restored "%" can start a false escape. "50%25%3F" first becomes "50%25?" and then
        ''' "50%?".
        ''' </summary>
        Private Shared Function ConvertFolderSymbolsFromASCII(data As String) As String
            Console.WriteLine(data)

            data = data.Replace("%3E", ">")
            data = data.Replace("%3C", "<")
            data = data.Replace("_xf8fe_", "\")
            data = data.Replace("%7C", "|")
            data = data.Replace("%3A", ":")
            data = data.Replace("_xf8ff_", "/")
            data = data.Replace("%3F", "?")
            data = data.Replace("%2A", "*")
            data = data.Replace("%25", "%")

            Return data
        End Function


        Public ReadOnly Property CanDeleteMessage As Boolean Implements IMessageReader.CanDeleteMessage
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CanRestoreMessage As Boolean Implements IMessageReader.CanRestoreMessage
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CanSendMessage As Boolean Implements IMessageReader.CanSendMessage
            Get
                Return True
            End Get
        End Property

        Public Property Timeout As Integer

        ''' <summary>
        ''' Existence is decided only by whether GetItem on archiveInfo.EntryId returns an item. Any
        ''' exception from that call counts as "not present". Resolving the folder first still
        ''' creates archiveInfo.Path if it is missing.
        ''' </summary>
        Private Function IsExist(archiveInfo As ArchiveData, id As String) As Boolean
            Dim folder As Folder = _folderTable(EnsureFolderExist(archiveInfo.Path))

            Dim folderId = folder.FolderId

            Dim item As Item = Nothing

            Try
                item = _ewsService.GetItem(archiveInfo.EntryId)
            Catch ex As Exception

            End Try

            If item Is Nothing Then
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Creates a MIME message in folderId unless an item with archiveInfo.EntryId already
        ''' exists. Returns True only when it creates one, and then stores the new item id back into
        ''' archiveInfo.EntryId.
        ''' </summary>
        Protected Function RestoreMimeMessage(archiveInfo As ArchiveData, eml As Independentsoft.Email.Mime.Message, folderId As FolderId, messageStream As Byte()) As Boolean
            Dim messageID As String = eml.MessageID
            Dim generated As Boolean = False
            ' A message without a Message-ID gets the archive EntryId as its id. The message must
            ' then be re-serialized, because the original bytes lack that header.
            If String.IsNullOrEmpty(messageID) Then
                eml.MessageID = archiveInfo.EntryId
                messageID = archiveInfo.EntryId
                generated = True
            End If

            ' Strips this literal character sequence from the first header's name before the
            ' message is serialized again.
            eml.Headers(0).Name = eml.Headers(0).Name.Replace("ï»¿", "")

            ' The caller's raw bytes are kept when possible, so the original MIME is restored byte
            ' for byte; only a generated id or missing bytes force GetBytes.
            If generated OrElse messageStream Is Nothing Then
                messageStream = eml.GetBytes()
            End If

            ' A Received header carrying the archived received date in RFC 1123 ("R") format is
            ' prepended to the raw MIME. The bytes are decoded as UTF-8.
            Dim newMsg As New Independentsoft.Exchange.Message(New Independentsoft.Exchange.MimeContent(
                New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.Received, "ci-archive restore tool;" & archiveInfo.RecievedDate.ToString("R")).ToString() & Environment.NewLine &
                Text.Encoding.UTF8.GetString(messageStream)))

            ' The restored item is flagged as read and as sent by the mailbox owner, replacing any
            ' flags the server would otherwise assign.
            newMsg.MessageFlags.Clear()
            newMsg.MessageFlags.Add(Independentsoft.Exchange.MessageFlag.Read)
            newMsg.MessageFlags.Add(Independentsoft.Exchange.MessageFlag.FromMe)

            If Not IsExist(archiveInfo, messageID) Then
                Dim newId As ItemId = _ewsService.CreateItem(newMsg, folderId)
                archiveInfo.EntryId = newId.Id
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Returns True for restored or skipped items and False when any step throws; the exception
        ''' is logged, not propagated. Report-class items are skipped but still count as success, so
        ''' callers do not retry them.
        ''' </summary>
        Public Overridable Function RestoreMessage(archiveInfo As ArchiveData, messageStream As IO.Stream, messageType As MessageType, overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage
            Try
                If archiveInfo.MessageClass.ToLower.Contains("report") Then
                    Logger.Info("Item ""{0}"" is report and will be ignored", archiveInfo.Subject)
                    Return True
                End If

                ' Resolves, creating if needed, the target folder path and takes its id from the
                ' cache.
                Dim folder As Folder = _folderTable(EnsureFolderExist(archiveInfo.Path))
                Dim folderId = folder.FolderId
                Try
                    ' The Trim inside EnsureFolderExist removes the appended space, so this call
                    ' resolves the same path again. Any failure here is ignored.
                    EnsureFolderExist(archiveInfo.Path & " ")
                Catch ex As Exception

                End Try

                If messageType = messageType.Mime Then
                    ' The input stream is copied into memory in 32768-byte chunks, because the
                    ' MIME parser and RestoreMimeMessage both need the complete byte array.
                    Using messageStream1 As New IO.MemoryStream
                        Utils.CopyStreams(messageStream, messageStream1, 32768)
                        Dim eml As New Independentsoft.Email.Mime.Message(messageStream1.ToArray)

                        Return RestoreMimeMessage(archiveInfo, eml, folderId, messageStream1.ToArray)
                    End Using

                ElseIf messageType = messageType.Msg Then

                    Dim msg As New Independentsoft.Msg.Message(messageStream)
                    ' Plain notes (case-insensitive "ipm.note") are converted to MIME and go
                    ' through the same duplicate check as MIME input. Every other MSG class is
                    ' created directly as an Exchange item, without that check.
                    If String.Compare(msg.MessageClass, "ipm.note", True) = 0 Then
                        Dim eml = msg.ConvertToMimeMessage()

                        Return RestoreMimeMessage(archiveInfo, eml, folderId, eml.GetBytes)
                    End If

                    Dim newId As ItemId = _ewsService.CreateItem(MessageConverter.ConvertMsgToExchangeItem(msg), folderId)
                    ' Sets LastModifiedTime to the MSG's value, so the restored item keeps its
                    ' original modification time instead of the restore time.
                    _ewsService.UpdateItem(newId, New Independentsoft.Exchange.Property(ItemPropertyPath.LastModifiedTime, msg.LastModificationTime))

                    ' Attachments are uploaded one at a time after the item exists, because
                    ' CreateAttachment needs the new item id. Each keeps its ContentId and
                    ' ContentLocation so inline references in the body still resolve.
                    For Each attach In msg.Attachments
                        Dim newAttach As New FileAttachment(attach.GetBuffer)
                        newAttach.ContentId = attach.ContentId
                        newAttach.ContentLocation = attach.ContentLocation
                        _ewsService.CreateAttachment(newAttach, newId)
                    Next
                    Return True
                End If

            Catch ex As Exception
                Logger.Error(ex, "ERROR RestoreMessage")
            End Try

            Return False
        End Function


        ''' <summary>
        ''' Writes the item described by info into stream and reports the format written: Mime, or
        ''' Msg when the server returns no MIME content. info.Properties("msgobj") must hold the
        ''' Item found earlier. Every failure is rethrown wrapped with a "ReadMessage: " prefix.
        ''' </summary>
        Public Function ReadMessage(info As MessageInfo, stream As IO.Stream) As MessageType Implements IMessageReader.ReadMessage
            ' The elapsed time of the whole read is reported to the MessageReader performance
            ' counter when the Using block ends.
            Using New Stopwatcher(Sub(s) UpdateCounter(PerfCounters.MessageReader, "ReadMessage", s))
                ' Declared outside the labelled block, so its value survives the GoTo msgRead
                ' jump; this limits the general-exception path to one retry.
                Dim retryCounter As Integer = 0
msgRead:
                Try
                    Dim msgRead As Item = Nothing
                    Try
                        Dim itemProperties = New List(Of PropertyPath)
                        itemProperties.Add(ItemPropertyPath.MimeContent)
                        itemProperties.Add(ItemPropertyPath.Body)
                        itemProperties.Add(MessagePropertyPath.InternetMessageHeaders)

                        If xDetail Then Log.Debug("ReadM x0a", EventLogEntryType.Information)
                        Dim msg As Item = CType(info.Properties("msgobj"), Item)
                        If xDetail Then Log.Debug("ReadM x0b", EventLogEntryType.Information)

                        ' Only notes and posts are fetched through the typed calls that can fail
                        ' with the service error codes handled below. Other classes take the plain
                        ' GetItem branch.
                        If String.Compare(info.MessageClass, "ipm.note", True) = 0 OrElse String.Compare(info.MessageClass, "ipm.post", True) = 0 Then
readItem:
                            Try
                                If String.Compare(info.MessageClass, "ipm.post", ignoreCase:=True) = 0 Then
                                    If xDetail Then Log.Debug("ReadM x1a", EventLogEntryType.Information)
                                    msgRead = _ewsService.GetPost(msg.ItemId.Id, itemProperties)
                                    If xDetail Then Log.Debug("ReadM x2a", EventLogEntryType.Information)
                                Else
                                    If xDetail Then Log.Debug("ReadM x1b", EventLogEntryType.Information)
                                    msgRead = _ewsService.GetMessage(msg.ItemId.Id, itemProperties)
                                    If xDetail Then Log.Debug("ReadM x2b", EventLogEntryType.Information)
                                End If
                            Catch ex As Independentsoft.Exchange.ServiceRequestException
                                ' Every case except a successful reread ends in the Throw below
                                ' the Select. The outer handler then catches that exception and
                                ' falls back to a plain GetItem without the property list, so the
                                ' assignment in the conversion-failure case is replaced by that
                                ' call.
                                Select Case ex.ResponseCode
                                    Case "ErrorItemNotFound"
                                        Logger.Warning("Item not found ""{0}"". Possibly item moved or deleted in archive process. Trying to re-read", info.Subject)
                                        ' The item may have moved since it was found. ReReadItem
                                        ' looks it up again by Message-ID and subject, and on
                                        ' success the new id is stored in info before the typed
                                        ' fetch is repeated.
                                        Dim msgA = ReReadItem(info)
                                        If msgA IsNot Nothing Then
                                            Logger.Info("Item ""{0}"" reread successfully.", info.Subject)
                                            msg = msgA
                                            info.EntryId = msgA.ItemId.Id
                                            GoTo readItem
                                        Else
                                            Logger.Warning("Item not found ""{0}"" and failed to reread", info.Subject)
                                        End If
                                    Case "ErrorMimeContentConversionFailed"
                                        msgRead = _ewsService.GetItem(CType(info.Properties("msgobj"), Item).ItemId.Id)
                                    Case "ErrorMessageSizeExceeded"
                                        AppMailLog.WriteGeneralInfo("Error", "Message size is exceeded! KB: http://kb.vendor.example/kb/message-size-limit")
                                        AppMailLog.WriteErrorInfo("Message size exceeded", "Check knowledge")
                                        Throw New Exception($"Message size is exceeed. Please check knowledge base", ex)
                                End Select

                                Throw
                            Catch ex As OutOfMemoryException
                                Logger.Error(ex, "Out-of-Memory Exception - KB: http://kb.vendor.example/kb/out-of-memory-exception")
                                Throw
                            Catch ex As Exception
                                ' The first unexpected failure refreshes the OAuth token when
                                ' OAuth is enabled, waits via Delay(1) and restarts the whole
                                ' read. A second failure is logged and rethrown.
                                If retryCounter = 0 Then
                                    retryCounter += 1
                                    If modBase.MasterDB.Preferences.Instance.UseOauth Then
                                        GetToken(modBase.MasterDB.Preferences.Instance.WebCode, modBase.MasterDB.Preferences.Instance.CustomerID)
                                        Delay(1)
                                    Else
                                        Logger.Warning("Exception - ErrorCount = 0 ""{0}"". Trying to re-read", ex.Message)
                                        Delay(1)
                                    End If
                                    GoTo msgRead
                                Else
                                    Logger.Error(ex, "Exception")
                                    Throw
                                End If
                            End Try
                        Else
                            itemProperties.Add(ItemPropertyPath.MimeContent)
                            msgRead = _ewsService.GetItem(msg.ItemId.Id, itemProperties)
                        End If


                    Catch ex As OutOfMemoryException
                        Throw
                    Catch ex As Exception
                        ' Fallback for any non-memory failure above: fetch the item by id with the
                        ' default property set.
                        msgRead = _ewsService.GetItem(CType(info.Properties("msgobj"), Item).ItemId.Id)
                    End Try

                    ' Without MIME content the item is exported as an MSG file instead.
                    If msgRead.MimeContent Is Nothing Then
                        Dim msgFile As Independentsoft.Msg.Message = Nothing


                        msgFile = _ewsService.GetMessageFile(CType(info.Properties("msgobj"), Item).ItemId.Id, New List(Of ExtendedPropertyPath))
                        ' A journal mailbox holds each original mail as an attachment, so only the
                        ' first attachment is saved, not the journal envelope.
                        If IsJournalMailbox Then
                            Try
                                msgFile.Attachments.Item(0).Save(stream)
                            Catch ex As Exception
                                Throw New Exception("Failed to read message from journal mailbox. Check if this mailbox is real journal mailbox (all original mails is in attachments)", ex)
                            End Try
                        Else
                            msgFile.Save(stream)
                        End If

                        Return MessageType.Msg
                    Else
                        If IsJournalMailbox Then
                            Try
                                ' For journal MIME, the original is the embedded message in the
                                ' second body part (index 1). Any other layout throws with a
                                ' message about checking the mailbox type.
                                Dim message As New Independentsoft.Email.Mime.Message(Text.Encoding.UTF8.GetBytes(msgRead.MimeContent.Text))
                                message.BodyParts.Item(1).EmbeddedMessage.Save(stream)
                            Catch ex As Exception
                                Throw New Exception("Failed to read message from journal mailbox. Check if this mailbox is real journal mailbox (all original mails are in attachments)", ex)
                            End Try
                        Else

                            Dim sSource As String = IO.Path.GetTempFileName()
                            Try
                                Try
                                    ' The copy buffer has 1048577 bytes, because a VB array bound
                                    ' is the upper index: 1024 * 1024 plus one.
                                    Dim buffer(1024 * 1024) As Byte


                                    ' For subjects containing "[Orig:", the Subject, Thread-Topic
                                    ' and Thread-Index values are taken from the item's internet
                                    ' headers and written over the matching MIME headers. A header
                                    ' missing from the item's headers leaves its value as an empty
                                    ' string. If anything fails, the untouched MIME text is put
                                    ' back.
                                    If info.Subject IsNot Nothing AndAlso info.Subject.Contains("[Orig:") Then
                                        Dim sOld As String = msgRead.MimeContent.Text
                                        Try
                                            ' This message torn out!
                                            Dim m As Independentsoft.Exchange.Message = DirectCast(msgRead, Independentsoft.Exchange.Message)
                                            Dim sSubject As String = String.Empty
                                            Dim sThread_Topic As String = String.Empty
                                            Dim sThreadIndex As String = String.Empty
                                            Dim bFoundS As Boolean = False
                                            Dim bFoundTT As Boolean = False
                                            Dim bFoundTI As Boolean = False

                                            For i As Integer = 0 To m.InternetMessageHeaders.Count - 1
                                                If m.InternetMessageHeaders(i).Name.ToLower = "subject" Then
                                                    sSubject = m.InternetMessageHeaders(i).Value
                                                    bFoundS = True
                                                ElseIf m.InternetMessageHeaders(i).Name.ToLower = "thread-topic" Then
                                                    sThread_Topic = m.InternetMessageHeaders(i).Value
                                                    bFoundTT = True
                                                ElseIf m.InternetMessageHeaders(i).Name.ToLower = "thread-index" Then
                                                    sThreadIndex = m.InternetMessageHeaders(i).Value
                                                    bFoundTI = True
                                                End If
                                                ' The search stops once all three headers are found.
                                                ' The flags are reset below and reused for the
                                                ' second pass over the MIME headers.
                                                If bFoundS And bFoundTT And bFoundTI Then
                                                    Exit For
                                                End If
                                            Next

                                            bFoundS = False
                                            bFoundTT = False
                                            bFoundTI = False
                                            Dim eml As New Independentsoft.Email.Mime.Message(Text.Encoding.UTF8.GetBytes(msgRead.MimeContent.Text))
                                            For i As Integer = 0 To eml.Headers.Count - 1
                                                If eml.Headers(i).Name.ToLower = "subject" Then
                                                    eml.Headers(i).Value = sSubject
                                                    bFoundS = True
                                                ElseIf eml.Headers(i).Name.ToLower = "thread-topic" Then
                                                    eml.Headers(i).Value = sThread_Topic
                                                    bFoundTT = True
                                                ElseIf eml.Headers(i).Name.ToLower = "thread-index" Then
                                                    eml.Headers(i).Value = sThreadIndex
                                                    bFoundTI = True
                                                End If
                                                If bFoundS And bFoundTT And bFoundTI Then
                                                    'no need to run further
                                                    Exit For
                                                End If
                                            Next

                                            msgRead.MimeContent.Text = eml.ToString()
                                        Catch ex As Exception
                                            msgRead.MimeContent.Text = sOld
                                        End Try
                                    End If
                                    ' Normalised here, after the "[Orig:" check, which requires a
                                    ' non-null subject.
                                    If info.Subject Is Nothing Then info.Subject = ""

                                    If xDetail Then Log.Debug("ReadM Writealltext start", EventLogEntryType.Information)
                                    ' The MIME text goes through a temporary file written as
                                    ' UTF-8 without a byte order mark. The Finally block
                                    ' deletes the file on success and on failure.
                                    IO.File.WriteAllText(sSource, msgRead.MimeContent.Text, New Text.UTF8Encoding(False))
                                    If xDetail Then Log.Debug("ReadM Writealltext done", EventLogEntryType.Information)

                                    If xDetail Then Log.Debug("ReadM FileStream start", EventLogEntryType.Information)
                                    ' The temp file is streamed into the caller's stream in
                                    ' buffer-sized chunks. The caller's stream is not rewound, so
                                    ' its position ends after the message.
                                    Using fis = New IO.FileStream(sSource, IO.FileMode.Open)
                                        Dim ret As Integer = fis.Read(buffer, 0, buffer.Length)
                                        While ret > 0
                                            stream.Write(buffer, 0, ret)
                                            ret = fis.Read(buffer, 0, buffer.Length)
                                        End While
                                    End Using
                                    If xDetail Then Log.Debug("ReadM FileStream done", EventLogEntryType.Information)
                                Catch ex As Exception
                                    Throw
                                End Try
                            Finally
                                If IO.File.Exists(sSource) Then
                                    IO.File.Delete(sSource)
                                End If
                            End Try
                        End If

                        Return MessageType.Mime
                    End If
                Catch ex As Exception
                    Throw New Exception("ReadMessage: " & ex.ToString, ex)
                End Try
            End Using
        End Function

        Public Property IsJournalMailbox As Boolean = False


        ''' <summary>
        ''' Recursively adds every folder under folderId to folderTable, one page of myViewSize
        ''' folders at a time. A duplicate id makes Add throw, as does any other failure. Either
        ''' sends control to the fallback, which repeats the listing with a single deep traversal
        ''' and uses indexer assignment, so entries already added are overwritten rather than
        ''' rejected.
        ''' </summary>
        Protected Sub SearchFolderStructure(folderTable As Dictionary(Of String, Independentsoft.Exchange.Folder), folderId As Independentsoft.Exchange.FolderId)
            Dim resp As FindFolderResponse = Nothing
            Try
                Dim viewSize As Integer = myViewSize
                Dim ipagingOffset As Integer = 0
                Do
                    Dim ipv As New Independentsoft.Exchange.IndexedPageView(ipagingOffset, IndexBasePoint.Beginning, viewSize)
                    resp = _ewsService.FindFolder(folderId, Independentsoft.Exchange.FolderPropertyPath.AllPropertyPaths, ipv)
                    ' The loop ends when the returned paging offset reaches the view total. The
                    ' folders of that final response are added by the loop after Do.
                    If resp.IndexedPagingOffset >= resp.TotalItemsInView Then Exit Do
                    For ifi As Integer = 0 To resp.Folders.Count - 1

                        Logger.Verbose("SFS offset: " & ipagingOffset.ToString & " --- " & resp.Folders(ifi).DisplayName & " (" & resp.Folders(ifi).ChildFolderCount & ")")
                        Dim folder = resp.Folders.Item(ifi)
                        folderTable.Add(folder.FolderId.Id, folder)
                        Logger.Verbose("Folder: {0}", folder.DisplayName)
                        If folder.HasSubFolders Then
                            Logger.Verbose("SFS HasSubFolders")
                            SearchFolderStructure(folderTable, folder.FolderId)
                        End If
                    Next
                    ' The response's IndexedPagingOffset is where the next page starts.
                    ipagingOffset = resp.IndexedPagingOffset
                    Log.Info("Offset SFS: " + ipagingOffset.ToString)

                Loop
                For iFi = 0 To resp.Folders.Count - 1
                    Dim folder = resp.Folders.Item(iFi)
                    folderTable.Add(folder.FolderId.Id, folder)
                    Logger.Verbose("Folder: {0} ", folder.DisplayName)
                    If folder.HasSubFolders Then
                        Logger.Verbose("SFS HasSubFolders")
                        SearchFolderStructure(folderTable, folder.FolderId)
                    End If
                Next
            Catch ex As Exception
                Logger.Verbose("SFS EX: " + ex.Message)
                ' A deep traversal already returns all descendants. The recursion below can visit
                ' them again, which the indexer assignment tolerates.
                resp = _ewsService.FindFolder(folderId, Independentsoft.Exchange.FolderQueryTraversal.Deep)
                For iFi = 0 To resp.Folders.Count - 1
                    Logger.Verbose("SFS EX: " + resp.Folders(iFi).DisplayName & " (" & resp.Folders(iFi).ChildFolderCount & ")")
                    Dim folder = resp.Folders.Item(iFi)
                    folderTable(folder.FolderId.Id) = folder
                    Logger.Verbose(folder.DisplayName)
                    If folder.HasSubFolders Then
                        Logger.Verbose("SFS HasSubFolders")
                        SearchFolderStructure(folderTable, folder.FolderId)
                    End If
                Next
            End Try
        End Sub

        ''' <summary>
        ''' Builds the path components from the root down by recursing through ParentId in
        ''' _folderTable, encoding each display name. The root itself yields an empty list, and
        ''' recursion stops at the first parent that is not cached. For example, a folder "a/b"
        ''' under Inbox gives {"Inbox", "a_xf8ff_b"}.
        ''' </summary>
        Protected Function GetFolderPath(folder As Folder) As List(Of String)
            If folder Is Nothing Then
                Return New List(Of String)
            End If

            Dim ret As New List(Of String)
            If _rootFolderId IsNot Nothing AndAlso folder.FolderId.Id = _rootFolderId.Id Then
                Return New List(Of String)
            End If
            ret.Add(ConvertFolderSymbolsToASCII(folder.DisplayName))
            Dim folderId As String = folder.ParentId.Id
            If _folderTable.ContainsKey(folderId) Then
                Dim parentFolder = _folderTable(folderId)
                Dim r = New List(Of String)(GetFolderPath(parentFolder))
                r.AddRange(ret)
                Return r
            End If
            Return ret
        End Function

        Protected Function GetFolderPath(folderID As FolderId) As List(Of String)
            ' Throws if the id is not in _folderTable.
            Return GetFolderPath(_folderTable(folderID.Id))
        End Function


        ''' <summary>
        ''' Joins the components with a leading slash, for example {"Inbox", "Projects"} becomes
        ''' "/Inbox/Projects". An empty list, as for the root, gives "/".
        ''' </summary>
        Public Function GetFolderName(pathParts As List(Of String)) As String
            Dim dir As String

            dir = "/" & String.Join("/", pathParts.ToArray)

            Return dir
        End Function

        Public Function GetFolderName(folderID As FolderId) As String
            Return GetFolderName(GetFolderPath(folderID))
        End Function

        ''' <summary>
        ''' Linear, case-insensitive scan of every cached folder. The path must use the encoded form
        ''' produced by GetFolderName, including the leading slash; returns Nothing when no folder
        ''' matches.
        ''' </summary>
        Protected Function GetFolderByPath(path As String) As Independentsoft.Exchange.Folder
            For Each f In _folderTable
                If String.Compare(GetFolderName(GetFolderPath(f.Value)), path, True) = 0 Then
                    Return f.Value
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Makes up to three attempts. A response that is not Success waits 100 ms and retries, and
        ''' False is returned after three such responses. A failed mark is only logged and does not
        ''' block the delete. A service error reporting ErrorCannotEmptyFolder counts as already
        ''' deleted; other service errors, and any other exception from DeleteItem, propagate.
        ''' </summary>
        Public Function DeleteMessage(info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage
            Dim iTry As Integer = 3
            While iTry > 0
                iTry -= 1
                Try
                    Try
                        ' Journal mailboxes are never marked; only Message items receive the
                        ' marker property.
                        If markItemAsDeleted AndAlso Not IsJournalMailbox Then
                            Dim msg As Item = _ewsService.GetItem(New ItemId(info.EntryId))
                            If TypeOf msg Is Independentsoft.Exchange.Message Then
                                Dim ep As New ExtendedProperty(P_AlreadyInCIArchive, "ci-archive")
                                _ewsService.UpdateItem(msg.ItemId, ep)
                            End If
                        End If
                    Catch ex As Exception
                        Logger.Verbose("ERROR Deletemessage mark ""{0}"" at {1} Ex: {2}", info.Subject, info.Path, ex.Message)
                    End Try


                    Dim resp = _ewsService.DeleteItem(New Independentsoft.Exchange.ItemId(info.EntryId))
                    If resp.ResponseClass = ResponseClass.Success Then
                        Return True
                    End If

                    Threading.Thread.Sleep(100)
                Catch ex As ServiceRequestException
                    If ex.ResponseCode = ResponseCode.ErrorCannotEmptyFolder.ToString Then
                        Logger.Verbose("Message ""{0}"" at {1} is already in purges. Ignored", info.Subject, info.Path)
                        Return True
                    End If

                    Throw
                End Try
            End While

            Return False
        End Function

        ''' <summary>
        ''' Returns True as soon as marking completes without an exception, and at once when
        ''' markItemAsDeleted is off. Failures are logged, followed by a 100 ms pause, and False
        ''' comes back after three failed attempts. The stored value differs from the one
        ''' DeleteMessage writes.
        ''' </summary>
        Public Function MarkMessageAsDeleted(info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted
            Dim iTry As Integer = 3
            While iTry > 0
                iTry -= 1
                Try
                    Try
                        If markItemAsDeleted Then
                            Dim msg As Item = _ewsService.GetItem(New ItemId(info.EntryId))
                            If TypeOf msg Is Independentsoft.Exchange.Message Then
                                Dim ep As New ExtendedProperty(P_AlreadyInCIArchive, "ci-archiveSkip")
                                _ewsService.UpdateItem(msg.ItemId, ep)
                            End If
                        End If
                        Return True
                    Catch ex As Exception
                        Logger.Verbose("ERROR MarkMessageAsDeleted mark ""{0}"" at {1} Ex: {2}", info.Subject, info.Path, ex.Message)
                    End Try

                    Threading.Thread.Sleep(100)
                Catch ex As ServiceRequestException

                End Try
            End While

            Return False
        End Function

        ''' <summary>
        ''' Returns the id of the folder at path, creating each missing level under the previous one
        ''' and caching it. An empty or "/" path returns the root id. The path is matched in encoded
        ''' form, level by level and case-insensitively. For example, " /Inbox /Projects " is
        ''' normalised to "/Inbox/Projects" and split into "Inbox" then "Projects".
        ''' </summary>
        Protected Function EnsureFolderExist(path As String) As String
            ' Repeats the replace until nothing changes, so spaces before a slash of any length
            ' are removed: "A  /B" becomes "A /B" and then "A/B".
            Do While Not path = path.Replace(" /", "/")
                path = path.Replace(" /", "/")
            Loop

            path = path.Trim()

            Dim parts = New List(Of String)()

            For Each part In path.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
                parts.Add(part)
            Next

            Dim currentFolder As String = _rootFolderId.Id

            Dim currentPath = New List(Of String)()
            For Each part In parts
                currentPath.Add(part)
                Dim newFolder As String
                Do
                    newFolder = String.Empty
                    For Each f In _folderTable
                        ' A cached folder matches when its full path has the same depth as the
                        ' prefix walked so far and every component is equal after decoding, so
                        ' both encoded and plain names are found.
                        Dim folderPath = GetFolderPath(f.Value.FolderId)

                        If folderPath.Count = currentPath.Count Then
                            Dim bOK As Boolean = True
                            For iPath = 0 To folderPath.Count - 1
                                If String.Compare(ConvertFolderSymbolsFromASCII(currentPath(iPath)), ConvertFolderSymbolsFromASCII(folderPath(iPath)), True) <> 0 Then
                                    bOK = False
                                End If
                            Next
                            If bOK Then
                                newFolder = f.Value.FolderId.Id
                                Exit For
                            End If
                        End If
                    Next

                    ' each time we get create folder result, we add the folder into folder table
                    ' In this case, we can avoid duplicate create folder request
                    If String.IsNullOrEmpty(newFolder) Then
                        ' The new folder is created with the decoded name, trailing spaces
                        ' trimmed, and added to the cache. Continue Do then repeats the scan,
                        ' which now finds it, instead of creating it twice.
                        Dim fId = _ewsService.CreateFolder(ConvertFolderSymbolsFromASCII(part).TrimEnd(), _folderTable(currentFolder).FolderId)
                        _folderTable.Add(fId.Id, _ewsService.GetFolder(fId))
                        Continue Do
                    End If
                    currentFolder = newFolder

                    Exit Do
                Loop While True
            Next
            Return currentFolder
        End Function

        ''' <summary>
        ''' Builds a small HTML stub for an archived message and saves it under
        ''' archiveMessageFolder/archiveInfo.Path, creating that folder if needed. The stub carries
        ''' the original body, an information block with the storage location, and
        ''' P_ArchiveMessageProperty, which points back to the archive.
        ''' </summary>
        Public Sub CreateArchiveCopyMessage(archiveMessageFolder As String, archiveInfo As ArchiveData, message1 As Independentsoft.Email.Mime.Message, storageInfo As StoragesData) Implements IMessageReader.CreateArchiveCopyMessage
            Dim info As New Independentsoft.Email.Mime.Message
            info.MessageID = archiveInfo.MessageID
            ' The "OI_" prefix keeps the stub's Message-ID distinct from the original's: "<abc@x>"
            ' becomes "<OI_abc@x>", and "abc" becomes "OI_abc".
            If info.MessageID.Contains("<") Then
                info.MessageID = info.MessageID.Replace("<", "<OI_")
            Else
                info.MessageID = "OI_" & info.MessageID
            End If

            Dim header As New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.Received, "")
            Dim tz = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now)
            Dim til As Integer = tz.Hours
            header.Value &= "from ci-archive outlook integration;"
            ' The received date in "R" format is followed by the local UTC offset in whole hours
            ' only. An offset of -5 h adds " -05:00", and +5:30 adds " +05:00".
            header.Value &= String.Format("{0:R} {2}{1:00}:00", archiveInfo.RecievedDate, Math.Abs(til),
                                               IIf(til < 0, "-", "+"))
            info.Headers.Add(header)

            Dim tz1 = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now)
            Dim txt As New Text.StringBuilder
            Dim sBody As String = archiveInfo.Body
            ' For HTML bodies, only the body element is kept. With tables, the inner HTML stays,
            ' with newlines removed so the later newline-to-<br> step cannot insert breaks inside
            ' table markup. Without tables, only the text is kept. If parsing fails, the original
            ' body is used unchanged.
            If sBody.IndexOf("<html", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Try
                    Dim htmlDoc As New HtmlDocument
                    htmlDoc.LoadHtml(sBody)
                    If htmlDoc.DocumentNode.SelectNodes(".//table") IsNot Nothing Then
                        If htmlDoc.DocumentNode.SelectNodes(".//table").Count > 0 Then
                            sBody = htmlDoc.DocumentNode.SelectSingleNode(".//body").InnerHtml.Replace(Environment.NewLine, "")
                        Else
                            sBody = htmlDoc.DocumentNode.SelectSingleNode(".//body").InnerText
                        End If
                    Else
                        sBody = htmlDoc.DocumentNode.SelectSingleNode(".//body").InnerText
                    End If
                Catch ex As Exception
                End Try
            End If

            txt.AppendLine(sBody)

            txt.AppendLine("---- ci-Archive Information ----")
            txt.AppendLine(String.Format("Stored in {0} (GUID {1}) at {2}", storageInfo.Name, archiveInfo.myGuid, archiveInfo.ArchiveDate))
            For Each attNames In archiveInfo.AttachmentNames
                txt.AppendLine(String.Format("{0}", attNames))
            Next


            ' Every line break in the combined text becomes <br>, because the stub is sent as
            ' text/html.
            info.Body = String.Format("<font face=Arial size=2>{0}</font>", txt.ToString.Replace(Environment.NewLine, "<br>"))
            info.ContentTransferEncoding = ContentTransferEncoding.Base64

            'Add these last minute.... (although not proper why is it not just read in the msg?
            If info.Headers(Independentsoft.Email.Mime.StandardHeader.To) Is Nothing Then info.Headers.Add(New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.To, archiveInfo.ToHeader))
            If info.Headers(Independentsoft.Email.Mime.StandardHeader.Cc) Is Nothing Then info.Headers.Add(New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.Cc, archiveInfo.CcHeader))
            info.Subject = archiveInfo.Subject
            info.From = New Independentsoft.Email.Mime.Mailbox(archiveInfo.SenderEmailAddress, archiveInfo.SenderName)
            If archiveInfo.RecievedDate = New DateTime() Then
                Dim dt As DateTime = archiveInfo.MailDate
            End If
            info.Headers.Add(New Independentsoft.Email.Mime.Header("Priority", "non-urgent"))
            info.Headers.Add(New Independentsoft.Email.Mime.Header("Importance", "low"))
            info.Date = archiveInfo.MailDate
            info.ContentType = New Independentsoft.Email.Mime.ContentType("text", "html", Text.Encoding.UTF8.WebName)

            ' The stub is serialized to MIME bytes and decoded as UTF-8, matching the charset
            ' declared in the content type above.
            Dim msgCopy As New Independentsoft.Exchange.Message(New Independentsoft.Exchange.MimeContent(Text.Encoding.UTF8.GetString(info.GetBytes)))

            Dim propertyArchiveID = New ExtendedProperty(P_ArchiveMessageProperty, String.Format("{0}|{1}", storageInfo.Name, archiveInfo.myGuid))
            msgCopy.ExtendedProperties.Add(propertyArchiveID)

            _ewsService.CreateItem(msgCopy, _folderTable(EnsureFolderExist(archiveMessageFolder & "/" & archiveInfo.Path)).FolderId)
        End Sub


        ''' <summary>
        ''' Sends an HTML message to each address in the array. Nothing is saved here before
        ''' sending.
        ''' </summary>
        Public Sub SendMessage([to] As String(), subject As String, body As String) Implements IMessageReader.SendMessage
            Dim item As New Independentsoft.Exchange.Message

            For Each t In [to]
                item.ToRecipients.Add(New Independentsoft.Exchange.Mailbox(t))
            Next

            item.Body = New Independentsoft.Exchange.Body(body, BodyType.HTML)
            item.Subject = subject

            _ewsService.Send(item)
        End Sub


        Public Sub DeleteFolder(folder As String) Implements IMessageReader.DeleteFolder
            ' Resolving the path creates it if it does not exist, so deleting a missing path first
            ' creates and then deletes it. Only the folder's own cache entry is removed.
            Dim fullFolder = EnsureFolderExist(folder)

            _ewsService.DeleteFolder(_folderTable(fullFolder).FolderId)
            _folderTable.Remove(fullFolder)
        End Sub

        ''' <summary>
        ''' Lists every cached folder as a slash-prefixed path. The root appears as "/".
        ''' </summary>
        Public Function ListFolders() As List(Of String) Implements IMessageReader.ListFolders
            Dim folders As New List(Of String)

            For Each item In _folderTable
                folders.Add(GetFolderName(item.Value.FolderId))
            Next

            Return folders
        End Function

        Shared Function IsMessageId(messageID As String) As Boolean
            ' True when the text contains an angle-bracketed value with an "@", anywhere in the
            ' string: "<a@b>" matches, but "a@b" does not.
            Return Text.RegularExpressions.Regex.Match(messageID, "<.+?@(.*)>", Text.RegularExpressions.RegexOptions.Compiled Or Text.RegularExpressions.RegexOptions.Singleline).Success
        End Function

        ''' <summary>
        ''' The leading slash is removed from each listed folder before a case-insensitive compare,
        ''' so path is given without it. Once a folder matches, the result depends only on whether
        ''' the item id can be fetched; a fetch error counts as not existing.
        ''' </summary>
        Public Overridable Function Exist(entryId As String, path As String) As Boolean Implements IMessageReader.Exist
            For Each pth In ListFolders()
                If Not String.IsNullOrEmpty(pth) AndAlso
                            String.Compare(pth.Substring(1), path, True) = 0 Then

                    Try
                        Return _ewsService.GetItem(entryId) IsNot Nothing
                    Catch ex As Exception
                        Return False
                    End Try

                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Formats each mailbox as "\"Name\" &lt;addr&gt;; ", or "&lt;addr&gt;; " when the name is
        ''' empty, so a non-empty result always ends with "; ". A null list gives an empty string.
        ''' </summary>
        Public Shared Function GetRecipientString(recipients As IList(Of Independentsoft.Exchange.Mailbox)) As String
            Dim ret As String = String.Empty

            If recipients Is Nothing Then
                Return ret
            End If

            For Each mailbox In recipients
                If Not String.IsNullOrEmpty(mailbox.Name) Then
                    ret &= String.Format("""{0}"" <{1}>; ", mailbox.Name, mailbox.EmailAddress)
                Else
                    ret &= String.Format("<{1}>; ", mailbox.Name, mailbox.EmailAddress)
                End If
            Next

            Return ret
        End Function

        Protected _messageIdCache As Dictionary(Of String, String)
        ''' <summary>
        ''' Maps Message-ID to EntryId for every message found by a date-range search on
        ''' LastModified from MinValue to MaxValue, which covers all dates. When a Message-ID
        ''' repeats, the first entry found is kept.
        ''' </summary>
        Protected Sub BuildMessageIdCache()
            _messageIdCache = New Dictionary(Of String, String)
            Dim so As New SearchOptions
            so.Mode = SearchOptions.SearchMode.DateRange
            so.FromTime = DateTime.MinValue
            so.ToTime = DateTime.MaxValue
            so.DateProperty = DateProperty.LastModified

            For Each mailMessage In Archiver.FindMessages(Me, so)
                If Not _messageIdCache.ContainsKey(mailMessage.MessageID) Then
                    _messageIdCache.Add(mailMessage.MessageID, mailMessage.EntryId)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Collects the items matching all restrictions (combined with And) across the given
        ''' folders; an empty restriction list searches without a filter. If the combined call
        ''' fails, each folder is searched separately and its items are kept, and each folder that
        ''' still fails is logged by name.
        ''' </summary>
        Protected Function FindItems(collFolder As IList(Of FolderId), restrictions As IList(Of Restriction)) As List(Of Item)
            Dim items = New List(Of Item)()

            Dim response As IList(Of FindItemResponse) = Nothing

            Dim rFIC As Restriction = New [And](restrictions)

            Try
                If restrictions.Count = 0 Then
                    response = _ewsService.FindItem(collFolder)
                Else
                    response = _ewsService.FindItem(collFolder, rFIC)
                End If

                For Each r In response
                    For Each item In r.Items
                        items.Add(item)
                    Next
                Next
            Catch ex As Exception
                Dim failedFolders As New Dictionary(Of String, Exception)
                For Each folderId In collFolder
                    Dim fids As New List(Of FolderId)
                    fids.Add(folderId)
                    Try
                        If restrictions.Count = 0 Then
                            response = _ewsService.FindItem(fids)
                        Else
                            response = _ewsService.FindItem(fids, rFIC)
                        End If

                        For Each r In response
                            For Each item In r.Items
                                items.Add(item)
                            Next
                        Next
                    Catch exFolder As Exception
                        failedFolders.Add(GetFolderName(folderId), exFolder)
                    End Try
                Next

                For Each fld In failedFolders
                    Log.Warning(ex, "Failed to search folder {0}", fld.Key)
                Next
            End Try

            Return items
        End Function

        Protected Function GetMessageByMessageId(messageId As String) As List(Of Independentsoft.Exchange.Message)
            Dim messages As New List(Of Independentsoft.Exchange.Message)


            ' The cache is built lazily on first use. If building fails, it stays Nothing and the
            ' build is tried again on the next call.
            If _messageIdCache Is Nothing Then
                Try
                    BuildMessageIdCache()
                Catch ex As Exception
                    _messageIdCache = Nothing
                End Try
            End If

            ' A cache hit costs one GetMessage by entry id. A miss searches every cached folder
            ' for an equal InternetMessageId and fetches each match.
            If _messageIdCache IsNot Nothing AndAlso _messageIdCache.ContainsKey(messageId) Then
                If _messageIdCache.ContainsKey(messageId) Then
                    messages.Add(_ewsService.GetMessage(_messageIdCache(messageId)))
                End If
            Else

                Dim restrictions = New List(Of Restriction)()
                restrictions.Add(New IsEqualTo(MessagePropertyPath.InternetMessageId, messageId))
                Dim folders = New List(Of FolderId)()
                For Each folder In _folderTable
                    folders.Add(folder.Value.FolderId)
                Next

                For Each item In FindItems(folders, restrictions)
                    messages.Add(_ewsService.GetMessage(item.ItemId))
                Next
            End If

            Return messages
        End Function

        ''' <summary>
        ''' Finds the first message in any cached folder with info's Message-ID and, when set, the
        ''' same subject, and returns it fully fetched. Returns Nothing when nothing matches.
        ''' </summary>
        Private Function ReReadItem(info As MessageInfo) As Item

            Dim restrictions = New List(Of Restriction)()
            restrictions.Add(New IsEqualTo(MessagePropertyPath.InternetMessageId, info.MessageID))

            If Not String.IsNullOrEmpty(info.Subject) Then
                restrictions.Add(New IsEqualTo(ItemPropertyPath.Subject, info.Subject))
            End If

            Dim folders = New List(Of FolderId)()
            For Each folder In _folderTable
                folders.Add(folder.Value.FolderId)
            Next

            For Each item In FindItems(folders, restrictions)
                Return _ewsService.GetMessage(item.ItemId)
            Next

            Return Nothing
        End Function

    End Class


End Namespace
