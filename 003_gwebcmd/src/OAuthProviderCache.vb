Imports System.Security

''' <summary>
''' OAuth provider cache.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class OAuthProviderCache
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Process-wide registry. Keys ignore case, so "google" finds "Google", and names come back
    ''' sorted.
    ''' </summary>
    Private Shared AuthProviderCache As New SortedDictionary(Of String, OAuthProvider)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Add OAuth authentication provider.
    ''' </summary>
    ''' <param name="provider">OAuth provider.</param>
    ''' <remarks></remarks>
    Friend Shared Sub AddOAuthProvider(ByVal provider As OAuthProvider)
        ' The indexer replaces an entry with the same name (ignoring case) instead of adding a
        ' duplicate. A Nothing name throws ArgumentNullException.
        AuthProviderCache(provider.ProviderName) = provider
    End Sub

    ''' <summary>
    ''' Add OAuth authentication provider.
    ''' </summary>
    ''' <param name="version">OAuth version.</param>
    ''' <param name="clientId">The Client ID assigned to the application.</param>
    ''' <param name="clientSecret">The Client Secret assigned to the application.</param>
    ''' <param name="redirectUrl">Live Connect dynamically redirects to this redirect URI, which is required in the authorization code request.</param>
    ''' <param name="requestUrl">Request token url (oauth_token).</param>
    ''' <param name="authorizationUrl">The URL to open in a browser for the user to start the authorization process. (authorize, request_auth_url)</param>
    ''' <param name="accessUrl">Exchange authorization code or requests tokens (oauth_token, exchange code for a token).</param>
    ''' <param name="responseType">The type of response requested (RESPONSE_TYPE_CODE, RESPONSE_TYPE_TOKEN).</param>
    ''' <param name="domains">Allowed domains.</param>
    ''' <remarks></remarks>
    Friend Shared Sub AddOAuthProvider(ByVal providerName As String, ByVal version As OAuthVersion, ByVal isUserKey As Boolean, ByVal appName As String, ByVal clientId As String, ByVal clientSecret As SecureString, _
        ByVal redirectUrl As String, ByVal requestUrl As String, ByVal authorizationUrl As String, ByVal accessUrl As String, ByVal responseType As OAuthResponseType, ByVal domains() As String)

        ' Empty names are dropped silently, since they could not serve as a lookup key.
        If String.IsNullOrEmpty(providerName) Then Return

        Dim provider As OAuthProvider = New OAuthProvider(providerName, version, isUserKey, appName, clientId, clientSecret, redirectUrl, requestUrl, authorizationUrl, accessUrl, responseType, domains)
        AddOAuthProvider(provider)
    End Sub

    ''' <summary>
    ''' Returns all OAuth authentication provider cache.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetOAuthProviders() As IEnumerable(Of OAuthProvider)
        ' A live view. Adding a provider while callers enumerate it throws
        ' InvalidOperationException.
        Return AuthProviderCache.Values
    End Function

    ''' <summary>
    ''' Returns OAuth authentication provider names.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetOAuthProviderNames() As String()
        ' Returns a snapshot copy, so later additions do not change the returned array.
        Return AuthProviderCache.Keys.ToArray()
    End Function

    ''' <summary>
    ''' Returns OAuth authentication provider.
    ''' </summary>
    ''' <param name="providerName">Provider name.</param>
    ''' <returns>OAuth provider</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetAuthProvider(ByVal providerName As String) As OAuthProvider
        Dim provider As OAuthProvider = Nothing

        ' Nothing or empty input returns Nothing instead of letting TryGetValue throw.
        If String.IsNullOrEmpty(providerName) Then Return Nothing
        If AuthProviderCache.TryGetValue(providerName, provider) Then Return provider

        Return Nothing
    End Function
End Class
