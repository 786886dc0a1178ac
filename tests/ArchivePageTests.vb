Imports System.Text.RegularExpressions

''' <summary>
''' An archiving run started from ArchiveUserPage.aspx as the user clicks its button, for a cloud IMAP
''' user (Dovecot) and a journal mailbox (the Exchange stand-in): the stored mails' storage then shows
''' in the user's tree on Default.aspx. (The Exchange user's run is the viewer tests' first step.)
''' </summary>
<Collection("Portal")>
Public Class ArchivePageTests
    <Theory>
    <InlineData("carol", "Carol.Pass1")>
    <InlineData("journal", "Journal.Pass1")>
    Public Sub ARunFromTheArchivePageStoresTheMailsThatTheViewerThenShows(user As String, password As String)
        Dim c As New PortalClient()
        c.Get("logon.aspx")
        c.Post(New Dictionary(Of String, String) From {{"txtUser", user}, {"txtPass", password}, {"btnLogin", "Sign in"}})
        Assert.DoesNotMatch("\d{4}_\d+<", c.Get("Default.aspx"))
        c.Get("ArchiveUserPage.aspx")
        c.Post(New Dictionary(Of String, String) From {{Regex.Match(c.Html, "[\w$]*\$btOpen\b").Value, "Start archiving"}})
        For i = 1 To 60
            Threading.Thread.Sleep(1000)
            If Regex.IsMatch(c.Get("Default.aspx"), "rtText[^>]*>\d{4}_\d+<") Then Return
        Next
        Assert.Fail("No storage of " & user & " shows in the tree after the run.")
    End Sub
End Class
