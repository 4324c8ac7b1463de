Imports SignInService

<CollectionDefinition("SignOn", DisableParallelization:=True)>
Public Class SignOnCollection
End Class

''' <summary>
''' WebToText signs on to the stand-in sign-in service (stubs/SignInService) by user and
''' password, OAuth 2 (client credentials, code, token), OAuth 1.0a and a forms login; the sign-in
''' is saved in UserAuthData.txt for the next run. Dialogs are answered by a timer on the test
''' thread; runs without dialogs use the built gwebcmd.exe.
''' </summary>
<Collection("SignOn")>
Public Class SignOnTests
    Inherits WorkFolderTests

    Private Shared Function StartService(Optional expiresIn As Integer = 3600) As SignInServer
        Dim service As New SignInServer(FreePort(), New Dictionary(Of String, String) From {{"alice", "pw1"}},
                                        New Dictionary(Of String, String) From {{"app1", "sec1"}}, expiresIn)
        service.Start()
        Return service
    End Function

    Private Shared Function FillCredentials(f As Form, password As String) As Boolean
        f.Controls("TextBoxUserName").Text = "alice"
        f.Controls("TextBoxPassword").Text = password
        CType(f.Controls("ButtonOK"), Button).PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub UserAndPassword_SignsOn_SecondRunUsesSavedSignIn()
        Dim service = StartService()
        Try
            Dim url = service.BaseUrl & "basic/items?n=2"
            Assert.Equal(0, RunWebToText(folder, url, Nothing, Function(f) FillCredentials(f, "pw1")))
            Assert.Contains("""SignedInAs"":""alice""", File.ReadAllText(Path.Combine(folder, "out.txt")))
            Dim saved = File.ReadAllText(Path.Combine(folder, "UserAuthData.txt"))
            Assert.Contains(service.BaseUrl & "basic/" & vbTab & "AuthDataWindows{", saved)
            Assert.DoesNotContain("pw1", saved)

            File.Delete(Path.Combine(folder, "out.txt"))
            Assert.Equal(0, Run(Nothing, "WebToText", url, "out.txt"))
            Assert.Contains("""SignedInAs"":""alice""", File.ReadAllText(Path.Combine(folder, "out.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WrongPassword_ThreeTries_ThenGivesUp()
        Dim service = StartService()
        Try
            Dim prompts = 0
            Dim output As String = Nothing
            Dim status = RunWebToText(folder, service.BaseUrl & "basic/items?n=2", output,
                                      Function(f)
                                          If Not f.Controls.ContainsKey("TextBoxUserName") Then
                                              f.DialogResult = DialogResult.Cancel ' the connection wizard that follows a failed fetch
                                              Return False
                                          End If
                                          prompts += 1
                                          Return FillCredentials(f, "wrong")
                                      End Function)
            Assert.Equal(3, prompts)
            Assert.Equal(401, status)
            Assert.Equal("items?n=2 - Unauthorized", output.Trim())
            Assert.False(File.Exists(Path.Combine(folder, "out.txt")))
            Assert.True(service.Refused >= 3)
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The provider file comes from the program's own save (SignInServer.SaveProviders); the
    ''' sign-in browser opens, follows the service's redirects and closes by itself.
    ''' </summary>
    <Theory>
    <InlineData("o2client", "AuthDataOAuth2{""ProviderName"":""Local-OAuth2-Client""")>
    <InlineData("o2code", "AuthDataOAuth2{""ProviderName"":""Local-OAuth2-Code""")>
    <InlineData("o2token", "AuthDataOAuth2{""ProviderName"":""Local-OAuth2-Token""")>
    <InlineData("o1", "AuthDataOAuth1{""ProviderName"":""Local-OAuth1""")>
    Public Sub OAuth_SignsOn(area As String, savedAs As String)
        Dim service = StartService()
        Try
            service.SaveProviders(Path.Combine(folder, "UserOAuthProviders.txt"), "app1", "sec1")
            ' The query also checks that a token in the URL is joined with "&", and that OAuth 1.0a
            ' signs its names in byte order (Zeta before alpha).
            Assert.Equal(0, Run(Nothing, "WebToText", service.BaseUrl & area & "/items?Zeta=1&alpha=2", "out.txt"))
            Dim data = File.ReadAllText(Path.Combine(folder, "out.txt"))
            For Each row In {"""Item"":""Zeta"",""Value"":""1""", """Item"":""alpha"",""Value"":""2"""}
                Assert.Contains("{""Path"":""/" & area & "/items""," & row & ",""SignedInAs"":""app1""}", data)
            Next
            Assert.Contains(savedAs, File.ReadAllText(Path.Combine(folder, "UserAuthData.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The login page is sent with its own "Sign in" button, shown by the browser control; a wrong
    ''' password brings the page back.
    ''' </summary>
    <Fact>
    Public Sub Forms_LogsInThroughBrowser_SendsCookie()
        Dim service = StartService()
        Try
            Dim tries = 0
            Dim status = RunWebToText(folder, service.BaseUrl & "forms/items?n=2", Nothing,
                                      Function(f)
                                          Dim fields = f.Controls.Find("user", True)
                                          If fields.Length = 0 Then Return False
                                          tries += 1
                                          fields(0).Text = "alice"
                                          f.Controls.Find("password", True)(0).Text = If(tries = 1, "wrong", "pw1")
                                          fields(0).Parent.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Sign in").PerformClick()
                                          Return tries = 2
                                      End Function)
            Assert.Equal(0, status)
            Assert.Equal(1, service.Refused)
            Assert.Contains("""SignedInAs"":""alice""", File.ReadAllText(Path.Combine(folder, "out.txt")))
            Assert.Contains("AuthDataForms{", File.ReadAllText(Path.Combine(folder, "UserAuthData.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A POST carries the sign-in (it was added after the body was written); an access token that
    ''' has run out is renewed by refresh_token.
    ''' </summary>
    <Fact>
    Public Sub PostAndExpiredToken_StillSignedIn()
        Dim service = StartService(expiresIn:=1)
        Try
            service.SaveProviders(Path.Combine(folder, "UserOAuthProviders.txt"), "app1", "sec1")
            Assert.Equal(0, Run(Nothing, "WebToText", service.BaseUrl & "o2code/items?n=2", "out.txt", "/PostData:a=1"))
            Assert.Contains("""SignedInAs"":""app1""", File.ReadAllText(Path.Combine(folder, "out.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

End Class
