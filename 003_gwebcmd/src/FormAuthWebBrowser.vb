Imports System.Drawing

''' <summary>
''' Sign-in browser: opens ConsentUrl, follows pages and redirects, and finishes when it reaches
''' RedirectUrl (or a page whose title carries "code="), filling AuthUri, Title and Cookies.
''' </summary>
''' <remarks></remarks>
Friend Class FormAuthWebBrowser
    Inherits Form

    Private ReadOnly Parameters As AuthWebBrowserParameters
    Private WithEvents Browser As New WebBrowser

    Friend Sub New(ByVal p As AuthWebBrowserParameters)
        Parameters = p
        Text = "Sign in"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(480, 320)
        Browser.Dock = DockStyle.Fill
        Dim panelButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        Dim buttonCancel As New Button With {.Name = "ButtonCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
        panelButtons.Controls.Add(buttonCancel)
        Controls.Add(Browser)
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
        If Browser.DocumentTitle.IndexOf("code=", StringComparison.OrdinalIgnoreCase) >= 0 Then Finish(e.Url)
    End Sub

    Private Sub Finish(ByVal uri As Uri)
        Parameters.AuthUri = uri
        Parameters.Title = Browser.DocumentTitle
        If Browser.Document IsNot Nothing Then Parameters.Cookies = Browser.Document.Cookie
        DialogResult = DialogResult.OK
    End Sub

End Class
