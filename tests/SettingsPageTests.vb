Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports GALVENO.Archive

''' <summary>
''' The settings page (ArchiveConfig.aspx), the user list and the user picker over HTTP, signed in as
''' alice. No server answers the vendor portal, so the master-user check refuses her: the Exchange
''' section stays hidden, and a save keeps what it holds. The other sections are saved into the
''' master database (run-test/ci-archive.mdb) and the settings file (run-test/ci-archive.xml).
''' </summary>
<Collection("Portal")>
Public Class SettingsPageTests
    ''' <summary>
    ''' Content controls inside the nested master pages post under their UniqueID, which is this
    ''' prefix followed by the control ID.
    ''' </summary>
    Private Const Prefix As String = "ctl00$ctl00$MainContent$Content$"
    Private Shared ReadOnly SettingsFile As String = Path.Combine(PortalFixture.RunFolder, "ci-archive.xml")

    <Fact>
    Public Sub SavedSettingsShowAgainAndStandInTheDatabaseAndTheSettingsFile()
        Dim alice = SignIn("ArchiveConfig.aspx")
        ' When the master-user check fails, the Exchange field is absent and pnlNoMaster appears,
        ' so the section cannot be posted.
        Assert.DoesNotContain(Prefix & "tbExchangeServer", alice.Html)
        Assert.Contains("pnlNoMaster", alice.Html)
        ' The database and the settings file are both captured before the save so that
        ' AssertChanged can compare every value afterwards.
        Dim dbBefore = StoredPreferences(), fileBefore = FileOptions()

        ' The form starts as a browser would post it, and only the fields below are changed.
        Dim form = FormOf(alice.Html)
        form(Prefix & "tbeMailSrv") = "smtp.archive.test"
        form(Prefix & "tbeMailSrvPort") = "2525"
        form(Prefix & "cbMarkPrio") = "HIGH"
        ' A radio group posts the value of its checked button, which here is the button's
        ' UniqueID.
        form(Prefix & "AddNewMailbox") = Prefix & "rbAddNewMailboxInactive"
        ' Each line of the textarea becomes one InternalDomains string element, as the expected
        ' paths below show.
        form(Prefix & "tbInternalDomains") = "archive.test" & vbCrLf & "example.test"
        form(Prefix & "cbImpersonate") = "on"
        ' A browser does not post an unchecked box, so removing the field unchecks it; Assert.True
        ' also checks that it was checked before, and the database must then hold SimulateDelete
        ' false.
        Assert.True(form.Remove(Prefix & "cbSimulateDelete"))
        ' The clicked submit button is posted by name, as a browser does.
        form(Prefix & "btSave") = "Save"
        alice.Post(form)
        ' The answer to the postback already shows the saved value.
        Assert.Equal("smtp.archive.test", FormOf(alice.Html)(Prefix & "tbeMailSrv"))

        ' A fresh GET shows what was stored, not what the postback carried.
        alice.Get("ArchiveConfig.aspx")
        Dim shown = FormOf(alice.Html)
        Assert.Equal("2525", shown(Prefix & "tbeMailSrvPort"))
        Assert.Equal("HIGH", shown(Prefix & "cbMarkPrio"))
        Assert.Equal(Prefix & "rbAddNewMailboxInactive", shown(Prefix & "AddNewMailbox"))
        Assert.Equal("on", shown(Prefix & "cbImpersonate"))
        Assert.False(shown.ContainsKey(Prefix & "cbSimulateDelete"))

        ' Every other stored value, the hidden Exchange section's included, is kept.
        Dim changed As New Dictionary(Of String, String) From {
            {"ReportOptions/Server", "smtp.archive.test"}, {"ReportOptions/Port", "2525"}, {"MarkPrio", "HIGH"},
            {"AutoAddMailboxMode", "Inactive"}, {"SimulateDelete", "false"},
            {"JournalMailboxOptions/InternalDomains/string", "archive.test"}, {"JournalMailboxOptions/InternalDomains/string[1]", "example.test"}}
        ' Only the listed database paths may differ; every other leaf, including those of the
        ' hidden Exchange section, must be unchanged.
        AssertChanged(dbBefore, StoredPreferences(), changed)
        ' In the settings file only the three impersonation values may change, and they must read
        ' back as listed.
        AssertChanged(fileBefore, FileOptions(), New Dictionary(Of String, String) From {
            {"ImpersonateUser", "svc-archive"}, {"ImpersonatePass", "Service.Pass1"}, {"ImpersonateDomain", "archive.test"}})
    End Sub

    <Fact>
    Public Sub ASaveThatFailsKeepsTheStoredSettings()
        Dim alice = SignIn("ArchiveConfig.aspx")
        Dim dbBefore = StoredPreferences()
        Dim form = FormOf(alice.Html)
        form(Prefix & "tbeMailSrv") = "smtp.failed.test"
        ' A port that is not a number makes the whole save fail.
        form(Prefix & "tbeMailSrvPort") = "twenty-five"
        form(Prefix & "btSave") = "Save"
        alice.Post(form)
        ' The page says that the save failed.
        Assert.Matches("id=""\w*lblInfo""[^>]*>[^<]+<", alice.Html)

        ' The empty set of changes means the database must be exactly as it was before the save.
        AssertChanged(dbBefore, StoredPreferences(), New Dictionary(Of String, String))
        alice.Get("ArchiveConfig.aspx")
        ' The reloaded page shows nothing of the failed attempt.
        Assert.DoesNotContain("smtp.failed.test", alice.Html)
    End Sub

    <Fact>
    Public Sub UserListShowsTheArchiveUsersSortedByType()
        ' The first cell of each row is the login name; the names are sorted before comparing, so
        ' this check does not depend on row order.
        Dim rows = GridRows(SignIn("UserList.aspx").Html)
        Assert.Equal({"alice", "bob", "carol", "journal"}, rows.Select(Function(r) r(0)).OrderBy(Function(l) l))
        Assert.Contains(rows, Function(r) r.SequenceEqual({"carol", "Carol Cloud", "carol@archive.test", "Mailbox"}))
        ' The fourth cell is a UserType name and is compared by its numeric value: the list must
        ' equal its own sorted copy, so the rows come in ascending type order.
        Dim types = rows.Select(Function(r) CInt([Enum].Parse(GetType(UserType), r(3)))).ToList()
        Assert.Equal(types.OrderBy(Function(t) t), types)
    End Sub

    <Fact>
    Public Sub UserPickerShowsTheDirectoryUsersAndGroupsWithMail()
        Dim rows = GridRows(SignIn("UserSelect.aspx").Html)
        Assert.Contains(rows, Function(r) r.SequenceEqual({"alice", "Alice Archer", "alice@archive.test"}))
        ' A group has no display name, so its second cell is empty.
        Assert.Contains(rows, Function(r) r.SequenceEqual({"ArchiveUsers", "", "archiveusers@archive.test"}))
        ' Ordinal order places the capitalised "ArchiveUsers" before the lower-case login names.
        Assert.Equal({"ArchiveUsers", "alice", "bob", "carol", "journal", "svc-archive"}, rows.Select(Function(r) r(0)).OrderBy(Function(l) l, StringComparer.Ordinal))
    End Sub

    Private Shared Function SignIn(page As String) As PortalClient
        Dim c As New PortalClient()
        ' The GET comes first so that Post has the logon form's hidden fields and action to work
        ' with.
        c.Get("logon.aspx")
        c.Post(New Dictionary(Of String, String) From {{"txtUser", "alice"}, {"txtPass", "Alice.Pass1"}, {"btnLogin", "Sign in"}})
        c.Get(page)
        Return c
    End Function

    ''' <summary>The fields a browser posts from the page besides the hidden ones: enabled inputs, checked boxes, selected options.</summary>
    Private Shared Function FormOf(html As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        ' attr returns an attribute's decoded value, or empty text when the attribute is absent;
        ' the leading \s stops "name=" from matching inside a longer attribute name.
        Dim attr = Function(tag As String, name As String) WebUtility.HtmlDecode(Regex.Match(tag, "\s" & name & "=""([^""]*)""").Groups(1).Value)
        For Each m As Match In Regex.Matches(html, "<input[^>]*>")
            Dim type = attr(m.Value, "type")
            ' Nameless and disabled inputs are skipped; hidden fields are left to Post, and submit
            ' and button inputs to the caller, who adds the clicked one.
            If attr(m.Value, "name") = "" OrElse m.Value.Contains("disabled") OrElse {"hidden", "submit", "button"}.Contains(type) Then Continue For
            ' A checkbox or radio button is posted only when checked, and then with its value.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            form(attr(m.Value, "name")) = attr(m.Value, "value")
        Next
        ' \n? drops the single newline right after the opening tag, which browsers also leave out
        ' of the value.
        For Each m As Match In Regex.Matches(html, "<textarea([^>]*)>\n?([^<]*)</textarea>")
            form(attr(m.Groups(1).Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(html, "<select([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim options = Regex.Matches(m.Groups(2).Value, "<option[^>]*>").Cast(Of Match)().Select(Function(o) o.Value).ToList()
            ' The option marked selected is used, or else the first one, as a browser would submit
            ' it; a select with no options posts nothing.
            Dim chosen = If(options.FirstOrDefault(Function(o) o.Contains("selected")), options.FirstOrDefault())
            If chosen IsNot Nothing Then form(attr(m.Groups(1).Value, "name")) = attr(chosen, "value")
        Next
        Return form
    End Function

    ''' <summary>The cells of the grid's data rows (the hidden expand and indicator cells left out).</summary>
    Private Shared Function GridRows(html As String) As List(Of String())
        ' Only the first tbody on the page is read.
        Dim body = Regex.Match(html, "<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups(1).Value
        ' Each row becomes its cells in order, trimmed and HTML-decoded.
        Return Regex.Matches(body, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)().
                Select(Function(c) WebUtility.HtmlDecode(c.Groups(1).Value.Trim())).ToArray()).ToList()
    End Function

    ''' <summary>The stored preferences as path → value, encrypted values decrypted (a missing element counts as empty).</summary>
    Private Shared Function StoredPreferences() As Dictionary(Of String, String)
        Using master As New DB.Master.MasterDb("Data Source='" & Path.Combine(PortalFixture.RunFolder, "ci-archive.mdb") & "';User ID=Admin;Provider=" & DatabaseProvider & ";")
            ' The Data column of Preferences holds XML, and ExecuteScalar takes the first row's
            ' value.
            Dim root = XDocument.Parse(CStr(master.BuildCommand("SELECT Data FROM Preferences").ExecuteScalar())).Root
            ' Only leaf elements are kept, each keyed by its path below the root; an element with
            ' n earlier siblings of the same name gets "[n]". For example, the second string under
            ' InternalDomains becomes JournalMailboxOptions/InternalDomains/string[1], while the
            ' first has no index.
            Return root.Descendants().Where(Function(e) Not e.HasElements).ToDictionary(
                Function(e) String.Join("/", e.AncestorsAndSelf().Reverse().Skip(1).Select(Function(a) a.Name.LocalName & If(a.ElementsBeforeSelf(a.Name).Any(), "[" & a.ElementsBeforeSelf(a.Name).Count() & "]", ""))),
                Function(e) If(e.Name.LocalName.EndsWith("Crypted"), SecurityCI.CryptEncryptCI.EnCryptString(e.Value), e.Value))
        End Using
    End Function

    ''' <summary>The settings file's options as name → value, the encrypted ones decrypted.</summary>
    Private Shared Function FileOptions() As Dictionary(Of String, String)
        ' Only these option names are decoded; all other options are compared exactly as stored.
        Dim encrypted = {"ImpersonateUser", "ImpersonatePass", "ImpersonateDomain", "User", "Password", "Domain", "EWSMail", "EWSServerUrl"}
        Return XDocument.Load(SettingsFile).Root.Elements("Option").SelectMany(Function(o) o.Attributes()).ToDictionary(
            Function(a) a.Name.LocalName, Function(a) If(encrypted.Contains(a.Name.LocalName), SecurityCI.CryptEncryptCI.EnCryptString(a.Value), a.Value))
    End Function

    Private Shared Sub AssertChanged(before As Dictionary(Of String, String), after As Dictionary(Of String, String), changed As Dictionary(Of String, String))
        ' The union of keys also catches values that appear or disappear, not just values that
        ' change.
        For Each key In before.Keys.Union(after.Keys).Union(changed.Keys)
            Dim expected As String = Nothing, actual As String = Nothing
            ' The expected value is the one in changed, otherwise the one before, otherwise empty,
            ' so a missing entry counts as empty.
            If Not changed.TryGetValue(key, expected) AndAlso Not before.TryGetValue(key, expected) Then expected = ""
            If Not after.TryGetValue(key, actual) Then actual = ""
            ' Putting the key into both strings makes a failure message name the setting that
            ' differs.
            Assert.Equal(key & "=" & expected, key & "=" & actual)
        Next
    End Sub
End Class
