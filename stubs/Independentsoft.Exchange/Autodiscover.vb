' Stand-in for Independentsoft.Exchange.Autodiscover (the Autodiscover client): answers from the mailbox
' store's server settings (the Autodiscover* values of server.xml), for a mailbox of the store, after the
' same host and credential checks as the EWS Service.
Imports System.Net
Imports ExchangeStore

Namespace Independentsoft.Exchange.Autodiscover

    Public Enum ErrorCode
        NoError
        RedirectAddress
        RedirectUrl
        InvalidUser
        InvalidRequest
        InvalidSetting
        SettingIsNotAvailable
        ServerBusy
        InvalidDomain
        NotFederated
        InternalServerError
    End Enum

    Public Enum UserSettingName
        UserDisplayName
        UserDN
        UserDeploymentId
        InternalEwsUrl
        ExternalEwsUrl
        InternalMailboxServer
        ActiveDirectoryServer
        MailboxDN
        CasVersion
        EwsSupportedSchemas
    End Enum

    Public Class AutodiscoverException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class User
        Public Property DisplayName As String
        Public Property LegacyDN As String
        Public Property DeploymentId As String
        Public Property AutodiscoverSMTPAddress As String
    End Class

    Public Class ExchangeProtocol
        Public Property Type As String = "EXCH"
        Public Property Server As String
        Public Property ServerDN As String
        Public Property ServerVersion As String
        Public Property ActiveDirectory As String
        Public Property AuthenticationPackage As String
        Public Property MailboxDatabaseLegacyDN As String
        Public Property AvailabilityServiceUrl As String
        Public Property ExchangeWebServiceUrl As String
        Public Property OfflineAddressBookUrl As String
        Public Property OutOfOfficeUrl As String
        Public Property UnifiedMessagingServiceUrl As String
    End Class

    Public Class OutlookWebAccessUrl
        Public Property Url As String
        Public Property AuthenticationMethods As New List(Of String)
    End Class

    Public Class WebAccess
        Public Property OutlookWebAccessUrls As New List(Of OutlookWebAccessUrl)
    End Class

    Public Class WebProtocol
        Public Property InternalAccess As WebAccess
        Public Property ExternalAccess As WebAccess
    End Class

    Public Class Account
        Public Property AccountType As String = "email"
        ''' <summary>settings, redirectAddr or redirectUrl.</summary>
        Public Property Action As String = "settings"
        Public Property RedirectEmailAddress As String
        Public Property RedirectUrl As String
        Public Property ExchangeProtocol As ExchangeProtocol
        Public Property WebProtocol As WebProtocol
    End Class

    Public Class OutlookProvider
        Public Property User As User
        Public Property Account As Account
    End Class

    Public Class UserSetting
        Public Property Name As UserSettingName
        Public Property Value As String
    End Class

    Public Class UserResponse
        Public Property ErrorCode As ErrorCode = ErrorCode.NoError
        Public Property ErrorMessage As String
        Public Property UserSettings As New UserSettingCollection
    End Class

    Public Class UserSettingCollection
        Inherits List(Of UserSetting)

        ''' <summary>The setting with that name, or Nothing when the server gave none.</summary>
        Default Public Overloads ReadOnly Property Item(name As UserSettingName) As UserSetting
            Get
                Return Me.FirstOrDefault(Function(s) s.Name = name)
            End Get
        End Property
    End Class

    Public Class GetUserSettingsResponse
        Public Property ErrorCode As ErrorCode = ErrorCode.NoError
        Public Property UserResponses As New List(Of UserResponse)
    End Class

    Public Class AutodiscoverService
        Public Property Url As String
        Public Property Credentials As ICredentials
        ''' <summary>
        ''' AllowAutoRedirect and Timeout are never read in this stub, since nothing is fetched over
        ''' HTTP, whereas the real client follows redirects and limits how long it waits for the
        ''' server.
        ''' </summary>
        Public Property AllowAutoRedirect As Boolean = True
        Public Property Timeout As Integer = 100000

        Public Sub New(url As String)
            Me.Url = url
        End Sub

        Public Sub New(url As String, credentials As ICredentials)
            Me.Url = url
            Me.Credentials = credentials
        End Sub

        ''' <summary>The store, after the endpoint and credential checks.</summary>
        Private Function Connect(soap As Boolean, ByRef settings As ServerSettings) As MailStore
            Dim u As Uri = Nothing
            If String.IsNullOrEmpty(Url) OrElse Not Uri.TryCreate(Url, UriKind.Absolute, u) Then
                Throw New AutodiscoverException("Invalid URI: The format of the URI could not be determined.")
            End If
            Dim store = MailStore.Open()
            settings = store.Settings()
            Service.CheckHost(u, settings)
            Dim path = u.AbsolutePath.ToLowerInvariant()
            If Not (path = "/autodiscover/autodiscover.xml" OrElse (soap AndAlso path = "/autodiscover/autodiscover.svc")) Then
                Throw New WebException("The remote server returned an error: (404) Not Found.", WebExceptionStatus.ProtocolError)
            End If
            If Service.Authenticate(store, Credentials, u) Is Nothing Then
                Throw New AutodiscoverException("The remote server returned an error: (401) Unauthorized.")
            End If
            Return store
        End Function

        Private Shared Function Expand(value As String, mb As StoreMailbox) As String
            Dim login = mb.Logins.Where(Function(l) Not l.Contains("\")).FirstOrDefault()
            If login Is Nothing Then login = mb.Address.Substring(0, mb.Address.IndexOf("@"c))
            Return value.Replace("{login}", login).Replace("{address}", mb.Address)
        End Function

        ''' <summary>The Outlook provider answer (POX) for a mailbox of the store.</summary>
        Public Function AutodiscoverOutlookProvider(emailAddress As String) As OutlookProvider
            Dim settings As ServerSettings = Nothing
            Dim store = Connect(False, settings)
            Dim mb = store.FindMailbox(emailAddress)
            If mb Is Nothing OrElse Not If(emailAddress, "").Contains("@") Then
                Throw New AutodiscoverException("The email address can't be found.")
            End If
            Dim owa As New OutlookWebAccessUrl With {.Url = settings("AutodiscoverOwaUrl")}
            owa.AuthenticationMethods.AddRange(settings("AutodiscoverOwaAuthenticationMethods").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()))
            Dim web As New WebProtocol With {.InternalAccess = New WebAccess()}
            web.InternalAccess.OutlookWebAccessUrls.Add(owa)
            ' Action keeps its default of settings, because this stub never answers with
            ' redirectAddr or redirectUrl; a real Autodiscover server can return either to send
            ' the client to another address or endpoint.
            Return New OutlookProvider With {
                .User = New User With {.DisplayName = mb.DisplayName, .LegacyDN = Expand(settings("AutodiscoverLegacyDN"), mb),
                                       .DeploymentId = settings("AutodiscoverDeploymentId"), .AutodiscoverSMTPAddress = mb.Address},
                .Account = New Account With {
                    .ExchangeProtocol = New ExchangeProtocol With {
                        .Server = settings("ServerName"),
                        .ServerDN = settings("AutodiscoverServerDN"),
                        .ServerVersion = settings("AutodiscoverServerVersion"),
                        .ActiveDirectory = settings("AutodiscoverActiveDirectory"),
                        .AuthenticationPackage = settings("AutodiscoverAuthenticationPackage"),
                        .MailboxDatabaseLegacyDN = settings("AutodiscoverMailboxDatabaseLegacyDN"),
                        .AvailabilityServiceUrl = settings("AutodiscoverAvailabilityUrl"),
                        .ExchangeWebServiceUrl = settings("AutodiscoverEwsUrl"),
                        .OfflineAddressBookUrl = settings("AutodiscoverOfflineAddressBookUrl"),
                        .OutOfOfficeUrl = settings("AutodiscoverOutOfOfficeUrl"),
                        .UnifiedMessagingServiceUrl = settings("AutodiscoverUnifiedMessagingUrl")},
                    .WebProtocol = web}}
        End Function

        ''' <summary>The SOAP GetUserSettings answer for a mailbox of the store.</summary>
        Public Function GetUserSettings(emailAddress As String, requestedSettings As IList(Of UserSettingName)) As GetUserSettingsResponse
            Dim settings As ServerSettings = Nothing
            Dim store = Connect(True, settings)
            Dim r As New GetUserSettingsResponse
            Dim ur As New UserResponse
            r.UserResponses.Add(ur)
            Dim mb = store.FindMailbox(emailAddress)
            If mb Is Nothing OrElse Not If(emailAddress, "").Contains("@") Then
                ur.ErrorCode = ErrorCode.InvalidUser
                ur.ErrorMessage = "Invalid user: '" & emailAddress & "'"
                Return r
            End If
            For Each name In requestedSettings
                Dim value As String
                Select Case name
                    Case UserSettingName.UserDisplayName : value = mb.DisplayName
                    Case UserSettingName.UserDN : value = Expand(settings("AutodiscoverLegacyDN"), mb)
                    Case UserSettingName.UserDeploymentId : value = settings("AutodiscoverDeploymentId")
                    Case UserSettingName.InternalEwsUrl : value = settings("AutodiscoverEwsUrl")
                    Case UserSettingName.ExternalEwsUrl : value = settings("AutodiscoverExternalEwsUrl")
                    Case UserSettingName.InternalMailboxServer : value = settings("ServerName")
                    Case UserSettingName.ActiveDirectoryServer : value = settings("AutodiscoverActiveDirectory")
                    Case UserSettingName.MailboxDN : value = settings("AutodiscoverMailboxDatabaseLegacyDN")
                    Case UserSettingName.CasVersion
                        value = String.Join(".", {"MajorVersion", "MinorVersion", "MajorBuildNumber", "MinorBuildNumber"}.Select(Function(k) settings.GetInteger(k).ToString()))
                    Case Else : value = Nothing
                End Select
                ' A setting with no value, or one not mapped above, is simply left out with no
                ' entry. A real Autodiscover server instead lists such names as setting errors,
                ' such as SettingIsNotAvailable.
                If Not String.IsNullOrEmpty(value) Then ur.UserSettings.Add(New UserSetting With {.Name = name, .Value = value})
            Next
            Return r
        End Function
    End Class

End Namespace
