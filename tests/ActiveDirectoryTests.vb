Imports GALVENO.Archive

''' <summary>
''' The Active Directory jobs (login check, connecting, finding users, the user picker) against the
''' Samba AD DC of stubs/hosts/samba.sh (realm ARCHIVE.TEST, domain ARCHIVE, LDAP on 127.0.0.1:389),
''' which the test run's fixture starts, with the sample settings: settings-file option
''' ADController=127.0.0.1, Exchange domain archive.test, user svc-archive, server 127.0.0.1, and
''' LoginDomain 127.0.0.1/DC=archive,DC=test in web.config. The Exchange schema is not in Samba, so a
''' user's Exchange server and version come from the preferences' ExchangeServer and
''' ExchangeServerVersion.
''' </summary>
<Collection("Portal")>
Public Class ActiveDirectoryTests
    Implements IClassFixture(Of ActiveDirectoryTests.DirectorySetup)

    Public Const LoginDomain As String = "127.0.0.1/DC=archive,DC=test"
    Private ReadOnly _ad As ADController

    Public Sub New(setup As DirectorySetup)
        _ad = setup.Controller
    End Sub

    ''' <summary>
    ''' The settings the code reads for these jobs: a master database holding the preferences, the
    ''' settings-file option ADController, and the controller the application keeps in startMod.
    ''' </summary>
    Public Class DirectorySetup
        Implements IDisposable

        Public ReadOnly Controller As ADController
        Private ReadOnly _dbFile As String = Path.Combine(Path.GetTempPath(), "ad-tests-" & Guid.NewGuid().ToString("N") & ".mdb")

        Public Sub New()
            Try
                DB.AccessDatabase.CreateBlankDatabase(_dbFile, "")
                MasterDB = New DB.Master.MasterDb("Data Source='" & _dbFile & "';User ID=Admin;Provider=" & DatabaseProvider & ";")
                MasterDB.BuildCommand("CREATE TABLE Preferences (Id int IDENTITY, Data MEMO, CONSTRAINT [pk_id] PRIMARY KEY (Id))").ExecuteNonQuery()
                Dim prefs = MasterDB.Preferences.Instance
                prefs.ExchangeServer = "127.0.0.1"
                prefs.ExchangeServerVersion = "2010"
                INI_ADController = "127.0.0.1"
                LastSucessFullADController = String.Empty
                Controller = New ADController("archive.test", "svc-archive", "Service.Pass1", prefs.ExchangeServer)
                myADcontroller = Controller
            Catch
                Dispose()
                Throw
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            myADcontroller = Nothing
            If MasterDB IsNot Nothing Then MasterDB.Dispose()
            MasterDB = Nothing
            File.Delete(_dbFile)
        End Sub
    End Class

    <Fact>
    Public Sub AuthenticateUserAcceptsTheRightPasswordAndRefusesAWrongOne()
        Assert.True(AuthenticateUser(LoginDomain, "ARCHIVE\alice", "Alice.Pass1"))
        Assert.True(AuthenticateUser(LoginDomain, "alice@archive.test", "Alice.Pass1"))
        ' The bare login name, as logon.aspx passes it.
        Assert.True(AuthenticateUser(LoginDomain, "alice", "Alice.Pass1"))
        Assert.False(AuthenticateUser(LoginDomain, "ARCHIVE\alice", "Bob.Pass1"))
        Assert.False(AuthenticateUser(LoginDomain, "ARCHIVE\nobody", "Alice.Pass1"))
    End Sub

    <Fact>
    Public Sub NewADControllerConnectsToTheControllerOfTheSettingsAndRefusesAWrongPassword()
        Assert.NotNull(_ad)
        Assert.Equal("127.0.0.1", LastSucessFullADController)
        Assert.ThrowsAny(Of Exception)(Sub()
                                           Dim refused As New ADController("archive.test", "svc-archive", "Wrong.Pass1", "127.0.0.1")
                                       End Sub)
    End Sub

    <Fact>
    Public Sub GetUserByEmailAddressReturnsTheUserWithMailNamesAndGroups()
        Dim alice As User = _ad.GetUserByEmailAddress("alice@archive.test")
        Assert.NotNull(alice)
        Assert.Equal("alice", alice.Login)
        Assert.Equal("alice@archive.test", alice.Mail)
        Assert.Equal("alice@archive.test", alice.UserPrincipalName)
        Assert.Equal("Alice", alice.givenName)
        Assert.Equal("Archer", alice.sn)
        Assert.Equal("Alice Archer", alice.DisplayName)
        Assert.Equal("Archer, Alice [alice@archive.test]", alice.OurDisplayName)
        Assert.Equal({"CN=ArchiveUsers,CN=Users,DC=archive,DC=test"}, alice.MemberOf.ToArray())
        ' Without Exchange attributes in the directory: the preferences' server and version.
        Assert.Equal("127.0.0.1", alice.ExchangeHomeMDB)
        Assert.Equal("2010", alice.ExchangeVersion)

        Assert.Null(_ad.GetUserByEmailAddress("nobody@archive.test"))
    End Sub

    <Fact>
    Public Sub GetUserBysAMAccountNameReturnsTheUserWithMailNamesAndGroups()
        Dim bob As User = _ad.GetUserBysAMAccountName("bob")
        Assert.NotNull(bob)
        Assert.Equal("bob@archive.test", bob.Mail)
        Assert.Equal("Bob", bob.givenName)
        Assert.Equal("Baker", bob.sn)
        Assert.Equal("Bob Baker", bob.DisplayName)
        Assert.Equal({"CN=ArchiveUsers,CN=Users,DC=archive,DC=test"}, bob.MemberOf.ToArray())

        ' The picker's display form leads to the mail lookup, "-upn:" to the principal name.
        Assert.Equal("bob", _ad.GetUserBysAMAccountName("Baker, Bob [bob@archive.test]").Login)
        Dim carol As User = _ad.GetUserBysAMAccountName("-upn:carol@archive.test")
        Assert.Equal("carol", carol.Login)
        Assert.Equal("Carol Cloud", carol.DisplayName)
        Assert.Empty(carol.MemberOf)

        Assert.Null(_ad.GetUserBysAMAccountName("nobody"))
    End Sub

    <Fact>
    Public Sub GetAllUsersAndGroupsListsTheMailUsersBySurnameAndTheMailEnabledGroup()
        Dim all As List(Of User) = _ad.GetAllUsers_And_Groups()

        ' Administrator, Guest and krbtgt have no mail; of the groups only ArchiveUsers has one.
        Assert.Equal({"alice", "bob", "carol", "journal", "svc-archive", "ArchiveUsers"}, all.Select(Function(u) u.Login).ToArray())
        Assert.All(all.Take(5), Sub(u) Assert.True(CheckForAddUser(u)))
        Assert.Equal("Cloud, Carol [carol@archive.test]", all(2).OurDisplayName)
        Dim group As User = all(5)
        Assert.Equal("archiveusers@archive.test", group.Mail)
        Assert.Equal("ArchiveUsers", group.OurDisplayName)
        Assert.Equal("CN=ArchiveUsers,CN=Users,DC=archive,DC=test", group.DistinguishedName)
    End Sub
End Class
