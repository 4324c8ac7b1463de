Imports System.Net
Imports System.Security.Cryptography

Public NotInheritable Class WebAuthClient

    ''/ OAuth Providers

    Private Shared _HasOAuthProviderChanges As Boolean = False

    ''' <summary>
    ''' The private constructor means no instance is ever created. Every member is shared and hands
    ''' its work to the provider cache, the discoverer, the URL caches, storage or the request
    ''' pipeline.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Registers the provider in the provider cache and passes its domains to the discoverer, so
    ''' later discovery for URLs in those domains can find this provider. A Nothing provider is
    ''' ignored.
    ''' </summary>
    Public Shared Sub AddOAuthProvider(ByVal provider As OAuthProvider)
        If provider Is Nothing Then Exit Sub
        OAuthProviderCache.AddOAuthProvider(provider)
        Discoverer.AddOAuthProviderDomains(provider.ProviderName, provider.Domains)
    End Sub

    ''' <summary>
    ''' Does the same registration as the object overload, built from separate settings. An empty or
    ''' Nothing provider name makes the call a no-op, so neither the cache nor the discoverer sees
    ''' it.
    ''' </summary>
    Public Shared Sub AddOAuthProvider(ByVal providerName As String, ByVal version As OAuthVersion, ByVal isUserKey As Boolean, ByVal appName As String, ByVal clientId As String, ByVal clientSecret As System.Security.SecureString, ByVal redirectUrl As String, ByVal requestUrl As String, ByVal authorizationUrl As String, ByVal accessUrl As String, ByVal responseType As OAuthResponseType, ByVal domains As String())
        If String.IsNullOrEmpty(providerName) Then Exit Sub
        OAuthProviderCache.AddOAuthProvider(providerName, version, isUserKey, appName, clientId, clientSecret, redirectUrl, requestUrl, authorizationUrl, accessUrl, responseType, domains)
        Discoverer.AddOAuthProviderDomains(providerName, domains)
    End Sub

    Public Shared Function GetOAuthProviders() As IEnumerable(Of OAuthProvider)
        Return OAuthProviderCache.GetOAuthProviders()
    End Function

    Public Shared Function GetOAuthProviderNames() As String()
        Return OAuthProviderCache.GetOAuthProviderNames()
    End Function

    Public Shared Sub LoadOAuthProvidersFromJsonFile(ByVal fileName As String)
        ' A missing file is not an error: the call returns and the registered providers stay as
        ' they are.
        If Not IO.File.Exists(fileName) Then Exit Sub
        Dim jsonData = IO.File.ReadAllText(fileName)
        LoadOAuthProvidersFromJson(jsonData)
    End Sub

    Public Shared Sub LoadOAuthProvidersFromJson(ByVal jsonData As String)
        ' The text must hold an array of providers. Text without a brace, malformed JSON or a
        ' serialization error gives Nothing, and then nothing is loaded.
        Dim providers = CType(WebAuthSerializerJson.ReadObject(jsonData, GetType(OAuthProvider())), OAuthProvider())
        If providers Is Nothing Then Exit Sub
        For Each provider In providers
            ' Only providers that are user-keyed or carry an encrypted client secret are
            ' registered; the rest are skipped. Each one's change flag is cleared first, so
            ' loading by itself does not count as an unsaved change.
            If provider.IsUserKey OrElse Not String.IsNullOrEmpty(provider.ClientSecretEncrypted) Then
                provider.HasChanges = False
                AddOAuthProvider(provider)
            End If
        Next
    End Sub

    Public Shared Function SaveOAuthProvidersToJson(ByVal userOnly As Boolean) As String
        ' With userOnly set, only user-keyed providers that have a client id are written.
        ' Otherwise every cached provider is serialized.
        If userOnly Then
            Return WebAuthSerializerJson.WriteObject((From p In OAuthProviderCache.GetOAuthProviders Where p.IsUserKey AndAlso Not String.IsNullOrEmpty(p.ClientId)).ToArray)
        Else
            Return WebAuthSerializerJson.WriteObject(OAuthProviderCache.GetOAuthProviders.ToArray)
        End If
    End Function

    Public Shared Sub SaveOAuthProvidersToJsonFile(ByVal fileName As String, ByVal userOnly As Boolean)
        Dim jsonData = SaveOAuthProvidersToJson(userOnly)
        IO.File.WriteAllText(fileName, jsonData)
        ' Writing the file marks everything as saved. Through the property setter this also clears
        ' each provider's own change flag.
        HasOAuthProviderChanges = False
    End Sub

    ''/ Changes

    Public Shared Property HasOAuthProviderChanges() As Boolean
        Get
            ' Returns True as soon as any provider is dirty, and otherwise falls back to the
            ' class-level flag. So setting the property to True stays visible even when no
            ' provider changed.
            For Each provider In OAuthProviderCache.GetOAuthProviders()
                If provider.HasChanges Then Return True
            Next
            Return _HasOAuthProviderChanges
        End Get
        Set(ByVal value As Boolean)
            ' Only clearing cascades. False resets every provider's flag, while True only sets the
            ' class-level flag and leaves providers untouched.
            If value = False Then
                For Each provider In OAuthProviderCache.GetOAuthProviders()
                    If provider.HasChanges Then provider.HasChanges = False
                Next
            End If
            _HasOAuthProviderChanges = value
        End Set
    End Property

    ''/ Auth Data

    Public Shared Sub SaveAuthDataToFile(ByVal fileName As String)
        WebAuthStorage.SaveAuthData(fileName)
    End Sub

    Public Shared Sub LoadAuthDataFromFile(ByVal fileName As String)
        WebAuthStorage.LoadAuthData(fileName)
    End Sub

    ''/ User Commands

    Public Shared Function GetServiceUrl(ByVal url As String) As String
        Return UrlCache.GetServiceUrl(url)
    End Function

    Public Shared Function DiscoverServiceUrl(ByVal url As String) As String
        Return Discoverer.DiscoverServiceUrl(url)
    End Function

    Public Shared Function DiscoverOAuthProviders(ByVal url As String) As String()
        Return Discoverer.DiscoverOAuthProviders(url)
    End Function

    Public Shared Function DiscoverScopes(ByVal serviceUrl As String, ByVal providerName As String, ByRef scopeRequired As Boolean) As String()
        ' scopeRequired is an output that the discoverer fills alongside the returned scope list.
        Return Discoverer.DiscoverScopes(serviceUrl, providerName, scopeRequired)
    End Function

    Public Shared Function DiscoverHasMetadata(ByVal serviceUrl As String, ByVal useAuthData As Boolean) As Boolean
        Return Discoverer.DiscoverHasMetadata(serviceUrl, useAuthData)
    End Function

    Public Shared Function GetUrlResponseText(ByVal url As String, ByVal accept As String, ByVal userAgent As String, ByVal timeout As Integer, ByRef responseText As String, ByVal useAuthData As Boolean) As Integer
        Return Discoverer.GetUrlResponseText(url, accept, userAgent, timeout, responseText, useAuthData)
    End Function

    Public Shared Sub AddServiceUrl(ByVal serviceUrl As String, ByVal providerName As String, ByVal scope As String)
        ServiceUrlCache.AddServiceUrl(serviceUrl, providerName, scope)
    End Sub

    Public Shared Function GetServiceAuthData(ByVal serviceUrl As String) As String
        Return ServiceUrlCache.GetServiceAuthData(serviceUrl)
    End Function

    Public Shared Function GetServiceAuthScope(ByVal serviceUrl As String) As String
        Return ServiceUrlCache.GetServiceAuthScope(serviceUrl)
    End Function

    Public Shared Sub SetServiceAuthData(ByVal serviceUrl As String, ByVal authData As String, ByVal overwrite As Boolean)
        ServiceUrlCache.SetServiceAuthData(serviceUrl, authData, overwrite)
    End Sub

    Public Shared Sub ClearServiceAuthData(ByVal serviceUrl As String)
        ServiceUrlCache.ClearServiceAuthData(serviceUrl)
    End Sub

    Public Shared Function GetServiceUrls() As String()
        Return ServiceUrlCache.GetServiceUrls()
    End Function

    ''/ Request Pipeline

    Public Shared Function SetUrlAuth(ByRef url As String) As Boolean
        ' The URL is taken by reference and passed on that way, so the caller sees any change the
        ' pipeline makes to it.
        Return WebAuthRequest.SetUrlAuth(url)
    End Function

    Public Shared Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean
        ' Returns False when auth data cannot be resolved or applied. It returns True when the
        ' request is Nothing or when no auth data has to be applied.
        Return WebAuthRequest.SetRequestAuth(request)
    End Function

End Class
