' Runs an OAuth 1.0a sign-in and then signs web requests with the tokens it obtained. GetAuthData
' fetches a request token and shows a browser dialog for the user's consent. It then reads the
' verifier from the redirect URI and exchanges it for an access token. Every response is a
' form-encoded string that ParseTerm picks apart. AuthDataOAuth1 keeps the results and rebuilds
' its provider from ProviderName after deserialization; SetRequestAuth refreshes an expired token
' before adding an HMAC-SHA1 Authorization header. OAuth1Parameters supplies each call's nonce and
' timestamp, and OAuthBase does the encoding, the signature base string and the signing.
Imports System.Security
Imports System.Runtime.Serialization
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Security.Cryptography

''' <summary>
''' Holds one provider's tokens. Instances come only from GetAuthData or from the data contract
''' serializer, which does not run the constructor, so AuthProvider is Nothing after loading until
''' it is looked up again by ProviderName.
''' </summary>
<DataContract> Friend Class AuthDataOAuth1
    Implements IAuthData
    ''' <summary>config setting ref</summary>
    Private Property AuthProvider As OAuthProvider
    ''' <summary>
    ''' Persisted so that SetUrlAuth and SetRequestAuth can fetch the provider from
    ''' OAuthProviderCache again, because AuthProvider itself is not a data member.
    ''' </summary>
    <DataMember> Friend Property ProviderName As String
    <DataMember> Friend Property oauth_token As String
    ''' <summary>
    ''' The serialized form of the token secret. Reading passes the SecureString through
    ''' WebAuthSecurity.Protect, and writing hands the stored text to Unprotect, which fills the
    ''' backing field by reference.
    ''' </summary>
    <DataMember> Friend Property oauth_token_secret_encrypted As String
        Get
            Return WebAuthSecurity.Protect(_oauth_token_secret_encrypted)
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, _oauth_token_secret_encrypted)
        End Set
    End Property
    Private _oauth_token_secret_encrypted As SecureString
    ''' <summary>
    ''' Plain-text view used only while signing or refreshing. It is not a data member, so the
    ''' secret persists only through the protected property above.
    ''' </summary>
    Private Property oauth_token_secret As String
        Get
            Return WebAuthSecurity.SecureStringToString(_oauth_token_secret_encrypted)
        End Get
        Set(value As String)
            _oauth_token_secret_encrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    <DataMember> Friend Property oauth_verifier As String
    <DataMember> Friend Property oauth_expires_in As String
    ''' <summary>
    ''' MinValue means no expiry is known, and RefreshTokenIfNeeded then never refreshes.
    ''' </summary>
    <DataMember> Friend Property valid_to As DateTimeOffset
    <DataMember> Friend Property oauth_session_handle_encrypted As String
        Get
            Return WebAuthSecurity.Protect(_oauth_session_handle_encrypted)
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, _oauth_session_handle_encrypted)
        End Set
    End Property
    Private _oauth_session_handle_encrypted As SecureString
    Private Property oauth_session_handle As String
        Get
            Return WebAuthSecurity.SecureStringToString(_oauth_session_handle_encrypted)
        End Get
        Set(value As String)
            _oauth_session_handle_encrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    ''' <summary>
    ''' Not a data member, so this value is lost when the object is saved and loaded.
    ''' </summary>
    Friend Property oauth_authorization_expires_in As String
    <DataMember> Friend Property xoauth_yahoo_guid As String
    <DataMember> Friend Property user_id As String
    <DataMember> Friend Property screen_name As String

    Private Sub New(ByVal authProvider As OAuthProvider)
        Me.AuthProvider = authProvider
        Me.ProviderName = authProvider.ProviderName

        Me.valid_to = DateTimeOffset.MinValue
    End Sub

    ''' <summary>
    ''' Finds the first case-insensitive match of term anywhere in data and returns the text after
    ''' it, up to the next "&amp;". For "oauth_token=ab&amp;oauth_token_secret=cd", the term
    ''' "oauth_token=" gives "ab". The value is not URL-decoded. The result is Nothing when the term
    ''' is absent and empty when the term has no value.
    ''' </summary>
    Private Shared Function ParseTerm(ByVal data As String, ByRef term As String) As String
        Dim i As Integer = data.IndexOf(term, StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then
            Dim result As String = data.Substring(i + term.Length)
            If result.IndexOf("&"c) >= 0 Then
                result = result.Substring(0, result.IndexOf("&"c))
            End If
            Return result
        End If

        Return Nothing
    End Function

    Private Shared Function GetRealm(ByVal uri As Uri) As String
        Dim result As String = String.Format(CultureInfo.InvariantCulture, "{0}://{1}", uri.Scheme, uri.Host)
        If result.EndsWith("yahooapis.com", StringComparison.OrdinalIgnoreCase) Then
            Return "yahooapis.com"
        End If

        ' VB's And binds tighter than Or, so this reads as (http on 80) or (https on 443). Only a
        ' non-default port is appended.
        If Not (uri.Scheme = "http" And uri.Port = 80 Or uri.Scheme = "https" And uri.Port = 443) Then
            result += ":" & uri.Port.ToString("G", CultureInfo.InvariantCulture)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the full three-step flow. authData is assigned only on success and is left untouched on
    ''' every False return.
    ''' </summary>
    Friend Shared Function GetAuthData(ByVal authProvider As OAuthProvider, ByRef authData As IAuthData) As Boolean
        Dim authDataOA1 As New AuthDataOAuth1(authProvider)

        ' With no authorization URL, the provider needs no user consent. The result has an empty
        ' token, and no network call is made.
        If String.IsNullOrEmpty(authProvider.AuthorizationUrl) Then
            authDataOA1.oauth_token = String.Empty
            authData = authDataOA1
            Return True
            ' no more auth needed
        End If

        ' Gets the request token with no token, no secret and the redirect URL as the callback.
        ' Only the token is required, so the secret may be Nothing.
        Dim requestData As String = GetAuthContent(authProvider.RequestUrl, authProvider, Nothing, Nothing, Nothing, authProvider.RedirectUrl, Nothing)
        Dim requestToken As String = ParseTerm(requestData, "oauth_token=")
        Dim requestTokenSecret As String = ParseTerm(requestData, "oauth_token_secret=")
        If String.IsNullOrEmpty(requestToken) Then
            Return False
        End If

        Dim verifier As String = Nothing
        ' The request token is appended exactly as ParseTerm returned it, without further
        ' encoding.
        Dim AuthConsentUrl As String = authProvider.AuthorizationUrl & "?oauth_token=" & requestToken
        Dim authWindowParameters As New AuthWebBrowserParameters
        authWindowParameters.ConsentUrl = AuthConsentUrl
        authWindowParameters.RedirectUrl = authProvider.RedirectUrl

        ' After the dialog closes, the code reads the redirect URI from the same parameters object
        ' it passed in. The Finally disposes the form on every early return as well.
        With New FormAuthWebBrowser(authWindowParameters)
            Try
                Dim dialogResult As Boolean = .ShowDialogSuccessful()
                If Not dialogResult Then
                    Return False
                End If
                If authWindowParameters.AuthUri Is Nothing Then
                    Return False
                End If
                verifier = ParseTerm(authWindowParameters.AuthUri.ToString, "oauth_verifier=")
                If String.IsNullOrEmpty(verifier) Then
                    Return False
                End If
            Finally
                .Dispose()
            End Try
        End With

        ' Exchanges the request token for an access token. This call is signed with the request
        ' token secret and carries the verifier.
        Dim accessResult As String = GetAuthContent(authProvider.AccessUrl, authProvider, requestToken, requestTokenSecret, verifier, authProvider.RedirectUrl, Nothing)
        authDataOA1.oauth_verifier = verifier
        If Not GetAuthDataFromAccessResult(authDataOA1, accessResult) Then
            Return False
        End If

        authData = authDataOA1
        Return True
    End Function

    ''' <summary>
    ''' Refreshes only when an expiry is known and has passed. With no provider it reports success
    ''' without doing anything. DateTime.Now is converted to a DateTimeOffset in the local offset
    ''' for the comparison.
    ''' </summary>
    Private Function RefreshTokenIfNeeded() As Boolean
        If AuthProvider Is Nothing Then
            Return True
        End If
        If valid_to <> DateTimeOffset.MinValue AndAlso DateTime.Now > valid_to Then
            If Not RefreshToken() Then
                Return False
            End If
        End If
        Return True ' no time set in
    End Function
    ''' <summary>
    ''' Sends the current access token, its secret and the session handle to the access URL, with no
    ''' verifier or callback. If the reply lacks a token, it returns False and leaves every field as
    ''' it was.
    ''' </summary>
    Friend Function RefreshToken() As Boolean
        If AuthProvider Is Nothing Then
            Return True
        End If
        Dim accessResult As String = GetAuthContent(AuthProvider.AccessUrl, AuthProvider, oauth_token, oauth_token_secret, Nothing, Nothing, oauth_session_handle)
        If Not GetAuthDataFromAccessResult(Me, accessResult) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies the access response into authData. The token is URL-decoded but the secret is stored
    ''' exactly as received. Optional fields are overwritten only when present, so a refresh reply
    ''' that omits the session handle keeps the old one.
    ''' </summary>
    Private Shared Function GetAuthDataFromAccessResult(authData As AuthDataOAuth1, accessResult As String) As Boolean
        Dim accessToken As String = OAuthBase.UrlDecode(ParseTerm(accessResult, "oauth_token="))
        If String.IsNullOrEmpty(accessToken) Then
            Return False ' no access token
        End If
        Dim accessTokenSecret As String = ParseTerm(accessResult, "oauth_token_secret=")

        authData.oauth_token = accessToken
        authData.oauth_token_secret = accessTokenSecret

        Dim strValue As String

        strValue = ParseTerm(accessResult, "oauth_expires_in=")
        If strValue IsNot Nothing Then
            authData.oauth_expires_in = strValue
        End If

        strValue = ParseTerm(accessResult, "oauth_session_handle=")
        If strValue IsNot Nothing Then
            authData.oauth_session_handle = strValue
        End If

        strValue = ParseTerm(accessResult, "oauth_authorization_expires_in=")
        If strValue IsNot Nothing Then
            authData.oauth_authorization_expires_in = strValue
        End If

        strValue = ParseTerm(accessResult, "xoauth_yahoo_guid=")
        If strValue IsNot Nothing Then
            authData.xoauth_yahoo_guid = strValue
        End If

        strValue = ParseTerm(accessResult, "user_id=")
        If strValue IsNot Nothing Then
            authData.user_id = strValue
        End If

        strValue = ParseTerm(accessResult, "screen_name=")
        If strValue IsNot Nothing Then
            authData.screen_name = strValue
        End If

        ' Derives the expiry from oauth_expires_in, which may still hold an earlier value if this
        ' reply omitted it. "3600" sets valid_to to now plus one hour. Zero, negative or
        ' non-numeric values leave valid_to unchanged.
        If Not String.IsNullOrEmpty(authData.oauth_expires_in) Then
            Dim expiresIn As Integer
            If Integer.TryParse(authData.oauth_expires_in, Globalization.NumberStyles.Integer, CultureInfo.InvariantCulture, expiresIn) Then
                If expiresIn > 0 Then
                    authData.valid_to = DateTime.Now.AddSeconds(expiresIn)
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Signs a POST carrying the given OAuth parameters and returns the raw response text.
    ''' Parameters that are Nothing are dropped by OAuth1Parameters. A Nothing token secret makes
    ''' the signing key the encoded consumer secret followed by "&amp;".
    ''' </summary>
    Private Shared Function GetAuthContent(ByVal url As String, ByVal authProvider As OAuthProvider, ByVal requestToken As String, ByVal requestTokenSecret As String, ByVal verifier As String, ByVal redirectUrl As String, ByVal oauthSessionHandle As String) As String
        Dim normalizedUrl As String = Nothing

        Dim normalizedRequestParameters As String = Nothing
        Dim oa1Parameters As New OAuth1Parameters
        oa1Parameters.oauth_consumer_key = authProvider.ClientId
        oa1Parameters.oauth_token = requestToken
        oa1Parameters.oauth_callback = redirectUrl
        oa1Parameters.oauth_verifier = verifier
        oa1Parameters.oauth_session_handle = oauthSessionHandle
        Dim oauth_signature_base As String = OAuthBase.GenerateSignatureBase(New Uri(url), "POST", oa1Parameters.Parameters, normalizedUrl, normalizedRequestParameters)

        Dim oauth_signature As String = OAuthBase.GenerateSignature(oauth_signature_base, WebAuthSecurity.SecureStringToString(authProvider.ClientSecret), requestTokenSecret)
        ' The escaped signature is added after signing, so it is not part of the sorted signed
        ' string. The whole string becomes the form body.
        normalizedRequestParameters += "&oauth_signature=" & Uri.EscapeDataString(oauth_signature)

        ' normalizedUrl has no query, because any query parameters were already folded into the
        ' body parameters.
        Return GetPostResponse(normalizedUrl, normalizedRequestParameters)
    End Function

    ''' <summary>
    ''' Posts queryString as an ASCII form body. An HTTP error status is not thrown: its body is
    ''' returned, so the caller's parser finds no token and fails. Other network failures propagate.
    ''' </summary>
    Private Shared Function GetPostResponse(ByVal url As String, ByVal queryString As String) As String
        Dim request As HttpWebRequest = Nothing
        request = WebRequest.Create(url)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        Dim requestBuffer As Byte() = Encoding.ASCII.GetBytes(queryString)
        request.ContentLength = requestBuffer.Length
        Using requestStream As Stream = request.GetRequestStream()
            requestStream.Write(requestBuffer, 0, requestBuffer.Length)
        End Using

        Dim response As HttpWebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = ex.Response
            Else
                Throw
            End If
        End Try

        Using responseReader As StreamReader = New StreamReader(response.GetResponseStream())
            Return responseReader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Reloads the provider if needed and refreshes an expired token, but never changes the URL.
    ''' Unlike SetRequestAuth, it does not fail when the provider lookup returns Nothing; the
    ''' refresh check then simply succeeds.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        If AuthProvider Is Nothing Then
            AuthProvider = OAuthProviderCache.GetAuthProvider(ProviderName)
        End If
        If Not RefreshTokenIfNeeded() Then
            Return False
        End If

        If url.Contains("yahooapis.com/v1/user/me/") Then
            If String.IsNullOrEmpty(Me.xoauth_yahoo_guid) Then
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Signs the request with its own method and URI, so any query string in the URI is part of the
    ''' signature. The request must already have its final URI and method before this is called.
    ''' </summary>
    Friend Function SetRequestAuth(request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        If AuthProvider Is Nothing Then
            AuthProvider = OAuthProviderCache.GetAuthProvider(ProviderName)
            If AuthProvider Is Nothing Then
                Return False
            End If
        End If

        If Not RefreshTokenIfNeeded() Then
            Return False
        End If

        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        ' A new parameter object gives each request a fresh nonce and timestamp. The header below
        ' reads them back from this object, so it carries the same values that were signed.
        Dim oa1Parameters As New OAuth1Parameters
        oa1Parameters.oauth_consumer_key = AuthProvider.ClientId
        oa1Parameters.oauth_token = oauth_token
        Dim oauth_signature_base As String = OAuthBase.GenerateSignatureBase(request.RequestUri, request.Method, oa1Parameters.Parameters, normalizedUrl, normalizedRequestParameters)
        Dim oauth_signature As String = OAuthBase.GenerateSignature(oauth_signature_base, WebAuthSecurity.SecureStringToString(AuthProvider.ClientSecret), oauth_token_secret)
        ' The realm goes only into the header; it is not among the signed parameters.
        Dim realm As String = GetRealm(request.RequestUri)

        Dim sb As New StringBuilder
        sb.AppendFormat("OAuth realm=""{0}""", realm)
        sb.AppendFormat(",oauth_consumer_key=""{0}""", AuthProvider.ClientId)
        sb.AppendFormat(",oauth_nonce=""{0}""", oa1Parameters.oauth_nonce)
        sb.AppendFormat(",oauth_signature_method=""{0}""", oa1Parameters.oauth_signature_method)
        sb.AppendFormat(",oauth_timestamp=""{0}""", oa1Parameters.oauth_timestamp)
        ' Only the token and the signature are encoded in the header. The consumer key is written
        ' as it is.
        sb.AppendFormat(",oauth_token=""{0}""", OAuthBase.UrlEncode(oauth_token))
        sb.AppendFormat(",oauth_version=""{0}""", oa1Parameters.oauth_version)
        sb.AppendFormat(",oauth_signature=""{0}""", Uri.EscapeDataString(oauth_signature))
        request.Headers.Add("Authorization", sb.ToString)

        Return True

    End Function
End Class

''' <summary>
''' Collects the OAuth protocol fields for one signing. The constructor fixes the version, the
''' HMAC-SHA1 method, a random nonce and the current timestamp.
''' </summary>
Class OAuth1Parameters
    Public Property oauth_consumer_key As String
    Public Property oauth_token As String
    Public Property oauth_verifier As String
    Public Property oauth_callback As String
    Public Property oauth_session_handle As String
    Public Property oauth_timestamp As String
    Public Property oauth_nonce As String
    Public Property oauth_signature_method As String
    Public Property oauth_version As String
    Public Property xoauth_yahoo_guid As String

    Public Sub New()
        Me.oauth_version = "1.0"
        Me.oauth_signature_method = "HMAC-SHA1"
        Me.oauth_nonce = OAuthBase.GenerateNonce()
        Me.oauth_timestamp = OAuthBase.GenerateTimeStamp()
    End Sub

    ''' <summary>
    ''' Yields only non-empty fields, in a fixed order. That order does not matter, because
    ''' GenerateSignatureBase sorts the pairs.
    ''' </summary>
    Public ReadOnly Property Parameters As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            Dim result As New List(Of KeyValuePair(Of String, String))
            Dim kv As KeyValuePair(Of String, String)
            If Not String.IsNullOrEmpty(Me.oauth_consumer_key) Then
                kv = New KeyValuePair(Of String, String)("oauth_consumer_key", Me.oauth_consumer_key)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_token) Then
                kv = New KeyValuePair(Of String, String)("oauth_token", Me.oauth_token)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_verifier) Then
                kv = New KeyValuePair(Of String, String)("oauth_verifier", Me.oauth_verifier)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_callback) Then
                kv = New KeyValuePair(Of String, String)("oauth_callback", Me.oauth_callback)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_session_handle) Then
                kv = New KeyValuePair(Of String, String)("oauth_session_handle", Me.oauth_session_handle)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_timestamp) Then
                kv = New KeyValuePair(Of String, String)("oauth_timestamp", Me.oauth_timestamp)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_nonce) Then
                kv = New KeyValuePair(Of String, String)("oauth_nonce", Me.oauth_nonce)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_signature_method) Then
                kv = New KeyValuePair(Of String, String)("oauth_signature_method", Me.oauth_signature_method)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.oauth_version) Then
                kv = New KeyValuePair(Of String, String)("oauth_version", Me.oauth_version)
                result.Add(kv)
            End If
            If Not String.IsNullOrEmpty(Me.xoauth_yahoo_guid) Then
                kv = New KeyValuePair(Of String, String)("xoauth_yahoo_guid", Me.xoauth_yahoo_guid)
                result.Add(kv)
            End If
            Return result
        End Get
    End Property
End Class

''' <summary>
''' Stateless helpers for OAuth 1.0a encoding and signing. The private constructor prevents
''' instances.
''' </summary>
NotInheritable Class OAuthBase

    ''' <summary>
    ''' A single cryptographic generator, shared by all nonce calls.
    ''' </summary>
    Private Shared ReadOnly _Random As RandomNumberGenerator = RandomNumberGenerator.Create()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Keeps the RFC 3986 unreserved characters and writes every other UTF-16 code unit as "%" plus
    ''' at least two uppercase hex digits. A space becomes "%20", "+" becomes "%2B" and "é" becomes
    ''' "%E9".
    ''' </summary>
    Friend Shared Function UrlEncode(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        Dim result As New StringBuilder()
        Dim unreservedChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~"

        For Each symbol As Char In value
            If unreservedChars.IndexOf(symbol) <> -1 Then
                result.Append(symbol)
            Else
                result.Append("%" & String.Format(CultureInfo.InvariantCulture, "{0:X2}", Convert.ToInt32(symbol)))
            End If
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Decodes one %XX sequence at a time, from left to right, until no "%" has two characters
    ''' after it. A "%" that decoding produced is not decoded again.
    ''' </summary>
    Friend Shared Function UrlDecode(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        Dim s As String
        Dim decoded As String
        Dim i As Integer = value.IndexOf("%"c)
        ' The bound keeps three characters available from i. "a%2Fb" becomes "a/b", and a trailing
        ' "%4" stays as it is.
        Do While i >= 0 AndAlso i < value.Length - 2
            s = value.Substring(i, 3)
            decoded = Chr(Integer.Parse(s.Substring(1), Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture))
            value = value.Remove(i, 3).Insert(i, decoded)
            ' Resumes after the inserted character, which is why a decoded "%" is never decoded
            ' again.
            i = value.IndexOf("%"c, i + 1)
        Loop
        Return value
    End Function


    ''' <summary>
    ''' The key is the encoded consumer secret and the encoded token secret joined by "&amp;". An
    ''' empty token secret gives "secret&amp;". HMAC-SHA1 runs over the ASCII bytes of the base
    ''' string, and the result is returned as Base64.
    ''' </summary>
    Friend Shared Function GenerateSignature(ByVal signatureBase As String, ByVal consumerSecret As String, ByVal oauth_token_secret As String) As String

        Dim key As String = UrlEncode(consumerSecret) & "&" & UrlEncode(oauth_token_secret)
        Dim keyBytes As Byte() = Encoding.ASCII.GetBytes(key)

        Dim hash As Byte()
        Using crypto As New HMACSHA1(keyBytes)
            Dim sigBaseBytes As Byte() = Encoding.ASCII.GetBytes(signatureBase)
            hash = crypto.ComputeHash(sigBaseBytes)
        End Using

        Return Convert.ToBase64String(hash)
    End Function

    ''' <summary>
    ''' Produces METHOD&amp;enc(url)&amp;enc(sorted params). It also returns, by reference, the URL
    ''' without its query and the sorted parameter string that callers send or reuse.
    ''' </summary>
    Friend Shared Function GenerateSignatureBase(ByVal url As Uri, ByVal httpMethod As String, ByVal parameters As IEnumerable(Of KeyValuePair(Of String, String)), ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String
        Dim param As New StringBuilder()
        ' The existing query, without its "?", is copied as it is and not re-encoded. It is then
        ' sorted together with the OAuth pairs.
        If Not String.IsNullOrEmpty(url.Query) AndAlso url.Query.Length > 1 Then
            param.Append("&")
            param.Append(url.Query.Substring(1))
        End If

        Dim p As KeyValuePair(Of String, String)
        For Each p In parameters
            ' Pairs with empty values are left out of the signature entirely.
            If Not String.IsNullOrEmpty(p.Value) Then
                param.AppendFormat("&{0}={1}", p.Key, UrlEncode(p.Value))
            End If
        Next

        ' Strips the leading "&". At least one query pair or parameter must exist, or Remove fails
        ' on the empty builder.
        param.Remove(0, 1)

        Dim [paramArray] As String() = param.ToString().Split("&"c)
        ' Sorts whole "key=value" strings in byte order, as OAuth 1.0a asks, so equal keys are ordered by value.
        Array.Sort([paramArray], StringComparer.Ordinal)
        normalizedParameters = String.Join("&", [paramArray])

        normalizedUrl = GetNormalizedUrl(url)

        Dim sb As New StringBuilder()
        sb.Append(httpMethod.ToUpper(CultureInfo.InvariantCulture))
        sb.Append("&")
        sb.Append(UrlEncode(normalizedUrl))
        sb.Append("&")
        sb.Append(UrlEncode(normalizedParameters))

        Return sb.ToString()
    End Function

    Private Shared Function GetNormalizedUrl(ByVal url As Uri) As String
        Dim normUrl As String = String.Format(CultureInfo.InvariantCulture, "{0}://{1}", url.Scheme, url.Host)
        If Not (url.Scheme = "http" AndAlso url.Port = 80) AndAlso Not (url.Scheme = "https" AndAlso url.Port = 443) Then
            normUrl += ":" & url.Port.ToString("G", CultureInfo.InvariantCulture)
        End If
        normUrl += url.AbsolutePath

        Return normUrl
    End Function

    Friend Shared Function GenerateTimeStamp() As String
        ' Default implementation of UNIX time of the current UTC time
        Dim ts As TimeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)
        ' Convert.ToInt64 rounds the fractional seconds to the nearest whole number instead of
        ' truncating them.
        Return Convert.ToInt64(ts.TotalSeconds).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Draws four random bytes as a UInt32 and takes it modulo 9876599, then adds 123400. Every
    ''' nonce therefore falls in the range 123400 to 9999998, a six- or seven-digit decimal string.
    ''' </summary>
    Friend Shared Function GenerateNonce() As String
        Dim buffer(3) As Byte
        _Random.GetBytes(buffer)
        Dim offset As Long = BitConverter.ToUInt32(buffer, 0) Mod (9999999L - 123400L)
        Return (123400L + offset).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
