Imports System.Text.RegularExpressions

''' <summary>
''' Opening another user's mailbox (OtherMailboxPage.aspx: bob's mailbox is shared with the members of
''' ArchiveUsers, alice among them), and the master page's settings window (language, skin) and feedback
''' window (a mail into the pickup folder).
''' </summary>
<Collection("Portal")>
Public Class OtherMailboxTests

    ''' <summary>The UniqueID of a control, found in the page by its ID.</summary>
    Private Shared Function Uid(page As String, id As String) As String
        Return Regex.Match(page, "[\w$]*\$" & id & "\b").Value
    End Function

    ''' <summary>The mailbox the viewer shows: the text of the tree's first node.</summary>
    Private Shared Function MailboxShown(page As String) As String
        Return Regex.Match(page, "class=""rtText[^""]*""[^>]*>([^<]*)<").Groups(1).Value
    End Function

    ''' <summary>Apply (0) or Cancel (1) of the page's toolbar, as its script sends them.</summary>
    Private Shared Sub Command(c As PortalClient, mail As String, rowcount As Integer)
        c.Post(New Dictionary(Of String, String), Uid(c.Html, "RadAjaxManager1"), "{""email_address"":""" & mail & """,""rowcount"":" & rowcount & "}")
    End Sub

    <Fact>
    Public Sub SwitchToASharedMailboxAndBack()
        Dim alice = SignInTests.SignIn("alice", "Alice.Pass1")
        alice.Get("OtherMailboxPage.aspx")
        Assert.Contains("<td>bob@archive.test</td>", alice.Html)
        Assert.DoesNotContain("<td>alice@archive.test</td>", alice.Html)
        ' A mailbox the list does not offer is not opened.
        Command(alice, "journal@archive.test", 0)
        Assert.EndsWith("/OtherMailboxPage.aspx", alice.LastUrl)
        Command(alice, "bob@archive.test", 0)
        Assert.EndsWith("/Default.aspx", alice.LastUrl)
        Assert.Equal("bob@archive.test", MailboxShown(alice.Html))
        alice.Get("OtherMailboxPage.aspx")
        Command(alice, "null", 1)
        Assert.EndsWith("/Default.aspx", alice.LastUrl)
        Assert.Equal("alice@archive.test", MailboxShown(alice.Html))
    End Sub

    <Fact>
    Public Sub ChosenLanguageReloadsThePageAndIsKeptForTheNextSignIn()
        Dim alice = SignInTests.SignIn("alice", "Alice.Pass1")
        Assert.Contains("<option value=""Metro"">", alice.Html)
        Dim list = Uid(alice.Html, "RadCbLang")
        alice.Post(New Dictionary(Of String, String) From {{list, "de"}}, list)
        Assert.EndsWith("/Default.aspx", alice.LastUrl)
        Assert.Contains("Abmelden", alice.Html)
        alice.Get("logout.aspx")
        Assert.Contains("value=""Anmelden""", alice.Html)
    End Sub

    ''' <summary>A language of its own file (not English or German) shows the file's texts, and English where the file has none.</summary>
    <Fact>
    Public Sub AFileLanguageShowsTheTextsOfItsFile()
        Dim folder = Path.Combine(Path.GetTempPath(), "languages-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        File.WriteAllText(folder & "fr-base.xml", "<root><Done>Opération effectuée</Done></root>")
        GALVENO.Archive.modBase.BaseLanguage = Nothing
        Try
            Dim texts As New GALVENO.Archive.clsLanguageStringContainer(folder, "fr")
            Assert.Equal("Opération effectuée", texts.ReturnLngString(GALVENO.Archive.clsLanguageStringContainer.LngString.Done))
            Assert.Equal("Error", texts.ReturnLngString(GALVENO.Archive.clsLanguageStringContainer.LngString.ErrorInfo))
        Finally
            GALVENO.Archive.modBase.BaseLanguage = Nothing
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub FeedbackIsMailedAndNeedsSubjectAndMessage()
        Dim pickup = Path.Combine(PortalFixture.RunFolder, "mailpickup")
        Dim before = Directory.GetFiles(pickup).Length
        Dim alice = SignInTests.SignIn("alice", "Alice.Pass1")
        Dim subject = Uid(alice.Html, "FeedbackSubjectTextbox")
        Dim message = Uid(alice.Html, "FeedbackMessageTextbox")
        Dim send = Uid(alice.Html, "FeedbackSendButton")
        alice.Post(New Dictionary(Of String, String) From {{subject, ""}, {message, "The search is quick."}, {send, "Send"}})
        Assert.Equal(before, Directory.GetFiles(pickup).Length)
        Assert.DoesNotContain("Feedback was sent", alice.Html)
        alice.Post(New Dictionary(Of String, String) From {{Uid(alice.Html, "FeedbackGoodBad"), Uid(alice.Html, "FeedbackBadButton")},
                   {subject, "Search"}, {message, "The search is quick."}, {send, "Send"}})
        Assert.Contains("Feedback was sent", alice.Html)
        Assert.Equal(before + 1, Directory.GetFiles(pickup).Length)
        Dim mail = File.ReadAllText(Directory.GetFiles(pickup).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Last())
        Assert.Contains("To: feedback@archive.test", mail)
        Assert.Contains("Feedback (Bad) - Search", mail)
        Assert.Contains("Email: alice@archive.test", mail)
    End Sub
End Class
