' Stand-in for the web sign-in services gwebcmd signs on to (Basic, OAuth 1.0a, OAuth 2, forms login), serving on 127.0.0.1 only.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' HttpListener on http://127.0.0.1:port/. Data areas (GET/HEAD, JSON rows of the request's path
''' and query values, each naming who signed in):
''' /basic/* Basic user; /o1/* OAuth 1.0a HMAC-SHA1 header; /o2*/ OAuth 2 Bearer header or
''' access_token query; /forms/* session cookie, else 302 to /login. Sign-in endpoints:
''' /oauth1/request_token, /oauth1/authorize, /oauth1/access_token, /oauth2/authorize,
''' /oauth2/token, /login, /callback.
''' </summary>
Public Class SignInServer
  Private ReadOnly Listener As New HttpListener
  Private ReadOnly Port As Integer
  Private ReadOnly Users As Dictionary(Of String, String)
  Private ReadOnly Clients As Dictionary(Of String, String)
  Private ReadOnly ExpiresIn As Integer
  Private ReadOnly Gate As New Object
  ' token -> {clientId, tokenSecret, callback, verifier} / {clientId, tokenSecret}
  Private ReadOnly O1RequestTokens As New Dictionary(Of String, String())
  Private ReadOnly O1AccessTokens As New Dictionary(Of String, String())
  Private ReadOnly O1Nonces As New HashSet(Of String)
  ' code -> {clientId, redirectUri}; access token -> {clientId, expiry ticks}; refresh token -> clientId
  Private ReadOnly O2Codes As New Dictionary(Of String, String())
  Private ReadOnly O2AccessTokens As New Dictionary(Of String, String())
  Private ReadOnly O2RefreshTokens As New Dictionary(Of String, String)
  ' session cookie -> user
  Private ReadOnly Sessions As New Dictionary(Of String, String)

  ''' <summary>Number of refused sign-ins (wrong user, password, secret, token or signature).</summary>
  Public Property Refused As Integer

  Public Sub New(port As Integer, users As Dictionary(Of String, String), clients As Dictionary(Of String, String), expiresIn As Integer)
    Me.Port = port
    Me.Users = users
    Me.Clients = clients
    Me.ExpiresIn = expiresIn
    Listener.Prefixes.Add(BaseUrl)
  End Sub

  Public ReadOnly Property BaseUrl As String
    Get
      Return "http://127.0.0.1:" & Port.ToString(CultureInfo.InvariantCulture) & "/"
    End Get
  End Property

  Public Sub Start()
    Listener.Start()
    Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
    t.Start()
  End Sub

  Public Sub [Stop]()
    Listener.Close()
  End Sub

  ''' <summary>
  ''' Writes a provider file for this service with gwebcmd's own save: providers Local-OAuth1,
  ''' Local-OAuth2-Code, Local-OAuth2-Token, Local-OAuth2-Client (each matched by its area) for
  ''' one client. User keys, so the secret is protected for the current user.
  ''' </summary>
  Public Sub SaveProviders(fileName As String, clientId As String, clientSecret As String)
    Dim secret = gwebcmd.WebAuthSecurity.StringToSecureString(clientSecret)
    Dim callback = BaseUrl & "callback"
    gwebcmd.WebAuthClient.AddOAuthProvider("Local-OAuth1", gwebcmd.OAuthVersion.V1, True, "SignInService", clientId, secret, callback,
      BaseUrl & "oauth1/request_token", BaseUrl & "oauth1/authorize", BaseUrl & "oauth1/access_token", gwebcmd.OAuthResponseType.None, {BaseUrl & "o1/"})
    gwebcmd.WebAuthClient.AddOAuthProvider("Local-OAuth2-Code", gwebcmd.OAuthVersion.V2, True, "SignInService", clientId, secret, callback,
      Nothing, BaseUrl & "oauth2/authorize", BaseUrl & "oauth2/token", gwebcmd.OAuthResponseType.Code, {BaseUrl & "o2code/"})
    gwebcmd.WebAuthClient.AddOAuthProvider("Local-OAuth2-Token", gwebcmd.OAuthVersion.V2, True, "SignInService", clientId, secret, callback,
      Nothing, BaseUrl & "oauth2/authorize", BaseUrl & "oauth2/token", gwebcmd.OAuthResponseType.Token, {BaseUrl & "o2token/"})
    gwebcmd.WebAuthClient.AddOAuthProvider("Local-OAuth2-Client", gwebcmd.OAuthVersion.V2, True, "SignInService", clientId, secret, callback,
      Nothing, Nothing, BaseUrl & "oauth2/token", gwebcmd.OAuthResponseType.Code, {BaseUrl & "o2client/"})
    gwebcmd.WebAuthClient.SaveOAuthProvidersToJsonFile(fileName, True)
  End Sub

  Private Sub Serve()
    Do
      Dim context As HttpListenerContext
      Try
        context = Listener.GetContext()
      Catch ex As Exception
        Return
      End Try
      ThreadPool.QueueUserWorkItem(Sub() Handle(context))
    Loop
  End Sub

  Private Sub Handle(context As HttpListenerContext)
    Dim response = context.Response
    Try
      Dim request = context.Request
      Dim body As String = ""
      If request.HasEntityBody Then
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
          body = reader.ReadToEnd()
        End Using
      End If
      Dim path = request.Url.AbsolutePath
      Dim query = ParseForm(request.Url.Query.TrimStart("?"c))
      Dim form = ParseForm(body)
      SyncLock Gate
        Select Case path
          Case "/oauth1/request_token" : OAuth1RequestToken(request, form, response)
          Case "/oauth1/authorize" : OAuth1Authorize(query, response)
          Case "/oauth1/access_token" : OAuth1AccessToken(request, form, response)
          Case "/oauth2/authorize" : OAuth2Authorize(query, response)
          Case "/oauth2/token" : OAuth2Token(form, response)
          Case "/login" : FormsLogin(request, query, form, response)
          Case "/callback" : Reply(response, 200, "text/html", "<html><head><title>Signed in</title></head><body>Signed in.</body></html>")
          Case Else
            Dim who As String = Nothing
            Dim area = path.Split("/"c)(1)
            If area = "basic" Then
              who = CheckBasic(request, response)
            ElseIf area = "o1" Then
              who = CheckOAuth1(request, query, response)
            ElseIf area.StartsWith("o2", StringComparison.Ordinal) Then
              who = CheckOAuth2(request, query, response)
            ElseIf area = "forms" Then
              who = CheckForms(request, response)
            Else
              Reply(response, 404, "text/plain", "not found")
              Return
            End If
            If who IsNot Nothing Then
              Reply(response, 200, "application/json", DataRows(path, query, who), request.HttpMethod = "HEAD")
            End If
        End Select
      End SyncLock
    Catch ex As Exception
      Console.Error.WriteLine(ex)
      Try
        Reply(response, 500, "text/plain", ex.Message)
      Catch
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' The rows a data area answers: one for each query value (one without a query), each with the
  ''' path, the value's name and value, and who signed in.
  ''' </summary>
  Private Shared Function DataRows(path As String, query As Dictionary(Of String, String), who As String) As String
    Dim values = If(query.Count = 0, {New KeyValuePair(Of String, String)("", "")}, query.ToArray())
    Return Newtonsoft.Json.JsonConvert.SerializeObject(values.Select(Function(p) New With {.Path = path, .Item = p.Key, .Value = p.Value, .SignedInAs = who}))
  End Function

  ''/ Basic

  Private Function CheckBasic(request As HttpListenerRequest, response As HttpListenerResponse) As String
    Dim header = request.Headers("Authorization")
    If header IsNot Nothing AndAlso header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
      ' A header whose credentials are not valid Base64 throws here and ends in the 500 reply of
      ' Handle rather than in the 401 challenge below.
      Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
      Dim i = pair.IndexOf(":"c)
      Dim password As String = Nothing
      If i > 0 AndAlso Users.TryGetValue(pair.Substring(0, i), password) AndAlso password = pair.Substring(i + 1) Then Return pair.Substring(0, i)
      Refused += 1
    End If
    response.AddHeader("WWW-Authenticate", "Basic realm=""SignInService""")
    Reply(response, 401, "text/plain", "unauthorized", request.HttpMethod = "HEAD")
    Return Nothing
  End Function

  ''/ Forms

  Private Function CheckForms(request As HttpListenerRequest, response As HttpListenerResponse) As String
    Dim cookie = request.Cookies("session")
    Dim user As String = Nothing
    If cookie IsNot Nothing AndAlso Sessions.TryGetValue(cookie.Value, user) Then Return user
    Redirect(response, BaseUrl & "login?ReturnUrl=" & Uri.EscapeDataString(request.Url.PathAndQuery))
    Return Nothing
  End Function

  Private Sub FormsLogin(request As HttpListenerRequest, query As Dictionary(Of String, String), form As Dictionary(Of String, String), response As HttpListenerResponse)
    Dim message = ""
    If request.HttpMethod = "POST" Then
      Dim returnUrl = GetValue(form, "ReturnUrl")
      Dim password As String = Nothing
      If Users.TryGetValue(GetValue(form, "user"), password) AndAlso password = GetValue(form, "password") AndAlso returnUrl.StartsWith("/", StringComparison.Ordinal) Then
        Dim session = NewToken()
        Sessions(session) = GetValue(form, "user")
        response.AddHeader("Set-Cookie", "session=" & session & "; Path=/; HttpOnly")
        Redirect(response, BaseUrl & returnUrl.Substring(1))
        Return
      End If
      Refused += 1
      query = form
      message = "<p>Wrong user name or password.</p>"
    End If
    Reply(response, 200, "text/html", "<html><head><title>Sign in</title></head><body>" & message &
      "<form method=""post"" action=""/login""><input type=""hidden"" name=""ReturnUrl"" value=""" & WebUtility.HtmlEncode(GetValue(query, "ReturnUrl")) & """>" &
      "User <input type=""text"" name=""user""> Password <input type=""password"" name=""password""> <input type=""submit"" value=""Sign in""></form></body></html>")
  End Sub

  ''/ OAuth 2

  Private Sub OAuth2Authorize(query As Dictionary(Of String, String), response As HttpListenerResponse)
    Dim clientId = GetValue(query, "client_id")
    Dim redirectUri = GetValue(query, "redirect_uri")
    Dim responseType = GetValue(query, "response_type")
    ' An unknown client, a redirect URI outside this server and an unsupported response type all
    ' get the same plain 400 here; an OAuth 2 server sends an unsupported response type back to a
    ' valid redirect URI as an error parameter instead.
    If Not Clients.ContainsKey(clientId) OrElse Not redirectUri.StartsWith(BaseUrl, StringComparison.Ordinal) OrElse (responseType <> "code" AndAlso responseType <> "token") Then
      Refused += 1
      Reply(response, 400, "text/plain", "invalid_request")
      Return
    End If
    Dim state = If(query.ContainsKey("state"), "&state=" & Uri.EscapeDataString(query("state")), "")
    ' The code or token is issued at once, with no user sign-in or consent page as a real
    ' authorization endpoint shows, so no user is ever tied to an OAuth 2 grant.
    If responseType = "code" Then
      Dim code = NewToken()
      O2Codes(code) = {clientId, redirectUri}
      Redirect(response, redirectUri & If(redirectUri.Contains("?"), "&", "?") & "code=" & code & state)
    Else
      Redirect(response, redirectUri & "#access_token=" & NewAccessToken(clientId) & "&token_type=bearer&expires_in=" & ExpiresIn.ToString(CultureInfo.InvariantCulture) & state)
    End If
  End Sub

  Private Sub OAuth2Token(form As Dictionary(Of String, String), response As HttpListenerResponse)
    Dim clientId = GetValue(form, "client_id")
    Dim secret As String = Nothing
    ' The client is authenticated only by client_id and client_secret in the form body; OAuth 2
    ' servers must also accept them in an HTTP Basic Authorization header, which this stub
    ' ignores.
    If Not Clients.TryGetValue(clientId, secret) OrElse secret <> GetValue(form, "client_secret") Then
      Refused += 1
      Reply(response, 401, "application/json", "{""error"":""invalid_client""}")
      Return
    End If
    Dim refreshToken As String = Nothing
    Select Case GetValue(form, "grant_type")
      Case "authorization_code"
        Dim issued As String() = Nothing
        Dim code = GetValue(form, "code")
        If Not O2Codes.TryGetValue(code, issued) OrElse issued(0) <> clientId OrElse issued(1) <> GetValue(form, "redirect_uri") Then
          TokenError(response)
          Return
        End If
        O2Codes.Remove(code)
        refreshToken = NewToken()
      Case "client_credentials"
      Case "refresh_token"
        refreshToken = GetValue(form, "refresh_token")
        Dim owner As String = Nothing
        If Not O2RefreshTokens.TryGetValue(refreshToken, owner) OrElse owner <> clientId Then
          TokenError(response)
          Return
        End If
      Case Else
        TokenError(response)
        Return
    End Select
    If refreshToken IsNot Nothing Then O2RefreshTokens(refreshToken) = clientId
    ' The token reply carries no Cache-Control: no-store header, which OAuth 2 requires on
    ' responses that hold tokens.
    Reply(response, 200, "application/json", "{""access_token"":""" & NewAccessToken(clientId) & """,""token_type"":""bearer"",""expires_in"":" &
      ExpiresIn.ToString(CultureInfo.InvariantCulture) & If(refreshToken Is Nothing, "", ",""refresh_token"":""" & refreshToken & """") & "}")
  End Sub

  Private Sub TokenError(response As HttpListenerResponse)
    Refused += 1
    Reply(response, 400, "application/json", "{""error"":""invalid_grant""}")
  End Sub

  Private Function NewAccessToken(clientId As String) As String
    Dim token = NewToken()
    O2AccessTokens(token) = {clientId, DateTime.UtcNow.AddSeconds(ExpiresIn).Ticks.ToString(CultureInfo.InvariantCulture)}
    Return token
  End Function

  Private Function CheckOAuth2(request As HttpListenerRequest, query As Dictionary(Of String, String), response As HttpListenerResponse) As String
    Dim token = GetValue(query, "access_token")
    Dim header = request.Headers("Authorization")
    If header IsNot Nothing AndAlso header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then token = header.Substring(7).Trim()
    Dim issued As String() = Nothing
    ' An unknown or expired token gets a bare Bearer challenge with no error="invalid_token"
    ' attribute, which OAuth 2 bearer servers add.
    If O2AccessTokens.TryGetValue(token, issued) AndAlso DateTime.UtcNow.Ticks < Long.Parse(issued(1), CultureInfo.InvariantCulture) Then Return issued(0)
    If token <> "" Then Refused += 1
    response.AddHeader("WWW-Authenticate", "Bearer realm=""SignInService""")
    Reply(response, 401, "text/plain", "unauthorized")
    Return Nothing
  End Function

  ''/ OAuth 1.0a

  Private Sub OAuth1RequestToken(request As HttpListenerRequest, form As Dictionary(Of String, String), response As HttpListenerResponse)
    Dim parameters = GetOAuth1Parameters(request, form)
    Dim callback = GetValue(parameters, "oauth_callback")
    If callback = "" OrElse Not CheckSignature(request, parameters, "") Then
      Reply(response, 401, "text/plain", "oauth_problem=signature_invalid")
      Return
    End If
    Dim token = NewToken()
    Dim secret = NewToken()
    O1RequestTokens(token) = {parameters("oauth_consumer_key"), secret, callback, Nothing}
    Reply(response, 200, "application/x-www-form-urlencoded", "oauth_token=" & token & "&oauth_token_secret=" & secret & "&oauth_callback_confirmed=true")
  End Sub

  Private Sub OAuth1Authorize(query As Dictionary(Of String, String), response As HttpListenerResponse)
    Dim token = GetValue(query, "oauth_token")
    Dim issued As String() = Nothing
    If Not O1RequestTokens.TryGetValue(token, issued) Then
      Refused += 1
      Reply(response, 400, "text/plain", "oauth_problem=token_rejected")
      Return
    End If
    ' The request token is approved at once, with no user sign-in, and a later call for the same
    ' token overwrites the verifier, so only the newest one is accepted at /oauth1/access_token.
    issued(3) = NewToken()
    ' The stored callback is always used as a URL, so an out-of-band callback "oob", which OAuth
    ' 1.0a servers treat as showing the verifier to the user, becomes a relative redirect here.
    Redirect(response, issued(2) & If(issued(2).Contains("?"), "&", "?") & "oauth_token=" & token & "&oauth_verifier=" & issued(3))
  End Sub

  Private Sub OAuth1AccessToken(request As HttpListenerRequest, form As Dictionary(Of String, String), response As HttpListenerResponse)
    Dim parameters = GetOAuth1Parameters(request, form)
    Dim requestToken = GetValue(parameters, "oauth_token")
    Dim issued As String() = Nothing
    If Not O1RequestTokens.TryGetValue(requestToken, issued) OrElse issued(0) <> GetValue(parameters, "oauth_consumer_key") OrElse
        issued(3) Is Nothing OrElse issued(3) <> GetValue(parameters, "oauth_verifier") OrElse Not CheckSignature(request, parameters, issued(1)) Then
      Reply(response, 401, "text/plain", "oauth_problem=token_rejected")
      Return
    End If
    O1RequestTokens.Remove(requestToken)
    Dim token = NewToken()
    Dim secret = NewToken()
    O1AccessTokens(token) = {issued(0), secret}
    Reply(response, 200, "application/x-www-form-urlencoded", "oauth_token=" & token & "&oauth_token_secret=" & secret)
  End Sub

  Private Function CheckOAuth1(request As HttpListenerRequest, query As Dictionary(Of String, String), response As HttpListenerResponse) As String
    ' Only the Authorization header is read on /o1/ data requests: the empty form means oauth_*
    ' parameters sent in the body or the query string are never found, though OAuth 1.0a allows
    ' both.
    Dim parameters = GetOAuth1Parameters(request, New Dictionary(Of String, String))
    Dim issued As String() = Nothing
    If O1AccessTokens.TryGetValue(GetValue(parameters, "oauth_token"), issued) AndAlso issued(0) = GetValue(parameters, "oauth_consumer_key") AndAlso
        CheckSignature(request, parameters, issued(1)) Then Return issued(0)
    If parameters.Count > 0 Then Refused += 1
    response.AddHeader("WWW-Authenticate", "OAuth realm=""SignInService""")
    Reply(response, 401, "text/plain", "unauthorized")
    Return Nothing
  End Function

  ''' <summary>
  ''' The oauth_* parameters of the Authorization header, or else of the form body.
  ''' </summary>
  Private Shared Function GetOAuth1Parameters(request As HttpListenerRequest, form As Dictionary(Of String, String)) As Dictionary(Of String, String)
    Dim header = request.Headers("Authorization")
    If header Is Nothing OrElse Not header.StartsWith("OAuth ", StringComparison.OrdinalIgnoreCase) Then
      Return form.Where(Function(p) p.Key.StartsWith("oauth_", StringComparison.Ordinal)).ToDictionary(Function(p) p.Key, Function(p) p.Value)
    End If
    Dim result As New Dictionary(Of String, String)
    For Each item In header.Substring(6).Split(","c)
      Dim i = item.IndexOf("="c)
      If i < 0 Then Continue For
      Dim name = item.Substring(0, i).Trim()
      If name.StartsWith("oauth_", StringComparison.Ordinal) Then result(name) = Uri.UnescapeDataString(item.Substring(i + 1).Trim().Trim(""""c))
    Next
    Return result
  End Function

  ''' <summary>
  ''' RFC 5849 HMAC-SHA1: base string of method, URL without query, and every query, body and
  ''' oauth_* parameter but the signature, encoded and sorted; key = consumer secret &amp; token
  ''' secret. The timestamp must be within 10 minutes and the nonce new.
  ''' </summary>
  Private Function CheckSignature(request As HttpListenerRequest, parameters As Dictionary(Of String, String), tokenSecret As String) As Boolean
    Dim consumerSecret As String = Nothing
    Dim timestamp As Long
    ' Only HMAC-SHA1 is accepted; PLAINTEXT and RSA-SHA1 signatures from the OAuth 1.0a method
    ' list are refused and counted as refused sign-ins.
    If Not Clients.TryGetValue(GetValue(parameters, "oauth_consumer_key"), consumerSecret) OrElse GetValue(parameters, "oauth_signature_method") <> "HMAC-SHA1" OrElse
        Not Long.TryParse(GetValue(parameters, "oauth_timestamp"), NumberStyles.None, CultureInfo.InvariantCulture, timestamp) OrElse
        Math.Abs(DateTimeOffset.UtcNow.ToUnixTimeSeconds() - timestamp) > 600 OrElse
        Not O1Nonces.Add(parameters("oauth_consumer_key") & " " & timestamp & " " & GetValue(parameters, "oauth_nonce")) Then
      Refused += 1
      Return False
    End If
    Dim pairs As New List(Of String)
    ' The base string takes only the query and the oauth_* parameters, so when these come from the
    ' header, other form-encoded body values are left out, unlike OAuth 1.0a, which signs them
    ' too.
    For Each p In ParseForm(request.Url.Query.TrimStart("?"c)).Concat(parameters)
      If p.Key <> "oauth_signature" Then pairs.Add(Encode(p.Key) & "=" & Encode(p.Value))
    Next
    pairs.Sort(StringComparer.Ordinal)
    Dim baseString = request.HttpMethod.ToUpperInvariant() & "&" & Encode(request.Url.GetLeftPart(UriPartial.Path)) & "&" & Encode(String.Join("&", pairs))
    Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(Encode(consumerSecret) & "&" & Encode(tokenSecret)))
      If Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(baseString))) = GetValue(parameters, "oauth_signature") Then Return True
    End Using
    Refused += 1
    Return False
  End Function

  ''' <summary>RFC 3986 percent-encoding of UTF-8 bytes.</summary>
  Private Shared Function Encode(value As String) As String
    Dim result As New StringBuilder
    For Each b In Encoding.UTF8.GetBytes(value)
      Dim c = ChrW(b)
      If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse "-._~".IndexOf(c) >= 0 Then
        result.Append(c)
      Else
        result.Append("%"c).Append(b.ToString("X2", CultureInfo.InvariantCulture))
      End If
    Next
    Return result.ToString()
  End Function

  ''/ Helpers

  Private Shared Function ParseForm(text As String) As Dictionary(Of String, String)
    Dim result As New Dictionary(Of String, String)
    For Each item In text.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
      Dim i = item.IndexOf("="c)
      Dim name = If(i < 0, item, item.Substring(0, i))
      result(Uri.UnescapeDataString(name.Replace("+", " "))) = If(i < 0, "", Uri.UnescapeDataString(item.Substring(i + 1).Replace("+", " ")))
    Next
    Return result
  End Function

  Private Shared Function GetValue(values As Dictionary(Of String, String), name As String) As String
    Dim value As String = Nothing
    Return If(values.TryGetValue(name, value), value, "")
  End Function

  Private Shared Function NewToken() As String
    Dim bytes(15) As Byte
    Using random = RandomNumberGenerator.Create()
      random.GetBytes(bytes)
    End Using
    Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
  End Function

  Private Shared Sub Redirect(response As HttpListenerResponse, location As String)
    response.AddHeader("Location", location)
    Reply(response, 302, "text/plain", "moved")
  End Sub

  Private Shared Sub Reply(response As HttpListenerResponse, status As Integer, contentType As String, text As String, Optional headOnly As Boolean = False)
    Dim bytes = Encoding.UTF8.GetBytes(text)
    response.StatusCode = status
    response.ContentType = contentType & "; charset=utf-8"
    If headOnly Then
      response.ContentLength64 = 0
    Else
      response.ContentLength64 = bytes.Length
      response.OutputStream.Write(bytes, 0, bytes.Length)
    End If
    response.Close()
  End Sub
End Class

''' <summary>
''' SignInService port [user=NAME:PASSWORD]... [client=ID:SECRET]... [expires=SECONDS] [providers=FILE]
''' providers=FILE writes the provider file (for the first client) through gwebcmd and goes on serving.
''' </summary>
Public Module Program
  Public Function Main(args As String()) As Integer
    If args.Length < 1 Then
      Console.WriteLine("SignInService port [user=NAME:PASSWORD]... [client=ID:SECRET]... [expires=SECONDS] [providers=FILE]")
      Return 2
    End If
    Dim users As New Dictionary(Of String, String)
    Dim clients As New Dictionary(Of String, String)
    Dim expiresIn = 3600
    Dim providersFile As String = Nothing
    Dim firstClient As String = Nothing
    For Each arg In args.Skip(1)
      Dim i = arg.IndexOf("="c)
      Dim value = arg.Substring(i + 1)
      Dim j = value.IndexOf(":"c)
      Select Case arg.Substring(0, Math.Max(i, 0))
        Case "user" : users(value.Substring(0, j)) = value.Substring(j + 1)
        Case "client"
          clients(value.Substring(0, j)) = value.Substring(j + 1)
          If firstClient Is Nothing Then firstClient = value.Substring(0, j)
        Case "expires" : expiresIn = Integer.Parse(value, CultureInfo.InvariantCulture)
        Case "providers" : providersFile = value
      End Select
    Next
    Dim server As New SignInServer(Integer.Parse(args(0), CultureInfo.InvariantCulture), users, clients, expiresIn)
    server.Start()
    If providersFile IsNot Nothing AndAlso firstClient IsNot Nothing Then server.SaveProviders(providersFile, firstClient, clients(firstClient))
    Console.WriteLine("SignInService on " & server.BaseUrl)
    Thread.Sleep(Timeout.Infinite)
    Return 0
  End Function
End Module
