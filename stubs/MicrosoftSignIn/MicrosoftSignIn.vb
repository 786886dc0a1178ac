' Plain stand-in for the Microsoft identity platform's sign-in (OAuth 2.0 authorization code flow),
' for runs on this machine only: it is a sign-in service and is not rebuilt. It asks for a user
' principal name, hands back a code to the redirect URI, and redeems the code for an id_token that
' carries that `upn`, signed with HMAC-SHA256 under the client secret given at its start.
' Usage: mono MicrosoftSignIn.exe <prefix, e.g. http://127.0.0.1:8090/> <client secret>
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

Module MicrosoftSignIn
    Private ReadOnly Codes As New Dictionary(Of String, String)
    Private Secret As String

    Sub Main(args As String())
        Secret = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Sign-in stand-in listening on " & args(0))
        Do
            Dim context = listener.GetContext()
            Try
                Handle(context)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim path = context.Request.Url.AbsolutePath
        Dim form = ReadForm(context.Request)
        If path.EndsWith("/oauth2/v2.0/authorize") Then
            Dim query = context.Request.QueryString
            If context.Request.HttpMethod = "POST" AndAlso Not String.IsNullOrEmpty(form("upn")) Then
                Dim code = Guid.NewGuid().ToString("N")
                SyncLock Codes
                    Codes(code) = form("upn")
                End SyncLock
                ' Redirects to whatever redirect_uri the query names. The Microsoft identity
                ' platform first checks client_id and the redirect URI against the app's
                ' registration.
                context.Response.Redirect(query("redirect_uri") & If(query("redirect_uri").Contains("?"), "&", "?") &
                                          "code=" & code & "&state=" & HttpUtility.UrlEncode(query("state")))
                Return
            End If
            Write(context, "text/html", "<html><body><h1>Sign in</h1><form method=""post""><label>User principal name <input name=""upn"" /></label> <button type=""submit"">Sign in</button></form></body></html>")
        ElseIf path.EndsWith("/oauth2/v2.0/token") AndAlso context.Request.HttpMethod = "POST" Then
            Dim upn As String = Nothing
            SyncLock Codes
                ' Codes here never expire, while the identity platform's authorization codes are
                ' short-lived.
                If form("code") IsNot Nothing AndAlso Codes.TryGetValue(form("code"), upn) Then Codes.Remove(form("code"))
            End SyncLock
            ' A wrong client secret gives invalid_grant here, where the identity platform reports
            ' invalid_client.
            If upn Is Nothing OrElse form("client_secret") <> Secret Then
                context.Response.StatusCode = 400
                Write(context, "application/json", "{""error"":""invalid_grant""}")
                Return
            End If
            Dim issuer = context.Request.Url.GetLeftPart(UriPartial.Authority) & path.Substring(0, path.IndexOf("/oauth2/")) & "/v2.0"
            Dim now = CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)
            Dim payload = String.Format("{{""aud"":""{0}"",""iss"":""{1}"",""iat"":{2},""nbf"":{2},""exp"":{3},""upn"":""{4}"",""preferred_username"":""{4}"",""name"":""{4}""}}",
                                        form("client_id"), issuer, now, now + 3600, upn)
            Dim token = Base64Url(Encoding.UTF8.GetBytes("{""alg"":""HS256"",""typ"":""JWT""}")) & "." & Base64Url(Encoding.UTF8.GetBytes(payload))
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(Secret))
                token &= "." & Base64Url(hmac.ComputeHash(Encoding.ASCII.GetBytes(token)))
            End Using
            ' access_token repeats the id_token, while the identity platform issues a separate
            ' access token for the requested scopes.
            Write(context, "application/json", String.Format("{{""token_type"":""Bearer"",""expires_in"":3600,""id_token"":""{0}"",""access_token"":""{0}""}}", token))
        Else
            context.Response.StatusCode = 404
        End If
    End Sub

    Private Function ReadForm(request As HttpListenerRequest) As Specialized.NameValueCollection
        If Not request.HasEntityBody Then Return New Specialized.NameValueCollection()
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            Return HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
    End Function

    Private Sub Write(context As HttpListenerContext, contentType As String, text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        context.Response.ContentType = contentType
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function
End Module
