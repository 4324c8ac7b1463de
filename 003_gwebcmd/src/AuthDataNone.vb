Imports System.Net
Imports System.Runtime.Serialization

''' <summary>
''' No sign-in, or none yet. A ProviderName tells the next request which provider to sign in
''' with; Tested and TestedRoot record that the service answered without credentials.
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Friend Class AuthDataNone
    Implements IAuthData

    ''' <summary>
    ''' Provider to sign in with on the next request (Nothing: none chosen).
    ''' </summary>
    <DataMember()> _
    Friend Property ProviderName As String

    ''' <summary>
    ''' Scope asked of that provider.
    ''' </summary>
    <DataMember()> _
    Friend Property scope As String

    ''' <summary>
    ''' The URL itself answered 200 without credentials.
    ''' </summary>
    <DataMember()> _
    Friend Property Tested As Boolean

    ''' <summary>
    ''' The service root answered 200 without credentials.
    ''' </summary>
    <DataMember()> _
    Friend Property TestedRoot As Boolean

    ''' <summary>
    ''' Nothing to add to the url.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        Return True
    End Function

    ''' <summary>
    ''' Nothing to add to the request.
    ''' </summary>
    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        Return True
    End Function

End Class
