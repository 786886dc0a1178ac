Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SolCrypt5
Imports System.Configuration
Imports System.IO
Imports Telerik.Web.UI
Imports System.Web.Security
Imports GALVENO.Archive.SecurityCI

Imports Independentsoft.Exchange
Imports Independentsoft.Exchange.Autodiscover
Imports System.Net
Imports System.Net.Mail
Imports System.Security.Principal
Imports System.IO.Path
Imports System.Linq

Imports System.IdentityModel.Tokens.Jwt

''' <summary>
''' Logon page for the archive web application. Page_Load loads the configuration once, then takes
''' credentials from the posted form, or on a first load from the query string or the user cookie,
''' and hands them to CheckAndRedirect. A Microsoft token held in Session("MicrosoftLogin") goes to
''' CheckAndRedirectMicrosoft instead. Both checks report each failure with ModelState.AddModelError
''' and return. On success they store the resolved User in gSettings.mySelected_user and call
''' FormsAuthentication.RedirectFromLoginPage.
''' </summary>
Public Class LogonPage
    Inherits BasePage

    Protected tProductVersion As String = myProductVersion

    ''' <summary>
    ''' Runs in this order: configuration, Azure flag, language texts, master database, credential
    ''' sources, the email toggle, the Microsoft redirect or token, and then login or logoff.
    ''' setLanguage needs IsAzure to be set first, and the login steps need the web service settings
    ''' that come from the XML file.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lblCopyright.Text = myCopyright

        TraceUtils.WriteLine("logon.aspx Page_Load: Start")

        ' The XML configuration is read only while gSettings.XmlFilePath is Nothing. The path is
        ' stored only after XMLReader returns, so a missing web.config key or file leaves it unset
        ' and the next request tries again. Either failure returns before the language, database
        ' and login steps, so the page shows only the model error.
        If gSettings.XmlFilePath Is Nothing Then
            Dim sXmlFilePath = ConfigurationManager.AppSettings("XmlFilePath")
            If String.IsNullOrEmpty(sXmlFilePath) Then
                ModelState.AddModelError("", "Configuration file path not set. Check correct path in web.config")
                TraceUtils.WriteLine("Error: logon.aspx Page_Load: Configuration file path is empty. Set path in web.config.")
                Return
            Else
                If Not File.Exists(sXmlFilePath) Then
                    ModelState.AddModelError("", "Configuration file ci-archive.xml not found. Check correct path in web.config")
                    TraceUtils.WriteLine("Error: logon.aspx Page_Load: Configuration file ci-archive.xml not found at: " & sXmlFilePath & " - exit here.")
                    Return
                Else
                    ' The language definitions are emptied first, so XMLReader starts from an
                    ' empty list for this read.
                    INI_DefineLanguage.Clear()
                    TraceUtils.WriteLine("logon.aspx Page_Load: Read ci-archive.xml from: " & sXmlFilePath)
                    XMLReader(sXmlFilePath)
                    gSettings.XmlFilePath = sXmlFilePath
                End If
            End If
        End If

        ' Read on every request and before setLanguage, because setLanguage uses it to decide
        ' whether the Microsoft login panel is shown.
        gSettings.IsAzure = CType(ConfigurationManager.AppSettings("IsAzure"), Boolean)
        NoExchange = INI_NoExchange
        NoActiveDirectory = INI_NoActiveDirectory

        setLanguage()

        ' Only non-Azure mode connects the master database here. In Azure mode connectMasterDB is
        ' called later with the user's address, after a successful logon. A failed connection adds
        ' an error, but the page still renders.
        If Not gSettings.IsAzure Then
            If MasterDB Is Nothing Then
                connectMasterDB()
            End If
            If MasterDB Is Nothing Then
                ModelState.AddModelError("", String.Format("Connection to master database failed. Database provider ""{0}"" installed? See log file for details.", DatabaseProvider))
            End If
        End If

        ' Query string credentials win. Only when there is no "user" parameter are email, user and
        ' password all taken from the user cookie. So an "email" parameter without "user" is
        ' replaced by the cookie's email.
        Dim sEmail = Request.QueryString("email")
        Dim sUser = Request.QueryString("user")
        ' Stays empty when the user name comes from the query string, so a query string login
        ' always passes an empty password.
        Dim sPass As String = String.Empty
        Dim sLogoff As String = Request.QueryString("logoff")
        If sLogoff Is Nothing Then sLogoff = String.Empty

        If sUser Is Nothing Then
            sEmail = getCookieValue(Request, Cookies.Cookie_User, "email")
            sUser = getCookieValue(Request, Cookies.Cookie_User, "user")
            sPass = getCookieValue(Request, Cookies.Cookie_User, "pass")
            ' The cookie's "pass" entry is written through CryptEncryptCI.CryptString by the
            ' remember-me code. Here it goes through CryptEncryptCI.EnCryptString before it is
            ' used as the password.
            sPass = CryptEncryptCI.EnCryptString(sPass)
        End If

        ' E-Mail Input Control sichtbar schalten
        Dim sShowEMail = Request.QueryString("showemail")
        Dim bVisible_eMail As Boolean = False
        ' Boolean.TryParse accepts only "true" or "false" in any letter case. A missing value, or
        ' one such as "yes", leaves the flag False. The first context menu item then links to the
        ' opposite value, so the menu item toggles the email field.
        Boolean.TryParse(sShowEMail, bVisible_eMail)
        Session("bVisible_eMail") = bVisible_eMail
        If bVisible_eMail Then
            pnlEmail.Visible = True
            ctxmLoginOptions.Items(0).EnableImageSprite = True
            ctxmLoginOptions.Items(0).NavigateUrl = "?showemail=false"
        Else
            pnlEmail.Visible = False
            ctxmLoginOptions.Items(0).EnableImageSprite = False
            ctxmLoginOptions.Items(0).NavigateUrl = "?showemail=true"
        End If

        ' Microsoft Live login authorize call
        Dim bMicrosoftLogin As Boolean = False
        Boolean.TryParse(Request.QueryString("microsoft"), bMicrosoftLogin)
        ' With ?microsoft=true the browser goes straight to the Microsoft authorize URL.
        ' Response.Redirect with endResponse True ends this request, so nothing below runs.
        If bMicrosoftLogin Then
            Dim strMicrosoftLoginAuthorizeUrl As String = MicrosoftLoginService.GetAuthorizeUrl("")

            Log.Info(String.Format("Page_Load MicrosoftLoginAuthorizeUrl: {0}", strMicrosoftLoginAuthorizeUrl))
            HttpContext.Current.Response.Redirect(strMicrosoftLoginAuthorizeUrl, True)
        End If

        Dim MSLogin = Session("MicrosoftLogin")
        ' The token is removed from the session before it is used, so a later page load does not
        ' process it again. Only a token with a "upn" claim starts CheckAndRedirectMicrosoft, with
        ' that claim as the user and an empty email and password. A token without one is dropped,
        ' and the page continues with the checks below.
        If IsPostBack OrElse MSLogin IsNot Nothing Then
            Dim securityToken = CType(MSLogin, JwtSecurityToken)
            If securityToken IsNot Nothing Then
                Session("MicrosoftLogin") = Nothing
                Dim upn = securityToken.Claims.FirstOrDefault(Function(m) m.Type = "upn")
                If upn IsNot Nothing Then
                    Dim sAzureUser = upn.Value
                    CheckAndRedirectMicrosoft("", sAzureUser, "", securityToken)
                End If
            End If
        End If

        ' On a postback the text boxes are the only source of credentials. The query string and
        ' cookie values read above are used only on a first load.
        If IsPostBack Then
            TraceUtils.WriteLine(String.Format("logon.aspx Page_Load: Login user from form data (postback) -- E-Mail:{0}, User {1}", txtEmail.Text, txtUser.Text))
            Dim sPostEmail = txtEmail.Text
            Dim sPostUser = txtUser.Text
            Dim sPostPass = txtPass.Text
            CheckAndRedirect(txtEmail.Text, txtUser.Text, txtPass.Text)
        Else
            ' Logoff values are lowercased first, so "True" also logs off. "true" abandons the
            ' whole session and deletes the user cookie, so the next load cannot log in again from
            ' it. "other" resets gSettings but keeps both the session and the cookie.
            If sLogoff.ToLower = "true" Then
                'Logoff user
                TraceUtils.WriteLine("logon.aspx Page_Load: Logoff user.")
                Session.Abandon()
                txtEmail.Text = String.Empty
                txtUser.Text = String.Empty
                deleteCookie(Request, Response, Cookies.Cookie_User)
            ElseIf sLogoff.ToLower = "other" Then
                'Logoff user for other user
                TraceUtils.WriteLine("logon.aspx Page_Load: Logoff user - other user.")

                gSettings.ResetValues()

                txtEmail.Text = String.Empty
                txtUser.Text = String.Empty
            Else
                ' With no user name from the query string or cookie, an empty form is shown.
                ' Otherwise the text boxes are filled before CheckAndRedirect runs, because its
                ' remember-me step stores the text box values, not its parameters.
                If String.IsNullOrEmpty(sUser) Then
                    TraceUtils.WriteLine("logon.aspx Page_Load: No user data. Show login form.")
                    txtEmail.Text = String.Empty
                    txtUser.Text = String.Empty
                    txtPass.Text = String.Empty
                    txtUser.Focus()
                Else
                    gSettings.ResetValues()
                    TraceUtils.WriteLine(String.Format("logon.aspx Page_Load: Login user from Cookie / Query-String data -- E-Mail:{0}, User {1}", sEmail, sUser))
                    txtEmail.Text = sEmail
                    txtUser.Text = sUser
                    txtPass.Text = sPass
                    CheckAndRedirect(sEmail, sUser, sPass)
                End If
            End If
        End If
    End Sub

    Private Sub Page_PreInit(sender As Object, e As EventArgs) Handles Me.PreInit
    End Sub

    ''' <summary>
    ''' Resolves and verifies a user and redirects on success. In non-Azure mode it first needs the
    ''' service mailbox, and it looks up the address from the contact when only a user name was
    ''' given. It then tries the logon methods in a fixed order and builds the User with its
    ''' ExchangeID. Each failure adds a model error and returns, leaving gSettings.mySelected_user
    ''' Nothing.
    ''' </summary>
    Private Sub CheckAndRedirect(sEmail As String, sUser As String, sPassword As String)
        ' All three empty, as on a postback of an empty form, returns without any error message.
        If String.IsNullOrEmpty(sEmail) AndAlso String.IsNullOrEmpty(sUser) AndAlso String.IsNullOrEmpty(sPassword) Then
            Return
        End If

        ' Set by btnMicrosoftAccount_Click. While it holds True this method does nothing. No code
        ' in this class sets it back, so only a new session clears it, for example after
        ' logoff=true abandons the session.
        If Session("GetMSToken") IsNot Nothing Then
            If Session("GetMSToken") = True Then
                Return ' Session("GetMSToken") is set from button click Microsoft login
            End If
        End If

        Dim tmpuser As User = Nothing
        Dim sUserPrincipalName As String = String.Empty

        ' Cleared first, so an early return never leaves the user of an earlier attempt selected.
        gSettings.mySelected_user = Nothing

        If Not gSettings.IsAzure Then
            ' Created once from the global service account settings, then kept in gSettings and
            ' reused by later logins.
            If gSettings.cWS Is Nothing Then
                gSettings.cWS = New clsWebService(gSettings.GlobalSettings.User, gSettings.GlobalSettings.Password, gSettings.GlobalSettings.Domain, False, DebugMode)
            End If

            ' Contact lookups and mailbox logons all go through this service. A False result or an
            ' exception therefore stops the login with a model error.
            Try
                If Not gSettings.cWS.InitServiceMailbox() Then
                    TraceUtils.WriteLine("Error: logon.aspx CheckAndRedirect: Could not initialize Servicemailbox. Check credentials with GALVENO-Archive.")
                    ModelState.AddModelError("", "Could not initialize Servicemailbox. Check credentials with GALVENO-Archive.")
                    Return
                End If
            Catch ex As Exception
                ModelState.AddModelError("", ex.Message)
                TraceUtils.WriteLine("Error: logon.aspx CheckAndRedirect: Could not initialize Servicemailbox - exit here. Error was: " & ex.Message)
                Return
            End Try

            TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Init service mailbox successful.")

            ' Only a user name given: the address is taken from the contact. Only an address
            ' given, with an empty user name: the next branch fails with msgUsernameIsEmpty. Both
            ' given: the typed address is used unchanged.
            If String.IsNullOrEmpty(sEmail) AndAlso Not String.IsNullOrEmpty(sUser) Then
                Dim tmpContact As User = Nothing

                Dim securityToken = CType(Session("MicrosoftLogin"), JwtSecurityToken)
                If securityToken IsNot Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Get user by WebRequest: " & sUser)
                    tmpContact = GetUserbyWebRequest(sUser)
                End If

                ' Service_Contact_Read is used when no token lookup ran or the lookup found
                ' nothing. An exception ends the login. A contact that is not found only adds an
                ' error, and the method goes on with sEmail still empty.
                If tmpContact Is Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Read contact and get e-mail for user: " & sUser)

                    Try
                        tmpContact = gSettings.cWS.Service_Contact_Read(sUser)
                    Catch ex As Exception
                        ModelState.AddModelError("", ex.Message)
                        TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Error in read contact (user) - exit here")
                        Return
                    End Try

                    If Not tmpContact Is Nothing Then
                        ' The contact is the signed-in user: address, groups and delegates (OtherMailboxPage).
                        tmpuser = tmpContact
                        ' With useUPNatLogin True, the UPN replaces the address for the mailbox
                        ' logon and sUserPrincipalName stays empty. Otherwise the mail address is
                        ' used, and the UPN is kept for the retry at the end of the logon
                        ' sequence.
                        If Not ConfigurationManager.AppSettings("useUPNatLogin") Is Nothing AndAlso CType(ConfigurationManager.AppSettings("useUPNatLogin"), Boolean) = True Then
                            TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Contact found. UPN is: " & tmpContact.UserPrincipalName)
                            sEmail = tmpContact.UserPrincipalName
                        Else
                            TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Contact found. E-Mail is: " & tmpContact.Mail)
                            sUserPrincipalName = tmpContact.UserPrincipalName
                            sEmail = tmpContact.Mail
                        End If
                    Else
                        TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Contact NOT found. Users (contatcs) synched and up-to-date?")
                        ModelState.AddModelError("", clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngContactNotFound))
                    End If
                End If
            ElseIf String.IsNullOrEmpty(sUser) Then
                ModelState.AddModelError("", clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.msgUsernameIsEmpty))
                Return
            Else
                TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Logon with given e-mail: " & sEmail)
            End If
        End If

        ' Becomes True once any logon method accepts the credentials. Each later method runs only
        ' while it is still False.
        Dim bLogOnAnotherMailbox As Boolean = False

        Try
            ' Azure mode tries only the Office 365 EWS logon. Its exceptions go to the outer
            ' catch, where a message containing "(401)" becomes the localized wrong-credentials
            ' text.
            If gSettings.IsAzure Then
                bLogOnAnotherMailbox = LogOnOffice365WithDefCred(sUser, sPassword, String.Empty, sEmail)
            Else
                ' NoActiveDirectory was copied from INI_NoActiveDirectory in Page_Load.
                If CType(Session("MicrosoftLogin"), JwtSecurityToken) IsNot Nothing AndAlso NoActiveDirectory Then
                    ' Für MS Azure Login. Hier kein Userlogin erforderlich.
                    bLogOnAnotherMailbox = True
                End If

                ' The cloud logon runs only when a cloud server is configured and the typed user
                ' name contains "@". Its exceptions are swallowed, so AD and the mailbox logon can
                ' still be tried. The "@" test reads txtUser.Text; on a cookie or query login
                ' Page_Load has put sUser there.
                If Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.CloudOptions.CloudServer) AndAlso txtUser.Text.Contains("@") Then
                    Try
                        bLogOnAnotherMailbox = LogOnOffice365WithDefCred(sUser, sPassword, String.Empty, sEmail)
                    Catch ex As Exception
                    End Try
                    TraceUtils.WriteLine("logon.aspx M365: " & bLogOnAnotherMailbox)
                End If

                ' AD authentication runs only while no earlier method succeeded and
                ' AuthenticateByActiveDirectory is set. A missing or empty LoginDomain falls back
                ' to GetDomainName().
                If bLogOnAnotherMailbox = False AndAlso ConfigurationManager.AppSettings("AuthenticateByActiveDirectory") IsNot Nothing AndAlso CType(ConfigurationManager.AppSettings("AuthenticateByActiveDirectory"), Boolean) Then
                    TraceUtils.WriteLine("logon.aspx Authenticate by AD...")
                    Dim sDomain As String = String.Empty
                    If Not ConfigurationManager.AppSettings("LoginDomain") Is Nothing Then
                        sDomain = ConfigurationManager.AppSettings("LoginDomain")
                    End If
                    If sDomain = String.Empty Then
                        TraceUtils.WriteLine("auth 1a")
                        bLogOnAnotherMailbox = AuthenticateUser(GetDomainName(), sUser, sPassword)
                    Else
                        TraceUtils.WriteLine("auth 1b - " & sDomain)
                        bLogOnAnotherMailbox = AuthenticateUser(sDomain, sUser, sPassword)
                    End If
                End If
                ' Last resort: a mailbox logon through the web service under the given user name.
                ' If it throws, it is retried once with sUserPrincipalName. An exception from the
                ' retry reaches the outer catch.
                If bLogOnAnotherMailbox = False Then
                    Try
                        TraceUtils.WriteLine(String.Format("logon.aspx CheckAndRedirect: Try to logon user {0} with email {1}", sUser, sEmail))
                        bLogOnAnotherMailbox = gSettings.cWS.LogOnAnotherMailBoxWithDefCred(sUser, sPassword, String.Empty, sEmail)
                    Catch ex As Exception
                        TraceUtils.WriteLine(String.Format("Error: logon.aspx CheckAndRedirect - logon failed, try logon with UPN {0} - Error was: {1}", sUserPrincipalName, ex.Message))
                        bLogOnAnotherMailbox = gSettings.cWS.LogOnAnotherMailBoxWithDefCred(sUserPrincipalName, sPassword, String.Empty, sEmail)
                    End Try
                End If
            End If

            If bLogOnAnotherMailbox = False Then
                TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Could not Logon at Mailbox " & sEmail & ". Exit here.")
                ModelState.AddModelError("", String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.couldNotLogonToMailbox), sEmail))
                Return
            End If


            ' In Azure mode an empty address falls back to the user name. The master database is
            ' connected with that address because Page_Load skips this step in Azure mode. A
            ' responseState other than "ok" ends the login with responseValue as the error. The
            ' user must then exist in the database by that address.
            If gSettings.IsAzure Then
                If String.IsNullOrEmpty(sEmail) Then
                    sEmail = sUser
                End If
                If MasterDB Is Nothing Then
                    Dim loginfo = connectMasterDB(sEmail)
                    If loginfo.responseState <> "ok" Then
                        ModelState.AddModelError("", loginfo.responseValue)
                        Return
                    End If
                End If
                If MasterDB Is Nothing Then
                    ModelState.AddModelError("", String.Format("Connection to master database failed. Database provider ""{0}"" installed? See log file for details.", DatabaseProvider))
                End If

                tmpuser = startMod.UserFromDBbyMail(sEmail)
                If tmpuser Is Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Error in read user from DB (email). Exit here.")
                    Return
                End If
            ElseIf bLogOnAnotherMailbox = False Then
                tmpuser = gSettings.cWS.Service_Contact_Read(sEmail)
                If tmpuser Is Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Error in read contact (email). Contact NOT found. Contacts synched and up to date? Exit here.")
                    Return
                End If
            ElseIf tmpuser Is Nothing Then
                tmpuser = New User(sUser)
                tmpuser.Mail = sUser
            End If

            ' A user without a mail address falls back to the user name, which the preference
            ' lookup below then uses.
            If String.IsNullOrEmpty(tmpuser.Mail) Then
                tmpuser.Mail = sUser
            End If

            TraceUtils.WriteLine("logon.aspx CheckAndRedirect x1")
            ' ExchangeID comes from the master database user preference entry for the mail
            ' address. Any exception raised here is reported by the catch below like a failed
            ' login.
            tmpuser.ExchangeID = MasterDB.UserPreferences.GetItemByEmail(tmpuser.Mail).Id

            If tmpuser Is Nothing Then
                TraceUtils.WriteLine("logon.aspx lsu: NOTHING!")
            Else
                TraceUtils.WriteLine("logon.aspx lsu: " & tmpuser.ExchangeID)
            End If
            If Not gSettings.IsAzure AndAlso gSettings.cWS.ewsService Is Nothing Then
                If bLogOnAnotherMailbox = False Then gSettings.cWS.InitSession2010(tmpuser.Mail)
            End If
        Catch ex As Exception
            ' WebException messages for HTTP 401 contain "(401)", so these are shown as the
            ' localized wrong-credentials text; any other message is shown as it is. Stored cookie
            ' credentials are deleted only when the failure came before any logon succeeded. That
            ' way a cookie login with a wrong password is not repeated on every load.
            If ex.Message.IndexOf("(401)") > -1 Then
                ModelState.AddModelError("", clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.UsernameOrPassWrong))
            Else
                ModelState.AddModelError("", ex.Message)
            End If
            If bLogOnAnotherMailbox = False Then
                If Not String.IsNullOrEmpty(getCookieValue(Request, Cookies.Cookie_User, "user")) OrElse Not String.IsNullOrEmpty(getCookieValue(Request, Cookies.Cookie_User, "pass")) Then
                    deleteCookie(Request, Response, Cookies.Cookie_User)
                End If
            End If
            TraceUtils.WriteLine("Error: logon.aspx CheckAndRedirect: " & ex.Message)
            Return
        End Try

        ' Stores the text box values. The password goes through CryptString, and Page_Load runs
        ' the stored value through EnCryptString when it reads the cookie back.
        If chkRememberMe.Checked Then
            setCookieValue(Request, Response, Cookies.Cookie_User, "email", txtEmail.Text)
            setCookieValue(Request, Response, Cookies.Cookie_User, "user", txtUser.Text)
            setCookieValue(Request, Response, Cookies.Cookie_User, "pass", CryptEncryptCI.CryptString(txtPass.Text))
        End If

        ' Set only here, after every check has passed.
        gSettings.mySelected_user = tmpuser

        TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Login to ci-archive-web successful. Redirect from login page.")
        ' Issues a non-persistent forms authentication ticket named by sUser and redirects to the
        ' return URL or the default page. The ticket carries the typed user name, not the resolved
        ' address.
        FormsAuthentication.RedirectFromLoginPage(sUser, False)

        Return
    End Sub

    ''' <summary>
    ''' Same sequence for a user already signed in with Microsoft: sUser is the token's upn, and
    ''' email and password are empty. In Azure mode the token alone counts as a successful logon.
    ''' Otherwise the user must be found through GetUserbyWebRequest; only when that fails are AD
    ''' and the mailbox logon tried, with the empty password.
    ''' </summary>
    Private Sub CheckAndRedirectMicrosoft(sEmail As String, sUser As String, sPassword As String, microsoftToken As JwtSecurityToken)
        If String.IsNullOrEmpty(sUser) Then
            Return
        End If

        Dim tmpuser As User = Nothing
        Dim sUserPrincipalName As String = String.Empty

        gSettings.mySelected_user = Nothing

        Dim bLogOnAnotherMailbox As Boolean = False

        If Not gSettings.IsAzure Then
            If gSettings.cWS Is Nothing Then
                gSettings.cWS = New clsWebService(gSettings.GlobalSettings.User, gSettings.GlobalSettings.Password, gSettings.GlobalSettings.Domain, False, DebugMode)
            End If

            ' The service mailbox is started only when the cloud options hold a user name;
            ' otherwise this step is skipped.
            If Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.CloudOptions.Username) Then
                Try
                    If Not gSettings.cWS.InitServiceMailbox() Then
                        TraceUtils.WriteLine("Error: logon.aspx CheckAndRedirect: Could not initialize Servicemailbox. Check credentials with GALVENO-Archive.")
                        ModelState.AddModelError("", "Could not initialize Servicemailbox. Check credentials with GALVENO-Archive.")
                        Return
                    End If
                Catch ex As Exception
                    ModelState.AddModelError("", ex.Message)
                    TraceUtils.WriteLine("Error: logon.aspx CheckAndRedirect: Could not initialize Servicemailbox - exit here. Error was: " & ex.Message)
                    Return
                End Try
            End If

            TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Init service mailbox successful.")

            If Not String.IsNullOrEmpty(sUser) Then
                Dim tmpContact As User = Nothing

                If microsoftToken IsNot Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Get user by WebRequest: " & sUser)
                    ' An exception adds an error but does not return. tmpContact stays Nothing, so
                    ' the not-found error below is added as well and the other logon methods still
                    ' run.
                    Try
                        tmpContact = GetUserbyWebRequest(sUser)
                    Catch ex As Exception
                        ModelState.AddModelError("", ex.Message)
                        TraceUtils.WriteLine("logon.aspx CheckAndRedirectMicrosoft: Error in GetUserbyrequest - exit here")

                    End Try
                End If

                ' Finding the contact counts as the logon itself, so AD and the mailbox logon
                ' below are skipped.
                If tmpContact Is Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirectMicrosoft: Contact NOT found. Users (contatcs) synched and up-to-date?")
                    ModelState.AddModelError("", clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngContactNotFound))
                Else
                    bLogOnAnotherMailbox = True
                End If
            ElseIf String.IsNullOrEmpty(sUser) Then
                ModelState.AddModelError("", clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.msgUsernameIsEmpty))
                Return
            End If
        End If

        Try
            ' In Azure mode the Microsoft token replaces any password check.
            If gSettings.IsAzure AndAlso microsoftToken IsNot Nothing Then
                bLogOnAnotherMailbox = True
            End If
            If Not gSettings.IsAzure Then
                If bLogOnAnotherMailbox = False AndAlso ConfigurationManager.AppSettings("AuthenticateByActiveDirectory") IsNot Nothing AndAlso CType(ConfigurationManager.AppSettings("AuthenticateByActiveDirectory"), Boolean) Then
                    TraceUtils.WriteLine("logon.aspx Authenticate by AD...")
                    Dim sDomain As String = String.Empty
                    If Not ConfigurationManager.AppSettings("LoginDomain") Is Nothing Then
                        sDomain = ConfigurationManager.AppSettings("LoginDomain")
                    End If
                    If sDomain = String.Empty Then
                        TraceUtils.WriteLine("auth 1a")
                        bLogOnAnotherMailbox = AuthenticateUser(GetDomainName(), sUser, sPassword)
                    Else
                        TraceUtils.WriteLine("auth 1b - " & sDomain)
                        bLogOnAnotherMailbox = AuthenticateUser(sDomain, sUser, sPassword)
                    End If
                End If

                If bLogOnAnotherMailbox = False Then
                    Try
                        TraceUtils.WriteLine(String.Format("logon.aspx CheckAndRedirect: Try to logon user {0} with email {1}", sUser, sEmail))
                        bLogOnAnotherMailbox = gSettings.cWS.LogOnAnotherMailBoxWithDefCred(sUser, sPassword, String.Empty, sEmail)
                    Catch ex As Exception
                        TraceUtils.WriteLine(String.Format("Error: logon.aspx CheckAndRedirect - logon failed, try logon with UPN {0} - Error was: {1}", sUserPrincipalName, ex.Message))
                        bLogOnAnotherMailbox = gSettings.cWS.LogOnAnotherMailBoxWithDefCred(sUserPrincipalName, sPassword, String.Empty, sEmail)
                    End Try
                End If
            End If

            If bLogOnAnotherMailbox = False Then
                TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Could not Logon at Mailbox " & sEmail & ". Exit here.")
                ModelState.AddModelError("", String.Format(clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.couldNotLogonToMailbox), sEmail))
                Return
            End If

            ' Same Azure handling as in CheckAndRedirect: the address defaults to the upn, the
            ' master database is connected with it, and the user must exist there.
            If gSettings.IsAzure Then
                If String.IsNullOrEmpty(sEmail) Then
                    sEmail = sUser
                End If
                If MasterDB Is Nothing Then
                    Dim loginfo = connectMasterDB(sEmail)
                    If loginfo.responseState <> "ok" Then
                        ModelState.AddModelError("", loginfo.responseValue)
                        Return
                    End If
                End If
                If MasterDB Is Nothing Then
                    ModelState.AddModelError("", String.Format("Connection to master database failed. Database provider ""{0}"" installed? See log file for details.", DatabaseProvider))
                End If

                tmpuser = startMod.UserFromDBbyMail(sEmail)
                If tmpuser Is Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Error in read user from DB (email). Exit here.")
                    Return
                End If
            ElseIf bLogOnAnotherMailbox = False Then
                tmpuser = gSettings.cWS.Service_Contact_Read(sEmail)
                If tmpuser Is Nothing Then
                    TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Error in read contact (email). Contact NOT found. Contacts synched and up to date? Exit here.")
                    Return
                End If
            Else
                ' After a successful non-Azure logon, the User is built from the upn as both name
                ' and mail. The contact returned by GetUserbyWebRequest is not reused here.
                tmpuser = New User(sUser)
                tmpuser.Mail = sUser
            End If

            If String.IsNullOrEmpty(tmpuser.Mail) Then
                tmpuser.Mail = sUser
            End If

            TraceUtils.WriteLine("logon.aspx CheckAndRedirect x1")
            tmpuser.ExchangeID = MasterDB.UserPreferences.GetItemByEmail(tmpuser.Mail).Id

            If tmpuser Is Nothing Then
                TraceUtils.WriteLine("logon.aspx lsu: NOTHING!")
            Else
                TraceUtils.WriteLine("logon.aspx lsu: " & tmpuser.ExchangeID)
            End If
            If Not gSettings.IsAzure AndAlso gSettings.cWS.ewsService Is Nothing Then
                If bLogOnAnotherMailbox = False Then gSettings.cWS.InitSession2010(tmpuser.Mail)
            End If
        Catch ex As Exception
            If ex.Message.IndexOf("(401)") > -1 Then
                ModelState.AddModelError("", clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.UsernameOrPassWrong))
            Else
                ModelState.AddModelError("", ex.Message)
            End If
            If bLogOnAnotherMailbox = False Then
                If Not String.IsNullOrEmpty(getCookieValue(Request, Cookies.Cookie_User, "user")) OrElse Not String.IsNullOrEmpty(getCookieValue(Request, Cookies.Cookie_User, "pass")) Then
                    deleteCookie(Request, Response, Cookies.Cookie_User)
                End If
            End If
            TraceUtils.WriteLine("Error: logon.aspx CheckAndRedirect: " & ex.Message)
            Return
        End Try

        ' The text boxes hold only what the form posted; on this path Page_Load does not fill them
        ' from the token.
        If chkRememberMe.Checked Then
            setCookieValue(Request, Response, Cookies.Cookie_User, "email", txtEmail.Text)
            setCookieValue(Request, Response, Cookies.Cookie_User, "user", txtUser.Text)
            setCookieValue(Request, Response, Cookies.Cookie_User, "pass", CryptEncryptCI.CryptString(txtPass.Text))
        End If

        gSettings.mySelected_user = tmpuser

        TraceUtils.WriteLine("logon.aspx CheckAndRedirect: Login to ci-archive-web successful. Redirect from login page.")
        ' The ticket is named by the token's upn.
        FormsAuthentication.RedirectFromLoginPage(sUser, False)

    End Sub

    ''' <summary>
    ''' Verifies the credentials against Office 365 EWS by running one real search in the target
    ''' mailbox, and returns True when that search raises no exception. The domain is passed to the
    ''' credential only when it is not empty. Autodiscover and web errors are logged and rethrown;
    ''' any other exception reaches the caller unchanged.
    ''' </summary>
    Public Function LogOnOffice365WithDefCred(sUser As String, sPass As String, sDomain As String, sMailbox As String) As Boolean
        Try
            Dim credential As Net.NetworkCredential = Nothing
            If Not String.IsNullOrEmpty(sDomain) Then
                credential = New Net.NetworkCredential(sUser, sPass, sDomain)
            Else
                credential = New Net.NetworkCredential(sUser, sPass)
            End If

            Dim strExchangeUrl As String = "outlook.office365.com"
            If MasterDB IsNot Nothing Then strExchangeUrl = MasterDB.Preferences.Instance.CloudOptions.CloudServer
            If String.IsNullOrEmpty(strExchangeUrl) Then strExchangeUrl = "outlook.office365.com"
            Dim strExchange As String = String.Empty
            strExchange = If(gSettings.GlobalSettings.UseSSL2010, "https", "http") & "://" & strExchangeUrl & "/ews/Exchange.asmx"

            If gSettings.GlobalSettings.MultiServer Then
                Try
                    Dim bAdConnected = ADConnected
                Catch ex As Exception
                End Try
            End If

            Dim service As New Service(strExchange, credential)

            Dim subject = "citest"
            ' The search asks for inbox items with the subject "citest". Only the request's
            ' success matters, not how many items it returns.
            Dim filter As New IsEqualTo(ItemPropertyPath.Subject, subject)

            ' An empty mailbox address means the user's own mailbox.
            If String.IsNullOrEmpty(sMailbox) Then sMailbox = sUser
            Dim mailbox As New Mailbox(sMailbox)

            Dim folderID As New StandardFolderId(StandardFolder.Inbox, mailbox)
            Dim iLast As Integer = service.FindItem(folderID, AppointmentPropertyPath.AllPropertyPaths, filter).Items.Count - 1
            Dim z As Integer = 0

            Return True
        Catch ex As Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        Catch ex As WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Writes the cookie as soon as the box is checked, with the same keys and password encoding as
    ''' the remember-me step after a successful login.
    ''' </summary>
    Protected Sub ChkRememberMe_CheckedChanged(sender As Object, e As EventArgs)
        ' Unchecking "remember me" keeps no credentials.
        If Not chkRememberMe.Checked.Value Then Return
        setCookieValue(Request, Response, Cookies.Cookie_User, "email", txtEmail.Text)
        setCookieValue(Request, Response, Cookies.Cookie_User, "user", txtUser.Text)
        setCookieValue(Request, Response, Cookies.Cookie_User, "pass", CryptEncryptCI.CryptString(txtPass.Text))
    End Sub

    ''' <summary>
    ''' Sets English texts first and then overrides them when UserLanguage does not start with "en".
    ''' Placeholders are set as attributes, so they render in the input elements. The username
    ''' placeholder can be replaced per language through lblUsername_EN or lblUsername_DE.
    ''' </summary>
    Protected Sub setLanguage()
        lblHeader.Text = "GALVENO-Archive"

        txtEmail.Attributes.Add("Placeholder", "Email address")
        If Not String.IsNullOrEmpty(ConfigurationManager.AppSettings("lblUsername_EN")) Then
            txtUser.Attributes.Add("Placeholder", ConfigurationManager.AppSettings("lblUsername_EN").ToString)
        Else
            txtUser.Attributes.Add("Placeholder", "Username")
        End If
        txtPass.Attributes.Add("Placeholder", "Password")

        btnLogin.Text = "Login"
        chkRememberMe.Text = "Remember me"
        ctxmLoginOptions.Items(0).Text = "Show email address"
        btnMicrosoftAccount.Text = "Continue with Microsoft"

        lblOr.Text = "OR"

        ' Azure mode always shows the Microsoft panel. Otherwise visibleMicrosoftLogin must
        ' convert to True. A value that cannot convert, such as "yes", throws, and the catch hides
        ' the panel.
        Try
            If gSettings.IsAzure Then
                pnlMicrosoftLogon.Visible = True
            Else
                If Not ConfigurationManager.AppSettings("visibleMicrosoftLogin") Is Nothing AndAlso CType(ConfigurationManager.AppSettings("visibleMicrosoftLogin"), Boolean) = True Then
                    pnlMicrosoftLogon.Visible = True
                Else
                    pnlMicrosoftLogon.Visible = False
                End If
            End If
        Catch ex As Exception
            pnlMicrosoftLogon.Visible = False
        End Try

        ' Languages starting with "de" get fixed German texts. Any other language reads its texts
        ' from FormLanguageList. In that case the Microsoft button and the "OR" label keep their
        ' English texts.
        If Not gSettings.UserLanguage.ToLower().StartsWith("en") Then
            If gSettings.UserLanguage.ToLower().StartsWith("de") Then

                btnMicrosoftAccount.Text = "Weiter mit Microsoft"
                lblOr.Text = "oder"

                lblHeader.Text = "GALVENO-Archive"
                txtEmail.Attributes.Add("Placeholder", "E-Mail Adresse")
                If Not String.IsNullOrEmpty(ConfigurationManager.AppSettings("lblUsername_DE")) Then
                    txtUser.Attributes.Add("Placeholder", ConfigurationManager.AppSettings("lblUsername_DE").ToString)
                Else
                    txtUser.Attributes.Add("Placeholder", "Benutzername")
                End If
                txtPass.Attributes.Add("Placeholder", "Passwort")
                btnLogin.Text = "Anmelden"
                chkRememberMe.Text = "Automatisch anmelden"
                ctxmLoginOptions.Items(0).Text = "E-Mail Addresse anzeigen"
            Else
                lblHeader.Text = GetLngValue(FormLanguageList, "lblHeader")
                txtEmail.Attributes.Add("Placeholder", GetLngValue(FormLanguageList, "lbltxtEmail"))
                txtUser.Attributes.Add("Placeholder", GetLngValue(FormLanguageList, "lbltxtUser"))
                txtPass.Attributes.Add("Placeholder", GetLngValue(FormLanguageList, "lbltxtPass"))
                btnLogin.Text = GetLngValue(FormLanguageList, "lblLogon")
                chkRememberMe.Text = GetLngValue(FormLanguageList, "lblChkRememberMe")
                ctxmLoginOptions.Items(0).Text = GetLngValue(FormLanguageList, "lblMsgShowEMail")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each panel is hidden only when its flag is present and converts to True. A missing key
    ''' leaves the panel as the markup defines it.
    ''' </summary>
    Private Sub initForm()
        If Not ConfigurationManager.AppSettings("disableRememberMe") Is Nothing AndAlso CType(ConfigurationManager.AppSettings("disableRememberMe"), Boolean) = True Then
            pnlRememberMe.Visible = False
        End If
        If Not ConfigurationManager.AppSettings("disableLoginOptions") Is Nothing AndAlso CType(ConfigurationManager.AppSettings("disableLoginOptions"), Boolean) = True Then
            pnlLoginOptions.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Button events fire after Page_Load, so CheckAndRedirect has already run on this postback
    ''' before the flag is set. The flag blocks it only on later requests. The remember-me choice is
    ''' kept in its own cookie, because this redirect leaves the page.
    ''' </summary>
    Private Sub btnMicrosoftAccount_Click(sender As Object, e As System.EventArgs) Handles btnMicrosoftAccount.Click
        RememberMe = chkRememberMe.Checked.Value

        Dim strMicrosoftLoginAuthorizeUrl As String = MicrosoftLoginService.GetAuthorizeUrl("")

        Log.Info(String.Format("btnMicrosoftAccount_Click MicrosoftLoginAuthorizeUrl: {0}", strMicrosoftLoginAuthorizeUrl))

        Session("GetMSToken") = True
        HttpContext.Current.Response.Redirect(strMicrosoftLoginAuthorizeUrl, True)
    End Sub

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is remember me. Using Cookies.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is remember me; otherwise, <c>false</c>.
    ''' </value>
    Public Property RememberMe() As Boolean
        Get
            ' A missing cookie means True. A cookie that cannot be parsed makes Boolean.TryParse
            ' set the value to False.
            Dim value = True
            Dim cookie = Request.Cookies("RememberMe")
            If cookie IsNot Nothing Then
                Boolean.TryParse(cookie.Value, value)
            End If
            Return value
        End Get
        Set(value As Boolean)
            ' The Boolean is stored as the text "True" or "False", which the getter parses back.
            Dim cookie = New HttpCookie("RememberMe", value)
            cookie.Expires = DateTime.Now.AddYears(1)
            ' Adding the cookie to Request.Cookies lets the getter see the new value within the
            ' same request; Response.Cookies sends it to the browser.
            Request.Cookies.Add(cookie)
            Response.Cookies.Add(cookie)
        End Set
    End Property

End Class
