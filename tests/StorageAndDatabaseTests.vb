Imports System.Diagnostics
Imports GALVENO.Archive
Imports GALVENO.Archive.DB
Imports GALVENO.Archive.DB.Mailbox
Imports GALVENO.Archive.DB.Master

''' <summary>A master database made from its schema (src/App_Data/ci-archive.sql) in a temp folder.</summary>
Friend Module TestDatabase
    Public Function CreateMasterDb(folder As String) As MasterDb
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, "ci-archive.mdb")
        Dim info As New ProcessStartInfo("sqlite3", """" & file & """") With {.UseShellExecute = False, .RedirectStandardInput = True}
        Using p = Process.Start(info)
            p.StandardInput.Write(IO.File.ReadAllText(Path.Combine(PortalFixture.Root, "src", "App_Data", "ci-archive.sql")))
            p.StandardInput.Close()
            p.WaitForExit()
        End Using
        Return OpenMasterDb(folder)
    End Function

    ''' <summary>With the connection string ModBase.connectMasterDB builds.</summary>
    Public Function OpenMasterDb(folder As String) As MasterDb
        Return New MasterDb("Data Source='" & Path.Combine(folder, "ci-archive.mdb") & "';User ID=Admin; OLE DB Services = -4; Jet OLEDB:Database Password=<db-password>;Provider=" & modBase.DatabaseProvider & ";")
    End Function

    ''' <summary>Runs test with MasterDB set to a new master database, then puts the former one back.</summary>
    Public Sub WithMasterDb(test As Action(Of MasterDb, String))
        Dim folder = Path.Combine(Path.GetTempPath(), "master-" & Guid.NewGuid().ToString("N"))
        Dim saved = modBase.MasterDB
        Dim db = CreateMasterDb(folder)
        modBase.MasterDB = db
        Try
            test(db, folder)
        Finally
            modBase.MasterDB = saved
            db.Dispose()
            Directory.Delete(folder, True)
        End Try
    End Sub
End Module

''' <summary>
''' Storage and database: the master database (settings, users, storage registry), a
''' storage's index database and the storage itself, through MasterDb, AccessMailBoxDb and
''' MailStorage over the OleDb and SolFS stand-ins.
''' </summary>
Public Class StorageAndDatabaseTests

    Private Shared Function Row(subject As String, folder As String, body As String) As ArchiveData
        Return New ArchiveData With {.EntryId = Guid.NewGuid().ToString("N"), .MessageID = "<" & Guid.NewGuid().ToString("N") & "@archive.test>", .Path = folder,
            .CompleteName = folder & "/" & subject, .Subject = subject, .Body = body, .SenderEmailAddress = "bob@archive.test", .SenderName = "Bob Baker",
            .ToHeader = "<alice@archive.test>;", .MailDate = #5/14/2024 9:30:00 AM#, .RecievedDate = #5/14/2024 9:31:00 AM#, .ArchiveDate = Date.Now, .MessageClass = "IPM.Note"}
    End Function

    ''' <summary>A new index database: the blank resource, patched by UpdateDb as MailStorage.CreateStorage does.</summary>
    Private Shared Function NewIndex(folder As String) As AccessMailBoxDb
        ' The index file lives alone in its own folder, so a test can remove the whole folder once
        ' the database is disposed.
        Dim file = Path.Combine(folder, "index.cii")
        AccessDatabase.CreateBlankDatabase(file, AppSettings.StoragePass)
        ' The connection opens the blank file with the same storage password it was created with;
        ' a different password here would leave the file unreadable to the connection.
        Dim db As New AccessMailBoxDb(String.Format("Data Source='{0}';User ID=Admin;OLE DB Services=-4;Jet OLEDB:Database Password={1};Provider=" & modBase.DatabaseProvider & ";", file, AppSettings.StoragePass))
        ' UpdateDb brings the blank schema up to the current patch level; the next test expects
        ' the version to read 10 afterwards.
        db.UpdateDb()
        Return db
    End Function

    <Fact>
    Public Sub MasterPreferencesAreSavedAndReadBack()
        WithMasterDb(
            Sub(db, folder)
                ' Settings are changed on the shared Instance and only reach the database through
                ' SavePreferences.
                db.Preferences.Instance.ExchangeServer = "127.0.0.1"
                db.Preferences.Instance.ExchangePassword = "Service.Pass1"
                db.Preferences.Instance.ArchiveOptions.DefaultPath = Path.Combine(folder, "storages")
                db.Preferences.SavePreferences()
                ' A second connection to the same file proves the values were written to disk and
                ' are not only held by the first object.
                Using again = OpenMasterDb(folder)
                    Assert.Equal("127.0.0.1", again.Preferences.Instance.ExchangeServer)
                    Assert.Equal("Service.Pass1", again.Preferences.Instance.ExchangePassword)
                    Assert.Equal(Path.Combine(folder, "storages"), again.Preferences.Instance.ArchiveOptions.DefaultPath)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub UserPreferencesAreInsertedAndFoundByEmail()
        WithMasterDb(
            Sub(db, folder)
                Dim alice As New UserPreferencesData With {.sAMAccountName = "alice", .EmailAddress = "alice@archive.test", .OurDisplayname = "Alice Archer"}
                ' InsertItem assigns the Id that the lookups below are compared against.
                db.UserPreferences.InsertItem(alice)
                db.UserPreferences.InsertItem(New UserPreferencesData With {.sAMAccountName = "bob", .EmailAddress = "bob@archive.test"})
                ' By address without regard to case; a value without "@" is a login name.
                Assert.Equal(alice.Id, db.UserPreferences.GetItemByEmail("Alice@Archive.test").Id)
                ' A lookup value without "@" is matched against the login name, so this finds the
                ' same row as the address.
                Assert.Equal("Alice Archer", db.UserPreferences.GetItemByEmail("alice").OurDisplayname)
                ' An address that no row has gives Nothing, not an exception.
                Assert.Null(db.UserPreferences.GetItemByEmail("carol@archive.test"))
            End Sub)
    End Sub

    <Fact>
    Public Sub StoragesAreListedByUser()
        WithMasterDb(
            Sub(db, folder)
                For Each st In {New StoragesData With {.UserPreferencesId = 1, .Name = "alice[alice@archive.test]_2023_1", .Path = folder},
                                New StoragesData With {.UserPreferencesId = 2, .Name = "bob[bob@archive.test]_2024_1", .Path = folder},
                                New StoragesData With {.UserPreferencesId = 1, .Name = "alice[alice@archive.test]_2024_1", .Path = folder}}
                    ' Insertion order is the older storage of user 1, then user 2's storage, then
                    ' the newer storage of user 1.
                    db.Storages.InsertItem(st)
                Next
                ' Only the two rows of user 1 come back, and the storage inserted later is
                ' expected first.
                Assert.Equal({"alice[alice@archive.test]_2024_1", "alice[alice@archive.test]_2023_1"}, db.Storages.GetItemsByUserPreferencesId(1).Select(Function(s) s.Name))
            End Sub)
    End Sub

    <Fact>
    Public Sub NewIndexIsBuiltFromTheBlankResourceAndPatched()
        Dim folder = Path.Combine(Path.GetTempPath(), "index-" & Guid.NewGuid().ToString("N"))
        Using db = NewIndex(folder)
            Assert.Equal(10, db.GetDbVersion())
            ' The row is inserted before the patches, so they have to rewrite data that already
            ' exists.
            db.ArchiveTable.InsertItem(Row("Quarterly figures", "Inbox", "Figures, figures and more"))
            For Each patch In {MailboxPatches.BODY_SEARCH_OPTIMISE, MailboxPatches.PATH_MEMO, MailboxPatches.PATH_FOLDER_MEMO}
                db.ApplyPatch(patch)
            Next
            Dim item = db.ArchiveTable.GetItemsBy(ArchiveTableField.Path, "Inbox").Single()
            ' After BODY_SEARCH_OPTIMISE the body is expected to hold only its distinct lower-case
            ' words, sorted: "Figures, figures and more" becomes "and figures more".
            Assert.Equal("and figures more", item.Body)
            ' GetAllDirectories gives each distinct Path once; the single row gives a single
            ' "Inbox".
            Assert.Equal({"Inbox"}, db.ArchiveTable.GetAllDirectories())
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ArchiveRowsAreInsertedFoundUpdatedAndDeleted()
        Dim folder = Path.Combine(Path.GetTempPath(), "index-" & Guid.NewGuid().ToString("N"))
        Using db = NewIndex(folder)
            Dim table = db.ArchiveTable
            Dim figures = Row("Quarterly figures", "Inbox", "Here are the quarterly figures.")
            table.InsertItem(figures)
            table.InsertItem(Row("Lunch on Friday", "Inbox", "Shall we meet for lunch?"))
            ' The myGuid that InsertItem left on the object must match the one stored, since
            ' storages use it to find the message content.
            Assert.Equal(figures.myGuid, table.GetItemsBy(ArchiveTableField.EntryId, figures.EntryId).Single().myGuid)
            ' A trailing slash on the folder still matches both rows whose Path is "Inbox".
            Assert.Equal(2, table.GetItemsBy(ArchiveTableField.Path, "Inbox/").Count())
            ' The word is matched without regard to case, and Nothing for the folders searches
            ' every folder.
            Assert.Equal({figures.Id}, table.GetItemsByText({ArchiveTableField.Subject, ArchiveTableField.Body}, {"QUARTERLY"}, Nothing, True).Select(Function(i) i.Id))

            figures.Subject = "Quarterly figures (final)"
            figures.Path = "Inbox/Done"
            table.UpdateItem(figures)
            Assert.Equal("Quarterly figures (final)", table.GetItem(figures.Id).Subject)
            ' Once the row's Path is "Inbox/Done", a lookup for "Inbox" no longer returns it, so a
            ' subfolder does not count as its parent.
            Assert.Empty(table.GetItemsBy(ArchiveTableField.Path, "Inbox").Where(Function(i) i.Id = figures.Id))

            table.DeleteItem(figures.Id)
            Assert.Null(table.GetItem(figures.Id))
            ' Of the two rows, only the second one is left.
            Assert.Equal(1, table.GetRecordsCount())
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub TextSearchKeepsToTheFoldersForEveryWord()
        Dim folder = Path.Combine(Path.GetTempPath(), "index-" & Guid.NewGuid().ToString("N"))
        Using db = NewIndex(folder)
            ' The bodies are empty, so only the Subject can produce a match.
            Dim inbox = Row("Quarterly figures", "Inbox", "")
            db.ArchiveTable.InsertItem(inbox)
            db.ArchiveTable.InsertItem(Row("Quarterly figures", "Sent Items", ""))
            db.ArchiveTable.InsertItem(Row("Lunch on Friday", "Sent Items", ""))
            ' Any of the words, in the Inbox only.
            Assert.Equal({inbox.Id}, db.ArchiveTable.GetItemsByText({ArchiveTableField.Subject}, {"figures", "lunch"}, {"Inbox"}, False).Select(Function(i) i.Id))
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub MessageSavedInANewStorageReadsBackAfterReopening()
        WithMasterDb(
            Sub(db, folder)
                Dim alice As New UserPreferencesData With {.sAMAccountName = "alice", .EmailAddress = "alice@archive.test"}
                ' The storage path comes from the user's own DefaultPath, so the files end up
                ' under the temporary folder.
                alice.ArchiveOptions.DefaultPath = Path.Combine(folder, "storages")
                db.UserPreferences.InsertItem(alice)
                ' As the archiver does: the storage's record, then its files.
                Dim st = MailStorage.GetStorageDataForMail(#5/14/2024#, "alice@archive.test", alice)
                ' CreateStorage creates the files and also registers the storage in the global
                ' MasterDB, which WithMasterDb has pointed at db.
                MailStorage.CreateStorage(st.Path, st.Name, alice)
                ' The name is built from the login, the address and the year of the mail date,
                ' followed by "_1".
                Assert.Equal({"alice[alice@archive.test]_2024_1"}, db.Storages.GetItemsByUserPreferencesId(alice.Id).Select(Function(s) s.Name))

                Dim bytes = Encoding.UTF8.GetBytes(MailFormatTests.Mail)
                Dim guid As String
                Using storage = MailStorage.GetStorage(st.Path, st.Name)
                    ' The storage is made writable before SaveMessage is called.
                    storage.ReadOnlyStorage = False
                    ' SaveMessage stores the raw bytes and an index row built from the parsed
                    ' message, and returns the guid the bytes are kept under.
                    guid = storage.SaveMessage(MailFormatTests.Info(New Independentsoft.Email.Mime.Message(bytes)), New MemoryStream(bytes), MessageType.Mime)
                End Using
                ' Leaving the Using block closes the storage, so the next GetStorage has to open
                ' it again from disk.
                Assert.False(MailStorage.IsOpened(st.Path, st.Name))

                Using storage = MailStorage.GetStorage(st.Path, st.Name)
                    Dim item = storage.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, "<figures-1@archive.test>").Single()
                    Assert.Equal(guid, item.myGuid)
                    Assert.Equal("Quarterly figures", item.Subject)
                    Assert.Equal({"figures.csv"}, item.AttachmentNames)
                    ' The stored bytes must come back identical to the ones saved.
                    Assert.Equal(bytes, storage.GetMessageBytes(guid))
                End Using
            End Sub)
    End Sub

End Class
