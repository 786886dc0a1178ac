' Reads a user's Exchange mailbox through Exchange Web Services (EWS) for archiving. Open picks
' the service URL from settings, autodiscover or the cloud endpoints, then builds the service with
' a network credential or an OAuth token and caches the mailbox folder table. FindMessages returns
' a lazy collection whose enumerator runs the folder search on a BackgroundWorker and buffers
' MessageInfo records, which MoveNext hands out oldest first. GetMessageInfo turns each EWS item
' into a MessageInfo, with extra parsing for journal mailboxes, and personal-folder items can be
' stamped private so later searches skip them. Open must run before any search, lookup or
' RuleWorker pass, since all of them use the service and folder table it sets up.
Imports System.Net.Mail
Imports System.IO
Imports System.Net
Imports HtmlAgilityPack
Imports System.Text
Imports Telerik.Web.UI
Imports System.Collections.Generic
Imports System.Linq
Imports GALVENO.Archive.Utilities
Imports System.Security.Authentication
Imports GALVENO.Archive.DB.Master
Imports System.Xml
Imports System.Web
Imports System.Threading
Imports System.Net.Security
Imports System.ComponentModel
Imports System.Configuration
Imports System.Diagnostics
Imports System.Security.Principal
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports Independentsoft.Exchange
Imports Newtonsoft.Json

Namespace MessageReaders

    Public Class WebserviceMailbox
        Inherits WebserviceMessageReaderBase
        Implements IAsyncMessageReader

        Const _Tls12 As SslProtocols = &HC00
        Const Tls12 As SecurityProtocolType = &HC00
        ''' <summary>
        ''' Built when the reader is constructed, from the configured header name in the Internet
        ''' headers property set. MarkPrivate writes this property and AddMessageInfo skips any item
        ''' that already has it, so both use this single path.
        ''' </summary>
        Public PrivateMailPropertyPath As New Independentsoft.Exchange.PropertyName(MasterDB.Preferences.Instance.PrivateMailHeader, StandardPropertySet.InternetHeaders)
        ''' <summary>
        ''' Item class prefixes the search accepts. AddMessageInfo matches them case-insensitively
        ''' at the start of an item's class, so "IPM.Note.SMIME" counts as a Note. The private
        ''' constructor keeps this a holder of constants only.
        ''' </summary>
        Class MessageClass
            Public Const Note As String = "IPM.Note"
            Public Const Post As String = "IPM.Post"
            Public Const Document As String = "IPM.Document"
            ''' <summary>
            ''' Added to the accepted classes only when the archive options enable reports.
            ''' </summary>
            Public Const Report As String = "Report.IPM"
            Private Sub New()
            End Sub
        End Class
        ''' <summary>
        ''' True only when three things hold: the global preference to mark personal items is on,
        ''' the reader's options ask to ignore the personal folder, and a personal folder name is
        ''' set. AndAlso means ArchiveOptions is read only after the first condition holds. The
        ''' search uses this to decide whether personal-folder items are stamped private.
        ''' </summary>
        Public ReadOnly Property ApplyPrivateMails() As Boolean
            Get
                Return MasterDB.Preferences.Instance.MarkPersonalItems AndAlso Me.ArchiveOptions.IgnorePersonalFolder AndAlso Not String.IsNullOrEmpty(Me.ArchiveOptions.IgnorePersonalFolderName)
            End Get
        End Property
        Public Property User As User
        ''' <summary>
        ''' Supplies the cloud credentials for the Office 365 autodiscover fallback, the cloud
        ''' server in Open and the journal settings in AddMessageInfo. Of these, only AddMessageInfo
        ''' checks it for Nothing before use.
        ''' </summary>
        Public Property UserPref As GALVENO.Archive.DB.Master.UserPreferencesData

        ''' <summary>
        ''' Set by Open to the mailbox of UserMail. Every standard folder id (root, deleted items,
        ''' drafts, inbox, sent items, junk) is built against it.
        ''' </summary>
        Dim _ewsMailbox As Independentsoft.Exchange.Mailbox
        Dim _ewsMailboxRoot As Independentsoft.Exchange.StandardFolderId
        Private _cachedMessageIdFolders As Dictionary(Of String, Independentsoft.Exchange.Folder)

        ''' <summary>
        ''' Releases nothing: the service object and the folder table stay as Open left them.
        ''' </summary>
        Public Overrides Sub Close()
        End Sub

        ''' <summary>
        ''' No search runs here. The returned collection starts a fresh background search each time
        ''' it is enumerated, so enumerating the result twice searches the mailbox twice.
        ''' </summary>
        Public Overloads Overrides Function FindMessages(ByVal searchOptions As SearchOptions) As IEnumerable(Of MessageInfo)
            Return New AsyncFinder() With {.MessageReader = Me, .SearchOptions = searchOptions}
        End Function
        Private _IsSearching As Boolean
        ''' <summary>
        ''' Set True when the background worker starts and False in its completion handler, so other
        ''' code can tell that a search is still filling the buffer.
        ''' </summary>
        Public Property IsSearching() As Boolean Implements IAsyncMessageReader.IsSearching
            Get
                Return _IsSearching
            End Get
            Set(ByVal value As Boolean)
                _IsSearching = value
            End Set
        End Property

        ''' <summary>
        ''' Lazy wrapper returned by FindMessages. Both GetEnumerator forms build a new
        ''' AsyncFinderEnumerator from the reader and options and start it.
        ''' </summary>
        Private Class AsyncFinder
            Implements IEnumerable(Of MessageInfo)

            Public Property MessageReader As WebserviceMailbox
            Public Property SearchOptions() As SearchOptions

            Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of MessageInfo) Implements System.Collections.Generic.IEnumerable(Of MessageInfo).GetEnumerator
                Dim enumerator As AsyncFinderEnumerator = New AsyncFinderEnumerator() With {.SearchOptions = SearchOptions, .MessageReader = MessageReader}
                ' The worker is launched before the enumerator is returned, so the search is
                ' already running when the caller first calls MoveNext.
                enumerator.Start()
                Return enumerator
            End Function

            Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Dim enumerator As AsyncFinderEnumerator = New AsyncFinderEnumerator() With {.SearchOptions = SearchOptions, .MessageReader = MessageReader}
                enumerator.Start()
                Return enumerator
            End Function


        End Class

        ''' <summary>
        ''' Picks the item's arrival time: ReceivedTime for a Message, PostedTime for a Post,
        ''' otherwise LastModifiedTime. GetMessageInfo returns early for anything that is not a
        ''' Message, so through it only the Message branch is reached.
        ''' </summary>
        Shared Function GetRecevedTime(item As Independentsoft.Exchange.Item) As DateTime
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Return CType(item, Independentsoft.Exchange.Message).ReceivedTime
            End If
            If TypeOf item Is Independentsoft.Exchange.Post Then
                Return CType(item, Independentsoft.Exchange.Post).PostedTime
            End If
            Return item.LastModifiedTime
        End Function
        ''' <summary>
        ''' Same dispatch as GetRecevedTime, but for the sending time. A Post uses its CreatedTime
        ''' as the sending time.
        ''' </summary>
        Shared Function GetSentTime(item As Independentsoft.Exchange.Item) As DateTime
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Return CType(item, Independentsoft.Exchange.Message).SentTime
            End If
            If TypeOf item Is Independentsoft.Exchange.Post Then
                Return CType(item, Independentsoft.Exchange.Post).CreatedTime
            End If
            Return item.LastModifiedTime
        End Function
        ''' <summary>
        ''' Returns Nothing for kinds other than Message and Post. GetMessageInfo checks for Nothing
        ''' before it reads Name or EmailAddress.
        ''' </summary>
        Shared Function GetFrom(item As Independentsoft.Exchange.Item) As Independentsoft.Exchange.Mailbox
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Return CType(item, Independentsoft.Exchange.Message).From
            End If
            If TypeOf item Is Independentsoft.Exchange.Post Then
                Return CType(item, Independentsoft.Exchange.Post).From
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Same dispatch as GetFrom, for the Sender mailbox.
        ''' </summary>
        Shared Function GetSender(item As Independentsoft.Exchange.Item) As Independentsoft.Exchange.Mailbox
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Return CType(item, Independentsoft.Exchange.Message).Sender
            End If
            If TypeOf item Is Independentsoft.Exchange.Post Then
                Return CType(item, Independentsoft.Exchange.Post).Sender
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Any other item kind reports False.
        ''' </summary>
        Shared Function GetIsRead(item As Independentsoft.Exchange.Item) As Boolean
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Return CType(item, Independentsoft.Exchange.Message).IsRead
            End If
            If TypeOf item Is Independentsoft.Exchange.Post Then
                Return CType(item, Independentsoft.Exchange.Post).IsRead
            End If
            Return False
        End Function
        ''' <summary>
        ''' Any other item kind gets an empty string rather than Nothing.
        ''' </summary>
        Shared Function GetInternetMessageId(item As Independentsoft.Exchange.Item) As String
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Return CType(item, Independentsoft.Exchange.Message).InternetMessageId
            End If
            If TypeOf item Is Independentsoft.Exchange.Post Then
                Return CType(item, Independentsoft.Exchange.Post).InternetMessageId
            End If
            Return String.Empty
        End Function
        ''' <summary>
        ''' Resolves an item's parent folder to a path string. The folder is looked up in
        ''' _folderTable by id; on a miss it is fetched from the service and added, so each unknown
        ''' parent costs one request per Open. The name from GetFolderName then loses its first
        ''' character and is URL-decoded. The FolderFilter and IsPersonalFolder checks in
        ''' AddMessageInfo receive this form.
        ''' </summary>
        Public Function GetFolder(item As Independentsoft.Exchange.Item) As String
            Dim folder As Independentsoft.Exchange.Folder
            ' item.ParentId must be set. AddMessageInfo checks it before calling here, and the
            ' search asks for ParentId among the properties it fetches.
            If _folderTable.ContainsKey(item.ParentId.Id) Then
                folder = _folderTable(item.ParentId.Id)
            Else
                folder = _ewsService.GetFolder(item.ParentId)
                ' Cached under the fetched folder's own id, so later items in the same folder skip
                ' the request.
                _folderTable.Add(folder.FolderId.Id, folder)
            End If
            Return HttpUtility.UrlDecode(GetFolderName(folder.FolderId).Substring(1))
        End Function

        ''' <summary>
        ''' Inbox folder object, stored by Open next to the inbox display name.
        ''' </summary>
        Dim _inboxFolderObj As Independentsoft.Exchange.Folder = Nothing

        ''' <summary>
        ''' Builds the MessageInfo the archiver consumes from one EWS item; anything that is not a
        ''' Message gives Nothing. Text in errMsg is logged in Finally together with the subject,
        ''' including when an exception is rethrown. A skipped item therefore leaves a verbose log
        ''' line naming it.
        ''' </summary>
        Private Function GetMessageInfo(item As Independentsoft.Exchange.Item) As MessageInfo
            Dim errMsg As String = String.Empty
            Try
                If TypeOf item IsNot Independentsoft.Exchange.Message Then Return Nothing

                ' An item with no id but with a subject becomes a placeholder: IsExist is False,
                ' and both the entry id and the address hold the subject.
                If item.ItemId Is Nothing AndAlso Not String.IsNullOrEmpty(item.Subject) Then
                    'may be recoverable item
                    Dim tempInfo As New MessageInfo With {.IsExist = False, .EntryId = item.Subject}
                    tempInfo.Address = tempInfo.EntryId
                    Return tempInfo
                End If

                Dim res As New MessageInfo()

                res.IsExist = True

                ' An item with no class cannot be categorised, so Nothing goes back and the
                ' Finally block logs why.
                If String.IsNullOrEmpty(item.ItemClass) Then
                    errMsg = "Item has no item class property"
                    Return Nothing
                End If
                ' Stored lowercase, so consumers compare against lowercase class names.
                res.MessageClass = item.ItemClass.ToLower
                res.Path = GetFolder(item)
                res.EntryId = item.ItemId.Id


                ' The entry id doubles as the address used by later lookups.
                res.Address = res.EntryId
                res.LastModified = item.LastModifiedTime
                If item IsNot Nothing Then
                    res.Unread = Not GetIsRead(item)
                    res.DateRecieved = GetRecevedTime(item)

                    ' Years before 1990 count as unset. Example: a Message whose ReceivedTime is
                    ' in year 1601 falls back to SentTime; if that is also before 1990,
                    ' LastModifiedTime is used.
                    If res.DateRecieved.Year < 1990 Then
                        res.DateRecieved = GetSentTime(item)
                    End If
                    If res.DateRecieved.Year < 1990 Then
                        res.DateRecieved = item.LastModifiedTime
                    End If

                    ' Compares the raw times again, not the fallback result. A message received at
                    ' 10:00 but sent at 10:05 gets 10:05, and whenever the received time is
                    ' earlier than the sent time, the sent time wins even over the fallbacks
                    ' above.
                    If GetRecevedTime(item) < GetSentTime(item) Then
                        res.DateRecieved = GetSentTime(item)
                    End If
                    res.MessageID = GetInternetMessageId(item)

                    ' The Sender mailbox is preferred. From fills in only the name or the address
                    ' that Sender left empty.
                    If GetSender(item) IsNot Nothing Then
                        res.SenderName = GetSender(item).Name
                        res.SenderEmailAddress = GetSender(item).EmailAddress
                    End If
                    If GetFrom(item) IsNot Nothing Then
                        If String.IsNullOrEmpty(res.SenderName) Then
                            res.SenderName = GetFrom(item).Name
                        End If

                        If String.IsNullOrEmpty(res.SenderEmailAddress) Then
                            res.SenderEmailAddress = GetFrom(item).EmailAddress
                        End If
                    End If
                Else
                    res.DateRecieved = Now
                End If

                res.Subject = item.Subject
                ' The raw EWS item travels with the MessageInfo under "msgobj" for later steps.
                res.Properties.Add("msgobj", item)
                ' File name is the subject plus ".eml", or "No subject.eml" when the subject is
                ' empty. The subject text is used as it is.
                res.Filename = IIf(String.IsNullOrEmpty(item.Subject), "No subject", item.Subject) + ".eml"
                'for journalmailbox add another extra mail (eml) with text body (better readable)
                'and his attachments

                If (IsJournalMailbox = True) Then
                    ' A second GetMessage call fetches the plain and HTML bodies and the
                    ' attachments. The DateRange search does not request these.
                    Dim propsJournal As New List(Of PropertyPath)
                    propsJournal.Add(ItemPropertyPath.BodyPlainText)
                    propsJournal.Add(ItemPropertyPath.BodyHtmlText)
                    propsJournal.Add(ItemPropertyPath.Attachments)
                    Dim journalMessage As Message = _ewsService.GetMessage(item.ItemId, propsJournal)
                    Dim textBody As String = journalMessage.BodyPlainText
                    If (String.IsNullOrEmpty(textBody)) Then
                        ' An empty journal body is only logged here. Processing goes on with it.
                        Logger.Error(Nothing, "Journal message {0} has no textbody with message information", item.Subject)
                    End If
                    ' Only the first attachment's id is kept, under "msgattachid".
                    res.Properties.Add("msgattachid", journalMessage.Attachments(0).Id)
                    ' Parses "Key: value" lines from the report body. The key is the text before
                    ' the first colon, compared in lowercase; the value is the rest, trimmed.
                    ' Example: "Subject: Re: Offer" gives key "subject" and value "Re: Offer",
                    ' which replaces the subject. Lines with no colon, or with a colon first, are
                    ' ignored, and "To" lines match a case but change nothing.
                    Dim linesSplit As String() = textBody.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    For Each lineEntry As String In linesSplit
                        Dim indexSep As Integer = lineEntry.IndexOf(":")
                        If (indexSep > 0) Then
                            Dim contentLbl As String = lineEntry.Substring(indexSep + 1).Trim
                            Select Case lineEntry.Substring(0, indexSep).ToLower
                                Case "sender"
                                    ' A Sender line sets the address to the whole value and clears
                                    ' the name. This overrides what Sender or From gave above.
                                    res.SenderName = ""
                                    res.SenderEmailAddress = contentLbl
                                Case "subject"
                                    res.Subject = contentLbl
                                Case "to"

                                Case "message-id"
                                    ' The original message id from the report is kept under
                                    ' "msgorigid". MessageID still holds the journal report's own
                                    ' id.
                                    res.Properties.Add("msgorigid", contentLbl)
                            End Select
                        End If

                    Next
                End If

                Return res
            Catch ex As Exception
                ' Adds the exception text to errMsg so the Finally log shows it, then rethrows to
                ' the caller.
                errMsg += ex.Message
                Throw
            Finally
                If Not String.IsNullOrEmpty(errMsg) Then
                    Logger.Verbose("Message is skipped for searching with reason: {0}. Message Info:{1}", errMsg, item.Subject)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Accepts a redirect only when its scheme is https. The Uri constructor throws for a
        ''' string that is not an absolute URI.
        ''' </summary>
        Public Shared Function RedirectionUrlValidationCallback(redirectionUrl As String) As Boolean
            Dim result As Boolean = False
            Dim uri As Uri = New Uri(redirectionUrl)
            If uri.Scheme = "https" Then
                result = True
            End If

            Return result
        End Function

        ''' <summary>
        ''' Finds the EWS URL for a mailbox. With Active Directory available, it first asks the
        ''' given server's autodiscover endpoint. If no provider comes back, it tries the two Office
        ''' 365 autodiscover endpoints in turn, with the cloud credentials from UserPref. It returns
        ''' the on-premises URL, the cloud URL with "|iscloud" appended, or Nothing; Open strips
        ''' that marker and treats the mailbox as cloud.
        ''' </summary>
        Private Function GetAutoDiscoverOutlookInfoNWCred(credential As System.Net.NetworkCredential, server As String, mailbox As String) As String
            Logger.Verbose("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoNWCred --- Server: " & server & " --- Mailbox: " & mailbox)
            Dim result As String

            Dim Url As String = String.Empty
            Dim autodiscoverService As Independentsoft.Exchange.Autodiscover.AutodiscoverService = Nothing
            Dim outlookProvider As Independentsoft.Exchange.Autodiscover.OutlookProvider = Nothing

            ' When NoActiveDirectory is set, the on-premises query is skipped, outlookProvider
            ' stays Nothing and the cloud lookup runs.
            If Not startMod.NoActiveDirectory Then
                Dim sAutodiscURL As String = String.Format("https://{0}/autodiscover/autodiscover.xml", server)
                Logger.Verbose("clsWebservice->GetAutoDiscoverOutlookInfoNWCred - AutoDiscURL: " & sAutodiscURL)
                ' The autodiscover endpoint is formed from the server name as an https
                ' autodiscover.xml address.
                autodiscoverService = New Independentsoft.Exchange.Autodiscover.AutodiscoverService(sAutodiscURL, credential)
                Try
                    Logger.Verbose("clsWebservice->GetAutoDiscoverOutlookInfoNWCred - get AutodiscoverOutlookProvider for Mailbox: " & mailbox)
                    ' A failure here is only logged. outlookProvider stays Nothing, which sends
                    ' the method to the cloud lookup instead of throwing.
                    outlookProvider = autodiscoverService.AutodiscoverOutlookProvider(mailbox)
                Catch ex As Exception
                    Logger.Verbose("ERROR: clsWebservice->GetAutoDiscoverOutlookInfoNWCred - Exception in get AutodiscoverOutlookProvider: " & ex.Message)
                End Try
                If Not outlookProvider Is Nothing Then
                    Logger.Verbose("outlookProvider Action: " & outlookProvider.Account.Action)
                    Logger.Verbose("outlookProvider RedirectEmailAddress: " & outlookProvider.Account.RedirectEmailAddress)
                    Logger.Verbose("outlookProvider RedirectUrl: " & outlookProvider.Account.RedirectUrl)
                End If
            End If
            ' Action is compared with "redirectAddr" ignoring case. In this branch the provider is
            ' queried again for the redirect address, but the returned value comes from the Office
            ' 365 lookups below, made for the original mailbox.
            If Not outlookProvider Is Nothing AndAlso outlookProvider.Account.Action.ToLower = "redirectAddr".ToLower Then

                Logger.Verbose("redirect clsWebservice->GetAutoDiscoverOutlookInfoNWCred - get AutodiscoverOutlookProvider for Mailbox: " & outlookProvider.Account.RedirectEmailAddress)
                Try
                    Logger.Verbose("redirect clsWebservice->GetAutoDiscoverOutlookInfoNWCred - get AutodiscoverOutlookProvider for Mailbox: " & outlookProvider.Account.RedirectEmailAddress)
                    outlookProvider = autodiscoverService.AutodiscoverOutlookProvider(outlookProvider.Account.RedirectEmailAddress)
                Catch ex As Exception
                    Logger.Verbose("redirect ERROR: clsWebservice->GetAutoDiscoverOutlookInfoNWCred - Exception in get AutodiscoverOutlookProvider: " & ex.ToString)
                End Try

                Logger.Verbose("redirect clsWebservice->GetAutoDiscoverOutlookInfoNWCred - AutodiscoverOutlookProvider is Nothing, check Office365Server")
                Dim AutoDiscoverServer As String = String.Empty

                ' Cloud lookups authenticate with the cloud user and password from UserPref, not
                ' with the credential passed in.
                Dim Username As String = UserPref.CloudOptions.Username
                Dim Password As String = UserPref.CloudOptions.Password
                Dim Credential2 As New System.Net.NetworkCredential(Username, Password)

                ' The second endpoint is tried only when the first yields Nothing.
                AutoDiscoverServer = GetOffice365Server("https://autodiscover-s.outlook.com/Autodiscover/Autodiscover.xml", Credential2, mailbox)
                If AutoDiscoverServer Is Nothing Then
                    AutoDiscoverServer = GetOffice365Server("https://autodiscover-s.outlook.de/Autodiscover/Autodiscover.xml", Credential2, mailbox)
                End If

                If Not AutoDiscoverServer Is Nothing Then
                    Logger.Verbose("redirect clsWebservice->GetAutoDiscoverOutlookInfoNWCred - Return: " & AutoDiscoverServer & "|iscloud")
                    result = AutoDiscoverServer & "|iscloud"
                Else
                    Logger.Verbose("redirect clsWebservice->GetAutoDiscoverOutlookInfoNWCred - Return: AutoDiscoverServer is Nothing - Use Settings")
                    result = Nothing
                End If
            Else
                Try

                    ' No provider was found: this runs the same Office 365 fallback as the
                    ' redirect branch and returns directly.
                    If outlookProvider Is Nothing Then
                        Logger.Verbose("clsWebservice->GetAutoDiscoverOutlookInfoNWCred - AutodiscoverOutlookProvider is Nothing, check Office365Server")
                        Dim AutoDiscoverServer As String = String.Empty

                        Dim Username As String = UserPref.CloudOptions.Username
                        Dim Password As String = UserPref.CloudOptions.Password
                        Dim Credential2 As New System.Net.NetworkCredential(Username, Password)

                        AutoDiscoverServer = GetOffice365Server("https://autodiscover-s.outlook.com/Autodiscover/Autodiscover.xml", Credential2, mailbox)
                        If AutoDiscoverServer Is Nothing Then
                            AutoDiscoverServer = GetOffice365Server("https://autodiscover-s.outlook.de/Autodiscover/Autodiscover.xml", Credential2, mailbox)
                        End If

                        If Not AutoDiscoverServer Is Nothing Then
                            Logger.Verbose("clsWebservice->GetAutoDiscoverOutlookInfoNWCred - Return: " & AutoDiscoverServer & "|iscloud")
                            result = AutoDiscoverServer & "|iscloud"
                        Else
                            Logger.Verbose("clsWebservice->GetAutoDiscoverOutlookInfoNWCred - Return: AutoDiscoverServer is Nothing")
                            result = Nothing
                        End If
                        Return result
                    End If

                    ' Everything from here to the end of the Try only logs autodiscover details.
                    ' Only ExchangeWebServiceUrl feeds the result, and Url stays empty if the
                    ' answer has no Exchange protocol section.
                    Dim autodiscoverUser As Independentsoft.Exchange.Autodiscover.User = outlookProvider.User
                    If Not autodiscoverUser Is Nothing Then
                        Logger.Verbose("DisplayName = " & autodiscoverUser.DisplayName)
                        Logger.Verbose("DeploymentId = " & autodiscoverUser.DeploymentId)
                        Logger.Verbose("LegacyDN = " & autodiscoverUser.LegacyDN)
                    End If

                    Dim account As Independentsoft.Exchange.Autodiscover.Account = outlookProvider.Account

                    If Not account Is Nothing Then
                        Dim exchangeProtocol As Independentsoft.Exchange.Autodiscover.ExchangeProtocol = account.ExchangeProtocol
                        Dim webProtocol As Independentsoft.Exchange.Autodiscover.WebProtocol = account.WebProtocol

                        If Not exchangeProtocol Is Nothing Then
                            Logger.Verbose("Server = " & exchangeProtocol.Server)
                            Logger.Verbose("ServerDN = " & exchangeProtocol.ServerDN)
                            Logger.Verbose("ServerVersion = " & exchangeProtocol.ServerVersion)
                            Logger.Verbose("ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                            Logger.Verbose("AuthenticationPackage = " & exchangeProtocol.AuthenticationPackage)
                            Logger.Verbose("MailboxDatabaseLegacyDN = " & exchangeProtocol.MailboxDatabaseLegacyDN)
                            Logger.Verbose("AvailabilityServiceUrl = " & exchangeProtocol.AvailabilityServiceUrl)
                            ' The on-premises EWS URL becomes the result, without the "|iscloud"
                            ' marker.
                            Url = exchangeProtocol.ExchangeWebServiceUrl
                            Logger.Verbose("ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)
                            Logger.Verbose("OfflineAddressBookUrl = " & exchangeProtocol.OfflineAddressBookUrl)
                            Logger.Verbose("OutOfOfficeUrl = " & exchangeProtocol.OutOfOfficeUrl)
                            Logger.Verbose("UnifiedMessagingServiceUrl = " & exchangeProtocol.UnifiedMessagingServiceUrl)
                        End If

                        If Not webProtocol Is Nothing Then
                            If Not webProtocol.InternalAccess Is Nothing Then
                                Dim urls As IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.InternalAccess.OutlookWebAccessUrls

                                For i As Integer = 0 To urls.Count - 1
                                    Logger.Verbose("OWA Url = " & urls(i).Url)

                                    For j As Integer = 0 To urls(i).AuthenticationMethods.Count - 1
                                        Logger.Verbose("OWA Authentication = " & urls(i).AuthenticationMethods(j).ToString())
                                    Next
                                Next
                            End If

                            If Not webProtocol.ExternalAccess Is Nothing Then
                                Dim urls As IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.ExternalAccess.OutlookWebAccessUrls

                                For i As Integer = 0 To urls.Count - 1
                                    Logger.Verbose("OWA Url = " & urls(i).Url)

                                    For j As Integer = 0 To urls(i).AuthenticationMethods.Count - 1
                                        Logger.Verbose("OWA Authentication = " & urls(i).AuthenticationMethods(j).ToString())
                                    Next
                                Next
                            End If
                        End If
                    End If

                    Logger.Verbose("---Autodiscover Outlook END --- Return value: " & Url)
                    result = Url
                Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
                    Logger.Verbose("Error: " & ex.Message)
                    Throw New Exception(ex.Message.ToString)
                Catch ex As WebException
                    Logger.Verbose("Error: " & ex.Message)
                    Throw New Exception(ex.Message.ToString)
                End Try
            End If
            Return result
        End Function
        ''' <summary>
        ''' Asks one Office 365 autodiscover endpoint for the mailbox's ExternalEwsUrl, with
        ''' automatic redirects turned off. It returns that value, or Nothing when there is no user
        ''' response, no setting, or a service or web error. An error code in the first user
        ''' response is thrown as a plain Exception, which the catches below do not handle. That
        ''' exception reaches the caller, so the second endpoint is not tried.
        ''' </summary>
        Private Function GetOffice365Server(sAutodiscoverUrl As String, credential As System.Net.NetworkCredential, mailbox As String) As String
            Logger.Verbose("GetOffice365Server " & sAutodiscoverUrl)
            Dim autodiscoverService As New Independentsoft.Exchange.Autodiscover.AutodiscoverService(sAutodiscoverUrl, credential)
            autodiscoverService.AllowAutoRedirect = False
            Try
                Dim requestedSettings As New List(Of Independentsoft.Exchange.Autodiscover.UserSettingName)
                requestedSettings.Add(Independentsoft.Exchange.Autodiscover.UserSettingName.ExternalEwsUrl)
                Dim resp As Independentsoft.Exchange.Autodiscover.GetUserSettingsResponse = autodiscoverService.GetUserSettings(mailbox, requestedSettings)
                If resp.UserResponses.Count > 0 Then
                    If resp.UserResponses(0).ErrorCode <> Independentsoft.Exchange.Autodiscover.ErrorCode.NoError Then
                        Throw New Exception(resp.UserResponses(0).ErrorCode.ToString())
                    End If

                    Dim setting As Independentsoft.Exchange.Autodiscover.UserSetting
                    setting = resp.UserResponses(0).UserSettings(Independentsoft.Exchange.Autodiscover.UserSettingName.ExternalEwsUrl)

                    If Not setting Is Nothing Then
                        Logger.Verbose("ExternalEwsUrl=" & setting.Value)
                        Return setting.Value
                    End If

                End If

            Catch ex As Independentsoft.Exchange.ServiceRequestException
                Logger.Verbose("GetOffice365Server Error: " & ex.Message)
            Catch ex As WebException
                Logger.Verbose("GetOffice365Server Error: " & ex.Message)
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Stamps the item private. It writes the configured header property as "true" and, for
        ''' MarkPrio "LOW", "NORMAL" or "HIGH", sets Importance to match; any other MarkPrio value
        ''' leaves Importance unchanged. The update is sent to the server at once. Failures are
        ''' logged and swallowed, so the search goes on.
        ''' </summary>
        Private Sub MarkPrivate(ByVal item As Independentsoft.Exchange.Item)
            Try
                Dim props As New List(Of Independentsoft.Exchange.Property)
                props.Add(New ExtendedProperty(PrivateMailPropertyPath, "true"))
                Select Case MasterDB.Preferences.Instance.MarkPrio
                    Case "LOW"
                        props.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Importance.Low.ToString))
                    Case "NORMAL"
                        props.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Importance.Normal.ToString))
                    Case "HIGH"
                        props.Add(New Independentsoft.Exchange.Property(ItemPropertyPath.Importance, Importance.High.ToString))
                End Select
                Logger.Warning("Mark item {0}\{1} as private. Setting header {2} and prio:{3}", GetFolder(item), item.Subject, MasterDB.Preferences.Instance.PrivateMailHeader, MasterDB.Preferences.Instance.MarkPrio)

                _ewsService.UpdateItem(item.ItemId, props)
            Catch ex As Exception
                Logger.Error(ex, "FAILED: mark item {0}\{1} as private", GetFolder(item), item.Subject)
            End Try
        End Sub

        ''' <summary>
        ''' Prepares the reader, in this order: set TLS 1.2 if asked, build the network credential,
        ''' choose the EWS URL, then create the service with that credential or through GetToken.
        ''' After that it sets the server version, reads the standard folder names, rebuilds the
        ''' folder table and creates missing personal folders. Searches, lookups and RuleWorker all
        ''' depend on what this leaves behind.
        ''' </summary>
        Public Overrides Sub Open()
            Logger.Info("Opening mailbox {0} with Version {1}", UserMail, myProductVersion)
            Dim exchangeCredential As System.Net.NetworkCredential = Nothing
            If UseTLS12 Then
                Logger.Info(String.Format("Protocol need set to : {0}", "TLS 1.2"))
                ' ServicePointManager.SecurityProtocol is process-wide, so this affects every
                ' later HTTPS connection in the process, not only this mailbox.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Logger.Info(String.Format("Protocol is set to : {0}", "TLS 1.2"))
            End If

            ' When everything runs inside the cloud portal, no credential is built and
            ' exchangeCredential stays Nothing. The OAuth path through GetToken then has to create
            ' the service.
            If MasterDB.Preferences.Instance.AllInsideCICloudPortal = False Then
                ' A configured service account overrides the reader's own Username, Password and
                ' Domain. Its domain is passed only when one is set.
                If Not MasterDB.Preferences.Instance.OtherExchangeUser = "" Then
                    If Not MasterDB.Preferences.Instance.OtherExchangeDomain = "" Then
                        Logger.Info("Use Exchange User {0} and Domain {1} from Setting", MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangeDomain)

                        exchangeCredential = New System.Net.NetworkCredential(MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangePassword, MasterDB.Preferences.Instance.OtherExchangeDomain)
                    Else
                        Logger.Info("Use just Exchange User {0} from Setting", MasterDB.Preferences.Instance.OtherExchangeUser)

                        exchangeCredential = New System.Net.NetworkCredential(MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangePassword)

                    End If
                Else
                    exchangeCredential = New System.Net.NetworkCredential(Username, Password, Domain)
                End If
            End If

            ' Starting URL, built from the reader's Server with the https scheme when UseSSL is
            ' set and http otherwise.
            Dim sWebserviceUrl As String = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL = True, "https", "http"), Server)
            Logger.Verbose("Url calculated from Settings: {0}", sWebserviceUrl)

            ' Without multi-server, the global ExchangeServer replaces the reader's Server.
            If MasterDB.Preferences.Instance.AllInsideCICloudPortal = False Then
                If MasterDB.Preferences.Instance.MultiServer = False Then
                    sWebserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL = True, "https", "http"), MasterDB.Preferences.Instance.ExchangeServer)
                    Logger.Verbose("Url from Settings, while no Multiserver: {0}", sWebserviceUrl)
                End If
            End If

            ' A URL containing "outlook.office" or "partner.outlook.cn" counts as cloud. IsCloud
            ' later decides whether OAuth may be used.
            Dim IsCloud = False
            If sWebserviceUrl.ToLower.Contains("outlook.office") Then
                IsCloud = True
            End If

            If sWebserviceUrl.ToLower.Contains("partner.outlook.cn") Then
                IsCloud = True
            End If

            ' With multi-server, the URL first falls back to the global server; autodiscover for
            ' UserMail may then replace it. Any failure in this block is only logged, and the
            ' fallback URL stays.
            If (MasterDB.Preferences.Instance.MultiServer) Then

                sWebserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL = True, "https", "http"), MasterDB.Preferences.Instance.ExchangeServer)
                Logger.Verbose("Url used from Settings, while Autodiscover: {0}", sWebserviceUrl)
                Try
                    Dim sAutodiscoverUrl As String = String.Empty
                    Logger.Verbose("Calculate Autodiscover from Server: {0}", MasterDB.Preferences.Instance.ExchangeServer)
                    Logger.Info("--- Credentials Autodiscover ---")

                    Logger.Info("User: " & exchangeCredential.UserName)
                    Logger.Info("Domain: " & exchangeCredential.Domain)
                    sAutodiscoverUrl = GetAutoDiscoverOutlookInfoNWCred(exchangeCredential, MasterDB.Preferences.Instance.ExchangeServer, UserMail)

                    Logger.Verbose("Url autodiscover: {0}", sAutodiscoverUrl)

                    If Not String.IsNullOrEmpty(sAutodiscoverUrl) Then
                        ' The "|iscloud" suffix from the Office 365 path marks the mailbox as
                        ' cloud and is removed before the URL is used.
                        If sAutodiscoverUrl.ToLower.EndsWith("|iscloud") Then
                            IsCloud = True
                        End If
                        sAutodiscoverUrl = sAutodiscoverUrl.Replace("|iscloud", "")
                        sWebserviceUrl = sAutodiscoverUrl
                        Logger.Verbose("Use Autodiscover Url while multiserver is activated: {0}", sWebserviceUrl)
                    Else
                        ' No autodiscover result for a cloud user: the URL is built from the
                        ' configured cloud server. When none is set, the default Office 365 server
                        ' is used and written back into UserPref.
                        If String.IsNullOrEmpty(sAutodiscoverUrl) AndAlso _UserPref.IsCloud Then
                            If String.IsNullOrEmpty(_UserPref.CloudOptions.CloudServer) Then
                                _UserPref.CloudOptions.CloudServer = "outlook.office365.com"
                            End If
                            sWebserviceUrl = String.Format("{0}://{1}/ews/Exchange.asmx", IIf(UseSSL = True, "https", "http"), _UserPref.CloudOptions.CloudServer)
                            IsCloud = True

                            Logger.Verbose("Autodiscover Url is empty. Use Cloud Url calculated from Settings: {0}", sWebserviceUrl)
                        Else
                            Logger.Verbose("Autodiscover Url is empty. Use Url calculated from Settings: {0}", sWebserviceUrl)
                        End If

                    End If

                Catch ex As Exception
                    Logger.Verbose("ERROR Autodiscover: {0}", ex.ToString)
                End Try
            End If
            ' The final URL is kept in the shared field for other code that needs it.
            _webserviceUrl = sWebserviceUrl
            Logger.Verbose("Url: {0}", sWebserviceUrl)

            ' The OAuth preference counts only for cloud mailboxes. For on-premises URLs it is
            ' forced off and the credential path runs.
            Dim useNTAuthentication As Boolean = MasterDB.Preferences.Instance.UseOauth

            If Not IsCloud = True Then
                useNTAuthentication = False
            End If
            If MasterDB.Preferences.Instance.AllInsideCICloudPortal = False Then

                If useNTAuthentication = False Then
                    Logger.Info("--- Credentials Open EwsService---")

                    Logger.Info("User: " & exchangeCredential.UserName)
                    Logger.Info("Domain: " & exchangeCredential.Domain)

                    ' The credential-based service impersonates UserMail and also sends UserMail
                    ' in the X-AnchorMailbox header, which Exchange uses to route requests to that
                    ' mailbox.
                    _ewsService = New Independentsoft.Exchange.Service(sWebserviceUrl, exchangeCredential)
                    ' Timeout is multiplied by 1000 before it reaches the service, so a setting of
                    ' 120 becomes 120000.
                    _ewsService.Timeout = Timeout * 1000

                    Logger.Verbose("Setting impersonation to {0}", UserMail)
                    _ewsService.Headers("X-AnchorMailbox") = UserMail
                    _ewsService.ExchangeImpersonation = New Independentsoft.Exchange.Identity(UserMail)
                End If
            End If
            ' The OAuth path runs only when no service exists yet, the portal is verified and
            ' OAuth applies. The calls below need _ewsService, which one of these two paths must
            ' have created.
            If _ewsService Is Nothing Then
                If MasterDB.Preferences.Instance.IsCIPVerified = True Then
                    If useNTAuthentication = True Then
                        GetToken(MasterDB.Preferences.Instance.WebCode, MasterDB.Preferences.Instance.CustomerID)
                    End If

                End If
            End If

            _mailbox = UserMail
            _ewsMailbox = New Independentsoft.Exchange.Mailbox(UserMail)



            Logger.Verbose("Getting mailbox root folder")
            ' Root of the impersonated mailbox; the folder table below is rebuilt starting from
            ' it.
            _ewsMailboxRoot = New Independentsoft.Exchange.StandardFolderId(StandardFolder.Root, _ewsMailbox)

            _ewsService.KeepAlive = False

            ' WebServiceHelper works out the server version against the live service. This
            ' replaces the Exchange2016 value that GetToken sets.
            _ewsService.RequestServerVersion = WebServiceHelper.HandleExchangeVersion(_ewsService, Logger)

            Logger.Verbose("Getting deleted items folder")
            ' Only the display names of the standard folders are kept, as the server returns them.
            ' Each GetFolder is one request, and any failure ends Open.
            Dim deletedFolderId As New Independentsoft.Exchange.StandardFolderId(StandardFolder.DeletedItems, _ewsMailbox)
            Dim delFolder As Independentsoft.Exchange.Folder = _ewsService.GetFolder(deletedFolderId)
            _deletedFolder = delFolder.DisplayName

            Logger.Verbose("Getting drafts folder")
            Dim draftFolderId As New Independentsoft.Exchange.StandardFolderId(StandardFolder.Drafts, _ewsMailbox)
            Dim draftFolderItem As Independentsoft.Exchange.Folder = _ewsService.GetFolder(draftFolderId)
            _draftFolder = draftFolderItem.DisplayName

            Logger.Verbose("Getting inbox folder")
            Dim inboxFolderId As New Independentsoft.Exchange.StandardFolderId(StandardFolder.Inbox, _ewsMailbox)
            Dim inboxFolderItem As Independentsoft.Exchange.Folder = _ewsService.GetFolder(inboxFolderId)
            _inboxFolder = inboxFolderItem.DisplayName
            _inboxFolderObj = inboxFolderItem


            Logger.Verbose("Getting sent items folder")
            Dim sentFolderId As New Independentsoft.Exchange.StandardFolderId(StandardFolder.SentItems, _ewsMailbox)
            Dim sentFolderItem As Independentsoft.Exchange.Folder = _ewsService.GetFolder(sentFolderId)
            _sentFolder = sentFolderItem.DisplayName

            Logger.Verbose("Getting junk email folder")
            Dim junkFolderId As New Independentsoft.Exchange.StandardFolderId(StandardFolder.JunkEmail, _ewsMailbox)
            Dim junkFolderItem As Independentsoft.Exchange.Folder = _ewsService.GetFolder(junkFolderId)
            _junkFolder = junkFolderItem.DisplayName


            ' The table is rebuilt on every Open: the root goes in first, then
            ' SearchFolderStructure is given the table and the root id. GetFolder and the
            ' DateRange search rely on this table. Any failure here is logged and rethrown, ending
            ' Open.
            _folderTable.Clear()
            Try
                Logger.Verbose("Reading mailbox folder")
                Dim rootFolder As Independentsoft.Exchange.Folder = _ewsService.GetFolder(_ewsMailboxRoot)
                _folderTable.Add(rootFolder.FolderId.Id, rootFolder)
                _rootFolderId = rootFolder.FolderId

                SearchFolderStructure(_folderTable, _rootFolderId)

                Logger.Verbose("Folder structure")
                ' Logging only. A folder whose name cannot be resolved is skipped silently.
                For Each it As KeyValuePair(Of String, Independentsoft.Exchange.Folder) In _folderTable
                    Try
                        Dim folderName As String = GetFolderName(it.Value.FolderId)
                        Logger.Verbose("FolderName: {0}", folderName)
                    Catch
                    End Try
                Next
                Logger.Verbose("Total folders count of mailbox: {0}", _folderTable.Count)
            Catch ex As Exception
                Logger.Error(ex, "Failed to read folder structure of mailbox")
                Throw
            End Try

            ' Each ";"-separated personal folder name is made absolute and created when it does
            ' not exist. Example: "Private;Archive/Own" is checked as "/Private" and
            ' "/Archive/Own". A failure for one name is logged with the whole setting, and the
            ' remaining names are still tried.
            If MasterDB.Preferences.Instance.CreatePersonalFolder Then
                If Me.ArchiveOptions IsNot Nothing Then
                    If Not String.IsNullOrEmpty(Me.ArchiveOptions.IgnorePersonalFolderName) Then
                        'its an path

                        For Each fld As String In Me.ArchiveOptions.IgnorePersonalFolderName.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                            Try
                                If Not String.IsNullOrEmpty(fld) AndAlso Not fld.StartsWith("/") Then
                                    fld = "/" & fld
                                End If
                                If GetFolderByPath(fld) Is Nothing Then
                                    Logger.Warning("Creating personal folder {0}", fld)
                                    EnsureFolderExist(fld)
                                End If
                            Catch ex As Exception
                                Logger.Error(ex, "Failed to create personal folder :{0}", Me.ArchiveOptions.IgnorePersonalFolderName)
                            End Try
                        Next
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gets an OAuth access token through the portal web requests and attaches it to the
        ''' service. Both the token response and the customer lookup must report "ok". The
        ''' customer's Office endpoint, defaulting to the Office 365 server, is used only when no
        ''' service exists yet. Every failure, including the explicit checks, is rethrown wrapped as
        ''' "Error in prepare OAUTH" with the full original text.
        ''' </summary>
        Public Overrides Sub GetToken(webCode As String, customerID As String)
            Try

                ' Call the WebRequest with webCode and customerID for OUTLOOK
                Dim wr As WebRequestToken = New WebRequestToken(webCode, customerID)
                Dim rs As RequestTypes.returnString = wr.GetToken(False)

                If Not rs.responseState = "ok" Then
                    Throw New Exception(rs.responseValue)
                End If

                'need office_EndPoint -> for EWS-Requests send directly to Office
                Dim wrp = New WebRequestPage(webCode, customerID)

                Dim cm As RequestTypes.returnCustomer = wrp.GetCustomerId
                If Not cm.responseState = "ok" Then
                    Throw New Exception(cm.responseValue)
                End If

                Logger.Verbose("Office Endpoint from Request: {0}", cm.customer_OfficeEndPoint)
                If String.IsNullOrEmpty(cm.customer_OfficeEndPoint) Then
                    cm.customer_OfficeEndPoint = "outlook.office365.com"
                End If
                If _ewsService Is Nothing Then
                    _ewsService = New Independentsoft.Exchange.Service(String.Format("https://{0}/EWS/Exchange.asmx", cm.customer_OfficeEndPoint))
                End If
                ' Set on every call, including when an existing service is reused. Open later
                ' replaces it with the version WebServiceHelper works out.
                _ewsService.RequestServerVersion = RequestServerVersion.Exchange2016

                If rs.returnValue Is Nothing Then
                    Throw New Exception("TOKEN is nothing! Login at GALVENO-Cloud-Portal and make sure Token exist for Impersonation.")
                End If
                ' cb is late-bound. Indexing it with "access_token" needs the JSON to be an object
                ' with that member; otherwise the outer catch wraps the failure.
                Dim cb = JsonConvert.DeserializeObject(rs.returnValue)

                _ewsService.OAuthToken = New Independentsoft.Exchange.OAuthToken(cb("access_token").ToString)

                Logger.Verbose(String.Format("TOKEN REFRESH... Setting impersonation to {0}", UserMail))
                ' Impersonation and the anchor header are set again on each token refresh,
                ' matching the credential path in Open.
                _ewsService.Headers("X-AnchorMailbox") = UserMail
                _ewsService.ExchangeImpersonation = New Independentsoft.Exchange.Identity(UserMail)

            Catch ex As Exception
                Throw New Exception("Error in prepare OAUTH: " & ex.ToString)
            End Try

        End Sub
        ''' <summary>
        ''' Reads expires_on as Unix seconds and accepts the token only while more than five minutes
        ''' remain, comparing in UTC. Example: with expiry at 12:00 UTC, a check at 11:54 gives
        ''' 11:59, which is earlier, so True; a check at 11:56 gives 12:01, so False. A missing or
        ''' unparsable value gives False.
        ''' </summary>
        Public Function TokenIsStillValid(TokenObject As Newtonsoft.Json.Linq.JObject) As Boolean
            Dim ExpiresS As Double
            Try
                ExpiresS = CDbl(TokenObject("expires_on"))
                Dim DoesExpireOn As DateTime = WebserviceMailbox.GetDateTimeFromTimestamp(ExpiresS)
                Dim CompareTime As DateTime = Now
                CompareTime = CompareTime.ToUniversalTime
                If CompareTime.AddMinutes(5) < DoesExpireOn Then
                    Return True
                End If

            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Adds the seconds to the Unix epoch start, so 86400 gives exactly one day after it. The
        ''' result has no DateTimeKind set, and TokenIsStillValid compares it with a UTC time.
        ''' </summary>
        Public Shared Function GetDateTimeFromTimestamp(timestamp As Double) As DateTime
            Dim unixBeginning = New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Return unixBeginning.AddSeconds(timestamp)
        End Function

        ''' <summary>
        ''' Applies the configured move rules. Each rule is a ";"-separated string: status, action,
        ''' source, destination path and a day count, and only rules whose status is "active" run.
        ''' Example: "active;move;inbox;Done;30" moves inbox messages received at least 15 minutes
        ''' ago to "/Done". Service and web errors end only the current rule. Any other error ends
        ''' the whole pass through the outer catch, such as a rule with fewer than five fields or a
        ''' non-numeric day count.
        ''' </summary>
        Public Overrides Sub RuleWorker()
            Try

                If MasterDB.Preferences.Instance.ArchiveOptions.Rules IsNot Nothing Then
                    Dim MR As List(Of String) = MasterDB.Preferences.Instance.ArchiveOptions.Rules

                    If MR.Count = 0 Then Exit Sub
                    Logger.Info("Start BETA - RuleWork for {0}", UserMail)
                    For i = 0 To MR.Count - 1
                        Dim RA As String() = MR(i).Split(New Char() {";"c})

                        If RA(0).ToLower = "active" Then
                            Try
                                Dim moveToFolderDest As String = RA(3)
                                If Not moveToFolderDest.StartsWith("/") Then
                                    moveToFolderDest = "/" & moveToFolderDest
                                End If
                                Dim moveToDays As Integer = RA(4)


                                Dim GetDestFolder As Independentsoft.Exchange.Folder = GetFolderByPath(moveToFolderDest)


                                ' Return leaves RuleWorker, so a missing destination folder also
                                ' stops every rule after this one.
                                If GetDestFolder Is Nothing Then
                                    Logger.Info("RuleWork - Folder not Found! {0}", moveToFolderDest)
                                    Return
                                End If
                                ' Only messages received at least 15 minutes before this point are
                                ' selected, paged 100 at a time.
                                Dim srv3 = New Independentsoft.Exchange.IsLessThanOrEqualTo(Independentsoft.Exchange.MessagePropertyPath.ReceivedTime, Date.Now.AddMinutes(-15))
                                Dim offset1 = 0
                                While True
                                    Dim pageView = New Independentsoft.Exchange.IndexedPageView(offset1, Independentsoft.Exchange.IndexBasePoint.Beginning, 100)

                                    Dim searchResult As Independentsoft.Exchange.FindItemResponse = Nothing
                                    Dim moved As Integer = 0
                                    ' The source must be "inbox" or "senditems". Any other value
                                    ' leaves searchResult Nothing and ends this rule.
                                    Select Case RA(2).ToLower
                                        Case "inbox"
                                            searchResult = _ewsService.FindItem(Independentsoft.Exchange.StandardFolder.Inbox, MessagePropertyPath.AllPropertyPaths, CType(srv3, Independentsoft.Exchange.Restriction), pageView)

                                        Case "senditems"
                                            searchResult = _ewsService.FindItem(Independentsoft.Exchange.StandardFolder.SentItems, MessagePropertyPath.AllPropertyPaths, CType(srv3, Independentsoft.Exchange.Restriction), pageView)

                                    End Select

                                    If searchResult Is Nothing Then
                                        Exit While
                                    End If

                                    For it1 = 0 To searchResult.Items.Count - 1
                                        Dim msg As Independentsoft.Exchange.Item = searchResult.Items(it1)
                                        If TypeOf (msg) Is Independentsoft.Exchange.Message Then
                                            Dim ArchiveMsg = CType(msg, Independentsoft.Exchange.Message)

                                            Select Case RA(1).ToLower
                                                ' "move" is the only action handled. With any other
                                                ' action nothing is moved, and paging runs through
                                                ' the folder unchanged.
                                                Case "move"
                                                    _ewsService.MoveItem(ArchiveMsg.ItemId, GetDestFolder.FolderId)
                                                    moved += 1
                                            End Select
                                            Dim EntryID = searchResult.Items(0).ItemId
                                        End If


                                    Next
                                    ' Paging ends when the returned offset reaches the total in
                                    ' view. Example: a page at offset 0 returns offset 100 of 250
                                    ' with 40 items moved, so the next page starts at 60.
                                    If searchResult.IndexedPagingOffset >= searchResult.TotalItemsInView Then
                                        Exit While
                                    Else
                                        ' Moved items leave the view, so the next page starts that many items earlier.
                                        offset1 = searchResult.IndexedPagingOffset - moved
                                    End If
                                End While

                            Catch ex As Independentsoft.Exchange.ServiceRequestException
                                Logger.Error(ex, "RuleWork failed: {0}", ex.XmlMessage)
                            Catch ex As WebException
                                Logger.Error(ex, "RuleWork failed")
                            End Try
                        End If
                    Next

                End If

            Catch ex As Exception
                Logger.Error(ex, "Error in Ruleworker")
            End Try
        End Sub

        ''' <summary>
        ''' No folder type maps to a path in this reader; every call returns Nothing.
        ''' </summary>
        Public Overrides Function GetFolderPath(ByVal folderType As FolderType) As String
            Return Nothing
        End Function

        ''' <summary>
        ''' A value that IsMessageId accepts is looked up by Internet message id. Anything else goes
        ''' to the base class as an entry id.
        ''' </summary>
        Public Overrides Function [Exist](ByVal entryId As String, ByVal path As String) As Boolean
            If WebserviceMessageReaderBase.IsMessageId(entryId) Then
                Return GetMessageByMessageId(entryId).Count > 0
            Else
                Return MyBase.Exist(entryId, path)
            End If
        End Function

        ''' <summary>
        ''' Only the first message with that id is returned, completed by FillMessageProperties.
        ''' Nothing comes back when there is no match.
        ''' </summary>
        Public Overrides Function GetMessageInfoByMessageId(ByVal messageId As String) As MessageInfo
            For Each item As Independentsoft.Exchange.Message In GetMessageByMessageId(messageId)
                Dim messageInfo = GetMessageInfo(item)
                FillMessageProperties(messageInfo)
                Return messageInfo

            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Fetches the item by entry id and completes the result. Any error, including an unknown
        ''' id, is logged and turned into Nothing.
        ''' </summary>
        Public Overrides Function GetMessageInfoByEntryId(ByVal entryId As String) As MessageInfo
            Try
                Dim messageInfo As MessageInfo = GetMessageInfo(_ewsService.GetItem(entryId))
                FillMessageProperties(messageInfo)
                Return messageInfo

            Catch ex As Exception
                Logger.Error(ex, "Error in GetMessageInfoByEntryId: " & ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Enumerator for one background search. The worker fills _items while the consumer calls
        ''' MoveNext, and both sides lock on _worker when they change the list. MoveNext re-sorts
        ''' the buffer by received date only when items arrived since the last sort, then removes
        ''' and returns the oldest. Items found later with older dates still come after the items
        ''' already handed out.
        ''' </summary>
        Private Class AsyncFinderEnumerator
            Implements IEnumerator(Of MessageInfo)
            Implements IComparer(Of MessageInfo)

            ''' <summary>
            ''' Set by the worker's completion handler and thrown from MoveNext, so a failed search
            ''' surfaces on the consumer's thread.
            ''' </summary>
            Private _error As Exception = Nothing
            ''' <summary>
            ''' Cancellation is enabled so Dispose can stop the search loops through
            ''' CancellationPending.
            ''' </summary>
            Private WithEvents _worker As New System.ComponentModel.BackgroundWorker() With {.WorkerSupportsCancellation = True}
            Private _current As MessageInfo = Nothing
            Private _items As New List(Of MessageInfo)
            ''' <summary>
            ''' True when items were added since the last sort; MoveNext sorts only then.
            ''' </summary>
            Private _itemsChanged As Boolean = True
            ''' <summary>
            ''' Counts every item accepted into the buffer, recovered items included, for the final
            ''' log line. It does not drop as items are handed out.
            ''' </summary>
            Private _totalItems As Integer = 0

            Public ReadOnly Property IsBusy()
                Get
                    Return _worker.IsBusy
                End Get
            End Property

            Public Property MessageReader As WebserviceMailbox
            Public Property SearchOptions() As SearchOptions

            ''' <summary>
            ''' Does nothing while the worker is still running. Otherwise it clears the previous
            ''' error and starts DoWork.
            ''' </summary>
            Public Sub Start()
                If Not _worker.IsBusy Then
                    _error = Nothing
                    _worker.RunWorkerAsync()
                End If
            End Sub

            Public ReadOnly Property Current() As MessageInfo Implements System.Collections.Generic.IEnumerator(Of MessageInfo).Current
                Get
                    Return _current
                End Get
            End Property

            Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _current
                End Get
            End Property
            ''' <summary>
            ''' Set at construction and again when DoWork starts; ShouldWait measures its 25 seconds
            ''' from this time.
            ''' </summary>
            Dim _startTime As DateTime = DateTime.Now
            ''' <summary>
            ''' Decides whether MoveNext keeps blocking while the worker runs. With no items it
            ''' always waits. In DateRange mode over the whole time range it waits for the full
            ''' search. Otherwise it starts handing out items once 25 seconds have passed since the
            ''' search began, while the search goes on.
            ''' </summary>
            Private Function ShouldWait() As Boolean
                If _items.Count = 0 Then
                    Return True
                ElseIf Me.SearchOptions.Mode = SearchOptions.SearchMode.DateRange AndAlso Me.SearchOptions.IsAllTimeRange Then
                    Return True
                Else
                    Return DateTime.Now.Subtract(_startTime).TotalSeconds < 25
                End If
            End Function

            ''' <summary>
            ''' Waits in 100 ms steps while the worker is busy and ShouldWait asks to wait, or until
            ''' cancellation is requested. It then throws any stored search error, returns False
            ''' when the buffer is empty, and otherwise hands out the oldest buffered item. After a
            ''' cancellation with nothing buffered, False comes back even while the worker is still
            ''' busy.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Do While _worker.IsBusy AndAlso ShouldWait()
                    If _worker.CancellationPending Then
                        Exit Do
                    Else
                        Thread.Sleep(100)
                    End If
                Loop
                If _error IsNot Nothing Then
                    Throw _error
                End If
                If _items.Count = 0 Then
                    _current = Nothing
                    Return False
                Else
                    SyncLock _worker
                        If _itemsChanged Then
                            ' The sort uses this class's Compare, ascending by DateRecieved.
                            ' Example: buffered items dated 10:00, 09:00 and 11:00 come out in the
                            ' order 09:00, 10:00, 11:00.
                            _items.Sort(Me)
                            _itemsChanged = False
                        End If
                        _current = _items(0)
                        _items.Remove(_current)
                        Return True
                    End SyncLock
                End If
            End Function

            ''' <summary>
            ''' Single pass only: a new search needs a new enumerator from AsyncFinder.
            ''' </summary>
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                Throw New NotSupportedException()
            End Sub
            ''' <summary>
            ''' Item class prefixes accepted by this search, filled in at the start of DoWork.
            ''' </summary>
            Public Property ClassesToHandle() As List(Of String)
            ''' <summary>
            ''' Adds an item found in Recoverable Items. It applies the same class checks as
            ''' AddMessageInfo but skips the private and folder filters. The result is forced into
            ''' the deleted-items folder, flagged as purged and given a fixed path. Errors are
            ''' logged and rethrown, which ends the search of that Recoverable Items folder.
            ''' </summary>
            Private Sub AddMessageInfoRecovered(item As Independentsoft.Exchange.Item)
                Try
                    If String.IsNullOrEmpty(item.ItemClass) Then Exit Sub

                    ' Case-insensitive prefix test: "IPM.Note.SMIME" passes through "IPM.Note",
                    ' while "IPM.Appointment" fails and is skipped with a warning.
                    If ClassesToHandle.Any(Function(i) item.ItemClass.IndexOf(i, StringComparison.InvariantCultureIgnoreCase) = 0) = False Then
                        MessageReader.Logger.Warning("SKIPPED: ""{1}"". REASON: Item class is ""{0}""", item.ItemClass, item.Subject)
                        Exit Sub
                    End If

                    ' This class starts with "IPM.Note" and so passes the prefix test; this check
                    ' turns it away explicitly.
                    If (item.ItemClass.ToLower = "ipm.note.notsupportedical".ToLower) Then
                        MessageReader.Logger.Warning("SKIPPED: ""{1}"". REASON: Item class is ""{0}""", item.ItemClass, item.Subject)
                        Exit Sub
                    End If

                    Dim msgInfo As MessageInfo = MessageReader.GetMessageInfo(item)
                    ' GetMessageInfo gives Nothing for non-Messages and items without a class;
                    ' such items are dropped quietly.
                    If msgInfo Is Nothing Then Exit Sub
                    SyncLock _worker
                        msgInfo.Path = MessageReader.DeletedFolder
                        msgInfo.isPurged = True
                        msgInfo.PersistentPath = True
                        _totalItems += 1
                        _items.Add(msgInfo)
                        _itemsChanged = True
                        MessageReader.FindMessagesCounter += 1
                    End SyncLock
                Catch ex As Exception
                    MessageReader.Logger.Error(ex, "Failed to read message Info. message Subject:{0}", item.Subject)
                    Throw
                End Try
            End Sub

            ''' <summary>
            ''' Filters one found item and buffers it. If its class has no accepted prefix, it is
            ''' deleted instead when the user's journal mailbox is set to clean after archive, and
            ''' skipped otherwise. Then come the private-property check, personal-folder marking and
            ''' FolderFilter, before GetMessageInfo; a Nothing result is dropped. Errors are logged
            ''' with the subject and rethrown to the caller.
            ''' </summary>
            Private Sub AddMessageInfo(item As Independentsoft.Exchange.Item)
                Try
                    If String.IsNullOrEmpty(item.ItemClass) Then Exit Sub

                    If ClassesToHandle.Any(Function(i) item.ItemClass.IndexOf(i, StringComparison.InvariantCultureIgnoreCase) = 0) = False Then

                        If (MessageReader.UserPref IsNot Nothing AndAlso MessageReader.UserPref.IsJournalMailbox = True AndAlso MessageReader.UserPref.JournalMailboxOptions.CleanJournalAfterArchive = True) Then
                            Dim journalMsg As MessageInfo = MessageReader.GetMessageInfo(item)
                            ' A failed delete ends handling of this item silently, without the
                            ' "Deleted" warning.
                            Try
                                MessageReader.DeleteMessage(journalMsg)
                            Catch ex As Exception
                                Exit Sub
                            End Try
                            MessageReader.Logger.Warning("Deleted: ""{1}"". REASON: Item class is ""{0}"" - Journalmailbox", item.ItemClass, item.Subject)
                        Else
                            MessageReader.Logger.Warning("SKIPPED: ""{1}"". REASON: Item class is ""{0}""", item.ItemClass, item.Subject)
                        End If
                        Exit Sub
                    End If

                    If (item.ItemClass.ToLower = "ipm.note.notsupportedical".ToLower) Then
                        MessageReader.Logger.Warning("SKIPPED: ""{1}"". REASON: Item class is ""{0}""", item.ItemClass, item.Subject)
                        Exit Sub
                    End If
                    If item.ExtendedProperties IsNot Nothing Then
                        Try
                            ' An item that already has the private header is skipped. The search
                            ' requests that property so this test can see it.
                            If (item.ExtendedProperties.Item(MessageReader.PrivateMailPropertyPath) IsNot Nothing) Then
                                MessageReader.Logger.Warning("SKIPPED: ""{0}"" at ""{1}"". REASON: Item is private", item.Subject, MessageReader.GetFolder(item))
                                Exit Sub
                            End If
                            If item.ParentId IsNot Nothing Then
                                ' Personal-folder items are stamped private before the folder
                                ' filter runs. The private check above came first, so an item
                                ' stamped in this pass is still added unless FolderFilter rejects
                                ' its folder; later searches skip it.
                                If Me.SearchOptions.IsPersonalFolder IsNot Nothing AndAlso MessageReader.ApplyPrivateMails AndAlso Me.SearchOptions.IsPersonalFolder(MessageReader.GetFolder(item)) Then
                                    MessageReader.MarkPrivate(item)
                                End If
                                If Me.SearchOptions.FolderFilter IsNot Nothing AndAlso Not Me.SearchOptions.FolderFilter(MessageReader.GetFolder(item)) Then
                                    Exit Sub
                                End If
                            End If
                        Catch ex As Exception
                            ' Errors in the private and filter checks are only logged, and the
                            ' item then goes on to be added.
                            MessageReader.Logger.Warning("Error at private: {0}", ex.Message & Environment.NewLine & ex.StackTrace.ToString)
                        End Try
                    Else
                        ' Same personal-folder and filter steps, for items that came without
                        ' extended properties.
                        Try
                            If item.ParentId IsNot Nothing Then
                                If Me.SearchOptions.IsPersonalFolder IsNot Nothing AndAlso MessageReader.ApplyPrivateMails AndAlso Me.SearchOptions.IsPersonalFolder(MessageReader.GetFolder(item)) Then
                                    MessageReader.MarkPrivate(item)
                                End If
                                If Me.SearchOptions.FolderFilter IsNot Nothing AndAlso Not Me.SearchOptions.FolderFilter(MessageReader.GetFolder(item)) Then
                                    Exit Sub
                                End If
                            End If
                        Catch ex As Exception
                            MessageReader.Logger.Warning("Error at private 1: {0}", ex.Message & Environment.NewLine & ex.StackTrace.ToString)
                        End Try
                    End If


                    Dim msgInfo As MessageInfo = MessageReader.GetMessageInfo(item)
                    If msgInfo Is Nothing Then Exit Sub
                    ' The buffer, its change flag and both counters are updated under the lock
                    ' that MoveNext also takes.
                    SyncLock _worker
                        _totalItems += 1
                        _items.Add(msgInfo)
                        _itemsChanged = True
                        MessageReader.FindMessagesCounter += 1
                    End SyncLock
                Catch ex As Exception
                    MessageReader.Logger.Error(ex, "Failed to read message Info. message Subject:{0}", item.Subject)
                    Throw
                End Try
            End Sub

            ''' <summary>
            ''' Runs the search on the worker thread. It fills ClassesToHandle and the property
            ''' list. In DateRange mode it builds restrictions, searches Recoverable Items if
            ''' enabled, then pages through every selected folder; otherwise it loads each
            ''' AddressList entry. Found items reach the shared buffer through AddMessageInfo or
            ''' AddMessageInfoRecovered, and any exception that leaves this method is recorded by
            ''' RunWorkerCompleted.
            ''' </summary>
            Private Sub _worker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _worker.DoWork
                _startTime = DateTime.Now
                MessageReader.IsSearching = True
                MessageReader.Logger.Verbose("Async search start")
                ' Rebuilt on every run. Report is included only when the archive options enable
                ' reports.
                ClassesToHandle = New List(Of String)
                ClassesToHandle.Add(WebserviceMailbox.MessageClass.Note)
                ClassesToHandle.Add(WebserviceMailbox.MessageClass.Post)
                ClassesToHandle.Add(WebserviceMailbox.MessageClass.Document)
                If MasterDB.Preferences.Instance.ArchiveOptions.ArchiveReports Then
                    ClassesToHandle.Add(WebserviceMailbox.MessageClass.Report)
                End If

                Dim messagesToProcess As New List(Of MessageInfo)
                Dim RestrictionsList As New List(Of Independentsoft.Exchange.Restriction)
                ' Default date property for the restrictions; DateRange mode may switch it to
                ' ReceivedTime.
                Dim lastModifiedPropPath As Independentsoft.Exchange.PropertyPath = ItemPropertyPath.LastModifiedTime
                ' Only these properties are fetched for each item, enough for GetMessageInfo and
                ' the filters. Bodies and MIME content are not requested.
                Dim morePropertyPaths As New List(Of Independentsoft.Exchange.PropertyPath)
                morePropertyPaths.Add(MessagePropertyPath.InternetMessageId)
                morePropertyPaths.Add(ItemPropertyPath.ParentId)
                morePropertyPaths.Add(MessagePropertyPath.IsRead)
                morePropertyPaths.Add(ItemPropertyPath.ItemClass)
                morePropertyPaths.Add(ItemPropertyPath.Subject)

                morePropertyPaths.Add(MessagePropertyPath.Sender)
                morePropertyPaths.Add(MessagePropertyPath.From)

                morePropertyPaths.Add(ItemPropertyPath.LastModifiedTime)
                morePropertyPaths.Add(ItemPropertyPath.CreatedTime)
                morePropertyPaths.Add(MessagePropertyPath.ReceivedTime)
                morePropertyPaths.Add(MessagePropertyPath.SentTime)

                ' Requests the private header so AddMessageInfo can find items stamped by
                ' MarkPrivate.
                morePropertyPaths.Add(New Independentsoft.Exchange.PropertyName(MasterDB.Preferences.Instance.PrivateMailHeader, StandardPropertySet.InternetHeaders))
                Try
                    Select Case Me.SearchOptions.Mode

                        ' DateRange mode searches every folder in _folderTable and, if enabled,
                        ' Recoverable Items. Every other mode reads the items named in
                        ' AddressList.
                        Case SearchOptions.SearchMode.DateRange
                            'found a other way to "search" for all folders and all messages

                            Dim srt As PropertyOrder = Nothing
                            Select Case Me.SearchOptions.DateProperty
                                Case DateProperty.LastModified
                                    lastModifiedPropPath = ItemPropertyPath.LastModifiedTime
                                Case DateProperty.Received
                                    lastModifiedPropPath = MessagePropertyPath.ReceivedTime
                            End Select

                            ' Results are always sorted by received time ascending, whichever date
                            ' property the restrictions use.
                            srt = New PropertyOrder(MessagePropertyPath.ReceivedTime, Independentsoft.Exchange.SortDirection.Ascending)
                            ' Open-ended bounds are left out. A FromTime in year 1900 or earlier
                            ' adds no lower limit, and a ToTime more than ten years past the
                            ' current year adds no upper limit. Example: DateTime.MinValue as
                            ' FromTime with DateTime.MaxValue as ToTime adds no date restriction
                            ' at all.
                            If Me.SearchOptions.FromTime.Year > 1900 Then
                                RestrictionsList.Add(New Independentsoft.Exchange.IsGreaterThanOrEqualTo(lastModifiedPropPath, SearchOptions.FromTime))
                            End If
                            If Me.SearchOptions.ToTime.Year <= DateTime.Now.Year + 10 Then
                                RestrictionsList.Add(New Independentsoft.Exchange.IsLessThanOrEqualTo(lastModifiedPropPath, SearchOptions.ToTime))
                            End If
                            ' Items that have either of the two archive properties named on the
                            ' base class are excluded. Both are always added, so in this mode
                            ' RestrictionsList has at least two entries and the FindItem calls use
                            ' the And form.
                            RestrictionsList.Add(New Independentsoft.Exchange.Not(New Exists(WebserviceMessageReaderBase.P_ArchiveMessageProperty)))
                            RestrictionsList.Add(New Independentsoft.Exchange.Not(New Exists(WebserviceMessageReaderBase.P_AlreadyInCIArchive)))

                            Dim searchFolders As New List(Of Independentsoft.Exchange.FolderId)
                            Dim sbFolders As New Text.StringBuilder
                            Dim sbFoldersSkipped As New Text.StringBuilder
                            ' Chooses the folders to search from the table Open built. When
                            ' private marking applies, a personal folder is searched even if
                            ' FolderFilter rejects it, so AddMessageInfo can stamp its items
                            ' private. Other rejected folders are skipped and logged. The names
                            ' here come straight from GetFolderName, while AddMessageInfo passes
                            ' the GetFolder form.
                            For Each kv As KeyValuePair(Of String, Independentsoft.Exchange.Folder) In MessageReader._folderTable
                                Dim fname As String = MessageReader.GetFolderName(kv.Value.FolderId)
                                If MessageReader.ApplyPrivateMails AndAlso Me.SearchOptions.IsPersonalFolder(fname) Then
                                Else
                                    If Me.SearchOptions.FolderFilter IsNot Nothing AndAlso Not Me.SearchOptions.FolderFilter(fname) Then
                                        sbFoldersSkipped.AppendLine(fname)
                                        Continue For
                                    Else
                                        'folder no filter provided - or folder is in filter 
                                    End If
                                End If
                                sbFolders.AppendLine(fname)
                                searchFolders.Add(kv.Value.FolderId)
                            Next
                            MessageReader.Logger.Verbose("List of {0} folders that will be searched:{1}", searchFolders.Count, sbFolders)
                            MessageReader.Logger.Verbose("List of {0} folders that will be skipped:{1}", MessageReader._folderTable.Count - searchFolders.Count, sbFoldersSkipped)
                            For Each it1 As Independentsoft.Exchange.Restriction In RestrictionsList
                                MessageReader.Logger.Verbose("Search restriction:{0}", it1)
                            Next

                            Dim srv31 As Independentsoft.Exchange.And = Nothing

                            srv31 = New Independentsoft.Exchange.And(RestrictionsList)

#Region "RecoverableItems"
                            ' Item ids seen so far, shared by the Recoverable Items searches and
                            ' the folder search. The first time an id appears the item is
                            ' processed; later appearances only raise its count.
                            Dim DeletedMessageIDs As New Generic.Dictionary(Of String, Integer)
                            ' Recoverable Items are searched only when the global option is on and
                            ' this reader does not ignore deleted items. The two folders are paged
                            ' separately, and a failure ends only that folder's search.
                            If MasterDB.Preferences.Instance.ArchiveOptions.ArchiveRecoverableItems AndAlso Not MessageReader.ArchiveOptions.IgnoreDeletedItems Then
                                MessageReader.Logger.Verbose("Searching folder Recoverable Items Deletions")
                                Try

                                    Dim iViewSize1 As Integer = startMod.myViewSize
                                    Dim offset1 = 0
                                    Dim iterations1 As Integer = 0
                                    While True
                                        ' Cancellation is checked before each page and before each
                                        ' item; Exit While leaves this folder's paging loop.
                                        If _worker.CancellationPending Then
                                            Exit While
                                        End If
                                        Dim pageView = New Independentsoft.Exchange.IndexedPageView(offset1, Independentsoft.Exchange.IndexBasePoint.Beginning, iViewSize1)

                                        Dim searchresult As Independentsoft.Exchange.FindItemResponse = Nothing

                                        ' The number of restrictions picks the FindItem overload:
                                        ' no restriction, the single one, or the And of all of
                                        ' them.
                                        If RestrictionsList.Count = 0 Then
                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                searchresult = MessageReader._ewsService.FindItem(StandardFolder.ArchiveRecoverableItemsDeletions, morePropertyPaths, srt, pageView)
                                                MessageReader.Logger.Verbose("Search restriction Del: {0}", "NO RESTICTIONS")
                                            End Using

                                        ElseIf RestrictionsList.Count = 1 Then
                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                searchresult = MessageReader._ewsService.FindItem(StandardFolder.RecoverableItemsDeletions, morePropertyPaths, RestrictionsList(0), srt, pageView)
                                                For Each it1 As Independentsoft.Exchange.Restriction In RestrictionsList
                                                    MessageReader.Logger.Verbose("Search restriction Del: {0}", it1)
                                                Next
                                            End Using
                                        Else
                                            'the real search with restrictions - not working on complete journal mailbox
                                            'direct a message to folder with problems and look for error
                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                searchresult = MessageReader._ewsService.FindItem(StandardFolder.RecoverableItemsDeletions, morePropertyPaths, srv31, srt, pageView)
                                                For Each it1 As Independentsoft.Exchange.Restriction In RestrictionsList
                                                    MessageReader.Logger.Verbose("Search restriction Del:{0}", it1)
                                                Next
                                            End Using
                                        End If
                                        MessageReader.Logger.Verbose("Deletions TotalItemsInView: " & searchresult.TotalItemsInView)
                                        For Each msg1 As Independentsoft.Exchange.Item In searchresult.Items
                                            If _worker.CancellationPending Then
                                                Exit While
                                            End If
                                            iterations1 += 1
                                            ' Items without an id are neither added nor counted.
                                            If Not String.IsNullOrEmpty(msg1.ItemId.Id) Then
                                                If Not DeletedMessageIDs.ContainsKey(msg1.ItemId.Id) Then
                                                    DeletedMessageIDs.Add(msg1.ItemId.Id, 1)
                                                    AddMessageInfoRecovered(msg1)
                                                Else
                                                    DeletedMessageIDs(msg1.ItemId.Id) += 1
                                                End If
                                            End If

                                        Next
                                        ' Paging continues from the offset the server returns
                                        ' until it reaches TotalItemsInView. Example: view size
                                        ' 100 with 230 items gives pages at 0, 100 and 200.
                                        If searchresult.IndexedPagingOffset < searchresult.TotalItemsInView Then
                                            offset1 = searchresult.IndexedPagingOffset
                                        Else
                                            Exit While
                                        End If
                                    End While

                                Catch ex As Exception
                                    MessageReader.Logger.Error(ex, "Failed to search folder Recoverable Items Deletions. Folder will be skipped for search")
                                End Try
                                MessageReader.Logger.Verbose("Searching folder Recoverable Items Purges")
                                Try

                                    Dim iViewSize1 As Integer = startMod.myViewSize
                                    Dim offset1 = 0
                                    Dim searchresult As Independentsoft.Exchange.FindItemResponse
                                    Dim iterations1 As Integer = 0
                                    While True
                                        If _worker.CancellationPending Then
                                            Exit While
                                        End If
                                        Dim pageView = New Independentsoft.Exchange.IndexedPageView(offset1, Independentsoft.Exchange.IndexBasePoint.Beginning, iViewSize1)
                                        If RestrictionsList.Count = 0 Then
                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                searchresult = MessageReader._ewsService.FindItem(StandardFolder.RecoverableItemsPurges, morePropertyPaths, srt, pageView)
                                                MessageReader.Logger.Verbose("Search restriction PUR: {0}", "NO RESTRICTIONS")
                                            End Using
                                        ElseIf RestrictionsList.Count = 1 Then
                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                searchresult = MessageReader._ewsService.FindItem(StandardFolder.RecoverableItemsPurges, morePropertyPaths, RestrictionsList(0), srt, pageView)
                                                For Each it1 As Independentsoft.Exchange.Restriction In RestrictionsList
                                                    MessageReader.Logger.Verbose("Search restriction PUR: {0}", it1)
                                                Next
                                            End Using
                                        Else
                                            'the real search with restrictions - not working on complete journal mailbox
                                            'direct a message to folder with problems and look for error
                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                searchresult = MessageReader._ewsService.FindItem(StandardFolder.RecoverableItemsPurges, morePropertyPaths, srv31, srt, pageView)
                                                For Each it1 As Independentsoft.Exchange.Restriction In RestrictionsList
                                                    MessageReader.Logger.Verbose("Search restriction PUR: {0}", it1)
                                                Next
                                            End Using
                                        End If
                                        MessageReader.Logger.Verbose("Purges TotalItemsInView: " & searchresult.TotalItemsInView)
                                        For Each msg1 As Independentsoft.Exchange.Item In searchresult.Items
                                            If _worker.CancellationPending Then
                                                Exit While
                                            End If
                                            iterations1 += 1
                                            If Not String.IsNullOrEmpty(msg1.ItemId.Id) Then
                                                If Not DeletedMessageIDs.ContainsKey(msg1.ItemId.Id) Then
                                                    DeletedMessageIDs.Add(msg1.ItemId.Id, 1)
                                                    AddMessageInfoRecovered(msg1)
                                                Else
                                                    DeletedMessageIDs(msg1.ItemId.Id) += 1
                                                End If
                                            End If
                                        Next
                                        If searchresult.IndexedPagingOffset < searchresult.TotalItemsInView Then
                                            offset1 = searchresult.IndexedPagingOffset
                                        Else
                                            Exit While
                                        End If
                                    End While
                                Catch ex As Exception
                                    MessageReader.Logger.Error(ex, "Failed to search folder Purged Items Deletions. Folder will be skipped for search")
                                End Try
                            End If

#End Region
                            Try
                                ' Page size adapts per folder. Each folder starts at myViewSize; a
                                ' failed FindItem halves the size, down to a minimum of 4, and
                                ' each success doubles it again, up to myViewSize.
                                Dim iViewSize = startMod.myViewSize
                                Dim minimumViewSize As Integer = 4
                                MessageReader.Logger.Verbose("ViewSize:{0}", iViewSize)
                                ' Folders are searched one after another. A
                                ' ServiceRequestException skips one folder; any other error ends
                                ' the whole search.
                                For Each fld As Independentsoft.Exchange.FolderId In searchFolders
                                    Dim fname As String = MessageReader.GetFolderName(fld)

                                    iViewSize = startMod.myViewSize
                                    Try
                                        Dim offset = 0
                                        Dim Resp As Independentsoft.Exchange.FindItemResponse
                                        Dim _foundcount = 0
                                        Dim sw As New Stopwatch()
                                        sw.Start()
                                        Dim iterations As Integer = 0
                                        Dim pageView As Independentsoft.Exchange.IndexedPageView
                                        While True
                                            pageView = New Independentsoft.Exchange.IndexedPageView(offset, Independentsoft.Exchange.IndexBasePoint.Beginning, iViewSize)
                                            Try
                                                While True
                                                    Try
                                                        ' The page view is rebuilt on each retry so it
                                                        ' carries the reduced size.
                                                        pageView = New Independentsoft.Exchange.IndexedPageView(offset, Independentsoft.Exchange.IndexBasePoint.Beginning, iViewSize)

                                                        If RestrictionsList.Count = 0 Then
                                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                                Resp = MessageReader._ewsService.FindItem(fld, morePropertyPaths, srt, pageView)
                                                            End Using
                                                        ElseIf RestrictionsList.Count = 1 Then
                                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                                Resp = MessageReader._ewsService.FindItem(fld, morePropertyPaths, RestrictionsList(0), srt, pageView)
                                                            End Using
                                                        Else
                                                            'the real search with restrictions - not working on complete journal mailbox
                                                            'direct a message to folder with problems and look for error
                                                            Using New Stopwatcher(Sub(time) PerfCounters.MessageReader.UpdateCounter("FindItem", time))
                                                                Resp = MessageReader._ewsService.FindItem(fld, morePropertyPaths, srv31, srt, pageView)
                                                            End Using
                                                        End If

                                                        ' Example: with myViewSize 100, repeated failures
                                                        ' give 50, 25, then 12 (CInt rounds 12.5 to even), 6
                                                        ' and finally 4. Later successes give 8, 16, 32, 64
                                                        ' and then 100.
                                                        iViewSize = Math.Min(iViewSize * 2, startMod.myViewSize)
                                                        iterations = 0
                                                        Exit While
                                                    Catch ex1 As Exception
                                                        ' At the minimum size the error goes to the outer
                                                        ' catch, which skips past that window of items.
                                                        If iViewSize = minimumViewSize Then
                                                            Throw
                                                        End If
                                                        iViewSize = CInt(Math.Max(iViewSize / 2, minimumViewSize))
                                                        MessageReader.Logger.Warning(ex1, "Failed to search folder '{0}' on offset {1}. Trying search again with view size {2}", MessageReader.GetFolderName(fld), offset, iViewSize)
                                                    End Try
                                                End While

                                                ' Exit While in this loop leaves the folder's paging
                                                ' loop, so cancellation ends only the current
                                                ' folder; the loop over folders then starts the next
                                                ' one. Errors for a single item are logged and that
                                                ' item is left out.
                                                For Each msg As Independentsoft.Exchange.Item In Resp.Items
                                                    _foundcount += 1
                                                    Try
                                                        If _worker.CancellationPending Then
                                                            Exit While
                                                        End If

                                                        If Not String.IsNullOrEmpty(msg.ItemId.Id) Then
                                                            If Not DeletedMessageIDs.ContainsKey(msg.ItemId.Id) Then
                                                                DeletedMessageIDs.Add(msg.ItemId.Id, 1)
                                                                AddMessageInfo(msg)
                                                            Else
                                                                DeletedMessageIDs(msg.ItemId.Id) += 1
                                                                ' Repeats are counted and logged, not added again. A
                                                                ' repeat is an id already seen in this or an earlier
                                                                ' search loop.
                                                                MessageReader.Logger.Verbose("Double ItemId in search result ({0}){1}.", DeletedMessageIDs(msg.ItemId.Id), msg.Subject)
                                                            End If
                                                        End If

                                                    Catch ex As Exception
                                                        MessageReader.Logger.Error(ex, "Failed to add item '{0}' to search result", msg.Subject)
                                                    End Try
                                                Next
                                                If Resp.IndexedPagingOffset < Resp.TotalItemsInView Then
                                                    offset = Resp.IndexedPagingOffset
                                                Else
                                                    Exit While
                                                End If

                                            Catch x As Exception
                                                ' A page that fails even at the minimum size is
                                                ' skipped: the offset moves ahead by the current
                                                ' view size, and items in that window are not
                                                ' returned. More than ten skips without a success in
                                                ' between rethrow, which ends this folder or the
                                                ' whole search depending on the exception type.
                                                MessageReader.Logger.Error(x, "Failed X to search folder '{0}' (offset {1}), go to offset {2}", MessageReader.GetFolderName(fld), offset, offset + iViewSize)
                                                offset += iViewSize
                                                iterations += 1
                                                If iterations > 10 Then
                                                    Throw
                                                End If
                                            End Try
                                        End While
                                        sw.Stop()
                                        ' StopProcess is checked only between folders. Exit Sub
                                        ' ends the search without the final log lines, and
                                        ' RunWorkerCompleted sees no error. A search off the
                                        ' request (the archiver's worker) has no session to ask.
                                        If System.Web.HttpContext.Current IsNot Nothing AndAlso gSettings.StopProcess = True Then
                                            Exit Sub
                                        End If
                                        MessageReader.Logger.Verbose("Searching folder {0} finished in {1} seconds. {2} entries returned", MessageReader.GetFolderName(fld), sw.Elapsed.TotalSeconds, _foundcount)
                                    Catch ex As Independentsoft.Exchange.ServiceRequestException
                                        MessageReader.Logger.Error(ex, "Failed to search folder {0}. Folder will be skipped for search", MessageReader.GetFolderName(fld))
                                    End Try
                                Next
                            Catch x As Exception
                                MessageReader.Logger.Error(x, "Error on search folders. Search will be stopped.")
                                Throw
                            End Try
                        Case Else
                            ' Outside DateRange, each AddressList entry is loaded on its own.
                            ' Message-id forms are looked up by Internet message id, taking the
                            ' first match only. Other entries are loaded by entry id with every
                            ' message property except MIME content.
                            For Each msgID As String In Me.SearchOptions.AddressList
                                Try
                                    If WebserviceMessageReaderBase.IsMessageId(msgID) Then
                                        Dim messages As List(Of Independentsoft.Exchange.Message) = MessageReader.GetMessageByMessageId(msgID)
                                        If messages.Count > 0 Then
                                            AddMessageInfo(messages(0))
                                        End If
                                    Else
                                        AddMessageInfo(MessageReader._ewsService.GetMessage(msgID, WebserviceMailbox._messagePropsNoMime))
                                    End If

                                Catch ex As Independentsoft.Exchange.ServiceRequestException
                                    ' A missing item is still reported: a placeholder Message with
                                    ' class "IPM.Note.NONEXIST" passes the "IPM.Note" prefix test
                                    ' and goes through AddMessageInfo. Other service errors and
                                    ' general failures are logged, and that entry is skipped.
                                    If (ex.ResponseCode = "ErrorItemNotFound") Then
                                        Dim newMsg As New Independentsoft.Exchange.Message(msgID)
                                        newMsg.ItemClass = "IPM.Note.NONEXIST"
                                        AddMessageInfo(newMsg)
                                    Else
                                        MessageReader.Logger.Warning(ex, "Failed to read message in error list. ({0})", ex.ResponseCode)
                                    End If
                                Catch ex As Exception
                                    MessageReader.Logger.Warning(ex, "Failed to read message in error list")
                                End Try
                            Next
                    End Select

                Catch ex As Independentsoft.Exchange.ServiceRequestException
                    ' Service request errors are logged here with the request body and response
                    ' code before the rethrow. The completion handler records any error that
                    ' leaves DoWork.
                    MessageReader.Logger.Error(ex, "Failed to process request to webservice. Web service response: {0}. Code {1}", ex.RequestBody, ex.ResponseCode)
                    Throw
                End Try
                MessageReader.Logger.Verbose("Async search successfully end")
                MessageReader.Logger.Info("Found {0} messages to process", _totalItems)
            End Sub

            ''' <summary>
            ''' Runs when DoWork ends. It clears IsSearching, stores any error for MoveNext to
            ''' throw, logs that error to both the global log and the reader's log, and records the
            ''' total search time.
            ''' </summary>
            Private Sub _worker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _worker.RunWorkerCompleted
                MessageReader.IsSearching = False
                If e.Error IsNot Nothing Then
                    _error = e.Error
                    Log.Error(e.Error, "Failed to find messages")
                    MessageReader.Logger.Error(e.Error, "Failed to find messages")
                End If


                ' The duration runs from _startTime, which DoWork reset, so it covers the search
                ' itself.
                PerfCounters.MessageReader.UpdateCounter("FindMessages", DateTime.Now.Subtract(_startTime))
            End Sub

            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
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

            ''' <summary>
            ''' Orders by received date only. Items with equal dates compare as equal, and List.Sort
            ''' does not keep their relative order.
            ''' </summary>
            Public Function Compare(x As MessageInfo, y As MessageInfo) As Integer Implements IComparer(Of MessageInfo).Compare
                Return DateTime.Compare(x.DateRecieved, y.DateRecieved)
            End Function

        End Class

        ''' <summary>
        ''' Every message property path except MIME content. The shared constructor builds it once
        ''' for the type, every reader instance shares it, and the non-DateRange search uses it when
        ''' loading entries by entry id.
        ''' </summary>
        Protected Shared _messagePropsNoMime As New List(Of Independentsoft.Exchange.PropertyPath)
        Shared Sub New()
            ' Without mime content
            For Each p As Independentsoft.Exchange.PropertyPath In Independentsoft.Exchange.MessagePropertyPath.AllPropertyPaths
                _messagePropsNoMime.Add(p)
            Next
            _messagePropsNoMime.Remove(Independentsoft.Exchange.ItemPropertyPath.MimeContent)
        End Sub
    End Class
End Namespace
