Imports System.Web
Imports System.Web.SessionState
Imports GALVENO.Archive
Imports GALVENO.Archive.SecurityCI

''' <summary>
''' The settings file (ModXML.XMLWriter / XMLReader): the service account and Exchange values are
''' stored encrypted (CryptEncryptCI) and read back as they were. Half of them live in module
''' fields, half in gSettings.GlobalSettings, which keeps them in the session of the current
''' request; each test therefore runs inside a request of its own with its own session. The
''' module fields are the whole process's, so these tests run alone, not beside other tests.
''' </summary>
<Collection("Settings file")>
Public Class SettingsFileTests

    Private Shared Sub InRequestWithSession(test As Action)
        ' The request and its InProc session become HttpContext.Current, so
        ' gSettings.GlobalSettings reads and writes this session for the duration of the test.
        Dim context As New HttpContext(New HttpRequest("", "http://127.0.0.1/logon.aspx", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(context,
            New HttpSessionStateContainer("settings-file-test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(),
                                          20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' The five process-wide module fields that the tests change are saved before the test and
        ' restored in Finally, so later tests see them as they were; gSettings needs no restore
        ' because it is discarded together with the session.
        Dim saved As String() = {ModXML.INI_StartUpLanguage, ModXML.INI_ADController, ModXML.INI_ImpersonateUser, ModXML.INI_ImpersonatePass, ModXML.INI_ImpersonateDomain}
        HttpContext.Current = context
        Try
            test()
        Finally
            ' Clearing the context drops the session and with it every gSettings value set during
            ' the test.
            HttpContext.Current = Nothing
            ModXML.INI_StartUpLanguage = saved(0)
            ModXML.INI_ADController = saved(1)
            ModXML.INI_ImpersonateUser = saved(2)
            ModXML.INI_ImpersonatePass = saved(3)
            ModXML.INI_ImpersonateDomain = saved(4)
        End Try
    End Sub

    ''' <summary>
    ''' Every attribute of every Option element lands in one dictionary; a name that appears on two
    ''' Option elements keeps the later value.
    ''' </summary>
    Private Shared Function Options(file As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        Dim document As New System.Xml.XmlDocument()
        document.Load(file)
        For Each element As System.Xml.XmlElement In document.DocumentElement.SelectNodes("Option")
            For Each attribute As System.Xml.XmlAttribute In element.Attributes
                values(attribute.Name) = attribute.Value
            Next
        Next
        Return values
    End Function

    Private Shared Function NewFile() As String
        ' A GUID in the name gives each call its own file, so tests never share one.
        Return Path.Combine(Path.GetTempPath(), "settings-" & Guid.NewGuid().ToString("N") & ".xml")
    End Function

    <Fact>
    Public Sub EncryptedValuesAreStoredEncryptedAndReadBackAsTheyWere()
        InRequestWithSession(
            Sub()
                Dim file As String = NewFile()
                Try
                    ' Both stores are filled, the module fields and the session-held settings, so
                    ' that a single write has to cover both.
                    ModXML.INI_ImpersonateUser = "svc-archive"
                    ModXML.INI_ImpersonatePass = "Service.Pass1"
                    ModXML.INI_ImpersonateDomain = "ARCHIVE"
                    ModXML.INI_ADController = "127.0.0.1"
                    gSettings.GlobalSettings.User = "svc-archive"
                    gSettings.GlobalSettings.Password = "Service.Pass1"
                    gSettings.GlobalSettings.Domain = "archive.test"
                    gSettings.GlobalSettings.EWSMail = "svc-archive@archive.test"
                    gSettings.GlobalSettings.EWSServerUrl = "http://127.0.0.1/EWS/Exchange.asmx"
                    gSettings.GlobalSettings.EWSSettingsUrl = "http://127.0.0.1/autodiscover/autodiscover.xml"

                    ' The writer takes its values from the module fields and from the
                    ' GlobalSettings of the current session.
                    ModXML.XMLWriter(file)

                    ' The writer swallows its errors: the last option must be there.
                    Dim stored = Options(file)
                    Assert.True(stored.ContainsKey("UseTLS12"))
                    ' The raw file text must not contain the password or the EWS mail address
                    ' anywhere, only in transformed form.
                    Assert.DoesNotContain("Service.Pass1", System.IO.File.ReadAllText(file))
                    Assert.DoesNotContain("svc-archive@archive.test", System.IO.File.ReadAllText(file))
                    ' Applying EnCryptString to the stored text yields the plain value again, and
                    ' that is how the test reads the encrypted options back.
                    Assert.Equal("Service.Pass1", CryptEncryptCI.EnCryptString(stored("Password")))
                    Assert.Equal("Service.Pass1", CryptEncryptCI.EnCryptString(stored("ImpersonatePass")))
                    ' Plain values stay plain.
                    Assert.Equal("127.0.0.1", stored("ADController"))
                    Assert.Equal("http://127.0.0.1/autodiscover/autodiscover.xml", stored("EWSSettingsUrl"))

                    ' Both stores are emptied and GlobalSettings is replaced by a fresh
                    ' SettingsEWS, so every value asserted after the reader must have come from
                    ' the file.
                    ModXML.INI_ImpersonateUser = String.Empty
                    ModXML.INI_ImpersonatePass = String.Empty
                    ModXML.INI_ImpersonateDomain = String.Empty
                    ModXML.INI_ADController = String.Empty
                    gSettings.GlobalSettings = New SettingsEWS()

                    ' The reader fills both the module fields and the session's GlobalSettings
                    ' from the file.
                    ModXML.XMLReader(file)

                    Assert.Equal("svc-archive", ModXML.INI_ImpersonateUser)
                    Assert.Equal("Service.Pass1", ModXML.INI_ImpersonatePass)
                    Assert.Equal("ARCHIVE", ModXML.INI_ImpersonateDomain)
                    Assert.Equal("127.0.0.1", ModXML.INI_ADController)
                    Assert.Equal("svc-archive", gSettings.GlobalSettings.User)
                    Assert.Equal("Service.Pass1", gSettings.GlobalSettings.Password)
                    Assert.Equal("archive.test", gSettings.GlobalSettings.Domain)
                    Assert.Equal("svc-archive@archive.test", gSettings.GlobalSettings.EWSMail)
                    Assert.Equal("http://127.0.0.1/EWS/Exchange.asmx", gSettings.GlobalSettings.EWSServerUrl)
                    ' The reader takes the Exchange server from the EWS address.
                    Assert.Equal("http://127.0.0.1/EWS/Exchange.asmx", gSettings.GlobalSettings.ExchangeServer)
                Finally
                    ' Deleted whether or not the assertions pass; InRequestWithSession restores
                    ' the module fields only after this.
                    If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub EmptyValuesStayEmptyAndEachWriteEncryptsAnew()
        InRequestWithSession(
            Sub()
                Dim first As String = NewFile()
                Dim second As String = NewFile()
                Try
                    ' Empty values are used on both sides here, in the impersonation fields and in
                    ' gSettings' Domain, to check how empty values are stored.
                    ModXML.INI_ImpersonateUser = String.Empty
                    ModXML.INI_ImpersonatePass = String.Empty
                    ModXML.INI_ImpersonateDomain = String.Empty
                    gSettings.GlobalSettings.User = "svc-archive"
                    gSettings.GlobalSettings.Password = "Service.Pass1"
                    gSettings.GlobalSettings.Domain = String.Empty

                    ' The same values are written twice into separate files so the two stored
                    ' forms can be compared.
                    ModXML.XMLWriter(first)
                    ModXML.XMLWriter(second)

                    Dim a = Options(first)
                    Dim b = Options(second)
                    ' An empty value is stored as empty text, not as an encrypted form of the
                    ' empty string.
                    Assert.Equal(String.Empty, a("Domain"))
                    Assert.Equal(String.Empty, a("ImpersonatePass"))
                    ' The two files hold different text for the same password, yet both turn back
                    ' into the same value, so each write encrypts anew.
                    Assert.NotEqual(a("Password"), b("Password"))
                    Assert.Equal(CryptEncryptCI.EnCryptString(a("Password")), CryptEncryptCI.EnCryptString(b("Password")))

                    ' A fresh SettingsEWS ensures that the values checked next come only from the
                    ' second file.
                    gSettings.GlobalSettings = New SettingsEWS()
                    ModXML.XMLReader(second)
                    Assert.Equal(String.Empty, gSettings.GlobalSettings.Domain)
                    Assert.Equal(String.Empty, ModXML.INI_ImpersonatePass)
                    Assert.Equal("Service.Pass1", gSettings.GlobalSettings.Password)
                Finally
                    If System.IO.File.Exists(first) Then System.IO.File.Delete(first)
                    If System.IO.File.Exists(second) Then System.IO.File.Delete(second)
                End Try
            End Sub)
    End Sub

End Class

''' <summary>
''' DisableParallelization keeps every other collection from running while this one runs, because
''' the module fields belong to the whole process.
''' </summary>
<CollectionDefinition("Settings file", DisableParallelization:=True)>
Public Class SettingsFileCollection
End Class
