Imports System.Net
Imports System.Runtime.Serialization
Imports System.Security

''' <summary>
''' Sign-in by a login page (forms): the cookies the login set are sent with each request.
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Friend Class AuthDataForms
    Implements IAuthData

    Private _CookiesEncrypted As SecureString
    ''' <summary>
    ''' Cookies, serialized only in protected form.
    ''' </summary>
    <DataMember()> _
    Friend Property CookiesEncrypted As String
        Get
            Return WebAuthSecurity.Protect(_CookiesEncrypted)
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, _CookiesEncrypted)
        End Set
    End Property

    ''' <summary>
    ''' Cookie header value, "name=value; name2=value2". Not a DataMember.
    ''' </summary>
    Private Property Cookies As String
        Get
            Return WebAuthSecurity.SecureStringToString(_CookiesEncrypted)
        End Get
        Set(value As String)
            _CookiesEncrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property

    ''' <summary>
    ''' Cookies travel on the request, so the URL is never changed.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        Return True
    End Function

    ''' <summary>
    ''' Adds the cookies of the login.
    ''' </summary>
    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        request.Headers.Add(HttpRequestHeader.Cookie, Cookies)
        Return True
    End Function

    ''' <summary>
    ''' Opens the login page in FormAuthWebBrowser; the sign-in is done when the browser is sent
    ''' back to the service.
    ''' </summary>
    ''' <param name="serviceUrl">Service root.</param>
    ''' <param name="location">Login page the service redirected to.</param>
    ''' <param name="authData">Returns authentication data object.</param>
    ''' <returns>False on cancel or when the login set no cookie.</returns>
    Friend Shared Function GetAuthData(ByVal serviceUrl As String, ByVal location As String, ByRef authData As IAuthData) As Boolean
        Dim wbParameters As New AuthWebBrowserParameters
        wbParameters.ConsentUrl = New Uri(New Uri(serviceUrl), location).ToString()
        wbParameters.RedirectUrl = serviceUrl
        Using webBrowser As New FormAuthWebBrowser(wbParameters)
            If Not webBrowser.ShowDialogSuccessful() Then Return False
        End Using
        If String.IsNullOrEmpty(wbParameters.Cookies) Then Return False
        authData = New AuthDataForms With {.Cookies = wbParameters.Cookies}
        Return True
    End Function

End Class
