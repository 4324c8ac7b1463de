' Applies auth to an HttpWebRequest or rewrites a URL by reference, each reporting success.
Imports System.Net

Friend Interface IAuthData

    Function SetRequestAuth(request As HttpWebRequest) As Boolean
    Function SetUrlAuth(ByRef url As String) As Boolean

End Interface
