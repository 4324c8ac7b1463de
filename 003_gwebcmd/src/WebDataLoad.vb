' Fetches web pages through HttpWebRequest, parses them into a two-dimensional array, and can save
' each page to disk. GetWebData drives the loop, calling GetWebText once per page. GetWebText
' applies WebAuthClient auth, follows redirects, treats login pages as redirects and retries once
' after setting auth up again. The first page's text chooses a parser through GetParser, and that
' parser also supplies the next page URL. The shared AutoLogon and CleanHtml settings apply to
' every call, and a saved file's encoding comes from the caller, then the response charset, then
' DetectTextEncoding.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class WebDataLoad

    Private Sub New()
    End Sub

    ''' <summary>
    ''' An XML declaration wins over an HTML meta tag. The result is Nothing when neither yields a
    ''' known encoding.
    ''' </summary>
    Friend Shared Function DetectTextEncoding(text As String) As Encoding
        Dim charSet As Encoding

        charSet = DetectXmlEncoding(text)

        If charSet Is Nothing Then
            charSet = DetectHtmlEncoding(text)
        End If

        Return charSet
    End Function

    Friend Shared Function DetectXmlEncoding(text As String) As Encoding
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If

        ' Captures the value after encoding=" up to the next quote. Only a double-quoted value is
        ' matched.
        Dim r As New Regex("<?xml [^<]*?encoding=""([^""']+)")
        Dim m As Match
        Dim charSet As Encoding

        ' Only the first 1000 characters are searched, and shorter text is searched whole.
        m = r.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))

        ' An unknown encoding name makes GetEncoding throw, and that is reported as Nothing, the
        ' same as no match.
        Try
            If m.Success Then
                charSet = Encoding.GetEncoding(m.Groups(1).Value)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return charSet
    End Function

    Friend Shared Function DetectHtmlEncoding(text As String) As Encoding
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If

        ' The quote after charset= is optional, and the value runs to the next quote. For example,
        ' content="text/html; charset=iso-8859-1" captures iso-8859-1.
        Dim r As New Regex("<meta [^<]*?charset=[""']?([^""']+)")
        Dim m As Match
        Dim charSet As Encoding

        m = r.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))

        Try
            If m.Success Then
                charSet = Encoding.GetEncoding(m.Groups(1).Value)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return charSet
    End Function

    ''' <summary>
    ''' Detectors are tried in order JSON, HTML, XML, CSV, plain text, and the first that accepts
    ''' the text wins. Text that passes both the HTML and XML tests is therefore parsed as HTML. The
    ''' result is Nothing when none accepts.
    ''' </summary>
    Friend Shared Function GetParser(text As String,
        parserParameters As IDictionary(Of String, Object)) As IParser

        If ParserJson.IsJSON(text) Then
            Return New ParserJson(parserParameters)
        End If

        If ParserHtml.IsHtml(text) Then
            Return New ParserHtml(parserParameters)
        End If

        If ParserXml.IsXML(text) Then
            Return New ParserXml(parserParameters)
        End If

        If ParserCsv.IsCSV(text) Then
            Return New ParserCsv(parserParameters)
        End If

        If ParserText.IsText(text) Then
            Return New ParserText(parserParameters)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' On by default, so auth is attempted even for services with no stored auth data.
    ''' </summary>
    Friend Shared Property AutoLogon As Boolean = True

    ''' <summary>
    ''' If true the HTML data will be normalized and minimized.
    ''' </summary>
    Friend Shared Property CleanHtml As Boolean

    ''' <summary>
    ''' Returns the HTTP status, a WebExceptionStatus value for network failures, or 401 without
    ''' sending anything when auth cannot be applied. A 401 or a detected login redirect clears
    ''' the stored auth and repeats the whole call once auth is set up again; retried marks that
    ''' repeat, which is not repeated again.
    ''' </summary>
    Friend Shared Function GetWebText(url As String, postData As String, accept As String, userAgent As String, timeout As Integer, ByRef responseText As String, ByRef responseCharacterSet As String, Optional retried As Boolean = False) As Integer
        Const DEFAULT_StatusCode As Integer = HttpStatusCode.OK

        ' Cleared first so that the early 401 and network-failure returns leave no text from a
        ' previous call.
        responseText = Nothing

        Dim statusCode As Integer = DEFAULT_StatusCode

        ' Get Url Auth Data
        Dim serviceUrl As String = WebAuthClient.GetServiceUrl(url)
        ' True when WebAuthClient already holds auth data for this URL's service.
        Dim authHeaderSet As Boolean = Not String.IsNullOrEmpty(WebAuthClient.GetServiceAuthData(serviceUrl))
        Dim requestUrl As String = url

        ' With AutoLogon off and no stored auth, the URL and request go out unchanged.
        If authHeaderSet OrElse AutoLogon Then
            If Not WebAuthClient.SetUrlAuth(requestUrl) Then
                Return HttpStatusCode.Unauthorized
            End If
        End If

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim requestPath As String

        httpRequest = DirectCast((WebRequest.Create(requestUrl)), HttpWebRequest)
        httpRequest.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        If accept IsNot Nothing Then
            httpRequest.Accept = accept
        End If

        httpRequest.AllowAutoRedirect = True

        If Not String.IsNullOrEmpty(userAgent) Then
            httpRequest.UserAgent = userAgent
        End If

        ' A value of zero or less keeps HttpWebRequest's own default timeout.
        If timeout > 0 Then
            httpRequest.Timeout = timeout
        End If

        If String.IsNullOrEmpty(postData) Then
            httpRequest.Method = "GET"
        Else
            httpRequest.Method = "POST"
        End If

        ' Auth must be set here, before GetRequestStream below, because headers cannot be changed
        ' once the body stream is open.
        If authHeaderSet OrElse AutoLogon Then
            If Not WebAuthClient.SetRequestAuth(httpRequest) Then
                Return HttpStatusCode.Unauthorized
            End If
        End If

        ' The body is sent as a UTF-8 form post, and the length is the byte count, not the
        ' character count. For example, "q=é" is 4 bytes.
        If Not String.IsNullOrEmpty(postData) Then
            Dim postEncoding As New UTF8Encoding()
            Dim byteArray As Byte() = postEncoding.GetBytes(postData)

            httpRequest.ProtocolVersion = HttpVersion.Version10
            httpRequest.ContentType = "application/x-www-form-urlencoded"
            httpRequest.ContentLength = byteArray.Length
            Dim requestStream As IO.Stream = httpRequest.GetRequestStream()

            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()
        End If

        ' Address changes to the final URI when redirects are followed, so the path is saved
        ' before sending in order to detect a redirect afterwards.
        requestPath = httpRequest.Address.AbsolutePath

        Try
            Try
                httpResponse = DirectCast((httpRequest.GetResponse()), HttpWebResponse)
            Catch exWeb As WebException
                ' A ProtocolError carries the server's non-success response, which is read like a
                ' success so that its code, such as 401, reaches the retry check. Other failures
                ' return the WebExceptionStatus number with no body; a timeout, for example,
                ' returns 14.
                If exWeb.Status = WebExceptionStatus.ProtocolError Then
                    httpResponse = DirectCast(exWeb.Response, HttpWebResponse)
                Else
                    Return CInt(exWeb.Status)
                End If
            End Try

            responseCharacterSet = httpResponse.CharacterSet

            ' Without a charset header, StreamReader decodes as UTF-8 unless a byte-order mark
            ' says otherwise.
            If String.IsNullOrEmpty(responseCharacterSet) Then
                Using reader As IO.StreamReader = New IO.StreamReader(httpResponse.GetResponseStream())
                    responseText = reader.ReadToEnd()
                End Using
            Else
                ' An unknown charset name throws here and goes to the caller, while Finally still
                ' closes the response.
                Dim responseEncoding As Encoding = Encoding.GetEncoding(responseCharacterSet)

                Using reader As IO.StreamReader = New IO.StreamReader(httpResponse.GetResponseStream(), responseEncoding)
                    responseText = reader.ReadToEnd()
                End Using
            End If

            statusCode = CInt(httpResponse.StatusCode)

            ' A final path that differs from the requested one is marked 302 when it looks like a
            ' login page. For example, a request for /reports/list that lands on
            ' /signin?return=%2Freports%2Flist has the escaped original path in its query.
            If Not String.Equals(httpRequest.Address.AbsolutePath, requestPath, StringComparison.Ordinal) Then
                If Not String.IsNullOrEmpty(httpRequest.Address.Query) AndAlso httpRequest.Address.Query.IndexOf(Uri.EscapeDataString(requestPath), StringComparison.OrdinalIgnoreCase) > 0 Then
                    statusCode = HttpStatusCode.Redirect
                ElseIf (httpRequest.Address.PathAndQuery.IndexOf("/logon.jsp?", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (httpRequest.Address.PathAndQuery.IndexOf("/Login.aspx?", StringComparison.OrdinalIgnoreCase) >= 0) Then
                    statusCode = HttpStatusCode.Redirect
                End If
            End If
        Finally
            ' Runs on every exit from the Try, including the early return for network failures.
            If httpResponse IsNot Nothing Then
                httpResponse.Close()
            End If
            httpResponse = Nothing
        End Try

        ' A 401 is retried only when stored auth existed to be cleared. A login redirect is
        ' retried whenever AutoLogon is on. Either is retried once.
        If statusCode = HttpStatusCode.Unauthorized AndAlso authHeaderSet AndAlso AutoLogon AndAlso Not retried Then

        ElseIf statusCode = HttpStatusCode.Redirect AndAlso AutoLogon AndAlso Not retried Then

        Else
            Return statusCode
        End If

        ' Stored auth is dropped so that it is set up from scratch. If that cannot be done, the
        ' 401 or 302 is returned as is.
        WebAuthClient.ClearServiceAuthData(serviceUrl)
        requestUrl = url

        If Not WebAuthClient.SetUrlAuth(requestUrl) Then
            Return statusCode
        End If

        ' The repeat starts again from the original url and applies auth itself. The True flag
        ' stops a second retry.
        Return GetWebText(url, postData, accept, userAgent, timeout, responseText, responseCharacterSet, True)
    End Function

    Friend Shared Function GetWebData(url As String,
        postData As String,
        accept As String,
        userAgent As String,
        timeout As Integer,
        pages As Integer,
        parserParameters As IDictionary(Of String, Object),
        ByRef arr As Object(,),
        fileName As String,
        outputEncoding As Encoding) As Integer

        ' Returned as is when url is empty, because the loop then never runs.
        Dim statusCode As Integer = HttpStatusCode.BadRequest
        Dim responseText As String = Nothing
        Dim responseCharacterSet As String = Nothing
        Dim nextUrl As String = url
        Dim page As Integer = 0
        ' Auth data from the starting service is copied to each page's service before that page is
        ' fetched. It is then read back, since GetWebText may have renewed it.
        Dim serviceUrl As String = WebAuthClient.GetServiceUrl(nextUrl)
        Dim authData As String = WebAuthClient.GetServiceAuthData(serviceUrl)
        ' Stops the loop when a page URL comes round again, for example a next link that points
        ' back to page 1.
        Dim usedUrls As New HashSet(Of String)
        Dim parser As IParser = Nothing
        Dim parsedAsHtml As Boolean = False

        Do While Not String.IsNullOrEmpty(nextUrl) AndAlso Not usedUrls.Contains(nextUrl)
            usedUrls.Add(nextUrl)
            WebAuthClient.SetServiceAuthData(nextUrl, authData, True)

            statusCode = GetWebText(nextUrl, postData, accept, userAgent, timeout, responseText, responseCharacterSet)

            ' Any non-200 code ends the load at once. Rows parsed from earlier pages stay in arr,
            ' but CleanArray is not run.
            If statusCode <> HttpStatusCode.OK Then
                Return statusCode
            End If

            authData = WebAuthClient.GetServiceAuthData(nextUrl)

            ' Only the first page chooses the parser, and later pages reuse it. If nothing accepts
            ' the first page, 200 is returned with nothing parsed or saved.
            If parser Is Nothing Then
                parser = GetParser(responseText, parserParameters)

                If parser Is Nothing Then
                    Return statusCode
                End If

                parsedAsHtml = TypeOf parser Is ParserHtml
            End If

            Dim lastUrl As String = nextUrl
            parser.ParseText(responseText, arr, nextUrl)

            If pages > 1 Then
                If parsedAsHtml Then
                    ' nextUrl is reset to this page's URL before GetNextUrl. If GetNextUrl leaves
                    ' the value unchanged, usedUrls then ends the loop instead of refetching the
                    ' page.
                    nextUrl = lastUrl
                    DirectCast(parser, ParserHtml).GetNextUrl(responseText, nextUrl)
                End If
            End If

            page += 1

            If String.IsNullOrEmpty(fileName) = False Then
                Dim pageFileName As String

                ' Numbered names are used for every page when more pages follow. For example, with
                ' "out.csv" and 3 pages, the pages are saved as out-01.csv, out-02.csv and
                ' out-03.csv. A load that stops after one page keeps "out.csv".
                If pages > 1 AndAlso Not String.IsNullOrEmpty(nextUrl) Then
                    pageFileName = GetPageFileName(fileName, page)
                ElseIf page > 1 Then
                    pageFileName = GetPageFileName(fileName, page)
                Else
                    pageFileName = fileName
                End If

                If IO.File.Exists(pageFileName) Then
                    IO.File.Delete(pageFileName)
                End If

                ' Resolved on the first saved page and kept for later ones, since the parameter
                ' itself is reassigned. The charset name here already passed GetEncoding in
                ' GetWebText, so it does not throw.
                If outputEncoding Is Nothing Then
                    If Not String.IsNullOrEmpty(responseCharacterSet) Then
                        outputEncoding = Encoding.GetEncoding(responseCharacterSet)
                    Else
                        outputEncoding = WebDataLoad.DetectTextEncoding(responseText)
                    End If
                End If

                ' Cleaning happens after parsing, so it changes only the saved file and not arr.
                ' If the cleaner throws, the raw text is saved instead.
                If WebDataLoad.CleanHtml Then
                    If parsedAsHtml Then
                        Try
                            responseText = HtmlCleaner.GetPageHtml(responseText)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Write failures are ignored, and the remaining pages are still fetched.
                Try
                    If outputEncoding Is Nothing Then
                        IO.File.WriteAllText(pageFileName, responseText, Text.Encoding.UTF8)
                    Else
                        IO.File.WriteAllText(pageFileName, responseText, outputEncoding)
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Counts pages fetched, so a pages value of 1, 0 or less stops after the first page.
            If page >= pages Then
                Exit Do
            End If
        Loop

        ' Reached only when the loop ends without an early return.
        DataCleaner.CleanArray(arr)

        Return statusCode
    End Function

    ''' <summary>
    ''' Null or empty names come back unchanged. The number has at least two digits, so page 12
    ''' gives "-12" and page 100 gives "-100".
    ''' </summary>
    Friend Shared Function GetPageFileName(fileName As String, pageNumber As Integer) As String
        If String.IsNullOrEmpty(fileName) Then
            Return fileName
        End If

        Dim lastDotIndex As Integer

        lastDotIndex = fileName.LastIndexOf("."c)

        ' A dot before the last backslash or slash belongs to a folder name, so "C:\a.b\out"
        ' gives "C:\a.b\out-03".
        If lastDotIndex < 0 OrElse lastDotIndex < fileName.LastIndexOfAny({"\"c, "/"c}) Then
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                "{0}-{1:D2}", fileName, pageNumber)
        End If

        ' The number goes before the last dot, so "report.csv" with page 3 gives "report-03.csv".
        Return fileName.Insert(lastDotIndex,
            String.Format(System.Globalization.CultureInfo.InvariantCulture,
            "-{0:D2}", pageNumber))
    End Function

End Class
