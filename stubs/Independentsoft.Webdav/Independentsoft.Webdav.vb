' Stand-in for Independentsoft.Webdav (WebDAV .NET for Exchange, the client library the Exchange 2000/2003
' readers use): the types and members that src/MessageReaders/WebdavMessageReaderBase.vb, WebdavMailbox.vb and
' WebdavPublicFolder.vb call, working over the mailbox store of stubs/ExchangeStore instead of an Exchange server.
'
' URLs as Exchange 2003 answers them:
'   {scheme}://{server}/{virtual directory}/{alias}/{folder}/{sub folder}/{item name}   a mailbox (any virtual
'       directory name but "public", e.g. "exchange"); alias = the mailbox's address or one of its logins
'   {scheme}://{server}/Public/{folder}/.../{item name}                                 the public folders
'   folder hrefs end in "/", names are URL-escaped; an item is named by its DAV:displayname (set when it was
'   uploaded) or "{store item id}.eml". The server must be this machine (a loopback name or the store's ServerName).
' Every call checks the session's credentials against the store (login or DOMAIN\login with the mailbox password);
' a wrong one fails as "(401) Unauthorized", a missing resource as "(404) Not Found", both as WebException with an
' HttpWebResponse. Any account that signs in may open any mailbox (as the Exchange service account does).
' The SQL that Search sends is the text the Sql classes render; StoreServer.vb parses and runs it.
' Message fields (subject, from, to, cc, dates, attachments, message-id, bodies) are read from the .eml with MimeKit.
Imports System.Net

Namespace Independentsoft.Webdav.Exchange

  ''' <summary>The address to talk to and the credentials every request carries.</summary>
  Public Class WebdavSession
    Private ReadOnly _url As String
    Private ReadOnly _credentials As ICredentials

    Public Sub New(url As String, credentials As ICredentials)
      _url = url
      _credentials = credentials
    End Sub

    Friend ReadOnly Property Url As String
      Get
        Return _url
      End Get
    End Property

    Friend ReadOnly Property Credentials As ICredentials
      Get
        Return _credentials
      End Get
    End Property
  End Class

  ''' <summary>The special folders of the session's mailbox (for the public folders only Root is set).</summary>
  Public Class Mailbox
    Public Property Root As String = ""
    Public Property Inbox As String = ""
    Public Property SentItems As String = ""
    Public Property DeletedItems As String = ""
    Public Property Drafts As String = ""
  End Class

  ''' <summary>The requests a session can make: properties, SQL search, get, put, delete, make-folder, send.</summary>
  Public Class Resource
    Private ReadOnly _session As WebdavSession
    Private _mailbox As Mailbox

    Public Sub New(session As WebdavSession)
      _session = session
    End Sub

    ''' <summary>Milliseconds a request may take.</summary>
    Public Property Timeout As Integer = 100000

    Public Property KeepAlive As Boolean = True

    Private Function Server() As StoreServer
      Return New StoreServer(_session)
    End Function

    ''' <summary>Signs in through the forms logon of the server at url; wrong credentials fail with 401.</summary>
    Public Sub PerformFormsBasedAuthentication(url As String)
      Server().SignIn(url)
    End Sub

    ''' <summary>The session's mailbox and its special folders, read once from the server.</summary>
    Public ReadOnly Property Mailbox As Mailbox
      Get
        If _mailbox Is Nothing Then _mailbox = Server().GetMailbox(_session.Url)
        Return _mailbox
      End Get
    End Property

    Public Function Search(query As Sql.SqlQuery) As MultiStatus
      Return Search(query.FromUrl, query)
    End Function

    Public Function Search(url As String, query As Sql.SqlQuery) As MultiStatus
      Return New MultiStatus(Server().Search(url, query.ToString()))
    End Function

    Public Function GetProperties(url As String, propertyNames As PropertyName(), depth As Depth) As MultiStatus
      Return New MultiStatus({Server().PropFind(url, propertyNames)})
    End Function

    ''' <summary>The values of the names asked for, in their order; a property the resource lacks has Value Nothing.</summary>
    Public Function GetProperties(url As String, propertyNames As PropertyName()) As [Property]()
      Dim response As Response = Server().PropFind(url, propertyNames)
      Return propertyNames.Select(Function(n) response.Find(n)).ToArray()
    End Function

    Public Function GetProperty(url As String, propertyName As PropertyName) As [Property]
      Return GetProperties(url, {propertyName})(0)
    End Function

    Public Sub SetProperty(url As String, [property] As [Property])
      SetProperty(url, {[property]})
    End Sub

    Public Sub SetProperty(url As String, properties As [Property]())
      Server().PropPatch(url, properties)
    End Sub

    Public Function Exists(url As String) As Boolean
      Return Server().Exists(url)
    End Function

    ''' <summary>Deletes an item or a folder with its content; a missing one fails with 404.</summary>
    Public Function Delete(url As String) As Boolean
      Return Server().Delete(url)
    End Function

    Public Sub CreateFolder(url As String)
      Server().MakeFolder(url)
    End Sub

    ''' <summary>Writes the item's MIME content into stream.</summary>
    Public Sub Download(url As String, stream As IO.Stream, bufferSize As Integer)
      Dim content As Byte() = Server().GetContent(url)
      Using source As New IO.MemoryStream(content)
        Dim buffer(Math.Max(bufferSize, 1) - 1) As Byte
        Dim read As Integer = source.Read(buffer, 0, buffer.Length)
        While read > 0
          stream.Write(buffer, 0, read)
          read = source.Read(buffer, 0, buffer.Length)
        End While
      End Using
    End Sub

    ''' <summary>Puts the local file as the item at url (a new item, or new content for an existing one).</summary>
    Public Sub Upload(url As String, fileName As String)
      Server().PutContent(url, IO.File.ReadAllBytes(fileName))
    End Sub

    Public Sub Upload(url As String, fileName As String, bufferSize As Integer)
      Upload(url, fileName)
    End Sub

    Public Function GetMessage(url As String) As ContentClass.Message
      Return Server().GetMessage(url)
    End Function

    Public Function GetAttachment(url As String) As Attachment()
      Return Server().GetAttachments(url)
    End Function

    ''' <summary>Sends the message from the session's mailbox: delivered to the recipients' Inbox, a copy in Sent Items.</summary>
    Public Sub SendMessage(message As ContentClass.Message)
      Server().Send(_session.Url, message)
    End Sub
  End Class

  ''' <summary>An attachment of a message.</summary>
  Public Class Attachment
    Public Property FileName As String
  End Class

  ''' <summary>The answer to PROPFIND or SEARCH: one Response per resource.</summary>
  Public Class MultiStatus
    Private ReadOnly _responses As Response()

    Friend Sub New(responses As IEnumerable(Of Response))
      _responses = responses.ToArray()
    End Sub

    Public ReadOnly Property Response As Response()
      Get
        Return _responses
      End Get
    End Property
  End Class

  Public Class Response
    Private ReadOnly _href As String
    Private ReadOnly _propStats As PropStat()

    Friend Sub New(href As String, propStats As IEnumerable(Of PropStat))
      _href = href
      _propStats = propStats.ToArray()
    End Sub

    Public ReadOnly Property HRef As String
      Get
        Return _href
      End Get
    End Property

    Public ReadOnly Property PropStat As PropStat()
      Get
        Return _propStats
      End Get
    End Property

    ''' <summary>The property by name and namespace, or one with Value Nothing.</summary>
    Friend Function Find(name As PropertyName) As [Property]
      For Each ps As PropStat In _propStats
        For Each p As [Property] In ps.Prop.Property
          If String.Equals(p.Name, name.Name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(p.Namespace, name.Namespace, StringComparison.OrdinalIgnoreCase) Then
            Return New [Property](p.Name, p.Namespace, p.Value)
          End If
        Next
      Next
      Return New [Property](name.Name, name.Namespace)
    End Function

    ''' <summary>The properties the resource has (status 200).</summary>
    Friend Function Found() As [Property]()
      Return _propStats.Where(Function(ps) ps.Status = 200).SelectMany(Function(ps) ps.Prop.Property).ToArray()
    End Function
  End Class

  ''' <summary>Properties sharing one status: 200 for those found, 404 for those the resource lacks.</summary>
  Public Class PropStat
    Private ReadOnly _prop As Prop
    Private ReadOnly _status As Integer

    Friend Sub New(status As Integer, properties As IEnumerable(Of [Property]))
      _status = status
      _prop = New Prop(properties)
    End Sub

    Public ReadOnly Property Prop As Prop
      Get
        Return _prop
      End Get
    End Property

    Friend ReadOnly Property Status As Integer
      Get
        Return _status
      End Get
    End Property
  End Class

  Public Class Prop
    Private ReadOnly _properties As [Property]()

    Friend Sub New(properties As IEnumerable(Of [Property]))
      _properties = properties.ToArray()
    End Sub

    Public ReadOnly Property [Property] As [Property]()
      Get
        Return _properties
      End Get
    End Property
  End Class

  ''' <summary>The rows of a search: each resource's address and its properties.</summary>
  Public Class SearchResult
    Private ReadOnly _records As SearchResultRecord()

    ''' <summary>Each record holds the properties the resource returned.</summary>
    Public Sub New(multiStatus As MultiStatus)
      _records = multiStatus.Response.Select(Function(r) New SearchResultRecord(r.HRef, r.Found())).ToArray()
    End Sub

    ''' <summary>Each record holds one property per name, in the order of the names (Value Nothing when missing).</summary>
    Public Sub New(multiStatus As MultiStatus, propertyNames As PropertyName())
      _records = multiStatus.Response.Select(Function(r) New SearchResultRecord(r.HRef, propertyNames.Select(Function(n) r.Find(n)).ToArray())).ToArray()
    End Sub

    Public ReadOnly Property Record As SearchResultRecord()
      Get
        Return _records
      End Get
    End Property
  End Class

  Public Class SearchResultRecord
    Private ReadOnly _address As String
    Private ReadOnly _properties As [Property]()

    Friend Sub New(address As String, properties As [Property]())
      _address = address
      _properties = properties
    End Sub

    Public ReadOnly Property Address As String
      Get
        Return _address
      End Get
    End Property

    Public ReadOnly Property [Property] As [Property]()
      Get
        Return _properties
      End Get
    End Property
  End Class

End Namespace

Namespace Independentsoft.Webdav.Exchange.ContentClass

  ''' <summary>A message item's main fields, as GetMessage reads them and SendMessage sends them.</summary>
  Public Class Message
    Public Property Subject As String
    Public Property Body As String
    Public Property HtmlBody As String
    Public Property [To] As String
    Public Property Cc As String
    Public Property FromName As String
    Public Property FromEmail As String
    Public Property [Date] As Date
    Public Property DateReceived As Date
    Public Property LastModified As Date
    Public Property Read As Boolean
  End Class

End Namespace
