' Provides a static front end that cannot be instantiated, over WebDataLoad, WebDataDebug and
' DataCleaner. The string and Uri overloads of GetWebText and GetWebData check for null and then
' pass the URL on to WebDataLoad. AutoLogon and CleanHtml read and write WebDataLoad's shared
' settings, so a change here affects every later load. GetTextData parses text already in hand
' without making a request. Returned codes are HTTP status codes or WebExceptionStatus numbers,
' and GetWebErrorMessage turns them back into names.
Imports System.Net

Public NotInheritable Class WebDataClient

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property DebugText() As String
        Get
            Return WebDataDebug.DebugText
        End Get
    End Property

    ''' <summary>
    ''' HttpStatusCode is tried first, so a number defined in both enums gets the HTTP name. For
    ''' example, 404 gives "NotFound", 14 gives the WebExceptionStatus name "Timeout", and 999 gives
    ''' "999".
    ''' </summary>
    Public Shared Function GetWebErrorMessage(statusCode As Integer) As String
        If [Enum].IsDefined(GetType(HttpStatusCode), statusCode) Then
            Return CType(statusCode, HttpStatusCode).ToString()
        End If

        If [Enum].IsDefined(GetType(WebExceptionStatus), statusCode) Then
            Return CType(statusCode, WebExceptionStatus).ToString()
        End If

        Return statusCode.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Property AutoLogon() As Boolean
        Get
            Return WebDataLoad.AutoLogon
        End Get
        Set(value As Boolean)
            WebDataLoad.AutoLogon = value
        End Set
    End Property

    Public Shared Property CleanHtml() As Boolean
        Get
            Return WebDataLoad.CleanHtml
        End Get
        Set(value As Boolean)
            WebDataLoad.CleanHtml = value
        End Set
    End Property

    Public Shared Function GetWebText(url As Uri, postData As String, accept As String, userAgent As String, timeout As Integer, ByRef responseText As String, ByRef responseCharacterSet As String) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        Return WebDataLoad.GetWebText(url.ToString(), postData, accept, userAgent, timeout, responseText, responseCharacterSet)
    End Function

    ''' <summary>
    ''' A malformed string makes the Uri constructor throw UriFormatException before any request is
    ''' made.
    ''' </summary>
    Public Shared Function GetWebText(url As String, postData As String, accept As String, userAgent As String, timeout As Integer, ByRef responseText As String, ByRef responseCharacterSet As String) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If
        Dim u As New Uri(url)
        Return GetWebText(u, postData, accept, userAgent, timeout, responseText, responseCharacterSet)
    End Function

    Public Shared Function GetWebData(url As String, postData As String, accept As String, userAgent As String, timeout As Integer, pages As Integer, parserParameters As IDictionary(Of String, Object), ByRef dataArray As Object(,), fileName As String, outputEncoding As Text.Encoding) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        Dim u As New Uri(url)
        Return GetWebData(u, postData, accept, userAgent, timeout, pages, parserParameters, dataArray, fileName, outputEncoding)
    End Function

    ''' <summary>
    ''' The returned code comes from the last page fetched, or from the first failure.
    ''' </summary>
    Public Shared Function GetWebData(url As Uri, postData As String, accept As String, userAgent As String, timeout As Integer, pages As Integer, parserParameters As IDictionary(Of String, Object), ByRef dataArray As Object(,), fileName As String, outputEncoding As Text.Encoding) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        Return WebDataLoad.GetWebData(url.ToString(), postData, accept, userAgent, timeout, pages, parserParameters, dataArray, fileName, outputEncoding)
    End Function

    ''' <summary>
    ''' The result is always 200, including when no parser accepts the text, in which case dataArray
    ''' is left as passed and is not cleaned. The next-page URL from ParseText is discarded, so only
    ''' this text is parsed.
    ''' </summary>
    Public Shared Function GetTextData(text As String, parserParameters As IDictionary(Of String, Object), ByRef dataArray As Object(,)) As Integer
        Dim parser As IParser
        Dim nextUrl As String
        Dim statusCode As Integer = 200

        parser = WebDataLoad.GetParser(text, parserParameters)

        If parser Is Nothing Then
            Return statusCode
        End If

        nextUrl = Nothing
        parser.ParseText(text, dataArray, nextUrl)
        DataCleaner.CleanArray(dataArray)

        Return statusCode
    End Function

    ''' <summary>
    ''' Lets callers run the same cleaning that follows each parse on an array they built
    ''' themselves.
    ''' </summary>
    Public Shared Sub CleanArray(dataArray As Object(,))
        DataCleaner.CleanArray(dataArray)
    End Sub

End Class
