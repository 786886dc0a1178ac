Imports System.Net
Imports System.Text.RegularExpressions
Imports ExchangeStore

''' <summary>
''' The archive viewer (Default.aspx) over HTTP as alice uses it, on her mails archived by the run she
''' starts from ArchiveUserPage.aspx: her storages, folders and mails, a mail with its cc, bcc, inline
''' image and attachment, the search, a folder over all years, open/save as .msg, the restore into her
''' Inbox (Exchange stand-in), the reading pane; Information and About.
''' </summary>
<Collection("Portal")>
Public Class ViewerTests
    Implements IClassFixture(Of ViewerTests.ArchivedMailbox)

    ''' <summary>
    ''' The subject is what the fixture polls for and what the tests use to pick the mail out of
    ''' grids and files.
    ''' </summary>
    Private Const Subject As String = "Harbour visit"
    ''' <summary>
    ''' The inline image's base64 payload goes into the MIME part and is expected back verbatim in
    ''' the page's data URI.
    ''' </summary>
    Private Shared ReadOnly Image As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg=="
    ''' <summary>
    ''' Postbacks that carry only an event target and argument send no extra fields.
    ''' </summary>
    Private Shared ReadOnly Empty As New Dictionary(Of String, String)

    ''' <summary>
    ''' Puts a mail with cc, bcc, an inline image and an attachment into alice's Inbox; alice starts the
    ''' archiving run from ArchiveUserPage.aspx, and the fixture waits until the mail shows in her Inbox.
    ''' </summary>
    Public Class ArchivedMailbox
        ''' <summary>
        ''' xUnit builds this fixture once, before the first test of the class, so each test sees
        ''' the mail already archived.
        ''' </summary>
        Public Sub New()
            ' The parts nest as mixed, then related (HTML plus the image its cid: reference points
            ' to), then a plain-text attachment; the Date header is RFC 1123 in the invariant
            ' culture.
            Dim mime = String.Join(vbCrLf, "From: Bob Baker <bob@archive.test>", "To: Alice Archer <alice@archive.test>",
                "Cc: Carol Cloud <carol@archive.test>", "Bcc: Journal Mailbox <journal@archive.test>", "Subject: " & Subject,
                "Date: " & Date.UtcNow.ToString("r", Globalization.CultureInfo.InvariantCulture), "Message-ID: <harbour.visit@archive.test>",
                "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""mixed""", "", "--mixed",
                "Content-Type: multipart/related; boundary=""related""", "", "--related", "Content-Type: text/html; charset=utf-8", "",
                "<html><body><p>The harbour tour starts at nine.</p><p>Grüße, Bob</p><img src=""cid:logo.png@archive.test""></body></html>", "--related",
                "Content-Type: image/png; name=""logo.png""", "Content-Disposition: inline; filename=""logo.png""",
                "Content-ID: <logo.png@archive.test>", "Content-Transfer-Encoding: base64", "", Image, "--related--", "--mixed",
                "Content-Type: text/plain; name=""notes.txt""", "Content-Disposition: attachment; filename=""notes.txt""", "",
                "Bring a jacket.", "--mixed--", "")
            ' The mail is written straight into the user's Inbox in the store under the run
            ' folder, where the archiving run will find it.
            Dim inbox = MailStore.Open(Path.Combine(PortalFixture.RunFolder, "exchange")).FindMailbox("alice@archive.test").GetFolder(StoreMailbox.Inbox)
            Dim item = inbox.AddItem(Encoding.UTF8.GetBytes(mime))
            item.IsRead = True
            item.ReceivedTime = Date.Now
            item.SentTime = Date.Now
            item.Save()

            Dim alice = SignIn()
            alice.Get("ArchiveUserPage.aspx")
            ' The button is found through its UniqueID, because a postback field has to be named
            ' that way for the page to raise the click.
            alice.Post(New Dictionary(Of String, String) From {{Uid(alice.Html, "btOpen"), "Start archiving"}})
            ' The fixture checks once a second, about 120 times, and each check signs in afresh
            ' with Folder.
            For i = 1 To 120
                Threading.Thread.Sleep(1000)
                Try
                    ' An XunitException from NodePath only means the storage or Inbox node does
                    ' not exist yet, so it is swallowed and the next attempt follows.
                    If Folder("Inbox").Html.Contains(Subject) Then Return
                Catch ex As Xunit.Sdk.XunitException
                End Try
            Next
            Throw New TimeoutException("The archiving run stored no " & Subject)
        End Sub
    End Class

    Private Shared Function SignIn() As PortalClient
        Dim c As New PortalClient()
        c.Get("logon.aspx")
        c.Post(New Dictionary(Of String, String) From {{"txtUser", "alice"}, {"txtPass", "Alice.Pass1"}, {"btnLogin", "Sign in"}})
        Return c
    End Function

    ''' <summary>The UniqueID of a control, found in the page by its ID.</summary>
    Private Shared Function Uid(page As String, id As String) As String
        ' The match is the full "$"-separated name ending in "$" plus id, for example a$b$btOpen
        ' for btOpen; \b stops btOpen matching btOpenAll, and no match gives "".
        Return Regex.Match(page, "[\w$]*\$" & id & "\b").Value
    End Function

    ''' <summary>The index path of the tree node with this text.</summary>
    Private Shared Function NodePath(page As String, text As String) As String
        ' Each piece after the first begins with one tree node's li, so its first rtText span
        ' holds that node's own text.
        For Each part In page.Split({"<li class=""rtLI"""}, StringSplitOptions.None).Skip(1)
            If WebUtility.HtmlDecode(Regex.Match(part, "class=""rtText[^""]*""[^>]*>([^<]*)<").Groups(1).Value) = text Then
                ' data-path holds node indexes joined by colons, as in "0:2", and the tree's
                ' postback arguments use this form.
                Return Regex.Match(part, "data-path=""([\d:]+)""").Groups(1).Value
            End If
        Next
        ' Because this is an XunitException, it fails a test as an assertion would, and the
        ' fixture's polling loop can catch it.
        Throw New Xunit.Sdk.XunitException("No tree node " & text)
    End Function

    ''' <summary>The grid's rows, each as its cells' texts joined by "|".</summary>
    Private Shared Function Rows(page As String) As List(Of String)
        ' Only rows with data-index count; each closing td turns into "|" before the tags are
        ' stripped, so "<td>a</td><td>b</td>" reads "a|b|".
        Return Regex.Matches(page, "<tr[^>]*data-index=""\d+""[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)() _
            .Select(Function(m) WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value.Replace("</td>", "|"), "<[^>]+>", ""))).ToList()
    End Function

    Private Shared ReadOnly Property Storage As String
        Get
            ' The fixture's mail is archived with the current date, so it sits in this year's
            ' storage, whose tree node reads year + "_1".
            Return Date.Now.Year & "_1"
        End Get
    End Property

    ''' <summary>alice signed in, her storage of this year expanded and the given folder clicked.</summary>
    Private Shared Function Folder(name As String) As PortalClient
        Dim c = SignIn()
        ' The page is expanded first, and the Inbox path is read from the new page, because the
        ' folder nodes only appear after expansion.
        c.Post(Empty, Uid(c.Html, "RadTreeView1"), "Expand:" & NodePath(c.Html, Storage))
        c.Post(Empty, Uid(c.Html, "RadTreeView1"), "Click:" & NodePath(c.Html, name))
        Return c
    End Function

    ''' <summary>The Inbox with the test mail clicked in the grid.</summary>
    Private Shared Function Opened() As PortalClient
        Dim c = Folder("Inbox")
        ' The grid's row index is the position among rows with data-index, which is the same list
        ' Rows builds.
        c.Post(Empty, Uid(c.Html, "RadGrid1"), "RowClick$" & Rows(c.Html).FindIndex(Function(r) r.Contains(Subject)))
        Return c
    End Function

    Private Shared Sub Search(c As PortalClient, text As String)
        ' The "$c" field names the checked tree node, which restricts the search to this year's
        ' storage.
        c.Post(New Dictionary(Of String, String) From {{Uid(c.Html, "hdnSearch"), text}, {Uid(c.Html, "btnSearch"), ""},
                                                         {Uid(c.Html, "RadTreeView1") & "$c", NodePath(c.Html, Storage)}})
    End Sub

    <Fact>
    Public Sub BrowsesHerStoragesTheirFoldersAndAFoldersMails()
        Dim c = SignIn()
        c.Post(Empty, Uid(c.Html, "RadTreeView1"), "Expand:" & NodePath(c.Html, Storage))
        ' NodePath throws when there is no node, so this line asserts that Sent Items is in the
        ' expanded tree.
        NodePath(c.Html, "Sent Items")
        c.Post(Empty, Uid(c.Html, "RadTreeView1"), "Click:" & NodePath(c.Html, "Inbox"))
        Assert.Contains(Rows(c.Html), Function(r) r.Contains("|Bob Baker|") AndAlso r.Contains("|" & Subject & "|"))
        Assert.Contains(Rows(c.Html), Function(r) r.Contains("|Quarterly figures|1|"))
        Assert.DoesNotContain(Rows(c.Html), Function(r) r.Contains("Re: Lunch on Friday"))
    End Sub

    <Fact>
    Public Sub ShowsAClickedMailWithItsRecipientsInlineImageAndAttachments()
        Dim page = Opened().Html
        ' The page must show the subject heading, the sender, the recipients (cc and bcc
        ' included), the HTML body and the inline image's data URI.
        For Each shown In {"<h3>" & Subject & "</h3>", "Bob Baker [bob@archive.test]", "Sent:", CStr(Date.Now.Year), "Alice Archer [alice@archive.test]",
                           "Carol Cloud", "Journal Mailbox", "Attachments:", "The harbour tour starts at nine.", "data:image/jpeg;base64," & Image}
            Assert.Contains(shown, page)
        Next
        ' The attachment goes by its MSG file name (PR_ATTACH_FILENAME, 8.3 and upper case).
        Assert.Contains("notes.txt", page, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub SearchesTheCheckedStorageWithProgressAndResetsOnAnEmptyText()
        Dim c = SignIn()
        ' The form action is changed so that the search postback carries RadUrid, and the progress
        ' handler can be asked below under the same id.
        c.Html = c.Html.Replace("action=""Default.aspx""", "action=""Default.aspx?RadUrid=viewer-search""")
        ' box reads the current c.Html each time it is called, so it always shows the latest
        ' search box.
        Dim box = Function() Regex.Match(c.Html, "<input[^>]*id=""RadTbSearchString""[^>]*>").Value
        Search(c, "harbour")
        Assert.Contains("1 email(s) found.", c.Html)
        Assert.Contains(Rows(c.Html), Function(r) r.Contains(Subject))
        Assert.Contains("<span class=highlight>Harbour</span>", c.Html)
        Assert.Contains("value=""harbour""", box())
        c.Get("Telerik.RadUploadProgressHandler.ashx?RadUrid=viewer-search")
        Assert.Contains("1 email(s) found.", c.Html)
        Assert.Contains(Subject, c.Html)
        ' The page is reloaded so that the UniqueIDs and the tree path are read from a fresh page
        ' before the next search.
        c.Get("Default.aspx")
        Search(c, "zeppelin")
        Assert.Contains("0 email(s) found.", c.Html)
        Assert.Empty(Rows(c.Html))
        Search(c, "")
        Assert.DoesNotContain("class=highlight", c.Html)
        ' An empty search clears both the highlighting and the value of the search box.
        Assert.DoesNotContain("value=", box())

        ' In German, the toolbar's item texts change and are kept over the postback.
        c.Get("Default.aspx")
        ' The language combo box is posted as its own event target, so the change happens on the
        ' server.
        c.Post(New Dictionary(Of String, String) From {{Uid(c.Html, "RadCbLang"), "de"}}, Uid(c.Html, "RadCbLang"))
        Search(c, "harbour")
        Assert.Contains("1 E-Mail(s) gefunden.", c.Html)
    End Sub

    <Fact>
    Public Sub ShowsAFolderOverAllYearsFromTheTreesContextMenu()
        Dim c = SignIn()
        c.Post(Empty, Uid(c.Html, "RadTreeView1"), "Expand:" & NodePath(c.Html, Storage))
        ' The third part of the argument, 0, picks the first context-menu item, which lists the
        ' folder across all of the user's storages, so mails from other years show up too.
        c.Post(Empty, Uid(c.Html, "RadTreeView1"), "Ctx:" & NodePath(c.Html, "Inbox") & ":0")
        Assert.Contains(Rows(c.Html), Function(r) r.Contains(Subject))
        Assert.Contains(Rows(c.Html), Function(r) r.Contains("Project kickoff"))
        Assert.DoesNotContain(Rows(c.Html), Function(r) r.Contains("Re: Lunch on Friday"))
    End Sub

    <Fact>
    Public Sub SavesTheMailAsMsgNamedAfterItsSubject()
        Dim c = Opened()
        ' Item 0 of the context menu saves the mail as a file, and item 1 (used below) restores
        ' it.
        c.Post(Empty, Uid(c.Html, "RadContextMenu1"), "0")
        Assert.EndsWith("/Download.aspx", c.LastUrl)
        ' The space in the subject becomes an underscore in the file name.
        Assert.Equal("attachment; filename=Harbour_visit.msg", c.LastHeaders("Content-Disposition"))
        ' .msg files are OLE compound files, and their first four bytes are the compound-file
        ' signature D0 CF 11 E0.
        Assert.Equal({&HD0, &HCF, &H11, &HE0}, c.LastBytes.Take(4).Select(Function(b) CInt(b)))
        ' The subject is searched for as UTF-16 text inside the file bytes.
        Assert.Contains(Subject, Encoding.Unicode.GetString(c.LastBytes))
    End Sub

    <Fact>
    Public Sub RestoresTheMailIntoHerInboxAndSaysSo()
        Dim c = Opened()
        c.Post(Empty, Uid(c.Html, "RadContextMenu1"), "1")
        Assert.Contains("successfully restored in &lt;Inbox&gt;", c.Html)
        Dim inbox = Path.Combine(PortalFixture.RunFolder, "exchange", "alice@archive.test", "Inbox")
        ' Each restored mail is an .eml file; the matching one must keep the subject, the inline
        ' image's Content-ID and the non-ASCII greeting.
        Assert.Contains(Directory.GetFiles(inbox, "*.eml").Select(AddressOf File.ReadAllText),
                        Function(m) m.Contains("ci-archive restore tool") AndAlso m.Contains("Subject: " & Subject) AndAlso m.Contains("Content-ID: <logo.png@archive.test>") AndAlso m.Contains("Grüße, Bob"))
    End Sub

    <Fact>
    Public Sub SwitchesTheReadingPaneAndKeepsItInACookie()
        Dim c = SignIn()
        Dim splitter = Function() Regex.Match(c.Html, "id=""\w*RadSplitter2""[^>]*").Value
        ' The button is posted under its UniqueID; any value is enough to raise the click.
        c.Post(New Dictionary(Of String, String) From {{Uid(c.Html, "btnSwitchVertical"), "x"}})
        Assert.Contains("flex-direction:row", splitter())
        ' A plain GET carries no postback, so the layout that survives it comes from the cookie.
        c.Get("Default.aspx")
        Assert.Contains("flex-direction:row", splitter())
        c.Post(New Dictionary(Of String, String) From {{Uid(c.Html, "btnSwitchHorizontal"), "x"}})
        c.Get("Default.aspx")
        Assert.Contains("flex-direction:column", splitter())
    End Sub

    <Fact>
    Public Sub InformationListsHerStoragesWithSizesAndAboutTheVersion()
        Dim c = SignIn()
        c.Get("Information.aspx")
        ' The single row reads the storage name, then two sizes in MB, each followed by "|".
        Assert.Matches("alice\[alice@archive\.test\]_" & Storage & "\|\s*\d+ MB\s*\|\s*\d+ MB\s*\|", Rows(c.Html).Single())
        c.Get("About.aspx")
        Assert.Contains("Version: " & GALVENO.Archive.modBase.myProductVersion, c.Html)
        Assert.Contains(GALVENO.Archive.modBase.myCopyright, c.Html)
    End Sub
End Class
