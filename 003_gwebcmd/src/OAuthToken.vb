Imports System.Runtime.Serialization
#Region "OAuthToken"
''' <summary>OAuth 2 token information</summary>
<DataContract> Friend Class OAuthToken
    ''' <summary>The access token issued by the authorization server.</summary>
    <DataMember> Friend Property access_token As String
    ''' <summary>The type of the token issued as described in Section 7.1.  Value is case insensitive.</summary>
    <DataMember> Friend Property token_type As String
    ''' <summary>The lifetime in seconds of the access token.  For
    ''' example, the value "3600" denotes that the access token will
    ''' expire in one hour from the time the response was generated.
    '''  If omitted, the authorization server SHOULD provide the
    ''' expiration time via other means or document the default value.</summary>
    <DataMember> Friend Property expires_in As String
    ''' <summary>
    ''' Alias for expires_in, so a payload using either name fills the same value. Serializing
    ''' writes it under both names.
    ''' </summary>
    <DataMember> Friend Property expires As String
        Get
            Return expires_in
        End Get
        Set(value As String)
            expires_in = value
        End Set
    End Property
    ''' <summary>The refresh token, which can be used to obtain new
    ''' access tokens using the same authorization grant as described
    ''' in Section 6.</summary>
    <DataMember> Friend Property refresh_token As String
    ''' <summary>The scope of the access token as described by Section 3.3.</summary>
    <DataMember> Friend Property scope As String
    ''' <summary>
    ''' Not a DataMember, so it is not restored when the token is deserialized.
    ''' </summary>
    Friend Property valid_to As DateTime

End Class
#End Region ' OAuthToken
