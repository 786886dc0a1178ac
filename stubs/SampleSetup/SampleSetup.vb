' Makes the sample setup of a run folder (see README): the Exchange stand-in's store with the service
' mailbox and the users' mailboxes holding a few mails, the master database's settings and users, the
' users' contact records in the service mailbox and the settings file, each through the project's
' own classes (MasterDb, clsWebService.Service_Contact_Create, ModXML.XMLWriter with CryptEncryptCI).
' Usage: mono SampleSetup.exe <run folder>   (the master database file must exist with its schema)
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports ExchangeStore
Imports GALVENO.Archive
Imports GALVENO.Archive.DB.Master

Module SampleSetup
    Public Const Domain As String = "archive.test"

    Sub Main(args As String())
        Dim run = Path.GetFullPath(args(0))
        ' gSettings keeps its values in the session of the current request. Under Mono the
        ' configuration is read through that request only when the domain names an application.
        AppDomain.CurrentDomain.SetData(".appPath", run)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingVirtualPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingInstallDir", Path.GetDirectoryName(GetType(Object).Assembly.Location))
        Dim context As New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("setup", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        ' The trace goes to the run folder: a request's ~/logs can't be mapped here.
        Directory.CreateDirectory(Path.Combine(run, "logs"))
        ModBase.traceListener = New TextWriterTraceListener(Path.Combine(run, "logs", "setup-trace.log"))

        MailStore.DefaultPath = Path.Combine(run, "exchange")
        Dim store = MailStore.Open()
        Dim service = store.CreateMailbox("svc-archive@" & Domain, "Archive Service", "Service.Pass1", "svc-archive", "ARCHIVE\svc-archive")
        service.CanImpersonate = True
        service.Save()
        Dim alice = store.CreateMailbox("alice@" & Domain, "Alice Archer", "Alice.Pass1", "alice", "ARCHIVE\alice")
        Dim bob = store.CreateMailbox("bob@" & Domain, "Bob Baker", "Bob.Pass1", "bob", "ARCHIVE\bob")
        Dim journal = store.CreateMailbox("journal@" & Domain, "Journal Mailbox", "Journal.Pass1", "journal", "ARCHIVE\journal")
        AddMail(alice, StoreMailbox.Inbox, "bob", "alice", "Quarterly figures", "Here are the quarterly figures.", 75, "figures.csv")
        AddMail(alice, StoreMailbox.Inbox, "bob", "alice", "Lunch on Friday", "Shall we meet for lunch on Friday?", 40, Nothing)
        AddMail(alice, StoreMailbox.Inbox, "carol", "alice", "Project kickoff", "The kickoff meeting is on Monday.", 20, Nothing)
        AddMail(alice, StoreMailbox.SentItems, "alice", "bob", "Re: Lunch on Friday", "Friday works for me.", 39, Nothing)
        AddMail(bob, StoreMailbox.Inbox, "alice", "bob", "Re: Lunch on Friday", "Friday works for me.", 39, Nothing)
        AddMail(bob, StoreMailbox.SentItems, "bob", "alice", "Quarterly figures", "Here are the quarterly figures.", 75, "figures.csv")
        AddJournalReport(journal, "bob", "alice", "Quarterly figures", "Here are the quarterly figures.", 75)
        AddJournalReport(journal, "alice", "bob", "Re: Lunch on Friday", "Friday works for me.", 39)
        ' carol's archive is her IMAP mailbox; she signs in to the portal like the others.
        store.CreateMailbox("carol@" & Domain, "Carol Cloud", "Carol.Pass1", "carol", "ARCHIVE\carol")

        ' The settings the settings file carries, and the master database beside it.
        gSettings.XmlFilePath = Path.Combine(run, "ci-archive.xml")
        With gSettings.GlobalSettings
            .User = "svc-archive"
            .Password = "Service.Pass1"
            .Domain = "ARCHIVE"
            .EWSMail = "svc-archive@" & Domain
            .EWSServerUrl = "127.0.0.1"
            .ExchangeServer = "127.0.0.1"
            .ExchangeSrvVersion = "2013"
            .UseSSL2010 = False
        End With
        ModXML.INI_StartUpLanguage = "en"
        ModXML.INI_ADController = "127.0.0.1"
        ModXML.INI_DatabasePath = run
        ModBase.connectMasterDB()

        Dim prefs = ModBase.MasterDB.Preferences.Instance
        prefs.ExchangeServer = "127.0.0.1"
        prefs.ExchangeServerVersion = "2013"
        prefs.ExchangeDomain = Domain
        prefs.ExchangeUser = "svc-archive"
        prefs.ExchangePassword = "Service.Pass1"
        prefs.EWSMail = "svc-archive@" & Domain
        prefs.EWSServerUrl = "127.0.0.1"
        prefs.UseSSL = False
        prefs.UseSSL2007 = False
        prefs.UseSSL2010 = False
        prefs.ArchiveOptions.DefaultPath = Path.Combine(run, "storages")
        prefs.ArchiveOptions.DefaultClosedPath = Path.Combine(run, "storages-closed")
        prefs.PathToLog = Path.Combine(run, "logs")
        ModBase.MasterDB.Preferences.SavePreferences()
        ModXML.XMLWriter(gSettings.XmlFilePath)

        AddUser("alice", "Alice", "Archer", Nothing, "CN=ArchiveUsers,CN=Users,DC=archive,DC=test")
        ' Bob's mailbox is shared with the members of ArchiveUsers: alice may open it (OtherMailboxPage).
        AddUser("bob", "Bob", "Baker", Sub(up) up.Share1 = "ArchiveUsers", "CN=ArchiveUsers,CN=Users,DC=archive,DC=test")
        AddUser("journal", "Journal", "Mailbox", Sub(up) up.IsJournalMailbox = True)
        AddUser("carol", "Carol", "Cloud", Sub(up)
                                               up.IsCloud = True
                                               up.CloudOptions.CloudType = CloudOptions.CloudTypeEnum.Imap
                                               up.CloudOptions.CloudServer = "127.0.0.1"
                                               up.CloudOptions.Username = "carol@" & Domain
                                               up.CloudOptions.Password = "Carol.Pass1"
                                               up.CloudOptions.UseSSL = False
                                           End Sub)
        Console.WriteLine("Sample setup made in " & run)
    End Sub

    ''' <summary>A user's row in the master database and the contact record the sign-in looks up (with the
    ''' user's directory entry and groups, as the directory holds them).</summary>
    Private Sub AddUser(login As String, givenName As String, surname As String, customize As Action(Of UserPreferencesData), ParamArray memberOf As String())
        Dim mail = login & "@" & Domain
        Dim up As New UserPreferencesData() With {.sAMAccountName = login, .EmailAddress = mail, .OurDisplayname = givenName & " " & surname, .UserType = UserType.Mailbox,
            .ArchiveOptions = ModBase.MasterDB.Preferences.Instance.ArchiveOptions}
        If customize IsNot Nothing Then customize(up)
        ModBase.MasterDB.UserPreferences.InsertItem(up)
        Dim user As New User(login) With {.Mail = mail, .givenName = givenName, .sn = surname, .DisplayName = givenName & " " & surname, .UserPrincipalName = mail,
            .DistinguishedName = "CN=" & givenName & " " & surname & ",CN=Users,DC=archive,DC=test"}
        user.MemberOf.AddRange(memberOf)
        If gSettings.cWS Is Nothing Then
            gSettings.cWS = New clsWebService(gSettings.GlobalSettings.User, gSettings.GlobalSettings.Password, gSettings.GlobalSettings.Domain, False, False)
        End If
        If Not gSettings.cWS.Service_Contact_Create(user) Then Throw New InvalidOperationException("The contact of " & mail & " was not written.")
    End Sub

    ''' <summary>A journal report as Exchange writes it: the envelope's text names the original, which is attached.</summary>
    Private Sub AddJournalReport(mailbox As StoreMailbox, from As String, [to] As String, subject As String, body As String, daysAgo As Integer)
        Dim original = MailText(from, [to], subject, body, daysAgo, Nothing)
        Dim messageId = RegularExpressions.Regex.Match(original, "Message-ID: (<[^>]*>)").Groups(1).Value
        Dim envelope = MailText("journal", "journal", subject, "", daysAgo, Nothing)
        envelope = envelope.Substring(0, envelope.IndexOf("Content-Type: ")) & "Content-Type: multipart/mixed; boundary=""report""" & vbCrLf & vbCrLf &
            "--report" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf &
            "Sender: " & from & "@" & Domain & vbCrLf & "Subject: " & subject & vbCrLf & "Message-ID: " & messageId & vbCrLf & "To: " & [to] & "@" & Domain & vbCrLf & vbCrLf &
            "--report" & vbCrLf & "Content-Type: message/rfc822" & vbCrLf & "Content-Disposition: attachment" & vbCrLf & vbCrLf & original & "--report--" & vbCrLf
        AddItem(mailbox, StoreMailbox.Inbox, envelope, daysAgo)
    End Sub

    Private Sub AddMail(mailbox As StoreMailbox, folder As String, from As String, [to] As String, subject As String, body As String, daysAgo As Integer, attachment As String)
        AddItem(mailbox, folder, MailText(from, [to], subject, body, daysAgo, attachment), daysAgo)
    End Sub

    Private Function MailText(from As String, [to] As String, subject As String, body As String, daysAgo As Integer, attachment As String) As String
        Dim sent = Date.Now.AddDays(-daysAgo)
        Dim text As New StringBuilder()
        text.Append("From: " & from & "@" & Domain & vbCrLf & "To: " & [to] & "@" & Domain & vbCrLf & "Subject: " & subject & vbCrLf)
        text.Append("Date: " & sent.ToString("ddd, dd MMM yyyy HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture).Remove(29, 1) & vbCrLf)
        text.Append("Message-ID: <" & Guid.NewGuid().ToString("N") & "@" & Domain & ">" & vbCrLf & "MIME-Version: 1.0" & vbCrLf)
        If attachment Is Nothing Then
            text.Append("Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & body & vbCrLf)
        Else
            text.Append("Content-Type: multipart/mixed; boundary=""part""" & vbCrLf & vbCrLf & "--part" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & body & vbCrLf)
            text.Append("--part" & vbCrLf & "Content-Type: text/csv; name=""" & attachment & """" & vbCrLf & "Content-Disposition: attachment; filename=""" & attachment & """" & vbCrLf & vbCrLf)
            text.Append("quarter;sum" & vbCrLf & "1;100" & vbCrLf & "--part--" & vbCrLf)
        End If
        Return text.ToString()
    End Function

    Private Sub AddItem(mailbox As StoreMailbox, folder As String, mime As String, daysAgo As Integer)
        Dim sent = Date.Now.AddDays(-daysAgo)
        Dim item = mailbox.GetFolder(folder).AddItem(Encoding.UTF8.GetBytes(mime), Nothing)
        item.ItemClass = "IPM.Note"
        item.IsRead = True
        item.ReceivedTime = sent
        item.SentTime = sent
        item.Save()
    End Sub
End Module
