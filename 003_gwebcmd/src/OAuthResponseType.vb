''' <summary>
''' Lists OAuth response kinds: None, the zero default, then Code or Token.
''' </summary>
Public Enum OAuthResponseType
    None
    Code
    Token
End Enum
