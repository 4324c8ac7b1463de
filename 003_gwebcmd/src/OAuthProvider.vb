Imports System.Runtime.Serialization
Imports System.Security

''' <summary>
''' OAuth provider data.
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Public Class OAuthProvider

    ''' <summary>
    ''' Create empty OAuth provider data object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create OAuth provider data object.
    ''' </summary>
    ''' <param name="providerName">Provider name.</param>
    ''' <param name="version">OAuth version.</param>
    ''' <param name="isUserKey">Is user defined key.</param>
    ''' <param name="clientId">The Client ID assigned to the application.</param>
    ''' <param name="clientSecret">The Client Secret assigned to the application.</param>
    ''' <param name="redirectUrl">Live Connect dynamically redirects to this redirect URI, which is required in the authorization code request.</param>
    ''' <param name="requestUrl">Request token url (oauth_token).</param>
    ''' <param name="authorizationUrl">The URL to open in a browser for the user to start the authorization process. (authorize, request_auth_url)</param>
    ''' <param name="accessUrl">Exchange authorization code or requests tokens (oauth_token, exchange code for a token).</param>
    ''' <param name="responseType">The type of response requested (RESPONSE_TYPE_CODE, RESPONSE_TYPE_TOKEN).</param>
    ''' <param name="domains">Allowed domains.</param>
    ''' <remarks></remarks>
    Sub New(ByVal providerName As String, ByVal version As OAuthVersion, ByVal isUserKey As Boolean, ByVal appName As String, ByVal clientId As String, ByVal clientSecret As SecureString, _
        ByVal redirectUrl As String, ByVal requestUrl As String, ByVal authorizationUrl As String, ByVal accessUrl As String, ByVal responseType As OAuthResponseType, ByVal domains() As String)

        ' IsUserKey goes first because the ClientSecret setter uses it to choose which secret
        ' field to fill.
        Me.IsUserKey = isUserKey
        Me.ProviderName = providerName
        Me.Version = version
        Me.AppName = appName
        Me.ClientId = clientId
        Me.ClientSecret = clientSecret
        Me.RedirectUrl = redirectUrl
        Me.RequestUrl = requestUrl
        Me.AuthorizationUrl = authorizationUrl
        ' Comes after AuthorizationUrl, so it only classifies providers whose authorization
        ' URL left the type Unknown.
        Me.AccessUrl = accessUrl
        Me.ResponseType = responseType
        Me.Domains = domains
        ' Reset last, because the setters above mark the object as changed.
        Me.HasChanges = False
    End Sub

    ''' <summary>
    ''' OAuth provider data was modified.
    ''' </summary>
    Public Property HasChanges As Boolean = False

    Private _ProviderName As String
    ''' <summary>
    ''' Provider name.
    ''' </summary>
    <DataMember()> _
    Public Property ProviderName As String
        Get
            Return _ProviderName
        End Get
        Private Set(value As String)
            _ProviderName = value
        End Set
    End Property

    Private _Version As OAuthVersion
    ''' <summary>
    ''' OAuth version.
    ''' </summary>
    <DataMember()> _
    Public Property Version As OAuthVersion
        Get
            Return _Version
        End Get
        Private Set(value As OAuthVersion)
            _Version = value
        End Set
    End Property

    Private _AppName As String
    ''' <summary>
    ''' OAuth application name.
    ''' </summary>
    <DataMember()> _
    Public Property AppName As String
        Get
            Return _AppName
        End Get
        Private Set(value As String)
            _AppName = value
            ' Unlike ClientId, this setter marks a change even when the value is unchanged.
            HasChanges = True
        End Set
    End Property

    Private _ClientId As String
    ''' <summary>
    ''' OAuth client identifier.
    ''' </summary>
    <DataMember()> _
    Public Property ClientId As String
        Get
            Return _ClientId
        End Get
        Set(value As String)
            ' Only a real change sets HasChanges.
            If Not String.Equals(_ClientId, value) Then
                _ClientId = value
                HasChanges = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Application Secret Key insecurely encoded.
    ''' </summary>
    <DataMember()> _
    Public Property ClientSecretEncrypted As String
        Get
            Return _ClientSecretEncrypted
        End Get
        Set(value As String)
            ' Deserialization sets members in alphabetical order, so this runs before
            ' IsUserKey is read and decrypts into _ClientSecret.
            If Not String.Equals(_ClientSecretEncrypted, value) Then
                _ClientSecretEncrypted = value
                ' Text that cannot be decrypted is discarded and replaced with Nothing, yet
                ' HasChanges is still set.
                If Not DecryptClientSecret() Then
                    _ClientSecretEncrypted = Nothing
                End If
                HasChanges = True
            End If
        End Set
    End Property


    <DataMember()> _
    Public Property UserClientSecretEncrypted As String
        Get
            Return _UserClientSecretEncrypted
        End Get
        Set(value As String)
            ' This is set after IsUserKey in alphabetical deserialization order, so
            ' DecryptClientSecret already takes the user-key branch.
            If Not String.Equals(_UserClientSecretEncrypted, value) Then
                _UserClientSecretEncrypted = value
                If Not DecryptClientSecret() Then
                    _UserClientSecretEncrypted = Nothing
                End If
                HasChanges = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' OAuth client secret (encrypted value).
    ''' </summary>
    Friend Property ClientSecret As SecureString

        Get
            ' The active secret depends on IsUserKey at read time. Changing IsUserKey switches
            ' secrets without re-encrypting anything.
            Return If(IsUserKey, _UserClientSecret, _ClientSecret)
        End Get
        Private Set(value As SecureString)
            If IsUserKey Then
                _UserClientSecret = value
            Else
                _ClientSecret = value
            End If

            ' Keeps the persisted form in step. The encrypted-property setters then decrypt it
            ' back, round-tripping the value.
            EncryptClientSecret()
            HasChanges = True
        End Set
    End Property

    ''' <summary>
    ''' OAuth client secret (unencrypted value).
    ''' </summary>
    Public Property UserClientSecretDecrypted As String
        Get
            Return WebAuthSecurity.SecureStringToString(_UserClientSecret)
        End Get
        Set(value As String)
            ' Switches to user-key mode before assigning, so the value lands in
            ' _UserClientSecret.
            IsUserKey = True
            ClientSecret = WebAuthSecurity.StringToSecureString(value)
            HasChanges = True
        End Set
    End Property

    Private _RedirectUrl As String
    ''' <summary>
    ''' The app's redirect URI. Live Connect dynamically redirects to this redirect URI, which is required in the authorization code request.
    ''' </summary>
    <DataMember()> _
    Public Property RedirectUrl As String
        Get
            Return _RedirectUrl
        End Get
        Set(value As String)
            _RedirectUrl = value
            HasChanges = True
        End Set
    End Property

    Private _RequestUrl As String
    ''' <summary>
    ''' Request token url (oauth_token).
    ''' Microsoft live connect always build own authorization url.
    ''' </summary>
    <DataMember()> _
    Public Property RequestUrl As String
        Get
            Return _RequestUrl
        End Get
        Private Set(value As String)
            _RequestUrl = value
            ' Only refines a type that is still Unknown.
            If ProviderType = OAuthProviderType.Unknown Then
                If String.IsNullOrEmpty(value) Then Return
                If value.StartsWith("https://api.login.yahoo.com/oauth/v2/get_token", StringComparison.OrdinalIgnoreCase) Then
                    ProviderType = OAuthProviderType.Yahoo
                End If
            End If
        End Set
    End Property

    Private _AuthorizationUrl As String
    ''' <summary>
    ''' The URL to open in a browser for the user to start the authorization process. (authorize, request_auth_url)
    ''' </summary>
    <DataMember()> _
    Public Property AuthorizationUrl As String
        Get
            Return _AuthorizationUrl
        End Get
        Private Set(value As String)
            _AuthorizationUrl = value
            ' Assigns ProviderType outright by case-insensitive prefix, replacing any type set
            ' earlier by RequestUrl or AccessUrl.
            If String.IsNullOrEmpty(value) Then
                ProviderType = OAuthProviderType.Unknown
            ElseIf value.StartsWith("https://accounts.google.com/o/oauth2/auth", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Google
            ElseIf value.StartsWith("https://login.live.com/oauth20_authorize.srf", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.WindowsLive
            ElseIf value.StartsWith("https://datamarket.azure.com/embedded/consent", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.WindowsAzureMarketplace
            ElseIf value.StartsWith("http://www.facebook.com/dialog/oauth", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Facebook
            ElseIf value.StartsWith("https://www.linkedin.com/uas/oauth/authorize", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.LinkedIn
            ElseIf value.StartsWith("https://api.twitter.com/oauth/authorize", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Twitter
            ElseIf value.StartsWith("https://api.login.yahoo.com/oauth/v2/request_auth", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Yahoo
            Else
                ProviderType = OAuthProviderType.Unknown
            End If
        End Set
    End Property

    Private _AccessUrl As String
    ''' <summary>
    ''' Exchange authorization code or requests tokens (oauth_token, exchange code for a token).
    ''' </summary>
    <DataMember()> _
    Public Property AccessUrl As String
        Get
            Return _AccessUrl
        End Get
        Private Set(value As String)
            _AccessUrl = value
            ' Only refines a type that is still Unknown, as in RequestUrl.
            If ProviderType = OAuthProviderType.Unknown Then
                If String.IsNullOrEmpty(value) Then Return
                If value.StartsWith("https://datamarket.accesscontrol.windows.net/v2/OAuth2-13", StringComparison.OrdinalIgnoreCase) Then
                    ProviderType = OAuthProviderType.WindowsAzureMarketplace
                End If
            End If
        End Set
    End Property

    Private _ResponseType As OAuthResponseType
    ''' <summary>
    ''' The type of response to be returned. (code, token)
    ''' </summary>
    <DataMember()> _
    Public Property ResponseType As OAuthResponseType
        Get
            Return _ResponseType
        End Get
        Private Set(value As OAuthResponseType)
            _ResponseType = value
        End Set
    End Property

    Private _ProviderType As OAuthProviderType
    ''' <summary>
    ''' OAuth provider type.
    ''' </summary>
    Public Property ProviderType As OAuthProviderType
        Get
            Return _ProviderType
        End Get
        Private Set(value As OAuthProviderType)
            _ProviderType = value
        End Set
    End Property

    ''' <summary>
    ''' Scope is not supported for OAuth1.
    ''' </summary>
    Public ReadOnly Property IsScopeSupported As Boolean
        Get
            ' Scope is sent only for OAuth 2.0 providers.
            Return Version = OAuthVersion.V2
        End Get
    End Property

    ''' <summary>
    ''' Allowed domains. 
    ''' Used on the DomainManagement page for show active synchronization accounts.
    ''' </summary>
    <DataMember()> _
    Public Property Domains As String()

    ''' <summary>
    ''' Is user defined key.
    ''' </summary>
    <DataMember()> _
    Public Property IsUserKey As Boolean = False

    Private _UserClientSecret As SecureString
    Private _ClientSecret As System.Security.SecureString
    Private _ClientSecretEncrypted As String
    Private _UserClientSecretEncrypted As String

    ''' <summary>
    ''' Encrypt client secret.
    ''' </summary>
    Private Sub EncryptClientSecret()
        ' User keys use Protect/Unprotect and the built-in key uses Encrypt/Decrypt.
        ' DecryptClientSecret reads each value back with the same pair.
        If IsUserKey Then
            UserClientSecretEncrypted = WebAuthSecurity.Protect(_UserClientSecret)
            Return
        End If
        ClientSecretEncrypted = WebAuthSecurity.Encrypt(_ClientSecret)
    End Sub

    ''' <summary>
    ''' Decrypt client secret.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DecryptClientSecret() As Boolean
        ' Reads IsUserKey at call time, so the result depends on whether IsUserKey was already
        ' set.
        If IsUserKey Then
            Return WebAuthSecurity.Unprotect(UserClientSecretEncrypted, _UserClientSecret)
        End If

        If Not WebAuthSecurity.Decrypt(ClientSecretEncrypted, _ClientSecret) Then
            Return False
        End If
        Return True
    End Function


End Class
