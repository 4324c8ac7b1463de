''' <summary>
''' Turns an auth string into an IAuthData object and writes an object back to a string.
''' </summary>
Interface IWebAuthSerializer

    Function ReadObject(authData As String) As IAuthData
    Function WriteObject(authObject As Object) As String

End Interface
