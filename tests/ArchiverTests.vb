Imports System.ComponentModel
Imports System.Threading
Imports ExchangeStore
Imports GALVENO.Archive
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.MessageReaders

''' <summary>
''' Archiving runs as the ArchiveUserPage button starts them: an Archiver with the user's options and
''' the reader startMod.GetMessageReader picks (MessageReaderFactory), over a master database, an
''' Exchange store and storages in a temp folder. The factory finds the users in Samba (AD, settings
''' option ADController=127.0.0.1, which has no Exchange attributes, so the version comes from the
''' settings) and carol's cloud mailbox in Dovecot, both started by the Portal fixture.
''' </summary>
<Collection("Portal")>
Public Class ArchiverTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "archiver-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _scope As RequestScope
    Private ReadOnly _store As MailStore

    Public Sub New()
        Directory.CreateDirectory(_dir)
        _scope = New RequestScope(_dir)
        Dim db = Path.Combine(_dir, "ci-archive.mdb")
        Using p = Process.Start(New ProcessStartInfo("sh", "-c ""sqlite3 '" & db & "' < '" & Path.Combine(PortalFixture.Root, "src", "App_Data", "ci-archive.sql") & "'""") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
        MasterDB = New DB.Master.MasterDb("Data Source='" & db & "';User ID=Admin;Provider=" & DatabaseProvider & ";")
        With MasterDB.Preferences.Instance
            .ExchangeServer = "127.0.0.1"
            .ExchangeServerVersion = "2013"
            .ExchangeDomain = "archive.test"
            .ExchangeUser = "svc-archive"
            .ExchangePassword = "Service.Pass1"
            .UseSSL = False
            .UseSSL2007 = False
            .UseSSL2010 = False
            ' One log folder for all: the user logs keep the folder they were first opened in.
            .PathToLog = Path.Combine(Path.GetTempPath(), "archiver-tests-logs")
            ' After a run storages open as this says; the asynchronous loader is a worker that
            ' never ends, which xunit would wait for.
            .OpenStorageMode = PreferencesData.OpenStoragesMode.Normal
        End With
        MasterDB.Preferences.SavePreferences()
        ' As the settings file (ModXML.XMLReader) gives it; the factory builds the controller.
        INI_ADController = "127.0.0.1"
        myADcontroller = Nothing
        MailStore.DefaultPath = Path.Combine(_dir, "exchange")
        _store = MailStore.Open()
        Dim service = _store.CreateMailbox("svc-archive@archive.test", "Archive Service", "Service.Pass1", "svc-archive", "ARCHIVE\svc-archive")
        service.CanImpersonate = True
        service.Save()
        For Each login In {"alice", "bob", "journal"}
            _store.CreateMailbox(login & "@archive.test", login, login & ".Pass1", login)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myADcontroller = Nothing
        MasterDB.Dispose()
        MasterDB = Nothing
        _scope.Dispose()
        MailStore.DefaultPath = Nothing
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>A user row as the user pages keep it, storing into the temp folder.</summary>
    Private Function AddUser(login As String, Optional customize As Action(Of UserPreferencesData) = Nothing) As UserPreferencesData
        Dim up As New UserPreferencesData() With {.sAMAccountName = login, .EmailAddress = login & "@archive.test", .UserType = UserType.Mailbox}
        up.ArchiveOptions.DefaultPath = Path.Combine(_dir, "storages")
        up.ArchiveOptions.DefaultClosedPath = Path.Combine(_dir, "closed")
        If customize IsNot Nothing Then customize(up)
        MasterDB.UserPreferences.InsertItem(up)
        Return up
    End Function

    Private Function AddMail(mailbox As String, folder As String, subject As String, daysAgo As Integer) As String
        Return AddMail(_store.FindMailbox(mailbox).GetFolder(folder), subject, daysAgo)
    End Function

    Private Shared Function Mime(id As String, subject As String, sent As Date, Optional [to] As String = "alice@archive.test") As String
        Return "From: bob@archive.test" & vbCrLf & "To: " & [to] & vbCrLf & "Subject: " & subject & vbCrLf &
            "Date: " & sent.ToUniversalTime().ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture) & vbCrLf &
            "Message-ID: " & id & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & subject & vbCrLf
    End Function

    Private Function AddMail(folder As StoreFolder, subject As String, daysAgo As Integer, Optional text As String = Nothing) As String
        Dim id = "<" & Guid.NewGuid().ToString("N") & "@archive.test>"
        Dim sent = Date.Now.AddDays(-daysAgo)
        Dim item = folder.AddItem(Encoding.UTF8.GetBytes(If(text, Mime(id, subject, sent))), Nothing)
        item.ItemClass = "IPM.Note"
        item.IsRead = True
        item.ReceivedTime = sent
        item.SentTime = sent
        item.LastModifiedTime = sent
        item.Save()
        Return id
    End Function

    ''' <summary>Runs the archiver as the page does and waits for ArchiveCompleted.</summary>
    Private Function Archive(up As UserPreferencesData, Optional failures As Integer = 0) As Archiver
        Dim archiver As New Archiver With {.ArchiveOptions = up.ArchiveOptions, .DeleteOptions = up.DeleteOptions, .UserPreferences = up, .MessageReader = GetMessageReader(up)}
        Dim completed As RunWorkerCompletedEventArgs = Nothing
        Using done As New ManualResetEventSlim()
            AddHandler archiver.ArchiveCompleted, Sub(s, e)
                                                      completed = e
                                                      done.Set()
                                                  End Sub
            archiver.Start()
            Assert.True(done.Wait(TimeSpan.FromMinutes(3)), "ArchiveCompleted was not raised")
        End Using
        Assert.Null(completed.Error)
        Assert.Equal(failures, archiver.FailedMessages)
        Return archiver
    End Function

    ''' <summary>The Message-IDs in the user's storages.</summary>
    Private Shared Function Archived(up As UserPreferencesData) As List(Of String)
        Dim ids As New List(Of String)
        For Each row In MasterDB.Storages.GetItemsByUserPreferencesId(up.Id)
            Using st = MailStorage.GetStorage(row.Path, row.Name)
                ids.AddRange(st.Index.ArchiveTable.GetMessageIds())
            End Using
        Next
        Return ids
    End Function

    <Fact>
    Public Sub EwsRunStoresTheMailboxOnceAndRecordsTheRun()
        Dim inbox = AddMail("alice@archive.test", StoreMailbox.Inbox, "Quarterly figures", 1)
        Dim sent = AddMail("alice@archive.test", StoreMailbox.SentItems, "Re: Lunch", 1)
        Dim alice = AddUser("alice", Sub(up) up.OurAlias = "Alice.Archer")

        Dim archiver = Archive(alice)
        Assert.IsType(Of WebserviceMailbox)(archiver.MessageReader)
        ' The reader takes the timeout in seconds, as the settings keep it.
        Assert.Equal(MasterDB.Preferences.Instance.ExchangeTimeout, CType(archiver.MessageReader, WebserviceMailbox).Timeout)
        Assert.Equal(2, archiver.SavedMessages)
        Assert.Equal({inbox, sent}.OrderBy(Function(i) i), Archived(alice).OrderBy(Function(i) i))
        Dim storage = MasterDB.Storages.GetItemsByUserPreferencesId(alice.Id).Single()
        Assert.Equal("alice[Alice.Archer]_" & Date.Now.AddDays(-1).Year & "_1", storage.Name)
        Assert.True(File.Exists(Path.Combine(_dir, "storages", storage.Name & ".cii")))
        ' The start-up resync finds the storages the archiver writes.
        Assert.Equal({storage.Name}, MailStorage.ListUserStoragesInPath(Path.Combine(_dir, "storages"), alice))
        Dim row = MasterDB.UserPreferences.GetItem(alice.Id)
        Assert.Equal("Inbox", row.InboxPath)
        Assert.Equal("Sent Items", row.SentPath)
        Assert.True(row.LastArchivingDate > Date.Now.AddMinutes(-5))
        Assert.Equal(2, MasterDB.ArchiveHistory.GetItemsByUserPreferencesId(alice.Id).Single().Saved)
        Dim userLog = File.ReadAllText(Directory.GetFiles(Log.Users(alice.EmailAddress).Path, alice.EmailAddress & "*").Single())
        Assert.Contains("Creating storage " & Path.Combine(_dir, "storages"), userLog)
        ' Delete mode Never: the originals stay.
        Assert.Equal(1, _store.FindMailbox("alice@archive.test").GetFolder(StoreMailbox.Inbox).ItemCount)

        ' A second run over the same mails stores none again.
        row.LastArchivingDate = New Date(1990, 1, 1)
        Assert.Equal(0, Archive(row).SavedMessages)
        Assert.Equal(2, Archived(alice).Count)
    End Sub

    ''' <summary>
    ''' A mail that fails (here: its storage cannot be created) is kept in FailedMessages and the run
    ''' stops; the next run tries it again first and, once stored, drops it from the list.
    ''' </summary>
    <Fact>
    Public Sub AFailedMailIsRecordedAndTriedAgainByTheNextRun()
        Dim id = AddMail("alice@archive.test", StoreMailbox.Inbox, "Retry", 3)
        File.WriteAllText(Path.Combine(_dir, "blocked"), "")
        Dim alice = AddUser("alice", Sub(up) up.ArchiveOptions.DefaultPath = Path.Combine(_dir, "blocked"))

        Archive(alice, failures:=1)
        Assert.Equal(1, MasterDB.FailedMessages.GetItemsByUserPreferencesId(alice.Id).Single().AttemptsCount)
        Assert.Empty(MasterDB.Storages.GetItemsByUserPreferencesId(alice.Id))

        alice.ArchiveOptions.DefaultPath = Path.Combine(_dir, "storages")
        Assert.Equal(1, Archive(alice).SavedMessages)
        Assert.Empty(MasterDB.FailedMessages.GetItemsByUserPreferencesId(alice.Id))
        Assert.Equal({id}, Archived(alice))
    End Sub

    <Fact>
    Public Sub WebdavRunStoresTheMailboxOfAnExchange2003Server()
        MasterDB.Preferences.Instance.ExchangeServerVersion = "2003"
        Dim id = AddMail("bob@archive.test", StoreMailbox.Inbox, "Old server", 3)
        Dim bob = AddUser("bob")

        Dim archiver = Archive(bob)
        Assert.IsType(Of WebdavMailbox)(archiver.MessageReader)
        Assert.Equal({id}, Archived(bob))
        Assert.Equal("Sent Items", MasterDB.UserPreferences.GetItem(bob.Id).SentPath)
    End Sub

    ''' <summary>
    ''' A cloud IMAP user gets an ImapMessageReader; the run opens carol's Dovecot mailbox,
    ''' learns Inbox and Sent, finds the mails of the date window, reads them as MIME and, with the
    ''' delete option, deletes them. Its own mail, far older than the sample's, keeps it apart from
    ''' what other tests do to that mailbox.
    ''' </summary>
    <Fact>
    Public Sub ImapRunArchivesAndDeletesTheCloudMailsOfTheDateWindow()
        Dim id = "<" & Guid.NewGuid().ToString("N") & "@archive.test>"
        Dim sent = Date.Now.AddDays(-200)
        Using client = Imap()
            client.Inbox.Append(New MailKit.AppendRequest(MimeKit.MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(Mime(id, "From the cloud", sent, "carol@archive.test")))), MailKit.MessageFlags.Seen) With {.InternalDate = New DateTimeOffset(sent)})
        End Using
        Dim carol = AddUser("carol", Sub(up)
                                         up.IsCloud = True
                                         up.CloudOptions = New CloudOptions With {.CloudType = CloudOptions.CloudTypeEnum.Imap, .CloudServer = "127.0.0.1", .Username = "carol@archive.test", .Password = "Carol.Pass1", .UseSSL = False}
                                         up.ArchiveOptions.UseLastArchivingDate = False
                                         up.ArchiveOptions.ArchiveNewerThan = True
                                         up.ArchiveOptions.ArchiveNewerThanDate = Date.Today.AddDays(-205)
                                         up.ArchiveOptions.ArchiveOlderThan = True
                                         up.ArchiveOptions.ArchiveOlderThanDate = Date.Today.AddDays(-195)
                                         up.DeleteOptions.Mode = DeleteOptionsEnum.AfterArchiving
                                     End Sub)

        Dim archiver = Archive(carol)
        Assert.IsType(Of ImapMessageReader)(archiver.MessageReader)
        Dim row = MasterDB.UserPreferences.GetItem(carol.Id)
        Assert.Equal("INBOX", row.InboxPath)
        Assert.Equal("Sent", row.SentPath)
        Assert.Equal({id}, Archived(carol))
        Dim storage = MasterDB.Storages.GetItemsByUserPreferencesId(carol.Id).Single()
        Using st = MailStorage.GetStorage(storage.Path, storage.Name)
            Dim guid = st.Index.ArchiveTable.GetItemsBy(DB.Mailbox.ArchiveTableField.MessageID, id).Single().myGuid
            Assert.Equal(MessageType.Mime, st.GetMessageType(guid))
            Assert.Equal("From the cloud", st.GetMimeMessage(guid).Subject)
        End Using
        Assert.Equal(1, archiver.DeletedMessages)
        Using client = Imap()
            client.Inbox.Open(MailKit.FolderAccess.ReadOnly)
            Assert.Empty(client.Inbox.Search(MailKit.Search.SearchQuery.HeaderContains("Message-ID", id)))
        End Using
    End Sub

    Private Shared Function Imap() As MailKit.Net.Imap.ImapClient
        Dim client As New MailKit.Net.Imap.ImapClient()
        client.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
        client.Authenticate("carol@archive.test", "Carol.Pass1")
        Return client
    End Function

    ''' <summary>
    ''' The journal mailbox is archived over EWS, each journal report unwrapped to the mail it
    ''' carries; a mailbox whose Filter1 names a journal kept without structure is then read from
    ''' the journal's storages.
    ''' </summary>
    <Fact>
    Public Sub JournalMailboxAndAMailboxReadFromTheJournal()
        Dim original = Mime("<journaled@archive.test>", "Journaled figures", Date.Now.AddDays(-2))
        AddMail(_store.FindMailbox("journal@archive.test").GetFolder(StoreMailbox.Inbox), "Journal report", 2,
                "From: journal@archive.test" & vbCrLf & "To: alice@archive.test" & vbCrLf & "Subject: Journaled figures" & vbCrLf & "Message-ID: <report@archive.test>" & vbCrLf &
                "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""r""" & vbCrLf & vbCrLf &
                "--r" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Sender: bob@archive.test" & vbCrLf & "Subject: Journaled figures" & vbCrLf & "Message-ID: <journaled@archive.test>" & vbCrLf &
                "--r" & vbCrLf & "Content-Type: message/rfc822" & vbCrLf & "Content-Disposition: attachment" & vbCrLf & vbCrLf & original & "--r--" & vbCrLf)
        Dim journal = AddUser("journal", Sub(up)
                                             up.IsJournalMailbox = True
                                             up.JournalMailboxOptions.JournalWithStructure = False
                                         End Sub)
        Dim alice = AddUser("alice", Sub(up) up.Filter1 = journal.JournalMailboxOptions.DefaultFilter)

        Assert.IsType(Of WebserviceMailbox)(Archive(journal).MessageReader)
        Assert.Equal({"<report@archive.test>"}, Archived(journal))
        Dim archiver = Archive(alice)
        Assert.IsType(Of JournalMessageReader)(archiver.MessageReader)
        Assert.Equal({"<report@archive.test>"}, Archived(alice))
        Dim storage = MasterDB.Storages.GetItemsByUserPreferencesId(alice.Id).Single()
        Using st = MailStorage.GetStorage(storage.Path, storage.Name)
            Assert.Equal("<journaled@archive.test>", st.GetMimeMessage(st.Index.ArchiveTable.GetItemsBy(DB.Mailbox.ArchiveTableField.MessageID, "<report@archive.test>").Single().myGuid).MessageID)
        End Using
    End Sub

    <Theory>
    <InlineData("2013", "/Projects", GetType(WebservicePublicFolder))>
    <InlineData("2003", "Projects", GetType(WebdavPublicFolder))>
    Public Sub PublicFolderRunStoresTheConfiguredFolder(version As String, folderPath As String, reader As Type)
        MasterDB.Preferences.Instance.ExchangeServerVersion = version
        Dim projects = _store.PublicFolders.CreateFolder("Projects")
        Dim id = AddMail(projects, "Project plan", 5)
        Dim subId = AddMail(projects.CreateFolder("Plans"), "Floor plan", 5)
        Dim folder = AddUser("Projects", Sub(up)
                                             up.UserType = UserType.PublicFolder
                                             up.Name = "Projects"
                                             up.EmailAddress = ""
                                             up.RootPublicFolder = New PublicFolderSettings With {.Path = folderPath, .SubFolders = True}
                                         End Sub)

        Dim archiver = Archive(folder)
        Assert.IsType(reader, archiver.MessageReader)
        ' The subfolder's mail is found and stored once.
        Assert.Equal(2, archiver.TotalMessages)
        Assert.Equal({id, subId}.OrderBy(Function(i) i), Archived(folder).OrderBy(Function(i) i))
        Assert.StartsWith("Projects_", MasterDB.Storages.GetItemsByUserPreferencesId(folder.Id).Single().Name)
    End Sub

    ''' <summary>An active move rule of the settings moves every older Inbox mail, over more than one page of the view.</summary>
    <Fact>
    Public Sub MoveRuleMovesEveryOldInboxMailToItsFolder()
        Dim mailbox = _store.FindMailbox("alice@archive.test")
        Dim old = mailbox.Root.CreateFolder("Old")
        For i = 1 To 150
            AddMail(mailbox.GetFolder(StoreMailbox.Inbox), "Old " & i, 2)
        Next
        MasterDB.Preferences.Instance.ArchiveOptions.Rules = New List(Of String) From {"active;move;inbox;Old;1"}
        MasterDB.Preferences.SavePreferences()

        Archive(AddUser("alice"))
        Assert.Equal(0, mailbox.GetFolder(StoreMailbox.Inbox).ItemCount)
        Assert.Equal(150, old.ItemCount)
    End Sub

    ''' <summary>
    ''' The window of the options (newer than / older than), then the one from the last archiving
    ''' date: mails before it are not looked at again.
    ''' </summary>
    <Fact>
    Public Sub RunsStoreOnlyTheMailsOfTheirDateWindow()
        AddMail("alice@archive.test", StoreMailbox.Inbox, "Old", 100)
        Dim middle = AddMail("alice@archive.test", StoreMailbox.Inbox, "Middle", 60)
        Dim recent = AddMail("alice@archive.test", StoreMailbox.Inbox, "Recent", 20)
        Dim alice = AddUser("alice", Sub(up)
                                         up.ArchiveOptions.UseLastArchivingDate = False
                                         up.ArchiveOptions.ArchiveNewerThan = True
                                         up.ArchiveOptions.ArchiveNewerThanDate = Date.Today.AddDays(-80)
                                         up.ArchiveOptions.ArchiveOlderThan = True
                                         up.ArchiveOptions.ArchiveOlderThanDate = Date.Today.AddDays(-40)
                                     End Sub)
        Archive(alice)
        Assert.Equal({middle}, Archived(alice))

        alice.ArchiveOptions.UseLastArchivingDate = True
        alice.LastArchivingDate = Date.Today.AddDays(-30)
        Archive(alice)
        Assert.Equal({middle, recent}.OrderBy(Function(i) i), Archived(alice).OrderBy(Function(i) i))
    End Sub

    ''' <summary>
    ''' Delete mode "older than days" deletes the archived originals past the age and keeps the
    ''' younger ones; with automatic closing and moving, the storage of a past year is closed and
    ''' moved to the closed path.
    ''' </summary>
    <Fact>
    Public Sub DeleteOptionsDeleteArchivedOriginalsPastTheirAgeAndCloseAndMovePastYears()
        Dim lastYear = AddMail("alice@archive.test", StoreMailbox.Inbox, "Last year", 400)
        AddMail("alice@archive.test", StoreMailbox.Inbox, "Two months", 75)
        Dim young = AddMail("alice@archive.test", StoreMailbox.Inbox, "Young", 20)
        Dim alice = AddUser("alice", Sub(up)
                                         up.DeleteOptions.Mode = DeleteOptionsEnum.OlderThanDays
                                         up.DeleteOptions.OlderThanDays = 50
                                         up.DeleteOptions.CloseAutomatic = True
                                         up.ArchiveOptions.MoveAutomatic = True
                                     End Sub)

        Dim archiver = Archive(alice)
        Assert.Equal(3, archiver.SavedMessages)
        Assert.Equal(2, archiver.DeletedMessages)
        Dim left = _store.FindMailbox("alice@archive.test").GetFolder(StoreMailbox.Inbox).GetItems().Single()
        Assert.Contains(young, Encoding.UTF8.GetString(left.GetMime()))
        Dim past = MasterDB.Storages.GetItemsByUserPreferencesId(alice.Id).Single(Function(s) s.Name.Contains("_" & Date.Now.AddDays(-400).Year & "_"))
        Assert.True(past.Closed)
        Assert.Equal(Path.Combine(_dir, "closed"), past.Path)
        Assert.True(File.Exists(Path.Combine(_dir, "closed", past.Name & ".cis")))
        Assert.False(File.Exists(Path.Combine(_dir, "storages", past.Name & ".cis")))
        Assert.Contains(lastYear, Archived(alice))
    End Sub
End Class
