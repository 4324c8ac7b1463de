Imports System.Net

Friend NotInheritable Class WebAuthRequest

    ''' <summary>
    ''' Holds the last URL this class probed. A repeat lookup for the same URL skips the probe.
    ''' SetUrlAuth clears it first, so only SetRequestAuth benefits from the skip across calls.
    ''' </summary>
    Private Shared LastUrl As String

    Private Sub New()
    End Sub

    Friend Shared Function SetUrlAuth(ByRef url As String) As Boolean
        ' An empty URL needs no auth and counts as success.
        If String.IsNullOrEmpty(url) Then Return True
        Dim authData As IAuthData = Nothing
        LastUrl = Nothing
        If Not GetRequestAuth(url, authData) Then Return False
        ' No auth data means nothing has to be applied, which is still success.
        If authData Is Nothing Then Return True
        If Not authData.SetUrlAuth(url) Then Return False
        Return True
    End Function

    Friend Shared Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean
        ' A Nothing request counts as success, like an empty URL in SetUrlAuth.
        If request Is Nothing Then Return True
        Dim requestUri As Uri = request.RequestUri
        Dim authData As IAuthData = Nothing
        If Not GetRequestAuth(requestUri.ToString, authData) Then Return False
        If authData Is Nothing Then Return True
        If Not authData.SetRequestAuth(request) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Resolves or creates auth data for the URL. Cached data for the service is reused; otherwise
    ''' the URL is probed without credentials and the status code picks the scheme. Any data found
    ''' is stored for the service. Returns False for an invalid URL or when a scheme's GetAuthData
    ''' fails.
    ''' </summary>
    Private Shared Function GetRequestAuth(ByVal url As String, ByRef authData As IAuthData) As Boolean
        If Not UrlUtils.IsValidUrl(url) Then Return False
        Dim serviceUrl As String = UrlCache.GetServiceUrl(url)
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim location As String = Nothing
        If String.IsNullOrEmpty(serviceUrl) Then
            ' For an unknown service, the service URL is derived from the URL itself and the code
            ' goes straight on to probing.
            serviceUrl = UrlUtils.GetServiceUrl(url)
        Else
            If ServiceUrlCache.GetAuthData(serviceUrl, authData) Then
                ' Real credentials already cached are returned as they are. Only an AuthDataNone
                ' entry needs the checks below.
                If Not TypeOf authData Is AuthDataNone Then
                    Return True
                End If
                Dim noneAuth = DirectCast(authData, AuthDataNone)
                ' A provider name on AuthDataNone means OAuth is known to be needed. The probe is
                ' then skipped and the case is handled as a 401 straight away.
                If Not String.IsNullOrEmpty(noneAuth.ProviderName) Then
                    statusCode = HttpStatusCode.Unauthorized
                ElseIf noneAuth.Tested Then
                    Return True
                ElseIf noneAuth.TestedRoot AndAlso UrlUtils.CanHasNoCredentials(url, serviceUrl) Then
                    Return True
                End If
                noneAuth = Nothing
            End If
        End If
        ' For the same URL as the last probe, whatever is cached is returned without probing
        ' again.
        If String.Equals(url, LastUrl) Then Return True
        ' The probe runs only when no 401 was implied above. location is filled only for a 302.
        If statusCode = HttpStatusCode.OK Then TouchUrl(New Uri(url), statusCode, location)
        LastUrl = url
        Select Case statusCode
            Case HttpStatusCode.OK
                If authData Is Nothing Then authData = New AuthDataNone
                ' An OK reply without credentials records that the service answered. Tested is
                ' also set when UrlUtils.CanHasNoCredentials is False for this URL.
                DirectCast(authData, AuthDataNone).TestedRoot = True
                If Not UrlUtils.CanHasNoCredentials(url, serviceUrl) Then
                    DirectCast(authData, AuthDataNone).Tested = True
                End If
            Case HttpStatusCode.Found
                ' A 302 redirect is handled as a forms login, using the Location header captured
                ' by the probe.
                If Not AuthDataForms.GetAuthData(serviceUrl, location, authData) Then Return False
            Case HttpStatusCode.Unauthorized, HttpStatusCode.BadRequest, HttpStatusCode.MethodNotAllowed
                Dim providerName, scope As String
                providerName = Nothing
                scope = Nothing
                ' With nothing cached, a provider and a scope are picked only when discovery
                ' returns exactly one of each. With several, both stay Nothing.
                If authData Is Nothing Then
                    Dim providerNames = Discoverer.DiscoverOAuthProviders(serviceUrl)
                    If providerNames.Length = 1 Then
                        providerName = providerNames(0)
                        Dim scopeRequired As Boolean
                        Dim scopes = Discoverer.DiscoverScopes(serviceUrl, providerName, scopeRequired)
                        If scopes IsNot Nothing AndAlso scopes.Length = 1 Then
                            scope = scopes(0)
                        End If
                    End If
                ElseIf TypeOf authData Is AuthDataNone Then
                    providerName = DirectCast(authData, AuthDataNone).ProviderName
                    scope = DirectCast(authData, AuthDataNone).scope
                ElseIf TypeOf authData Is AuthDataOAuth1 Then
                    providerName = DirectCast(authData, AuthDataOAuth1).ProviderName
                ElseIf TypeOf authData Is AuthDataOAuth2 Then
                    providerName = DirectCast(authData, AuthDataOAuth2).ProviderName
                    scope = DirectCast(authData, AuthDataOAuth2).scope
                End If
                Dim provider = OAuthProviderCache.GetAuthProvider(providerName)
                ' Without a known provider, Windows authentication is tried. Otherwise the
                ' provider's OAuth version chooses OAuth1 or OAuth2, and only OAuth2 receives the
                ' scope.
                If provider Is Nothing Then
                    If Not AuthDataWindows.GetAuthData(url, authData) Then Return False
                ElseIf provider.Version = OAuthVersion.V1 Then
                    If Not AuthDataOAuth1.GetAuthData(provider, authData) Then Return False
                ElseIf provider.Version = OAuthVersion.V2 Then
                    If Not AuthDataOAuth2.GetAuthData(serviceUrl, provider, scope, authData) Then Return False
                End If
        End Select
        ' Status codes not handled above, such as 404 or 500, create no auth data, and the call
        ' still returns True.
        If authData IsNot Nothing Then
            ServiceUrlCache.SetAuthData(serviceUrl, authData)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends one GET without credentials and without following redirects, so a 302 is reported
    ''' rather than followed. HTTP error statuses come back through statusCode; other web failures,
    ''' such as timeouts or name resolution errors, are rethrown to the caller.
    ''' </summary>
    Private Shared Sub TouchUrl(ByVal targetUri As Uri, ByRef statusCode As HttpStatusCode, ByRef location As String)
        Dim request As HttpWebRequest = WebRequest.Create(targetUri)
        request.Method = "GET"
        request.Accept = "application/atom+xml,application/json;odata=verbose,application/xml,text/html,text/plain"
        request.AllowAutoRedirect = False
        Dim response As HttpWebResponse = Nothing
        Try
            response = request.GetResponse
            statusCode = response.StatusCode
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = ex.Response
                statusCode = response.StatusCode
            Else
                Throw
            End If
        Finally
            ' This block also runs while an exception is being rethrown. The caller passes OK in,
            ' so no Location header is read in that case, and the header is taken before the
            ' response is closed.
            If statusCode = HttpStatusCode.Found Then
                location = response.Headers.Item("Location")
            End If
            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If

        End Try
    End Sub

End Class
