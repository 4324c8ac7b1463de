''' <summary>
''' Lists known OAuth providers, with Unknown as the zero default value.
''' </summary>
Public Enum OAuthProviderType
    Unknown
    Google
    WindowsLive
    WindowsAzureMarketplace
    Facebook
    LinkedIn
    Twitter
    Yahoo
End Enum
