Friend Interface IParser

    ''' <summary>
    ''' Fills arr and sets nextUrl to the following page, or leaves it empty when there is none.
    ''' </summary>
    Sub ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String)

    ''' <summary>
    ''' Sets nextUrl to the page after text; when there is none, it is set to Nothing or keeps the
    ''' value passed in.
    ''' </summary>
    Sub GetNextUrl(text As String, ByRef nextUrl As String)

End Interface
