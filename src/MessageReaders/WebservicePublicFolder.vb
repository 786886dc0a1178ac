' Reads mail and post items from Exchange public folders over Exchange Web Services, through the
' Independentsoft.Exchange library, and turns them into MessageInfo records for archiving. Open
' picks credentials and a service URL, connects, walks the configured public folder path down from
' the public folders root, and fills the shared _folderTable that later lookups rely on, so it
' must run before any search. FindMessages only hands back a lazy enumerable; enumerating it
' starts a BackgroundWorker that resolves the folders from BuildFolderListToSearch, queries each
' one, and queues results that MoveNext drains by polling. GetMessageInfo converts each returned
' item and caches its parent folder in _folderTable.
Imports HtmlAgilityPack

Imports Independentsoft.Exchange
Imports System.Net
Imports System.Threading
Imports System.Security.Authentication

Imports GALVENO.Archive.DB.Master
Imports System.Web
Imports tabFiles = ci.archive.db.files

Namespace MessageReaders

    Public Class WebservicePublicFolder
        Inherits WebserviceMessageReaderBase
        Implements IAsyncMessageReader

        ''' <summary>
        ''' Backing field for IsSearching; the search worker sets it to True when its work starts
        ''' and back to False in its completion handler.
        ''' </summary>
        Private _IsSearching As Boolean

        Private Const _Tls12 As SslProtocols = SslProtocols.Tls12
        Private Const Tls12 As SecurityProtocolType = SecurityProtocolType.Tls12

        Public Property IsSearching As Boolean Implements IAsyncMessageReader.IsSearching
            Get
                Return _IsSearching
            End Get
            Set(value As Boolean)
                _IsSearching = value
            End Set
        End Property

        ''' <summary>
        ''' When set and marked as cloud, Open builds the service URL from the cloud server instead
        ''' of any configured server or autodiscover result.
        ''' </summary>
        Public Property UserPref As UserPreferencesData

        ''' <summary>
        ''' Starts as the public folders root in Open, then is replaced by each folder found while
        ''' walking the configured path, so after Open it holds the deepest folder reached, and the
        ''' folder structure search starts there.
        ''' </summary>
        Private _ewsPublicFolderRoot As Folder

        ''' <summary>
        ''' Nothing is released here; the service object created in Open stays in place until the
        ''' next Open replaces it.
        ''' </summary>
        Public Overrides Sub Close()
        End Sub

        Private _rootFolder As PublicFolderSettings

        ''' <summary>
        ''' Always searched first: BuildFolderListToSearch adds it ahead of Folders and reads its
        ''' Path, so it has to be assigned before a search is enumerated.
        ''' </summary>
        Public Property RootFolder() As PublicFolderSettings
            Get
                Return _rootFolder
            End Get
            Set(ByVal value As PublicFolderSettings)
                _rootFolder = value
            End Set
        End Property

        Private _folders As New List(Of PublicFolderSettings)

        ''' <summary>
        ''' Additional public folders searched after RootFolder; each entry's SubFolders flag
        ''' decides whether folders below its path are searched as well.
        ''' </summary>
        Public Property Folders() As List(Of PublicFolderSettings)
            Get
                Return _folders
            End Get
            Set(ByVal value As List(Of PublicFolderSettings))
                _folders = value
            End Set
        End Property

        ''' <summary>
        ''' No server work happens here; the search starts only when the result is enumerated, and
        ''' every GetEnumerator call starts a separate background search, so enumerating the result
        ''' twice queries the server twice.
        ''' </summary>
        Public Overrides Function FindMessages(searchOptions As SearchOptions) As IEnumerable(Of MessageInfo)
            Return New AsyncFinder() With {.MessageReader = Me, .SearchOptions = searchOptions}
        End Function

        ''' <summary>
        ''' Enumerable wrapper that keeps the reader and options until enumeration; both
        ''' GetEnumerator variants create and start a fresh enumerator.
        ''' </summary>
        Private Class AsyncFinder
            Implements IEnumerable(Of MessageInfo)

            Public Property MessageReader As WebservicePublicFolder
            Public Property SearchOptions As SearchOptions

            Public Function GetEnumerator() As IEnumerator(Of MessageInfo) Implements IEnumerable(Of MessageInfo).GetEnumerator
                Dim e As New AsyncFinderEnumerator() With {.SearchOptions = Me.SearchOptions, .MessageReader = MessageReader}
                e.Start()
                Return e
            End Function

            Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Dim e As New AsyncFinderEnumerator() With {.SearchOptions = Me.SearchOptions, .MessageReader = MessageReader}
                e.Start()
                Return e
            End Function
        End Class

        ''' <summary>
        ''' Producer and consumer over one queue: the worker thread enqueues MessageInfo objects
        ''' while holding the lock on _worker, and MoveNext on the caller's thread dequeues them
        ''' under the same lock, so results can be consumed while later folders are still being
        ''' searched.
        ''' </summary>
        Private Class AsyncFinderEnumerator
            Implements IEnumerator(Of MessageInfo)

            ''' <summary>
            ''' Written by the worker when DoWork fails, or by the completion handler; MoveNext
            ''' rethrows it on the consumer's thread.
            ''' </summary>
            Private _error As Exception = Nothing
            Private WithEvents _worker As New System.ComponentModel.BackgroundWorker() With {.WorkerSupportsCancellation = True}
            Private _current As MessageInfo = Nothing
            Private _items As New Queue(Of MessageInfo)
            ''' <summary>
            ''' Counts every item ever queued, unlike _items.Count, which drops as MoveNext consumes
            ''' items.
            ''' </summary>
            Private _totalItems As Integer = 0

            Public ReadOnly Property IsBusy
                Get
                    Return _worker.IsBusy
                End Get
            End Property

            Public Property MessageReader As WebservicePublicFolder
            Public Property SearchOptions As SearchOptions

            ''' <summary>
            ''' The busy check keeps a second call from starting the worker again while it runs; a
            ''' stale error is cleared before the run begins.
            ''' </summary>
            Public Sub Start()
                If Not _worker.IsBusy Then
                    _error = Nothing
                    _worker.RunWorkerAsync()
                End If
            End Sub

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
            ''' Blocks in 100 ms steps until the worker has queued an item or has stopped. Example:
            ''' the worker queues two items and finishes, so three calls return True, True, then
            ''' False. A stored error is checked before dequeuing, so if the worker failed after
            ''' queueing items, the next call throws even though items are still waiting.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                While _worker.IsBusy AndAlso _items.Count = 0
                    Thread.Sleep(100)
                End While

                If _error IsNot Nothing Then
                    Throw _error
                End If

                If _items.Count = 0 Then
                    _current = Nothing
                    Return False
                Else
                    SyncLock _worker
                        _current = _items.Dequeue()
                        Return True
                    End SyncLock
                End If
            End Function

            ''' <summary>
            ''' An enumerator cannot be rewound; calling GetEnumerator on the AsyncFinder again
            ''' starts a new background search instead.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                Throw New NotSupportedException()
            End Sub

            ''' <summary>
            ''' Raised after DoWork ends, whether it finished normally, returned on cancellation or
            ''' threw; e.Error carries the exception DoWork rethrew, and it is logged both to the
            ''' shared Log and to the reader's Logger.
            ''' </summary>
            Private Sub _worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _worker.RunWorkerCompleted
                MessageReader.IsSearching = False

                If e.Error IsNot Nothing Then
                    _error = e.Error

                    Log.Error(e.Error, "Failed to find messages")

                    MessageReader.Logger.Error(e.Error, "Failed to find messages")
                End If
            End Sub

            ''' <summary>
            ''' Runs on the worker thread and searches one folder at a time in list order;
            ''' cancellation is checked only between folders here, and inside FindMessagesInFolder.
            ''' </summary>
            Private Sub _worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _worker.DoWork
                MessageReader.IsSearching = True

                MessageReader.Logger.Verbose("Async search start")

                Try
                    For Each fol In MessageReader.BuildFolderListToSearch()
                        If _worker.CancellationPending Then Return

                        Log.Info("Search folder {0}", MessageReader.GetFolderName(MessageReader.GetFolderPath(fol)))

                        FindMessagesInFolder(fol.FolderId, SearchOptions)
                    Next
                Catch ex As Exception
                    ' Stored before rethrowing so MoveNext can see the failure even before the
                    ' completion event has been raised.
                    _error = ex
                    Throw
                End Try
            End Sub

            ''' <summary>
            ''' Builds one AND filter from the date bounds and the archive markers, runs a single
            ''' FindItem on the folder and queues each convertible item. Any exception is logged and
            ''' swallowed here, so a failing folder does not stop the remaining folders and does not
            ''' reach MoveNext.
            ''' </summary>
            Private Sub FindMessagesInFolder(folderId As FolderId, searchOptions As SearchOptions)
                Try
                    Log.Info("FindMessagesInFolder 1")

                    Dim restrictions As New List(Of Restriction)

                    ' Last-modified time is the default when the options name neither
                    ' last-modified nor received time.
                    Dim dateProperty As PropertyPath = ItemPropertyPath.LastModifiedTime

                    Log.Info("FindMessagesInFolder 2")

                    Select Case searchOptions.DateProperty
                        Case Global.GALVENO.Archive.DateProperty.LastModified
                            dateProperty = ItemPropertyPath.LastModifiedTime
                        Case Global.GALVENO.Archive.DateProperty.Received
                            dateProperty = MessagePropertyPath.ReceivedTime
                    End Select

                    Log.Info("FindMessagesInFolder 3")

                    ' A FromTime with a year of 1900 or earlier counts as unset;
                    ' DateTime.MinValue, in year 1, adds no lower bound.
                    If searchOptions.FromTime.Year > 1900 Then
                        restrictions.Add(New IsGreaterThanOrEqualTo(dateProperty, searchOptions.FromTime))
                    End If

                    ' An upper bound is added only when ToTime falls no more than ten years after
                    ' the current year; DateTime.MaxValue, in year 9999, leaves the range
                    ' open-ended.
                    If searchOptions.ToTime.Year <= DateTime.Now.Year + 10 Then
                        restrictions.Add(New IsLessThanOrEqualTo(dateProperty, searchOptions.ToTime))
                    End If

                    ' Both restrictions exclude items that carry either archive marker property,
                    ' so items already archived are not returned again by later searches.
                    restrictions.Add(New [Not](New Exists(WebserviceMessageReaderBase.P_ArchiveMessageProperty)))
                    restrictions.Add(New [Not](New Exists(WebserviceMessageReaderBase.P_AlreadyInCIArchive)))

                    Log.Info("FindMessagesInFolder 4")
                    Dim filter As [And] = Nothing

                    filter = New [And](restrictions)

                    ' Checked again before the server call, which can take up to the service
                    ' timeout.
                    If _worker.CancellationPending Then Return

                    Log.Info("FindMessagesInFolder 5")

                    Dim findResult As FindItemResponse = Nothing

                    If restrictions.Count = 0 Then
                        Log.Info("FindMessagesInFolder 6a")
                        findResult = MessageReader._ewsService.FindItem(folderId)
                    Else
                        Log.Info("FindMessagesInFolder 6b")
                        findResult = MessageReader._ewsService.FindItem(folderId, filter)
                    End If

                    Log.Info("FindMessagesInFolder 7")

                    ' Cancellation is checked per item; items that GetMessageInfo cannot convert
                    ' come back as Nothing and are skipped.
                    For Each ewsItem In findResult.Items
                        If _worker.CancellationPending Then Return
                        Dim item = MessageReader.GetMessageInfo(ewsItem)

                        If item IsNot Nothing Then
                            Log.Info("FindMessagesInFolder 8: " & item.Subject)

                            ' Shares the lock with MoveNext's dequeue; the reader-wide
                            ' FindMessagesCounter is raised inside the same lock.
                            SyncLock _worker
                                _totalItems += 1
                                _items.Enqueue(item)
                                MessageReader.FindMessagesCounter += 1
                            End SyncLock
                        End If
                    Next
                Catch ex As Exception
                    Log.Info("ERROR FindMessagesInFolder ex: {0}", ex.ToString)
                End Try
            End Sub

#Region "IDisposable Support"
            Private disposedValue As Boolean ' To detect redundant calls

            ''' <summary>
            ''' A running worker is asked to cancel and then polled every 100 ms until it stops. The
            ''' worker only sees cancellation at its checkpoints, so disposal can wait for an EWS
            ''' call in progress to return or time out.
            ''' </summary>
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        If _worker.IsBusy Then
                            _worker.CancelAsync()

                            While _worker.IsBusy
                                Thread.Sleep(100)
                            End While

                            _worker.Dispose()
                        End If
                    End If
                End If
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

        ''' <summary>
        ''' Resolves RootFolder and then each entry of Folders by path with GetFolderByPath; paths
        ''' that resolve to Nothing are skipped without logging. For entries with SubFolders set,
        ''' every folder already in _folderTable, filled during Open and by GetMessageInfo, is added
        ''' when its name lies below the entry's path.
        ''' </summary>
        Private Function BuildFolderListToSearch() As List(Of Folder)
            Dim folderLst As New List(Of Folder)

            Dim listOfFoldersAndSubfolders As New List(Of PublicFolderSettings)
            listOfFoldersAndSubfolders.Add(RootFolder)
            listOfFoldersAndSubfolders.AddRange(Folders)

            For Each mapiFolder In listOfFoldersAndSubfolders
                Dim ewsFolder As Folder = GetFolderByPath(mapiFolder.Path)

                If ewsFolder IsNot Nothing Then
                    folderLst.Add(ewsFolder)

                    If mapiFolder.SubFolders Then
                        For Each kvp In _folderTable
                            Dim subFolder = GetFolderName(kvp.Value.FolderId)

                            ' The trailing slash is trimmed and then added back, so "/Sales" and
                            ' "/Sales/" both become the prefix "/Sales/"; "/Sales/EU" matches
                            ' while "/SalesOld" does not. The second test, which ignores case,
                            ' keeps the configured folder itself from being added twice.
                            If subFolder.StartsWith(mapiFolder.Path.TrimEnd("/"c) & "/") AndAlso
                               Not (String.Compare(subFolder, mapiFolder.Path, True) = 0) Then
                                folderLst.Add(kvp.Value)
                            End If
                        Next
                    End If
                End If
            Next

            Return folderLst
        End Function

        ''' <summary>
        ''' Only Post and Message items are converted; anything else is logged and returns Nothing,
        ''' as does an item with an empty item class.
        ''' </summary>
        Private Function GetMessageInfo(item As Independentsoft.Exchange.Item) As MessageInfo

            Dim post As Post = Nothing
            Dim eMail As Message = Nothing

            If TypeOf item Is Post Then
                post = CType(item, Post)
            ElseIf TypeOf item Is Message Then
                eMail = CType(item, Message)
            End If

            If eMail Is Nothing AndAlso post Is Nothing Then
                Logger.Warning("Cant resolve item type {0}", item.ItemClass)
                Return Nothing
            End If

            Dim ewsFolder As Folder

            ' Parent folders are cached by folder Id; on a miss the folder is fetched once and
            ' added, so later items from the same folder need no further server call.
            If _folderTable.ContainsKey(item.ParentId.Id) Then
                ewsFolder = _folderTable(item.ParentId.Id)
            Else
                ewsFolder = _ewsService.GetFolder(item.ParentId)
                _folderTable.Add(ewsFolder.FolderId.Id, ewsFolder)
            End If

            Dim mailMessage As New MessageInfo

            If String.IsNullOrEmpty(item.ItemClass) Then
                Return Nothing
            End If

            mailMessage.MessageClass = item.ItemClass.ToLower
            ' The first character of the folder name is dropped and the rest is URL-decoded; a
            ' name such as "/Team%20A" becomes "Team A".
            mailMessage.Path = HttpUtility.UrlDecode(GetFolderName(ewsFolder.FolderId).Substring(1))
            mailMessage.Subject = item.Subject
            mailMessage.EntryId = item.ItemId.Id
            mailMessage.LastModified = item.LastModifiedTime

            If post IsNot Nothing Then
                mailMessage.MessageID = post.InternetMessageId
                mailMessage.DateRecieved = post.PostedTime
            End If

            If eMail IsNot Nothing Then
                mailMessage.DateRecieved = eMail.ReceivedTime
                mailMessage.MessageID = eMail.InternetMessageId
            End If

            ' Keeps LastModified from being earlier than the received time; an item received at
            ' 10:05 and last modified at 10:00 ends with LastModified at 10:05.
            If mailMessage.LastModified < mailMessage.DateRecieved Then
                mailMessage.LastModified = mailMessage.DateRecieved
            End If

            ' The EWS item itself is kept with the record under the key "msgobj".
            mailMessage.Properties.Add("msgobj", item)
            If post IsNot Nothing Then
                mailMessage.Unread = Not post.IsRead
            End If
            If eMail IsNot Nothing Then
                mailMessage.Unread = Not eMail.IsRead
            End If

            ' The subject becomes the file name with ".eml" appended; an empty subject gives "No
            ' subject.eml".
            mailMessage.Filename = IIf(String.IsNullOrEmpty(item.Subject), "No subject", item.Subject) + ".eml"

            Return mailMessage
        End Function


        ''' <summary>
        ''' Steps run in order: protocol setting, credentials, service URL, service object, reset of
        ''' folder names and folder table, then the public folder path walk. Any failure in the
        ''' folder part is logged and rethrown, so Open fails as a whole.
        ''' </summary>
        Public Overrides Sub Open()

            Logger.Info("Opening public folders")

            ' Changes the process-wide ServicePointManager setting, so every later connection in
            ' the process is restricted to TLS 1.2, not only this reader's.
            If UseTLS12 Then
                Logger.Info(String.Format("Protocol need set to : {0}", "TLS 1.2"))
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Logger.Info(String.Format("Protocol is set to : {0}", "TLS 1.2"))
            End If

            Dim credential As NetworkCredential

            ' A user from the settings takes precedence over the reader's own Username, Password
            ' and Domain; the domain is passed only when one is configured.
            If Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.OtherExchangeUser) Then
                If Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.OtherExchangeDomain) Then
                    Logger.Info("Use Exchange User {0} and Domain {1} from Setting", MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangeDomain)
                    credential = New NetworkCredential(MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangePassword, MasterDB.Preferences.Instance.OtherExchangeDomain)
                Else
                    Logger.Info("Use just Exchange User {0} from Setting", MasterDB.Preferences.Instance.OtherExchangeUser)
                    credential = New NetworkCredential(MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangePassword)
                End If
            Else
                credential = New NetworkCredential(Username, Password, Domain)
            End If

            'Possibility calculated by Server
            Dim webserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL, "https", "http"), Server)

            Logger.Verbose("Url calculated from Settings: {0}", webserviceUrl)

            ' URL precedence: the reader's Server first, replaced by the configured Exchange
            ' server when multiserver mode is off, then by the cloud server for cloud users.
            ' Otherwise, with autodiscover on, the configured Exchange server is used even in
            ' multiserver mode unless autodiscover returns a URL. Example: Server "a", Exchange
            ' server "b", multiserver on, autodiscover on and returning nothing: the URL uses "b".
            If Not MasterDB.Preferences.Instance.MultiServer Then
                webserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL, "https", "http"), MasterDB.Preferences.Instance.ExchangeServer)
                Logger.Verbose("Url from Settings, while no Multiserver: {0}", webserviceUrl)
            End If

            If UserPref IsNot Nothing AndAlso UserPref.IsCloud Then
                webserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL, "https", "http"), UserPref.CloudOptions.CloudServer)
                Logger.Verbose("Url used from Cloudserver: {0}", webserviceUrl)
            Else

                If MasterDB.Preferences.Instance.UseAutodiscover Then
                    'Possibility Autodiscover new or Server from Settings. Dont forget if Autodiscover is false, default server is needed
                    webserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL, "https", "http"), MasterDB.Preferences.Instance.ExchangeServer)
                    Logger.Verbose("Url used from Settings, while Autodiscover: {0}", webserviceUrl)

                    Try
                        Dim webserviceUrlAutodiscover As String = String.Empty
                        Logger.Verbose("Calculate Autodiscover from Server: {0}", MasterDB.Preferences.Instance.ExchangeServer)

                        Logger.Info("--- Credentials Autodiscover ---")
                        Logger.Info("User: " & credential.UserName)
                        Logger.Info("Domain: " & credential.Domain)

                        ' A Nothing or empty result, or any exception here, leaves the URL built
                        ' from the settings; failures are only written at verbose level.
                        webserviceUrlAutodiscover = GetAutoDiscoverOutlookInfo(credential, MasterDB.Preferences.Instance.ExchangeServer, UserMail)
                        Logger.Verbose("Url autodiscover: {0}", webserviceUrlAutodiscover)

                        'If Autodiscover Url is not empty use this
                        If Not String.IsNullOrEmpty(webserviceUrlAutodiscover) Then

                            webserviceUrl = webserviceUrlAutodiscover
                            Logger.Verbose("Use Autodiscover Url while multiserver is activated: {0}", webserviceUrl)

                        Else
                            Logger.Verbose("Autodiscover Url is empty. Use Url calculated from Settings: {0}", webserviceUrl)
                        End If

                    Catch ex As Exception
                        Logger.Verbose("ERROR Autodiscover: {0}", ex.ToString)
                    End Try
                End If
            End If

            ' Kept in the base class field alongside the service built from it.
            _webserviceUrl = webserviceUrl

            Logger.Verbose("Url: {0}", webserviceUrl)

            Logger.Info("--- Credentials Open EwsService---")
            Logger.Info("User: " & credential.UserName)
            Logger.Info("Domain: " & credential.Domain)

            _ewsService = New Independentsoft.Exchange.Service(webserviceUrl, credential)
            ' Timeout is given in seconds and the service takes milliseconds; a setting of 100
            ' becomes 100000.
            _ewsService.Timeout = Timeout * 1000

            ' Cleared so no mailbox folder names from an earlier Open remain; GetFolderPath also
            ' returns an empty string for every folder type.
            _deletedFolder = ""
            _draftFolder = ""
            _inboxFolder = ""
            _sentFolder = ""
            _junkFolder = ""

            ' Emptied before refilling so folders from an earlier Open do not linger and re-adding
            ' the root Id does not hit a duplicate key.
            _folderTable.Clear()

            Try
                Logger.Info("Start GetFolder")
                _ewsPublicFolderRoot = _ewsService.GetFolder(StandardFolder.PublicFoldersRoot)
                _rootFolderId = _ewsPublicFolderRoot.FolderId
                _folderTable.Add(_ewsPublicFolderRoot.FolderId.Id, _ewsPublicFolderRoot)
                Logger.Info("GetFolder ROOT. " & _ewsPublicFolderRoot.DisplayName)

                Try

                    Logger.Info("Publicfolderpath - GetFolder: " & startMod.PublicFolderPath)

                    If Not String.IsNullOrEmpty(startMod.PublicFolderPath) Then
                        ' The path is split on "/" and empty segments are skipped, so leading,
                        ' trailing or doubled slashes do no harm. Each segment is looked up by
                        ' display name beneath the folder found for the previous segment, and the
                        ' first match wins; "/A/B" finds "A" under the root, then "B" under "A".
                        Dim paths = startMod.PublicFolderPath.Split("/"c)

                        For p = 0 To paths.Length - 1
                            If Not String.IsNullOrEmpty(paths(p)) Then

                                Dim displayNameCriteria As New IsEqualTo(FolderPropertyPath.DisplayName, paths(p))

                                Dim resCriteria As FindFolderResponse

                                resCriteria = _ewsService.FindFolder(_ewsPublicFolderRoot.FolderId, displayNameCriteria)

                                Dim publicFolderId As New FolderId

                                If resCriteria.Folders.Count > 0 Then
                                    publicFolderId = resCriteria.Folders(0).FolderId
                                End If

                                _ewsPublicFolderRoot = _ewsService.GetFolder(publicFolderId)
                                ' If any step of the walk throws, including a duplicate Id here,
                                ' the failure is rethrown, so Open fails.
                                _folderTable.Add(_ewsPublicFolderRoot.FolderId.Id, _ewsPublicFolderRoot)
                                Logger.Info("GetFolder: " & _ewsPublicFolderRoot.DisplayName)

                            End If
                        Next

                    End If
                Catch ex As Exception
                    ' Rethrown unchanged to the outer handler, which logs it and rethrows again.
                    Throw
                End Try

                Logger.Info("GetFolder done.")

                If _ewsPublicFolderRoot IsNot Nothing Then
                    Logger.Info("_ewsPublicFolderRoot: " & _ewsPublicFolderRoot.DisplayName & " ---  _ewsPublicFolderRoot Count: " & _ewsPublicFolderRoot.ChildFolderCount.ToString)

                    ' Passes the shared table and the last folder reached on the path, then logs
                    ' how many folders the table holds.
                    SearchFolderStructure(_folderTable, _ewsPublicFolderRoot.FolderId)
                    Logger.Info("FolderTable count: " & _folderTable.Count)
                Else
                    Logger.Info("_ewsPublicFolderRoot: (manually) NOTHING")
                End If

            Catch ex As Exception
                Logger.Error(ex, "Failed to read folder structure of public folders")
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' No token exchange is done for public folders; the call does nothing.
        ''' </summary>
        Public Overrides Sub GetToken(webCode As String, customerID As String)

        End Sub

        ''' <summary>
        ''' Always queries autodiscover over HTTPS, whatever UseSSL says. Returns the web service
        ''' URL from the exchange protocol section, an empty string when that section is missing,
        ''' and Nothing after an autodiscover or web error; other exception types reach the caller.
        ''' User and OWA details are only logged.
        ''' </summary>
        Private Function GetAutoDiscoverOutlookInfo(credential As NetworkCredential, Server As String, mailbox As String) As String

            Logger.Verbose("---Autodiscover Outlook START ---")

            Dim autoDiscoverUrl As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
            Dim webserviceUrl As String = String.Empty

            Dim autoDiscoverService As New Independentsoft.Exchange.Autodiscover.AutodiscoverService(autoDiscoverUrl, credential)

            Try
                Dim outlookServiceInfo As Independentsoft.Exchange.Autodiscover.OutlookProvider = autoDiscoverService.AutodiscoverOutlookProvider(mailbox)

                If outlookServiceInfo.User IsNot Nothing Then

                    Dim user As Independentsoft.Exchange.Autodiscover.User = outlookServiceInfo.User

                    ' user information 
                    Logger.Verbose("DisplayName = " & user.DisplayName)
                    Logger.Verbose("DeploymentId = " & user.DeploymentId)
                    Logger.Verbose("LegacyDN = " & user.LegacyDN)
                End If

                If outlookServiceInfo.Account IsNot Nothing Then
                    Dim account As Independentsoft.Exchange.Autodiscover.Account = outlookServiceInfo.Account
                    Dim exchangeProtocol As Independentsoft.Exchange.Autodiscover.ExchangeProtocol = account.ExchangeProtocol
                    Dim webProtocol As Independentsoft.Exchange.Autodiscover.WebProtocol = account.WebProtocol

                    If exchangeProtocol IsNot Nothing Then

                        ' exchange protocol information 
                        Logger.Verbose("Server = " & exchangeProtocol.Server)
                        Logger.Verbose("ServerDN = " & exchangeProtocol.ServerDN)
                        Logger.Verbose("ServerVersion = " & exchangeProtocol.ServerVersion)
                        Logger.Verbose("ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                        Logger.Verbose("AuthenticationPackage = " & exchangeProtocol.AuthenticationPackage)
                        Logger.Verbose("MailboxDatabaseLegacyDN = " & exchangeProtocol.MailboxDatabaseLegacyDN)
                        Logger.Verbose("AvailabilityServiceUrl = " & exchangeProtocol.AvailabilityServiceUrl)
                        webserviceUrl = exchangeProtocol.ExchangeWebServiceUrl
                        Logger.Verbose("ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)
                        Logger.Verbose("OfflineAddressBookUrl = " & exchangeProtocol.OfflineAddressBookUrl)
                        Logger.Verbose("OutOfOfficeUrl = " & exchangeProtocol.OutOfOfficeUrl)
                        Logger.Verbose("UnifiedMessagingServiceUrl = " & exchangeProtocol.UnifiedMessagingServiceUrl)

                    End If

                    If webProtocol IsNot Nothing Then

                        If webProtocol.InternalAccess IsNot Nothing Then
                            Dim urlList As IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.InternalAccess.OutlookWebAccessUrls

                            ' Internal and external OWA addresses and their authentication methods
                            ' are logged for diagnosis only and do not affect the returned URL.
                            For i As Integer = 0 To urlList.Count - 1

                                Logger.Verbose("OWA Url = " & urlList(i).Url)


                                For j As Integer = 0 To urlList(i).AuthenticationMethods.Count - 1
                                    Logger.Verbose("OWA Authentication = " & urlList(i).AuthenticationMethods(j).ToString())
                                Next
                            Next
                        End If

                        If webProtocol.ExternalAccess IsNot Nothing Then
                            Dim urlList As IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.ExternalAccess.OutlookWebAccessUrls

                            For i As Integer = 0 To urlList.Count - 1
                                Logger.Verbose("OWA Url = " & urlList(i).Url)


                                For j As Integer = 0 To urlList(i).AuthenticationMethods.Count - 1
                                    Logger.Verbose("OWA Authentication = " & urlList(i).AuthenticationMethods(j).ToString())
                                Next
                            Next
                        End If
                    End If

                End If

                Logger.Verbose("---Autodiscover Outlook END --- Return value: " & webserviceUrl)

                Return webserviceUrl

            Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
                Logger.Verbose("Error: " & ex.Message)
            Catch ex As WebException
                Logger.Verbose("Error: " & ex.Message)
            End Try

            ' Reached only after one of the two handled exception types.
            Return Nothing
        End Function

        ''' <summary>
        ''' Rules are not processed for public folders; the call only logs.
        ''' </summary>
        Public Overrides Sub RuleWorker()
            Logger.Info("RuleWork not available in Public Folder")
        End Sub

        Public Overrides Function GetFolderPath(ByVal folderType As FolderType) As String
            Return ""
        End Function

        ''' <summary>
        ''' Only the first item found for the message Id is converted and filled; when none is found
        ''' the result is Nothing.
        ''' </summary>
        Public Overrides Function GetMessageInfoByMessageId(ByVal messageId As String) As MessageInfo
            Dim eMails = GetMessageByMessageId(messageId)

            For Each item In eMails
                Dim mailMessage As MessageInfo = GetMessageInfo(item)
                FillMessageProperties(mailMessage)

                Return mailMessage
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The entry Id is the EWS item Id that GetMessageInfo stores in EntryId. Any exception is
        ''' swallowed and Nothing is returned, so a missing item and a failed call look the same to
        ''' callers.
        ''' </summary>
        Public Overrides Function GetMessageInfoByEntryId(ByVal entryId As String) As MessageInfo
            Try
                Dim item = _ewsService.GetItem(entryId)
                Dim mailMessage As MessageInfo = GetMessageInfo(item)
                FillMessageProperties(mailMessage)

                Return mailMessage
            Catch ex As Exception
            End Try

            Return Nothing
        End Function

    End Class

End Namespace
