''' <summary>
''' The product's web pages by key, opened in the default browser.
''' </summary>
Friend NotInheritable Class DbWebPages
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The product site's address is not known here: example.com stands in for it.
    ''' </summary>
    Private Const SiteUrl As String = "https://www.example.com/"

    Private Shared ReadOnly Pages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"realtimetodb", "realtimetodb/"},
        {"realtimetodb_help", "realtimetodb/help/"},
        {"realtimetodb_support", "realtimetodb/support/"},
        {"realtimetodb_buy", "realtimetodb/buy/"},
        {"realtimetodb_updates", "realtimetodb/updates/"},
        {"realtimetoexcel_help", "realtimetoexcel/help/"}}

    ''' <summary>
    ''' Opens the page in the browser. A key without a page, or no browser to start, does nothing,
    ''' like FormRealTimeToDB.StartProcess.
    ''' </summary>
    Friend Shared Sub OpenWebPage(ByVal key As String)
        Dim page As String = Nothing
        If Not Pages.TryGetValue(key, page) Then Return
        FormRealTimeToDB.StartProcess(SiteUrl & page, Nothing)
    End Sub
End Class
