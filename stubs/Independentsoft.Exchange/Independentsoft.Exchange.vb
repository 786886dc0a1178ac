' Stand-in for Independentsoft.Exchange (EWS client): the Service with the operations the project calls.
' There is no Exchange server here: each call is answered from the mailbox store (stubs/ExchangeStore,
' folder set by appSetting ExchangeStorePath or EXCHANGE_STORE), as the server would: the URL must name
' this machine and /ews/Exchange.asmx, the credentials are checked against the store's mailboxes (a wrong
' password fails with "(401) Unauthorized"), ExchangeImpersonation or a Mailbox in a StandardFolderId
' picks the mailbox (the account must be that mailbox, a delegate of it, or allowed to impersonate), and
' the server's version comes from the store's server settings.
Imports System.Net
Imports ExchangeStore
Imports RSV = Independentsoft.Exchange.RequestServerVersion

Namespace Independentsoft.Exchange

    Public Class Service
        Public Property Url As String
        Public Property Credentials As ICredentials
        ''' <summary>Milliseconds; the store answers at once.</summary>
        Public Property Timeout As Integer = 100000
        ''' <summary>
        ''' KeepAlive and Headers are never read in this stub. No HTTP request is made, so unlike in
        ''' the real client they change nothing.
        ''' </summary>
        Public Property KeepAlive As Boolean = True
        Public Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property ExchangeImpersonation As Identity
        Public Property OAuthToken As OAuthToken

        Private _requestServerVersion As RSV?

        ''' <summary>The version sent with each request; unset, the server's own (store setting RequestServerVersion).</summary>
        Public Property RequestServerVersion As RSV
            Get
                If _requestServerVersion.HasValue Then Return _requestServerVersion.Value
                Try
                    Return ServerVersion(MailStore.Open().Settings())
                Catch
                    Return RSV.Exchange2016
                End Try
            End Get
            Set(value As RSV)
                _requestServerVersion = value
            End Set
        End Property

        Public Sub New(url As String)
            Me.Url = url
        End Sub

        Public Sub New(url As String, credentials As ICredentials)
            Me.Url = url
            Me.Credentials = credentials
        End Sub

#Region "Request context"
        Private Class Session
            Public Store As MailStore
            Public Settings As ServerSettings
            Public Account As StoreMailbox
            Public Operation As String
        End Class

        Private Shared Function ServerVersion(settings As ServerSettings) As RSV
            Dim v As RSV
            If [Enum].TryParse(settings("RequestServerVersion"), True, v) Then Return v
            Return RSV.Exchange2016
        End Function

        Private Shared Function Unauthorized() As ServiceRequestException
            Const text As String = "The remote server returned an error: (401) Unauthorized."
            Return New ServiceRequestException(text, New WebException(text, WebExceptionStatus.ProtocolError))
        End Function

        ''' <summary>The names this machine answers to: the store's ServerName, localhost, its loopback addresses and host name.</summary>
        Friend Shared Sub CheckHost(u As Uri, settings As ServerSettings)
            Dim names As New List(Of String) From {settings("ServerName"), "localhost", "127.0.0.1", "[::1]", "::1", Environment.MachineName}
            Try
                names.Add(Dns.GetHostName())
            Catch
            End Try
            ' Any host not in this list fails as unresolvable here, even one that DNS would
            ' resolve. The real client would look the name up and send the request over HTTP.
            If Not names.Any(Function(n) String.Equals(n, u.Host, StringComparison.OrdinalIgnoreCase)) Then
                Throw New WebException(String.Format("The remote name could not be resolved: '{0}'", u.Host), WebExceptionStatus.NameResolutionFailure)
            End If
        End Sub

        ''' <summary>The mailbox of a credential (login name, DOMAIN\login or address), Nothing when it fails.</summary>
        Friend Shared Function Authenticate(store As MailStore, credentials As ICredentials, u As Uri) As StoreMailbox
            If credentials Is Nothing Then Return Nothing
            ' Only a credential for the Basic scheme is looked up, and it is matched against the
            ' store's mailboxes by name and password. The real client passes the credentials to
            ' the server for HTTP authentication instead.
            Dim nc = credentials.GetCredential(u, "Basic")
            If nc Is Nothing OrElse String.IsNullOrEmpty(nc.UserName) Then Return Nothing
            Dim mb = store.FindMailbox(nc.UserName)
            If mb Is Nothing AndAlso Not String.IsNullOrEmpty(nc.Domain) Then mb = store.FindMailbox(nc.Domain & "\" & nc.UserName)
            If mb Is Nothing OrElse Not mb.CheckPassword(nc.Password) Then Return Nothing
            Return mb
        End Function

        Private Function Begin(operation As String) As Session
            Dim u As Uri = Nothing
            If String.IsNullOrEmpty(Url) OrElse Not Uri.TryCreate(Url, UriKind.Absolute, u) Then
                Throw New ServiceRequestException("Invalid URI: The format of the URI could not be determined.")
            End If
            Dim s As New Session With {.Store = MailStore.Open(), .Operation = operation}
            s.Settings = s.Store.Settings()
            CheckHost(u, s.Settings)
            If Not String.Equals(u.AbsolutePath.TrimEnd("/"c), "/ews/exchange.asmx", StringComparison.OrdinalIgnoreCase) Then
                Throw New ServiceRequestException("The remote server returned an error: (404) Not Found.")
            End If
            ' A bearer token can't be checked here (no token issuer), so only credentials sign in.
            s.Account = Authenticate(s.Store, Credentials, u)
            If s.Account Is Nothing Then Throw Unauthorized()
            If RequestServerVersion > ServerVersion(s.Settings) Then
                Throw Fail(s, ResponseCode.ErrorInvalidServerVersion, "The specified server version is invalid.")
            End If
            Return s
        End Function

        Private Shared Function Fail(s As Session, code As ResponseCode, text As String) As ServiceRequestException
            Return New ServiceRequestException(text, code.ToString(), If(s?.Operation, ""))
        End Function

        Private Shared Function VersionInfo(s As Session) As ServerVersionInfo
            Return New ServerVersionInfo With {
                .MajorVersion = s.Settings.GetInteger("MajorVersion"), .MinorVersion = s.Settings.GetInteger("MinorVersion"),
                .MajorBuildNumber = s.Settings.GetInteger("MajorBuildNumber"), .MinorBuildNumber = s.Settings.GetInteger("MinorBuildNumber"),
                .Version = s.Settings("RequestServerVersion")}
        End Function

        ''' <summary>The mailbox a request acts on: the one named, else the impersonated one, else the account's.</summary>
        Private Function TargetMailbox(s As Session, named As Mailbox) As StoreMailbox
            Dim acting = s.Account
            If ExchangeImpersonation IsNot Nothing AndAlso Not String.IsNullOrEmpty(ExchangeImpersonation.PrimarySmtpAddress) Then
                Dim imp = s.Store.FindMailbox(ExchangeImpersonation.PrimarySmtpAddress)
                If imp Is Nothing Then Throw Fail(s, ResponseCode.ErrorNonExistentMailbox, "The SMTP address has no mailbox associated with it.")
                If Not SameMailbox(imp, s.Account) AndAlso Not s.Account.CanImpersonate Then
                    Throw Fail(s, ResponseCode.ErrorImpersonateUserDenied, "The account does not have permission to impersonate the requested user.")
                End If
                acting = imp
            End If
            If named Is Nothing OrElse String.IsNullOrEmpty(named.EmailAddress) Then Return acting
            Dim target = s.Store.FindMailbox(named.EmailAddress)
            If target Is Nothing Then Throw Fail(s, ResponseCode.ErrorNonExistentMailbox, "The SMTP address has no mailbox associated with it.")
            If SameMailbox(target, acting) OrElse s.Account.CanImpersonate OrElse
               target.Delegates.Any(Function(d) String.Equals(d.Address, acting.Address, StringComparison.OrdinalIgnoreCase)) Then
                Return target
            End If
            Throw Fail(s, ResponseCode.ErrorAccessDenied, "Access is denied. Check credentials and try again.")
        End Function

        Private Shared Function SameMailbox(a As StoreMailbox, b As StoreMailbox) As Boolean
            Return String.Equals(a.Address, b.Address, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Checks that the request may reach a folder of the store (public folders: any account).</summary>
        Private Sub CheckFolderAccess(s As Session, f As StoreFolder)
            If f.Mailbox <> "" Then TargetMailbox(s, New Mailbox(f.Mailbox))
        End Sub
#End Region

#Region "Folders"
        Private Shared Function DistinguishedPath(sf As StandardFolder) As String
            Select Case sf
                Case StandardFolder.Root, StandardFolder.MsgFolderRoot, StandardFolder.MailboxRoot : Return ""
                Case StandardFolder.Inbox : Return StoreMailbox.Inbox
                Case StandardFolder.SentItems : Return StoreMailbox.SentItems
                Case StandardFolder.Drafts : Return StoreMailbox.Drafts
                Case StandardFolder.DeletedItems : Return StoreMailbox.DeletedItems
                Case StandardFolder.JunkEmail : Return StoreMailbox.JunkEmail
                Case StandardFolder.Contacts : Return StoreMailbox.Contacts
                Case StandardFolder.Calendar : Return StoreMailbox.Calendar
                Case StandardFolder.RecoverableItemsRoot : Return StoreMailbox.RecoverableItems
                Case StandardFolder.RecoverableItemsDeletions : Return StoreMailbox.RecoverableItemsDeletions
                Case StandardFolder.RecoverableItemsPurges : Return StoreMailbox.RecoverableItemsPurges
                Case StandardFolder.Outbox : Return "Outbox"
                Case StandardFolder.Tasks : Return "Tasks"
                Case StandardFolder.Notes : Return "Notes"
                Case StandardFolder.Journal : Return "Journal"
                Case Else : Return Nothing
            End Select
        End Function

        Private Function Distinguished(s As Session, sf As StandardFolder, mailbox As Mailbox) As StoreFolder
            If sf = StandardFolder.PublicFoldersRoot Then Return s.Store.PublicFolders
            Dim target = TargetMailbox(s, mailbox)
            Dim path = DistinguishedPath(sf)
            If path Is Nothing Then Throw Fail(s, ResponseCode.ErrorFolderNotFound, "The specified folder could not be found in the store (the mailbox has no archive).")
            Dim f = target.GetFolder(path)
            If f Is Nothing Then
                ' A distinguished folder always exists in a mailbox.
                f = target.Root
                For Each part In path.Split("/"c)
                    f = f.CreateFolder(part)
                Next
            End If
            Return f
        End Function

        Private Function ResolveFolder(s As Session, fid As FolderId) As StoreFolder
            Dim sfid = TryCast(fid, StandardFolderId)
            If sfid IsNot Nothing Then Return Distinguished(s, sfid.Folder, sfid.Mailbox)
            If fid Is Nothing OrElse String.IsNullOrEmpty(fid.Id) Then Throw Fail(s, ResponseCode.ErrorInvalidIdMalformed, "Id is malformed.")
            Dim f = s.Store.GetFolder(fid.Id)
            If f Is Nothing Then Throw Fail(s, ResponseCode.ErrorFolderNotFound, "The specified folder could not be found in the store.")
            CheckFolderAccess(s, f)
            Return f
        End Function

        ''' <summary>Subfolders as a client sees them: the recoverable items lie outside the mailbox's folder tree.</summary>
        Private Shared Function VisibleFolders(f As StoreFolder) As List(Of StoreFolder)
            If f.IsRoot AndAlso f.Mailbox <> "" Then
                Return f.GetFolders().Where(Function(x) Not String.Equals(x.Name, StoreMailbox.RecoverableItems, StringComparison.OrdinalIgnoreCase)).ToList()
            End If
            Return f.GetFolders()
        End Function

        Private Shared Function AllVisibleFolders(f As StoreFolder) As List(Of StoreFolder)
            Dim r As New List(Of StoreFolder)
            For Each c In VisibleFolders(f)
                r.Add(c)
                r.AddRange(AllVisibleFolders(c))
            Next
            Return r
        End Function

        Private Shared Function ToFolder(f As StoreFolder) As Folder
            Dim items = f.GetItems()
            Return New Folder With {
                .FolderId = New FolderId(f.Id),
                .ParentId = New FolderId(If(f.Parent Is Nothing, "F", f.Parent.Id)),
                .DisplayName = If(f.IsRoot AndAlso f.Mailbox <> "", "Top of Information Store", f.Name),
                .FolderClass = f.FolderClass,
                .ChildFolderCount = VisibleFolders(f).Count,
                .TotalCount = items.Count,
                .UnreadCount = items.Where(Function(i) Not i.IsRead).Count()}
        End Function

        Private Shared Function FolderValue(f As Folder, path As PropertyPath) As Object
            Select Case path.Key
                Case FolderPropertyPath.FolderId.Key : Return f.FolderId.Id
                Case FolderPropertyPath.ParentFolderId.Key : Return f.ParentId.Id
                Case FolderPropertyPath.DisplayName.Key : Return f.DisplayName
                Case FolderPropertyPath.FolderClass.Key : Return f.FolderClass
                Case FolderPropertyPath.ChildFolderCount.Key : Return f.ChildFolderCount
                Case FolderPropertyPath.TotalCount.Key : Return f.TotalCount
                Case FolderPropertyPath.UnreadCount.Key : Return f.UnreadCount
            End Select
            Return Nothing
        End Function

        ''' <summary>The slice of a page view and the paging values of its response.</summary>
        Private Shared Function Page(Of T)(all As List(Of T), view As IndexedPageView, ByRef nextOffset As Integer) As List(Of T)
            If view Is Nothing Then
                nextOffset = all.Count
                Return all
            End If
            Dim max = If(view.MaxEntriesReturned > 0, view.MaxEntriesReturned, Integer.MaxValue)
            Dim offset = Math.Max(0, view.Offset)
            Dim slice As List(Of T)
            If view.BasePoint = IndexBasePoint.Beginning Then
                slice = all.Skip(offset).Take(max).ToList()
            Else
                Dim origin = Math.Max(0, all.Count - offset)
                Dim first = Math.Max(0, origin - max)
                slice = all.Skip(first).Take(origin - first).ToList()
            End If
            nextOffset = Math.Min(all.Count, offset + slice.Count)
            Return slice
        End Function

        Private Function FindFolders(op As String, parent As FolderId, traversal As FolderQueryTraversal, restriction As Restriction, view As IndexedPageView) As FindFolderResponse
            Dim s = Begin(op)
            Return FindFolders(s, ResolveFolder(s, parent), traversal, restriction, view)
        End Function

        Private Function FindFolders(op As String, parent As StandardFolder, traversal As FolderQueryTraversal, restriction As Restriction, view As IndexedPageView) As FindFolderResponse
            Dim s = Begin(op)
            Return FindFolders(s, Distinguished(s, parent, Nothing), traversal, restriction, view)
        End Function

        Private Function FindFolders(s As Session, parent As StoreFolder, traversal As FolderQueryTraversal, restriction As Restriction, view As IndexedPageView) As FindFolderResponse
            Dim found = If(traversal = FolderQueryTraversal.Deep, AllVisibleFolders(parent), VisibleFolders(parent)).Select(Function(f) ToFolder(f)).ToList()
            If restriction IsNot Nothing Then found = found.Where(Function(f) restriction.Evaluate(Function(p) FolderValue(f, p))).ToList()
            Dim r As New FindFolderResponse With {.ServerVersionInfo = VersionInfo(s), .TotalItemsInView = found.Count}
            r.Folders = Page(found, view, r.IndexedPagingOffset)
            r.IncludesLastItemInRange = r.IndexedPagingOffset >= found.Count
            Return r
        End Function

        Public Function GetFolder(folderId As FolderId) As Folder
            Dim s = Begin("GetFolder")
            Return ToFolder(ResolveFolder(s, folderId))
        End Function

        Public Function GetFolder(standardFolder As StandardFolder) As Folder
            Dim s = Begin("GetFolder")
            Return ToFolder(Distinguished(s, standardFolder, Nothing))
        End Function

        Public Function FindFolder(parentFolderId As FolderId) As FindFolderResponse
            Return FindFolders("FindFolder", parentFolderId, FolderQueryTraversal.Shallow, Nothing, Nothing)
        End Function

        Public Function FindFolder(parentFolderId As FolderId, traversal As FolderQueryTraversal) As FindFolderResponse
            Return FindFolders("FindFolder", parentFolderId, traversal, Nothing, Nothing)
        End Function

        Public Function FindFolder(parentFolderId As FolderId, restriction As Restriction) As FindFolderResponse
            Return FindFolders("FindFolder", parentFolderId, FolderQueryTraversal.Shallow, restriction, Nothing)
        End Function

        Public Function FindFolder(parentFolderId As FolderId, propertyPaths As IList(Of PropertyPath), pageView As IndexedPageView) As FindFolderResponse
            ' propertyPaths is ignored here, and every folder value is filled in whatever was
            ' asked. In real EWS, FindFolder returns only the properties of the requested shape.
            Return FindFolders("FindFolder", parentFolderId, FolderQueryTraversal.Shallow, Nothing, pageView)
        End Function

        Public Function FindFolder(parentFolder As StandardFolder) As FindFolderResponse
            Return FindFolders("FindFolder", parentFolder, FolderQueryTraversal.Shallow, Nothing, Nothing)
        End Function

        Public Function FindFolder(parentFolder As StandardFolder, traversal As FolderQueryTraversal) As FindFolderResponse
            Return FindFolders("FindFolder", parentFolder, traversal, Nothing, Nothing)
        End Function

        Public Function FindFolder(parentFolder As StandardFolder, restriction As Restriction) As FindFolderResponse
            Return FindFolders("FindFolder", parentFolder, FolderQueryTraversal.Shallow, restriction, Nothing)
        End Function

        Public Function CreateFolder(displayName As String, parentFolderId As FolderId) As FolderId
            Dim s = Begin("CreateFolder")
            Dim parent = ResolveFolder(s, parentFolderId)
            If String.IsNullOrEmpty(displayName) Then Throw Fail(s, ResponseCode.ErrorInvalidRequest, "The folder name is empty.")
            If parent.GetFolder(displayName) IsNot Nothing Then Throw Fail(s, ResponseCode.ErrorFolderExists, "A folder with the specified name already exists.")
            Return New FolderId(parent.CreateFolder(displayName).Id)
        End Function

        Public Function DeleteFolder(folderId As FolderId) As Response
            Dim s = Begin("DeleteFolder")
            Dim f = ResolveFolder(s, folderId)
            If f.IsRoot OrElse (f.Mailbox <> "" AndAlso StoreMailbox.StandardFolders.Contains(f.LocalPath, StringComparer.OrdinalIgnoreCase)) Then
                Throw Fail(s, ResponseCode.ErrorDeleteDistinguishedFolder, "Distinguished folders cannot be deleted.")
            End If
            f.Delete()
            Return New Response With {.ServerVersionInfo = VersionInfo(s)}
        End Function
#End Region

#Region "Finding items"
        Private Function FindItems(s As Session, folder As StoreFolder, paths As IList(Of PropertyPath), restriction As Restriction, order As PropertyOrder, view As IndexedPageView) As FindItemResponse
            Dim views = folder.GetItems().Select(Function(si) StoreItems.ToView(si, StoreItems.Shape.Find, paths)).ToList()
            If restriction IsNot Nothing Then views = views.Where(Function(v) restriction.Evaluate(Function(p) StoreItems.GetValue(v, p))).ToList()
            ' Without an order the newest received come first, as in a folder view.
            Dim sortPath = If(order IsNot Nothing, order.PropertyPath, MessagePropertyPath.ReceivedTime)
            Dim descending = order Is Nothing OrElse order.SortDirection = SortDirection.Descending
            views.Sort(Function(a, b)
                           Dim c = Restriction.CompareValues(StoreItems.GetValue(a, sortPath), StoreItems.GetValue(b, sortPath))
                           If c = -2 Then c = String.CompareOrdinal(a.StoreItem.Id, b.StoreItem.Id)
                           Return If(descending, -c, c)
                       End Function)
            Dim r As New FindItemResponse With {.ServerVersionInfo = VersionInfo(s), .TotalItemsInView = views.Count}
            r.Items = Page(views, view, r.IndexedPagingOffset).Select(Function(v) v.Item).ToList()
            r.IncludesLastItemInRange = r.IndexedPagingOffset >= views.Count
            Return r
        End Function

        Private Function FindItemIn(folderId As FolderId, paths As IList(Of PropertyPath), restriction As Restriction, order As PropertyOrder, view As IndexedPageView) As FindItemResponse
            Dim s = Begin("FindItem")
            Return FindItems(s, ResolveFolder(s, folderId), paths, restriction, order, view)
        End Function

        Private Function FindItemIn(folder As StandardFolder, paths As IList(Of PropertyPath), restriction As Restriction, order As PropertyOrder, view As IndexedPageView) As FindItemResponse
            Dim s = Begin("FindItem")
            Return FindItems(s, Distinguished(s, folder, Nothing), paths, restriction, order, view)
        End Function

        Public Function FindItem(folderId As FolderId) As FindItemResponse
            Return FindItemIn(folderId, Nothing, Nothing, Nothing, Nothing)
        End Function

        Public Function FindItem(folderId As FolderId, restriction As Restriction) As FindItemResponse
            Return FindItemIn(folderId, Nothing, restriction, Nothing, Nothing)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath)) As FindItemResponse
            Return FindItemIn(folderId, propertyPaths, Nothing, Nothing, Nothing)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), restriction As Restriction) As FindItemResponse
            Return FindItemIn(folderId, propertyPaths, restriction, Nothing, Nothing)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folderId, propertyPaths, Nothing, Nothing, pageView)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), restriction As Restriction, pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folderId, propertyPaths, restriction, Nothing, pageView)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), order As PropertyOrder, pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folderId, propertyPaths, Nothing, order, pageView)
        End Function

        Public Function FindItem(folderId As FolderId, propertyPaths As IList(Of PropertyPath), restriction As Restriction, order As PropertyOrder, pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folderId, propertyPaths, restriction, order, pageView)
        End Function

        Public Function FindItem(folder As StandardFolder) As FindItemResponse
            Return FindItemIn(folder, Nothing, Nothing, Nothing, Nothing)
        End Function

        Public Function FindItem(folder As StandardFolder, restriction As Restriction) As FindItemResponse
            Return FindItemIn(folder, Nothing, restriction, Nothing, Nothing)
        End Function

        Public Function FindItem(folder As StandardFolder, propertyPaths As IList(Of PropertyPath), restriction As Restriction) As FindItemResponse
            Return FindItemIn(folder, propertyPaths, restriction, Nothing, Nothing)
        End Function

        Public Function FindItem(folder As StandardFolder, propertyPaths As IList(Of PropertyPath), restriction As Restriction, pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folder, propertyPaths, restriction, Nothing, pageView)
        End Function

        Public Function FindItem(folder As StandardFolder, propertyPaths As IList(Of PropertyPath), order As PropertyOrder, pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folder, propertyPaths, Nothing, order, pageView)
        End Function

        Public Function FindItem(folder As StandardFolder, propertyPaths As IList(Of PropertyPath), restriction As Restriction, order As PropertyOrder, pageView As IndexedPageView) As FindItemResponse
            Return FindItemIn(folder, propertyPaths, restriction, order, pageView)
        End Function

        ''' <summary>One response per folder.</summary>
        Public Function FindItem(folderIds As IList(Of FolderId)) As IList(Of FindItemResponse)
            Return FindItem(folderIds, Nothing)
        End Function

        Public Function FindItem(folderIds As IList(Of FolderId), restriction As Restriction) As IList(Of FindItemResponse)
            Dim s = Begin("FindItem")
            Return folderIds.Select(Function(f) FindItems(s, ResolveFolder(s, f), Nothing, restriction, Nothing, Nothing)).ToList()
        End Function
#End Region

#Region "Reading items"
        Private Function LoadItem(s As Session, id As String) As StoreItem
            If Not StoreItem.IsItemId(id) Then Throw Fail(s, ResponseCode.ErrorInvalidIdMalformed, "Id is malformed.")
            Dim si = s.Store.GetItem(id)
            If si Is Nothing Then Throw Fail(s, ResponseCode.ErrorItemNotFound, "The specified object was not found in the store.")
            CheckFolderAccess(s, si.Folder)
            Return si
        End Function

        Private Function ReadItem(op As String, id As String, paths As IList(Of PropertyPath)) As Item
            Dim s = Begin(op)
            Dim shape = If(paths IsNot Nothing AndAlso paths.Contains(ItemPropertyPath.MimeContent), StoreItems.Shape.FullWithMime, StoreItems.Shape.Full)
            Return StoreItems.ToView(LoadItem(s, id), shape, paths).Item
        End Function

        Private Function ReadAs(Of T As Item)(op As String, id As String, paths As IList(Of PropertyPath)) As T
            Dim it = ReadItem(op, id, paths)
            If TypeOf it Is T Then Return CType(it, T)
            Throw New ServiceRequestException(String.Format("The item is not of type {0} (item class {1}).", GetType(T).Name, it.ItemClass), ResponseCode.ErrorInvalidRequest.ToString(), op)
        End Function

        Private Shared Function IdOf(itemId As ItemId) As String
            Return If(itemId Is Nothing, Nothing, itemId.Id)
        End Function

        Public Function GetItem(itemId As String) As Item
            Return ReadItem("GetItem", itemId, Nothing)
        End Function

        Public Function GetItem(itemId As String, propertyPaths As IList(Of PropertyPath)) As Item
            Return ReadItem("GetItem", itemId, propertyPaths)
        End Function

        Public Function GetItem(itemId As ItemId) As Item
            Return ReadItem("GetItem", IdOf(itemId), Nothing)
        End Function

        Public Function GetItem(itemId As ItemId, propertyPaths As IList(Of PropertyPath)) As Item
            Return ReadItem("GetItem", IdOf(itemId), propertyPaths)
        End Function

        Public Function GetMessage(itemId As String) As Message
            Return ReadAs(Of Message)("GetItem", itemId, Nothing)
        End Function

        Public Function GetMessage(itemId As String, propertyPaths As IList(Of PropertyPath)) As Message
            Return ReadAs(Of Message)("GetItem", itemId, propertyPaths)
        End Function

        Public Function GetMessage(itemId As ItemId) As Message
            Return ReadAs(Of Message)("GetItem", IdOf(itemId), Nothing)
        End Function

        Public Function GetMessage(itemId As ItemId, propertyPaths As IList(Of PropertyPath)) As Message
            Return ReadAs(Of Message)("GetItem", IdOf(itemId), propertyPaths)
        End Function

        Public Function GetPost(itemId As String, propertyPaths As IList(Of PropertyPath)) As Post
            Return ReadAs(Of Post)("GetItem", itemId, propertyPaths)
        End Function

        Public Function GetContact(itemId As ItemId) As Contact
            Return ReadAs(Of Contact)("GetItem", IdOf(itemId), Nothing)
        End Function

        ''' <summary>A RecurringMasterItemId gives the series' master (field RecurringMasterId of the occurrence).</summary>
        Public Function GetAppointment(itemId As ItemId) As Appointment
            Dim id = IdOf(itemId)
            If TypeOf itemId Is RecurringMasterItemId Then
                Dim s = Begin("GetItem")
                Dim master = LoadItem(s, id).GetField("RecurringMasterId")
                If master <> "" Then id = master
            End If
            Return ReadAs(Of Appointment)("GetItem", id, Nothing)
        End Function

        ''' <summary>The item as an MSG file, made from its MIME.</summary>
        Public Function GetMessageFile(itemId As String) As Independentsoft.Msg.Message
            Return GetMessageFile(itemId, Nothing)
        End Function

        Public Function GetMessageFile(itemId As String, extendedProperties As IList(Of ExtendedPropertyPath)) As Independentsoft.Msg.Message
            ' extendedProperties is ignored in this stub, and the MSG is built only from the
            ' item's stored MIME. The real call asks the server for those properties as well.
            Dim s = Begin("GetItem")
            Dim si = LoadItem(s, itemId)
            Return New Independentsoft.Msg.Message(New Independentsoft.Email.Mime.Message(si.GetMime()))
        End Function
#End Region

#Region "Writing items"
        Private Function Store(s As Session, item As Item, folder As StoreFolder) As ItemId
            If item Is Nothing Then Throw Fail(s, ResponseCode.ErrorInvalidRequest, "No item given.")
            Dim m = StoreItems.BuildMime(item, s.Account, s.Settings("ServerName"))
            Dim si = StoreItems.NewStoreItem(item, m)
            Dim bytes = If(item.MimeContent IsNot Nothing AndAlso item.MimeContent.Text IsNot Nothing,
                           System.Text.Encoding.UTF8.GetBytes(item.MimeContent.Text), StoreItems.MimeBytes(m))
            folder.AddItem(bytes, si)
            Return New ItemId(si.Id, StoreItems.ChangeKey(si))
        End Function

        Public Function CreateItem(item As Item, folderId As FolderId) As ItemId
            Dim s = Begin("CreateItem")
            Return Store(s, item, ResolveFolder(s, folderId))
        End Function

        Public Function CreateItem(item As Item, folder As StandardFolder) As ItemId
            Dim s = Begin("CreateItem")
            Return Store(s, item, Distinguished(s, folder, Nothing))
        End Function

        ''' <summary>Sends a message: each recipient with a mailbox here gets it in the Inbox, and the sender keeps a copy in Sent Items.</summary>
        Public Sub Send(message As Message)
            Dim s = Begin("CreateItem")
            Dim sender = TargetMailbox(s, Nothing)
            Dim m = StoreItems.BuildMime(message, sender, s.Settings("ServerName"))
            If m.From.Count = 0 Then m.From.Add(New MimeKit.MailboxAddress(sender.DisplayName, sender.Address))
            Dim recipients = m.To.Mailboxes.Concat(m.Cc.Mailboxes).Concat(m.Bcc.Mailboxes).Select(Function(a) a.Address).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If recipients.Count = 0 Then Throw Fail(s, ResponseCode.ErrorInvalidRequest, "The message has no recipients.")
            Dim sent = StoreItems.NewStoreItem(message, m)
            sent.IsRead = True
            m.Bcc.Clear()
            Dim bytes = StoreItems.MimeBytes(m)
            For Each address In recipients
                Dim mb = s.Store.FindMailbox(address)
                ' An address with no mailbox in this store is dropped with no error or bounce. A
                ' real Exchange server would route such a message on for delivery elsewhere.
                If mb Is Nothing Then Continue For
                Dim delivered = StoreItems.NewStoreItem(message, m)
                delivered.IsRead = False
                delivered.ReceivedTime = DateTime.UtcNow
                delivered.Fields.Remove("MessageFlags")
                mb.GetFolder(StoreMailbox.Inbox).AddItem(bytes, delivered)
            Next
            sender.GetFolder(StoreMailbox.SentItems).AddItem(bytes, sent)
        End Sub

        Private Sub Apply(s As Session, si As StoreItem, p As [Property])
            If p Is Nothing OrElse p.Name Is Nothing Then Return
            Dim ep = TryCast(p, ExtendedProperty)
            If ep IsNot Nothing Then
                StoreItems.SetExtended(si, ep)
                Return
            End If
            Dim value = p.Value
            Select Case p.Name.Key
                Case ItemPropertyPath.Subject.Key : si.Subject = CStr(value)
                Case ItemPropertyPath.ItemClass.Key : si.ItemClass = CStr(value)
                Case ItemPropertyPath.Importance.Key : si.Fields("Importance") = CStr(value)
                Case ItemPropertyPath.DisplayName.Key : si.Fields("DisplayName") = CStr(value)
                Case MessagePropertyPath.IsRead.Key : si.IsRead = CBool(value)
                Case ItemPropertyPath.LastModifiedTime.Key : si.LastModifiedTime = ToUtc(value)
                Case ItemPropertyPath.CreatedTime.Key : si.DateTimeCreated = ToUtc(value)
                Case MessagePropertyPath.ReceivedTime.Key : si.ReceivedTime = ToUtc(value)
                Case MessagePropertyPath.SentTime.Key : si.SentTime = ToUtc(value)
                Case ItemPropertyPath.BodyPlainText.Key : StoreItems.SetMimeBody(si, CStr(value), False)
                Case ItemPropertyPath.BodyHtmlText.Key : StoreItems.SetMimeBody(si, CStr(value), True)
                Case ItemPropertyPath.Body.Key
                    Dim b = TryCast(value, Body)
                    If b IsNot Nothing Then StoreItems.SetMimeBody(si, b.Text, b.Type = BodyType.Html) Else StoreItems.SetMimeBody(si, CStr(value), False)
                Case Else
                    If p.Name.Key.StartsWith("contacts:") Then
                        StoreItems.SetField(si, p.Name.Key.Substring("contacts:".Length), If(value Is Nothing, Nothing, Restriction.ValueText(value)))
                    Else
                        ' Only the properties handled above, and contacts: fields, can be set in
                        ' this stub. Any other property fails with ErrorInvalidRequest, although
                        ' an Exchange server accepts many more in UpdateItem.
                        Throw Fail(s, ResponseCode.ErrorInvalidRequest, "The property can't be set: " & p.Name.Key)
                    End If
            End Select
        End Sub

        Private Shared Function ToUtc(value As Object) As DateTime
            Dim d = CDate(value)
            If d.Kind = DateTimeKind.Utc Then Return d
            Return DateTime.SpecifyKind(d, DateTimeKind.Local).ToUniversalTime()
        End Function

        Public Function UpdateItem(itemId As ItemId, [property] As [Property]) As ItemId
            Return UpdateItem(itemId, New List(Of [Property]) From {[property]})
        End Function

        Public Function UpdateItem(itemId As ItemId, properties As IList(Of [Property])) As ItemId
            Dim s = Begin("UpdateItem")
            Dim si = LoadItem(s, IdOf(itemId))
            Dim setsModified = False
            For Each p In properties
                Apply(s, si, p)
                If p IsNot Nothing AndAlso ItemPropertyPath.LastModifiedTime.Equals(p.Name) Then setsModified = True
            Next
            If Not setsModified Then si.LastModifiedTime = DateTime.UtcNow
            si.Save()
            Return New ItemId(si.Id, StoreItems.ChangeKey(si))
        End Function

        Public Function DeleteItem(itemId As ItemId) As Response
            Return DeleteItem(itemId, DeleteType.HardDelete)
        End Function

        ''' <summary>HardDelete removes the item, SoftDelete moves it to Recoverable Items/Deletions,
        ''' MoveToDeletedItems to Deleted Items.</summary>
        Public Function DeleteItem(itemId As ItemId, deleteType As DeleteType) As Response
            Dim s = Begin("DeleteItem")
            Dim si = LoadItem(s, IdOf(itemId))
            Dim owner = If(si.Folder.Mailbox = "", Nothing, s.Store.FindMailbox(si.Folder.Mailbox))
            Select Case deleteType
                Case DeleteType.SoftDelete
                    If owner Is Nothing Then si.Delete() Else si.MoveTo(Distinguished(s, StandardFolder.RecoverableItemsDeletions, New Mailbox(owner.Address)))
                Case DeleteType.MoveToDeletedItems
                    If owner Is Nothing Then si.Delete() Else si.MoveTo(Distinguished(s, StandardFolder.DeletedItems, New Mailbox(owner.Address)))
                Case Else
                    si.Delete()
            End Select
            Return New Response With {.ServerVersionInfo = VersionInfo(s)}
        End Function

        Public Function MoveItem(itemId As ItemId, destinationFolderId As FolderId) As ItemId
            Dim s = Begin("MoveItem")
            Dim si = LoadItem(s, IdOf(itemId))
            si.MoveTo(ResolveFolder(s, destinationFolderId))
            Return New ItemId(si.Id, StoreItems.ChangeKey(si))
        End Function

        ''' <summary>Adds a file attachment to the item's MIME; returns the attachment's id.</summary>
        Public Function CreateAttachment(attachment As FileAttachment, parentItemId As ItemId) As String
            Dim s = Begin("CreateAttachment")
            Dim si = LoadItem(s, IdOf(parentItemId))
            Dim index = StoreItems.LoadMime(si.GetMime()).Attachments.Count()
            StoreItems.AddAttachment(si, attachment)
            si.LastModifiedTime = DateTime.UtcNow
            si.Save()
            ' The attachment id is built here from the item id and the attachment's position
            ' before it was added. For example, an item that already had 2 attachments gives an id
            ' ending in _2. A real server hands back its own opaque id.
            attachment.Id = si.Id & "_" & index.ToString()
            Return attachment.Id
        End Function
#End Region

#Region "Names, delegates, out of office, time zones"
        ''' <summary>Mailboxes of the store (the directory) and contacts of the acting mailbox whose address,
        ''' login or name starts with the text.</summary>
        Public Function ResolveNames(unresolvedEntry As String) As ResolveNamesResponse
            Return ResolveNames(unresolvedEntry, ResolveNamesSearchScope.ActiveDirectoryContacts)
        End Function

        Public Function ResolveNames(unresolvedEntry As String, scope As ResolveNamesSearchScope) As ResolveNamesResponse
            Dim s = Begin("ResolveNames")
            Dim text = If(unresolvedEntry, "").Trim()
            If text.StartsWith("smtp:", StringComparison.OrdinalIgnoreCase) Then text = text.Substring(5)
            Dim r As New ResolveNamesResponse With {.ServerVersionInfo = VersionInfo(s)}
            Dim starts = Function(v As String) Not String.IsNullOrEmpty(v) AndAlso v.StartsWith(text, StringComparison.OrdinalIgnoreCase)
            Dim directory = Sub()
                                For Each mb In s.Store.Mailboxes()
                                    If starts(mb.Address) OrElse starts(mb.DisplayName) OrElse mb.Logins.Any(Function(l) starts(l) OrElse starts(l.Substring(l.LastIndexOf("\"c) + 1))) Then
                                        r.Resolutions.Add(New Resolution With {.Mailbox = New Mailbox(mb.Address, mb.DisplayName)})
                                    End If
                                Next
                            End Sub
            Dim contacts = Sub()
                               Dim folder = Distinguished(s, StandardFolder.Contacts, Nothing)
                               For Each si In folder.GetItems()
                                   Dim c = TryCast(StoreItems.ToView(si, StoreItems.Shape.Full).Item, Contact)
                                   If c IsNot Nothing AndAlso (starts(c.Email1Address) OrElse starts(c.DisplayName) OrElse starts(c.GivenName) OrElse starts(c.Surname)) Then
                                       r.Resolutions.Add(New Resolution With {.Contact = c, .Mailbox = New Mailbox(c.Email1Address, c.DisplayName) With {.Type = MailboxType.Contact}})
                                   End If
                               Next
                           End Sub
            If text <> "" Then
                Select Case scope
                    Case ResolveNamesSearchScope.ActiveDirectory : directory()
                    Case ResolveNamesSearchScope.Contacts : contacts()
                    Case ResolveNamesSearchScope.ContactsActiveDirectory : contacts() : directory()
                    Case Else : directory() : contacts()
                End Select
            End If
            If r.Resolutions.Count = 0 Then Throw Fail(s, ResponseCode.ErrorNameResolutionNoResults, "No results were found.")
            Return r
        End Function

        Public Function GetDelegate(mailbox As Mailbox) As DelegateResponse
            Return GetDelegate(mailbox, False)
        End Function

        Public Function GetDelegate(mailbox As Mailbox, includePermissions As Boolean) As DelegateResponse
            Dim s = Begin("GetDelegate")
            Dim owner = TargetMailbox(s, mailbox)
            Dim r As New DelegateResponse With {.ServerVersionInfo = VersionInfo(s)}
            For Each d In owner.Delegates
                Dim level As DelegateFolderPermissionLevel
                [Enum].TryParse(d.InboxPermission, True, level)
                Dim du As New DelegateUser With {.UserId = New UserId With {.PrimarySmtpAddress = d.Address, .DisplayName = d.DisplayName}}
                If includePermissions Then du.InboxFolderPermissionLevel = level
                r.DelegateUserResponses.Add(New DelegateUserResponse With {.DelegateUser = du, .ServerVersionInfo = r.ServerVersionInfo})
            Next
            Return r
        End Function

        Public Function GetOutOfOffice(mailbox As String) As OutOfOfficeResponse
            Dim s = Begin("GetUserOofSettings")
            Dim owner = TargetMailbox(s, New Mailbox(mailbox))
            Dim o = owner.OutOfOffice
            Dim state As OutOfOfficeState
            [Enum].TryParse(o.State, True, state)
            Dim audience As ExternalAudience = ExternalAudience.All
            [Enum].TryParse(o.ExternalAudience, True, audience)
            Dim oof As New OutOfOffice With {.State = state, .ExternalAudience = audience,
                .InternalReply = New Reply(o.InternalReply), .ExternalReply = New Reply(o.ExternalReply)}
            If o.StartTime <> DateTime.MinValue OrElse o.EndTime <> DateTime.MinValue Then oof.Duration = New Duration(o.StartTime.ToLocalTime(), o.EndTime.ToLocalTime())
            Return New OutOfOfficeResponse With {.ServerVersionInfo = VersionInfo(s), .OutOfOffice = oof}
        End Function

        Public Function SetOutOfOffice(outOfOffice As OutOfOffice, mailbox As String) As Response
            Dim s = Begin("SetUserOofSettings")
            Dim owner = TargetMailbox(s, New Mailbox(mailbox))
            Dim o = owner.OutOfOffice
            o.State = outOfOffice.State.ToString()
            o.ExternalAudience = outOfOffice.ExternalAudience.ToString()
            o.InternalReply = If(outOfOffice.InternalReply?.Message, "")
            o.ExternalReply = If(outOfOffice.ExternalReply?.Message, "")
            If outOfOffice.Duration IsNot Nothing Then
                o.StartTime = ToUtc(outOfOffice.Duration.StartTime)
                o.EndTime = ToUtc(outOfOffice.Duration.EndTime)
            End If
            owner.Save()
            Return New Response With {.ServerVersionInfo = VersionInfo(s)}
        End Function

        ''' <summary>The time zones this machine knows.</summary>
        Public Function GetServerTimeZones() As GetServerTimeZonesResponse
            Dim s = Begin("GetServerTimeZones")
            Dim r As New GetServerTimeZonesResponse With {.ServerVersionInfo = VersionInfo(s)}
            For Each tz In TimeZoneInfo.GetSystemTimeZones()
                r.TimeZoneDefinitions.Add(New TimeZoneDefinition With {.Id = tz.Id, .Name = tz.DisplayName})
            Next
            Return r
        End Function
#End Region

    End Class

End Namespace
