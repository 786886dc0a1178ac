Imports System.Text.RegularExpressions

''' <summary>
''' Signing in on logon.aspx as the sample users do (contact in the service mailbox, password checked by
''' the Exchange stand-in, user of the master database), its refusals, "remember me" and signing out,
''' and the Microsoft sign-in that the vendor portal refuses.
''' </summary>
<Collection("Portal")>
Public Class SignInTests

    Friend Shared Function SignIn(user As String, password As String, Optional rememberMe As Boolean = False) As PortalClient
        Dim c As New PortalClient()
        c.Get("logon.aspx")
        Dim fields As New Dictionary(Of String, String) From {{"txtUser", user}, {"txtPass", password}, {"btnLogin", "Login"}}
        If rememberMe Then fields("chkRememberMe") = "on"
        c.Post(fields)
        Return c
    End Function

    ''' <summary>The messages of the page's validation summary.</summary>
    Private Shared Function Errors(page As String) As String
        Return String.Join("|", Regex.Matches(page, "<li>([^<]*)</li>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Sub SignInOpensTheArchiveOfTheUsersAddressAndEveryPage()
        Dim alice = SignIn("alice", "Alice.Pass1")
        Assert.EndsWith("/Default.aspx", alice.LastUrl)
        ' The mailbox shown is the address of alice's contact, not her login name.
        Assert.Contains(">alice@archive.test<", alice.Html)
        For Each page In {"About.aspx", "Information.aspx", "OtherMailboxPage.aspx", "UserList.aspx", "UserSelect.aspx", "ArchiveUserPage.aspx", "ArchiveConfig.aspx", "Download.aspx"}
            alice.Get(page)
            Assert.DoesNotContain("logon.aspx", alice.LastUrl)
            Assert.DoesNotContain("Exception", alice.Html)
        Next
    End Sub

    <Fact>
    Public Sub SignInWithTheEmailFieldShownReachesTheArchive()
        Dim c As New PortalClient()
        c.Get("logon.aspx?showemail=true")
        c.Post(New Dictionary(Of String, String) From {{"txtEmail", "alice@archive.test"}, {"txtUser", "alice"}, {"txtPass", "Alice.Pass1"}, {"btnLogin", "Login"}})
        Assert.EndsWith("/Default.aspx", c.LastUrl)
    End Sub

    <Fact>
    Public Sub WrongPasswordAndEmptyUserNameAreRefused()
        Dim wrong = SignIn("alice", "Bob.Pass1")
        Assert.EndsWith("/logon.aspx", wrong.LastUrl)
        Assert.Equal("Wrong username or password.", Errors(wrong.Html))
        Dim empty = SignIn("", "Alice.Pass1")
        Assert.EndsWith("/logon.aspx", empty.LastUrl)
        Assert.Equal("Username is empty", Errors(empty.Html))
    End Sub

    <Fact>
    Public Sub SignOutEndsTheSessionAndForgetsTheRememberedSignIn()
        Dim bob = SignIn("bob", "Bob.Pass1", rememberMe:=True)
        ' Remembered: logon.aspx signs bob in again from the cookie.
        bob.Get("logon.aspx")
        Assert.EndsWith("/Default.aspx", bob.LastUrl)
        bob.Get("logout.aspx")
        Assert.EndsWith("/logon.aspx?logoff=true", bob.LastUrl)
        For Each page In {"Default.aspx", "OtherMailboxPage.aspx", "logon.aspx"}
            bob.Get(page)
            Assert.EndsWith("/logon.aspx", bob.LastUrl)
        Next
    End Sub

    <Fact>
    Public Sub MicrosoftSignInIsRefusedByThePortalAndTheFormSignInStillWorks()
        Dim c As New PortalClient()
        c.Get("logon.aspx")
        c.Post(New Dictionary(Of String, String) From {{"btnMicrosoftAccount", "Continue with Microsoft"}})
        Assert.StartsWith("http://127.0.0.1:8090/common/oauth2/v2.0/authorize?client_id=archive-portal", c.LastUrl)
        c.Post(New Dictionary(Of String, String) From {{"upn", "alice@archive.test"}})
        Assert.EndsWith("/logon.aspx", c.LastUrl)
        Assert.Contains("User not found", Errors(c.Html))
        c.Post(New Dictionary(Of String, String) From {{"txtUser", "alice"}, {"txtPass", "Alice.Pass1"}, {"btnLogin", "Login"}})
        Assert.EndsWith("/Default.aspx", c.LastUrl)
    End Sub
End Class
