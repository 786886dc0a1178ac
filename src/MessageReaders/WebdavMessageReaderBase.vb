' Reads, deletes, archives and restores mailbox items over WebDAV, with every server call going
' through one Independentsoft Exchange Resource held in _resource. Subclasses supply searching,
' lookups and Open, and must fill _resource, _rootPath and _foldersTable before the shared members
' are used, because those members dereference them without checks. Archiving writes a small HTML
' stub message carrying a ci-archive property, while restoring uploads the stored MIME (converting
' MSG first) back to its original folder path. Both paths create missing folders segment by
' segment through EnsureFolderExist. The shared helpers at the end decode RFC 2047 encoded words
' in To and Cc headers when properties are read one at a time.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports System.ServiceModel.Security
Imports System.Text
Imports System.Web
Imports Independentsoft

Namespace MessageReaders

  ''' <summary>
  ''' Base for concrete WebDAV readers; nothing in this class assigns a live _resource, so every
  ''' instance member that talks to the server depends on a subclass having set it first.
  ''' </summary>
  Public MustInherit Class WebdavMessageReaderBase
    Implements IMessageReader


#Region "IMessageReader Members"

    ''' <summary>
    ''' Subclasses supply searching, connection setup, rule processing and the two lookups; the
    ''' members implemented here assume _resource already points at the mailbox.
    ''' </summary>
    Public MustOverride Function FindMessages(searchOptions As SearchOptions) As IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages
    Public MustOverride Sub Open() Implements IMessageReader.Open
    Public MustOverride Sub RuleWorker() Implements IMessageReader.RuleWorker
    Public MustOverride Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId
    Public MustOverride Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId

    Public Property ArchiveOptions As ArchiveOptions Implements IMessageReader.ArchiveOptions

    Public Property FindMessagesCounter As Integer Implements IMessageReader.FindMessagesCounter

    ''' <summary>
    ''' These capability flags are fixed, so callers always see delete, restore and send as
    ''' available for any WebDAV reader.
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


    ''' <summary>
    ''' A ConsoleLog default lets the many Logger calls below work even when the caller never
    ''' assigns a logger.
    ''' </summary>
    Public Property Logger As ILog = New ConsoleLog() Implements IMessageReader.Logger

#End Region


    ''' <summary>
    ''' Accepts a server certificate only when SslPolicyErrors is None, so a name mismatch, an
    ''' untrusted chain or a missing certificate all make the TLS handshake fail.
    ''' </summary>
    Private Shared Function RemoteCertificateValidationCallback(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
      Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function


    ''' <summary>
    ''' ServicePointManager.ServerCertificateValidationCallback is process-wide, so building any
    ''' reader sets this check for every HttpWebRequest in the AppDomain, and a later assignment
    ''' elsewhere replaces it.
    ''' </summary>
    Public Sub New()
      ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertificateValidationCallback
    End Sub

    ''' <summary>
    ''' The folder names are protected fields so subclasses can fill them while opening; callers
    ''' only get read access through the interface properties.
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
    ''' Connection settings are only stored here; no member of this class reads them, so turning
    ''' them into a working _resource is left to the subclass.
    ''' </summary>
    Private _server As String
    Public Property Server As String
        Get
            Return _server
        End Get
        Set(value As String)
            _server = value
        End Set
    End Property

    Private _exchangeFolder As String
    Public Property ExchangeFolder As String
        Get
            Return _exchangeFolder
        End Get
        Set(value As String)
            _exchangeFolder = value
        End Set
    End Property

    Private _virtualFolder As String
    Public Property VirtualFolder As String
        Get
            Return _virtualFolder
        End Get
        Set(value As String)
            _virtualFolder = value
        End Set
    End Property

    Private _username As String
    Public Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property

    Private _password As String
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property

    Private _domain As String
    Public Property Domain As String
        Get
            Return _domain
        End Get
        Set(value As String)
            _domain = value
        End Set
    End Property

    Private _useSSL As Boolean
    Public Property UseSSL As Boolean
        Get
            Return _useSSL
        End Get
        Set(value As Boolean)
            _useSSL = value
        End Set
    End Property

    Private _useWIA As Boolean
    Public Property UseWIA As Boolean
        Get
            Return _useWIA
        End Get
        Set(value As Boolean)
            _useWIA = value
        End Set
    End Property

    Private _useFBA As Boolean
    Public Property UseFBA As Boolean
        Get
            Return _useFBA
        End Get
        Set(value As Boolean)
            _useFBA = value
        End Set
    End Property

    Private _timeout As Integer
    Public Property Timeout As Integer
        Get
            Return _timeout
        End Get
        Set(value As Integer)
            _timeout = value
        End Set
    End Property


    ''' <summary>
    ''' Shared WebDAV client for every operation in this class; after Close sets it to Nothing, any
    ''' further call fails with a NullReferenceException.
    ''' </summary>
    Protected _resource As Webdav.Exchange.Resource
    ''' <summary>
    ''' Base URL all folder paths are relative to: EnsureFolderExist builds from it and
    ''' SearchFolderStructure strips its length off each returned address.
    ''' </summary>
    Protected _rootPath As String = String.Empty


    ''' <summary>
    ''' Only drops the reference to the resource; no server call is made on close.
    ''' </summary>
    Public Sub Close() Implements IMessageReader.Close
      _resource = Nothing
    End Sub

    Public Sub GetToken(webCode As String, customerID As String) Implements IMessageReader.GetToken

    End Sub

    Private Function GetAddressByMessageId(messageId As String) As String

    End Function

    ''' <summary>
    ''' Streams the raw item at info.Address into the caller's stream and always reports
    ''' MessageType.Mime; the caller owns the stream and its position afterwards.
    ''' </summary>
    Public Function ReadMessage(info As MessageInfo, stream As IO.Stream) As MessageType Implements IMessageReader.ReadMessage
      Dim memStream As IO.Stream = Nothing
      Dim size As Long = 0
      Try

        If String.IsNullOrEmpty(info.Address) Then
          info.Address = GetAddressByMessageId(info.MessageID)
        End If

        _resource.Download(info.Address, stream, 1000000)

        Return MessageType.Mime
      Catch ex As Exception
        ' Throw without an argument rethrows the same exception and keeps its original stack
        ' trace.
        Throw
      Finally
        If memStream IsNot Nothing Then
          memStream.Dispose()
        End If
      End Try
    End Function

    ''' <summary>
    ''' Makes up to three delete attempts with a one-second pause after each failure, so a total
    ''' failure costs about three seconds before returning False; an exception from Delete ends the
    ''' loop at once.
    ''' </summary>
    Public Function DeleteMessage(info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage
      Dim address As String = info.Address
      Dim i As Integer = 3
      Do While i > 0
        i -= 1
        Dim success As Boolean = _resource.Delete(address)
        If success Then
          Return True
        End If

        ' After the first failure the address is retried with '#' percent-encoded, e.g.
        ' "Inbox/a#b.eml" becomes "Inbox/a%23b.eml" for the second and third attempts.
        address = address.Replace("#", "%23")
        Threading.Thread.Sleep(1000)
      Loop

      Return False


    End Function

    Public Function MarkMessageAsDeleted(info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted

    End Function

    ''' <summary>
    ''' Builds a short HTML stub describing an archived item, uploads it as a new .eml under
    ''' archiveMessageFolder/archiveInfo.Path, then tags it with sender name, received date and a
    ''' ci-archive property that points back to the storage and archive GUID.
    ''' </summary>
    Public Sub CreateArchiveCopyMessage(ByVal archiveMessageFolder As String, ByVal archiveInfo As GALVENO.Archive.DB.Mailbox.ArchiveData, message As Independentsoft.Email.Mime.Message, ByVal storageInfo As GALVENO.Archive.DB.Master.StoragesData) Implements IMessageReader.CreateArchiveCopyMessage

      ' A temp file for streaming
      Dim tempFile As String = IO.Path.GetTempFileName()

      ' The temp file is created before the Try so the Finally block can remove it whether
      ' building, saving or uploading fails.
      Try
        ' EnsureFolderExist creates any missing segments and returns the full URL under _rootPath,
        ' which the new file name is then appended to.
        Dim archiveFolder As String = EnsureFolderExist($"{archiveMessageFolder}/{archiveInfo.Path}")

        ' A fresh GUID per call means archiving the same item twice produces two separate stubs
        ' rather than overwriting one.
        Dim fileName As String = $"{archiveFolder}/{Guid.NewGuid()}.eml"

        Dim newMessage As New Independentsoft.Email.Mime.Message

        ' Body layout: the original body text, a marker line, the storage name with archive GUID
        ' and date, then one line per attachment name.
        Dim newBody As New Text.StringBuilder
        newBody.AppendLine(archiveInfo.Body)
        newBody.AppendLine($"---- ci-Archive Information ----")
        newBody.AppendLine($"Stored in {storageInfo.Name} (GUID {archiveInfo.myGuid}) at {archiveInfo.ArchiveDate}")
        For Each a As String In archiveInfo.AttachmentNames
          newBody.AppendLine($"{a}")
        Next
        newMessage.Subject = archiveInfo.Subject
        ' Newlines are turned into <br> so the plain-text lines keep their breaks once the content
        ' type below is set to text/html.
        newMessage.Body = $"<font face=Arial size=2>{newBody.ToString.Replace(Environment.NewLine, "<br>")}</font>"

        ' Whether a freshly created Message already has a From header is checked rather than
        ' assumed; the stored address is either written into it or added as a new header, wrapped
        ' in angle brackets.
        Dim fromHeader = newMessage.Headers(Independentsoft.Email.Mime.StandardHeader.From)
        If Not fromHeader Is Nothing Then
          fromHeader.Value = $"<{archiveInfo.SenderEmailAddress}>"
        Else
          newMessage.Headers.Add(New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.From, $"<{archiveInfo.SenderEmailAddress}>"))
        End If
        ' Priority and Importance headers mark the stub as low-importance so it stands out from
        ' real mail.
        newMessage.Headers.Add(New Independentsoft.Email.Mime.Header("Priority", "non-urgent"))
        newMessage.Headers.Add(New Independentsoft.Email.Mime.Header("Importance", "low"))

        ' To and Cc are copied verbatim from the archive record, and only when the message has no
        ' such header yet, so no duplicate header is added.
        If newMessage.Headers(Independentsoft.Email.Mime.StandardHeader.To) Is Nothing Then
          newMessage.Headers.Add(New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.To, archiveInfo.ToHeader))
        End If
        If newMessage.Headers(Independentsoft.Email.Mime.StandardHeader.Cc) Is Nothing Then
          newMessage.Headers.Add(New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.Cc, archiveInfo.CcHeader))
        End If

        newMessage.ContentType = New Independentsoft.Email.Mime.ContentType("text", "html", Encoding.UTF8.WebName)

        ' The temp file already exists (empty) from GetTempFileName, so OpenWrite writes the saved
        ' message from its start; Upload below works from the file path, not a stream.
        Using fstream As IO.FileStream = IO.File.OpenWrite(tempFile)
          newMessage.Save(fstream)
        End Using

        _resource.Upload(fileName, tempFile)

        ' A RecievedDate equal to Nothing (the default Date) falls back to MailDate, so the stub
        ' sorts by a real date where one exists.
        Dim messageDateTime As Date = archiveInfo.RecievedDate
        If messageDateTime = Nothing Then
          messageDateTime = archiveInfo.MailDate
        End If
        Dim senderName As String = archiveInfo.SenderName
        ' The third property uses the same name and namespace as Properties.CIArchiveMessage, and
        ' its value joins storage name and archive GUID with '|', e.g. storage "S1" and GUID G
        ' give "S1|G".
        Dim properties = New Independentsoft.Webdav.Exchange.Property() {
          New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.MessageProperty.FromName, senderName),
          New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.MessageProperty.DateReceived, messageDateTime),
          New Independentsoft.Webdav.Exchange.Property("ArchiveMessage", "ci-archive:", $"{storageInfo.Name}|{archiveInfo.myGuid}")
       }
        _resource.SetProperty(fileName, properties)

      Catch ex As Exception
        Throw
      Finally
        ' The temp file is removed on success and failure alike; exceptions from the Try still
        ' propagate after this cleanup.
        If IO.File.Exists(tempFile) Then
          IO.File.Delete(tempFile)
        End If
      End Try

    End Sub

    ''' <summary>
    ''' Writes an archived message back into the mailbox; returns True when it was uploaded or
    ''' skipped as a report, and False when the target already exists and overwrite is False.
    ''' </summary>
    Public Function RestoreMessage(archiveInfo As DB.Mailbox.ArchiveData, messageStream As IO.Stream, messageType As MessageType, overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage
      ' Report classes are matched case-insensitively via ToLower and counted as success so
      ' callers treat them as done; a Nothing MessageClass throws here.
      If archiveInfo.MessageClass.ToLower.Contains("report") Then
        Logger.Info("Item ""{0}"" is report and will be ignored", archiveInfo.Subject)
        Return True
      End If

      ' Two temp files: tempMime holds an MSG-to-MIME conversion, tempStream holds the bytes that
      ' are actually uploaded.
      Dim tempMime As String = IO.Path.GetTempFileName()
      Dim tempMimeStream As IO.Stream = Nothing
      Dim tempStream As String = IO.Path.GetTempFileName()

      Try

        ' MSG input is converted to MIME and the converted file stream replaces messageStream;
        ' MIME input is copied as-is from its current position.
        If messageType = MessageType.Msg Then
          Dim msg As New Independentsoft.Msg.Message(messageStream)
          Dim mime As Independentsoft.Email.Mime.Message = msg.ConvertToMimeMessage()
          tempMimeStream = New IO.FileStream(tempMime, IO.FileMode.Create)
          mime.Save(tempMimeStream)
          ' Rewinding after Save is needed, otherwise the copy below would start at the end of the
          ' converted file and upload nothing.
          tempMimeStream.Position = 0
          messageStream = tempMimeStream
        End If

        ' Copies in 32768-byte chunks into a temp file because Upload takes a file path.
        Using stream As IO.FileStream = IO.File.OpenWrite(tempStream)
          Utils.CopyStreams(messageStream, stream, 32768)
        End Using

        Dim path As String = EnsureFolderExist(archiveInfo.Path)
        ' Only the last '/' segment of CompleteName is kept, e.g. "Inbox/Note" gives
        ' "<folder>/Note.eml"; with no '/', LastIndexOf gives -1, so the whole name is used.
        Dim fileName As String = $"{path}/{archiveInfo.CompleteName.Substring(archiveInfo.CompleteName.LastIndexOf("/") + 1)}"
        If Not fileName.EndsWith(".eml", StringComparison.InvariantCultureIgnoreCase) Then
          fileName &= ".eml"
        End If

        ' Uploads when the file is absent or overwrite is set; an existing file is deleted first
        ' so the upload replaces it.
        If Not _resource.Exists(fileName) OrElse overwrite Then
          If _resource.Exists(fileName) Then
            _resource.Delete(fileName)
          End If
          _resource.Upload(fileName, tempStream, 1024 * 1024)

          ' The same received-date fallback is written to both DateReceived and CreationDate so
          ' the restored item shows its original date, not the restore time.
          Dim messageDateTime As Date = archiveInfo.RecievedDate
          If messageDateTime = Nothing Then
            messageDateTime = archiveInfo.MailDate
          End If
          Dim messageDateTimeProp = New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.MessageProperty.DateReceived, messageDateTime)
          _resource.SetProperty(fileName, messageDateTimeProp)

          Dim itemDateTimeProp = New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.ItemProperty.CreationDate, messageDateTime)
          _resource.SetProperty(fileName, itemDateTimeProp)

          Dim senderName As String = archiveInfo.SenderName

          ' Despite the variable name, this sets the FromName property to the archived sender
          ' name.
          Dim displayToProp = New Independentsoft.Webdav.Exchange.Property(Independentsoft.Webdav.Exchange.Properties.MessageProperty.FromName, senderName)
          _resource.SetProperty(fileName, displayToProp)
          Return True
        End If

        Return False

      Catch ex As Exception
        Throw
      Finally
        ' The temp copy is deleted in every outcome, including when the item was not uploaded
        ' because it already existed.
        If IO.File.Exists(tempStream) Then
          IO.File.Delete(tempStream)
        End If


        ' The MIME stream must be disposed before its file is deleted, because the open FileStream
        ' would otherwise keep the file in use.
        If tempMimeStream IsNot Nothing Then
          tempMimeStream.Dispose()
        End If

        If IO.File.Exists(tempMime) Then
          IO.File.Delete(tempMime)
        End If

      End Try

    End Function

    ''' <summary>
    ''' Walks path one segment at a time from _rootPath, creating each missing folder, and returns
    ''' the full URL; e.g. root ".../u" and "Projects/Alpha/" check ".../u/Projects" then
    ''' ".../u/Projects/Alpha", and an empty path returns _rootPath unchanged.
    ''' </summary>
    Private Function EnsureFolderExist(path As String) As String
      Dim curpath As String = _rootPath

      ' RemoveEmptyEntries makes doubled, leading or trailing slashes harmless, and each segment
      ' is trimmed of spaces.
      For Each item As String In path.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
        ' A slash is only inserted when curpath does not already end in one, so a root ending in
        ' '/' gives no double slash.
        curpath = curpath + IIf(curpath.EndsWith("/"), "", "/") + item.Trim()
        ' Existence is checked again after each create, so the loop ends only once the server
        ' reports the folder present.
        Do Until (_resource.Exists(curpath))
          Logger.Info("Creating folder {0}", curpath.Substring(_rootPath.Length))
          _resource.CreateFolder(curpath)
          ' Each newly created folder gets the item ContentType property set to message/rfc822
          ' right after creation.
          Dim prop As New Webdav.Exchange.Property(Webdav.Exchange.Properties.ItemProperty.ContentType.Name, Webdav.Exchange.Properties.ItemProperty.ContentType.Namespace)
          prop.Value = "message/rfc822"

          _resource.SetProperty(curpath, prop)
        Loop

      Next

      Return curpath

    End Function


    ''' <summary>
    ''' Sends through the resource's own send call; recipients are joined with "; " into one To
    ''' string, e.g. {"a","b"} gives "a; b".
    ''' </summary>
    Public Sub SendMessage([to] As String(), subject As String, body As String) Implements IMessageReader.SendMessage
      Dim message As New Webdav.Exchange.ContentClass.Message()
      message.Subject = subject
      message.Body = body
      message.To = [String].Join("; ", [to])

      _resource.SendMessage(message)
    End Sub

    ''' <summary>
    ''' folder is taken relative to _rootPath; a 404 is swallowed, so deleting a folder that is
    ''' already gone is a no-op.
    ''' </summary>
    Public Sub DeleteFolder(folder As String) Implements IMessageReader.DeleteFolder
      Try
        _resource.Delete($"{_rootPath}/{folder}")
      Catch ex As WebException

        ' Errors without an HTTP response, or with any status other than 404, are rethrown
        ' unchanged; non-WebException errors never reach this handler.
        If ex.Response Is Nothing OrElse CType(ex.Response, HttpWebResponse).StatusCode <> HttpStatusCode.NotFound Then
          Throw
        End If

      End Try

    End Sub

    ''' <summary>
    ''' Returns a copy, so callers may change the list without touching _foldersTable; _foldersTable
    ''' must already be assigned or AddRange throws.
    ''' </summary>
    Public Function ListFolders() As List(Of String) Implements IMessageReader.ListFolders
      Dim list As New List(Of String)
      list.AddRange(_foldersTable)

      Return list
    End Function

    Public Function GetFolderPath(folderType As FolderType) As String Implements IMessageReader.GetFolderPath

    End Function

    ''' <summary>
    ''' Relative, URL-decoded folder paths gathered by SearchFolderStructure; this class never
    ''' creates the list itself.
    ''' </summary>
    Protected _foldersTable As List(Of String)


    ''' <summary>
    ''' Depth-first walk of visible folders below path, adding each as a path relative to _rootPath;
    ''' errors are logged per level and swallowed, so one failing branch does not stop its siblings.
    ''' </summary>
    Protected Sub SearchFolderStructure(path As String)
      Try
        Dim query As New Webdav.Exchange.Sql.SqlQuery($"SELECT ""DAV:href"" FROM ""{path}"" WHERE ""DAV:isfolder"" = TRUE and ""DAV:ishidden"" = FALSE")
        Dim searchResults As Webdav.Exchange.MultiStatus = _resource.Search(path, query)
        Dim result As New Webdav.Exchange.SearchResult(searchResults)
        For Each record As Webdav.Exchange.SearchResultRecord In result.Record
          Dim address As String = record.Address

          ' Stripping the root length and decoding turns ".../u/Inbox/My%20Folder/" into
          ' "/Inbox/My Folder" after the trailing slash is dropped; the leading slash stays.
          Dim folderPath = HttpUtility.UrlDecode(address.Substring(_rootPath.Length))
          If folderPath.EndsWith("/") Then
            folderPath = folderPath.Substring(0, folderPath.Length - 1)
          End If

          ' Contains keeps the list free of duplicates when a folder is reached more than once, at
          ' the cost of a linear scan per add.
          If Not _foldersTable.Contains(folderPath) Then
            _foldersTable.Add(folderPath)
          End If
          ' Recurses with the full encoded address, not the decoded relative path, since the
          ' search needs a server URL.
          SearchFolderStructure(address)

        Next

      Catch ex As Exception
        Logger.Error(ex, "Failed to search path {0}", path)
      End Try
    End Sub

    ''' <summary>
    ''' Reports whether an item whose MessageID equals entryId exists; any search error counts as
    ''' not found.
    ''' </summary>
    Public Function Exist(entryId As String, path As String) As Boolean Implements IMessageReader.Exist
      ' With a path, only folders listed by ListFolders are searched, compared case-insensitively;
      ' a path not in the list returns False without querying.
      If Not String.IsNullOrEmpty(path) Then
        For Each item As String In ListFolders()
          If Not String.IsNullOrEmpty(item) AndAlso String.Compare(item, path, True) = 0 Then

            Try
              Dim propertyNames As Webdav.Exchange.PropertyName() = New Webdav.Exchange.PropertyName() {Webdav.Exchange.Properties.ItemProperty.HRef, Webdav.Exchange.Properties.MessageProperty.MessageID}

              Dim select_Keyword As New Webdav.Exchange.Sql.Select(propertyNames)
              ' The relative path is URL-encoded and appended to the mailbox root, and Shallow
              ' limits the search to that single folder.
              Dim from_Keyword As New Webdav.Exchange.Sql.From(_resource.Mailbox.Root & HttpUtility.UrlPathEncode(path), Webdav.Exchange.Sql.Scope.Shallow)
              Dim where_Keyword As New Webdav.Exchange.Sql.Where()

              where_Keyword.Add(New Webdav.Exchange.Sql.Condition(Webdav.Exchange.Properties.MessageProperty.MessageID, Webdav.Exchange.Sql.[Operator].Equals, entryId))
              Dim query As New Webdav.Exchange.Sql.SqlQuery(select_Keyword, from_Keyword, where_Keyword)

              Dim searchResults As Webdav.Exchange.MultiStatus = _resource.Search(query)

              ' The first matching folder decides the result, so later list entries are never
              ' searched.
              Return searchResults.Response.Length > 0

            Catch x As Exception
              Return False
            End Try

          End If
        Next

      Else
        Try
          Dim propertyNames As Webdav.Exchange.PropertyName() = New Webdav.Exchange.PropertyName() {Webdav.Exchange.Properties.ItemProperty.HRef, Webdav.Exchange.Properties.MessageProperty.MessageID}

          Dim select_Keyword As New Webdav.Exchange.Sql.Select(propertyNames)
          ' With no path, a Deep search from the mailbox root covers every folder.
          Dim from_Keyword As New Webdav.Exchange.Sql.From(_resource.Mailbox.Root, Webdav.Exchange.Sql.Scope.Deep)
          Dim where_Keyword As New Webdav.Exchange.Sql.Where()

          where_Keyword.Add(New Webdav.Exchange.Sql.Condition(Webdav.Exchange.Properties.MessageProperty.MessageID, Webdav.Exchange.Sql.[Operator].Equals, entryId))
          Dim query As New Webdav.Exchange.Sql.SqlQuery(select_Keyword, from_Keyword, where_Keyword)

          Dim searchResults As Webdav.Exchange.MultiStatus = _resource.Search(query)

          Return searchResults.Response.Length > 0

        Catch ex As Exception
          Return False
        End Try

      End If


      Return False

    End Function

    ''' <summary>
    ''' Runs a select over the given properties and returns one list per found item, with the item's
    ''' HRef always first and the requested properties after it; errors propagate to the caller.
    ''' </summary>
    Protected Function QueryProperties(propertyName As Webdav.Exchange.PropertyName(), from As Webdav.Exchange.Sql.From, where As Webdav.Exchange.Sql.Where) As List(Of List(Of Webdav.Exchange.Property))
      Dim list As New List(Of List(Of Webdav.Exchange.Property))

      Dim select_Keyword As New Webdav.Exchange.Sql.Select(propertyName)
      ' A missing where clause becomes an empty Where so the query is still built with all three
      ' parts.
      If where Is Nothing Then
        where = New Webdav.Exchange.Sql.Where()
      End If
      Dim query As New Webdav.Exchange.Sql.SqlQuery(select_Keyword, from, where)

      Dim searchResults As Webdav.Exchange.MultiStatus = _resource.Search(query)
      Dim result As New Webdav.Exchange.SearchResult(searchResults, propertyName)

      For Each record As Webdav.Exchange.SearchResultRecord In result.Record
        Dim recordProperties As List(Of Webdav.Exchange.Property) = New List(Of Webdav.Exchange.Property)
        recordProperties.Add(New Webdav.Exchange.Property(Webdav.Exchange.Properties.ItemProperty.HRef, record.Address))
        recordProperties.AddRange(record.Property)
        list.Add(recordProperties)
      Next

      Return list
    End Function


    ''' <summary>
    ''' Fills info from a single GetMessage call, preferring the HTML body; attachment names come
    ''' from a separate HasAttachment check, and AttachmentCount is only set when that check is
    ''' true.
    ''' </summary>
    Public Sub FillMessagePropertiesByMessage(info As MessageInfo)
      Dim message As Webdav.Exchange.ContentClass.Message = _resource.GetMessage(info.Address)
      If Not String.IsNullOrEmpty(message.HtmlBody) Then
        info.Body = message.HtmlBody
        info.IsHtmlBody = True
      Else
        info.Body = message.Body
        info.IsHtmlBody = False
      End If

      ' An empty body is stored as one space so later consumers always get a non-empty body.
      If String.IsNullOrEmpty(info.Body) Then
        info.Body = " "
      End If

      info.ToHeader = message.To
      info.CcHeader = message.Cc

      info.Subject = message.Subject
      info.LastModified = message.LastModified
      info.DateRecieved = message.DateReceived
      info.DateSent = message.Date
      info.SenderEmailAddress = message.FromEmail
      info.SenderName = message.FromName

      info.AttachmentNames = New List(Of String)
      ' The property value is used directly as a Boolean through implicit conversion; False leaves
      ' AttachmentNames empty and AttachmentCount as it was.
      If _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.HasAttachment).Value Then

        Dim f As Webdav.Exchange.Attachment() = _resource.GetAttachment(info.Address)
        info.AttachmentCount = f.Length

        For Each attachment In f
          info.AttachmentNames.Add(attachment.FileName)
        Next

      End If
      info.Unread = Not message.Read

    End Sub

    ''' <summary>
    ''' Per-property fallback: each value is fetched on its own, and most groups sit in their own
    ''' Try, so one unreadable property does not stop the rest.
    ''' </summary>
    Public Sub FillMessagePropertiesByProperties(info As MessageInfo)
      info.AttachmentNames = New List(Of String)
      ' Attachment failures are logged at verbose level only, leaving the names list empty.
      Try
        If _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.HasAttachment).Value Then

          Dim f As Webdav.Exchange.Attachment() = _resource.GetAttachment(info.Address)
          info.AttachmentCount = f.Length

          For Each attachment In f
            info.AttachmentNames.Add(attachment.FileName)
          Next

        End If
      Catch ex As Exception
        Logger.Verbose("Ex 1: {0}", ex.ToString())
      End Try

      Try
        Dim subject As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.ItemProperty.Subject)
        info.Subject = subject.Value
      Catch ex As Exception
        Logger.Verbose("Ex 2: {0}", ex.ToString())
      End Try

      ' The HTML description is preferred; the plain body is fetched only when it is empty, and an
      ' empty result becomes one space as in the message-based path.
      Try
        Dim bodyHtml As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.ItemProperty.HtmlDescription)

        If Not String.IsNullOrEmpty(bodyHtml.Value) Then
          info.Body = bodyHtml.Value
          info.IsHtmlBody = True
        Else
          Dim body As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.ItemProperty.Body)
          info.Body = body.Value
          info.IsHtmlBody = False
        End If

        If String.IsNullOrEmpty(info.Body) Then
          info.Body = " "
        End If

      Catch ex As Exception
        Logger.Verbose("Ex 3: {0}", ex.ToString())
      End Try


      ' The To and Cc fetches sit outside the Try, so a failing request propagates, while a
      ' decoding failure only falls back to the raw header text.
      Dim toHeader As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.To)
      Try

        info.ToHeader = DecodeHeader(toHeader.Value, "")
      Catch ex As Exception
        info.ToHeader = toHeader.Value
      End Try


      Dim ccHeader As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.Cc)
      Try

        info.CcHeader = DecodeHeader(ccHeader.Value, "")
      Catch ex As Exception
        info.CcHeader = ccHeader.Value
      End Try


      Try
        Dim senderEmailAddress As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.FromEmail)
        info.SenderEmailAddress = senderEmailAddress.Value
      Catch ex As Exception
        Logger.Verbose("Ex 4: {0}", ex.ToString())

      End Try

      Try
        Dim senderName As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.FromName)
        info.SenderName = senderName.Value
      Catch ex As Exception
        Logger.Verbose("Ex 5: {0}", ex.ToString())

      End Try
      Logger.Verbose("Properties read, info.SenderEmailAddress: {0} info.SenderName: {1} ", info.SenderEmailAddress, info.SenderName)

      ' Date fetches can throw, but a failed CDate conversion is ignored and leaves the previous
      ' value in info.
      Dim itemLastModified As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.ItemProperty.LastModified)
      Try
        info.LastModified = CDate(itemLastModified.Value)
      Catch ex As Exception
      End Try

      Dim itemRecieved As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.DateReceived)
      Try
        info.DateRecieved = CDate(itemRecieved.Value)
      Catch ex As Exception
      End Try

      Dim itemSent As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.MessageProperty.Date)
      Try
        info.DateSent = CDate(itemSent.Value)
      Catch ex As Exception
      End Try

      ' Read is fetched and converted with no handler, so any failure here ends the fill with an
      ' exception.
      Dim itemRead As Webdav.Exchange.Property = _resource.GetProperty(info.Address, Webdav.Exchange.Properties.ItemProperty.Read)
      info.Unread = Not CBool(itemRead.Value)

    End Sub

    ''' <summary>
    ''' Linear scan comparing Name only, so namespace is ignored; the first match wins and
    ''' String.Empty is returned when nothing matches.
    ''' </summary>
    Public Shared Function GetPropertyValue(name As Webdav.Exchange.PropertyName, properties As Webdav.Exchange.Property()) As String
      Dim result As String = String.Empty

      For Each prop As Webdav.Exchange.Property In properties
        If prop.Name = name.Name Then
          result = prop.Value
          Exit For
        End If
      Next

      Return result
    End Function

    ''' <summary>
    ''' The fast single-request path is tried first; on any exception the per-property path runs and
    ''' overwrites what it can, while fields it cannot read keep whatever the first attempt had
    ''' already set.
    ''' </summary>
    Public Sub FillMessageProperties(info As MessageInfo) Implements IMessageReader.FillMessageProperties
      Try
        FillMessagePropertiesByMessage(info)
      Catch ex As Exception
        Logger.Verbose("FillMessagePropertiesByProperties Ex2003 exception: {0} ", ex.ToString())
        FillMessagePropertiesByProperties(info)
      End Try
    End Sub


    ''' <summary>
    ''' Property names shared with subclasses; CIArchiveMessage uses the same name and namespace
    ''' that CreateArchiveCopyMessage writes.
    ''' </summary>
    Public Class Properties

      Public Shared ReadOnly MessageClass As Webdav.Exchange.PropertyName = New Webdav.Exchange.PropertyName("0x001A001E", "http://schemas.microsoft.com/mapi/proptag/")

      Public Shared ReadOnly CIArchiveMessage As Webdav.Exchange.PropertyName = New Webdav.Exchange.PropertyName("ArchiveMessage", "ci-archive:")

    End Class


    ''' <summary>
    ''' Decodes RFC 2047 encoded words of the form =?charset?Q|B?text?= within a header; e.g.
    ''' "=?UTF-8?Q?a_b?= x" splits into three tokens and yields "a b x".
    ''' </summary>
    Friend Shared Function DecodeHeader(header As String, charset As String) As String
      If header Is Nothing Then
        Return Nothing
      End If
      ' Quick exits return the header untouched when it has no encoded-word markers or the first
      ' "?=" comes before the first "=?".
      Dim lbound As Integer = header.IndexOf("=?")
      If lbound = -1 Then
        Return header
      End If

      Dim ubound As Integer = header.IndexOf("?=")
      If ubound = -1 Then
        Return header
      End If

      ' Nothing returns Nothing; plain headers never reach SplitHeader.
      If ubound < lbound Then
        Return header
      End If

      ' Whitespace is kept as separate tokens so the loop below can decide where spaces survive.
      Dim headers As String() = SplitHeader(header)
      Dim decodedHeader As String = ""
      Dim index As Integer = -1
      Dim separator As String = ""
      Dim lastEncoded As Boolean = False

      For i As Integer = 0 To headers.Length - 1
        ' Surrounding double quotes are stripped from every token, encoded or not.
        headers(i) = headers(i).Trim(""""c)
        Dim isSeparator As Boolean = headers(i).Trim().Length = 0
        ' Computed before decoding, because the token text is replaced below and the separator
        ' rule needs the original kind.
        Dim isEncoded As Boolean = headers(i).IndexOf("=?") > -1 AndAlso headers(i).IndexOf("?=") > -1
        If headers(i).IndexOf("=?") > -1 AndAlso headers(i).IndexOf("?=") > -1 Then

          ' For "=?UTF-8?Q?a_b?=" the first '?' after position 2 is at 7, giving charset "UTF-8"
          ' and encoding letter 'Q'; the second '?' at 9 starts the text.
          Dim indexOfQuestionMark As Integer = headers(i).IndexOf("?", 2)
          Dim indexOfQuestionMark2 As Integer = headers(i).IndexOf("?", indexOfQuestionMark + 1)

          If indexOfQuestionMark2 <> -1 Then
            ' The charset parameter is overwritten here, so the value the caller passes is not
            ' used for decoding.
            charset = headers(i).Substring(2, indexOfQuestionMark - 2)
            Dim encoding As String = headers(i).Substring(indexOfQuestionMark + 1, 1)

            ' The last "?=" ends the encoded text (13 in the example, giving "a_b"); anything
            ' after it in the same token is appended unchanged after decoding.
            index = headers(i).LastIndexOf("?=")

            Dim encodedText As String = ""

            If index > -1 Then
              encodedText = headers(i).Substring(indexOfQuestionMark2 + 1, index - indexOfQuestionMark2 - 1)
            Else
              encodedText = headers(i).Substring(indexOfQuestionMark2 + 1, headers(i).Length - indexOfQuestionMark2 - 3)
            End If

            ' Q encoding first maps '_' to space, then decodes =XX escapes; an unknown charset
            ' name falls back to UTF-8 instead of throwing.
            If encoding = "Q" OrElse encoding = "q" Then
              Dim localEncoding As Encoding = Nothing
              Try
                localEncoding = System.Text.Encoding.GetEncoding(charset)
              Catch
                localEncoding = System.Text.Encoding.UTF8
              End Try
              Dim decodedText As String = DecodeQuotedPrintable(encodedText.Replace("_", " "), localEncoding)

              ' Text after "?=" in the same token is appended to the decoded text.
              If index > -1 AndAlso headers(i).Length > index + 2 Then
                decodedText += headers(i).Substring(index + 2)
              End If

              headers(i) = decodedText

            ElseIf encoding = "B" OrElse encoding = "b" Then
              Dim localEncoding As Encoding = Nothing
              Try
                localEncoding = System.Text.Encoding.GetEncoding(charset)
              Catch
                localEncoding = System.Text.Encoding.UTF8
              End Try
              ' B encoding goes through DecodeBase64 with the same UTF-8 fallback; any other
              ' encoding letter leaves the token as it was.
              Dim decodedText As String = DecodeBase64(encodedText, localEncoding)

              If index > -1 AndAlso headers(i).Length > index + 2 Then
                decodedText += headers(i).Substring(index + 2)
              End If

              headers(i) = decodedText
            End If
          End If
        End If


        If Not isSeparator Then ' tabs and blank runs become one space, dropped between two encoded words
          ' A pending separator is written only before a non-blank token, so trailing whitespace
          ' never reaches the result.
          If separator.Length > 0 AndAlso Not (isEncoded AndAlso lastEncoded) Then
            decodedHeader += separator
          End If
          decodedHeader += headers(i)
          lastEncoded = isEncoded
          separator = ""
        ElseIf decodedHeader.Length > 0 Then
          separator = " "
        End If
      Next i

      Return decodedHeader

    End Function

    ''' <summary>
    ''' Splits on spaces and tabs while keeping each delimiter as its own token, e.g. "a b" gives
    ''' {"a", " ", "b"} and "a  b" gives {"a", " ", " ", "b"}; input with neither delimiter comes
    ''' back as a one-element array.
    ''' </summary>
    Friend Shared Function SplitHeader(header As String) As String()
      Dim space As String = " "
      Dim tab As String = ControlChars.Tab

      Dim spaceIndex As Integer = header.IndexOf(space)
      Dim tabIndex As Integer = header.IndexOf(tab)

      If spaceIndex = -1 AndAlso tabIndex = -1 Then
        Return New String() {header}
      End If

      Dim array As New ArrayList()
      Dim lbound As Integer = 0
      Dim isTab As Boolean = False

      Do
        Dim index As Integer = spaceIndex
        ' Whichever delimiter comes first is used, so mixed space and tab runs are split in text
        ' order.
        If spaceIndex = -1 OrElse (tabIndex > -1 AndAlso tabIndex < spaceIndex) Then
          index = tabIndex
          isTab = True
        Else
          isTab = False
        End If

        ' The text between the previous delimiter and this one is added only when non-empty, which
        ' is why adjacent delimiters yield bare delimiter tokens.
        Dim temp As String = header.Substring(lbound, index - lbound)
        If temp.Length > 0 Then
          array.Add(temp)
        End If
        If isTab Then
          If temp <> tab Then
            array.Add(tab)
          End If
        Else
          If temp <> space Then
            array.Add(space)
          End If
        End If

        ' A delimiter in the last position ends the loop with no trailing text token.
        If index > header.Length - 2 Then
          Exit Do
        End If

        spaceIndex = header.IndexOf(space, index + 1)
        tabIndex = header.IndexOf(tab, index + 1)

        ' With no delimiters left, the remainder after the last one becomes the final token, e.g.
        ' "b" in "a b".
        If spaceIndex = -1 AndAlso tabIndex = -1 Then
          temp = header.Substring(index + 1)
          If temp.Length > 0 Then
            array.Add(temp)
          End If

          Exit Do
        Else
          lbound = index + 1
        End If
      Loop

      ' Copies the ArrayList into a String array for the callers.
      Dim headers As String() = New String(array.Count - 1) {}
      For i As Integer = 0 To array.Count - 1
        headers(i) = DirectCast(array(i), String)
      Next

      Return headers

    End Function

    ''' <summary>
    ''' Decodes to raw bytes first, then turns them into text with the given encoding.
    ''' </summary>
    Friend Shared Function DecodeQuotedPrintable(encodedText As String, encoding As Encoding) As String
      Dim bytes As Byte() = DecodeQuotedPrintable(encodedText)

      Return encoding.GetString(bytes, 0, bytes.Length)
    End Function

    ''' <summary>
    ''' Decodes quoted-printable: "=" plus two uppercase hex digits becomes that byte, e.g. "a=3Db"
    ''' gives the bytes of "a=b"; an empty input gives an empty array.
    ''' </summary>
    Friend Shared Function DecodeQuotedPrintable(encodedText As String) As Byte()
      Dim bytes As Byte() = Nothing

      Try

        ' Tab and space escapes and soft line breaks are resolved as plain text before the byte
        ' pass.
        encodedText = encodedText.Replace("=09", ControlChars.Tab)
        encodedText = encodedText.Replace("=20", " ")
        encodedText = encodedText.Replace("=" & ControlChars.CrLf, "")

        ' The byte pass works on the ASCII bytes of the string.
        Dim temp As Byte() = Encoding.ASCII.GetBytes(encodedText)
        Dim decodedBytes As Byte() = New Byte(temp.Length - 1) {}

        Dim index As Integer = 0
        Dim lbound As Integer = 0
        Dim ubound As Integer = 0
        Dim partition As Byte() = Nothing

        ' Splits the bytes into segments ending just after each CRLF; text with no CR becomes one
        ' segment once the loop reaches its last byte.
        For i As Integer = 0 To temp.Length - 1
          If temp(i) = 13 Then
            If temp(i + 1) = 10 Then
              lbound = i + 2
            End If
          ElseIf i >= temp.Length - 1 Then
            lbound = temp.Length
          Else
            Continue For
          End If

          If lbound > 1 Then
            partition = New Byte(lbound - ubound - 1) {}
            Array.Copy(temp, ubound, partition, 0, lbound - ubound)
            ubound = lbound
          Else
            partition = New Byte(temp.Length - ubound - 1) {}
            Array.Copy(temp, ubound, partition, 0, temp.Length - ubound)
            ubound = temp.Length
          End If


          ' Within a segment, bytes above 126 are dropped and all others, CR and LF included, are
          ' copied through.
          For j As Integer = 0 To partition.Length - 1
            Dim current As Byte = partition(j)
            If current <= 126 Then
              If current = 61 Then
                ' "=" needs two bytes after it in the segment; one in the last two positions is
                ' dropped.
                If j < partition.Length - 2 Then
                  Dim b1 As Integer = partition(j + 1)
                  Dim b2 As Integer = partition(j + 2)
                  ' Only digits and uppercase A-F count as hex, so "=3d" drops the '=' and keeps
                  ' "3d" as literal text.
                  If ((b1 > 47 AndAlso b1 < 58) OrElse (b1 > 64 AndAlso b1 < 71)) AndAlso ((b2 > 47 AndAlso b2 < 58) OrElse (b2 > 64 AndAlso b2 < 71)) Then
                    Dim [single] As Byte = [Byte].Parse(Convert.ToString(Chr(b1)) & Char.ToString(Chr(b2)), System.Globalization.NumberStyles.HexNumber)
                    decodedBytes(index) = [single]
                    index += 1
                    j += 2
                  End If
                End If
              Else
                ' if character is allowed then set it
                decodedBytes(index) = current
                index += 1
              End If
            End If
          Next
        Next

        ' decodedBytes was sized to the input length, so the result is trimmed to the count
        ' actually written.
        bytes = New Byte(index - 1) {}
        Array.Copy(decodedBytes, 0, bytes, 0, index)
      Catch ex As Exception
        Throw
      End Try

      Return bytes
    End Function


    Friend Shared Function DecodeBase64(encodedText As String, encoding As Encoding) As String
      Dim bytes As Byte() = DecodeBase64(encodedText)

      Return encoding.GetString(bytes, 0, bytes.Length)
    End Function


    ''' <summary>
    ''' Removes CRLFs and trailing dots, then decodes; on failure it pads the end with '=' and
    ''' removes spaces before one more try, and if that also fails it returns an empty array.
    ''' </summary>
    Friend Shared Function DecodeBase64(encodedText As String) As Byte()
      encodedText = encodedText.Replace(ControlChars.CrLf, [String].Empty)
      encodedText = encodedText.TrimEnd("."c)
      Dim bytes As Byte() = New Byte(-1) {}

      Try
        bytes = Convert.FromBase64String(encodedText)
      Catch
        ' Padding rule: a string ending in a single '=' gets one more, one with no '=' gets "==",
        ' and one already ending in "==" is left as is.
        If encodedText.EndsWith("==") = False AndAlso encodedText.EndsWith("=") Then
          encodedText += "="
        ElseIf encodedText.EndsWith("==") = False AndAlso encodedText.EndsWith("=") = False Then
          encodedText += "=="
        End If

        encodedText = encodedText.Replace(" ", [String].Empty)
      End Try

      ' This second decode also runs when the first succeeded, giving the same bytes again; its
      ' failure is swallowed and the empty array returned.
      Try
        bytes = Convert.FromBase64String(encodedText)
      Catch ex As Exception
      End Try

      Return bytes
    End Function

  End Class


End Namespace
