''' <summary>
''' In and out values of FormAuthWebBrowser.
''' </summary>
''' <remarks></remarks>
Friend Class AuthWebBrowserParameters

    ''' <summary>
    ''' Page to open first (consent or login page).
    ''' </summary>
    Friend Property ConsentUrl As String

    ''' <summary>
    ''' The browser finishes when it reaches an address that starts with this one.
    ''' </summary>
    Friend Property RedirectUrl As String

    ''' <summary>
    ''' Address reached at RedirectUrl (carries code, token or verifier).
    ''' </summary>
    Friend Property AuthUri As Uri

    ''' <summary>
    ''' Title of the page shown last.
    ''' </summary>
    Friend Property Title As String

    ''' <summary>
    ''' Cookies the pages set, "name=value; name2=value2" (forms sign-in).
    ''' </summary>
    Friend Property Cookies As String

End Class
