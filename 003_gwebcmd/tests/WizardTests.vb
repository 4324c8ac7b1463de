Imports System.Globalization
Imports System.Threading
Imports SignInService

''' <summary>
''' The connection wizard as WebToText opens it, driven by a timer on the wizard's own
''' thread, which also reads and closes message boxes. Sign-on goes to stubs/SignInService.
''' </summary>
<Collection("SignOn")>
Public Class WizardTests
    Inherits WorkFolderTests

    ''' <summary>
    ''' Set by the timer once the wizard form opens, and kept after Drive returns so tests can check
    ''' ConnectionData of the closed form.
    ''' </summary>
    Private Shared Wizard As FormConnect
    ''' <summary>
    ''' Text of the most recent message box. Drive resets it, and steps poll it to wait for a box.
    ''' </summary>
    Private Shared MessageText As String

    ''' <summary>
    ''' Runs WebToText for url to output, in its folder, on a new UI thread (culture as given) and
    ''' returns its exit code. Each timer tick retries the current step until it returns True; a
    ''' message box is read into MessageText and closed. After 30 s every form is closed.
    ''' </summary>
    Private Shared Function Drive(url As String, noLogon As Boolean, reLogon As Boolean, output As String, culture As String, ParamArray steps() As Func(Of Boolean)) As Integer
        ' failure and done are written on the UI thread and read here after Join. done counts
        ' finished steps and names the step in failure reports.
        Dim failure As Exception = Nothing
        Dim done As Integer = 0
        Wizard = Nothing
        MessageText = Nothing
        ' Drive runs WebToText in the output's folder, so files it looks up in the working folder,
        ' such as the providers file written by a test, are found there. The old folder is
        ' restored after Join.
        Dim oldFolder = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.GetDirectoryName(output)
        ' WebToText reports its status through Environment.ExitCode, which Drive returns (401 on
        ' cancel). The reset before and after keeps one run's code out of the next.
        Environment.ExitCode = 0
        Dim ui As New Thread(Sub()
                                 ' Mono's WindowsFormsSynchronizationContext posts to one Control kept for the
                                 ' process, made on the first UI thread; the wizard's discovery ends on this one.
                                 Dim marshal As New Control
                                 ' Creating the handle binds the control to this thread, so posts
                                 ' through the context below run here.
                                 marshal.CreateControl()
                                 ' The private static field is swapped for this thread's control
                                 ' and restored once WebToText returns.
                                 Dim invokeControl = GetType(WindowsFormsSynchronizationContext).GetField("invoke_control", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                                 Dim previous = invokeControl.GetValue(Nothing)
                                 invokeControl.SetValue(Nothing, marshal)
                                 ' The deadline is the 30 s after which every form is closed.
                                 Dim deadline = Now.AddSeconds(30)
                                 ' A Forms timer ticks on this thread's message loop, which the
                                 ' wizard's modal dialog keeps running, so steps can touch
                                 ' controls directly.
                                 Dim timer As New Windows.Forms.Timer With {.Interval = 200}
                                 AddHandler timer.Tick, Sub()
                                     Try
                                         ' The message box is found by its private form type name
                                         ' and its text by a private field, both internal to
                                         ' Mono's Windows Forms.
                                         Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                                         If box IsNot Nothing Then
                                             MessageText = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                             box.Close()
                                         ElseIf Now > deadline Then
                                             ' Closing every form ends the modal loops, so
                                             ' WebToText returns and the thread ends before Join
                                             ' gives up. ToList copies the list because closing
                                             ' forms changes OpenForms.
                                             For Each f In Application.OpenForms.Cast(Of Form).ToList() : f.Close() : Next
                                         Else
                                             ' The wizard is looked up until it is shown.
                                             If Wizard Is Nothing Then Wizard = Application.OpenForms.OfType(Of FormConnect).FirstOrDefault()
                                             ' A step returning False is retried on the next tick
                                             ' 200 ms later. done moves on only when the step
                                             ' returns True.
                                             If Wizard IsNot Nothing AndAlso done < steps.Length AndAlso steps(done)() Then done += 1
                                         End If
                                     Catch ex As Exception
                                         failure = ex
                                         ' Setting the deadline to now makes the next tick close
                                         ' all forms, so any step exception ends the run.
                                         deadline = Now
                                     End Try
                                 End Sub
                                 timer.Start()
                                 Try
                                     ' The culture is set on this thread so that the wizard loads
                                     ' that language's texts, for example de-DE in the provider
                                     ' test.
                                     Thread.CurrentThread.CurrentCulture = New CultureInfo(culture)
                                     ' Runs on this thread until the wizard closes and the fetch
                                     ' ends, with the timer ticking inside its modal loop.
                                     WebCmd.WebToText(url, Nothing, Nothing, Nothing, 0, 1, noLogon, reLogon, 0, output, Nothing)
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                                 timer.Dispose()
                                 invokeControl.SetValue(Nothing, previous)
                             End Sub) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' The wait is twice the 30 s deadline, leaving time for the close-all path to finish.
        Dim ended = ui.Join(60000)
        ' The exit code is taken before the reset below clears it.
        Drive = Environment.ExitCode
        Environment.ExitCode = 0
        Environment.CurrentDirectory = oldFolder
        ' Checked after the folder is restored, so a hung run does not leave the process in the
        ' output folder.
        Assert.True(ended, "wizard still open at step " & done)
        ' Wraps the exception with the number of steps already finished.
        If failure IsNot Nothing Then Throw New Exception("wizard step " & done, failure)
        Assert.Equal(steps.Length, done)
    End Function

    Private Shared Function Find(name As String) As Control
        ' Searches nested controls by name. A missing name throws, and inside a step that
        ' exception becomes the run's failure.
        Return Wizard.Controls.Find(name, True)(0)
    End Function

    <Fact>
    Public Sub ReLogon_WizardDiscoversServiceUrlAndMetadata_FinishFetches()
        ' A minimal EDMX document, served at svc/$metadata so discovery can find it.
        Dim metadata = "<?xml version=""1.0""?><edmx:Edmx xmlns:edmx=""http://schemas.microsoft.com/ado/2007/06/edmx""/>"
        Using site As New PageServer("svc/$metadata", metadata, "svc/Items", "{""d"":[1]}")
            Dim url = site.Url & "svc/Items"
            Dim output = Path.Combine(folder, "out.txt")
            ' noLogon False and reLogon True make WebToText open the wizard. The first step waits
            ' until discovery fills in the service root.
            Assert.Equal(0, Drive(url, False, True, output, "en-US",
                  Function() Find("ComboBoxServiceUrl").Text <> "",
                  Function()
                      Assert.Equal(url, Find("ComboBoxUrl").Text)
                      ' The root is the folder holding $metadata, one level above the requested
                      ' address.
                      Assert.Equal(site.Url & "svc/", Find("ComboBoxServiceUrl").Text)
                      ' Set because discovery loaded the $metadata document.
                      Assert.True(Wizard.ConnectionData.Connection.HasMetadata)
                      CType(Find("ButtonFinish"), Button).PerformClick()
                      Return True
                  End Function))
            Assert.Equal(url, Wizard.ConnectionData.Url)
            ' After Finish, the Items body is saved unchanged.
            Assert.Equal("{""d"":[1]}", File.ReadAllText(output))
        End Using
    End Sub

    ''' <summary>A root found by its service document is found again for another address under it.</summary>
    <Fact>
    Public Sub ReLogon_ServiceDocumentRoot_FoundEachTime()
        ' svc/ answers with a service document but no $metadata.
        Using site As New PageServer("svc/", "{}", "svc/Items", "{""d"":[2]}", "svc/Other", "{""d"":[3]}")
            ' Each address is run through its own wizard, and both must resolve to the same svc/
            ' root.
            For Each name In {"svc/Items", "svc/Other"}
                Assert.Equal(0, Drive(site.Url & name, False, True, Path.Combine(folder, "out.txt"), "en-US",
                      Function() Find("ComboBoxServiceUrl").Text <> "",
                      Function()
                          Assert.Equal(site.Url & "svc/", Find("ComboBoxServiceUrl").Text)
                          CType(Find("ButtonFinish"), Button).PerformClick()
                          Return True
                      End Function))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The provider's display name is translated, so only its name (SelectedValue) signs on.
    ''' </summary>
    <Fact>
    Public Sub ProtectedUrl_ChooseProviderAndScope_TestSignsOn_FinishFetches()
        ' Runs a sign-in service on a free port that knows the client app1 with secret sec1.
        Dim service As New SignInServer(FreePort(), New Dictionary(Of String, String), New Dictionary(Of String, String) From {{"app1", "sec1"}}, 3600)
        service.Start()
        Dim output = Path.Combine(folder, "out.txt")
        ' Written into the folder Drive makes the working directory, where the wizard reads the
        ' provider list.
        service.SaveProviders(Path.Combine(Path.GetDirectoryName(output), "UserOAuthProviders.txt"), "app1", "sec1")
        ' A German language file beside the assembly translates the provider's display name. The
        ' Finally block deletes it so other tests see the untranslated name.
        Dim languages = Path.Combine(Path.GetDirectoryName(New Uri(GetType(WebCmd).Assembly.CodeBase).LocalPath), "Languages")
        Directory.CreateDirectory(languages)
        File.WriteAllText(Path.Combine(languages, "gwebcmd-de.txt"), "Local-OAuth2-Client=Lokal (Client)")
        Try
            Dim url = service.BaseUrl & "o2wizard/items"
            Dim provider As ComboBox = Nothing
            ' de-DE makes the wizard use the German file. The first step also waits for the
            ' discovering label to hide.
            Assert.Equal(0, Drive(url, True, False, output, "de-DE",
                  Function() Find("ComboBoxServiceUrl").Text <> "" AndAlso Not Find("LabelDiscovering").Visible,
                  Function()
                      ' Finish stays disabled until a provider is chosen.
                      Assert.False(Find("ButtonFinish").Enabled)
                      provider = CType(Find("ComboBoxOAuthProvider"), ComboBox)
                      provider.Focus()
                      provider.SelectedValue = "Local-OAuth2-Client"
                      Assert.Equal("Lokal (Client)", provider.Text)
                      ' Setting SelectedValue in code does not raise SelectionChangeCommitted, so
                      ' the handler is invoked the way a user's pick would raise it.
                      GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(provider, {EventArgs.Empty})
                      Find("ComboBoxScope").Focus()
                      Find("ComboBoxScope").Text = "read"
                      Find("ButtonTestWebConnection").Focus()
                      ' Mono's timer does not tick inside its own handler, so the click that shows
                      ' a message box runs after this tick.
                      Wizard.BeginInvoke(Sub() CType(Find("ButtonTestWebConnection"), Button).PerformClick())
                      Return True
                  End Function,
                  Function()
                      ' Returns False until the timer has read the box that the test click showed.
                      If MessageText Is Nothing Then Return False
                      Assert.Equal("Test connection succeded.", MessageText)
                      ' Holds the provider's name, not its translated display text.
                      Assert.Equal("Local-OAuth2-Client", Wizard.ConnectionData.Connection.AuthProvider)
                      CType(Find("ButtonFinish"), Button).PerformClick()
                      Return True
                  End Function))
            Assert.Equal(url, Wizard.ConnectionData.Url)
            ' After sign-on, the connection stores serialized OAuth2 data.
            Assert.StartsWith("AuthDataOAuth2{", Wizard.ConnectionData.Connection.AuthData)
            ' The protected page returned the identity of the signed-in client.
            Assert.Contains("""SignedInAs"":""app1""", File.ReadAllText(output))
        Finally
            File.Delete(Path.Combine(languages, "gwebcmd-de.txt"))
            service.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ProtectedUrl_Cancel_ExitsWithStatus()
        ' The service knows no client, so no provider can sign on.
        Dim service As New SignInServer(FreePort(), New Dictionary(Of String, String), New Dictionary(Of String, String), 3600)
        service.Start()
        Try
            Dim output = Path.Combine(folder, "out.txt")
            ' Once discovery ends, Cancel is clicked and the exit code must be 401.
            Assert.Equal(401, Drive(service.BaseUrl & "o2wizard/items", True, False, output, "en-US",
                  Function() Not Find("LabelDiscovering").Visible,
                  Function()
                      CType(Find("ButtonCancel"), Button).PerformClick()
                      Return True
                  End Function))
            Assert.Equal(DialogResult.Cancel, Wizard.DialogResult)
            ' Cancelling fetches nothing, so no output file is created.
            Assert.False(File.Exists(output))
        Finally
            service.Stop()
        End Try
    End Sub

End Class
