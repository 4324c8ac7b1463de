Imports System.Net
Imports System.Security
Imports System.Runtime.Serialization.Json
Imports System.IO
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Runtime.Serialization

''' <summary>
''' OAuth authorization.
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Friend Class AuthDataOAuth2
    Implements IAuthData

    ''' <summary>
    ''' Provider name.
    ''' </summary>
    <DataMember()> _
    Friend Property ProviderName As String

    ''' <summary>
    ''' Type of access token (always "Bearer").
    ''' </summary>
    <DataMember()> _
    Friend Property token_type As String

    ''' <summary>
    ''' Show access token lifetime.
    ''' </summary>
    <DataMember()> _
    Friend Property expires_in As String

    ''' <summary>
    ''' Allowed permissions (optional).
    ''' </summary>
    <DataMember()> _
    Friend scope As String

    ''' <summary>
    ''' Access token expiration date and time.
    ''' </summary>
    <DataMember()> _
    Friend Property valid_to As DateTimeOffset

    ''' <summary>
    ''' Only the protected string form of the access token is serialized. Between loads the
    ''' token is held as a SecureString.
    ''' </summary>
    Private _access_token_encrypted As SecureString

    ''' <summary>
    ''' Access token.
    ''' </summary>
    <DataMember()> _
    Friend Property access_token_encrypted As String
        Get
            ' The protected text is built from the in-memory token on every read, so the
            ' stored value follows the latest access_token assignment.
            Return WebAuthSecurity.Protect(_access_token_encrypted)
        End Get
        Set(value As String)
            ' Deserialization rebuilds the secure backing field from the text written by the
            ' getter above.
            WebAuthSecurity.Unprotect(value, _access_token_encrypted)
        End Set
    End Property
    ''' <summary>
    ''' Access token.
    ''' </summary>
    Private Property access_token As String
        Get
            ' Plain-text view used when building requests. It is not a DataMember, so the
            ' serializer never writes the raw token.
            Return WebAuthSecurity.SecureStringToString(_access_token_encrypted)
        End Get
        Set(value As String)
            _access_token_encrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property

    Private _refresh_token_encrypted As SecureString
    ''' <summary>
    ''' Refresh token.
    ''' </summary>
    <DataMember()> _
    Friend Property refresh_token_encrypted As String
        Get
            Return WebAuthSecurity.Protect(_refresh_token_encrypted)
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, _refresh_token_encrypted)
        End Set
    End Property
    ''' <summary>
    ''' Refresh token.
    ''' </summary>
    Private Property refresh_token As String
        Get
            Return WebAuthSecurity.SecureStringToString(_refresh_token_encrypted)
        End Get
        Set(value As String)
            _refresh_token_encrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property

    ''' <summary>
    ''' Update token data.
    ''' </summary>
    ''' <param name="token"></param>
    ''' <remarks></remarks>
    Private Sub UpdateToken(ByVal token As OAuthToken)
        ' Empty fields in a refresh response keep the previous values, so a reply without
        ' token_type, expires_in or scope does not erase them.
        If Not String.IsNullOrEmpty(token.token_type) Then
            Me.token_type = token.token_type
        End If
        If Not String.IsNullOrEmpty(token.expires_in) Then
            Me.expires_in = token.expires_in
        End If
        If Not String.IsNullOrEmpty(token.scope) Then
            Me.scope = token.scope
        End If
        ' valid_to is always copied, unlike the text fields above.
        Me.valid_to = token.valid_to
        ' Only Nothing keeps the stored tokens. An empty string does replace them.
        If token.access_token IsNot Nothing Then
            Me.access_token = token.access_token
        End If
        ' A reply with no refresh_token keeps the one already stored, so later refreshes can
        ' still use it.
        If token.refresh_token IsNot Nothing Then Me.refresh_token = token.refresh_token
    End Sub

    ''' <summary>
    ''' Private constructor.
    ''' </summary>
    ''' <param name="authProvider">Authentication provider.</param>
    ''' <param name="scope">Allowed scope.</param>
    ''' <param name="authToken">OAuth2 token.</param>
    ''' <remarks></remarks>
    Private Sub New(ByVal authProvider As OAuthProvider, ByVal scope As String, ByVal authToken As OAuthToken)
        Me.Provider = authProvider
        Me.ProviderName = authProvider.ProviderName
        Me.scope = scope
        ' MinValue means no known expiry, and RefreshTokenIfNeeded never refreshes in that
        ' state. UpdateToken overwrites it with the token's valid_to.
        Me.valid_to = DateTimeOffset.MinValue
        UpdateToken(authToken)
    End Sub

    ''' <summary>
    ''' Set url authentication data.
    ''' </summary>
    ''' <param name="url">URL to send request.</param>
    ''' <remarks></remarks>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean
        ' Provider is not a DataMember, so after deserialization it is Nothing. It is looked
        ' up again by ProviderName, and the call fails if that name is not registered.
        If Provider Is Nothing Then
            Provider = OAuthProviderCache.GetAuthProvider(Me.ProviderName)
            If Provider Is Nothing Then Return False
        End If

        ' For the Token response type the refresh happens before the token is appended, so the
        ' URL carries the current token.
        If Not RefreshTokenIfNeeded() Then Return False

        ' Token providers carry the token in the URL. Code providers carry it in the
        ' Authorization header (see SetRequestAuth).
        Select Case Provider.ResponseType
            Case OAuthResponseType.Token
                url &= If(url.Contains("?"), "&", "?") & "access_token=" & access_token
            Case OAuthResponseType.Code
                ' Nothing to do.
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Set url authentication data.
    ''' </summary>
    ''' <param name="url">URL to send request.</param>
    ''' <remarks></remarks>
    Private Function SetUrlAuth_IAuthData(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        Return SetUrlAuth(url)
    End Function

    ''' <summary>
    ''' Set request authentication data.
    ''' </summary>
    ''' <param name="request">Web request.</param>
    ''' <remarks></remarks>
    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean
        If Provider Is Nothing Then
            Provider = OAuthProviderCache.GetAuthProvider(Me.ProviderName)
            If Provider Is Nothing Then Return False
        End If

        ' Each branch refreshes only in the method that attaches the token, so one request
        ' refreshes at most once.
        Select Case Provider.ResponseType
            Case OAuthResponseType.Token
                ' Nothing to do.
            Case OAuthResponseType.Code
                ' The refresh must come first so that the header reads the renewed
                ' access_token.
                If Not RefreshTokenIfNeeded() Then Return False
                request.Headers.Add("Authorization", "Bearer " & access_token)
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Set request authentication data.
    ''' </summary>
    ''' <param name="request">Web request.</param>
    ''' <remarks></remarks>
    Private Function SetRequestAuth_IAuthData(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        Return SetRequestAuth(request)
    End Function

    Friend Shared DebugSwitch As New BooleanSwitch("DebugAuthDataOAuth2", "Debug AuthDataOAuth2", "1")

    ''' <summary>
    ''' Authentication provider.
    ''' </summary>
    Private Provider As OAuthProvider

    ''' <summary>
    ''' Returns False only when a refresh was attempted and the token endpoint gave no usable
    ''' token. Callers then attach no authentication.
    ''' </summary>
    Private Function RefreshTokenIfNeeded() As Boolean
        If Me.valid_to = DateTimeOffset.MinValue Then Return True

        ' Date.Now is widened to a DateTimeOffset with the local offset. valid_to already lies
        ' 10 seconds before the reported expiry, so renewal starts slightly early.
        If Not Date.Now > Me.valid_to Then Return True

        ' Update token.
        Dim postData As String = BuildTokenQuery(Provider.ClientId, Provider.ClientSecret, "refresh_token", Me.scope, Nothing, Nothing, Me.refresh_token)
        Dim token = GetToken(Me.Provider.AccessUrl, postData)
        If token Is Nothing Then Return False
        UpdateToken(token)

        Return True
    End Function

    ''' <summary>
    ''' Get authentication data (single url query).
    ''' </summary>
    ''' <param name="serviceUrl">Service URL.</param>
    ''' <param name="authProvider">Authentication provider.</param>
    ''' <param name="scope">Required scope.</param>
    ''' <param name="authData">Returns authentication data object.</param>
    ''' <returns>False on cancel operation.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetAuthData(ByVal serviceUrl As String, ByVal authProvider As OAuthProvider, ByVal scope As String, ByRef authData As IAuthData) As Boolean
        ' Returns False without any prompt if there is no provider or no ClientId.
        If authProvider Is Nothing Then Return False
        If String.IsNullOrEmpty(authProvider.ClientId) Then Return False

        Dim token As OAuthToken
        Dim code As String
        Dim postData As String

        Dim state As String = Nothing
        Dim x_required_offers As String = Nothing
        Dim x_permissions As String = Nothing
        Dim x_scope As String = Nothing

        ' The Azure Marketplace consent request carries x_permissions=account.
        If authProvider.ProviderType = OAuthProviderType.WindowsAzureMarketplace Then x_permissions = "account"

        ' If no code comes back, code stays Nothing, and that selects the
        ' client_credentials grant below.
        code = Nothing

        ' Open authorization page in internal browser.
        If Not String.IsNullOrEmpty(authProvider.AuthorizationUrl) Then
            Dim consentFlowQuery = BuildConsentFlowQuery(authProvider.ClientId, _
                If(authProvider.ResponseType = OAuthResponseType.Code, "code", "token"), authProvider.RedirectUrl, _
                scope, state, x_scope, x_permissions, x_required_offers)
            ' The query starts with "?", so the result keeps the path of AuthorizationUrl and
            ' takes this query.
            Dim consentFlowUri = New Uri(New Uri(authProvider.AuthorizationUrl), consentFlowQuery)

            Dim wbParameters As AuthWebBrowserParameters = New AuthWebBrowserParameters()
            wbParameters.ConsentUrl = consentFlowUri.ToString()
            wbParameters.RedirectUrl = authProvider.RedirectUrl

            ' The dialog is disposed even when ShowDialogSuccessful returns False or throws.
            Dim webBrowser As FormAuthWebBrowser = Nothing
            Try
                webBrowser = New FormAuthWebBrowser(wbParameters)
                If Not webBrowser.ShowDialogSuccessful() Then
                    Return False
                End If
            Finally
                If webBrowser IsNot Nothing Then
                    webBrowser.Dispose()
                End If
            End Try
            ' If the browser gives back no AuthUri, the result is treated like a cancel.
            If wbParameters.AuthUri Is Nothing Then Return False

            token = New OAuthToken()
            ' ParseData fills either code or the token fields, never both.
            ParseData(wbParameters.AuthUri.ToString(), wbParameters.Title, code, token)
            ' The token came back directly in the redirect, so the token endpoint is not
            ' called.
            If Not String.IsNullOrEmpty(token.access_token) Then
                authData = New AuthDataOAuth2(authProvider, scope, token)
                Return True
            End If

            If authProvider.ProviderType = OAuthProviderType.WindowsAzureMarketplace Then
                Dim marketSiteUri = New Uri(serviceUrl)
                scope = marketSiteUri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
            End If
        End If

        ' No authorization code was received or authorization page is not available.
        If code Is Nothing Then
            ' No code was received, so the client_credentials grant is used.
            postData = BuildTokenQuery(authProvider.ClientId, authProvider.ClientSecret, "client_credentials", scope, Nothing, Nothing, Nothing)
        Else
            ' No grant_type is sent when ProviderName is exactly "Facebook" (the match is
            ' case-sensitive).
            postData = BuildTokenQuery(authProvider.ClientId, authProvider.ClientSecret, If(authProvider.ProviderName = "Facebook", Nothing, "authorization_code"), scope, code, authProvider.RedirectUrl, Nothing)
        End If
        token = GetToken(authProvider.AccessUrl, postData)
        If token Is Nothing Then
            Return False
        End If

        ' scope here may be the Marketplace scope rewritten above. It is stored and reused by
        ' RefreshTokenIfNeeded.
        authData = New AuthDataOAuth2(authProvider, scope, token)

        Return True
    End Function

    ''' <summary>
    ''' Parameters of the authorization query.
    ''' </summary>
    ''' <param name="url">Query url.</param>
    ''' <param name="title">Page title.</param>
    ''' <param name="code">Return code.</param>
    ''' <param name="token">Return token.</param>
    ''' <remarks></remarks>
    Private Shared Sub ParseData(url As String, title As String, ByRef code As String, token As OAuthToken)
        ' The code is read from the URL first, then from the page title. A found code ends
        ' parsing, and the token fields stay unset.
        code = ParseTerm(url, "code=")
        If String.IsNullOrEmpty(code) AndAlso Not String.IsNullOrEmpty(title) Then code = ParseTerm(title, "code=")
        If Not String.IsNullOrEmpty(code) Then Return

        token.access_token = ParseTerm(url, "access_token=")
        ' When neither code nor access_token is present, code is left Nothing and the caller
        ' falls back to a token request.
        If String.IsNullOrEmpty(token.access_token) Then Return

        token.token_type = ParseTerm(url, "token_type=")
        token.refresh_token = ParseTerm(url, "refresh_token=")
        token.scope = ParseTerm(url, "scope=")
        token.expires_in = ParseTerm(url, "expires_in=")

        ' When expires_in is absent, valid_to is left as OAuthToken holds it.
        If String.IsNullOrEmpty(token.expires_in) Then Return

        Dim lifetime As Integer = 600
        ' NumberStyles.None rejects signs, spaces and separators, so "-5" or " 3600" fall back
        ' to 600 seconds.
        If Not Integer.TryParse(token.expires_in, NumberStyles.None, CultureInfo.InvariantCulture, lifetime) Then lifetime = 600
        ' There is a 10-second safety margin. For example, expires_in=3600 gives now+3590s,
        ' while a lifetime under 10 seconds puts valid_to in the past and forces a refresh on
        ' first use.
        token.valid_to = Now.AddSeconds((lifetime - 10))
    End Sub

    ''' <summary>
    ''' Returns requested term.
    ''' </summary>
    ''' <param name="data">Source data.</param>
    ''' <param name="term">Searched term.</param>
    ''' <returns>String contains requested value or Nothing.</returns>
    ''' <remarks></remarks>
    Private Shared Function ParseTerm(ByVal data As String, ByRef term As String) As String
        Dim pos As Integer
        Dim value As String

        With data
            ' Takes the first occurrence anywhere in data, ignoring case.
            pos = .IndexOf(term, StringComparison.OrdinalIgnoreCase)
            If pos < 0 Then
                Return Nothing
            End If
            value = .Substring(pos + term.Length)
            ' The value runs to the next "&" or to the end, and is URL-decoded. For example,
            ' "x?code=a%2Fb&state=1" with "code=" gives "a/b".
            If value.IndexOf("&"c) > 0 Then value = value.Substring(0, value.IndexOf("&"c))
        End With

        Return Uri.UnescapeDataString(value)
    End Function

    ''' <summary>
    ''' OAuth2 construct consent_flow url request query.
    ''' </summary>
    ''' <param name="client_id">The Client ID.</param>
    ''' <param name="response_type">Either code or token. Most clients apps that run a web server should use code as the response type; apps that do not run a web server, such as desktop applications, should use token.</param>
    ''' <param name="redirect_uri">The app's redirect URI. Optional for web server apps; required for other apps. See Registering Applications and Redirect URIs for details about redirect URIs.</param>
    ''' <param name="scope">The scopes for which the token will be valid. Separate the scopes by spaces, for example scope=wl.basic+wl.offline_access.</param>
    ''' <param name="state">Optional but recommended; provides request state. The value sent is returned to the client in the redirect URI. It must not include spaces, commas, or non-ASCII characters.</param>
    ''' <param name="x_scope">Extended scope.</param>
    ''' <param name="x_permissions">x_permissions limited to the scope of scopes and no offers are necessary. The only valid value that is currently supported for Live Connect is account, which will retrieve a customerId for a Marketplace application. This can also be used in the terms of use scope.</param>
    ''' <param name="x_required_offers">The x_required_offers parameter defines the services, from Windows Azure or one of the many DataMarket providers, that will be required in order for the Marketplace client to get authorization of API calls using the resulting authorization token. The set of service offers should be defined when publishing the Marketplace application and separated by space.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function BuildConsentFlowQuery(ByVal client_id As String, ByVal response_type As String, ByVal redirect_uri As String, ByVal scope As String, _
        ByVal [state] As String, ByVal x_scope As String, ByVal x_permissions As String, ByVal x_required_offers As String) As String

        ' The leading "?" is needed for the relative Uri combine in GetAuthData.
        Dim query As New Text.StringBuilder("?")
        query.AppendFormat("client_id={0}", Uri.EscapeDataString(client_id))
        ' response_type is not escaped. Callers pass only "code" or "token".
        query.AppendFormat("&response_type={0}", response_type)
        If Not String.IsNullOrWhiteSpace(redirect_uri) Then query.AppendFormat("&redirect_uri={0}", Uri.EscapeDataString(redirect_uri))
        If Not String.IsNullOrWhiteSpace(scope) Then query.AppendFormat("&scope={0}", Uri.EscapeDataString(scope))
        If Not String.IsNullOrWhiteSpace([state]) Then query.AppendFormat("&state={0}", Uri.EscapeDataString([state]))
        If Not String.IsNullOrWhiteSpace(x_permissions) Then query.AppendFormat("&x_permissions={0}", Uri.EscapeDataString(x_permissions))
        If Not String.IsNullOrWhiteSpace(x_required_offers) Then query.AppendFormat("&x_required_offers=={0}", Uri.EscapeDataString(x_required_offers))
        If Not String.IsNullOrWhiteSpace(x_scope) Then query.AppendFormat("&x_scope={0}", Uri.EscapeDataString(x_scope))

        Return query.ToString()
    End Function


    ''' <summary>
    ''' OAuth2 construct token flow url request query.
    ''' The token request is a POST request, except when client credentials are embedded in Basic Authorization header.
    ''' For authorization code flow, the token request can be a POST request or an HTTP GET request, both the authorization server and client exchange request parameters via GET request parameters or POST parameters. 
    ''' This document uses POST request.
    ''' </summary>
    ''' <param name="client_id">The Client ID and Client Secret assigned to the application.</param>
    ''' <param name="client_secret">The Client ID and Client Secret assigned to the application.</param>
    ''' <param name="grant_type">Always set to authorization_code.</param>
    ''' <param name="scope">(Optional) The scopes for which the token will be valid, separated by spaces. The token will be valid for the scopes from the authorization code/refresh token even if no scope is provided. If present, the server will validate that the scopes match what was originally granted.</param>
    ''' <param name="code">The authorization code provided in the previous step. Required only for authorization_code flow.</param>
    ''' <param name="redirect_uri">Required only for authorization_code flow.</param>
    ''' <param name="refresh_token">The refresh_token is required for refresh token flows.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function BuildTokenQuery(ByVal client_id As String, ByVal client_secret As SecureString, ByVal grant_type As String, ByVal scope As String, _
        ByVal code As String, ByVal redirect_uri As String, ByVal refresh_token As String) As String

        ' This is a form body, so there is no leading "?". Every value is escaped with
        ' Uri.EscapeDataString, and the client secret is converted to plain text here.
        Dim query As New Text.StringBuilder()
        query.AppendFormat("client_id={0}", Uri.EscapeDataString(client_id))
        ' client_id and client_secret are sent in every grant.
        query.AppendFormat("&client_secret={0}", Uri.EscapeDataString(WebAuthSecurity.SecureStringToString(client_secret)))
        If Not String.IsNullOrEmpty(grant_type) Then query.AppendFormat("&grant_type={0}", Uri.EscapeDataString(grant_type))
        If Not String.IsNullOrEmpty(scope) Then query.AppendFormat("&scope={0}", If(String.IsNullOrEmpty(scope), "", Uri.EscapeDataString(scope)))
        ' Blank code and redirect_uri are omitted, as needed for refresh and
        ' client_credentials requests.
        If Not String.IsNullOrWhiteSpace(code) Then query.AppendFormat("&code={0}", Uri.EscapeDataString(code))
        If Not String.IsNullOrWhiteSpace(redirect_uri) Then query.AppendFormat("&redirect_uri={0}", Uri.EscapeDataString(redirect_uri))
        If Not String.IsNullOrEmpty(refresh_token) Then query.AppendFormat("&refresh_token={0}", Uri.EscapeDataString(refresh_token))

        Return query.ToString()
    End Function

    ''' <summary>
    ''' Request a token.
    ''' </summary>
    ''' <param name="accessUri">Access url.</param>
    ''' <param name="postData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetToken(ByVal accessUri As String, ByVal postData As String) As OAuthToken
        ' Returns Nothing on a WebException, which includes non-success HTTP statuses. It also
        ' returns Nothing when neither JSON nor form parsing finds an access token.
        Dim request As WebRequest = WebRequest.Create(accessUri)
        request.ContentType = "application/x-www-form-urlencoded"
        request.Method = "POST"
        ' EscapeDataString output is pure ASCII, so ContentLength equals the body's byte
        ' count.
        Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(postData)
        request.ContentLength = byteArray.Length
        ' Failures while sending the body are outside the Try below, so they reach the caller.
        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length) 'Write the data to the request stream
        End Using

        Dim json As String = Nothing
        Dim response As WebResponse = Nothing
        Try
            response = request.GetResponse()
            Using responseStream As Stream = response.GetResponseStream()
                Dim responseReader As StreamReader = New StreamReader(responseStream)
                json = responseReader.ReadToEnd()
                If DebugSwitch.Enabled Then Debug.WriteLine("Token response length: " & json.Length)
            End Using
        Catch ex As WebException
            If DebugSwitch.Enabled Then Debug.WriteLine(ex.Message)
            Return Nothing
        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
        End Try

        Dim token As OAuthToken = Nothing
        ' The default lifetime is 600 seconds when expires_in is missing or not plain digits.
        Dim expires_in As Integer = 600
        Try
            ' JSON is tried first. A SerializationException leads to the form-encoded fallback
            ' below.
            Dim s As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(OAuthToken))
            Dim mstream As MemoryStream = Nothing
            Dim streamWriter As StreamWriter = Nothing
            Try
                mstream = New MemoryStream()
                streamWriter = New StreamWriter(mstream)
                streamWriter.Write(json)
                streamWriter.Flush()
                mstream.Position = 0
                token = CType(s.ReadObject(mstream), OAuthToken)
            Finally
                ' Closing the writer also closes mstream. mstream is closed directly only when
                ' the writer was never created.
                If streamWriter IsNot Nothing Then
                    streamWriter.Close()
                ElseIf mstream IsNot Nothing Then
                    mstream.Close()
                End If
            End Try
            ' A body without an access token, such as a JSON error, gives no token, as below.
            If token Is Nothing OrElse String.IsNullOrEmpty(token.access_token) Then Return Nothing

            If Not Integer.TryParse(token.expires_in, NumberStyles.None, CultureInfo.InvariantCulture, expires_in) Then
                expires_in = 600
            End If
            ' For example, expires_in "3600" gives valid_to = now + 3590 seconds.
            token.valid_to = Now.AddSeconds(expires_in - 10)

            Return token
        Catch ex As Runtime.Serialization.SerializationException
            If DebugSwitch.Enabled Then Debug.WriteLine(ex.Message)
        End Try

        ' Form-encoded fallback, for example "access_token=abc&expires=5183999". Here the
        ' lifetime key is "expires", not "expires_in".
        Dim access_token = ParseTerm(json, "access_token=")
        If access_token Is Nothing Then Return Nothing

        token = New OAuthToken()
        token.access_token = access_token

        Dim expires As String = ParseTerm(json, "expires=")
        If Not expires Is Nothing Then token.expires_in = expires
        If Not Integer.TryParse(token.expires_in, NumberStyles.None, CultureInfo.InvariantCulture, expires_in) Then
            expires_in = 600
        End If
        token.valid_to = Now.AddSeconds(expires_in - 10)
        Return token
    End Function

End Class
