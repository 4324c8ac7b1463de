Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports SignInService

<CollectionDefinition("SignOn", DisableParallelization:=True)>
Public Class SignOnCollection
End Class

''' <summary>
''' Issue 5: WebToText signs on to the stand-in sign-in service (stubs/SignInService) by user and
''' password, OAuth 2 (client credentials, code, token), OAuth 1.0a and a forms login; the sign-in
''' is saved in UserAuthData.txt for the next run. Dialogs are answered by a timer on the test
''' thread; runs without dialogs use the built gwebcmd.exe.
''' </summary>
<Collection("SignOn")>
Public Class SignOnTests

    Private Shared Function StartService(Optional expiresIn As Integer = 3600) As SignInServer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim service As New SignInServer(port, New Dictionary(Of String, String) From {{"alice", "pw1"}},
                                        New Dictionary(Of String, String) From {{"app1", "sec1"}}, expiresIn)
        service.Start()
        Return service
    End Function

    ''' <summary>
    ''' WebToText in this process, in folder, while answer is offered each open form every 200 ms
    ''' until it returns True for it.
    ''' Returns the exit code the job set.
    ''' </summary>
    Private Shared Function RunInProcess(folder As String, url As String, answer As Func(Of Form, Boolean)) As Integer
        Dim handled As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Visible AndAlso Not handled.Contains(f) AndAlso answer(f) Then handled.Add(f)
                                   Next
                               End Sub
        Dim oldFolder = Environment.CurrentDirectory
        Environment.ExitCode = 0
        Try
            Environment.CurrentDirectory = folder
            timer.Start()
            WebCmd.WebToText(url, Nothing, Nothing, Nothing, 0, 1, False, False, 0, Path.Combine(folder, "out.txt"), Encoding.UTF8)
            Return Environment.ExitCode
        Finally
            timer.Dispose()
            Environment.CurrentDirectory = oldFolder
            Environment.ExitCode = 0
        End Try
    End Function

    ''' <summary>
    ''' The built gwebcmd.exe in folder; -1 when it has not ended within a minute (e.g. a dialog).
    ''' </summary>
    Private Shared Function RunExe(folder As String, ParamArray args() As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & ExeFile & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .WorkingDirectory = folder}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            If p.WaitForExit(60000) Then Return p.ExitCode
            p.Kill()
            Return -1
        End Using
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
            Dim folder = NewFolder()
            Dim url = service.BaseUrl & "basic/items?n=2"
            Assert.Equal(0, RunInProcess(folder, url, Function(f) FillCredentials(f, "pw1")))
            Assert.Contains("""SignedInAs"":""alice""", File.ReadAllText(Path.Combine(folder, "out.txt")))
            Dim saved = File.ReadAllText(Path.Combine(folder, "UserAuthData.txt"))
            Assert.Contains(service.BaseUrl & "basic/" & vbTab & "AuthDataWindows{", saved)
            Assert.DoesNotContain("pw1", saved)

            File.Delete(Path.Combine(folder, "out.txt"))
            Assert.Equal(0, RunExe(folder, "WebToText", url, "out.txt"))
            Assert.Contains("""SignedInAs"":""alice""", File.ReadAllText(Path.Combine(folder, "out.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WrongPassword_ThreeTries_ThenGivesUp()
        Dim service = StartService()
        Try
            Dim folder = NewFolder()
            Dim prompts = 0
            Dim status = RunInProcess(folder, service.BaseUrl & "basic/items?n=2",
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
            Dim folder = NewFolder()
            service.SaveProviders(Path.Combine(folder, "UserOAuthProviders.txt"), "app1", "sec1")
            ' The query also checks that a token in the URL is joined with "&".
            Assert.Equal(0, RunExe(folder, "WebToText", service.BaseUrl & area & "/items?n=2", "out.txt"))
            Assert.Contains("""SignedInAs"":""app1""", File.ReadAllText(Path.Combine(folder, "out.txt")))
            Assert.Contains(savedAs, File.ReadAllText(Path.Combine(folder, "UserAuthData.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Forms_LogsInThroughBrowser_SendsCookie()
        Dim service = StartService()
        Try
            Dim folder = NewFolder()
            Dim status = RunInProcess(folder, service.BaseUrl & "forms/items?n=2",
                                      Function(f)
                                          Dim fields = f.Controls.Find("user", True)
                                          If fields.Length = 0 Then Return False
                                          fields(0).Text = "alice"
                                          f.Controls.Find("password", True)(0).Text = "pw1"
                                          CType(f.Controls.Find("ButtonSubmit", True)(0), Button).PerformClick()
                                          Return True
                                      End Function)
            Assert.Equal(0, status)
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
            Dim folder = NewFolder()
            service.SaveProviders(Path.Combine(folder, "UserOAuthProviders.txt"), "app1", "sec1")
            Assert.Equal(0, RunExe(folder, "WebToText", service.BaseUrl & "o2code/items?n=2", "out.txt", "/PostData:a=1"))
            Assert.Contains("""SignedInAs"":""app1""", File.ReadAllText(Path.Combine(folder, "out.txt")))
        Finally
            service.Stop()
        End Try
    End Sub

End Class
