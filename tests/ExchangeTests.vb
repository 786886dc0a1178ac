Imports System.Web
Imports ExchangeStore
Imports GALVENO.Archive
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.MessageReaders

''' <summary>
''' Exchange: the service account and user sign-ins (clsWebService), the EWS and WebDAV
''' readers finding, reading and deleting a date range of mails, and the restore of an archived
''' mail into the user's Inbox (clsCIArchiveWeb), all over the Exchange stand-in's store in a temp
''' folder, with the settings the sample setup makes.
''' </summary>
Public Class ExchangeTests

    ''' <summary>
    ''' Puts a plain-text mail into the mailbox's Inbox, dated daysAgo days back; the same date goes
    ''' into the MIME Date header and onto the stored item's received, sent and last-modified times,
    ''' so header and item agree on the mail's age.
    ''' </summary>
    Private Shared Sub AddMail(mailbox As StoreMailbox, subject As String, daysAgo As Integer)
        Dim sent = Date.Now.AddDays(-daysAgo)
        ' Each mail gets a fresh GUID Message-ID, so repeated calls never collide; the time is
        ' converted to UTC first because the "r" pattern labels whatever it formats as GMT without
        ' converting it.
        Dim mime = "From: bob@archive.test" & vbCrLf & "To: alice@archive.test" & vbCrLf & "Subject: " & subject & vbCrLf &
            "Date: " & sent.ToUniversalTime().ToString("r") & vbCrLf & "Message-ID: <" & Guid.NewGuid().ToString("N") & "@archive.test>" & vbCrLf &
            "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & subject & " body" & vbCrLf
        mailbox.GetFolder(StoreMailbox.Inbox).AddItem(Encoding.UTF8.GetBytes(mime), New StoreItem With {.ReceivedTime = sent, .SentTime = sent, .LastModifiedTime = sent})
    End Sub

    ''' <summary>Runs test inside a request, with a master database and a store holding the service mailbox, alice and her mails.</summary>
    Private Shared Sub WithExchange(test As Action(Of MailStore, String))
        ' MailStore.DefaultPath is shared static state: it is saved here and put back in the
        ' Finally, so pointing it at this test's temp folder does not leak into later tests, even
        ' when the test fails.
        Dim savedStore = MailStore.DefaultPath
        WithMasterDb(
            Sub(db, folder)
                ' The request scope is needed later: ArchivedMails writes into
                ' HttpContext.Current.Session, which only exists inside a request.
                Using New RequestScope(folder)
                    MailStore.DefaultPath = Path.Combine(folder, "exchange")
                    Try
                        Dim store = MailStore.Open()
                        ' The readers below sign in as svc-archive yet open alice's mailbox, so
                        ' the service mailbox is allowed to impersonate.
                        Dim service = store.CreateMailbox("svc-archive@archive.test", "Archive Service", "Service.Pass1", "svc-archive", "ARCHIVE\svc-archive")
                        service.CanImpersonate = True
                        service.Save()
                        Dim alice = store.CreateMailbox("alice@archive.test", "Alice Archer", "Alice.Pass1", "alice", "ARCHIVE\alice")
                        ' The mails are 75, 40 and 20 days old; FindReadAndDelete's window of 50
                        ' to 10 days ago takes the 40- and 20-day mails and leaves "Quarterly
                        ' figures", and the refused-restore test counts exactly these three.
                        AddMail(alice, "Quarterly figures", 75)
                        AddMail(alice, "Lunch on Friday", 40)
                        AddMail(alice, "Project kickoff", 20)
                        ' The same server and service account go into both the master preferences
                        ' and gSettings.GlobalSettings, so code reading either one sees matching
                        ' values.
                        With db.Preferences.Instance
                            .ExchangeServer = "127.0.0.1"
                            .ExchangeUser = "svc-archive"
                            .ExchangePassword = "Service.Pass1"
                            .ExchangeDomain = "ARCHIVE"
                        End With
                        With gSettings.GlobalSettings
                            .User = "svc-archive"
                            .Password = "Service.Pass1"
                            .Domain = "ARCHIVE"
                            .EWSMail = "svc-archive@archive.test"
                            .EWSServerUrl = "127.0.0.1"
                            .ExchangeServer = "127.0.0.1"
                        End With
                        test(store, folder)
                    Finally
                        MailStore.DefaultPath = savedStore
                    End Try
                End Using
            End Sub)
    End Sub

    Private Shared Function ServiceAccount() As clsWebService
        Return New clsWebService("svc-archive", "Service.Pass1", "ARCHIVE", False, False)
    End Function

    <Fact>
    Public Sub ServiceAccountOpensTheServiceMailbox()
        WithExchange(
            Sub(store, folder)
                Dim ws = ServiceAccount()
                ' Success means both the True return and myServiceMailbox holding the address the
                ' service mailbox was created with.
                Assert.True(ws.InitServiceMailbox())
                Assert.Equal("svc-archive@archive.test", ws.myServiceMailbox.EmailAddress)
            End Sub)
    End Sub

    <Fact>
    Public Sub LogOnToAMailboxTakesItsPasswordAndRefusesAWrongOne()
        WithExchange(
            Sub(store, folder)
                Dim ws = ServiceAccount()
                Assert.True(ws.LogOnAnotherMailBoxWithDefCred("alice", "Alice.Pass1", "ARCHIVE", "alice@archive.test"))
                ' A wrong password is not reported as False but as an exception whose message
                ' carries the HTTP 401 status text.
                Dim refused = Assert.ThrowsAny(Of Exception)(Function() ws.LogOnAnotherMailBoxWithDefCred("alice", "Wrong.Pass1", "ARCHIVE", "alice@archive.test"))
                Assert.Contains("(401) Unauthorized", refused.Message)
            End Sub)
    End Sub

    ''' <summary>What the archiver does with a reader: find a date range, read each mail's MIME, delete it.</summary>
    Private Shared Sub FindReadAndDelete(reader As IMessageReader, store As MailStore)
        ' The readers are driven in this order: Open, then FindMessages, then ReadMessage and
        ' DeleteMessage for each item found.
        reader.Open()
        ' ToList copies the results first, so the deletes inside the loop run over a fixed set of
        ' items.
        Dim found = reader.FindMessages(New SearchOptions With {.FromTime = Date.Now.AddDays(-50), .ToTime = Date.Now.AddDays(-10)}).ToList()
        Dim subjects As New List(Of String)
        For Each item In found
            Using stream As New MemoryStream()
                Assert.Equal(MessageType.Mime, reader.ReadMessage(item, stream))
                ' Rewinds the stream the reader wrote into, so the MIME parser starts at the first
                ' byte.
                stream.Position = 0
                subjects.Add(New Independentsoft.Email.Mime.Message(stream).Subject)
            End Using
            Assert.True(reader.DeleteMessage(item))
        Next
        ' Subjects are sorted before comparing, so the test does not depend on the order the
        ' reader returns mails in.
        Assert.Equal({"Lunch on Friday", "Project kickoff"}, subjects.OrderBy(Function(s) s))
        ' Only the 75-day mail is left in the store's Inbox: DeleteMessage removed the originals
        ' in the window and nothing outside it.
        Assert.Equal({"Quarterly figures"}, store.FindMailbox("alice").GetFolder(StoreMailbox.Inbox).GetItems().Select(Function(i) New Independentsoft.Email.Mime.Message(i.GetMime()).Subject))
    End Sub

    <Fact>
    Public Sub WebserviceReaderFindsReadsAndDeletesTheMailsOfADateRange()
        WithExchange(
            Sub(store, folder)
                ' The EWS reader signs in with the service account but is pointed at alice's
                ' mailbox through User and UserMail.
                FindReadAndDelete(New WebserviceMailbox() With {.User = New User("alice") With {.Mail = "alice@archive.test"}, .UserMail = "alice@archive.test",
                    .Server = "127.0.0.1", .Username = "svc-archive", .Password = "Service.Pass1", .Domain = "ARCHIVE"}, store)
            End Sub)
    End Sub

    <Fact>
    Public Sub WebdavReaderFindsReadsAndDeletesTheMailsOfADateRange()
        WithExchange(
            Sub(store, folder)
                ' The WebDAV reader gets its Exchange folder from the master preferences'
                ' Exchange2003Ext value rather than from a user address.
                Dim prefs = MasterDB.Preferences.Instance
                FindReadAndDelete(New WebdavMailbox() With {.User = New User("alice") With {.Mail = "alice@archive.test"}, .ExchangeFolder = prefs.Exchange2003Ext,
                    .Server = "127.0.0.1", .Username = "svc-archive", .Password = "Service.Pass1", .Domain = "ARCHIVE"}, store)
            End Sub)
    End Sub

    ''' <summary>The viewer's state after opening alice's storage: the mail kept as .eml and as .msg.</summary>
    Private Shared Function ArchivedMails(folder As String, storageData As StoragesData) As ArchiveMailItem()
        ' Saves MailFormatTests.Mail twice into a new storage, once as MIME and once converted to
        ' MSG, then builds one viewer item per index row, so every restore has to work for both
        ' formats.
        Dim bytes = Encoding.UTF8.GetBytes(MailFormatTests.Mail)
        Dim source As New Independentsoft.Email.Mime.Message(bytes)
        Dim items As New List(Of ArchiveMailItem)
        Using storage = MailFormatTests.NewStorage(storageData.Path, storageData.Name)
            storage.SaveMessage(MailFormatTests.Info(source), New MemoryStream(bytes), MessageType.Mime)
            storage.SaveMessage(MailFormatTests.Info(source), New MemoryStream(MessageConverter.ConvertMessageStream(bytes, MessageType.Mime, MessageType.Msg)), MessageType.Msg)
            For Each row In storage.Index.ArchiveTable
                items.Add(ArchiveMailItem.CreateItem(row, storageData))
            Next
        End Using
        ' The restore receives only an item ID and a storage name, so everything else it needs
        ' comes from this shared gSettings state and the session.
        gSettings.MyMessages = items
        gSettings.CurrentUser = New UserPreferencesData With {.sAMAccountName = "alice", .EmailAddress = "alice@archive.test"}
        gSettings.mySelected_user = New User("alice") With {.Mail = "alice@archive.test"}
        ' The session's CIArchiveTempPath points at a folder that is created under the test
        ' folder, so files written there are removed along with it.
        HttpContext.Current.Session("CIArchiveTempPath") = Directory.CreateDirectory(Path.Combine(folder, "temp")).FullName
        Return items.ToArray()
    End Function

    <Fact>
    Public Sub ArchivedMailIsRestoredToTheUsersInbox()
        WithExchange(
            Sub(store, folder)
                Dim storageData = New StoragesData With {.Name = "alice[alice@archive.test]_2024_1", .Path = Path.Combine(folder, "storages")}
                ' The restore goes through gSettings.cWS, here the working service account; the
                ' refused-restore test swaps in a wrong password.
                gSettings.cWS = ServiceAccount()
                Dim inbox = store.FindMailbox("alice").GetFolder(StoreMailbox.Inbox)
                Dim archived = ArchivedMails(folder, storageData)
                ' As the viewer lists them (by storage), then as a search finds them (in an open storage).
                Using storage = MailStorage.GetStorage(storageData.Path, storageData.Name)
                    ' Each pass replaces gSettings.MyMessages with its own item set, so the IDs
                    ' handed to the restore are looked up among that pass's items.
                    For Each items In {archived, archived.Select(Function(i) ArchiveMailItem.CreateItem(i, Nothing, storage)).ToArray()}
                        gSettings.MyMessages = items.ToList()
                        For Each item In items
                            ' Snapshots the Inbox IDs so the restored item is the one new ID;
                            ' Single fails if the restore added no item or more than one.
                            Dim before = inbox.GetItems().Select(Function(i) i.Id).ToList()
                            Assert.True(clsCIArchiveWeb.RestoreMyMessageByWeb(item.Id, storageData.Name))
                            Dim restored = inbox.GetItems().Single(Function(i) Not before.Contains(i.Id))
                            Dim mime As New Independentsoft.Email.Mime.Message(restored.GetMime())
                            ' The .eml and the .msg copy must both come back as the same MIME
                            ' mail, so subject, sender and attachment survive the MSG conversion.
                            Assert.Equal("Quarterly figures", mime.Subject)
                            Assert.Equal("bob@archive.test", mime.From.EmailAddress)
                            ' Trim removes surrounding white space from the Received value before
                            ' its prefix is checked.
                            Assert.StartsWith("ci-archive restore tool;", mime.Headers(Independentsoft.Email.Mime.StandardHeader.Received).Value.Trim())
                            Assert.Equal({"figures.csv"}, mime.GetAttachments().Select(Function(a) a.GetFileName()))
                        Next
                    Next
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub RestoreRefusedByExchangeIsReportedAsFailed()
        WithExchange(
            Sub(store, folder)
                Dim storageData = New StoragesData With {.Name = "alice[alice@archive.test]_2024_1", .Path = Path.Combine(folder, "storages")}
                ' With the wrong password Exchange refuses the service account, and the restore
                ' must answer False instead of throwing.
                gSettings.cWS = New clsWebService("svc-archive", "Wrong.Pass1", "ARCHIVE", False, False)
                For Each item In ArchivedMails(folder, storageData)
                    Assert.False(clsCIArchiveWeb.RestoreMyMessageByWeb(item.Id, storageData.Name))
                Next
                ' The Inbox still holds only the three mails WithExchange added, so no failed
                ' restore left a partial item behind.
                Assert.Equal(3, store.FindMailbox("alice").GetFolder(StoreMailbox.Inbox).ItemCount)
            End Sub)
    End Sub

End Class
