' Reads messages from an IMAP mailbox through the EAGetMail client so they can be archived, listed
' and deleted, and decodes encoded-word mail headers. Open must run first: it builds the shared
' MailServer settings and walks the server's folder tree into _foldersTable, and every later call
' looks folders up there. FindMessages hands back a lazy sequence whose enumerator runs a
' BackgroundWorker on its own connection. That worker fetches only headers and queues one
' MessageInfo per message while the caller's MoveNext drains the queue. ReadMessage then downloads
' the full MIME message on a second connection, using the MailInfo stored in each MessageInfo's
' Properties, while DeleteMessage only queues and Close performs the deletions on a third
' connection and expunges them.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports GALVENO.Archive.DB.Mailbox
Imports GALVENO.Archive.DB.Master
Imports EAGetMail
Imports Independentsoft.Email.Mime
Imports Utils

Namespace MessageReaders
    ''' <summary>
    ''' The reader keeps its IMAP connections apart: each search enumerator owns one, ReadMessage
    ''' uses _readClient and deferred deletions use _deleteClient, so each has its own selected
    ''' folder and a running search does not move the folder used for reading or deleting.
    ''' </summary>
    Public Class ImapMessageReader
        Implements IMessageReader


#Region "Private Class"
        ''' <summary>
        ''' Each GetEnumerator call builds a fresh enumerator and starts its background search at
        ''' once, so enumerating the same result twice runs two independent searches, each
        ''' connecting on its own.
        ''' </summary>
        Private Class AsyncFinder
            Implements IEnumerable(Of MessageInfo)

            Public Property MessageReader As ImapMessageReader

            Public Property SearchOptions As SearchOptions

            Public Function GetEnumerator() As IEnumerator(Of MessageInfo) Implements IEnumerable(Of MessageInfo).GetEnumerator
                Dim enumerator As New AsyncFinderEnumerator With {.SearchOptions = Me.SearchOptions, .MessageReader = MessageReader}
                enumerator.Start()

                Return enumerator
            End Function

            ''' <summary>
            ''' The non-generic path starts a search the same way as the generic one, for callers
            ''' that enumerate without the type argument.
            ''' </summary>
            Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Dim enumerator As New AsyncFinderEnumerator With {.SearchOptions = Me.SearchOptions, .MessageReader = MessageReader}
                enumerator.Start()

                Return enumerator
            End Function
        End Class

        ''' <summary>
        ''' Producer and consumer meet here: DoWork on the worker thread enqueues MessageInfo items
        ''' into _items, MoveNext on the caller's thread dequeues them, and both lock the _worker
        ''' object around the queue. For Each disposes the enumerator when the loop ends or exits
        ''' early, which cancels the worker and closes the connection.
        ''' </summary>
        Private Class AsyncFinderEnumerator
            Implements IEnumerator(Of MessageInfo)

            ''' <summary>
            ''' Filled from RunWorkerCompleted when DoWork threw, so MoveNext can rethrow the
            ''' failure on the caller's thread.
            ''' </summary>
            Dim _error As Exception = Nothing
            ''' <summary>
            ''' Set only after the worker has finished; MoveNext keeps waiting until this is True so
            ''' it never reports the end while DoWork can still add items.
            ''' </summary>
            Dim _completed As Boolean = False
            ''' <summary>
            ''' Declared WithEvents so the Handles clauses below bind DoWork and RunWorkerCompleted;
            ''' cancellation support lets Dispose stop a running search.
            ''' </summary>
            WithEvents _worker As New System.ComponentModel.BackgroundWorker With {
                    .WorkerSupportsCancellation = True
                    }
            Dim _current As MessageInfo = Nothing
            Dim _items As New Generic.Queue(Of MessageInfo)
            Dim _totalItems As Integer = 0
            ''' <summary>
            ''' The client is created with the enumerator but connected only inside DoWork; after a
            ''' failed message it is closed and set to Nothing, and the next message or folder
            ''' creates and connects a new one.
            ''' </summary>
            Dim _client As MailClient = GetImapClient()

            Public ReadOnly Property IsBusy
                Get
                    Return _worker.IsBusy
                End Get
            End Property

            ''' <summary>
            ''' Does nothing while the worker is already running, so a second Start on the same
            ''' enumerator does not launch a second search; the flags are cleared before launching
            ''' so MoveNext waits for the new run.
            ''' </summary>
            Public Sub Start()
                If _worker.IsBusy = False Then
                    _error = Nothing
                    _completed = False
                    _worker.RunWorkerAsync()
                End If
            End Sub

            Public Property MessageReader As ImapMessageReader
            Public Property SearchOptions As SearchOptions

            Public ReadOnly Property Current As MessageInfo Implements IEnumerator(Of MessageInfo).Current
                Get
                    Return _current
                End Get
            End Property

            Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
                Get
                    Return _current
                End Get
            End Property

            ''' <summary>
            ''' Waits in 100 ms steps while the queue is empty and the worker has not finished. With
            ''' 3 items queued and the worker still busy it returns at once with the first item;
            ''' with the worker completed and nothing queued it returns False. The error check comes
            ''' first, so after a failed search MoveNext throws even if items are still waiting in
            ''' the queue.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Do While (_worker.IsBusy OrElse Not _completed) AndAlso _items.Count = 0
                    Threading.Thread.Sleep(100)
                Loop

                If _error IsNot Nothing Then
                    Throw _error
                End If

                If _items.Count = 0 Then
                    _current = Nothing
                    Return False
                Else
                    ' Same lock that AddMessageInfo takes while enqueueing, so the Queue is never
                    ' read and written at once.
                    SyncLock _worker
                        _current = _items.Dequeue()
                        Return True
                    End SyncLock
                End If
            End Function

            ''' <summary>
            ''' A fresh search comes from enumerating the AsyncFinder again, which builds a new
            ''' enumerator.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                Throw New NotSupportedException
            End Sub

            Public Property ClassesToHandle As System.Collections.Generic.List(Of String)

            ''' <summary>
            ''' Hashes subject, date, sender and recipients, so the same message gets the same id on
            ''' every run. Different messages with all four fields equal collide. The result is
            ''' "&lt;GALVENO-Archive-" plus 32 uppercase hex digits (16 MD5 bytes with the dashes
            ''' removed), then "@" and the domain, then "&gt;".
            ''' </summary>
            Public Function GenerateMessageId(ByVal mail As Message) As String
                Dim item As New StringBuilder
                ' Formatting with {0} turns a missing field into empty text, so a message lacking
                ' some of these fields still hashes, only on fewer characters.
                item.AppendFormat("{0}", mail.Subject)
                item.AppendFormat("{0}", mail.Date)
                item.AppendFormat("{0}", mail.From)
                item.AppendFormat("{0}", mail.To)

                Dim md5 As New MD5CryptoServiceProvider
                Dim domain As String = "mail.example"
                If mail.From IsNot Nothing AndAlso mail.From.EmailAddress IsNot Nothing Then
                    domain = mail.From.EmailAddress.Substring(mail.From.EmailAddress.IndexOf("@") + 1)
                Else
                    domain = "a"
                End If
                Dim result As String = String.Format("<GALVENO-Archive-{0}@{1}>", BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(item.ToString()))).Replace("-", ""), domain)

                Return result
            End Function

            ''' <summary>
            ''' Fetches only the header bytes for one message through the enumerator's _client and
            ''' parses them with the Independentsoft MIME Message class. Returns Nothing to make
            ''' AddMessageInfo skip the message, either in address-list mode when the id is not
            ''' listed or when there is no From header. Exceptions reach the caller unchanged.
            ''' </summary>
            Private Function BuildMessageInfo(info As MailInfo, folder As Imap4Folder, client As MailClient) As MessageInfo
                Dim item As New MessageInfo
                Try
                    Dim msgHeader As Byte() = _client.GetMailHeader(info)
                    Dim strHeader As String = System.Text.Encoding.ASCII.GetString(msgHeader)
                    Dim headers As New Independentsoft.Email.Mime.Message(msgHeader)

                    item.MessageID = headers.MessageID
                    ' A message without a Message-ID header gets the hashed id from
                    ' GenerateMessageId, so repeated searches give it the same id.
                    If String.IsNullOrEmpty(item.MessageID) Then
                        item.MessageID = GenerateMessageId(headers)
                        MessageReader.Logger.Verbose("Mail has no Message id. New message id generated:{0}", item.MessageID)
                    End If

                    item.Path = folder.FullPath
                    ' EntryId and Address are both the message id, so the address-list filter
                    ' below matches on message ids.
                    item.EntryId = item.MessageID
                    item.Address = item.MessageID

                    ' The read flag comes from the server's listing, not from the headers.
                    item.Unread = Not info.Read

                    ' The id test runs before the From check, so a message outside the list is
                    ' skipped even when its headers are complete.
                    If SearchOptions.Mode = GALVENO.Archive.MessageReaders.SearchOptions.SearchMode.AddressList AndAlso SearchOptions.AddressList.Contains(item.Address) = False Then
                        Return Nothing
                    End If

                    If headers.From Is Nothing Then
                        Return Nothing
                    End If

                    item.SenderEmailAddress = headers.From.EmailAddress
                    item.SenderName = headers.From.Name

                    item.ToHeader = ImapMessageReader.GetHeaderSafe(headers, StandardHeader.To)
                    item.CcHeader = ImapMessageReader.GetHeaderSafe(headers, StandardHeader.Cc)
                    item.Subject = headers.Subject
                    ' The Date header fills received, sent and last-modified alike; no server
                    ' arrival time is read.
                    item.DateRecieved = headers.Date
                    item.DateSent = headers.Date
                    item.MessageClass = "ipm.note"
                    item.LastModified = headers.Date

                    ' ReadMessage and DeleteMessageProc find the message on the server through
                    ' this stored MailInfo, so a MessageInfo handed to them must come from a
                    ' search made here.
                    item.Properties.Add("mailinfo", info)

                    item.Properties.Add("headers", headers)
                Catch ex As Exception
                    Throw
                End Try

                Return item
            End Function

            ''' <summary>
            ''' Builds the MessageInfo and, unless it was skipped, queues it under the lock on
            ''' _worker. FindMessagesCounter lives on the reader and grows across every search, so
            ''' the memory flush runs at each 500th message overall, for example after 500, 1000 and
            ''' 1500.
            ''' </summary>
            Private Sub AddMessageInfo(ByVal item As MailInfo, folder As Imap4Folder)
                Dim msgInfo As MessageInfo = Nothing
                Try
                    msgInfo = BuildMessageInfo(item, folder, _client)

                    If Not msgInfo Is Nothing Then
                        SyncLock _worker
                            _totalItems += 1
                            _items.Enqueue(msgInfo)
                            MessageReader.FindMessagesCounter += 1
                            If MessageReader.FindMessagesCounter Mod 500 = 0 Then
                                Utils.MemoryManagement.FlushMemory()
                            End If
                        End SyncLock
                    End If
                Catch ex As EAGetMail.MailServerException
                    ' The server reports this when a listed message was deleted before its header
                    ' was fetched; that message is skipped silently and the search goes on. Every
                    ' other failure is logged and rethrown, so DoWork's per-message handler drops
                    ' the connection.
                    If ex.Message.Contains("The specified message uid is invalid") Then
                        ' we have got next mail previous was deleted
                    Else
                        ' When building failed msgInfo is still Nothing, so the log names the
                        ' message by its UIDL instead of its subject.
                        MessageReader.Logger.Error(ex, "Failed to read message info from folder {1}. message Subject:{0}", If(msgInfo Is Nothing, "UIDL:" & item.UIDL, msgInfo.Subject), folder.FullPath)
                        Throw
                    End If
                Catch ex As Exception
                    MessageReader.Logger.Error(ex, "Failed to read message info from folder {1}. message Subject:{0}", If(msgInfo Is Nothing, "UIDL:" & item.UIDL, msgInfo.Subject), folder.FullPath)
                    Throw
                End Try
            End Sub

            Private _fetchedMails As New System.Collections.Generic.Dictionary(Of String, Integer)

            ''' <summary>
            ''' Runs on the worker thread. In date-range mode it walks every selectable folder found
            ''' by Open, lists its messages and queues them one at a time. A failed message costs
            ''' the connection, which is rebuilt for the next message; a failed folder is logged and
            ''' the next folder follows. A failure outside these handlers, such as the first
            ''' Connect, ends DoWork and reaches RunWorkerCompleted as e.Error, and any mode other
            ''' than date range queues nothing.
            ''' </summary>
            Private Sub _worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _worker.DoWork
                _fetchedMails.Clear()
                MessageReader.Logger.Verbose("Async search start")

                _client.Connect(MessageReader._mailServer)

                If SearchOptions.Mode = GALVENO.Archive.MessageReaders.SearchOptions.SearchMode.DateRange Then
                    ' The full range MinValue to MaxValue needs no server-side search, so every
                    ' message in each folder is listed with GetMailInfos.
                    If SearchOptions.FromTime = Date.MinValue AndAlso SearchOptions.ToTime = Date.MaxValue Then
                        For Each folder In MessageReader._foldersTable
                            If _worker.CancellationPending Then
                                Exit For
                            End If
                            Try
                                MessageReader.Logger.Verbose("Searching folder {0}", folder.Value.FullPath)

                                ' A failed last message of the previous folder left no connection.
                                If _client Is Nothing Then
                                    _client = ImapMessageReader.GetImapClient()
                                    _client.Connect(MessageReader._mailServer)
                                End If
                                _client.SelectFolder(folder.Value)

                                Dim messages As MailInfo() = _client.GetMailInfos()
                                MessageReader.Logger.Verbose("Found {0} items", messages.Length)
                                For Each item In messages
                                    Try
                                        ' A failed earlier message in this folder left _client as
                                        ' Nothing; the new connection must select the folder again
                                        ' before headers can be fetched from it.
                                        If _client Is Nothing Then
                                            _client = ImapMessageReader.GetImapClient()
                                            _client.Connect(MessageReader._mailServer)
                                            _client.SelectFolder(folder.Value)
                                        End If

                                        ' While more than 200 items wait unread the worker sleeps
                                        ' a second at a time, so a slow consumer holds the queue
                                        ' near 201 items. Cancellation breaks the wait.
                                        Do While Not _worker.CancellationPending AndAlso _items.Count > 200
                                            Threading.Thread.Sleep(1000)
                                        Loop

                                        ' Exit For leaves only the message loop; the folder loop
                                        ' sees the pending cancellation at its next pass and stops
                                        ' too.
                                        If _worker.CancellationPending Then
                                            Exit For
                                        End If

                                        AddMessageInfo(item, folder.Value)
                                    Catch ex As Exception
                                        ' After an error the connection state is unknown, so it is
                                        ' closed and dropped; the exception is logged and not
                                        ' rethrown, so one bad message does not end the folder.
                                        If _client IsNot Nothing Then
                                            _client.Close()
                                            _client = Nothing
                                        End If
                                        MessageReader.Logger.Error(ex, "Problem on message.")
                                    End Try
                                Next
                            Catch ex As Exception
                                ' Errors from selecting or listing the folder land here; messages
                                ' already queued from it stay queued.
                                MessageReader.Logger.Error(ex, "Problem on folder {0}. Goto next folder", folder.Key)
                            End Try
                        Next
                    Else
                        'Search Criteria ( ALL / ANSWERED / BCC /BEFORE /BODY /CC /DELETED /DRAFT /FLAGGED /FROM /HEADER /KEYWORD /LARGER /NEW /NOT  /OLD  /ON   /OR   /RECENT /SEEN /SENTBEFORE /SENTON / SENTSINCE / SINCE / SMALLER / SUBJECT / TEXT / TO / UID / UNANSWERED / UNDELETED /UNDRAFT /UNFLAGGED / UNKEYWORD / UNSEEN)
                        Dim query As String = "ALL"
                        ' SINCE is added only for years after 1990, so Date.MinValue or any
                        ' earlier start means no lower bound.
                        If SearchOptions.FromTime.Year > 1990 Then
                            ' The date is converted to UTC and written as day, three-letter
                            ' English month and four-digit year, the form IMAP SEARCH dates take;
                            ' the server compares whole days, so the time of day is dropped.
                            query &= String.Format(" SINCE {0}", SearchOptions.FromTime.ToUniversalTime().ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        ' BEFORE is added only when ToTime falls before next year: in year N an
                        ' end time in N or earlier adds it, while an end time in N+1 or
                        ' Date.MaxValue leaves the upper bound open. IMAP BEFORE matches days
                        ' strictly earlier than the given one, so messages on the ToTime day
                        ' itself are not found.
                        If SearchOptions.ToTime.Year < Date.Now.Year + 1 Then
                            query &= String.Format(" BEFORE {0}", SearchOptions.ToTime.ToUniversalTime().ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        For Each folder In MessageReader._foldersTable
                            If _worker.CancellationPending Then
                                Exit For
                            End If
                            Try
                                MessageReader.Logger.Verbose("Searching folder {0}", folder.Value.FullPath)

                                ' A failed last message of the previous folder left no connection.
                                If _client Is Nothing Then
                                    _client = ImapMessageReader.GetImapClient()
                                    _client.Connect(MessageReader._mailServer)
                                End If
                                _client.SelectFolder(folder.Value)

                                ' Only messages matching the query are returned; the per-message
                                ' handling below is the same as in the full-range branch.
                                Dim messages As MailInfo() = _client.SearchMail(query)
                                MessageReader.Logger.Verbose("Found {0} items", messages.Length)

                                _client.SelectFolder(folder.Value)
                                For Each item In messages
                                    Try
                                        If _client Is Nothing Then
                                            _client = ImapMessageReader.GetImapClient()
                                            _client.Connect(MessageReader._mailServer)
                                            _client.SelectFolder(folder.Value)
                                        End If

                                        Do While Not _worker.CancellationPending AndAlso _items.Count > 200
                                            Threading.Thread.Sleep(1000)
                                        Loop

                                        If _worker.CancellationPending Then
                                            Exit For
                                        End If

                                        AddMessageInfo(item, folder.Value)
                                    Catch ex As Exception
                                        If _client IsNot Nothing Then
                                            _client.Close()
                                            _client = Nothing
                                        End If
                                        MessageReader.Logger.Error(ex, "Problem on message.")
                                    End Try
                                Next
                            Catch ex As Exception
                                MessageReader.Logger.Error(ex, "Problem on folder {0}. Goto next folder", folder.Key)
                            End Try
                        Next
                    End If
                ElseIf SearchOptions.Mode = GALVENO.Archive.MessageReaders.SearchOptions.SearchMode.AddressList Then
                    ' Address-list searches end here without queueing; RunWorkerCompleted still
                    ' runs, so MoveNext returns False on its first call.
                    MessageReader.Logger.Warning("IMAP search by address list is not supported for now")
                    Exit Sub
                End If

                MessageReader.Logger.Verbose("Async search successfully end")
                ' _totalItems counts only the messages this enumerator queued, not the reader-wide
                ' FindMessagesCounter.
                MessageReader.Logger.Info("Found {0} messages to process", _totalItems)
            End Sub

            ''' <summary>
            ''' _error is stored before _completed is set, so once MoveNext sees the search as
            ''' finished it also sees any failure. IsSearching on the reader is cleared whether the
            ''' search succeeded or not.
            ''' </summary>
            Private Sub _worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _worker.RunWorkerCompleted
                MessageReader.IsSearching = False
                If e.Error IsNot Nothing Then
                    _error = e.Error
                    Log.Error(e.Error, "Failed to find messages")
                    MessageReader.Logger.Error(e.Error, "Failed to find messages")
                End If
                _completed = True
            End Sub

#Region "IDisposable Support"
            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        If _worker.IsBusy Then
                            _worker.CancelAsync()
                            Do While _worker.IsBusy
                                Threading.Thread.Sleep(100)
                            Loop
                        End If
                        _worker.Dispose()
                        If _client IsNot Nothing Then _client.Close()

                    End If
                End If
                ' The flag is set for finalizer calls too, so a later Dispose(True) does nothing.
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region
        End Class
#End Region
        ''' <summary>
        ''' Cleared by a finishing search worker through RunWorkerCompleted.
        ''' </summary>
        Private _IsSearching As Object
        Private _ArchiveOptions As ArchiveOptions
        Private _Logger As ILog

        Public Property IsSearching As Object
            Get
                Return _IsSearching
            End Get
            Set(value As Object)
                _IsSearching = value
            End Set
        End Property

        Public Property ArchiveOptions As ArchiveOptions Implements IMessageReader.ArchiveOptions
            Get
                Return _ArchiveOptions
            End Get
            Set(value As ArchiveOptions)
                _ArchiveOptions = value
            End Set
        End Property

        Public Property Logger As ILog Implements IMessageReader.Logger
            Get
                Return _Logger
            End Get
            Set(value As ILog)
                _Logger = value
            End Set
        End Property

        ''' <summary>
        ''' Shared by every search from this reader; AddMessageInfo uses it to time the memory
        ''' flush.
        ''' </summary>
        Public Property FindMessagesCounter As Integer Implements IMessageReader.FindMessagesCounter

        ''' <summary>
        ''' Fixed capability flags; none depends on the server or the options.
        ''' </summary>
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

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The five special-folder paths below are filled from folder flags by EnumerateFolders
        ''' during Open and stay Nothing when no folder carries the matching flag.
        ''' </summary>
        Protected _deletedFolder As String
        Public ReadOnly Property DeletedFolder As String Implements IMessageReader.DeletedFolder
            Get
                Return _deletedFolder
            End Get
        End Property

        Protected _draftFolder As String
        Public ReadOnly Property DraftFolder As String Implements IMessageReader.DraftFolder
            Get
                Return _draftFolder
            End Get
        End Property

        Protected _inboxFolder As String
        Public ReadOnly Property InboxFolder As String Implements IMessageReader.InboxFolder
            Get
                Return _inboxFolder
            End Get
        End Property

        Protected _junkFolder As String
        Public ReadOnly Property JunkFolder As String Implements IMessageReader.JunkFolder
            Get
                Return _junkFolder
            End Get
        End Property

        Protected _sentFolder As String
        Public ReadOnly Property SentFolder As String Implements IMessageReader.SentFolder
            Get
                Return _sentFolder
            End Get
        End Property

        ''' <summary>
        ''' Open builds the MailServer from Server, Username, Password and UseSSL.
        ''' </summary>
        Private _server As String
        Private _exchangeFolder As String
        Private _virtualFolder As String
        Private _username As String
        Private _password As String
        Private _domain As String
        Private _useSSL As Boolean
        Private _useWIA As Boolean
        Private _useFBA As Boolean
        Private _timeout As Integer

        Public Property Server() As String
            Get
                Return _server
            End Get
            Set(ByVal value As String)
                _server = value
            End Set
        End Property

        Public Property ExchangeFolder() As String
            Get
                Return _exchangeFolder
            End Get
            Set(ByVal value As String)
                _exchangeFolder = value
            End Set
        End Property

        Public Property VirtualFolder As String
            Get
                Return _virtualFolder
            End Get
            Set(value As String)
                _virtualFolder = value
            End Set
        End Property

        Public Property Username() As String
            Get
                Return _username
            End Get
            Set(ByVal value As String)
                _username = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return _password
            End Get
            Set(ByVal value As String)
                _password = value
            End Set
        End Property

        Public Property Domain() As String
            Get
                Return _domain
            End Get
            Set(ByVal value As String)
                _domain = value
            End Set
        End Property

        Public Property UseSSL() As Boolean
            Get
                Return _useSSL
            End Get
            Set(ByVal value As Boolean)
                _useSSL = value
            End Set
        End Property

        Public Property UseWIA() As Boolean
            Get
                Return _useWIA
            End Get
            Set(ByVal value As Boolean)
                _useWIA = value
            End Set
        End Property

        Public Property UseFBA As Boolean
            Get
                Return _useFBA
            End Get
            Set(value As Boolean)
                _useFBA = value
            End Set
        End Property

        Public Property Timeout() As Integer
            Get
                Return _timeout
            End Get
            Set(ByVal value As Integer)
                _timeout = value
            End Set
        End Property

        ''' <summary>
        ''' Built in Open and reused by every connection, including each search enumerator's.
        ''' </summary>
        Private _mailServer As MailServer

        ''' <summary>
        ''' Connected lazily by ReadMessage; dropped after a read failure or in Close.
        ''' </summary>
        Private _readClient As MailClient

        ''' <summary>
        ''' Lets consecutive reads from one folder skip SelectFolder; reset whenever _readClient
        ''' reconnects, since a new connection has no folder selected.
        ''' </summary>
        Private _lastSelectedFolder As Imap4Folder = Nothing

        ''' <summary>
        ''' The delete connection works through the deferred list: _lastDeletePath and _deletedMails
        ''' decide when flagged messages are expunged, and _itemsToDelete holds everything
        ''' DeleteMessage accepted until Close.
        ''' </summary>
        Private _deleteClient As MailClient
        Private _lastDeletePath As String = ""
        Private _deletedMails As Integer = 0
        Private _itemsToDelete As New System.Collections.Generic.List(Of MessageInfo)

        ''' <summary>
        ''' Order matters: the read connection is expunged and closed first, then each queued
        ''' message is deleted, then the delete connection expunges so the flagged messages leave
        ''' the server. A failed single deletion is logged inside DeleteMessageProc and does not
        ''' stop the rest.
        ''' </summary>
        Public Sub Close() Implements IMessageReader.Close
            If _readClient IsNot Nothing Then
                _readClient.Expunge()
                _readClient.Quit()
                _readClient.Close()
                _readClient = Nothing
            End If

            If _itemsToDelete.Count > 0 Then
                Logger.Info("Deleting {0} items", _itemsToDelete.Count)
                For Each item In _itemsToDelete
                    Me.DeleteMessageProc(item)
                Next
            End If

            If _deleteClient IsNot Nothing Then
                _deleteClient.Expunge()
                _deleteClient.Quit()
                _deleteClient.Close()
                _deleteClient = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns empty text rather than Nothing when the header is absent, so To and Cc are never
        ''' Nothing in a MessageInfo.
        ''' </summary>
        Private Shared Function GetHeaderSafe(mail As Message, header As Independentsoft.Email.Mime.StandardHeader) As String
            If mail.Headers(header) IsNot Nothing Then
                Return mail.Headers(header).ToString
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' No connection is made here; the search starts when the result is first enumerated.
        ''' </summary>
        Public Function FindMessages(searchOptions As SearchOptions) As IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages
            Return New AsyncFinder() With {.MessageReader = Me, .SearchOptions = searchOptions}
        End Function

        ''' <summary>
        ''' Unless NoImapLog is set, each client logs to a file in the temp folder named with the
        ''' time to the second and the user name; clients started in the same second share it.
        ''' </summary>
        Public Shared Function GetImapClient() As MailClient
            Dim oClient As New MailClient("YOUR-EAGETMAIL-LICENSE-CODE")
            If Not startMod.NoImapLog Then
                oClient.LogFileName = IO.Path.GetTempPath & "GALVENO-Archive-EAGetMail_" & Format(Now(), "yyyyMMddHHmmss") & "_" & System.Environment.UserName.ToString & ".log"
            End If
            Return oClient
        End Function

        Public Shared Function GetImapMail() As EAGetMail.Mail
            Return New Mail("YOUR-EAGETMAIL-LICENSE-CODE")
        End Function

        Protected _rootPath As String = String.Empty
        ''' <summary>
        ''' Keys are full folder paths of selectable folders only; ReadMessage, DeleteMessageProc
        ''' and ListFolders look folders up here, so Open must have run first. A folder met again
        ''' with a path already in the table goes to _doubleFoldersTable.
        ''' </summary>
        Protected _foldersTable As Generic.Dictionary(Of String, Imap4Folder)
        Protected _doubleFoldersTable As Generic.List(Of Imap4Folder)

        ''' <summary>
        ''' Walks the tree depth-first, visiting a folder before its subfolders. A noselect folder
        ''' is not added to _foldersTable but still has its flags checked and its subfolders walked.
        ''' When several folders carry the same special flag the last one visited wins, and \Spam
        ''' and \Junk both set the junk folder. A folder whose path was already seen skips the flag
        ''' checks, but its subfolders are still walked.
        ''' </summary>
        Private Sub EnumerateFolders(folder As Imap4Folder)
            Logger.Verbose("{0}", folder.FullPath)
            If Not _foldersTable.ContainsKey(folder.FullPath) Then
                ' This flag test ignores case, while the special-folder tests below match case
                ' exactly.
                If Not folder.IMAP4FolderFlags.ToLower().Contains("noselect") Then
                    _foldersTable.Add(folder.FullPath, folder)
                End If

                ' The inbox is recognised by its name, ignoring case, not by a flag.
                If folder.FullPath.ToLower = "inbox" Then
                    _inboxFolder = folder.FullPath
                End If

                If folder.IMAP4FolderFlags.Contains("\Drafts") Then
                    _draftFolder = folder.FullPath
                End If

                If folder.IMAP4FolderFlags.Contains("\Trash") Then
                    _deletedFolder = folder.FullPath
                End If

                If folder.IMAP4FolderFlags.Contains("\Sent") Then
                    _sentFolder = folder.FullPath
                End If

                If folder.IMAP4FolderFlags.Contains("\Spam") Then
                    _junkFolder = folder.FullPath
                End If
                If folder.IMAP4FolderFlags.Contains("\Junk") Then
                    _junkFolder = folder.FullPath
                End If
            Else
                _doubleFoldersTable.Add(folder)
            End If

            folder.SubFolders.ToList.ForEach(
                Sub(f As Imap4Folder)
                    EnumerateFolders(f)
                End Sub)
        End Sub

        ''' <summary>
        ''' Every call rebuilds the MailServer settings and both folder tables, logging in with
        ''' AuthLogin over IMAP4. The connection here only lists folders and is closed in Finally
        ''' even when the listing fails; later calls open their own.
        ''' </summary>
        Public Sub Open() Implements IMessageReader.Open
            _mailServer = New MailServer(Server, Username, Password, UseSSL, ServerAuthType.AuthLogin, ServerProtocol.Imap4)
            Dim oClient As MailClient = GetImapClient()
            Try
                Logger.Info("Opening mailbox {0} at {1}", Username, Server)
                oClient.Connect(_mailServer)
                _foldersTable = New System.Collections.Generic.Dictionary(Of String, Imap4Folder)
                _doubleFoldersTable = New System.Collections.Generic.List(Of Imap4Folder)

                oClient.Imap4Folders.ToList.ForEach(
                    Sub(f As Imap4Folder)
                        EnumerateFolders(f)
                    End Sub)

                Logger.Verbose("Folders list:")
                _foldersTable.ToList.ForEach(
                    Sub(f As KeyValuePair(Of String, Imap4Folder))
                        Logger.Verbose("{0} ({1})", f.Key, f.Value.IMAP4FolderFlags)
                    End Sub
                )

            Finally
                oClient.Close()
            End Try
        End Sub

        Public Sub GetToken(ByVal webCode As String, customerID As String) Implements IMessageReader.GetToken
            'do nothing
        End Sub

        Public Sub RuleWorker() Implements IMessageReader.RuleWorker
            Logger.Info("RuleWork not available in IMAP Message Reader")
        End Sub

        Private Function GetAddressByMessageId(messageId As String) As String
        End Function

        ''' <summary>
        ''' Downloads the whole message for a MessageInfo from FindMessages and saves it to a
        ''' temporary file to count attachments and take the body. It then copies the file's raw
        ''' MIME bytes to the caller's stream and reports Mime. The stream is written from its
        ''' current position and not rewound. On any failure the read connection is dropped so the
        ''' next call reconnects, and the temporary file is deleted either way.
        ''' </summary>
        Public Function ReadMessage(info As MessageInfo, stream As System.IO.Stream) As MessageType Implements IMessageReader.ReadMessage
            If _readClient Is Nothing Then
                _readClient = GetImapClient()
                _readClient.Connect(_mailServer)
                _lastSelectedFolder = Nothing
            End If

            Dim tempFile As String = System.IO.Path.GetTempFileName()
            Dim fs As System.IO.Stream = Nothing
            Try
                ' info.Path must be a key of _foldersTable, as BuildMessageInfo sets it from the
                ' folder's FullPath; the folder is reselected only when it differs from the last
                ' one read.
                If _lastSelectedFolder Is Nothing OrElse _foldersTable(info.Path) IsNot _lastSelectedFolder Then
                    _readClient.SelectFolder(_foldersTable(info.Path))
                    _lastSelectedFolder = _foldersTable(info.Path)
                End If

                ' The stored MailInfo identifies the message within the selected folder, so the
                ' folder must be selected before this call.
                Dim mail As Mail = _readClient.GetMail(info.Properties("mailinfo"))
                ' GetTempFileName has already created an empty file under this name, so the save
                ' writes over an existing file.
                mail.SaveAs(tempFile, True)

                info.AttachmentCount = mail.Attachments.Length
                info.AttachmentNames = (From a In mail.Attachments Select a.Name).ToList

                ' The HTML body wins; the plain-text body is taken only when there is no HTML
                ' body, and IsHtmlBody records which one was kept.
                info.Body = mail.HtmlBody
                info.IsHtmlBody = True
                If String.IsNullOrEmpty(info.Body) Then
                    info.Body = mail.TextBody
                    info.IsHtmlBody = False
                End If
                Using tFS As System.IO.FileStream = IO.File.OpenRead(tempFile)
                    Dim bytesRead As Integer
                    Dim buffer(1024) As Byte

                    ' The final Read returns 0, writing nothing, and ends the loop.
                    Do
                        bytesRead = tFS.Read(buffer, 0, buffer.Length)
                        stream.Write(buffer, 0, bytesRead)
                    Loop While bytesRead > 0
                End Using

                Return MessageType.Mime
            Catch ex As Exception
                _readClient.Close()
                _readClient = Nothing
                Throw
            Finally
                If IO.File.Exists(tempFile) Then
                    IO.File.Delete(tempFile)
                End If
                If fs IsNot Nothing Then
                    fs.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Deletion waits for Close, so True only means the item was queued; nothing leaves the
        ''' server before Close runs.
        ''' </summary>
        Public Function DeleteMessage(info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage
            _itemsToDelete.Add(info)
            Return True
        End Function

        Public Function MarkMessageAsDeleted(info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted
        End Function

        ''' <summary>
        ''' Deletes one queued message on _deleteClient and expunges in batches. The first call
        ''' finds _deletedMails at 0 and the path empty, so it only records the path, then connects
        ''' and selects the folder. Later, when the folder changes or after 100, 200 and so on
        ''' deletions, the previous folder is expunged and the message's folder selected. On failure
        ''' it expunges what is flagged, quits, closes and drops the connection, so the next call
        ''' reconnects.
        ''' </summary>
        Private Function DeleteMessageProc(info As MessageInfo) As Boolean
            Try
                If _lastDeletePath <> info.Path OrElse _deletedMails Mod 100 = 0 Then
                    If Not String.IsNullOrEmpty(_lastDeletePath) AndAlso _deleteClient IsNot Nothing Then
                        _deleteClient.Expunge()
                        _deleteClient.SelectFolder(_foldersTable(info.Path))
                    End If
                    _lastDeletePath = info.Path
                End If

                If _deleteClient Is Nothing Then
                    _deleteClient = GetImapClient()
                    _deleteClient.Connect(_mailServer)
                    _deleteClient.SelectFolder(_foldersTable(info.Path))
                    _lastDeletePath = info.Path
                End If

                ' Delete only flags the message; it leaves the mailbox at the next Expunge here or
                ' in Close.
                _deleteClient.Delete(info.Properties("mailinfo"))
                _deletedMails += 1

                Logger.Verbose("Mail {0}\{1} ({2}) successfuly deleted from imap mailbox.", info.Path, info.Subject, info.MessageID)
                Return True
            Catch ex As Exception
                If _deleteClient IsNot Nothing Then
                    Try
                        'Need to perform the purge on the selected folder, which contains any deleted email.
                        _deleteClient.Expunge()
                        _deleteClient.Quit()
                    Catch ex2 As Exception
                        Logger.Error(ex2, "Failed to expurge on delete message {0}\{1} ({2})", info.Path, info.Subject, info.MessageID)
                    End Try
                    _deleteClient.Close()
                End If
                ' The next call sees Nothing and opens a new connection, selecting the current
                ' message's folder.
                _deleteClient = Nothing


                Logger.Error(ex, "Failed to delete message {0}\{1} ({2})", info.Path, info.Subject, info.MessageID)
                Return False
            End Try

        End Function

        Public Sub CreateArchiveCopyMessage(archiveMessageFolder As String, archiveInfo As ArchiveData, message As Message, storageInfo As StoragesData) Implements IMessageReader.CreateArchiveCopyMessage
        End Sub

        ''' <summary>
        ''' Always False; nothing is put back into an IMAP mailbox.
        ''' </summary>
        Public Function RestoreMessage(archiveInfo As ArchiveData, messageStream As System.IO.Stream, messageType As MessageType, overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage
            Return False
        End Function

        Private Function EnsureFolderExist(path As String) As String
        End Function

        Public Sub SendMessage([to]() As String, subject As String, body As String) Implements IMessageReader.SendMessage
        End Sub

        Public Sub DeleteFolder(folder As String) Implements IMessageReader.DeleteFolder
        End Sub


        ''' <summary>
        ''' Returns a new list, so callers can change it without touching _foldersTable; noselect
        ''' folders are not included. Requires Open.
        ''' </summary>
        Public Function ListFolders() As System.Collections.Generic.List(Of String) Implements IMessageReader.ListFolders
            Dim out As New System.Collections.Generic.List(Of String)
            out.AddRange(_foldersTable.Keys)
            Return out
        End Function

        Public Function GetFolderPath(ByVal folderType As FolderType) As String Implements IMessageReader.GetFolderPath
        End Function

        ''' <summary>
        ''' Always False, so callers get no confirmation that a message is still on the server.
        ''' </summary>
        Public Function Exist(entryId As String, path As String) As Boolean Implements IMessageReader.Exist
            Return False
        End Function

        Public Sub FillMessageProperties(info As MessageInfo) Implements IMessageReader.FillMessageProperties
        End Sub


        Public Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId
        End Function

        Public Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId
        End Function

        ''' <summary>
        ''' Decodes MIME encoded words of the form =?charset?B or Q?text?=. It returns Nothing for
        ''' Nothing, and the header unchanged when it has no "=?", no "?=", or its first "?=" comes
        ''' before its first "=?". Otherwise the header is split into word and whitespace tokens and
        ''' each word holding an encoded part is decoded on its own, the charset argument being
        ''' overwritten by each word's charset. An unknown charset name falls back to UTF-8, and a
        ''' word with another encoding letter is kept as it stands.
        ''' </summary>
        Friend Shared Function DecodeHeader(header As String, charset As String) As String
            If (header Is Nothing) Then
                Return Nothing
            End If

            Dim iPosStart As Integer = header.IndexOf("=?")
            If (iPosStart = -1) Then
                Return header
            End If

            Dim iPosEnd As Integer = header.IndexOf("?=")
            If (iPosEnd = -1) Then
                Return header
            End If

            If (iPosEnd < iPosStart) Then
                Return header
            End If

            Dim strs() As String = ImapMessageReader.SplitHeader(header)
            Dim text As String = ""
            Dim iPosTemp As Integer = -1
            Dim separator As String = ""
            Dim lastEncoded As Boolean = False
            For index As Integer = 0 To strs.Length - 1
                ' Double quotes at either end of each token are removed, so a quoted display name
                ' comes back without its quotes.
                strs(index) = strs(index).Trim("""")
                Dim isSeparator As Boolean = strs(index).Trim().Length = 0
                ' isEncoded is taken before decoding, since decoding replaces the token's text.
                Dim isEncoded As Boolean = strs(index).IndexOf("=?") > -1 AndAlso strs(index).IndexOf("?=") > -1

                If (strs(index).IndexOf("=?") > -1 AndAlso strs(index).IndexOf("?=") > -1) Then
                    ' For "=?utf-8?Q?Caf=C3=A9?=": iPosTemp1 is 7 and gives charset "utf-8", the
                    ' letter at 8 is "Q", iPosTemp2 is 9 and the last "?=" is at 19, so
                    ' encodedText is "Caf=C3=A9", which decodes to the bytes 43 61 66 C3 A9, read
                    ' as UTF-8 "Café".
                    Dim iPosTemp1 As Integer = strs(index).IndexOf("?", 2)
                    Dim iPosTemp2 As Integer = strs(index).IndexOf("?", iPosTemp1 + 1)
                    If (Not iPosTemp2 = -1) Then
                        charset = strs(index).Substring(2, iPosTemp1 - 2)

                        Dim cEncoding As String = strs(index).Substring(iPosTemp1 + 1, 1)
                        iPosTemp = strs(index).LastIndexOf("?=")
                        Dim encodedText As String = ""
                        If (iPosTemp > -1) Then
                            encodedText = strs(index).Substring(iPosTemp2 + 1, iPosTemp - iPosTemp2 - 1)
                        Else
                            encodedText = strs(index).Substring(iPosTemp2 + 1, strs(index).Length - iPosTemp2 - 3)
                        End If

                        If (cEncoding = "Q" OrElse cEncoding = "q") Then
                            Dim enc As Encoding = Nothing
                            Try
                                enc = System.Text.Encoding.GetEncoding(charset)
                            Catch
                                enc = System.Text.Encoding.UTF8
                            End Try

                            ' In the Q form an underscore stands for a space, so it is replaced
                            ' before the quoted-printable decoding.
                            Dim strTemp As String = DecodeQuotedPrintable(encodedText.Replace("_", " "), enc)
                            ' Text after the closing "?=" in the same token, such as a trailing
                            ' comma, is appended to the decoded text.
                            If (iPosTemp > -1 AndAlso strs(index).Length > iPosTemp + 2) Then
                                strTemp = (strTemp + strs(index).Substring(iPosTemp + 2))
                            End If

                            strs(index) = strTemp
                        ElseIf (cEncoding = "B" OrElse cEncoding = "b") Then
                            Dim enc As Encoding = Nothing
                            Try
                                enc = Encoding.GetEncoding(charset)
                            Catch
                                enc = Encoding.UTF8
                            End Try

                            Dim strTemp As String = DecodeBase64(encodedText, enc)


                            If (iPosTemp > -1 AndAlso strs(index).Length > iPosTemp + 2) Then
                                strTemp = (strTemp + strs(index).Substring(iPosTemp + 2))
                            End If

                            strs(index) = strTemp
                        End If
                    End If
                End If

                ' Tabs and blank runs become one space, dropped between two encoded words.
                If Not isSeparator Then
                    If separator.Length > 0 AndAlso Not (isEncoded AndAlso lastEncoded) Then
                        text = (text + separator)
                    End If
                    text = (text + strs(index))
                    lastEncoded = isEncoded
                    separator = ""
                ElseIf text.Length > 0 Then
                    separator = " "
                End If
            Next

            Return text
        End Function

        ''' <summary>
        ''' Keep white space, then very easy to implement encoding header
        ''' </summary>
        ''' <param name="header"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function SplitHeader(header As String) As String()
            ' Splits at each space and tab, keeping every separator as its own token and dropping
            ' empty pieces. "a  b" with two spaces gives "a", " ", " ", "b"; "a " gives "a", " ";
            ' a header with neither character comes back as one token.
            Dim index As String = " "
            Dim strVbTab As String = vbTab
            Dim iPos As Integer = header.IndexOf(index)
            Dim iPosTabPos As Integer = header.IndexOf(strVbTab)
            If (iPos = -1 AndAlso iPosTabPos = -1) Then
                Return New String() {header}
            End If

            Dim parts As New ArrayList()
            Dim iPosStart As Integer = 0
            Dim splitTab As Boolean = False
            While (True)
                Dim iPosEnd As Integer = iPos

                ' Whichever separator comes first ends the part; the tab is used when no space
                ' remains or the tab is nearer.
                If (iPos = -1 OrElse (iPosTabPos > -1 AndAlso iPosTabPos < iPos)) Then
                    iPosEnd = iPosTabPos
                    splitTab = True
                Else
                    splitTab = False
                End If

                Dim part As String = header.Substring(iPosStart, iPosEnd - iPosStart)

                If (part.Length > 0) Then
                    parts.Add(part)
                End If

                If (splitTab) Then
                    If (Not part = strVbTab) Then
                        parts.Add(strVbTab)
                    End If
                ElseIf (Not part = index) Then
                    parts.Add(index)
                End If

                ' Stops when the separator just handled is the header's last character, as nothing
                ' follows it.
                If (iPosEnd > header.Length - 2) Then
                    Exit While
                End If

                iPos = header.IndexOf(index, (iPosEnd + 1))
                iPosTabPos = header.IndexOf(strVbTab, (iPosEnd + 1))

                ' With no separator left, the rest of the header becomes the final token.
                If (iPos = -1 AndAlso iPosTabPos = -1) Then
                    part = header.Substring(iPosEnd + 1)
                    If (part.Length > 0) Then
                        parts.Add(part)
                    End If
                    Exit While
                Else
                    iPosStart = iPosEnd + 1
                End If
            End While

            Dim retStrs As String() = New String(parts.Count - 1) {}
            For j As Integer = 0 To parts.Count - 1
                retStrs(j) = parts(j)
            Next

            Return retStrs
        End Function

        ''' <summary>
        ''' The bytes are decoded first and only then read with the word's charset, so a multi-byte
        ''' sequence such as =C3=A9 becomes one character.
        ''' </summary>
        Friend Shared Function DecodeQuotedPrintable(ByVal encodedText As String, enc As Encoding) As String
            Dim datas As Byte() = DecodeQuotedPrintable(encodedText)
            Return enc.GetString(datas, 0, datas.Length)
        End Function

        ''' <summary>
        ''' Tabs and spaces written as =09 and =20 and soft line breaks of "=" plus CRLF are
        ''' resolved as text first, then the rest is decoded byte by byte. Characters outside ASCII
        ''' become "?" in the conversion to bytes, and bytes above 126 are skipped. An "=" followed
        ''' by two hex digits 0-9 or A-F gives one byte; lowercase hex, or an "=" with fewer than
        ''' two characters after it in its chunk, drops the "=" and keeps the following characters.
        ''' Empty input gives an empty array.
        ''' </summary>
        Friend Shared Function DecodeQuotedPrintable(ByVal encodedText As String) As Byte()
            Dim data As Byte() = Nothing

            Try
                encodedText = encodedText.Replace("=09", vbTab)
                encodedText = encodedText.Replace("=20", " ")
                encodedText = encodedText.Replace("=" & vbCrLf, "")

                Dim binaryReceiveBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(encodedText)

                Dim totalLenth As Integer = binaryReceiveBuffer.Length
                ' Decoding never lengthens the text, so a buffer the size of the input is large
                ' enough; only recLength bytes are copied out at the end.
                Dim decodedBuffer As Byte() = New Byte(totalLenth - 1) {}
                Dim recLength As Integer = 0
                Dim CRLF As Integer = 0
                Dim CRLF_END As Integer = 0
                Dim infoBuffer As Byte() = Nothing
                ' The input is processed in chunks that end after each CRLF and at the last byte;
                ' CRLF holds the start of the current chunk and CRLF_END its end.
                For i As Integer = 0 To totalLenth - 1
                    ' Loop to find the CRLF In the encoded text.
                    If (binaryReceiveBuffer(i) = 13) Then
                        If (binaryReceiveBuffer(i + 1) = 10) Then
                            CRLF_END = i + 2
                        End If
                    ElseIf (Not i = totalLenth - 1) Then
                        Continue For
                    Else
                        CRLF_END = binaryReceiveBuffer.Length
                    End If

                    If (CRLF_END > 1) Then
                        infoBuffer = New Byte(CRLF_END - CRLF - 1) {}
                        Array.Copy(binaryReceiveBuffer, CRLF, infoBuffer, 0, (CRLF_END - CRLF))
                        CRLF = CRLF_END
                    Else
                        infoBuffer = New Byte(totalLenth - CRLF - 1) {}
                        Array.Copy(binaryReceiveBuffer, CRLF, infoBuffer, 0, (totalLenth - CRLF))
                        CRLF = binaryReceiveBuffer.Length
                    End If

                    Dim infoTotalLength As Integer = infoBuffer.Length
                    For Index As Integer = 0 To infoTotalLength - 1
                        Dim encodedByte As Byte = infoBuffer(Index)

                        If (encodedByte > 126) Then
                            Continue For
                        End If

                        Dim value As Integer = encodedByte

                        If (value = 61) Then
                            If (Index < infoTotalLength - 2) Then
                                Dim value1 As Integer = infoBuffer(Index + 1)
                                Dim value2 As Integer = infoBuffer(Index + 2)

                                If ((value1 > 47 AndAlso value1 < 58) OrElse (value1 > 64 AndAlso value1 < 71)) AndAlso ((value2 > 47 AndAlso value2 < 58) OrElse (value2 > 64 AndAlso value2 < 71)) Then
                                    Dim outBYTE As Byte = Byte.Parse(Convert.ToString(Chr(value1)) & System.Char.ToString(Chr(value2)), System.Globalization.NumberStyles.HexNumber)

                                    decodedBuffer(recLength) = outBYTE
                                    recLength += 1
                                    ' Changing the For variable carries into the next pass, so the
                                    ' two hex digits just decoded are not read again.
                                    Index += 2
                                End If
                            End If
                        Else
                            decodedBuffer(recLength) = encodedByte
                            recLength += 1
                        End If
                    Next
                Next

                data = New Byte(recLength - 1) {}
                Array.Copy(decodedBuffer, 0, data, 0, recLength)
            Catch ex As Exception
                Throw
            End Try

            Return data
        End Function


        ''' <summary>
        ''' Text that cannot be decoded gives an empty string.
        ''' </summary>
        Friend Shared Function DecodeBase64(ByVal encodedText As String, enc As Encoding) As String
            Dim data As Byte() = DecodeBase64(encodedText)
            Return enc.GetString(data, 0, data.Length)
        End Function

        ''' <summary>
        ''' Line breaks and trailing dots are removed first. If decoding fails, missing padding is
        ''' added and spaces are removed before a second try: "QQ=" has length 3, gains one "=" to
        ''' become "QQ==", and decodes to the single byte 41. If the second try fails too, the
        ''' result is an empty array.
        ''' </summary>
        Friend Shared Function DecodeBase64(ByVal encodedText As String) As Byte()
            encodedText = encodedText.Replace(vbCrLf, String.Empty)
            encodedText = encodedText.TrimEnd("."c)
            Dim data As Byte() = New Byte(-1) {}
            Try
                data = Convert.FromBase64String(encodedText)
            Catch
                If (Not encodedText.EndsWith("==") AndAlso encodedText.EndsWith("=")) Then
                    encodedText = (encodedText & "=")
                ElseIf (Not encodedText.EndsWith("==") AndAlso Not encodedText.EndsWith("=")) Then
                    encodedText = (encodedText & "==")
                End If

                encodedText = encodedText.Replace(" ", String.Empty)
            End Try

            Try
                data = Convert.FromBase64String(encodedText)
            Catch ex As Exception
            End Try

            Return data
        End Function
    End Class
End Namespace
