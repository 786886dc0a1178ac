' Reads message metadata from an Exchange mailbox over WebDAV and turns each item's property
' record into a MessageInfo. Open must run first: it builds the WebDAV session and resource,
' resolves the root and special folder paths, and fills the folder table through
' SearchFolderStructure. FindMessages collects one property list per item, either from a deep SQL
' search over a date window or from a per-address property request. It then hands each list to
' GetMessageInfo, which filters by content class and archive marker and derives the folder path
' and file name from the item URL. Lookups by message ID use a cache that is loaded from every
' listed folder on the first lookup.
Imports GALVENO.Archive.General

Imports Independentsoft.Webdav.Exchange

Namespace MessageReaders
    Public Class WebdavMailbox
        Inherits WebdavMessageReaderBase

        ''' <summary>
        ''' The user whose values are substituted into the alias template when Open builds the
        ''' mailbox URL.
        ''' </summary>
        Private _user As User

        ''' <summary>
        ''' Keyed by each record's MessageID value. It is built once, on the first lookup, and this
        ''' code never refreshes it.
        ''' </summary>
        Private _mailsInfoCache As Dictionary(Of String, List(Of Independentsoft.Webdav.Exchange.Property))

        ''' <summary>
        ''' Every collected record starts with an HRef property holding the item address, because
        ''' GetMessageInfo reads the address from the record itself. Failures on single records are
        ''' logged and skipped, so the result can be partial, and FindMessagesCounter grows by the
        ''' number of items returned.
        ''' </summary>
        Public Overrides Function FindMessages(ByVal searchOptions As SearchOptions) As IEnumerable(Of MessageInfo)
            Dim messageInfoCollection As New List(Of MessageInfo)

            Dim propertyValueCollection As New List(Of List(Of Independentsoft.Webdav.Exchange.Property))
            ' Both modes request these same four properties. Any property absent from a record
            ' reads as an empty string in GetPropValue.
            Dim properties As Independentsoft.Webdav.Exchange.PropertyName() = {Independentsoft.Webdav.Exchange.Properties.ItemProperty.ContentClass, Independentsoft.Webdav.Exchange.Properties.MessageProperty.MessageID, WebdavMessageReaderBase.Properties.MessageClass, Independentsoft.Webdav.Exchange.Properties.MessageProperty.Path}

            If searchOptions.Mode = SearchOptions.SearchMode.DateRange Then
                Dim select1 As New Sql.Select(properties)
                ' Deep scope searches the whole folder tree under the mailbox root.
                Dim from1 As New Sql.From(_resource.Mailbox.Root, Sql.Scope.Deep)

                Dim where1 As New Sql.Where
                Dim orderBy1 As New Sql.OrderBy(Independentsoft.Webdav.Exchange.Properties.MessageProperty.DateReceived, Sql.Order.Ascending)

                ' LastModified is the default, so any DateProperty value other than the two
                ' handled cases keeps it.
                Dim dateProp As Independentsoft.Webdav.Exchange.PropertyName = Independentsoft.Webdav.Exchange.Properties.ItemProperty.LastModified
                Select Case searchOptions.DateProperty
                    Case DateProperty.LastModified
                        dateProp = Independentsoft.Webdav.Exchange.Properties.ItemProperty.LastModified
                    Case DateProperty.Received
                        dateProp = Independentsoft.Webdav.Exchange.Properties.MessageProperty.DateReceived
                End Select

                ' Each condition is added after an And operator, including the first one, so the
                ' clause is built as operator and condition pairs.
                where1.Add(Sql.LogicalOperator.And)
                ' Excludes folders, so only items are returned.
                where1.Add(New Sql.Condition(Independentsoft.Webdav.Exchange.Properties.ItemProperty.IsFolder, Sql.Operator.Equals, False))

                Dim t1 = New Sql.Condition(dateProp, Sql.Operator.GreatThenOrEquals, searchOptions.FromTime)
                Dim t2 = New Sql.Condition(dateProp, Sql.Operator.LessThen, searchOptions.toTime)

                ' The bounds act as open ends. A FromTime in year 1900 or earlier, such as
                ' Date.MinValue with year 1, adds no lower bound. If the current year is Y, a
                ' toTime in year Y+11 or later adds no upper bound. When both bounds apply, the
                ' window includes FromTime and excludes toTime.
                If searchOptions.FromTime.Year > 1900 Then
                    where1.Add(Sql.LogicalOperator.And)
                    where1.Add(t1)
                End If
                If searchOptions.toTime.Year <= Date.Now.Year + 10 Then
                    where1.Add(Sql.LogicalOperator.And)
                    where1.Add(t2)
                End If

                Dim sqlQuery As New Sql.SqlQuery(select1, from1, where1, orderBy1)

                ' Errors from the search are not caught here and reach the caller, unlike errors
                ' while reading the records below.
                Dim multiStatus As MultiStatus = _resource.Search(sqlQuery)

                Dim searchResult As New SearchResult(multiStatus, properties)

                ' A failure part way through the loop stops reading the remaining records, but the
                ' records already collected are still processed.
                Try
                    For Each searchResultRecord As SearchResultRecord In searchResult.Record
                        Dim propList As New List(Of Independentsoft.Webdav.Exchange.Property)
                        propList.Add(New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.ItemProperty.HRef, searchResultRecord.Address))
                        propList.AddRange(searchResultRecord.Property)
                        propertyValueCollection.Add(propList)
                    Next
                Catch ex As Exception
                    Logger.Error(ex, "Failed to read message info {0}", ex.ToString())
                End Try
            ElseIf searchOptions.Mode = SearchOptions.SearchMode.AddressList Then
                For Each messageAddres As String In searchOptions.AddressList
                    Dim propList As New List(Of Independentsoft.Webdav.Exchange.Property)
                    Try
                        ' save href if mail exists
                        propList.Add(New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.ItemProperty.HRef, messageAddres))
                        ' Depth zero asks for the properties of the addressed item only. The
                        ' properties from every response and PropStat block are appended after the
                        ' HRef.
                        Dim propfindResponses() As Response = _resource.GetProperties(messageAddres, properties, Independentsoft.Webdav.Exchange.Depth.Zero).Response
                        For Each response As Response In propfindResponses
                            For Each status As PropStat In response.PropStat
                                propList.AddRange(status.Prop.Property)
                            Next
                        Next
                        propertyValueCollection.Add(propList)

                    Catch ex As Exception
                        ' A missing item is recognised only by the text "404" in the formatted
                        ' exception. Such an address still yields a record flagged IsHidden "1",
                        ' so GetMessageInfo reports it with IsExist False instead of dropping it.
                        ' Any other failure leaves the address out of the result.
                        If Log.LogItem.FormatExceptionString(ex).Contains("404") Then
                            Logger.Verbose("Mail ""{0}"" is not exist {1}", messageAddres, Log.LogItem.FormatExceptionString(ex))

                            ' mark item as hidden if mail does not exist
                            propList.Add(New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.ItemProperty.IsHidden, "1"))
                            propertyValueCollection.Add(propList)
                        Else
                            Logger.Error(ex, "Failed to read message info {0}", messageAddres)
                        End If
                    End Try
                Next
            End If

            Try
                For Each record As List(Of Independentsoft.Webdav.Exchange.Property) In propertyValueCollection
                    ' GetMessageInfo returns Nothing for filtered or failed items, and those are
                    ' skipped.
                    Dim mi As MessageInfo = GetMessageInfo(record, searchOptions.OnlyMessages)
                    Try
                        If mi IsNot Nothing Then
                            'Check filter
                            If searchOptions.FolderFilter IsNot Nothing AndAlso Not searchOptions.FolderFilter(mi.Path) Then
                                Continue For
                            End If
                            messageInfoCollection.Add(mi)
                        End If
                    Catch ex As Exception
                        Logger.Error(ex, "RECORD Failed to read message info")
                    End Try
                Next
            Catch ex As Exception
                Logger.Error(ex, "Failed to read message info")
            End Try
            FindMessagesCounter += messageInfoCollection.Count
            Return messageInfoCollection
        End Function

        ''' <summary>
        ''' Returns Nothing for items that are filtered out or when any step throws, which is
        ''' logged. A record flagged as hidden returns early with only Address and IsExist set.
        ''' </summary>
        Private Function GetMessageInfo(record As IEnumerable(Of Independentsoft.Webdav.Exchange.Property), OnlyMessages As Boolean) As MessageInfo
            Dim itemAddress As String = GetPropValue(Independentsoft.Webdav.Exchange.Properties.ItemProperty.HRef, record)
            Dim mi As New MessageInfo

            Try
                mi.Address = itemAddress

                Dim contentClass As String = GetPropValue(Independentsoft.Webdav.Exchange.Properties.ItemProperty.ContentClass, record)
                Dim messageID As String = GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.MessageID, record)
                Dim messageClass As String = GetPropValue(Properties.MessageClass, record)

                If GetPropValue(Independentsoft.Webdav.Exchange.Properties.ItemProperty.IsHidden, record) = "1" Then
                    'Item IsHidden
                    mi.IsExist = False

                    Return mi
                Else
                    mi.IsExist = True
                End If

                ' With OnlyMessages set, plain messages pass. Report, DSN and MDN items pass only
                ' when the ArchiveReports option is on, and every other content class yields
                ' Nothing. Without OnlyMessages, any class passes.
                If OnlyMessages Then
                    Select Case contentClass
                        Case ContentClassType.ReportMessage, ContentClassType.DSN, ContentClassType.MDN
                            If MasterDB.Preferences.Instance.ArchiveOptions.ArchiveReports = True Then
                                mi.MessageClass = messageClass
                            Else
                                Return Nothing
                            End If
                        Case ContentClassType.Message
                            mi.MessageClass = messageClass
                        Case Else
                            Return Nothing
                    End Select
                Else
                    mi.MessageClass = messageClass
                End If

                ' Items whose CIArchiveMessage value on the server is not empty are excluded. This
                ' costs one extra property request per item.
                If Not String.IsNullOrEmpty(_resource.GetProperty(itemAddress, Properties.CIArchiveMessage).Value) Then
                    Return Nothing
                End If

                mi.Address = itemAddress
                ' EntryId and MessageID both take the message ID, which lets
                ' GetMessageInfoByEntryId delegate to the message ID lookup.
                mi.EntryId = messageID
                mi.MessageID = messageID

                Dim itemAddressUri As New Uri(mi.Address)
                mi.Path = String.Empty
                ' Collects the segments from index 3 through the second to last, which skips the
                ' mailbox prefix and the file name. For /exchange/user/Inbox/Sub/mail.EML the
                ' segments are "/", "exchange/", "user/", "Inbox/", "Sub/" and "mail.EML", so the
                ' path becomes "Inbox/Sub/". An item directly under the mailbox has four segments,
                ' so the loop runs zero times and the path stays empty.
                For segmentIndex As Int32 = 3 To itemAddressUri.Segments.Length - 2 ' Segment[0] = "/", Segment[1] = "<exchange folder>/", Segment[2] = "<mailboxname>/"
                    mi.Path += Web.HttpUtility.UrlDecode(itemAddressUri.Segments(segmentIndex))
                Next
                ' Drops the trailing slash left by the last folder segment, so "Inbox/Sub/"
                ' becomes "Inbox/Sub".
                If Not String.IsNullOrEmpty(mi.Path) Then
                    mi.Path = mi.Path.Substring(0, mi.Path.Length - 1)
                End If
                mi.Filename = Web.HttpUtility.UrlDecode(itemAddressUri.Segments(itemAddressUri.Segments.Length - 1))
                Return mi
            Catch ex As Exception
                Log.Error(ex, "Error on reading message info " & itemAddress, ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Scans the record in order and compares both name and namespace without regard to case,
        ''' so the first match wins. It returns "" when nothing matches, which means callers cannot
        ''' tell a missing property from an empty one.
        ''' </summary>
        Private Function GetPropValue(propName As Independentsoft.Webdav.Exchange.PropertyName, record As IEnumerable(Of Independentsoft.Webdav.Exchange.Property)) As String
            For Each prop As Independentsoft.Webdav.Exchange.Property In record
                If String.Compare(propName.Name, prop.Name, True) = 0 AndAlso String.Compare(propName.Namespace, prop.Namespace, True) = 0 Then
                    Return prop.Value
                End If
            Next

            Return ""
        End Function

        Public Property User As User
            Get
                Return _user
            End Get
            Set(value As User)
                _user = value
            End Set
        End Property

        ''' <summary>
        ''' Rule processing is not offered by this reader and the method only logs.
        ''' </summary>
        Public Overrides Sub RuleWorker()
            Logger.Info("RuleWork not available in WebDav")
        End Sub

        ''' <summary>
        ''' Queries each folder in _foldersTable with shallow scope and a wider property set that
        ''' adds recipients, subject and sender. It depends on Open having set _rootPath and filled
        ''' _foldersTable.
        ''' </summary>
        Private Sub LoadAllMailsInfo()
            _mailsInfoCache = New Dictionary(Of String, List(Of Independentsoft.Webdav.Exchange.Property))

            Dim properties As Independentsoft.Webdav.Exchange.PropertyName() = {Independentsoft.Webdav.Exchange.Properties.ItemProperty.ContentClass, Independentsoft.Webdav.Exchange.Properties.MessageProperty.MessageID, WebdavMessageReaderBase.Properties.MessageClass, Independentsoft.Webdav.Exchange.Properties.MessageProperty.To, Independentsoft.Webdav.Exchange.Properties.MessageProperty.Cc, Independentsoft.Webdav.Exchange.Properties.ItemProperty.Subject, Independentsoft.Webdav.Exchange.Properties.MessageProperty.FromName, Independentsoft.Webdav.Exchange.Properties.MessageProperty.FromEmail}

            For Each _folderpath As String In _foldersTable
                For Each rec As List(Of Independentsoft.Webdav.Exchange.Property) In Me.QueryProperties(properties, New Sql.From(_rootPath & _folderpath, Sql.Scope.Shallow), Nothing)
                    ' When message IDs repeat, the first record found is kept. Records without a
                    ' MessageID all share the key "".
                    If Not _mailsInfoCache.ContainsKey(GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.MessageID, rec)) Then
                        _mailsInfoCache.Add(GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.MessageID, rec), rec)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' The first call loads every folder into the cache, and later calls read only the cache,
        ''' so items added after loading are not found. An unknown ID returns Nothing.
        ''' </summary>
        Public Overrides Function GetMessageInfoByMessageId(messageId As String) As MessageInfo
            If _mailsInfoCache Is Nothing Then
                LoadAllMailsInfo()
            End If

            If Not _mailsInfoCache.ContainsKey(messageId) Then
                Return Nothing
            End If

            Dim mi As New MessageInfo With {
            .Address = GetPropValue(Independentsoft.Webdav.Exchange.Properties.ItemProperty.HRef, _mailsInfoCache(messageId)),
            .MessageID = GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.MessageID, _mailsInfoCache(messageId)),
            .ToHeader = GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.To, _mailsInfoCache(messageId)),
            .CcHeader = GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.Cc, _mailsInfoCache(messageId)),
            .Subject = GetPropValue(Independentsoft.Webdav.Exchange.Properties.ItemProperty.Subject, _mailsInfoCache(messageId)),
            .SenderEmailAddress = GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.FromEmail, _mailsInfoCache(messageId)),
            .SenderName = GetPropValue(Independentsoft.Webdav.Exchange.Properties.MessageProperty.FromName, _mailsInfoCache(messageId)),
            .MessageClass = GetPropValue(Properties.MessageClass, _mailsInfoCache(messageId))
            }

            Return mi
        End Function

        Public Overrides Function GetMessageInfoByEntryId(entryId As String) As MessageInfo
            Return GetMessageInfoByMessageId(entryId)
        End Function

        Public Overrides Sub Open()
            Dim _clsReplacement As New clsReplacement()

            Dim alias1 = _clsReplacement.ReplaceTxTVariable(Me.User, MasterDB.Preferences.Instance.UserAlias)

            ' A non-empty startMod.UseOnlyThisExchange replaces the configured server.
            If Not String.IsNullOrEmpty(startMod.UseOnlyThisExchange) Then
                Server = startMod.UseOnlyThisExchange
            End If

            Dim webdavAddress As String = String.Format("{0}://{1}/{2}/{3}", IIf(UseSSL, "https", "http"), Server, ExchangeFolder, alias1)
            Dim ws As WebdavSession = Nothing
            ' With UseWIA the process's default Windows credentials are used. Otherwise an
            ' explicit Username, Password and Domain are used.
            If UseWIA Then
                ws = New WebdavSession(webdavAddress, System.Net.CredentialCache.DefaultCredentials)
            Else
                ws = New WebdavSession(webdavAddress, New System.Net.NetworkCredential(Username, Password, Domain))
            End If

            _resource = New Independentsoft.Webdav.Exchange.Resource(ws)
            ' Timeout is given in seconds and converted to milliseconds, so 30 becomes 30000.
            _resource.Timeout = Timeout * 1000
            _resource.KeepAlive = False

            Logger.Info("Opening mailbox {0}", webdavAddress)

            ' Forms-based authentication is tried twice. The first failure is swallowed, and only
            ' a second failure is logged and rethrown, which aborts Open.
            If UseFBA Then
                Try
                    Logger.Verbose("Performing forms-based authentication")
                    _resource.PerformFormsBasedAuthentication(webdavAddress)
                Catch ex As Exception
                    Try
                        _resource.PerformFormsBasedAuthentication(webdavAddress)
                    Catch ex2 As Exception
                        Logger.Error(ex2, "Failed to perform forms-based authentication")
                        Throw
                    End Try
                End Try
            End If

            _rootPath = _resource.Mailbox.Root
            _deletedFolder = _resource.Mailbox.DeletedItems.Substring(_rootPath.Length)
            _inboxFolder = _resource.Mailbox.Inbox.Substring(_rootPath.Length)
            _sentFolder = _resource.Mailbox.SentItems.Substring(_rootPath.Length)
            If Not String.IsNullOrEmpty(_resource.Mailbox.Drafts) Then
                _draftFolder = _resource.Mailbox.Drafts.Substring(_rootPath.Length)
            Else
                _draftFolder = ""
            End If

            ' The folder table is reset and then filled by SearchFolderStructure starting from the
            ' root. LoadAllMailsInfo later walks this table.
            _foldersTable = New List(Of String)
            SearchFolderStructure(_rootPath)
        End Sub
    End Class
End Namespace
