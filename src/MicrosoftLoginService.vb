Imports System.IdentityModel.Tokens.Jwt
Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' Sign-in with a Microsoft account (OAuth 2.0 authorization code, OpenID Connect id_token).
''' The authority, client id, client secret and redirect URI (the address of MsLogin.aspx) come
''' from the appSettings MicrosoftAuthority, MicrosoftClientId, MicrosoftClientSecret and
''' MicrosoftRedirectUri.
''' </summary>
Public NotInheritable Class MicrosoftLoginService

    Private Const Scope As String = "openid profile"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The address the browser is sent to for signing in; the authority sends it back to the
    ''' redirect URI with a code (or with an error).
    ''' </summary>
    Public Shared Function GetAuthorizeUrl(ByVal state As String) As String
        Return String.Format("{0}/oauth2/v2.0/authorize?client_id={1}&response_type=code&redirect_uri={2}&scope={3}&state={4}",
                             Authority(), Uri.EscapeDataString(Setting("MicrosoftClientId")),
                             Uri.EscapeDataString(Setting("MicrosoftRedirectUri")), Uri.EscapeDataString(Scope),
                             Uri.EscapeDataString(If(state, String.Empty)))
    End Function

    ''' <summary>
    ''' Redeems the code the current request carries at the authority's token endpoint and returns
    ''' the id_token. Nothing when the request carries no code (the sign-in was refused or
    ''' cancelled; the error is logged). Throws when the authority refuses the code or hands back
    ''' no id_token, or when the id_token is not for this client or has expired.
    ''' </summary>
    Public Shared Function GetJwtToken() As JwtSecurityToken
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim code As String = request.QueryString("code")
        If String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(request.QueryString("error")) Then
                Log.Info("Microsoft sign-in refused: {0} {1}", request.QueryString("error"), request.QueryString("error_description"))
            End If
            Return Nothing
        End If

        Dim clientId As String = Setting("MicrosoftClientId")
        Dim form As New NameValueCollection From {
            {"client_id", clientId},
            {"client_secret", Setting("MicrosoftClientSecret")},
            {"grant_type", "authorization_code"},
            {"code", code},
            {"redirect_uri", Setting("MicrosoftRedirectUri")},
            {"scope", Scope}
        }

        Dim responseText As String
        Using client As New WebClient()
            Try
                responseText = Encoding.UTF8.GetString(client.UploadValues(Authority() & "/oauth2/v2.0/token", "POST", form))
            Catch ex As WebException When ex.Response IsNot Nothing
                Dim body As String
                Using reader As New IO.StreamReader(ex.Response.GetResponseStream())
                    body = reader.ReadToEnd()
                End Using
                Throw New InvalidOperationException("The Microsoft sign-in code was not accepted: " & body, ex)
            End Try
        End Using

        Dim idToken As String = CStr(JObject.Parse(responseText)("id_token"))
        If String.IsNullOrEmpty(idToken) Then
            Throw New InvalidOperationException("The Microsoft sign-in answer holds no id_token.")
        End If
        Dim token As New JwtSecurityToken(idToken)
        If Not token.Audiences.Contains(clientId) Then
            Throw New InvalidOperationException("The id_token was issued for another client.")
        End If
        If token.ValidTo <> DateTime.MinValue AndAlso token.ValidTo < DateTime.UtcNow.AddMinutes(-5) Then
            Throw New InvalidOperationException("The id_token has expired.")
        End If
        Return token
    End Function

    Private Shared Function Authority() As String
        Return Setting("MicrosoftAuthority").TrimEnd("/"c)
    End Function

    Private Shared Function Setting(name As String) As String
        Dim value As String = ConfigurationManager.AppSettings(name)
        If String.IsNullOrEmpty(value) Then
            Throw New ConfigurationErrorsException("The appSetting " & name & " is not set.")
        End If
        Return value
    End Function

End Class
