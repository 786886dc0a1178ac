' Stand-in for the Exchange server itself: the mailbox store that the EWS stand-in
' (Independentsoft.Exchange) and the WebDAV stand-in (Independentsoft.Webdav) read and write.
'
' LAYOUT (one folder, the store root):
'   <root>/server.xml                 server settings: <server><setting name="..." value="..."/>...</server>
'                                     (ServerName, MajorVersion, MinorVersion, MajorBuildNumber, MinorBuildNumber,
'                                     RequestServerVersion, the Autodiscover* answers; see ServerSettings)
'   <root>/<smtp address>/            one folder per mailbox; it is the mailbox's root folder
'       mailbox.xml                   <mailbox address displayName password impersonation="true|false">
'                                     <login>alice</login><login>ARCHIVE\alice</login>
'                                     <delegate address displayName inboxPermission/> <outOfOffice state start end
'                                     externalAudience><internalReply/><externalReply/></outOfOffice></mailbox>
'       Inbox/, Sent Items/, Drafts/, Deleted Items/, Junk E-mail/, Contacts/, Calendar/   mail folders
'       Recoverable Items/Deletions/, Recoverable Items/Purges/                             recoverable items
'       <folder>/<subfolder>/...      subfolders nested as folders (names escaped: % / \ : * ? " < > | as %XX)
'   <root>/Public Folders/...         the public-folders root and its folders
'   in any mail folder, per item:
'       <id>.eml                      the item's MIME bytes (contacts: a text mail holding the body)
'       <id>.xml                      its properties: <item id class read subject created modified received sent>
'                                     <field name="...">value</field>...           (contact fields, Importance, flags...)
'                                     <extended name="..." type="...">value</extended>... (extended properties)
'
' API (namespace ExchangeStore):
'   MailStore.DefaultPath (shared, settable; else appSetting ExchangeStorePath, else env EXCHANGE_STORE)
'   MailStore.Open() / Open(path); .RootPath; .Settings (ServerSettings); .Mailboxes(); .FindMailbox(address or login or
'     DOMAIN\login); .CreateMailbox(address, displayName, password, logins...) (creates the standard folders, idempotent);
'     .PublicFolders (StoreFolder); .GetFolder(folderId); .GetFolderByPath("alice@archive.test/Inbox/Sub");
'     .GetItem(itemId); .FindItemFile(itemId)
'   StoreMailbox: Address, DisplayName, Password, CanImpersonate (may act for other mailboxes: the service
'     account; set it and Save()), Logins, Delegates, OutOfOffice, CheckPassword(pwd), Save(),
'     Root (StoreFolder), GetFolder("Inbox/Sub") (Nothing when missing), the constants Inbox, SentItems, ...
'   StoreFolder: Id (stable: encodes the path from the store root), Name, Path (from the store root), FullPath (disk),
'     Mailbox (address, "" for public folders), Parent, FolderClass, GetFolders(), GetAllFolders(), GetFolder(name),
'     CreateFolder(name), Delete(), GetItems(), ItemCount, AddItem(mime, item), GetItem(id)
'   StoreItem: Id (a GUID, unique, kept on move), ItemClass, IsRead, Subject, DateTimeCreated, LastModifiedTime,
'     ReceivedTime, SentTime, Fields (name -> value), ExtendedProperties (name -> StoreProperty(value, type)),
'     GetField(name), Folder, GetMime(), SetMime(bytes), Save(), Delete(), MoveTo(folder); StoreItem.IsItemId(id)
' Item properties that the MIME also holds (subject, dates) are optional: readers fall back to the MIME.
Imports System.Configuration
Imports System.Text
Imports System.Xml.Linq

Namespace ExchangeStore

    ''' <summary>The store: the folder holding the server settings, the mailboxes and the public folders.</summary>
    Public Class MailStore
        Public Const ServerFileName As String = "server.xml"
        Public Const MailboxFileName As String = "mailbox.xml"
        Public Const PublicFoldersName As String = "Public Folders"

        Private Shared _defaultPath As String

        ''' <summary>The store folder: set by tests, else appSetting ExchangeStorePath, else EXCHANGE_STORE.</summary>
        Public Shared Property DefaultPath As String
            Get
                If Not String.IsNullOrEmpty(_defaultPath) Then Return _defaultPath
                Dim p As String = Nothing
                Try
                    p = ConfigurationManager.AppSettings("ExchangeStorePath")
                Catch
                End Try
                If String.IsNullOrEmpty(p) Then p = Environment.GetEnvironmentVariable("EXCHANGE_STORE")
                Return p
            End Get
            Set(value As String)
                _defaultPath = value
            End Set
        End Property

        Public ReadOnly Property RootPath As String

        Public Sub New(path As String)
            If String.IsNullOrEmpty(path) Then Throw New InvalidOperationException("No Exchange store folder is set (appSetting ExchangeStorePath or EXCHANGE_STORE).")
            RootPath = IO.Path.GetFullPath(path)
        End Sub

        Public Shared Function Open() As MailStore
            Return New MailStore(DefaultPath)
        End Function

        Public Shared Function Open(path As String) As MailStore
            Return New MailStore(path)
        End Function

        ''' <summary>The server settings; the file is written with its defaults when missing.</summary>
        Public Function Settings() As ServerSettings
            Return ServerSettings.Load(IO.Path.Combine(RootPath, ServerFileName))
        End Function

        Public Function Mailboxes() As List(Of StoreMailbox)
            Dim r As New List(Of StoreMailbox)
            If Not Directory.Exists(RootPath) Then Return r
            For Each d In Directory.GetDirectories(RootPath)
                If File.Exists(IO.Path.Combine(d, MailboxFileName)) Then r.Add(StoreMailbox.Load(Me, d))
            Next
            Return r
        End Function

        ''' <summary>By SMTP address, login name, DOMAIN\login or login@domain; Nothing when unknown.</summary>
        Public Function FindMailbox(name As String) As StoreMailbox
            If String.IsNullOrEmpty(name) Then Return Nothing
            name = name.Trim()
            Dim d = IO.Path.Combine(RootPath, name.ToLowerInvariant())
            If name.Contains("@") AndAlso File.Exists(IO.Path.Combine(d, MailboxFileName)) Then Return StoreMailbox.Load(Me, d)
            Dim bare = If(name.Contains("\"), name.Substring(name.LastIndexOf("\"c) + 1), name)
            For Each mb In Mailboxes()
                If String.Equals(mb.Address, name, StringComparison.OrdinalIgnoreCase) Then Return mb
                For Each l In mb.Logins
                    If String.Equals(l, name, StringComparison.OrdinalIgnoreCase) Then Return mb
                Next
            Next
            ' "DOMAIN\user" or "user@domain" whose bare login is a login name without a domain part.
            Dim local = If(bare.Contains("@"), bare.Substring(0, bare.IndexOf("@"c)), bare)
            If local <> name Then
                For Each mb In Mailboxes()
                    For Each l In mb.Logins
                        If Not l.Contains("\") AndAlso String.Equals(l, local, StringComparison.OrdinalIgnoreCase) Then Return mb
                    Next
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>Creates a mailbox with its standard folders; an existing one keeps its items and gets the values given.</summary>
        Public Function CreateMailbox(address As String, displayName As String, password As String, ParamArray logins As String()) As StoreMailbox
            Settings()
            Dim d = IO.Path.Combine(RootPath, address.Trim().ToLowerInvariant())
            Directory.CreateDirectory(d)
            Dim mb As StoreMailbox
            If File.Exists(IO.Path.Combine(d, MailboxFileName)) Then
                mb = StoreMailbox.Load(Me, d)
            Else
                mb = New StoreMailbox(Me, d) With {.Address = address.Trim().ToLowerInvariant()}
            End If
            mb.DisplayName = displayName
            mb.Password = password
            For Each l In logins
                If Not mb.Logins.Contains(l, StringComparer.OrdinalIgnoreCase) Then mb.Logins.Add(l)
            Next
            mb.Save()
            For Each f In StoreMailbox.StandardFolders
                Directory.CreateDirectory(IO.Path.Combine(d, f.Replace("/"c, IO.Path.DirectorySeparatorChar)))
            Next
            Directory.CreateDirectory(IO.Path.Combine(RootPath, PublicFoldersName))
            Return mb
        End Function

        ''' <summary>The public-folders root (created when missing).</summary>
        Public ReadOnly Property PublicFolders As StoreFolder
            Get
                Directory.CreateDirectory(IO.Path.Combine(RootPath, PublicFoldersName))
                Return New StoreFolder(Me, PublicFoldersName)
            End Get
        End Property

        ''' <summary>A folder by its path from the store root ("alice@archive.test/Inbox/A"); Nothing when missing.</summary>
        Public Function GetFolderByPath(path As String) As StoreFolder
            If path Is Nothing Then Return Nothing
            path = path.Trim("/"c)
            Dim f As New StoreFolder(Me, path)
            If path = "" OrElse Not Directory.Exists(f.FullPath) Then Return Nothing
            Return f
        End Function

        ''' <summary>A folder by its id; Nothing when the id is not a folder id or the folder is gone.</summary>
        Public Function GetFolder(folderId As String) As StoreFolder
            Dim p = StoreFolder.PathFromId(folderId)
            If p Is Nothing Then Return Nothing
            Return GetFolderByPath(p)
        End Function

        ''' <summary>The properties file of an item anywhere in the store, or Nothing.</summary>
        Public Function FindItemFile(itemId As String) As String
            If Not StoreItem.IsItemId(itemId) OrElse Not Directory.Exists(RootPath) Then Return Nothing
            Return Directory.GetFiles(RootPath, itemId & ".xml", SearchOption.AllDirectories).FirstOrDefault()
        End Function

        Public Function GetItem(itemId As String) As StoreItem
            Dim f = FindItemFile(itemId)
            If f Is Nothing Then Return Nothing
            Return StoreItem.Load(Me, f)
        End Function

        Friend Function RelativePath(fullPath As String) As String
            Dim p = IO.Path.GetFullPath(fullPath).Substring(RootPath.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
            Return p.Trim("/"c)
        End Function
    End Class

    ''' <summary>The server's settings (server.xml): versions, name, Autodiscover answers. Unknown keys are kept.</summary>
    Public Class ServerSettings
        Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _file As String

        ''' <summary>The values a new store starts with (an Exchange 2016 CU server on this machine).</summary>
        Public Shared Function Defaults() As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"ServerName", "127.0.0.1"},
                {"MajorVersion", "15"}, {"MinorVersion", "1"}, {"MajorBuildNumber", "2507"}, {"MinorBuildNumber", "6"},
                {"RequestServerVersion", "Exchange2016"},
                {"Organization", "ARCHIVE"},
                {"AutodiscoverServerVersion", "73C1800A"},
                {"AutodiscoverAuthenticationPackage", "Ntlm"},
                {"AutodiscoverActiveDirectory", "127.0.0.1"},
                {"AutodiscoverDeploymentId", "6c1f8a5e-3b2d-4f7a-9d0e-2a4b6c8d0e1f"},
                {"AutodiscoverServerDN", "/o=ARCHIVE/ou=Exchange Administrative Group (FYDIBOHF23SPDLT)/cn=Configuration/cn=Servers/cn=127.0.0.1"},
                {"AutodiscoverMailboxDatabaseLegacyDN", "/o=ARCHIVE/ou=Exchange Administrative Group (FYDIBOHF23SPDLT)/cn=Configuration/cn=Servers/cn=127.0.0.1/cn=Microsoft Private MDB"},
                {"AutodiscoverLegacyDN", "/o=ARCHIVE/ou=Exchange Administrative Group (FYDIBOHF23SPDLT)/cn=Recipients/cn={login}"},
                {"AutodiscoverEwsUrl", "http://127.0.0.1/ews/Exchange.asmx"},
                {"AutodiscoverExternalEwsUrl", "http://127.0.0.1/ews/Exchange.asmx"},
                {"AutodiscoverAvailabilityUrl", "http://127.0.0.1/ews/Exchange.asmx"},
                {"AutodiscoverOutOfOfficeUrl", "http://127.0.0.1/ews/Exchange.asmx"},
                {"AutodiscoverOfflineAddressBookUrl", "http://127.0.0.1/OAB/"},
                {"AutodiscoverUnifiedMessagingUrl", "http://127.0.0.1/ews/UM2007Legacy.asmx"},
                {"AutodiscoverOwaUrl", "http://127.0.0.1/owa/"},
                {"AutodiscoverOwaAuthenticationMethods", "Basic, Fba"}}
        End Function

        Public Shared Function Load(file As String) As ServerSettings
            Dim s As New ServerSettings With {._file = file}
            For Each kv In Defaults()
                s._values(kv.Key) = kv.Value
            Next
            If IO.File.Exists(file) Then
                For Each e In XDocument.Load(file).Root.Elements("setting")
                    s._values(CStr(e.Attribute("name"))) = CStr(e.Attribute("value"))
                Next
            Else
                s.Save()
            End If
            Return s
        End Function

        Public Sub Save()
            Directory.CreateDirectory(IO.Path.GetDirectoryName(_file))
            Dim x As New XElement("server")
            For Each kv In _values
                x.Add(New XElement("setting", New XAttribute("name", kv.Key), New XAttribute("value", If(kv.Value, ""))))
            Next
            x.Save(_file)
        End Sub

        ''' <summary>A setting's value, "" when unset.</summary>
        Default Public Property Item(name As String) As String
            Get
                Dim v As String = Nothing
                If _values.TryGetValue(name, v) Then Return v
                Return ""
            End Get
            Set(value As String)
                _values(name) = value
            End Set
        End Property

        Public Function GetInteger(name As String) As Integer
            Dim i As Integer
            Integer.TryParse(Item(name), i)
            Return i
        End Function
    End Class

    ''' <summary>A delegate of a mailbox.</summary>
    Public Class StoreDelegate
        Public Property Address As String
        Public Property DisplayName As String
        ''' <summary>None, Reviewer, Author, Editor (as EWS names the levels).</summary>
        Public Property InboxPermission As String = "None"
    End Class

    ''' <summary>The out-of-office settings of a mailbox.</summary>
    Public Class StoreOutOfOffice
        ''' <summary>Disabled, Enabled or Scheduled.</summary>
        Public Property State As String = "Disabled"
        ''' <summary>None, Known or All.</summary>
        Public Property ExternalAudience As String = "All"
        Public Property StartTime As DateTime = DateTime.MinValue
        Public Property EndTime As DateTime = DateTime.MinValue
        Public Property InternalReply As String = ""
        Public Property ExternalReply As String = ""
    End Class

    ''' <summary>A mailbox (a folder named by its SMTP address holding mailbox.xml and its mail folders).</summary>
    Public Class StoreMailbox
        Public Const Inbox As String = "Inbox"
        Public Const SentItems As String = "Sent Items"
        Public Const Drafts As String = "Drafts"
        Public Const DeletedItems As String = "Deleted Items"
        Public Const JunkEmail As String = "Junk E-mail"
        Public Const Contacts As String = "Contacts"
        Public Const Calendar As String = "Calendar"
        Public Const RecoverableItems As String = "Recoverable Items"
        Public Const RecoverableItemsDeletions As String = "Recoverable Items/Deletions"
        Public Const RecoverableItemsPurges As String = "Recoverable Items/Purges"
        Public Shared ReadOnly StandardFolders As String() = {Inbox, SentItems, Drafts, DeletedItems, JunkEmail, Contacts, Calendar, RecoverableItemsDeletions, RecoverableItemsPurges}

        Private ReadOnly _store As MailStore
        Private ReadOnly _dir As String

        Public Property Address As String
        Public Property DisplayName As String = ""
        Public Property Password As String = ""
        ''' <summary>The account may act for other mailboxes (impersonation, full access): the service account.</summary>
        Public Property CanImpersonate As Boolean
        Public ReadOnly Property Logins As New List(Of String)
        Public ReadOnly Property Delegates As New List(Of StoreDelegate)
        Public Property OutOfOffice As New StoreOutOfOffice

        Friend Sub New(store As MailStore, dir As String)
            _store = store
            _dir = dir
        End Sub

        Public ReadOnly Property Store As MailStore
            Get
                Return _store
            End Get
        End Property

        Friend Shared Function Load(store As MailStore, dir As String) As StoreMailbox
            Dim x = XDocument.Load(IO.Path.Combine(dir, MailStore.MailboxFileName)).Root
            Dim mb As New StoreMailbox(store, dir) With {
                .Address = CStr(x.Attribute("address")),
                .DisplayName = If(CStr(x.Attribute("displayName")), ""),
                .Password = If(CStr(x.Attribute("password")), ""),
                .CanImpersonate = CBool(If(CStr(x.Attribute("impersonation")), "false"))}
            For Each l In x.Elements("login")
                mb.Logins.Add(l.Value)
            Next
            For Each d In x.Elements("delegate")
                mb.Delegates.Add(New StoreDelegate With {.Address = CStr(d.Attribute("address")), .DisplayName = If(CStr(d.Attribute("displayName")), ""), .InboxPermission = If(CStr(d.Attribute("inboxPermission")), "None")})
            Next
            Dim o = x.Element("outOfOffice")
            If o IsNot Nothing Then
                mb.OutOfOffice.State = If(CStr(o.Attribute("state")), "Disabled")
                mb.OutOfOffice.ExternalAudience = If(CStr(o.Attribute("externalAudience")), "All")
                If o.Attribute("start") IsNot Nothing Then mb.OutOfOffice.StartTime = CDate(o.Attribute("start"))
                If o.Attribute("end") IsNot Nothing Then mb.OutOfOffice.EndTime = CDate(o.Attribute("end"))
                mb.OutOfOffice.InternalReply = If(o.Element("internalReply")?.Value, "")
                mb.OutOfOffice.ExternalReply = If(o.Element("externalReply")?.Value, "")
            End If
            Return mb
        End Function

        Public Sub Save()
            Dim x As New XElement("mailbox", New XAttribute("address", Address), New XAttribute("displayName", If(DisplayName, "")), New XAttribute("password", If(Password, "")), New XAttribute("impersonation", CanImpersonate))
            For Each l In Logins
                x.Add(New XElement("login", l))
            Next
            For Each d In Delegates
                x.Add(New XElement("delegate", New XAttribute("address", d.Address), New XAttribute("displayName", If(d.DisplayName, "")), New XAttribute("inboxPermission", If(d.InboxPermission, "None"))))
            Next
            Dim o As New XElement("outOfOffice", New XAttribute("state", OutOfOffice.State), New XAttribute("externalAudience", OutOfOffice.ExternalAudience),
                                  New XElement("internalReply", OutOfOffice.InternalReply), New XElement("externalReply", OutOfOffice.ExternalReply))
            If OutOfOffice.StartTime <> DateTime.MinValue Then o.Add(New XAttribute("start", OutOfOffice.StartTime))
            If OutOfOffice.EndTime <> DateTime.MinValue Then o.Add(New XAttribute("end", OutOfOffice.EndTime))
            x.Add(o)
            Directory.CreateDirectory(_dir)
            x.Save(IO.Path.Combine(_dir, MailStore.MailboxFileName))
        End Sub

        Public Function CheckPassword(pwd As String) As Boolean
            Return pwd IsNot Nothing AndAlso String.Equals(pwd, Password, StringComparison.Ordinal)
        End Function

        ''' <summary>The mailbox's root folder (it holds Inbox, Sent Items... and Recoverable Items).</summary>
        Public ReadOnly Property Root As StoreFolder
            Get
                Return New StoreFolder(_store, _store.RelativePath(_dir))
            End Get
        End Property

        ''' <summary>A folder by its path below the mailbox root ("Inbox/A", "Recoverable Items/Purges"); Nothing when missing.</summary>
        Public Function GetFolder(path As String) As StoreFolder
            If String.IsNullOrEmpty(path) Then Return Root
            Return _store.GetFolderByPath(Root.Path & "/" & String.Join("/", path.Split("/"c).Select(Function(p) StoreFolder.EscapeName(p))))
        End Function
    End Class

    ''' <summary>A mail folder: a directory of the store.</summary>
    Public Class StoreFolder
        Private ReadOnly _store As MailStore

        ''' <summary>The path from the store root, "/" separated, names escaped as on disk.</summary>
        Public ReadOnly Property Path As String

        Friend Sub New(store As MailStore, path As String)
            _store = store
            Me.Path = path.Trim("/"c)
        End Sub

        Public ReadOnly Property Store As MailStore
            Get
                Return _store
            End Get
        End Property

        Public ReadOnly Property FullPath As String
            Get
                Return IO.Path.Combine(_store.RootPath, Path.Replace("/"c, IO.Path.DirectorySeparatorChar))
            End Get
        End Property

        ''' <summary>Stable and unique: "F" and the path from the store root, base64url encoded.</summary>
        Public ReadOnly Property Id As String
            Get
                Return "F" & Convert.ToBase64String(Encoding.UTF8.GetBytes(Path)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            End Get
        End Property

        Friend Shared Function PathFromId(id As String) As String
            If String.IsNullOrEmpty(id) OrElse id(0) <> "F"c Then Return Nothing
            Dim b = id.Substring(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
            b &= New String("="c, (4 - b.Length Mod 4) Mod 4)
            Try
                Return Encoding.UTF8.GetString(Convert.FromBase64String(b))
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The display name.</summary>
        Public ReadOnly Property Name As String
            Get
                Return UnescapeName(Path.Substring(Path.LastIndexOf("/"c) + 1))
            End Get
        End Property

        ''' <summary>The mailbox address, or "" for the public folders.</summary>
        Public ReadOnly Property Mailbox As String
            Get
                Dim first = Path.Split("/"c)(0)
                Return If(first = MailStore.PublicFoldersName, "", first)
            End Get
        End Property

        ''' <summary>The path below the mailbox root (or the public-folders root), unescaped; "" for that root.</summary>
        Public ReadOnly Property LocalPath As String
            Get
                Dim i = Path.IndexOf("/"c)
                If i < 0 Then Return ""
                Return String.Join("/", Path.Substring(i + 1).Split("/"c).Select(Function(p) UnescapeName(p)))
            End Get
        End Property

        Public ReadOnly Property IsRoot As Boolean
            Get
                Return Not Path.Contains("/")
            End Get
        End Property

        ''' <summary>The parent folder; Nothing for a mailbox root or the public-folders root.</summary>
        Public ReadOnly Property Parent As StoreFolder
            Get
                If IsRoot Then Return Nothing
                Return New StoreFolder(_store, Path.Substring(0, Path.LastIndexOf("/"c)))
            End Get
        End Property

        ''' <summary>IPF.Contact for Contacts, IPF.Appointment for Calendar, else IPF.Note.</summary>
        Public ReadOnly Property FolderClass As String
            Get
                Select Case LocalPath
                    Case StoreMailbox.Contacts : Return "IPF.Contact"
                    Case StoreMailbox.Calendar : Return "IPF.Appointment"
                    Case Else : Return "IPF.Note"
                End Select
            End Get
        End Property

        Public Function GetFolders() As List(Of StoreFolder)
            Dim r As New List(Of StoreFolder)
            If Not Directory.Exists(FullPath) Then Return r
            For Each d In Directory.GetDirectories(FullPath).OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                r.Add(New StoreFolder(_store, Path & "/" & IO.Path.GetFileName(d)))
            Next
            Return r
        End Function

        ''' <summary>All folders below this one, parents before children.</summary>
        Public Function GetAllFolders() As List(Of StoreFolder)
            Dim r As New List(Of StoreFolder)
            For Each f In GetFolders()
                r.Add(f)
                r.AddRange(f.GetAllFolders())
            Next
            Return r
        End Function

        ''' <summary>A direct subfolder by display name (case-insensitive), or Nothing.</summary>
        Public Function GetFolder(name As String) As StoreFolder
            Return GetFolders().FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Creates a subfolder (an existing one with that name is returned).</summary>
        Public Function CreateFolder(name As String) As StoreFolder
            Dim f = New StoreFolder(_store, Path & "/" & EscapeName(name))
            Directory.CreateDirectory(f.FullPath)
            Return f
        End Function

        ''' <summary>Deletes the folder with its items and subfolders.</summary>
        Public Sub Delete()
            If IsRoot Then Throw New InvalidOperationException("A root folder can't be deleted.")
            Directory.Delete(FullPath, True)
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return Directory.Exists(FullPath)
            End Get
        End Property

        Public Function GetItems() As List(Of StoreItem)
            Dim r As New List(Of StoreItem)
            If Not Directory.Exists(FullPath) Then Return r
            For Each f In Directory.GetFiles(FullPath, "*.xml")
                If StoreItem.IsItemId(IO.Path.GetFileNameWithoutExtension(f)) Then r.Add(StoreItem.Load(_store, f))
            Next
            Return r
        End Function

        Public ReadOnly Property ItemCount As Integer
            Get
                If Not Directory.Exists(FullPath) Then Return 0
                Return Directory.GetFiles(FullPath, "*.xml").Count(Function(f) StoreItem.IsItemId(IO.Path.GetFileNameWithoutExtension(f)))
            End Get
        End Property

        ''' <summary>The item with that id in this folder, or Nothing.</summary>
        Public Function GetItem(id As String) As StoreItem
            If Not StoreItem.IsItemId(id) Then Return Nothing
            Dim f = IO.Path.Combine(FullPath, id & ".xml")
            If Not File.Exists(f) Then Return Nothing
            Return StoreItem.Load(_store, f)
        End Function

        ''' <summary>Stores an item: item may be Nothing (a plain IPM.Note). A new id is given; created and modified times are set when unset.</summary>
        Public Function AddItem(mime As Byte(), Optional item As StoreItem = Nothing) As StoreItem
            If item Is Nothing Then item = New StoreItem()
            item.Attach(_store, IO.Path.Combine(FullPath, Guid.NewGuid().ToString("N") & ".xml"))
            If item.DateTimeCreated = DateTime.MinValue Then item.DateTimeCreated = DateTime.UtcNow
            If item.LastModifiedTime = DateTime.MinValue Then item.LastModifiedTime = item.DateTimeCreated
            Directory.CreateDirectory(FullPath)
            item.SetMime(If(mime, New Byte() {}))
            item.Save()
            Return item
        End Function

        Public Shared Function EscapeName(name As String) As String
            Dim sb As New StringBuilder
            For Each c In name
                If "%/\:*?""<>|".IndexOf(c) >= 0 OrElse AscW(c) < 32 Then
                    sb.Append("%"c).Append(AscW(c).ToString("X2"))
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString()
        End Function

        Public Shared Function UnescapeName(name As String) As String
            Return Text.RegularExpressions.Regex.Replace(name, "%([0-9A-Fa-f]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
        End Function
    End Class

    ''' <summary>An extended property value with its type name (as the writer gives it, e.g. String, Integer, Boolean).</summary>
    Public Class StoreProperty
        Public Property Value As String
        Public Property Type As String = "String"
    End Class

    ''' <summary>An item: its MIME file (id.eml) and its properties file (id.xml).</summary>
    Public Class StoreItem
        Private _store As MailStore
        Private _file As String

        Public Property ItemClass As String = "IPM.Note"
        Public Property IsRead As Boolean
        Public Property Subject As String = ""
        Public Property DateTimeCreated As DateTime = DateTime.MinValue
        Public Property LastModifiedTime As DateTime = DateTime.MinValue
        ''' <summary>MinValue when unset (the reader then takes the MIME Date).</summary>
        Public Property ReceivedTime As DateTime = DateTime.MinValue
        Public Property SentTime As DateTime = DateTime.MinValue
        ''' <summary>Named fields: contact fields (GivenName, Surname, Email1Address...), Importance, MessageFlags...</summary>
        Public ReadOnly Property Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Extended properties by a name the writer chooses (e.g. "{guid}:Name" or "0x1234").</summary>
        Public ReadOnly Property ExtendedProperties As New Dictionary(Of String, StoreProperty)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function IsItemId(id As String) As Boolean
            Return id IsNot Nothing AndAlso id.Length = 32 AndAlso id.All(Function(c) Uri.IsHexDigit(c))
        End Function

        Friend Sub Attach(store As MailStore, file As String)
            _store = store
            _file = file
        End Sub

        Public ReadOnly Property Id As String
            Get
                If _file Is Nothing Then Return Nothing
                Return IO.Path.GetFileNameWithoutExtension(_file)
            End Get
        End Property

        Public ReadOnly Property Folder As StoreFolder
            Get
                If _file Is Nothing Then Return Nothing
                Return New StoreFolder(_store, _store.RelativePath(IO.Path.GetDirectoryName(_file)))
            End Get
        End Property

        Public ReadOnly Property MimeFile As String
            Get
                Return IO.Path.ChangeExtension(_file, ".eml")
            End Get
        End Property

        ''' <summary>A field's value or "".</summary>
        Public Function GetField(name As String) As String
            Dim v As String = Nothing
            If Fields.TryGetValue(name, v) Then Return v
            Return ""
        End Function

        Friend Shared Function Load(store As MailStore, file As String) As StoreItem
            Dim x = XDocument.Load(file).Root
            Dim it As New StoreItem With {
                .ItemClass = If(CStr(x.Attribute("class")), "IPM.Note"),
                .IsRead = CBool(If(CStr(x.Attribute("read")), "false")),
                .Subject = If(CStr(x.Attribute("subject")), "")}
            it.DateTimeCreated = ReadDate(x, "created")
            it.LastModifiedTime = ReadDate(x, "modified")
            it.ReceivedTime = ReadDate(x, "received")
            it.SentTime = ReadDate(x, "sent")
            For Each e In x.Elements("field")
                it.Fields(CStr(e.Attribute("name"))) = e.Value
            Next
            For Each e In x.Elements("extended")
                it.ExtendedProperties(CStr(e.Attribute("name"))) = New StoreProperty With {.Value = e.Value, .Type = If(CStr(e.Attribute("type")), "String")}
            Next
            it.Attach(store, file)
            Return it
        End Function

        Private Shared Function ReadDate(x As XElement, name As String) As DateTime
            Dim a = x.Attribute(name)
            If a Is Nothing Then Return DateTime.MinValue
            Return DateTime.Parse(a.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind).ToUniversalTime()
        End Function

        Public Sub Save()
            If _file Is Nothing Then Throw New InvalidOperationException("The item is in no folder; use StoreFolder.AddItem.")
            Dim x As New XElement("item", New XAttribute("id", Id), New XAttribute("class", If(ItemClass, "IPM.Note")), New XAttribute("read", IsRead), New XAttribute("subject", If(Subject, "")))
            For Each d In {Tuple.Create("created", DateTimeCreated), Tuple.Create("modified", LastModifiedTime), Tuple.Create("received", ReceivedTime), Tuple.Create("sent", SentTime)}
                If d.Item2 <> DateTime.MinValue Then x.Add(New XAttribute(d.Item1, d.Item2.ToUniversalTime().ToString("o")))
            Next
            For Each kv In Fields
                x.Add(New XElement("field", New XAttribute("name", kv.Key), If(kv.Value, "")))
            Next
            For Each kv In ExtendedProperties
                x.Add(New XElement("extended", New XAttribute("name", kv.Key), New XAttribute("type", If(kv.Value.Type, "String")), If(kv.Value.Value, "")))
            Next
            x.Save(_file)
        End Sub

        Public Function GetMime() As Byte()
            If File.Exists(MimeFile) Then Return File.ReadAllBytes(MimeFile)
            Return New Byte() {}
        End Function

        Public Sub SetMime(mime As Byte())
            File.WriteAllBytes(MimeFile, mime)
        End Sub

        Public Sub Delete()
            If File.Exists(MimeFile) Then File.Delete(MimeFile)
            If File.Exists(_file) Then File.Delete(_file)
        End Sub

        ''' <summary>Moves the item into another folder; it keeps its id.</summary>
        Public Sub MoveTo(target As StoreFolder)
            Directory.CreateDirectory(target.FullPath)
            Dim newFile = IO.Path.Combine(target.FullPath, Id & ".xml")
            If File.Exists(MimeFile) Then File.Move(MimeFile, IO.Path.ChangeExtension(newFile, ".eml"))
            File.Move(_file, newFile)
            _file = newFile
        End Sub
    End Class

End Namespace
