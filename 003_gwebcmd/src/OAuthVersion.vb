''' <summary>
''' Lists OAuth protocol versions: None, the zero default, then V1 or V2.
''' </summary>
Public Enum OAuthVersion
    None
    V1
    V2
End Enum
