' Stand-in for Independentsoft.Webdav: the server end of its requests. What an Exchange 2003 server does for
' PROPFIND, PROPPATCH, SEARCH (Exchange store SQL), GET, PUT, DELETE, MKCOL and mail submission, done here on the
' mailbox store of stubs/ExchangeStore (see the top of Independentsoft.Webdav.vb for the URLs and sign-in).
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions
Imports ExchangeStore
Imports MimeKit

Namespace Independentsoft.Webdav.Exchange

  Friend Class StoreServer
    Private Const DisplayNameProperty As String = "DAV:displayname"
    Private Const MessageClassProperty As String = "http://schemas.microsoft.com/mapi/proptag/0x001A001E"

    Private ReadOnly _session As WebdavSession
    Private ReadOnly _store As MailStore

    Friend Sub New(session As WebdavSession)
      _session = session
      _store = MailStore.Open()
    End Sub

#Region "requests"

    Friend Sub SignIn(url As String)
      Authenticate(ParseUrl(url))
    End Sub

    Friend Function GetMailbox(url As String) As Mailbox
      Dim target As Target = Resolve(url)
      Dim rootHref As String = FolderHref(target.Location, target.Root)
      Dim result As New Mailbox With {.Root = rootHref}
      If target.Mailbox IsNot Nothing Then
        result.Inbox = SpecialFolder(target, rootHref, StoreMailbox.Inbox)
        result.SentItems = SpecialFolder(target, rootHref, StoreMailbox.SentItems)
        result.DeletedItems = SpecialFolder(target, rootHref, StoreMailbox.DeletedItems)
        result.Drafts = SpecialFolder(target, rootHref, StoreMailbox.Drafts)
      End If
      Return result
    End Function

    ''' <summary>The folder's address under the root, in display form (no trailing slash); "" when missing.</summary>
    Private Shared Function SpecialFolder(target As Target, rootHref As String, name As String) As String
      If target.Mailbox.GetFolder(name) Is Nothing Then Return ""
      Return rootHref & name
    End Function

    Friend Function PropFind(url As String, names As IEnumerable(Of PropertyName)) As Response
      Dim target As Target = ResolveExisting(url)
      Return BuildResponse(target.View(Me), names.Select(Function(n) n.FullName))
    End Function

    Friend Sub PropPatch(url As String, properties As IEnumerable(Of [Property]))
      Dim target As Target = ResolveExisting(url)
      If target.Item Is Nothing Then
        For Each p As [Property] In properties
          target.Folder.SetFolderProperty(p.Namespace & p.Name, p.Value)
        Next
        Return
      End If

      Dim item As StoreItem = target.Item
      For Each p As [Property] In properties
        Dim name As String = p.Namespace & p.Name
        Dim value As String = p.Value
        Dim d As Date
        Select Case name.ToLowerInvariant()
          Case "urn:schemas:httpmail:datereceived"
            If PropertyValues.TryParseDate(value, d) Then item.ReceivedTime = d Else item.ReceivedTime = Date.MinValue
          Case "dav:creationdate"
            If PropertyValues.TryParseDate(value, d) Then item.DateTimeCreated = d
          Case "urn:schemas:httpmail:date"
            If PropertyValues.TryParseDate(value, d) Then item.SentTime = d Else item.SentTime = Date.MinValue
          Case "urn:schemas:httpmail:read"
            item.IsRead = ParseFlag(value)
          Case "urn:schemas:httpmail:subject"
            item.Subject = If(value, "")
          Case MessageClassProperty.ToLowerInvariant()
            item.ItemClass = If(String.IsNullOrEmpty(value), "IPM.Note", value)
          Case Else
            If value Is Nothing Then
              item.ExtendedProperties.Remove(name)
            Else
              item.ExtendedProperties(name) = New StoreProperty With {.Value = value, .Type = "String"}
            End If
        End Select
      Next
      item.LastModifiedTime = Date.UtcNow
      item.Save()
    End Sub

    Friend Function Exists(url As String) As Boolean
      Try
        Return Resolve(url).Exists
      Catch ex As WebException When StatusOf(ex) = HttpStatusCode.NotFound
        Return False
      End Try
    End Function

    Friend Function Delete(url As String) As Boolean
      Dim target As Target = ResolveExisting(url)
      If target.Item IsNot Nothing Then
        target.Item.Delete()
      ElseIf target.Folder.IsRoot Then
        Throw Failure(url, HttpStatusCode.Forbidden, "Forbidden")
      Else
        target.Folder.Delete()
      End If
      Return True
    End Function

    Friend Sub MakeFolder(url As String)
      Dim target As Target = Resolve(url)
      If target.Exists Then Throw Failure(url, HttpStatusCode.MethodNotAllowed, "Method Not Allowed")
      If target.ParentMissing Then Throw Failure(url, HttpStatusCode.Conflict, "Conflict")
      target.Folder.CreateFolder(target.Name)
    End Sub

    Friend Function GetContent(url As String) As Byte()
      Dim target As Target = ResolveExisting(url)
      If target.Item Is Nothing Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
      Return target.Item.GetMime()
    End Function

    Friend Sub PutContent(url As String, content As Byte())
      Dim target As Target = Resolve(url)
      If target.ParentMissing Then Throw Failure(url, HttpStatusCode.Conflict, "Conflict")
      If target.Name Is Nothing Then Throw Failure(url, HttpStatusCode.MethodNotAllowed, "Method Not Allowed")
      Dim subject As String = ParseMime(content)?.Subject
      If target.Item IsNot Nothing Then
        target.Item.SetMime(content)
        target.Item.Subject = If(subject, "")
        target.Item.LastModifiedTime = Date.UtcNow
        target.Item.Save()
      Else
        Dim item As New StoreItem With {.Subject = If(subject, "")}
        item.ExtendedProperties(DisplayNameProperty) = New StoreProperty With {.Value = target.Name, .Type = "String"}
        target.Folder.AddItem(content, item)
      End If
    End Sub

    Friend Function GetMessage(url As String) As ContentClass.Message
      Dim target As Target = ResolveExisting(url)
      If target.Item Is Nothing Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
      Dim view As ResourceView = target.View(Me)
      Return New ContentClass.Message With {
        .Subject = view.Value("urn:schemas:httpmail:subject"),
        .Body = view.Value("urn:schemas:httpmail:textdescription"),
        .HtmlBody = view.Value("urn:schemas:httpmail:htmldescription"),
        .To = view.Value("urn:schemas:httpmail:to"),
        .Cc = view.Value("urn:schemas:httpmail:cc"),
        .FromName = view.Value("urn:schemas:httpmail:fromname"),
        .FromEmail = view.Value("urn:schemas:httpmail:fromemail"),
        .Date = view.DateValue("urn:schemas:httpmail:date"),
        .DateReceived = view.DateValue("urn:schemas:httpmail:datereceived"),
        .LastModified = view.DateValue("DAV:getlastmodified"),
        .Read = target.Item.IsRead}
    End Function

    Friend Function GetAttachments(url As String) As Attachment()
      Dim target As Target = ResolveExisting(url)
      If target.Item Is Nothing Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
      Dim message As MimeMessage = target.View(Me).Mime
      If message Is Nothing Then Return New Attachment() {}
      Return message.Attachments.Select(Function(a) New Attachment With {.FileName = AttachmentName(a)}).ToArray()
    End Function

    Private Shared Function AttachmentName(entity As MimeEntity) As String
      Dim name As String = entity.ContentDisposition?.FileName
      If String.IsNullOrEmpty(name) Then name = entity.ContentType.Name
      If String.IsNullOrEmpty(name) AndAlso TypeOf entity Is MessagePart Then name = CType(entity, MessagePart).Message?.Subject
      Return If(name, "")
    End Function

    ''' <summary>Mail submission: the sender is the mailbox of the session (the signed-in account for public folders).</summary>
    Friend Sub Send(sessionUrl As String, message As ContentClass.Message)
      Dim location As Location = ParseUrl(sessionUrl)
      Dim account As StoreMailbox = Authenticate(location)
      Dim sender As StoreMailbox = If(location.IsPublic, account, FindMailbox(location, sessionUrl))

      Dim mime As New MimeMessage()
      mime.From.Add(New MailboxAddress(sender.DisplayName, sender.Address))
      Dim recipients As New List(Of MailboxAddress)
      ' Only the To text becomes recipients here, and Cc is never read. A real server also
      ' delivers to the Cc addresses.
      For Each part As String In If(message.To, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim address As MailboxAddress = Nothing
        If MailboxAddress.TryParse(part.Trim(), address) Then recipients.Add(address)
      Next
      mime.To.AddRange(recipients)
      mime.Subject = If(message.Subject, "")
      mime.Date = DateTimeOffset.Now
      mime.MessageId = MimeKit.Utils.MimeUtils.GenerateMessageId()
      If Not String.IsNullOrEmpty(message.HtmlBody) Then
        mime.Body = New TextPart("html") With {.Text = message.HtmlBody}
      Else
        mime.Body = New TextPart("plain") With {.Text = If(message.Body, "")}
      End If
      Dim content As Byte()
      Using ms As New System.IO.MemoryStream()
        mime.WriteTo(ms)
        content = ms.ToArray()
      End Using

      Dim now As Date = Date.UtcNow
      Dim sent As StoreFolder = sender.GetFolder(StoreMailbox.SentItems)
      If sent IsNot Nothing Then sent.AddItem(content, New StoreItem With {.Subject = mime.Subject, .IsRead = True, .SentTime = now})
      ' Delivery in this stub reaches only addresses that have a mailbox in this store, and it
      ' puts the message in that mailbox's Inbox. Any other recipient is silently skipped, where a
      ' real mail server would pass the message on.
      For Each recipient As MailboxAddress In recipients
        Dim box As StoreMailbox = _store.FindMailbox(recipient.Address)
        Dim inbox As StoreFolder = box?.GetFolder(StoreMailbox.Inbox)
        If inbox IsNot Nothing Then inbox.AddItem(content, New StoreItem With {.Subject = mime.Subject, .SentTime = now, .ReceivedTime = now})
      Next
    End Sub

#End Region

#Region "search"

    Friend Function Search(url As String, sql As String) As List(Of Response)
      Dim query As SqlStatement = SqlStatement.Parse(sql)
      If Not String.IsNullOrEmpty(url) Then Authenticate(ParseUrl(url))
      Dim target As Target = ResolveExisting(query.FromUrl)
      If target.Item IsNot Nothing Then Throw Failure(query.FromUrl, HttpStatusCode.BadRequest, "Bad Request")

      Dim rows As New List(Of ResourceView)
      CollectRows(target, target.Folder, query.Deep, rows)
      Dim matches As List(Of ResourceView) = rows.Where(Function(r) query.Matches(r)).ToList()
      matches = query.Sort(matches)
      Return matches.Select(Function(r) BuildResponse(r, query.Names)).ToList()
    End Function

    ''' <summary>The folder's subfolders and items; with deep, also everything below the subfolders that are not hidden.</summary>
    Private Sub CollectRows(target As Target, folder As StoreFolder, deep As Boolean, rows As List(Of ResourceView))
      For Each subFolder As StoreFolder In folder.GetFolders()
        Dim view As New ResourceView(Me, target.Location, subFolder, Nothing)
        rows.Add(view)
        If deep AndAlso view.Value("DAV:ishidden") <> "1" Then CollectRows(target, subFolder, True, rows)
      Next
      For Each item As StoreItem In folder.GetItems()
        rows.Add(New ResourceView(Me, target.Location, folder, item))
      Next
    End Sub

    Private Shared Function BuildResponse(view As ResourceView, names As IEnumerable(Of String)) As Response
      Dim found As New List(Of [Property])
      Dim missing As New List(Of [Property])
      For Each fullName As String In names
        Dim name As PropertyName = SplitName(fullName)
        Dim value As String = view.Value(fullName)
        If value Is Nothing Then
          missing.Add(New [Property](name.Name, name.Namespace))
        Else
          found.Add(New [Property](name.Name, name.Namespace, value))
        End If
      Next
      Dim stats As New List(Of PropStat) From {New PropStat(200, found)}
      If missing.Count > 0 Then stats.Add(New PropStat(404, missing))
      Return New Response(view.HRef, stats)
    End Function

    ''' <summary>"urn:schemas:httpmail:subject" into namespace "urn:schemas:httpmail:" and name "subject".</summary>
    Private Shared Function SplitName(fullName As String) As PropertyName
      Dim cut As Integer = Math.Max(fullName.LastIndexOf(":"c), fullName.LastIndexOf("/"c))
      Return New PropertyName(fullName.Substring(cut + 1), fullName.Substring(0, cut + 1))
    End Function

#End Region

#Region "addresses and sign-in"

    ''' <summary>A request address taken apart: the root (mailbox or public folders) and the names below it.</summary>
    Friend Class Location
      Public Base As String
      Public IsPublic As Boolean
      Public [Alias] As String
      Public Names As New List(Of String)
    End Class

    ''' <summary>What an address names: a folder, an item, or a name not (yet) there.</summary>
    Friend Class Target
      Public Location As Location
      Public Mailbox As StoreMailbox
      Public Root As StoreFolder
      ''' <summary>The folder named, or the folder holding the item or the missing name.</summary>
      Public Folder As StoreFolder
      Public Item As StoreItem
      ''' <summary>The last name when it is not a folder (an item's name, or a name to create); Nothing for a folder.</summary>
      Public Name As String
      Public ParentMissing As Boolean

      Public ReadOnly Property Exists As Boolean
        Get
          Return Not ParentMissing AndAlso (Name Is Nothing OrElse Item IsNot Nothing)
        End Get
      End Property

      Friend Function View(server As StoreServer) As ResourceView
        Return New ResourceView(server, Location, Folder, Item)
      End Function
    End Class

    Private Function ParseUrl(url As String) As Location
      Dim m As Match = Regex.Match(If(url, ""), "^(?<prefix>https?://(?<host>[^/:]+)(:\d+)?)(?<path>/.*)?$", RegexOptions.IgnoreCase)
      If Not m.Success Then Throw New UriFormatException("Invalid URI: " & url)
      CheckHost(m.Groups("host").Value)

      Dim names As List(Of String) = Uri.UnescapeDataString(m.Groups("path").Value).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
      If names.Count = 0 Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
      Dim location As New Location()
      Dim prefix As String = m.Groups("prefix").Value
      If String.Equals(names(0), "public", StringComparison.OrdinalIgnoreCase) Then
        location.IsPublic = True
        location.Base = $"{prefix}/{Uri.EscapeDataString(names(0))}/"
        location.Names = names.Skip(1).ToList()
      Else
        If names.Count < 2 Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
        location.Alias = names(1)
        location.Base = $"{prefix}/{Uri.EscapeDataString(names(0))}/{Uri.EscapeDataString(names(1))}/"
        location.Names = names.Skip(2).ToList()
      End If
      Return location
    End Function

    ''' <summary>The store answers for this machine only: a loopback name or the store's ServerName.</summary>
    Private Sub CheckHost(host As String)
      If String.Equals(host, _store.Settings()("ServerName"), StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(host, Dns.GetHostName(), StringComparison.OrdinalIgnoreCase) Then Return
      Dim addresses As IPAddress()
      Try
        addresses = Dns.GetHostAddresses(host)
      Catch ex As Exception
        Throw New WebException($"The remote name could not be resolved: '{host}'", WebExceptionStatus.NameResolutionFailure)
      End Try
      If addresses.Any(Function(a) IPAddress.IsLoopback(a)) Then Return
      Throw New WebException("Unable to connect to the remote server", WebExceptionStatus.ConnectFailure)
    End Sub

    ''' <summary>The account the session's credentials sign in as; 401 when they don't match a mailbox's login and password.</summary>
    Private Function Authenticate(location As Location) As StoreMailbox
      Dim credential As NetworkCredential = Nothing
      ' The credentials are requested for the Basic scheme at the root address. In this stub, a
      ' CredentialCache that holds only entries for other schemes gives nothing and the request
      ' fails with 401, whereas a real Exchange server can also accept integrated Windows sign-in.
      If _session.Credentials IsNot Nothing Then credential = _session.Credentials.GetCredential(New Uri(location.Base), "Basic")
      If credential Is Nothing OrElse String.IsNullOrEmpty(credential.UserName) Then Throw Failure(location.Base, HttpStatusCode.Unauthorized, "Unauthorized")
      Dim login As String = If(String.IsNullOrEmpty(credential.Domain), credential.UserName, credential.Domain & "\" & credential.UserName)
      Dim account As StoreMailbox = _store.FindMailbox(login)
      If account Is Nothing OrElse Not account.CheckPassword(credential.Password) Then Throw Failure(location.Base, HttpStatusCode.Unauthorized, "Unauthorized")
      Return account
    End Function

    Private Function FindMailbox(location As Location, url As String) As StoreMailbox
      Dim box As StoreMailbox = _store.FindMailbox(location.Alias)
      If box Is Nothing Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
      Return box
    End Function

    ''' <summary>Signs in and walks the names down from the root; the last name may be an item or not exist.</summary>
    Private Function Resolve(url As String) As Target
      Dim location As Location = ParseUrl(url)
      Authenticate(location)
      Dim target As New Target With {.Location = location}
      If location.IsPublic Then
        target.Root = _store.PublicFolders
      Else
        target.Mailbox = FindMailbox(location, url)
        target.Root = target.Mailbox.Root
      End If

      target.Folder = target.Root
      For i As Integer = 0 To location.Names.Count - 1
        Dim name As String = location.Names(i)
        Dim subFolder As StoreFolder = target.Folder.GetFolder(name)
        If subFolder IsNot Nothing Then
          target.Folder = subFolder
        ElseIf i = location.Names.Count - 1 Then
          target.Name = name
          target.Item = FindItem(target.Folder, name)
        Else
          target.Name = name
          target.ParentMissing = True
          Exit For
        End If
      Next
      Return target
    End Function

    Private Function ResolveExisting(url As String) As Target
      Dim target As Target = Resolve(url)
      If Not target.Exists Then Throw Failure(url, HttpStatusCode.NotFound, "Not Found")
      Return target
    End Function

    ''' <summary>The item named so in the folder; "{id}.eml" names an item too.</summary>
    Private Shared Function FindItem(folder As StoreFolder, name As String) As StoreItem
      If name.EndsWith(".eml", StringComparison.OrdinalIgnoreCase) Then
        Dim byId As StoreItem = folder.GetItem(name.Substring(0, name.Length - 4))
        If byId IsNot Nothing Then Return byId
      End If
      For Each item As StoreItem In folder.GetItems()
        If String.Equals(ItemName(item), name, StringComparison.OrdinalIgnoreCase) Then Return item
      Next
      Return Nothing
    End Function

    Friend Shared Function ItemName(item As StoreItem) As String
      Dim p As StoreProperty = Nothing
      If item.ExtendedProperties.TryGetValue(DisplayNameProperty, p) AndAlso Not String.IsNullOrEmpty(p.Value) Then Return p.Value
      Return item.Id & ".eml"
    End Function

    Friend Shared Function FolderHref(location As Location, folder As StoreFolder) As String
      Dim local As String = folder.LocalPath
      If local = "" Then Return location.Base
      Return location.Base & String.Concat(local.Split("/"c).Select(Function(n) Uri.EscapeDataString(n) & "/"))
    End Function

    Friend Shared Function ItemHref(location As Location, folder As StoreFolder, item As StoreItem) As String
      Return FolderHref(location, folder) & Uri.EscapeDataString(ItemName(item))
    End Function

#End Region

#Region "errors and values"

    ''' <summary>The WebException an HTTP error status gives, e.g. "The remote server returned an error: (401) Unauthorized."</summary>
    Friend Shared Function Failure(url As String, status As HttpStatusCode, description As String) As WebException
      Return New WebException($"The remote server returned an error: ({CInt(status)}) {description}.", Nothing,
                              WebExceptionStatus.ProtocolError, StatusResponse.Create(url, status, description))
    End Function

    Private Shared Function StatusOf(ex As WebException) As HttpStatusCode
      Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
      Return If(response Is Nothing, CType(0, HttpStatusCode), response.StatusCode)
    End Function

    Friend Shared Function ParseFlag(value As String) As Boolean
      Return value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Shared Function ParseMime(content As Byte()) As MimeMessage
      If content Is Nothing OrElse content.Length = 0 Then Return Nothing
      Try
        Using ms As New System.IO.MemoryStream(content)
          Return MimeMessage.Load(ms)
        End Using
      Catch ex As FormatException
        Return Nothing
      End Try
    End Function

#End Region

  End Class

  ''' <summary>The HTTP answer carried by a failed request's WebException.</summary>
  Friend Class StatusResponse
    Inherits HttpWebResponse

    Private _uri As Uri
    Private _status As HttpStatusCode
    Private _description As String

    ' HttpWebResponse has no constructor for use outside the framework: instances are made uninitialized
    ' (Create) and carry their own status; this one is only there to satisfy the compiler.
#Disable Warning BC40000
    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
#Enable Warning BC40000

    Friend Shared Function Create(url As String, status As HttpStatusCode, description As String) As StatusResponse
      Dim response = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(StatusResponse)), StatusResponse)
      Uri.TryCreate(url, UriKind.Absolute, response._uri)
      response._status = status
      response._description = description
      Return response
    End Function

    Public Overrides ReadOnly Property StatusCode As HttpStatusCode
      Get
        Return _status
      End Get
    End Property

    Public Overrides ReadOnly Property StatusDescription As String
      Get
        Return _description
      End Get
    End Property

    Public Overrides ReadOnly Property ResponseUri As Uri
      Get
        Return _uri
      End Get
    End Property

    ''' <summary>
    ''' This stub always gives an empty body, whereas an error response from a real server can carry
    ''' a body that explains the error.
    ''' </summary>
    Public Overrides Function GetResponseStream() As System.IO.Stream
      Return New System.IO.MemoryStream()
    End Function
  End Class

  ''' <summary>The properties of one folder or item, as PROPFIND and SEARCH read them (Nothing: not defined).</summary>
  Friend Class ResourceView
    Private ReadOnly _location As StoreServer.Location
    Private ReadOnly _folder As StoreFolder
    Private ReadOnly _item As StoreItem
    Private _mime As MimeMessage
    Private _mimeRead As Boolean

    Friend Sub New(server As StoreServer, location As StoreServer.Location, folder As StoreFolder, item As StoreItem)
      _location = location
      _folder = folder
      _item = item
    End Sub

    Friend ReadOnly Property HRef As String
      Get
        If _item Is Nothing Then Return StoreServer.FolderHref(_location, _folder)
        Return StoreServer.ItemHref(_location, _folder, _item)
      End Get
    End Property

    Friend ReadOnly Property Mime As MimeMessage
      Get
        If Not _mimeRead Then
          _mimeRead = True
          _mime = StoreServer.ParseMime(_item?.GetMime())
        End If
        Return _mime
      End Get
    End Property

    Friend Function DateValue(fullName As String) As Date
      Dim d As Date
      If PropertyValues.TryParseDate(Value(fullName), d) Then Return d.ToLocalTime()
      Return Date.MinValue
    End Function

    Friend Function Value(fullName As String) As String
      If _item Is Nothing Then Return FolderValue(fullName)
      Return ItemValue(fullName)
    End Function

    Private Function FolderValue(fullName As String) As String
      Dim stored As String = Nothing
      If _folder.GetFolderProperties().TryGetValue(fullName, stored) Then Return stored
      Dim info As New System.IO.DirectoryInfo(_folder.FullPath)
      Select Case fullName.ToLowerInvariant()
        Case "dav:href" : Return HRef
        Case "dav:isfolder" : Return "1"
        Case "dav:ishidden"
          Return PropertyValues.FormatFlag(_folder.LocalPath.StartsWith(StoreMailbox.RecoverableItems, StringComparison.OrdinalIgnoreCase))
        Case "dav:displayname" : Return _folder.Name
        Case "dav:contentclass"
          Select Case _folder.FolderClass
            Case "IPF.Contact" : Return "urn:content-classes:contactfolder"
            Case "IPF.Appointment" : Return "urn:content-classes:calendarfolder"
            Case Else : Return "urn:content-classes:mailfolder"
          End Select
        Case "dav:creationdate" : Return PropertyValues.FormatDate(info.CreationTimeUtc)
        Case "dav:getlastmodified" : Return PropertyValues.FormatDate(info.LastWriteTimeUtc)
        Case "dav:childcount" : Return _folder.GetFolders().Count.ToString(CultureInfo.InvariantCulture)
        Case "urn:schemas:httpmail:unreadcount" : Return _folder.GetItems().LongCount(Function(i) Not i.IsRead).ToString(CultureInfo.InvariantCulture)
        Case Else : Return Nothing
      End Select
    End Function

    Private Function ItemValue(fullName As String) As String
      Dim stored As StoreProperty = Nothing
      If _item.ExtendedProperties.TryGetValue(fullName, stored) Then Return stored.Value

      Select Case fullName.ToLowerInvariant()
        Case "dav:href" : Return HRef
        Case "dav:displayname" : Return StoreServer.ItemName(_item)
        Case "dav:isfolder" : Return "0"
        Case "dav:ishidden" : Return "0"
        Case "dav:getcontenttype" : Return "message/rfc822"
        Case "dav:contentclass" : Return ContentClassOf(_item.ItemClass)
        Case "http://schemas.microsoft.com/mapi/proptag/0x001a001e", "http://schemas.microsoft.com/exchange/outlookmessageclass"
          Return _item.ItemClass
        Case "dav:creationdate" : Return DateText(_item.DateTimeCreated)
        Case "dav:getlastmodified" : Return DateText(_item.LastModifiedTime)
        Case "dav:getcontentlength" : Return New System.IO.FileInfo(_item.MimeFile).Length.ToString(CultureInfo.InvariantCulture)
        Case "urn:schemas:httpmail:read" : Return PropertyValues.FormatFlag(_item.IsRead)
        Case "urn:schemas:httpmail:subject"
          If Not String.IsNullOrEmpty(_item.Subject) Then Return _item.Subject
          Return If(Mime?.Subject, "")
        Case "urn:schemas:httpmail:datereceived"
          If _item.ReceivedTime <> Date.MinValue Then Return DateText(_item.ReceivedTime)
          If Mime IsNot Nothing AndAlso Mime.Headers.Contains(HeaderId.Date) Then Return PropertyValues.FormatDate(Mime.Date)
          Return DateText(_item.DateTimeCreated)
        Case "urn:schemas:httpmail:date"
          If _item.SentTime <> Date.MinValue Then Return DateText(_item.SentTime)
          If Mime IsNot Nothing AndAlso Mime.Headers.Contains(HeaderId.Date) Then Return PropertyValues.FormatDate(Mime.Date)
          Return Nothing
      End Select

      ' The rest comes from the message itself.
      Dim message As MimeMessage = Mime
      If message Is Nothing Then Return Nothing
      Select Case fullName.ToLowerInvariant()
        Case "urn:schemas:httpmail:fromname", "urn:schemas:httpmail:fromemail"
          Dim sender As MailboxAddress = message.From.Mailboxes.FirstOrDefault()
          If sender Is Nothing Then Return Nothing
          Return If(fullName.EndsWith("fromname", StringComparison.OrdinalIgnoreCase), If(sender.Name, ""), sender.Address)
        Case "urn:schemas:httpmail:to" : Return AddressText(message.To)
        Case "urn:schemas:httpmail:cc" : Return AddressText(message.Cc)
        Case "urn:schemas:httpmail:displayto"
          Return String.Join("; ", message.To.Mailboxes.Select(Function(m) If(String.IsNullOrEmpty(m.Name), m.Address, m.Name)))
        Case "urn:schemas:httpmail:hasattachment" : Return PropertyValues.FormatFlag(message.Attachments.Any())
        Case "urn:schemas:httpmail:htmldescription" : Return message.HtmlBody
        Case "urn:schemas:httpmail:textdescription" : Return message.TextBody
        Case "urn:schemas:mailheader:message-id" : Return HeaderText(message, "Message-ID")
        Case "urn:schemas:mailheader:path" : Return HeaderText(message, "Path")
        Case Else
          If fullName.StartsWith("urn:schemas:mailheader:", StringComparison.OrdinalIgnoreCase) Then
            Return HeaderText(message, fullName.Substring("urn:schemas:mailheader:".Length))
          End If
          Return Nothing
      End Select
    End Function

    Private Shared Function DateText(value As Date) As String
      If value = Date.MinValue Then Return Nothing
      Return PropertyValues.FormatDate(DateTime.SpecifyKind(value, DateTimeKind.Utc))
    End Function

    Private Shared Function AddressText(list As InternetAddressList) As String
      If list.Count = 0 Then Return Nothing
      Return String.Join(", ", list.Select(Function(a) a.ToString()))
    End Function

    Private Shared Function HeaderText(message As MimeMessage, name As String) As String
      Dim value As String = message.Headers(name)
      Return value?.Trim()
    End Function

    ''' <summary>DAV:contentclass by item class, as Exchange maps them.</summary>
    Private Shared Function ContentClassOf(itemClass As String) As String
      Dim c As String = If(itemClass, "IPM.Note").ToUpperInvariant()
      If c.StartsWith("REPORT.") Then
        If c.EndsWith(".NDR") OrElse c.EndsWith(".DR") OrElse c.EndsWith(".DELAYED") Then Return ContentClassType.DSN
        If c.EndsWith(".IPNRN") OrElse c.EndsWith(".IPNNRN") Then Return ContentClassType.MDN
        Return ContentClassType.ReportMessage
      End If
      If c.StartsWith("IPM.STICKYNOTE") Then Return ContentClassType.Note
      If c.StartsWith("IPM.CONTACT") Then Return "urn:content-classes:person"
      If c.StartsWith("IPM.APPOINTMENT") Then Return "urn:content-classes:appointment"
      If c.StartsWith("IPM.TASK") Then Return "urn:content-classes:task"
      Return ContentClassType.Message
    End Function
  End Class

End Namespace
