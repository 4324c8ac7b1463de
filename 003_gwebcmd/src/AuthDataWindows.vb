' Stores a user name and password for Windows-style authentication and attaches them to outgoing
' web requests as a NetworkCredential. GetAuthData prompts the user, checks each entered pair with
' a HEAD request to the target URL, and creates an instance only once the server accepts the pair.
' Later callers use the IAuthData methods: SetRequestAuth supplies the credential, and SetUrlAuth
' leaves the URL as it is. The password is held only as a SecureString and is turned into text
' through WebAuthSecurity when it is serialized or when the credential is built.
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports System.Runtime.Serialization
Imports System.Security

''' <summary>
''' Authentication by user credentials.
''' Token is not available.
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Friend Class AuthDataWindows
    Implements IAuthData

    <DataMember()> _
    Friend Property UserName As String

    ''' <summary>
    ''' Backing store for both password properties: PasswordEncrypted reads and writes it in
    ''' protected text form for serialization, and Password converts it to and from plain text.
    ''' </summary>
    Private _PasswordEncrypted As SecureString
    <DataMember()> _
    Friend Property PasswordEncrypted As String
        Get
            Return WebAuthSecurity.Protect(_PasswordEncrypted)
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, _PasswordEncrypted)
        End Set
    End Property

    Private Property Password As String
        Get
            Return WebAuthSecurity.SecureStringToString(_PasswordEncrypted)
        End Get
        Set(value As String)
            _PasswordEncrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property

    ''' <summary>
    ''' Built on the first SetRequestAuth call and reused for every later request, so later changes
    ''' to UserName or Password do not reach requests.
    ''' </summary>
    Private Credential As NetworkCredential

    ''' <summary>
    ''' Private constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Set url authentication data.
    ''' </summary>
    ''' <param name="url">URL to send request.</param>
    ''' <remarks></remarks>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        ' Credentials never travel in the URL, so the URL is left unchanged and True lets the
        ' caller continue.
        Return True
    End Function

    ''' <summary>
    ''' Set request authentication data.
    ''' </summary>
    ''' <param name="request">Web request.</param>
    ''' <remarks></remarks>
    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth

        If Credential Is Nothing Then
            Credential = New System.Net.NetworkCredential(Me.UserName, Me.Password, CStr(Nothing))
        End If

        request.Credentials = CredentialCache.DefaultCredentials
        request.Credentials = Credential

        Return True
    End Function

    ''' <summary>
    ''' Get authentication data by user credentials.
    ''' </summary>
    ''' <param name="url">URL</param>
    ''' <param name="authData">Return authentication data object.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetAuthData(ByVal url As String, ByRef authData As IAuthData) As Boolean

        Dim loginName As String = String.Empty
        Dim loginPassword As String = String.Empty

        Dim header As String
        With New Uri(url)
            header = .GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped) & "/" & vbNewLine & _
                .GetComponents(UriComponents.Path, UriFormat.Unescaped)
        End With

        ' The user gets at most three prompts. Cancel stops at once, and three rejected pairs also
        ' return False, leaving authData unassigned.
        For i As Integer = 3 To 1 Step -1
            If CredentialsUI.PromptForPassword(header, loginName, loginPassword) = MsgBoxResult.Cancel Then Return False

            If TestCredentials(url, loginName, loginPassword) Then
                authData = New AuthDataWindows With {.UserName = loginName, .Password = loginPassword}
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Test access by user credentials.
    ''' </summary>
    ''' <param name="url">Access URL</param>
    ''' <param name="loginPassword">Access password</param>
    ''' <param name="loginName">Access user name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function TestCredentials(ByVal url As String, ByVal loginName As String, ByVal loginPassword As String) As Boolean
        Dim request As HttpWebRequest = HttpWebRequest.Create(url)
        ' A HEAD request without redirects reads only the status code, so a 302 reply is judged
        ' itself rather than followed.
        request.Method = "HEAD"
        request.AllowAutoRedirect = False
        request.Credentials = CredentialCache.DefaultCredentials
        request.Credentials = New NetworkCredential(loginName, loginPassword, CStr(Nothing))

        Dim response As HttpWebResponse

        Try
            response = request.GetResponse()
        Catch ex As WebException
            ' Protocol errors such as 401 still carry a response whose status is judged below,
            ' while any other failure, such as a timeout, propagates to the caller.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = ex.Response
            Else
                Throw
            End If
        End Try

        Select Case response.StatusCode
            ' 405 and 501 count as success because they show the server refused the HEAD method
            ' rather than the credentials.
            Case HttpStatusCode.OK, HttpStatusCode.Found, HttpStatusCode.MethodNotAllowed, HttpStatusCode.NotImplemented
                Return True
            Case HttpStatusCode.Unauthorized
            Case Else
        End Select
        ' 401 and every status not listed above end here, so GetAuthData prompts again.
        Return False
    End Function

End Class
