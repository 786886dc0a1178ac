' Wraps an Exchange Web Services session built with the Independentsoft.Exchange library. It holds
' two connections: one for a user mailbox (ewsService and ewsMailbox), used for out-of-office
' reads and writes and for name lookups, and one for a shared service mailbox (myServiceService
' and myServiceMailbox), whose Contacts folder stores templates, user tables, temporary user
' lists, named user sets and per-user records. The connect methods build the service URL from
' global settings or from autodiscover and keep the bound objects in public fields, so later calls
' reuse them. Most store methods first call InitServiceMailbox when the service connection is
' still Nothing. Each stored record is a contact whose Email1Address holds a fixed key. User and
' list records keep their data as XML, which is encrypted and wrapped in a length-tagged block.
' Paged searches raise BgwInfo between pages.
Imports System.ComponentModel
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Independentsoft.Exchange
Imports Independentsoft.Exchange.Autodiscover
Imports GALVENO.Archive.SecurityCI

''' <summary>
''' An instance holds the credentials chosen in the constructor and the two bound services. The
''' service fields are public and reused, so the first successful bind fixes the URL and credentials
''' for the life of the instance. The one exception is AuthenticateExternalUser2010, which replaces
''' ewsService each time it runs.
''' </summary>
Public Class clsWebService
    ''' <summary>
    ''' None writes the XML with no indentation and no line breaks, so the payload that gets
    ''' encrypted stays compact. All three XML writers in this class use this setting.
    ''' </summary>
    Private xmlFormattingExchange As System.Xml.Formatting = System.Xml.Formatting.None
    ''' <summary>
    ''' Written as the ServiceVersion attribute on every XML root this class produces. Each reader
    ''' compares it with the literal "1.0", and a stored record with any other value is rejected
    ''' with an exception.
    ''' </summary>
    Private xmlServiceVersion As String = "1.0"

    ''' <summary>
    ''' Raised by the paged contact searches after each page except the last. The first argument is
    ''' the offset reached so far and the second is the total item count in the view, so a caller
    ''' can show progress as a fraction.
    ''' </summary>
    Public Delegate Sub BgwInfoEventHandler(ByVal IndexedPagingOffset As Integer, ByVal TotalItemsInView As Integer)

    Public Delegate Sub ReadDoneEventHandler()

    ' The event.
    Public Event BgwInfo As BgwInfoEventHandler
    Public Event ReadDone As ReadDoneEventHandler

    ' The _Tls12 variable.
    Private Const _Tls12 As System.Security.Authentication.SslProtocols = System.Security.Authentication.SslProtocols.Tls12
    ' The Tls12 variable.
    Private Const Tls12 As SecurityProtocolType = SecurityProtocolType.Tls12

    ''' <summary>
    ''' User-mailbox connection. It is bound by InitSession2010 or AuthenticateExternalUser2010 and
    ''' then read by GetGALUserBysAMAccountName, WebServiceGet and WebServiceSet, which use it
    ''' without checking for Nothing.
    ''' </summary>
    Public ewsService As Service
    ''' <summary>
    ''' Mailbox for the address given to the last init call. InitSession2010 compares its address
    ''' with the requested one to decide whether to switch mailbox and impersonation.
    ''' </summary>
    Public ewsMailbox As Mailbox
    ''' <summary>
    ''' Service-mailbox connection. InitServiceMailbox binds it once with the configured
    ''' credentials, and every contact-based record method in this class uses it.
    ''' </summary>
    Public myServiceService As Service
    ''' <summary>
    ''' Built from gSettings.GlobalSettings.EWSMail, the account whose Contacts folder holds the
    ''' stored records.
    ''' </summary>
    Public myServiceMailbox As Mailbox

    Private _IsDebugMode As Boolean
    Public Property IsDebugMode() As Boolean
        Get
            Return _IsDebugMode
        End Get
        Set(ByVal value As Boolean)
            _IsDebugMode = value
        End Set
    End Property

    ''' <summary>
    ''' Credentials are chosen in three steps, and each later step overrides the earlier ones: first
    ''' the arguments, then the cloud account when startMod.NoExchange is set, then
    ''' OtherExchangeUser from preferences when it is not empty. For example, with NoExchange on and
    ''' OtherExchangeUser set, the other user wins, with its configured domain or an empty one.
    ''' Nothing is contacted here; binding waits for InitSession2010, InitServiceMailbox or
    ''' AuthenticateExternalUser2010.
    ''' </summary>
    Public Sub New(ByVal sUser As String, ByVal sPassword As String, ByVal sDomain As String, ByVal bUseWIA As Boolean, ByVal Debugmode As Boolean)
        ' Only the user, the domain and the WIA flag go into the trace line; the password is left
        ' out.
        TraceUtils.WriteLine(String.Format("clsWebService->New(): Create new instance of Web Service with user '{0}' in domain '{1}'. useWIA = {2}", sUser, sDomain, bUseWIA.ToString))
        User = sUser
        Password = sPassword
        Domain = sDomain
        UseWIAWebService = bUseWIA
        IsDebugMode = Debugmode

        ' Cloud accounts carry no domain, so Domain is cleared here rather than kept from the
        ' argument.
        If startMod.NoExchange Then
            User = MasterDB.Preferences.Instance.CloudOptions.Username
            Password = MasterDB.Preferences.Instance.CloudOptions.Password
            Domain = String.Empty
        End If

        ' This check runs after the NoExchange block, so a configured other user also overrides
        ' the cloud account.
        If Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.OtherExchangeUser) Then
            If Not String.IsNullOrEmpty(MasterDB.Preferences.Instance.OtherExchangeDomain) Then
                TraceUtils.WriteLine("Use Exchange User {0} and Domain {1} from Setting", MasterDB.Preferences.Instance.OtherExchangeUser, MasterDB.Preferences.Instance.OtherExchangeDomain)
                User = MasterDB.Preferences.Instance.OtherExchangeUser
                Password = MasterDB.Preferences.Instance.OtherExchangePassword
                Domain = MasterDB.Preferences.Instance.OtherExchangeDomain
            Else
                TraceUtils.WriteLine("Use just Exchange User {0} from Setting", MasterDB.Preferences.Instance.OtherExchangeUser)
                User = MasterDB.Preferences.Instance.OtherExchangeUser
                Password = MasterDB.Preferences.Instance.OtherExchangePassword
                Domain = String.Empty
            End If
        End If
    End Sub

    Private _user As String

    Public Property User() As String
        Get
            User = _user
        End Get
        Set(ByVal Value As String)
            _user = Value
        End Set
    End Property

    Private _password As String

    Public Property Password() As String
        Get
            Password = _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    Private _domain As String

    Public Property Domain() As String
        Get
            Domain = _domain
        End Get
        Set(ByVal Value As String)
            _domain = Value
        End Set
    End Property

    Private _UseWIAWebService As Boolean

    Public Property UseWIAWebService() As Boolean
        Get
            UseWIAWebService = _UseWIAWebService
        End Get
        Set(ByVal Value As Boolean)
            _UseWIAWebService = Value
        End Set
    End Property

    Private _CurrentServer As String

    ''' <summary>
    ''' Holds the URL most recently used to build a service by any init or logon method, including
    ''' the service-mailbox bind. Callers can read it to see which endpoint is in use.
    ''' </summary>
    Public Property CurrentServer() As String
        Get
            CurrentServer = _CurrentServer
        End Get
        Set(ByVal Value As String)
            _CurrentServer = Value
        End Set
    End Property

    ''' <summary>
    ''' Binds ewsService to sMailbox on first use; later calls only retarget it. The URL comes from
    ''' the configured server or OtherServer, or from autodiscover when MultiServer is set. A
    ''' FindFolder probe on the mailbox root then reads the server version. Default Windows
    ''' credentials are used when UseWIAWebService is on; otherwise User, Password and Domain are
    ''' used together with impersonation of sMailbox. Returns True or throws, and every failure is
    ''' rethrown with ex.ToString.
    ''' </summary>
    Public Function InitSession2010(ByVal sMailbox As String) As Boolean
        Try
            ' An empty address stops here, before any network call. The Catch at the end wraps
            ' this exception like any other.
            If String.IsNullOrEmpty(sMailbox) Then
                Throw New Exception("Empty E-Mail Adress! Check Active Directory settings.")
            End If

            Dim exchServer As String = gSettings.GlobalSettings.ExchangeServer

            ' When OtherServer is set, it replaces the configured server for both the direct URL
            ' and the autodiscover request.
            If Not String.IsNullOrEmpty(OtherServer) Then
                exchServer = OtherServer
            End If

            ' Set before any service is built, so the very first request of this session already
            ' uses the protocol.
            If UseTLS12 Then
                TraceUtils.WriteLine(String.Format("Protocol need set to : {0}", "TLS 1.2"))
                ServicePointManager.SecurityProtocol = Tls12
                TraceUtils.WriteLine(String.Format("Protocol is set to : {0}", "TLS 1.2"))
            End If

            If UseWIAWebService Then
                ' DefaultCredentials carries the identity of the running process, so no user name
                ' or password from this instance is sent in this branch.
                Dim nCredentialUseWIA As System.Net.ICredentials = CredentialCache.DefaultCredentials()

                Dim sEwsURL As String = String.Empty

                ' The direct URL is the scheme chosen by UseSSL2010, then the server name, then
                ' the fixed path /ews/Exchange.asmx.
                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + exchServer + "/ews/Exchange.asmx"
                If IsDebugMode Then
                    TraceUtils.WriteLine("DEFCRED URL Exchange: " + sEwsURL)
                End If

                'Get Autodiscover information
                If gSettings.GlobalSettings.MultiServer Then
                    ' With MultiServer on, the direct URL is replaced by the one autodiscover
                    ' returns. In this branch that happens whatever ADConnected says; the
                    ' credential branch below also requires ADConnected.
                    sEwsURL = GetAutoDiscoverOutlookInfoICred(nCredentialUseWIA, exchServer, sMailbox)
                End If

                'check if already bound to Exchange
                If Me.ewsService Is Nothing Then
                    ' A service is built only when ewsService is still Nothing.
                    ' Once a service is bound, later calls reuse it,
                    ' whatever URL they compute.
                    Me.CurrentServer = sEwsURL

                    ewsService = New Service(sEwsURL, nCredentialUseWIA)

                    If IsDebugMode Then
                        TraceUtils.WriteLine("DEFCRED 1")
                    End If

                    'does not work with Access, fails without message
                    ewsService.KeepAlive = False

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version"))
                    End If

                    ' The restriction asks for mail-class folders under the mailbox root. Only the
                    ' response's ServerVersionInfo is read from the result, not the folders.
                    Dim n As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 1"))
                    End If

                    ' This is the first real request on the new service, so a wrong URL or wrong
                    ' credentials surface here as an exception, which the outer Catch wraps.
                    Dim fr As FindFolderResponse = ewsService.FindFolder(StandardFolder.MailboxRoot, n)

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 2"))
                    End If

                    ' These stay 0 when fr is Nothing. HandleExchangeVersion then treats major 0
                    ' as older than 14 and returns its oldest request version.
                    Dim ExchangeversionMajor As Integer
                    Dim ExchangeversionMinor As Integer
                    Dim ExchangeVersionMajorBuildNumber As Integer
                    Dim ExchangeVersionMinorBuildNumber As Integer

                    If Not fr Is Nothing Then
                        If IsDebugMode Then
                            TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 3"))
                        End If

                        ExchangeversionMajor = fr.ServerVersionInfo.MajorVersion
                        ExchangeversionMinor = fr.ServerVersionInfo.MinorVersion
                        ExchangeVersionMajorBuildNumber = fr.ServerVersionInfo.MajorBuildNumber
                        ExchangeVersionMinorBuildNumber = fr.ServerVersionInfo.MinorBuildNumber

                        If IsDebugMode Then
                            TraceUtils.WriteLine(String.Format("InitSession2010 - Major: {0} Minor: {1} MajorBuild: {2} MinorBuild {3}",
                                ExchangeversionMajor, ExchangeversionMinor, ExchangeVersionMajorBuildNumber, ExchangeVersionMinorBuildNumber))
                        End If
                    End If

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 4"))

                        TraceUtils.WriteLine("DEFCRED 2")
                    End If

                    ' The mailbox, the service-mailbox bind and the request version are set
                    ' together, and only when ewsMailbox is still Nothing.
                    If ewsMailbox Is Nothing Then
                        ewsMailbox = New Mailbox(sMailbox)

                        If IsDebugMode Then
                            TraceUtils.WriteLine("DEFCRED 3")
                        End If

                        ' InitServiceMailbox runs before RequestServerVersion is set below, and it
                        ' overwrites CurrentServer with the service-mailbox URL. After a first
                        ' bind, CurrentServer can therefore hold that URL rather than sEwsURL.
                        If myServiceService Is Nothing Then
                            InitServiceMailbox()
                        End If

                        ' Set after the probe, because the version is only known from the probe's
                        ' response.
                        ewsService.RequestServerVersion = HandleExchangeVersion(ExchangeversionMajor, ExchangeversionMinor, ExchangeVersionMajorBuildNumber, ExchangeVersionMinorBuildNumber)
                    End If
                End If
            Else
                ' The credential carries the stored User, Password and Domain. Domain can be
                ' String.Empty after the constructor's cloud or other-user overrides.
                Dim nCredential As NetworkCredential = New NetworkCredential(User, Password, Domain)

                Dim sEwsURL As String = String.Empty

                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + exchServer + "/ews/Exchange.asmx"

                If gSettings.GlobalSettings.MultiServer Then
                    ' Here autodiscover also needs ADConnected; without it, the direct URL stays
                    ' in use.
                    If ADConnected Then
                        sEwsURL = GetAutoDiscoverOutlookInfoNWCred(nCredential, exchServer, sMailbox)
                    End If
                End If

                'check if already bound to Exchange
                If Me.ewsService Is Nothing Then
                    Me.CurrentServer = sEwsURL

                    If IsDebugMode Then
                        TraceUtils.WriteLine("NWCRED URL Exchange: " + sEwsURL)
                    End If

                    ewsService = New Service(sEwsURL, nCredential)

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Setting impersonation to {0}", sMailbox))
                    End If
                    ' Impersonation makes every request of this service act on sMailbox with the
                    ' stored account's rights. The WIA branch sets no impersonation at bind time.
                    ewsService.ExchangeImpersonation = New Identity(sMailbox)

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version"))
                    End If

                    Dim n As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 1"))
                    End If

                    ' Same version probe as in the WIA branch. It runs after impersonation is set,
                    ' so it reads the root of sMailbox rather than of the signed-in account.
                    Dim fr As FindFolderResponse = ewsService.FindFolder(StandardFolder.MailboxRoot, n)

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 2"))
                    End If

                    Dim ExchangeversionMajor As Integer
                    Dim ExchangeversionMinor As Integer
                    Dim ExchangeVersionMajorBuildNumber As Integer
                    Dim ExchangeVersionMinorBuildNumber As Integer

                    If Not fr Is Nothing Then
                        If IsDebugMode Then
                            TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 3"))
                        End If

                        ExchangeversionMajor = fr.ServerVersionInfo.MajorVersion
                        ExchangeversionMinor = fr.ServerVersionInfo.MinorVersion
                        ExchangeVersionMajorBuildNumber = fr.ServerVersionInfo.MajorBuildNumber
                        ExchangeVersionMinorBuildNumber = fr.ServerVersionInfo.MinorBuildNumber

                        If IsDebugMode Then
                            TraceUtils.WriteLine(String.Format("InitSession2010 - Major: {0} Minor: {1} MajorBuild: {2} MinorBuild {3}",
                                ExchangeversionMajor, ExchangeversionMinor, ExchangeVersionMajorBuildNumber, ExchangeVersionMinorBuildNumber))
                        End If
                    End If

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("Get restriction for Server-Version 4"))
                    End If

                    If IsDebugMode Then
                        TraceUtils.WriteLine("NWCRED 1")
                    End If

                    'does not work with Exchange
                    ewsService.KeepAlive = False

                    If IsDebugMode Then
                        TraceUtils.WriteLine("NWCRED 2")
                    End If

                    If ewsMailbox Is Nothing Then
                        ewsMailbox = New Mailbox(sMailbox)

                        If IsDebugMode Then
                            TraceUtils.WriteLine("NWCRED 3")
                        End If

                        If myServiceService Is Nothing Then
                            InitServiceMailbox()
                        End If

                        ewsService.RequestServerVersion = HandleExchangeVersion(ExchangeversionMajor, ExchangeversionMinor, ExchangeVersionMajorBuildNumber, ExchangeVersionMinorBuildNumber)
                    End If
                End If
            End If

            ' When impersonation is already set, this runs on every call, whether newly bound or
            ' reused, and points the shared service at sMailbox through impersonation. This
            ' comparison is case-sensitive and the one below is not. A change only in letter case
            ' therefore resets impersonation but keeps ewsMailbox.
            If ewsService.ExchangeImpersonation IsNot Nothing AndAlso ewsService.ExchangeImpersonation.PrimarySmtpAddress <> sMailbox Then
                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("CHECKMAILBOX Setting impersonation to {0}", sMailbox))
                End If
                ewsService.ExchangeImpersonation = New Identity(sMailbox)
                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("CHECKMAILBOX Setting impersonation DONE to {0}", sMailbox))
                End If
            End If

            ' The comparison goes through ToLower, so it ignores case. Asking for the same address
            ' in different letter case keeps the mailbox. A different address replaces it and sets
            ' impersonation again, also in the WIA branch, where none was set at bind time.
            If ewsMailbox.EmailAddress.ToLower <> sMailbox.ToLower Then
                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("SET new EWSMailBox"))
                End If
                ewsMailbox = New Mailbox(sMailbox)
                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("SET new EWSMailBox-Impersonation"))
                End If
                ewsService.ExchangeImpersonation = New Identity(sMailbox)
            End If

            If IsDebugMode Then
                TraceUtils.WriteLine(String.Format("EXIT InitSession 2010"))
            End If
        Catch ex As System.Exception
            ' ex.ToString puts the full original text, including type name and stack, into the
            ' message of the new exception.
            Throw New System.Exception(String.Format("ERROR InitSession2010: {0}", ex.ToString))
        End Try

        If IsDebugMode Then
            TraceUtils.WriteLine("Leave Initsession - Return True")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Maps the server version from the probe to a RequestServerVersion. Only the major and minor
    ''' numbers are used; the build numbers are ignored. Examples: 14.1 gives Exchange2010_SP1, 14.3
    ''' gives Exchange2010_SP2, 15.x gives Exchange2013, and 8.3 gives Exchange2007_SP1 and also
    ''' switches on two global settings.
    ''' </summary>
    Private Function HandleExchangeVersion(ByVal ExchangeversionMajor As Integer, ByVal ExchangeversionMinor As Integer, ByVal ExchangeVersionMajorBuildNumber As Integer, ByVal ExchangeVersionMinorBuildNumber As Integer) As RequestServerVersion
        Dim re As RequestServerVersion = RequestServerVersion.Exchange2007_SP1
        Try
            Select Case ExchangeversionMajor
                Case Is < 14
                    'Exchange Version older than 14 - Attachmentfunctions aktivate
                    re = RequestServerVersion.Exchange2007_SP1
                    ' Side effect on global settings: for a server older than 14,
                    ' ForwardOverADOnly and DeleteADForwardingToo are switched on for the whole
                    ' program. Nothing in this method switches them off again when a newer server
                    ' is found later.
                    gSettings.GlobalSettings.ForwardOverADOnly = True
                    gSettings.GlobalSettings.DeleteADForwardingToo = True
                Case 14
                    Try
                        Select Case ExchangeversionMinor
                            Case Is = 0
                                'Exchange Version 14.0.x.x
                                re = RequestServerVersion.Exchange2010
                            Case Is = 1
                                'Exchange Version 14.1.x.x
                                re = RequestServerVersion.Exchange2010_SP1
                            Case Is = 2
                                'Exchange Version 14.2.x.x
                                re = RequestServerVersion.Exchange2010_SP2
                            ' Any 14.x minor above 2 is treated as SP2.
                            Case Else
                                re = RequestServerVersion.Exchange2010_SP2
                        End Select
                    Catch exMinor As System.Exception
                        re = RequestServerVersion.Exchange2010_SP2
                    End Try
                Case Is = 15
                    'Exchange Version 15.x.x.x
                    re = RequestServerVersion.Exchange2013
            End Select
        Catch ex As Exception
            re = RequestServerVersion.Exchange2010_SP2
        End Try

        Return re
    End Function

    ''' <summary>
    ''' Binds myServiceService and myServiceMailbox once each, for the mailbox named by
    ''' GlobalSettings.EWSMail, using the stored credentials or, with startMod.NoExchange, the cloud
    ''' account. The URL uses the configured server or OtherServer when ADConnected is set and
    ''' EWSServerUrl otherwise. Autodiscover on EWSMail replaces it when both MultiServer and
    ''' ADConnected are on. Later calls rebuild the URL and the credential but reuse the existing
    ''' service. Returns True or throws with ex.ToString as the message.
    ''' </summary>
    Public Function InitServiceMailbox() As Boolean
        Try
            Dim exchServer As String = gSettings.GlobalSettings.ExchangeServer

            If Not String.IsNullOrEmpty(OtherServer) Then
                exchServer = OtherServer
            End If

            If UseTLS12 Then
                TraceUtils.WriteLine(String.Format("Protocol need set to : {0}", "TLS 1.2"))
                ServicePointManager.SecurityProtocol = Tls12
                TraceUtils.WriteLine(String.Format("Protocol is set to : {0}", "TLS 1.2"))
            End If

            Dim nCredential As NetworkCredential = New NetworkCredential(User, Password, Domain)

            If startMod.NoExchange Then
                ' The cloud credential has no domain part, unlike the three-part credential built
                ' just above.
                nCredential = New NetworkCredential(MasterDB.Preferences.Instance.CloudOptions.Username, MasterDB.Preferences.Instance.CloudOptions.Password)
            End If

            Dim sEwsURL As String = String.Empty

            ' An empty EWSServerUrl is filled with the server name inside the global settings
            ' object itself, so every later reader of that setting sees it.
            If gSettings.GlobalSettings.EWSServerUrl = String.Empty Then
                gSettings.GlobalSettings.EWSServerUrl = exchServer
            End If

            ' With ADConnected the server name is used. Otherwise EWSServerUrl is used, which
            ' after the step above equals the server name unless it was configured separately.
            If ADConnected Then
                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + exchServer + "/ews/Exchange.asmx"
            Else
                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + gSettings.GlobalSettings.EWSServerUrl + "/ews/Exchange.asmx"
            End If

            If IsDebugMode Then
                TraceUtils.WriteLine("InitServiceMailbox url1: " + sEwsURL)
            End If

            If gSettings.GlobalSettings.MultiServer Then
                If ADConnected Then
                    ' Autodiscover is asked about the service mailbox address, not a user address,
                    ' so in MultiServer setups the URL points to the server holding that mailbox.
                    sEwsURL = GetAutoDiscoverOutlookInfoNWCred(nCredential, exchServer, gSettings.GlobalSettings.EWSMail)
                End If
            End If

            'check if already bound to Exchange
            If myServiceService Is Nothing Then
                Me.CurrentServer = sEwsURL

                If IsDebugMode Then
                    TraceUtils.WriteLine("InitServiceMailbox NWCRED URL Exchange: " + sEwsURL)
                End If

                ' No impersonation is set here, so requests run as the signed-in account. The
                ' record methods name the EWSMail mailbox explicitly in their folder ids where
                ' they need it.
                myServiceService = New Service(sEwsURL, nCredential)

                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("InitServiceMailbox - Get restriction for Server-Version"))
                End If

                Dim n As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)

                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("InitServiceMailbox - Get restriction for Server-Version 1"))
                End If

                Dim fr As FindFolderResponse = myServiceService.FindFolder(StandardFolder.MailboxRoot, n)

                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("InitServiceMailbox - Get restriction for Server-Version 2"))
                End If

                Dim ExchangeversionMajor As Integer
                Dim ExchangeversionMinor As Integer
                Dim ExchangeVersionMajorBuildNumber As Integer
                Dim ExchangeVersionMinorBuildNumber As Integer

                If Not fr Is Nothing Then
                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("InitServiceMailbox - Get restriction for Server-Version 3"))
                    End If

                    ExchangeversionMajor = fr.ServerVersionInfo.MajorVersion
                    ExchangeversionMinor = fr.ServerVersionInfo.MinorVersion
                    ExchangeVersionMajorBuildNumber = fr.ServerVersionInfo.MajorBuildNumber
                    ExchangeVersionMinorBuildNumber = fr.ServerVersionInfo.MinorBuildNumber

                    If IsDebugMode Then
                        TraceUtils.WriteLine(String.Format("InitServiceMailbox - Major: {0} Minor: {1} MajorBuild: {2} MinorBuild {3}",
                            ExchangeversionMajor, ExchangeversionMinor, ExchangeVersionMajorBuildNumber, ExchangeVersionMinorBuildNumber))
                    End If
                End If

                If IsDebugMode Then
                    TraceUtils.WriteLine(String.Format("InitServiceMailbox - Get restriction for Server-Version 4"))
                End If

                If IsDebugMode Then
                    TraceUtils.WriteLine("InitServiceMailbox NWCRED 1")
                End If

                ' Unlike InitSession2010, the request version is set right after the probe
                ' whenever a new service is bound here.
                myServiceService.RequestServerVersion = HandleExchangeVersion(ExchangeversionMajor, ExchangeversionMinor, ExchangeVersionMajorBuildNumber, ExchangeVersionMinorBuildNumber)
            End If

            ' This check is separate from the service check, so a service bound earlier still gets
            ' its mailbox object when that is missing.
            If myServiceMailbox Is Nothing Then
                If IsDebugMode Then
                    TraceUtils.WriteLine("InitServiceMailbox servicemailbox set to: " + gSettings.GlobalSettings.EWSMail)
                End If
                myServiceMailbox = New Mailbox(gSettings.GlobalSettings.EWSMail)
            End If

            If IsDebugMode Then
                TraceUtils.WriteLine("Leave InitServiceMailbox - Return True")
            End If
            Return True

        Catch ex As System.Exception
            Throw New System.Exception(ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Always builds a new ewsService and ewsMailbox for sMailbox and replaces any bound ones. It
    ''' uses default Windows credentials when useWIA is set and the stored credentials otherwise.
    ''' Apart from autodiscover it sends no request, and it sets no impersonation, no request
    ''' version and no TLS setting, so wrong credentials only show up on the first real call.
    ''' Failures are rethrown carrying only the message.
    ''' </summary>
    Public Function AuthenticateExternalUser2010(ByVal sMailbox As String, ByVal useWIA As Boolean) As Boolean
        Try
            If String.IsNullOrEmpty(sMailbox) Then
                Throw New Exception("Empty E-Mail Adress! Check Active Directory settings.")
            End If

            Dim exchServer As String = gSettings.GlobalSettings.ExchangeServer

            If Not String.IsNullOrEmpty(OtherServer) Then
                exchServer = OtherServer
            End If

            ' The useWIA argument decides the credential type here, not the UseWIAWebService
            ' property.
            If useWIA Then
                Dim nCredentialUseWIA As System.Net.ICredentials
                nCredentialUseWIA = CredentialCache.DefaultCredentials()

                Dim sEwsURL As String = String.Empty

                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + exchServer + "/ews/Exchange.asmx"
                If IsDebugMode Then
                    TraceUtils.WriteLine("DEFCRED URL Exchange: " + sEwsURL)
                End If

                'Get Autodiscover information
                If gSettings.GlobalSettings.MultiServer Then
                    If ADConnected Then
                        sEwsURL = GetAutoDiscoverOutlookInfoICred(nCredentialUseWIA, exchServer, sMailbox)
                    End If
                End If

                ' CurrentServer is set before the service is built, so it holds the URL even when
                ' construction throws.
                CurrentServer = sEwsURL
                ewsService = New Service(sEwsURL, nCredentialUseWIA)

                If IsDebugMode Then
                    TraceUtils.WriteLine("DEFCRED 1")
                End If

                'does not work with Access, fails without message
                ewsService.KeepAlive = False

                If IsDebugMode Then
                    TraceUtils.WriteLine("DEFCRED 2")
                End If

                ewsMailbox = New Mailbox(sMailbox)

                If IsDebugMode Then
                    TraceUtils.WriteLine("DEFCRED 3")
                End If
            Else
                Dim nCredential As NetworkCredential = New NetworkCredential(User, Password, Domain)

                Dim sEwsURL As String = String.Empty

                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + exchServer + "/ews/Exchange.asmx"

                If gSettings.GlobalSettings.MultiServer Then
                    If ADConnected Then
                        sEwsURL = GetAutoDiscoverOutlookInfoNWCred(nCredential, exchServer, sMailbox)
                    End If
                End If

                CurrentServer = sEwsURL

                If IsDebugMode Then
                    TraceUtils.WriteLine("NWCRED URL Exchange: " + sEwsURL)
                End If

                ewsService = New Service(sEwsURL, nCredential)

                If IsDebugMode Then
                    TraceUtils.WriteLine("NWCRED 1")
                End If

                'does not work with Exchange
                ewsService.KeepAlive = False

                If IsDebugMode Then
                    TraceUtils.WriteLine("NWCRED 2")
                End If

                ewsMailbox = New Mailbox(sMailbox)

                If IsDebugMode Then
                    TraceUtils.WriteLine("NWCRED 3")
                End If
            End If
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try

        If IsDebugMode Then
            TraceUtils.WriteLine("Leave Initsession - Return True")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks whether the given credentials can read another mailbox. An empty sUser selects
    ''' default Windows credentials; otherwise sUser and sPass are used, with sDomain when it is not
    ''' empty. The check uses a local service and leaves ewsService untouched, although
    ''' CurrentServer is updated. Only the configured server is used; OtherServer is not consulted.
    ''' A search in the Inbox of sMailbox for a fixed subject that completes, even with no hits,
    ''' returns True.
    ''' </summary>
    Public Function LogOnAnotherMailBoxWithDefCred(ByVal sUser As String, ByVal sPass As String, ByVal sDomain As String, ByVal sMailbox As String) As Boolean
        Try
            Dim myRsvsc2010 As Service = Nothing
            If String.IsNullOrEmpty(sUser) Then
                Dim nCredentialUseWIA As System.Net.ICredentials
                nCredentialUseWIA = CredentialCache.DefaultCredentials()

                Dim globalServer As String = gSettings.GlobalSettings.ExchangeServer
                Dim sEwsURL As String = String.Empty
                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + globalServer + "/ews/Exchange.asmx"

                If IsDebugMode Then
                    TraceUtils.WriteLine("DEFCRED URL Exchange: " + sEwsURL)
                End If

                If gSettings.GlobalSettings.MultiServer Then
                    ' Autodiscover errors are swallowed, so the check falls back to the direct URL
                    ' instead of failing.
                    Try
                        If ADConnected Then
                            sEwsURL = GetAutoDiscoverOutlookInfoICred(nCredentialUseWIA, globalServer, sMailbox)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                CurrentServer = sEwsURL
                myRsvsc2010 = New Service(sEwsURL, nCredentialUseWIA)
            Else
                Dim nCredential As NetworkCredential = Nothing

                If Not String.IsNullOrEmpty(sDomain) Then
                    nCredential = New NetworkCredential(sUser, sPass, sDomain)
                Else
                    nCredential = New NetworkCredential(sUser, sPass)
                End If

                Dim globalServer As String = gSettings.GlobalSettings.ExchangeServer
                Dim sEwsURL As String = String.Empty
                sEwsURL = CStr(IIf(gSettings.GlobalSettings.UseSSL2010, "https", "http")) + "://" + globalServer + "/ews/Exchange.asmx"

                If IsDebugMode Then
                    TraceUtils.WriteLine("NWCRED URL Exchange: " + sEwsURL)
                End If

                If gSettings.GlobalSettings.MultiServer Then
                    Try
                        If ADConnected Then
                            ' NetworkCredential also implements ICredentials, so the ICredentials
                            ' variant of autodiscover accepts it.
                            sEwsURL = GetAutoDiscoverOutlookInfoICred(nCredential, globalServer, sMailbox)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                CurrentServer = sEwsURL
                myRsvsc2010 = New Service(sEwsURL, nCredential)
            End If

            Dim subjectSearch As String = "citest"
            Dim myIsEquaSubject As New IsEqualTo(ItemPropertyPath.Subject, subjectSearch)
            Dim myDaMailbox As New Mailbox(sMailbox)
            Dim mysfid As New StandardFolderId(StandardFolder.Inbox, myDaMailbox)

            ' The request itself is the test. An access or authentication error raised here ends
            ' the method through the handlers below or passes through to the caller.
            Dim i As Integer = myRsvsc2010.FindItem(mysfid, AppointmentPropertyPath.AllPropertyPaths, myIsEquaSubject).Items.Count - 1
            Dim g As Integer = 0
        Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " + ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " + ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Queries the autodiscover endpoint on Server for the Outlook provider settings of
    ''' mailboxAddress and returns the account's ExchangeWebServiceUrl. The request always uses
    ''' https, whatever UseSSL2010 says. Everything else in the answer is only written to the trace.
    ''' The result is String.Empty when the answer has no account or no Exchange protocol section,
    ''' and callers take that value as their URL. Autodiscover and web errors are rethrown as plain
    ''' exceptions with the message.
    ''' </summary>
    Private Function GetAutoDiscoverOutlookInfoNWCred(ByVal credential As NetworkCredential, ByVal Server As String, ByVal mailboxAddress As String) As String
        TraceUtils.WriteLine("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoNWCred ---")

        ' The path /autodiscover/autodiscover.xml is appended to the bare server name.
        Dim url As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
        Dim res As String = String.Empty

        Dim adService As AutodiscoverService = New AutodiscoverService(url, credential)

        Try
            Dim outlookProvider As OutlookProvider = adService.AutodiscoverOutlookProvider(mailboxAddress)

            If outlookProvider.User IsNot Nothing Then
                Dim adUser As Independentsoft.Exchange.Autodiscover.User = outlookProvider.User

                TraceUtils.WriteLine("DisplayName = " & adUser.DisplayName)
                TraceUtils.WriteLine("DeploymentId = " & adUser.DeploymentId)
                TraceUtils.WriteLine("LegacyDN = " & adUser.LegacyDN)
            End If

            If outlookProvider.Account IsNot Nothing Then
                Dim adAccount As Account = outlookProvider.Account
                Dim exProtocol As ExchangeProtocol = adAccount.ExchangeProtocol
                Dim webProt As WebProtocol = adAccount.WebProtocol

                If exProtocol IsNot Nothing Then
                    TraceUtils.WriteLine("Server = " & exProtocol.Server)
                    TraceUtils.WriteLine("ServerDN = " & exProtocol.ServerDN)
                    TraceUtils.WriteLine("ServerVersion = " & exProtocol.ServerVersion)
                    TraceUtils.WriteLine("ActiveDirectory = " & exProtocol.ActiveDirectory)

                    TraceUtils.WriteLine("AuthenticationPackage = " & CStr(exProtocol.AuthenticationPackage))

                    TraceUtils.WriteLine("MailboxDatabaseLegacyDN = " & exProtocol.MailboxDatabaseLegacyDN)
                    TraceUtils.WriteLine("AvailabilityServiceUrl = " & exProtocol.AvailabilityServiceUrl)

                    ' This is the only value that leaves the method; every other field is logged
                    ' for diagnosis only.
                    res = exProtocol.ExchangeWebServiceUrl
                    TraceUtils.WriteLine("ExchangeWebServiceUrl = " & exProtocol.ExchangeWebServiceUrl)

                    TraceUtils.WriteLine("OfflineAddressBookUrl = " & exProtocol.OfflineAddressBookUrl)
                    TraceUtils.WriteLine("OutOfOfficeUrl = " & exProtocol.OutOfOfficeUrl)
                    TraceUtils.WriteLine("UnifiedMessagingServiceUrl = " & exProtocol.UnifiedMessagingServiceUrl)
                End If

                If webProt IsNot Nothing Then
                    If webProt.InternalAccess IsNot Nothing Then
                        ' Internal and external web access URLs are traced, each with its
                        ' authentication methods. None of them affect the result.
                        Dim owa As System.Collections.Generic.IList(Of OutlookWebAccessUrl) = webProt.InternalAccess.OutlookWebAccessUrls
                        Dim i As Integer = 0
                        While i < owa.Count
                            TraceUtils.WriteLine("OWA Url = " & owa(i).Url)

                            Dim j As Integer = 0
                            While j < owa(i).AuthenticationMethods.Count
                                TraceUtils.WriteLine("OWA Authentication = " & owa(i).AuthenticationMethods(j).ToString())
                                j = j + 1
                            End While

                            i = i + 1
                        End While
                    End If

                    If webProt.ExternalAccess IsNot Nothing Then
                        Dim owa As System.Collections.Generic.IList(Of OutlookWebAccessUrl) = webProt.ExternalAccess.OutlookWebAccessUrls
                        Dim i As Integer = 0
                        While i < owa.Count
                            TraceUtils.WriteLine("OWA Url = " & owa(i).Url)

                            Dim j As Integer = 0
                            While j < owa(i).AuthenticationMethods.Count
                                TraceUtils.WriteLine("OWA Authentication = " & owa(i).AuthenticationMethods(j).ToString())
                                j = j + 1
                            End While

                            i = i + 1
                        End While
                    End If
                End If
            End If

            TraceUtils.WriteLine("---Autodiscover Outlook END --- Return value: " & res)

            Return res

        Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Same lookup and result as GetAutoDiscoverOutlookInfoNWCred, but it accepts any ICredentials,
    ''' so it serves both default Windows credentials and NetworkCredential objects. Error handling
    ''' is identical: autodiscover and web errors become plain exceptions with the message, and
    ''' other exceptions pass through.
    ''' </summary>
    Private Function GetAutoDiscoverOutlookInfoICred(ByVal credential As System.Net.ICredentials, ByVal Server As String, ByVal mailboxAddress As String) As String
        TraceUtils.WriteLine("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoICred ---")

        Dim url As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
        Dim res As String = String.Empty

        Dim adService As AutodiscoverService = New AutodiscoverService(url, credential)

        Try
            Dim outlookProvider As OutlookProvider = adService.AutodiscoverOutlookProvider(mailboxAddress)

            If outlookProvider.User IsNot Nothing Then
                Dim adUser As Independentsoft.Exchange.Autodiscover.User = outlookProvider.User

                TraceUtils.WriteLine("DisplayName = " & adUser.DisplayName)
                TraceUtils.WriteLine("DeploymentId = " & adUser.DeploymentId)
                TraceUtils.WriteLine("LegacyDN = " & adUser.LegacyDN)
            End If

            If outlookProvider.Account IsNot Nothing Then
                Dim adAccount As Account = outlookProvider.Account
                Dim exProtocol As ExchangeProtocol = adAccount.ExchangeProtocol
                Dim webProt As WebProtocol = adAccount.WebProtocol

                If exProtocol IsNot Nothing Then
                    TraceUtils.WriteLine("Server = " & exProtocol.Server)
                    TraceUtils.WriteLine("ServerDN = " & exProtocol.ServerDN)
                    TraceUtils.WriteLine("ServerVersion = " & exProtocol.ServerVersion)
                    TraceUtils.WriteLine("ActiveDirectory = " & exProtocol.ActiveDirectory)

                    TraceUtils.WriteLine("AuthenticationPackage = " & CStr(exProtocol.AuthenticationPackage))

                    TraceUtils.WriteLine("MailboxDatabaseLegacyDN = " & exProtocol.MailboxDatabaseLegacyDN)
                    TraceUtils.WriteLine("AvailabilityServiceUrl = " & exProtocol.AvailabilityServiceUrl)

                    res = exProtocol.ExchangeWebServiceUrl
                    TraceUtils.WriteLine("ExchangeWebServiceUrl = " & exProtocol.ExchangeWebServiceUrl)

                    TraceUtils.WriteLine("OfflineAddressBookUrl = " & exProtocol.OfflineAddressBookUrl)
                    TraceUtils.WriteLine("OutOfOfficeUrl = " & exProtocol.OutOfOfficeUrl)
                    TraceUtils.WriteLine("UnifiedMessagingServiceUrl = " & exProtocol.UnifiedMessagingServiceUrl)
                End If

                If webProt IsNot Nothing Then
                    If webProt.InternalAccess IsNot Nothing Then
                        Dim owa As System.Collections.Generic.IList(Of OutlookWebAccessUrl) = webProt.InternalAccess.OutlookWebAccessUrls
                        Dim i As Integer = 0
                        While i < owa.Count
                            TraceUtils.WriteLine("OWA Url = " & owa(i).Url)

                            Dim j As Integer = 0
                            While j < owa(i).AuthenticationMethods.Count
                                TraceUtils.WriteLine("OWA Authentication = " & owa(i).AuthenticationMethods(j).ToString())
                                j = j + 1
                            End While

                            i = i + 1
                        End While
                    End If

                    If webProt.ExternalAccess IsNot Nothing Then
                        Dim owa As System.Collections.Generic.IList(Of OutlookWebAccessUrl) = webProt.ExternalAccess.OutlookWebAccessUrls
                        Dim i As Integer = 0
                        While i < owa.Count
                            TraceUtils.WriteLine("OWA Url = " & owa(i).Url)

                            Dim j As Integer = 0
                            While j < owa(i).AuthenticationMethods.Count
                                TraceUtils.WriteLine("OWA Authentication = " & owa(i).AuthenticationMethods(j).ToString())
                                j = j + 1
                            End While

                            i = i + 1
                        End While
                    End If
                End If
            End If

            TraceUtils.WriteLine("---Autodiscover Outlook END --- Return value: " & res)

            Return res

        Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function


    ''' <summary>
    ''' Resolves searchphrase against the directory through the service connection. Returns up to
    ''' MaxCountOfResults entries in the order the server resolves them. Each entry is a two-element
    ''' array: index 0 holds the name and index 1 the e-mail address. Resolutions that carry only a
    ''' contact are traced but not returned.
    ''' </summary>
    Public Function GetGALUsers(ByVal MaxCountOfResults As Integer, ByVal searchphrase As String) As List(Of String())
        ' Binds the service mailbox on demand, so this works even before InitSession2010 has run.
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim foundmails As New List(Of String())
        Dim COR As Integer = 0

        Try
            Dim rnr As ResolveNamesResponse = myServiceService.ResolveNames(searchphrase, ResolveNamesSearchScope.ActiveDirectory)

            Dim i As Integer = 0
            While i < rnr.Resolutions.Count
                ' A Resolution can carry a Mailbox, a Contact or both. Only the mailbox part
                ' produces an entry.
                Dim value As Resolution = rnr.Resolutions(i)

                If Not value Is Nothing Then
                    If Not value.Mailbox Is Nothing Then
                        Dim value1 As Mailbox = value.Mailbox

                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUSers 1 Name: " & value1.Name)
                        End If

                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUSers 1 E-Mail: " & value1.EmailAddress)
                        End If

                        Dim node(1) As String
                        node(0) = value1.Name
                        node(1) = value1.EmailAddress

                        foundmails.Add(node)
                        ' COR counts only added entries, and the test checks for equality. A
                        ' MaxCountOfResults of 0 or below never matches, so every resolution is
                        ' returned. With 3, the loop ends right after the third mailbox is added.
                        COR = COR + 1

                        If COR = MaxCountOfResults Then
                            Exit While
                        End If
                    End If

                    If Not value.Contact Is Nothing Then
                        Dim value2 As Contact = value.Contact

                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUSers 2 Name: " & value2.GivenName)
                        End If
                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUSers 2 E-Mail: " & value2.Email1Address)
                        End If
                    End If
                End If

                i = i + 1
            End While

            Return foundmails

        Catch ex As ServiceRequestException
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Resolves a user through the user connection ewsService, which must already be bound. The
    ''' search text is a plain name or address, or the part inside square brackets of a display
    ''' string. The last resolution that carries a mailbox sets DisplayName, Mail, DistinguishedName
    ''' and OurDisplayName on a new User. A stored record from the service mailbox then replaces
    ''' that User when it has an ExchangeID.
    ''' </summary>
    Public Function GetGALUserBysAMAccountName(ByVal sMail As String) As User

        Dim t As String = sMail
        ' Example: "Sales Desk [sales]" gives "sales". Text without "[" is used unchanged, because
        ' t is cleared and the check below then skips the assignment.
        If sMail.IndexOf("[") > -1 Then
            t = sMail.Substring(sMail.IndexOf("[") + 1)
            t = t.Substring(0, t.IndexOf("]"))
        Else
            t = String.Empty
        End If

        If Not String.IsNullOrEmpty(t) Then
            sMail = t
        End If

        Dim r As New User(sMail)

        Try
            'http://www.ewsedit.com/docs/resolvenames.htm
            Dim rnr As ResolveNamesResponse = ewsService.ResolveNames(sMail, ResolveNamesSearchScope.ActiveDirectory)

            Dim i As Integer = 0
            While i < rnr.Resolutions.Count
                Dim value As Resolution = rnr.Resolutions(i)

                If Not value Is Nothing Then
                    If Not value.Mailbox Is Nothing Then
                        Dim value1 As Mailbox = value.Mailbox

                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUserBysAMAccountName 1 Name: " & value1.Name)
                        End If

                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUserBysAMAccountName 1 E-Mail: " & value1.EmailAddress)
                        End If

                        Dim node(1) As String
                        node(0) = value1.Name
                        node(1) = value1.EmailAddress

                        TraceUtils.WriteLine(String.Format("FetchTheUser: {0}", r.Login))

                        r.DisplayName = node(0)
                        r.Mail = node(1)
                        ' DistinguishedName is filled with the mail address here, not a directory
                        ' path.
                        r.DistinguishedName = r.Mail

                        'Gal namen als OurDisplayName verwenden
                        If Not String.IsNullOrEmpty(r.DisplayName) Then
                            r.OurDisplayName = r.DisplayName.Trim
                        End If
                        ' The bracketed address is always appended. DisplayName " Sales Desk "
                        ' with Mail "addr" gives "Sales Desk [addr]", which is the bracket form
                        ' this method parses back at its start.
                        r.OurDisplayName = r.OurDisplayName + " [" + r.Mail + "]"
                    End If

                    If Not value.Contact Is Nothing Then
                        Dim value2 As Contact = value.Contact

                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUserBysAMAccountName 2 Name: " & value2.GivenName)
                        End If
                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUserBysAMAccountName 2 E-Mail: " & value2.Email1Address)
                        End If
                    End If
                End If

                i = i + 1
            End While

            ' The stored record is looked up through gSettings.cWS, a separately held instance,
            ' not through Me. Any failure is traced in debug mode only, and the directory result
            ' is returned.
            Try
                Dim Usr2 As User = gSettings.cWS.Service_Contact_Read(r.Mail)
                If Usr2 IsNot Nothing Then
                    If IsDebugMode Then
                        TraceUtils.WriteLine("GetGALUserBysAMAccountName User2 isNot nothing")
                    End If

                    ' A stored record without an ExchangeID is ignored, so the directory values
                    ' are kept.
                    If Not String.IsNullOrEmpty(Usr2.ExchangeID) Then
                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUserBysAMAccountName Set User = User2")
                        End If
                        r = Usr2
                    Else
                        If IsDebugMode Then
                            TraceUtils.WriteLine("GetGALUserBysAMAccountName User2 no ExchangeID")
                        End If
                    End If
                End If
            Catch ex_User2 As Exception
                If IsDebugMode Then
                    TraceUtils.WriteLine("ERROR GetGALUserBysAMAccountName: " & ex_User2.ToString)
                End If
            End Try

            Return r

        Catch ex As ServiceRequestException
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Reads the out-of-office settings of sMailbox through ewsService, which must already be
    ''' bound, and returns them. A response code other than NoError is turned into an exception
    ''' carrying the server's message.
    ''' </summary>
    Public Function WebServiceGet(ByVal sMailbox As String) As Independentsoft.Exchange.OutOfOffice
        If IsDebugMode Then
            TraceUtils.WriteLine("WebServiceGet 1: " + sMailbox)
        End If

        If IsDebugMode Then
            TraceUtils.WriteLine("WebServiceGet 2: " + sMailbox)
        End If

        Try
            If IsDebugMode Then
                TraceUtils.WriteLine("WebServiceGet 3: " + sMailbox)
            End If
            ' The target mailbox is named by address in this call, independently of ewsMailbox.
            Dim oofr As OutOfOfficeResponse = ewsService.GetOutOfOffice(sMailbox)

            If IsDebugMode Then
                TraceUtils.WriteLine("WebServiceGet 4: " + sMailbox)
            End If

            ' The version trace has its own Try, so a response without version info cannot stop
            ' the read.
            Try
                If IsDebugMode Then
                    TraceUtils.WriteLine("Responce ServerVersion: " & oofr.ServerVersionInfo.MajorVersion & "." & oofr.ServerVersionInfo.MinorVersion & "." & oofr.ServerVersionInfo.MinorBuildNumber & "." & oofr.ServerVersionInfo.MajorBuildNumber)
                End If
            Catch ex As Exception
            End Try

            Dim oof As OutOfOffice = oofr.OutOfOffice

            If IsDebugMode Then
                TraceUtils.WriteLine("WebServiceGet 6: " + sMailbox)
            End If

            ' Checked after oofr.OutOfOffice is taken but before oof is used, so an error response
            ' throws here instead of failing on a missing value further down.
            If oofr.ResponseCode <> ResponseCode.NoError Then
                Throw New System.Exception("Failed to read OOF settings " & oofr.Message)
            End If

            If IsDebugMode Then
                TraceUtils.WriteLine("WebServiceGet: State = " & oof.State.ToString())
            End If

            If Not oof.InternalReply Is Nothing Then
                If IsDebugMode Then
                    TraceUtils.WriteLine("WebServiceGet: InternalReply = " & oof.InternalReply.Message)
                End If
            End If

            If Not oof.ExternalReply Is Nothing Then
                If IsDebugMode Then
                    TraceUtils.WriteLine("WebServiceGet: ExternalReply = " & oof.ExternalReply.Message)
                End If
            End If

            Return oof

        Catch ex As ServiceRequestException
            If IsDebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceGet: " + ex.Message.ToString)
            End If

            If IsDebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceGet XML: " + ex.XmlMessage.ToString)
            End If

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Writes oof for sMailbox through ewsService, which must already be bound, and returns True.
    ''' An end time that already lies in the past is first moved to ten minutes from now, so the
    ''' server always receives a future end.
    ''' </summary>
    Public Function WebServiceSet(ByVal sMailbox As String, ByVal oof As Independentsoft.Exchange.OutOfOffice) As Boolean
        Try
            If IsDebugMode Then
                TraceUtils.WriteLine("WebServiceSet 1")
            End If

            If oof.Duration IsNot Nothing Then
                Dim dtUtcNow As DateTime
                Dim lOffsetMinutes As Long
                Dim dtCompare As DateTime
                dtUtcNow = Now.ToUniversalTime
                ' Worked example for a zone two hours ahead of UTC: local time 12:00 and UTC 10:00
                ' give lOffsetMinutes 120, and dtCompare becomes 10:00, the current UTC time in a
                ' local-typed value. An EndTime of 09:30 is earlier than that and gets replaced.
                lOffsetMinutes = DateDiff(DateInterval.Minute, dtUtcNow, Now)
                dtCompare = Now.AddMinutes(-lOffsetMinutes)
                If oof.Duration.EndTime < dtCompare Then
                    If IsDebugMode Then
                        TraceUtils.WriteLine("Duration Endtime was less then Now. Set to: " & Now.AddMinutes(10).ToString)
                    End If
                    ' The replacement uses local time, Now plus ten minutes, not the UTC
                    ' comparison value computed above.
                    oof.Duration.EndTime = Now.AddMinutes(10)
                End If
            End If

            ewsService.SetOutOfOffice(oof, sMailbox)

            If IsDebugMode Then
                TraceUtils.WriteLine("WebServiceSet 2")
            End If

            Return True

        Catch ex As ServiceRequestException
            If IsDebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet: " + ex.Message.ToString)
            End If

            If IsDebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet XML: " + ex.XmlMessage.ToString)
            End If

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            If IsDebugMode Then
                TraceUtils.WriteLine("ERROR WE WebServiceSet: " + ex.Message.ToString)
            End If

            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Returns the first server time zone whose Name contains name as a case-sensitive substring,
    ''' or Nothing when none does. Each call sends one request for the full list of zones.
    ''' </summary>
    Private Shared Function GetTimeZone(ByVal svc As Service, ByVal name As String) As TimeZoneDefinition
        Dim response As GetServerTimeZonesResponse = svc.GetServerTimeZones()

        For Each tzd As TimeZoneDefinition In response.TimeZoneDefinitions
            If tzd.Name.IndexOf(name) > -1 Then
                Return tzd
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes every run from "&lt;" to the next "&gt;" and keeps the text in between, so
    ''' "&lt;p&gt;Hi &lt;b&gt;all&lt;/b&gt;&lt;/p&gt;" becomes "Hi all". Entities such as &amp;amp;
    ''' stay as they are, and a "&lt;" without a closing "&gt;" stays too.
    ''' </summary>
    Public Function RemoveHTMLTags(ByVal HTMLCode As String) As String
        Try
            Return Regex.Replace(HTMLCode, "<[^>]*>", "")
        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an appointment seen by the service connection, identified by its id string. For an
    ''' occurrence of a series, the recurring master is fetched through a RecurringMasterItemId
    ''' built from the occurrence's id and change key, and the master is deleted, which removes the
    ''' whole series. Any other instance type is deleted by the given id with the library's default
    ''' delete type.
    ''' </summary>
    Public Sub Service_Appointment_Delete(ByVal ItemId As String)
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim itmid As New Independentsoft.Exchange.ItemId
            itmid.Id = ItemId

            Dim ap As Independentsoft.Exchange.Appointment = myServiceService.GetAppointment(itmid)
            If ap.InstanceType = InstanceType.Occurrence Then
                Dim riid As New Independentsoft.Exchange.RecurringMasterItemId(ap.ItemId.Id, ap.ItemId.ChangeKey)
                Dim riap As Independentsoft.Exchange.Appointment = myServiceService.GetAppointment(riid)
                myServiceService.DeleteItem(riap.ItemId)
            Else
                myServiceService.DeleteItem(itmid)
            End If
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Hard-deletes every contact in the service mailbox's Contacts folder whose Email1Address
    ''' equals userMail, page by page, raising BgwInfo between pages.
    ''' </summary>
    Private Sub Service_Settings_Delete(ByVal userMail As String)
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' The mailbox is named explicitly from EWSMail, so the query targets that mailbox
            ' whichever account the service signs in as.
            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            ' Folder = Contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            ' Where we get the Mailaddress is gSetting.EWSMail

            'Get all Settings contacts for User
            'We need a IsEquelTo searchfilter here, for getting only the Settings contacts belonging to our user
            Dim mailFilter As New IsEqualTo(ContactPropertyPath.Email1Address, userMail)

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                ' Each request asks for up to 100 items, starting at indexPvOffset from the
                ' beginning of the view. The response's IndexedPagingOffset is where the next page
                ' starts, and TotalItemsInView is the size of the view. With 250 matches, requests
                ' start at 0, 100 and 200; after the third, the offset 250 equals the total and
                ' the loop ends.
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myGuids As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    mailFilter,
                    myIdxPageView)

                For i As Integer = 0 To myGuids.Items.Count - 1
                    If TypeOf myGuids.Items(i) Is Contact Then
                        ' HardDelete removes the item without moving it to Deleted Items.
                        myServiceService.DeleteItem(myGuids.Items(i).ItemId, DeleteType.HardDelete)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myGuids.IndexedPagingOffset < myGuids.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myGuids.IndexedPagingOffset
                    RaiseEvent BgwInfo(myGuids.IndexedPagingOffset, myGuids.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole text of the file, read with the system's default ANSI code page. When the
    ''' file does not exist, it writes a trace line and returns Nothing.
    ''' </summary>
    Private Function OpenFile(ByVal FilenameOpen As String) As String
        If File.Exists(FilenameOpen) Then
            Dim srIn As New StreamReader(FilenameOpen, System.Text.Encoding.Default)

            Dim sRet As String = srIn.ReadToEnd

            srIn.Close()

            Dim sDestinationDirectory As String = String.Empty

            Return sRet
        Else
            TraceUtils.WriteLine("Template File " + FilenameOpen + " not found.")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores content as a template contact in the service mailbox, keyed by the file-name part of
    ''' sTemplateName. If a contact with that key exists, its plain-text body is replaced and True
    ''' is returned. Otherwise a new contact is created with the key in Email1Address, Subject and
    ''' Surname. EWS and web errors are rethrown with the message; other exceptions pass through
    ''' unchanged.
    ''' </summary>
    Public Function Service_Template_Create(ByVal sTemplateName As String, ByVal content As String) As Boolean
        Dim b As Boolean = False

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            ' Folder = Contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            Dim tn As String = sTemplateName
            ' Everything up to the last backslash is cut off, so a path ending in \Leave.txt gives
            ' Leave.txt, and a name without a backslash is used whole. Service_Template_Read cuts
            ' the same way, so both methods build the same key.
            If sTemplateName.LastIndexOf("\") > -1 Then
                tn = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
            End If

            'check if Template exist
            Dim className As String = "_ci-oof-template_" & tn & "@defaultdomain.com"

            Dim tpClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            ' Paging Support
            Dim indexPvOffset As Integer = 0
            ' c stays Nothing when no page holds a contact, which sends the method to the create
            ' path.
            Dim c As Contact = Nothing

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myTemplates As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    tpClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myTemplates.Items.Count - 1
                    If TypeOf myTemplates.Items(i) Is Contact Then
                        ' When several contacts carry the key, the last one on the last page is
                        ' the one that gets updated.
                        c = TryCast(myTemplates.Items(i), Contact)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myTemplates.IndexedPagingOffset < myTemplates.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myTemplates.IndexedPagingOffset
                    RaiseEvent BgwInfo(myTemplates.IndexedPagingOffset, myTemplates.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

            ' When the search above found a contact, its body is replaced and no new contact is
            ' created.
            If c IsNot Nothing Then
                ' Only the plain-text body changes; the key fields stay as they are.
                Dim p As New Independentsoft.Exchange.Property(ItemPropertyPath.BodyPlainText, content)
                myServiceService.UpdateItem(c.ItemId, p)
                Return True
            End If

            Dim nc As New Contact

            nc.Email1Address = className
            nc.Subject = className
            nc.Surname = className
            nc.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            nc.Email1Type = "SMTP"

            nc.Body = New Body(content)
            ' A text body is stored without HTML conversion, and Service_Template_Read reads it
            ' back through BodyPlainText.
            nc.Body.Type = BodyType.Text

            myServiceService.CreateItem(nc, myDaFolder)

            b = True

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Reads a template stored by Service_Template_Create, reducing the name to its file name in
    ''' the same way to build the key. Returns String.Empty when no contact matches; an EWS
    ''' or web error is rethrown.
    ''' </summary>
    Public Function Service_Template_Read(ByVal sTemplateName As String) As String
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

        ' Folder = Contacts
        Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

        Dim tn As String = sTemplateName
        If sTemplateName.LastIndexOf("\") > -1 Then
            tn = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
        End If

        'check if Template exist
        Dim className As String = "_ci-oof-template_" & tn & "@defaultdomain.com"

        Try
            Dim tpClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            ' This search passes StandardFolder.Contacts with no mailbox, so it runs in the
            ' Contacts folder of the account the service signs in as. It is a single request of
            ' default size, without the paging used in Create.
            Dim myTemplate As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, tpClassFilter)

            For i As Integer = 0 To myTemplate.Items.Count - 1
                If TypeOf myTemplate.Items(i) Is Contact Then
                    Dim c As Contact = myServiceService.GetContact(myTemplate.Items(i).ItemId)

                    Dim bodytext As String = c.BodyPlainText
                    'check if is .txt conversion linefeed CR/LF || import Linefeed LF)
                    If sTemplateName.ToLower.EndsWith(".txt") Then
                        bodytext = bodytext.Replace(vbCr, "")
                        bodytext = bodytext.Replace(vbLf, Environment.NewLine)
                    End If

                    ' The first matching contact is returned; any later matches are not read.
                    Return bodytext
                End If
            Next

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Hard-deletes template contacts whose Email1Address starts with the key built from tName,
    ''' ignoring case. tName is used as given, without the path cutting that Create and Read apply.
    ''' Returns True when a page came back empty or a contact was deleted, and False when matches
    ''' existed but none of them was a contact.
    ''' </summary>
    Public Function Service_Template_Delete_Single(ByVal tName As String) As Boolean
        Dim b As Boolean = False

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Conditions
            'class _ci-oof-template_
            Dim tpClassFilter As New Contains(ContactPropertyPath.Email1Address, "_ci-oof-template_" + tName + "@defaultdomain.com", ContainmentMode.Prefixed, ContainmentComparison.IgnoreCase)

            If IsDebugMode Then
                TraceUtils.WriteLine("ServiceAppointmentTemplatesDeleteSingle")
            End If

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myTemplates As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    tpClassFilter,
                    myIdxPageView)

                ' An empty page sets b, so a name with no stored template still counts as deleted.
                If myTemplates.Items.Count = 0 Then
                    b = True
                End If

                For i As Integer = 0 To myTemplates.Items.Count - 1
                    If TypeOf myTemplates.Items(i) Is Contact Then
                        myServiceService.DeleteItem(myTemplates.Items(i).ItemId, DeleteType.HardDelete)
                        b = True
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myTemplates.IndexedPagingOffset < myTemplates.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myTemplates.IndexedPagingOffset
                    RaiseEvent BgwInfo(myTemplates.IndexedPagingOffset, myTemplates.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Hard-deletes every contact in the service mailbox's Contacts folder whose Email1Address
    ''' starts with the template prefix, ignoring case, so all templates are removed in one call.
    ''' </summary>
    Private Sub Service_Template_Delete_All()
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Conditions
            'class _ci-oof-template_
            Dim tpClassFilter As New Contains(ContactPropertyPath.Email1Address, "_ci-oof-template_", ContainmentMode.Prefixed, ContainmentComparison.IgnoreCase)

            If IsDebugMode Then
                TraceUtils.WriteLine("ServiceAppointmentTemplatesDeleteAll")
            End If

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myTemplates As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    tpClassFilter,
                    myIdxPageView)

                ' kept counts the matches on this page that were not deleted. Deleted contacts
                ' leave the view, so the next page starts after the kept items only. A page of 100
                ' with 98 contacts deleted and 2 other items kept moves the offset from 0 to 2.
                Dim kept As Integer = 0
                For i As Integer = 0 To myTemplates.Items.Count - 1
                    If TypeOf myTemplates.Items(i) Is Contact Then
                        myServiceService.DeleteItem(myTemplates.Items(i).ItemId, DeleteType.HardDelete)
                    Else
                        kept += 1
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myTemplates.IndexedPagingOffset < myTemplates.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = indexPvOffset + kept
                    RaiseEvent BgwInfo(myTemplates.IndexedPagingOffset, myTemplates.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the names of all stored templates by stripping the key prefix and the domain suffix
    ''' from each matching contact's DisplayName. The order follows the server's view.
    ''' </summary>
    Public Function Service_Template_List_All() As List(Of String)
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            ' Folder = Contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            ' Conditions
            ' class _ci-oof-template_

            Dim tpClassFilter As New Contains(ContactPropertyPath.Email1Address, "_ci-oof-template_", ContainmentMode.Prefixed, ContainmentComparison.IgnoreCase)

            If IsDebugMode Then
                TraceUtils.WriteLine("Service_Template_List_All")
            End If

            Dim tm As New List(Of String)

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myTemplates As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    tpClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myTemplates.Items.Count - 1
                    If TypeOf myTemplates.Items(i) Is Contact Then
                        Dim s As String = myTemplates.Items(i).DisplayName
                        ' Example: a DisplayName made of the prefix, Leave.txt and the suffix
                        ' gives Leave.txt. The result depends on DisplayName holding the key. Any
                        ' other display name passes through with only those two substrings
                        ' removed, wherever they occur.
                        s = s.Replace("_ci-oof-template_", "").Replace("@defaultdomain.com", "")
                        tm.Add(s)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myTemplates.IndexedPagingOffset < myTemplates.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myTemplates.IndexedPagingOffset
                    RaiseEvent BgwInfo(myTemplates.IndexedPagingOffset, myTemplates.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

            Return tm

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)

        End Try
    End Function


    ''' <summary>
    ''' Replaces the stored user table. All existing table contacts are deleted first, then one new
    ''' contact is created whose body is the encrypted XML of users. If the delete step throws,
    ''' False is returned and nothing is created. EWS and web errors during the create step are
    ''' rethrown with the message.
    ''' </summary>
    Public Function Service_UsersTable_Create(users As List(Of UsersTableReader)) As Boolean
        Dim b As Boolean = False

        'delete users settings before creating this
        Try
            ' Deleting first leaves a single table contact, which matters because
            ' Service_UsersTable_Read_All keeps only the last table it parses.
            Call Service_UsersTable_Delete()
        Catch ex As Exception
            Return False
        End Try

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Mailadresse eines Users (sam)
            Dim className As String = "_ci-oof-users@defaultdomain.com"

            Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            ' Paging Support
            Dim indexPvOffset As Integer = 0
            Dim c As Contact = Nothing

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    userClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        c = TryCast(myUsers.Items(i), Contact)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

            Dim nc As New Contact

            nc.Email1Address = className
            nc.Subject = className
            nc.Surname = className
            nc.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            nc.Email1Type = "SMTP"

            ' The body holds the wrapped, encrypted block from xmlService_OofUsersToXml, not
            ' readable XML.
            Dim content As String = xmlService_OofUsersToXml(users)
            nc.Body = New Body(content)
            nc.Body.Type = BodyType.Text

            myServiceService.CreateItem(nc, myDaFolder)

            b = True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)

            Throw New System.Exception(ex.Message.ToString)
        End Try
        Return b
    End Function

    ''' <summary>
    ''' Reads the user table from its contact and returns the parsed entries. With no contact the
    ''' list is empty; with several, the last one parsed replaces the earlier ones. Exceptions from
    ''' xmlService_XmlToOofUsers are not among the caught types and reach the caller.
    ''' </summary>
    Public Function Service_UsersTable_Read_All() As List(Of UsersTableReader)
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)
        ' Folder = Contacts
        Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

        Dim lt As New List(Of UsersTableReader)

        'Mailadresse eines Users (sam)
        Dim className As String = "_ci-oof-users@defaultdomain.com"

        Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

        Try
            ' As in Service_Template_Read, the folder is given without a mailbox, so the search
            ' runs in the signed-in account's Contacts folder.
            Dim myUsers As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, userClassFilter)

            For i As Integer = 0 To myUsers.Items.Count - 1
                If TypeOf myUsers.Items(i) Is Contact Then
                    Dim c As Contact = myServiceService.GetContact(myUsers.Items(i).ItemId)
                    lt = xmlService_XmlToOofUsers(c.BodyPlainText)
                End If
            Next

            Return lt

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Console.Read()

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Console.Read()
        End Try
    End Function

    ''' <summary>
    ''' Hard-deletes every contact whose Email1Address equals the table key.
    ''' Service_UsersTable_Create calls it before writing a new table.
    ''' </summary>
    Private Sub Service_UsersTable_Delete()
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Conditions
            'class _ci-oof-users
            Dim className As String = "_ci-oof-users@defaultdomain.com"

            Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            If IsDebugMode Then
                TraceUtils.WriteLine("Service_UsersTable_Delete")
            End If

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    userClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        myServiceService.DeleteItem(myUsers.Items(i).ItemId, DeleteType.HardDelete)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a named user set as one contact keyed by CUSName. The entries are joined with ";" and
    ''' stored as plain text, not as encrypted XML. An existing contact has its body replaced and
    ''' True is returned at once; otherwise a new contact is created.
    ''' </summary>
    Public Function Service_CUS_Create(CUSName As String, users As List(Of String)) As Boolean
        Dim b As Boolean = False

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Mailadresse eines Users (sam)
            Dim className As String = "_ci-oof-cus_" & CUSName & "@defaultdomain.com"

            Dim c As Contact = Nothing

            Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    userClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        ' GetContact loads the full item. When several contacts match, the last
                        ' one is kept and updated.
                        c = myServiceService.GetContact(myUsers.Items(i).ItemId)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

            If c IsNot Nothing Then
                TraceUtils.WriteLine("GivenName = " + c.GivenName)
                TraceUtils.WriteLine("Surname = " + c.Surname)
                TraceUtils.WriteLine("Email1Address = " + c.Email1Address)
                TraceUtils.WriteLine("----------------------------------------------------------------")

                Dim Pes As New List(Of Independentsoft.Exchange.Property)

                Dim newUsers As String = String.Empty
                ' Join example: a, b and c give "a;b;c" with no trailing separator, and an empty
                ' list gives an empty body.
                For i As Integer = 0 To users.Count - 1
                    newUsers += users(i)
                    If i < users.Count - 1 Then
                        newUsers += ";"
                    End If
                Next

                Dim p As New Independentsoft.Exchange.Property(ItemPropertyPath.BodyPlainText, newUsers)
                Pes.Add(p)
                myServiceService.UpdateItem(c.ItemId, Pes)

                Return True
            End If

            'New CUS
            Dim nc As New Contact
            nc.Email1Address = className
            nc.Subject = className
            nc.Surname = className
            nc.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            nc.Email1Type = "SMTP"

            '' Eine Liste von Strings aufgrund der Bodygröße und wegen Postproblemen werden als string an
            ''Body übergeben
            ''Eine Zeile beinhaltet jeder User (BOB MAIL)
            ''Auslesen über ICM

            Dim strContent As String = String.Empty
            For i As Integer = 0 To users.Count - 1
                strContent += users(i)
                If i < users.Count - 1 Then
                    strContent += ";"
                End If
            Next

            nc.Body = New Body(strContent)
            nc.Body.Type = BodyType.Text

            myServiceService.CreateItem(nc, myDaFolder)

            b = True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)

            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Returns the entries of the named set by splitting each matching contact's body at ";".
    ''' Entries from several matching contacts are appended in order. An empty body yields one empty
    ''' string, because splitting an empty string gives one element.
    ''' </summary>
    Public Function Service_CUS_Read(CUSName As String) As List(Of String)
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)
        ' Folder = Contacts
        Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

        Dim lt As New List(Of String)

        'Mailadresse eines Users (sam)
        Dim className As String = "_ci-oof-cus_" & CUSName & "@defaultdomain.com"

        Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

        Try
            Dim myUsers As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, userClassFilter)

            For i As Integer = 0 To myUsers.Items.Count - 1
                If TypeOf myUsers.Items(i) Is Contact Then
                    Dim s() As String = myServiceService.GetContact(myUsers.Items(i).ItemId).BodyPlainText.Split(";"c)
                    lt.AddRange(s)
                End If
            Next

            Return lt

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Console.Read()

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Console.Read()
        End Try
    End Function

    '' Liest ein Element an XpathAusdruck aus einer XML Datei aus
    Private Function xmlService_ReadXmlSingleNodeInnerTextRString(ByVal xDoc As XmlDocument, ByVal xPath As String, ByVal defValue As String) As String
        Try
            Dim myNode As XmlNode = xDoc.SelectSingleNode(xPath)

            If myNode IsNot Nothing Then
                Return myNode.InnerText
            Else
                TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRString - Node not found -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRString - Error reading XML Node -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName + " -- " + ex.Message)
        End Try

        Return defValue
    End Function

    ''' <summary>
    ''' A node that exists but has empty text, or text that Convert.ToBoolean rejects, gives False,
    ''' not defValue. Only a missing node or an error in the query returns defValue.
    ''' Convert.ToBoolean accepts True and False in any letter case.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerTextRBool(ByVal xDoc As XmlDocument, ByVal xPath As String, ByVal defValue As Boolean) As Boolean
        Try
            Dim myNode As XmlNode = xDoc.SelectSingleNode(xPath)

            If myNode IsNot Nothing Then
                Dim myNodeString As String = myNode.InnerText
                If String.IsNullOrEmpty(myNodeString) Then Return False
                Try
                    Return Convert.ToBoolean(myNodeString)
                Catch inner As System.Exception
                    Return False
                End Try
            Else
                TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRBool - Node not found -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRBool - Error reading XML Node -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName + " -- " + ex.Message)
        End Try

        Return defValue
    End Function

    ''' <summary>
    ''' A node that exists but whose text CInt cannot convert gives 0, not defValue. A missing node
    ''' or a query error returns defValue.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerTextRInt(ByVal xDoc As XmlDocument, ByVal xPath As String, ByVal defValue As Integer) As Integer
        Try
            Dim myNode As XmlNode = xDoc.SelectSingleNode(xPath)

            If myNode IsNot Nothing Then
                Try
                    Return CInt(myNode.InnerText)
                Catch inner As System.Exception
                    Return 0
                End Try
            Else
                TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRInt - Node not found -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRInt - Error reading XML Node -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName + " -- " + ex.Message)
        End Try

        Return defValue
    End Function

    ''' <summary>
    ''' Unlike the Bool and Int readers, text that cannot be converted reaches the outer Catch and
    ''' returns defValue. Convert.ToDateTime parses with the current culture.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerTextRDateTime(ByVal xDoc As XmlDocument, ByVal xPath As String, ByVal defValue As DateTime) As DateTime
        Try
            Dim myNode As XmlNode = xDoc.SelectSingleNode(xPath)

            If myNode IsNot Nothing Then
                Return Convert.ToDateTime(myNode.InnerText)
            Else
                TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRDateTime - Node not found -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_ReadXmlSingleNodeInnerTextRDateTime - Error reading XML Node -- XPath: " + xPath + " -- in xDoc: " + xDoc.DocumentElement.LocalName + " -- " + ex.Message)
        End Try

        Return defValue
    End Function

    ''' <summary>
    ''' Creates or updates the per-user record in the service mailbox, keyed by an Email1Address
    ''' equal to user.Mail. An existing record gets one UpdateItem call for each field that differs
    ''' from user, including the encrypted XML body. A new record gets all fields at once. Login
    ''' goes into AssistantName, which Service_Contact_Read searches when given a value without "@".
    ''' </summary>
    Public Function Service_Contact_Create(user As User) As Boolean
        Dim b As Boolean = False
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)
            ' Folder = Contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Mailadresse eines Users (sam)
            Dim className As New IsEqualTo(ContactPropertyPath.Email1Address, user.Mail)

            ' Paging Support
            Dim indexPvOffset As Integer = 0
            ' c stays Nothing when no record matches, which leads to the create path below.
            Dim c As Contact = Nothing

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    className,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        c = myServiceService.GetContact(myUsers.Items(i).ItemId)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

            Dim nc As Contact

            ' Built before the branch because both paths store it. Each call runs the directory
            ' lookups for delegates inside xmlService_UserToXml.
            Dim content As String = xmlService_UserToXml(user)

            If c IsNot Nothing Then
                TraceUtils.WriteLine("GivenName = " + c.GivenName)
                TraceUtils.WriteLine("Surname = " + c.Surname)
                TraceUtils.WriteLine("Email1Address = " + c.Email1Address)
                TraceUtils.WriteLine("----------------------------------------------------------------")

                ' Each differing field is sent as its own request. Three changed fields cost three
                ' round trips, and a failure part way through leaves the fields already sent
                ' written.
                If Not c.Email1Address = user.Mail Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.Email1Address, user.Mail)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.Subject = user.Mail Then
                    Dim p As New Independentsoft.Exchange.Property(ItemPropertyPath.Subject, user.Mail)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.GivenName = user.givenName Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.GivenName, user.givenName)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.Surname = user.sn Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.Surname, user.sn)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.AssistantName = user.Login Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.AssistantName, user.Login)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.CompanyName = user.company Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.CompanyName, user.company)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.BusinessPhone = user.TelephoneNumber Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.BusinessPhone, user.TelephoneNumber)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.Email1DisplayName = user.DisplayName Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.Email1DisplayName, user.DisplayName)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.Email1DisplayAs = user.DisplayName Then
                    Dim p As New Independentsoft.Exchange.Property(ContactPropertyPath.Email1DisplayAs, user.DisplayName)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                If Not c.BodyPlainText = content Then
                    Dim p As New Independentsoft.Exchange.Property(ItemPropertyPath.BodyPlainText, content)
                    myServiceService.UpdateItem(c.ItemId, p)
                End If

                Return True
            End If

            nc = New Contact()

            nc.Email1Address = user.Mail
            ' Subject also holds the mail address. Service_Contact_Read_All reads it back from
            ' there to look each record up again.
            nc.Subject = user.Mail
            nc.GivenName = user.givenName
            nc.Surname = user.sn
            nc.AssistantName = user.Login
            nc.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            nc.CompanyName = user.company
            nc.BusinessPhone = user.TelephoneNumber
            nc.Email1DisplayName = user.DisplayName
            nc.Email1DisplayAs = user.DisplayName
            nc.Email1Type = "SMTP"

            nc.Body = New Body(content)
            nc.Body.Type = BodyType.Text

            myServiceService.CreateItem(nc, myDaFolder)

            b = True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try
        Return b
    End Function

    ''' <summary>
    ''' Returns a User for every contact in the service mailbox's Contacts folder that
    ''' Service_Contact_Read can turn back into a User. Each contact costs one extra search and
    ''' fetch, because it is looked up again by its Subject. Contacts whose body is not a user
    ''' record, such as templates or lists, make that lookup throw, and the inner Catch skips them
    ''' without a trace.
    ''' </summary>
    Public Function Service_Contact_Read_All() As List(Of User)
        Dim lU As New List(Of User)

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)
            ' Folder = Contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                ' No restriction is passed, so every item in the folder is listed and then
                ' filtered by type below.
                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        Try
                            'Nur für Saving Version, 2015 auf OLD!
                            Dim U As User = Service_Contact_Read(myUsers.Items(i).Subject)

                            If Not String.IsNullOrEmpty(myUsers.Items(i).Subject) Then
                                If U IsNot Nothing Then
                                    lU.Add(U)
                                Else
                                    TraceUtils.WriteLine("USER IS NOTHING (Subject)= " + myUsers.Items(i).Subject)
                                End If
                            Else
                                TraceUtils.WriteLine("USER Subject is empty= " + myUsers.Items(i).Subject)
                            End If

                        Catch ex_U As Exception

                        End Try
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try
        Return lU
    End Function

    ''' <summary>
    ''' Finds a stored user record by mail address when sUserMail contains "@", otherwise by the
    ''' login stored in AssistantName. It loads the full contact and decodes its body into a User
    ''' whose ExchangeID is the item id. Returns Nothing when no contact matches. EWS and web errors
    ''' are only traced. Errors from decoding the body reach the caller.
    ''' </summary>
    Public Function Service_Contact_Read(sUserMail As String) As User
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)
        ' Folder = Contacts
        Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)


        Dim U As User = Nothing

        Try
            Dim mailFilter As IsEqualTo
            ' Example: "jdoe" searches AssistantName, while any value containing "@" searches
            ' Email1Address.
            If sUserMail.IndexOf("@") > -1 Then
                mailFilter = New IsEqualTo(ContactPropertyPath.Email1Address, sUserMail)
            Else
                mailFilter = New IsEqualTo(ContactPropertyPath.AssistantName, sUserMail)
            End If

            Dim myUsers As FindItemResponse = myServiceService.FindItem(
                StandardFolder.Contacts,
                ContactPropertyPath.AllPropertyPaths,
                mailFilter)

            For i As Integer = 0 To myUsers.Items.Count - 1
                If TypeOf myUsers.Items(i) Is Contact Then
                    Dim c As Contact = myServiceService.GetContact(myUsers.Items(i).ItemId)

                    TraceUtils.WriteLine("GivenName = " + c.GivenName)
                    TraceUtils.WriteLine("Surname = " + c.Surname)
                    TraceUtils.WriteLine("CompanyName = " + c.CompanyName)
                    TraceUtils.WriteLine("BusinessAddress = " + c.BusinessAddress)
                    TraceUtils.WriteLine("BusinessPhone = " + c.BusinessPhone)
                    TraceUtils.WriteLine("Email1DisplayName = " + c.Email1DisplayName)
                    TraceUtils.WriteLine("Email1Address = " + c.Email1Address)
                    TraceUtils.WriteLine("----------------------------------------------------------------")

                    Dim bodyText As String = c.BodyPlainText

                    ' BodyPlainText can be Nothing on the loaded item; in that case the full body
                    ' text is used instead.
                    If bodyText Is Nothing Then
                        If c.Body IsNot Nothing Then
                            bodyText = c.Body.Text
                        End If
                    End If

                    ' When several contacts match, each one is decoded in turn and the last one
                    ' wins.
                    U = xmlService_XmlToUser(bodyText)

                    U.ExchangeID = c.ItemId.Id
                End If
            Next
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
        End Try

        Return U
    End Function

    '' Erwartet einer User und gibt ein XML mit allen Eigenschaften zurück
    Private Function xmlService_UserToXml(User As User) As String
        Dim sRes As String
        Dim sw As New IO.StringWriter
        Dim xmlStr As String

        Try
            Dim writer As New System.Xml.XmlTextWriter(sw)

            writer.Formatting = xmlFormattingExchange
            writer.WriteStartDocument()
            writer.WriteStartElement("cioofUser")
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            writer.WriteElementString("sAMAccountName", User.Login)
            writer.WriteElementString("msExchHideFromAddressLists", User.HideFromAddressLists.ToString)
            writer.WriteElementString("displayName", User.DisplayName)
            writer.WriteElementString("mail", User.Mail)
            writer.WriteElementString("altRecipient", User.AltRecipient)
            writer.WriteElementString("givenName", User.givenName)
            writer.WriteElementString("sn", User.sn)
            writer.WriteElementString("initials", User.initials)
            writer.WriteElementString("description", User.Description)
            writer.WriteElementString("PhysicalDeliveryOfficeName", User.PhysicalDeliveryOfficeName)

            writer.WriteElementString("telephoneNumber", User.TelephoneNumber)
            writer.WriteElementString("otherTelephone", User.otherTelephone)

            writer.WriteElementString("mailNickname", User.MailNickName)
            writer.WriteElementString("wWWHomepage", User.wWWHomepage)
            writer.WriteElementString("url", User.url)

            writer.WriteElementString("streetAddress", User.streetAdress)
            writer.WriteElementString("postOfficeBox", User.postOfficeBox)
            writer.WriteElementString("l", User.l)
            writer.WriteElementString("st", User.st)
            writer.WriteElementString("postalCode", User.postalCode)
            writer.WriteElementString("CO", User.CO)

            writer.WriteElementString("UserPrincipalName", User.UserPrincipalName)

            writer.WriteElementString("logonWorkstations", User.logonWorkstations)

            writer.WriteElementString("profilePath", User.profilePath)
            writer.WriteElementString("scriptPath", User.scriptPath)
            writer.WriteElementString("homeDirectory", User.homeDirectory)
            writer.WriteElementString("homeDrive", User.homeDrive)

            writer.WriteElementString("homePhone", User.homePhone)
            writer.WriteElementString("otherHomePhone", User.otherHomePhone)
            writer.WriteElementString("pager", User.pager)
            writer.WriteElementString("otherPager", User.otherPager)
            writer.WriteElementString("mobile", User.mobile)
            writer.WriteElementString("otherMobile", User.otherMobile)
            writer.WriteElementString("facsimileTelephoneNumber", User.FacsimileTelephoneNumber)
            writer.WriteElementString("otherFacsimileTelephoneNumber", User.otherFacsimileTelephoneNumber)
            writer.WriteElementString("ipPhone", User.ipPhone)
            writer.WriteElementString("otherIpPhone", User.otherIpPhone)

            writer.WriteElementString("info", User.info)
            writer.WriteElementString("title", User.title)
            writer.WriteElementString("department", User.department)
            writer.WriteElementString("company", User.company)

            writer.WriteElementString("manager", User.manager)

            writer.WriteElementString("distinguishedName", User.DistinguishedName)

            writer.WriteElementString("personalTitle", User.personalTitle)
            writer.WriteElementString("extensionName", User.extensionName)

            writer.WriteElementString("OurDisplayName", User.OurDisplayName)
            writer.WriteElementString("deliverAndRedirect", User.DeliverAndRedirect.ToString)
            ' xData is read at indexes 1 to 15, matching the element names extensionAttribute1 to
            ' extensionAttribute15.
            For i As Integer = 1 To 15
                writer.WriteElementString("extensionAttribute" + i.ToString, User.xData(i))
            Next

            writer.WriteStartElement("memberOf")
            For i As Integer = 0 To User.MemberOf.Count - 1
                writer.WriteElementString("Group", User.MemberOf(i))
            Next
            writer.WriteEndElement()

            ' Each delegate entry is looked up in the directory through myADcontroller and written
            ' as that user's OurDisplayName, but only when the user has a mail address. Entries
            ' that fail to resolve are traced and left out. When read back, delegateBL therefore
            ' holds these display names.
            writer.WriteStartElement("msExchDelegateListBL")
            For i As Integer = 0 To User.delegateBL.Count - 1
                Try
                    'Hier das backup read um den Vorgang zu beschleunigen
                    ReadDelegateBL = False
                    Dim SingleUser As User = myADcontroller.GetUserByDistinguishedName(User.delegateBL(i))
                    ReadDelegateBL = True
                    If Not String.IsNullOrEmpty(SingleUser.Mail) Then
                        writer.WriteElementString("msExchDelegateUser", SingleUser.OurDisplayName)
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine(User.delegateBL(i) + " User.delegateBL Ex: " + ex.Message)
                End Try
            Next
            writer.WriteEndElement()

            writer.WriteEndElement()
            writer.Flush()
            xmlStr = sw.ToString

            sRes = xmlService_CreateCryptedString(xmlStr)

            writer = Nothing
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: UserToXml - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return sRes
    End Function

    '' Erwartet einen ungecrypteten XMLString und gibt eine gültigen User zurück
    Private Function xmlService_XmlToUser(ByVal xmlString As String) As User
        Dim doc As New XmlDocument
        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            doc.LoadXml(xmlString)
            If doc.SelectSingleNode("/cioofUser/@ServiceVersion").Value = "1.0" Then
                '' Customer Version 1 User lesen
                Dim aLogin As String = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/sAMAccountName", "")
                Dim u As User = New User(aLogin)

                Dim myUser As User = u
                ' Body keeps the decrypted XML text, not the stored encrypted form.
                myUser.Body = xmlString

                myUser.HideFromAddressLists = xmlService_ReadXmlSingleNodeInnerTextRBool(doc, "/cioofUser/msExchHideFromAddressLists", myUser.HideFromAddressLists)

                myUser.DisplayName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/displayName", myUser.DisplayName)
                myUser.Mail = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/mail", myUser.Mail)
                myUser.AltRecipient = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/altRecipient", myUser.AltRecipient)

                myUser.givenName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/givenName", myUser.givenName)
                myUser.sn = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/sn", myUser.sn)
                myUser.initials = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/initials", myUser.initials)
                myUser.Description = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/description", myUser.Description)
                myUser.PhysicalDeliveryOfficeName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/PhysicalDeliveryOfficeName", myUser.PhysicalDeliveryOfficeName)

                myUser.TelephoneNumber = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/telephoneNumber", myUser.TelephoneNumber)
                myUser.otherTelephone = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/otherTelephone", myUser.otherTelephone)

                myUser.MailNickName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/mailNickname", myUser.MailNickName)
                myUser.wWWHomepage = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/wWWHomepage", myUser.wWWHomepage)
                myUser.url = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/url", myUser.url)

                myUser.streetAdress = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/streetAddress", myUser.streetAdress)
                myUser.postOfficeBox = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/postOfficeBox", myUser.postOfficeBox)
                myUser.l = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/l", myUser.l)
                myUser.st = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/st", myUser.st)
                myUser.postalCode = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/postalCode", myUser.postalCode)
                myUser.CO = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/CO", myUser.CO)

                myUser.UserPrincipalName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/UserPrincipalName", myUser.UserPrincipalName)

                myUser.logonWorkstations = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/logonWorkstations", myUser.logonWorkstations)

                myUser.profilePath = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/profilePath", myUser.profilePath)
                myUser.scriptPath = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/scriptPath", myUser.scriptPath)
                myUser.homeDirectory = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/homeDirectory", myUser.homeDirectory)
                myUser.homeDrive = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/homeDrive", myUser.homeDrive)

                myUser.homePhone = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/homePhone", myUser.homePhone)
                myUser.otherHomePhone = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/otherHomePhone", myUser.otherHomePhone)
                myUser.pager = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/pager", myUser.pager)
                myUser.otherPager = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/otherPager", myUser.otherPager)
                myUser.mobile = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/mobile", myUser.mobile)
                myUser.otherMobile = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/otherMobile", myUser.otherMobile)
                myUser.FacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/facsimileTelephoneNumber", myUser.FacsimileTelephoneNumber)
                myUser.otherFacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/otherFacsimileTelephoneNumber", myUser.otherFacsimileTelephoneNumber)
                myUser.ipPhone = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/ipPhone", myUser.ipPhone)
                myUser.otherIpPhone = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/otherIpPhone", myUser.otherIpPhone)

                myUser.info = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/info", myUser.info)
                myUser.title = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/title", myUser.title)
                myUser.department = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/department", myUser.department)
                myUser.company = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/company", myUser.company)
                myUser.manager = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/manager", myUser.manager)

                myUser.DistinguishedName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/distinguishedName", myUser.DistinguishedName)

                myUser.personalTitle = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/personalTitle", myUser.personalTitle)
                myUser.extensionName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/extensionName", myUser.extensionName)

                myUser.OurDisplayName = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/OurDisplayName", myUser.OurDisplayName)
                myUser.DeliverAndRedirect = xmlService_ReadXmlSingleNodeInnerTextRBool(doc, "/cioofUser/deliverAndRedirect", myUser.DeliverAndRedirect)

                For i As Integer = 1 To 15
                    ' Extension attributes default to an empty string when missing, not to the
                    ' values the constructor set.
                    myUser.xData(i) = xmlService_ReadXmlSingleNodeInnerTextRString(doc, "/cioofUser/extensionAttribute" + i.ToString, "")
                Next

                Dim nodes As XmlNodeList
                Dim node As XmlNode

                ' Both lists are cleared before filling, so anything the constructor put there is
                ' replaced by the stored values.
                myUser.MemberOf.Clear()
                nodes = doc.SelectNodes("/cioofUser/memberOf/Group")
                For Each node In nodes
                    myUser.MemberOf.Add(node.InnerText)
                Next

                myUser.delegateBL.Clear()
                Try
                    nodes = doc.SelectNodes("/cioofUser/msExchDelegateListBL/msExchDelegateUser")
                    For Each node In nodes
                        myUser.delegateBL.Add(node.InnerText)
                    Next
                Catch ex As System.Exception
                End Try

                Return myUser
            Else
                Dim errstr As String = "Error: XmlToUser - Service Version unknown"
                TraceUtils.WriteLine(errstr)
                Throw New System.Exception(errstr)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: XmlToUser - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Function

    '' Erwartet eine Liste von UsersTableReader einträgen
    '' Gibt einen verschlüsselten XMLString einer UsersListe für den Oof zurück
    Private Function xmlService_OofUsersToXml(users As List(Of UsersTableReader)) As String
        Dim sRes As String
        Dim sw As New IO.StringWriter
        Dim xmlStr As String

        Try
            Dim writer As New System.Xml.XmlTextWriter(sw)

            writer.Formatting = xmlFormattingExchange
            writer.WriteStartDocument()
            writer.WriteStartElement("cioofOofUsers")
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            For i As Integer = 0 To users.Count - 1
                writer.WriteStartElement("oofUser")
                writer.WriteElementString("Usr_id", users(i).Usr_id.ToString)
                writer.WriteElementString("Username", users(i).Username)
                writer.WriteElementString("UserAlias", users(i).UserAlias)
                writer.WriteElementString("Language", users(i).Language)
                writer.WriteElementString("ShowForwardPanel", users(i).ShowForwardPanel.ToString())
                writer.WriteElementString("ShowDateButton", users(i).ShowDateButton.ToString)
                writer.WriteElementString("ShowHideGrpMnu", users(i).ShowHideGrpMnu.ToString)
                writer.WriteElementString("ShowOnlyThisGrp", users(i).ShowOnlyThisGrp)
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.Flush()
            xmlStr = sw.ToString

            sRes = xmlService_CreateCryptedString(xmlStr)

            writer = Nothing
        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlServiceGroupsToXml - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return sRes
    End Function

    '' Erwartet einen ungecrypteten XMLString und gibt eine Liste von UsersTableReader einträge zurück
    Private Function xmlService_XmlToOofUsers(ByVal xmlString As String) As List(Of UsersTableReader)
        Dim users As New List(Of UsersTableReader)
        Dim doc As New XmlDocument

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)

            doc.LoadXml(xmlString)
            If doc.SelectSingleNode("/cioofOofUsers/@ServiceVersion").Value = "1.0" Then
                Dim nodes As XmlNodeList = doc.SelectNodes("/cioofOofUsers/oofUser")
                For Each node As XmlNode In nodes
                    Dim u As New UsersTableReader
                    u.Usr_id = node.SelectSingleNode("Usr_id").InnerText
                    u.Username = node.SelectSingleNode("Username").InnerText
                    Try
                        u.UserAlias = node.SelectSingleNode("UserAlias").InnerText
                    Catch ex As Exception
                        u.UserAlias = u.Username
                    End Try
                    u.Language = node.SelectSingleNode("Language").InnerText
                    u.ShowForwardPanel = Convert.ToBoolean(node.SelectSingleNode("ShowForwardPanel").InnerText)
                    u.ShowDateButton = Convert.ToBoolean(node.SelectSingleNode("ShowDateButton").InnerText)
                    u.ShowHideGrpMnu = Convert.ToBoolean(node.SelectSingleNode("ShowHideGrpMnu").InnerText)
                    u.ShowOnlyThisGrp = node.SelectSingleNode("ShowOnlyThisGrp").InnerText

                    users.Add(u)
                Next
            Else
                Dim errstr As String = "Error: xmlService_XmlToOofUsers - Service Version unknown"
                TraceUtils.WriteLine(errstr)
                Throw New System.Exception(errstr)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_XmlToOofUsers - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return users
    End Function

    '' xmlService_CreateCryptedString erwartet einen XML-String und gibt diesen verschlüsselt zurück
    Private Function xmlService_CreateCryptedString(ByVal xmlString As String) As String
        Dim sRes As String = ""

        Try
            Dim xmlEncrypted As String = CryptEncryptCI.CryptString(xmlString)
            sRes = "GALVENO-Out-of-Office Manager Service Element - - - DO NOT CHANGE!!" & vbCrLf
            sRes = sRes & String.Format("{{oofItemStart:{0}}}{1}{{oofItemEnd}}", xmlEncrypted.Length.ToString, xmlEncrypted)
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlServiceCreateCryptedString - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return sRes
    End Function

    ''' <summary>
    ''' Finds the first {oofItemStart:N} marker and takes everything after it, up to the next "{",
    ''' as the encrypted text. It passes that text to CryptEncryptCI.EnCryptString only when its
    ''' length equals N. Returns String.Empty when the marker is missing or the lengths differ, and
    ''' the callers' LoadXml then throws. Errors from EnCryptString are rethrown.
    ''' </summary>
    Private Function xmlService_GetXmlFromCryptedString(ByVal cryptedString As String) As String
        '' Regul Ausdruck auswerten
        Dim reg As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("\{oofItemStart:([^\}]\d*)\}([^{]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim result As System.Text.RegularExpressions.Match

        Dim sRes As String = ""
        Try
            result = reg.Match(cryptedString)
            If result.Success Then
                ' Convert.ToInt32 throws a FormatException when group 1 is not numeric, for
                ' example a letter followed by digits. FormatException is not an
                ' ArgumentException, so it passes through unchanged.
                Dim supposedLength As Integer = Convert.ToInt32(result.Groups(1).Value)
                Dim result_cryptedString As String = result.Groups(2).Value

                If supposedLength = result_cryptedString.Length Then
                    Try
                        sRes = CryptEncryptCI.EnCryptString(result_cryptedString)
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - crypted string could not get uncrypted.")
                        Throw New System.Exception(ex.Message.ToString)
                    End Try
                Else
                    TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Supposed length does not match length of crypted string. Seems like values have been changed.")
                End If
            Else
                TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Search Pattern ""{oofItemStart:123}xxx{oofItemEnd}"" not found.")
            End If
        Catch ex As ArgumentException
            TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return sRes
    End Function

    ''' <summary>
    ''' Wraps each address in a tempOofUser element with one eMail child under a cioofTempOofUsers
    ''' root, then returns the encrypted, wrapped form.
    ''' </summary>
    Private Function xmlService_TempOofUsersToXml(ByVal tempOofUsers As List(Of String)) As String
        Dim sRes As String
        Dim sw As New IO.StringWriter
        Dim xmlStr As String

        Try
            Dim writer As New System.Xml.XmlTextWriter(sw)
            writer.Formatting = xmlFormattingExchange
            writer.WriteStartDocument()
            writer.WriteStartElement("cioofTempOofUsers")
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            For i As Integer = 0 To tempOofUsers.Count - 1
                writer.WriteStartElement("tempOofUser")
                writer.WriteElementString("eMail", tempOofUsers(i))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.Flush()
            xmlStr = sw.ToString

            sRes = xmlService_CreateCryptedString(xmlStr)

            writer = Nothing
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_TempOofUsersToXml - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return sRes
    End Function

    ''' <summary>
    ''' Decrypts and parses a temporary user list back into addresses in stored order. An entry
    ''' without an eMail child makes the whole call throw.
    ''' </summary>
    Private Function xmlService_XmlToTempOofUsers(ByVal xmlString As String) As List(Of String)
        Dim TempOofUsers As New List(Of String)
        Dim doc As New XmlDocument

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)

            doc.LoadXml(xmlString)
            If doc.SelectSingleNode("/cioofTempOofUsers/@ServiceVersion").Value = "1.0" Then
                Dim nodes As XmlNodeList = doc.SelectNodes("/cioofTempOofUsers/tempOofUser")
                For Each node As XmlNode In nodes
                    TempOofUsers.Add(node.SelectSingleNode("eMail").InnerText)
                Next
            Else
                Dim errstr As String = "Error: xmlService_XmlToTempOofUsers - Service Version unknown"
                TraceUtils.WriteLine(errstr)
                Throw New System.Exception(errstr)
            End If
        Catch ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_XmlToTempOofUsers - " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return TempOofUsers
    End Function


    ''' <summary>
    ''' Replaces the stored temporary user list. Existing list contacts are deleted, then one
    ''' contact is created holding the encrypted XML of users. EWS and web errors during creation
    ''' are rethrown with the message.
    ''' </summary>
    Public Function Service_TempOofUsers_Create(users As List(Of String)) As Boolean
        Dim b As Boolean

        'delete users settings before creating this
        Try
            Call Service_TempOofUsers_Delete()
        Catch ex As Exception
            ' Exit Function returns the current value of b, which is still its default False, so a
            ' failed delete creates nothing and reports False.
            Exit Function
        End Try

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Mailadresse eines Users (sam)
            Dim className As String = "_ci-oof-temp-users@defaultdomain.com"

            Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            ' Paging Support
            Dim indexPvOffset As Integer = 0
            Dim c As Contact = Nothing

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    userClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        c = TryCast(myUsers.Items(i), Contact)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop

            Dim nc As New Contact

            nc.Email1Address = className
            nc.Subject = className
            nc.Surname = className
            nc.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            nc.Email1Type = "SMTP"

            Dim content As String = xmlService_TempOofUsersToXml(users)
            nc.Body = New Body(content)
            nc.Body.Type = BodyType.Text

            myServiceService.CreateItem(nc, myDaFolder)

            b = True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Reads the temporary user list from its contact. With no contact the list is empty; with
    ''' several, the last one parsed replaces the others. Exceptions from
    ''' xmlService_XmlToTempOofUsers reach the caller.
    ''' </summary>
    Public Function Service_TempOofUsers_Read_All() As List(Of String)
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)
        ' Folder = Contacts
        Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

        Dim users As New List(Of String)

        'Mailadresse eines Users (sam)
        Dim className As String = "_ci-oof-temp-users@defaultdomain.com"

        Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

        Try
            Dim myUsers As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, userClassFilter)

            For i As Integer = 0 To myUsers.Items.Count - 1
                If TypeOf myUsers.Items(i) Is Contact Then
                    Dim c As Contact = myServiceService.GetContact(myUsers.Items(i).ItemId)
                    users = xmlService_XmlToTempOofUsers(c.BodyPlainText)
                End If
            Next

            Return users

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)
            Console.Read()

        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Console.Read()
        End Try
    End Function

    ''' <summary>
    ''' Hard-deletes every contact keyed as the temporary user list, page by page.
    ''' Service_TempOofUsers_Create calls it before writing a new list.
    ''' </summary>
    Private Sub Service_TempOofUsers_Delete()
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim myDaMailbox As New Mailbox(gSettings.GlobalSettings.EWSMail)

            'folder contacts
            Dim myDaFolder As New StandardFolderId(StandardFolder.Contacts, myDaMailbox)

            'Conditions
            'class _ci-oof-temp-users
            Dim className As String = "_ci-oof-temp-users@defaultdomain.com"

            Dim userClassFilter As New IsEqualTo(ContactPropertyPath.Email1Address, className)

            If IsDebugMode Then
                TraceUtils.WriteLine("Service_TempOofUsers_Delete")
            End If

            ' Paging Support
            Dim indexPvOffset As Integer = 0

            Do
                Dim myIdxPageView As New IndexedPageView(indexPvOffset, IndexBasePoint.Beginning, 100)

                Dim myUsers As FindItemResponse = myServiceService.FindItem(
                    myDaFolder,
                    AppointmentPropertyPath.AllPropertyPaths,
                    userClassFilter,
                    myIdxPageView)

                For i As Integer = 0 To myUsers.Items.Count - 1
                    If TypeOf myUsers.Items(i) Is Contact Then
                        myServiceService.DeleteItem(myUsers.Items(i).ItemId, DeleteType.HardDelete)
                    End If
                Next i

                ' Paging Support nicht vollständig ausgelesen?
                If myUsers.IndexedPagingOffset < myUsers.TotalItemsInView Then
                    ' Paging Offset für nächste Abfrage setzen
                    indexPvOffset = myUsers.IndexedPagingOffset
                    RaiseEvent BgwInfo(myUsers.IndexedPagingOffset, myUsers.TotalItemsInView)
                Else
                    ' Abfrage vollständig ausgelesen, Ausstieg aus der Paging-Do-Schleife!
                    Exit Do
                End If
            Loop
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            TraceUtils.WriteLine("Error: " & ex.Message)
            TraceUtils.WriteLine("Error: " & ex.XmlMessage)

            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Sub

End Class
