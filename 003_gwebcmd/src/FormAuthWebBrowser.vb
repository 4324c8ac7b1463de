Imports System.Drawing
Imports System.Text

''' <summary>
''' Sign-in browser: opens ConsentUrl, follows pages and redirects, and finishes when it reaches
''' RedirectUrl (or a page whose title carries "code="), filling AuthUri, Title and Cookies.
''' Without a browser engine a page is shown as its title and the fields of its first form;
''' "Sign in" sends the form.
''' </summary>
''' <remarks></remarks>
Friend Class FormAuthWebBrowser
    Inherits Form

    Private ReadOnly Parameters As AuthWebBrowserParameters
    Private WithEvents Browser As New WebBrowser
    Private ReadOnly PanelPage As New FlowLayoutPanel
    Private WithEvents ButtonSubmit As New Button
    Private PageForm As HtmlElement

    Friend Sub New(ByVal p As AuthWebBrowserParameters)
        Parameters = p
        Text = "Sign in"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(480, 320)
        PanelPage.Dock = DockStyle.Fill
        PanelPage.FlowDirection = FlowDirection.TopDown
        PanelPage.AutoScroll = True
        Dim panelButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        Dim buttonCancel As New Button With {.Name = "ButtonCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
        ButtonSubmit.Name = "ButtonSubmit"
        ButtonSubmit.Text = "Sign in"
        ButtonSubmit.Enabled = False
        panelButtons.Controls.AddRange(New Control() {buttonCancel, ButtonSubmit})
        Controls.Add(PanelPage)
        Controls.Add(panelButtons)
        CancelButton = buttonCancel
    End Sub

    ''' <summary>
    ''' True when RedirectUrl was reached.
    ''' </summary>
    Friend Function ShowDialogSuccessful() As Boolean
        Return ShowDialog() = DialogResult.OK
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Browser.Navigate(Parameters.ConsentUrl)
    End Sub

    ''' <summary>
    ''' A url starts with RedirectUrl; "/" is added so that a service root is also met without its
    ''' last slash.
    ''' </summary>
    Private Function IsRedirectUrl(ByVal url As String) As Boolean
        If String.IsNullOrEmpty(Parameters.RedirectUrl) Then Return False
        Return (url & "/").StartsWith(Parameters.RedirectUrl, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub Browser_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles Browser.Navigating
        If Not IsRedirectUrl(e.Url.ToString()) Then Return
        e.Cancel = True
        Finish(e.Url)
    End Sub

    Private Sub Browser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles Browser.DocumentCompleted
        If Browser.DocumentTitle.IndexOf("code=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Finish(e.Url)
        Else
            ShowPage()
        End If
    End Sub

    Private Sub Finish(ByVal uri As Uri)
        Parameters.AuthUri = uri
        Parameters.Title = Browser.DocumentTitle
        If Browser.Document IsNot Nothing Then Parameters.Cookies = Browser.Document.Cookie
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shows the title and the text fields of the page's first form.
    ''' </summary>
    Private Sub ShowPage()
        PanelPage.Controls.Clear()
        PanelPage.Controls.Add(New Label With {.AutoSize = True, .Text = Browser.DocumentTitle})
        Dim forms = Browser.Document.GetElementsByTagName("form")
        PageForm = If(forms.Count = 0, Nothing, forms(0))
        ButtonSubmit.Enabled = PageForm IsNot Nothing
        If PageForm Is Nothing Then Return
        For Each element In PageForm.GetElementsByTagName("input")
            Dim type = element.GetAttribute("type").ToLowerInvariant()
            If type = "hidden" OrElse type = "submit" OrElse String.IsNullOrEmpty(element.GetAttribute("name")) Then Continue For
            PanelPage.Controls.Add(New Label With {.AutoSize = True, .Text = element.GetAttribute("name")})
            PanelPage.Controls.Add(New TextBox With {.Name = element.GetAttribute("name"), .Width = 300, .Text = element.GetAttribute("value"), .UseSystemPasswordChar = (type = "password")})
        Next
    End Sub

    ''' <summary>
    ''' Sends the form: hidden values as given, the other fields as typed.
    ''' </summary>
    Private Sub ButtonSubmit_Click(sender As Object, e As EventArgs) Handles ButtonSubmit.Click
        Dim query As New StringBuilder
        For Each element In PageForm.GetElementsByTagName("input")
            Dim name = element.GetAttribute("name")
            If String.IsNullOrEmpty(name) OrElse element.GetAttribute("type").ToLowerInvariant() = "submit" Then Continue For
            Dim fields = PanelPage.Controls.Find(name, False)
            Dim value = If(fields.Length = 0, element.GetAttribute("value"), fields(0).Text)
            query.AppendFormat("{0}{1}={2}", If(query.Length = 0, "", "&"), Uri.EscapeDataString(name), Uri.EscapeDataString(value))
        Next
        Dim action = New Uri(Browser.Url, PageForm.GetAttribute("action"))
        If String.Equals(PageForm.GetAttribute("method"), "post", StringComparison.OrdinalIgnoreCase) Then
            Browser.Navigate(action, Nothing, Encoding.UTF8.GetBytes(query.ToString()), "Content-Type: application/x-www-form-urlencoded" & vbCrLf)
        Else
            Browser.Navigate(action.GetLeftPart(UriPartial.Path) & "?" & query.ToString())
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Browser.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
