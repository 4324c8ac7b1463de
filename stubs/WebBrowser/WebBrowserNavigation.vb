' Stand-in for the navigation part of System.Windows.Forms.WebBrowser (no engine under Mono): loads pages over HTTP with cookies, follows redirects, shows the page, raises Navigating and DocumentCompleted.
Imports System.Net

Partial Friend Class WebBrowser
  Private ReadOnly cookies As New CookieContainer
  Private address As Uri

  Public Event Navigating As WebBrowserNavigatingEventHandler
  Public Event DocumentCompleted As WebBrowserDocumentCompletedEventHandler

  Public ReadOnly Property Url As Uri
    Get
      Return address
    End Get
  End Property

  Public ReadOnly Property DocumentTitle As String
    Get
      If doc Is Nothing Then Return ""
      Dim titles = doc.GetElementsByTagName("title")
      Return If(titles.Count = 0, "", titles(0).InnerText.Trim)
    End Get
  End Property

  Public Sub Navigate(urlString As String)
    Navigate(New Uri(urlString), Nothing, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Loads url at once (POST when postData is given; additionalHeaders are "Name: value" lines).
  ''' Each redirect raises Navigating again; Cancel stops there. A failed connection shows its
  ''' message as the page title.
  ''' </summary>
  Public Sub Navigate(url As Uri, targetFrameName As String, postData As Byte(), additionalHeaders As String)
    Do
      Dim e As New WebBrowserNavigatingEventArgs(url, targetFrameName)
      RaiseEvent Navigating(Me, e)
      If e.Cancel Then Return
      Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
      request.CookieContainer = cookies
      request.AllowAutoRedirect = False
      Dim response As HttpWebResponse = Nothing
      Dim text As String = Nothing
      Try
        If postData IsNot Nothing Then
          request.Method = "POST"
          For Each line In If(additionalHeaders, "").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.StartsWith("Content-Type:", StringComparison.OrdinalIgnoreCase) Then request.ContentType = line.Substring(13).Trim Else request.Headers.Add(line)
          Next
          Using stream = request.GetRequestStream()
            stream.Write(postData, 0, postData.Length)
          End Using
        End If
        response = DirectCast(request.GetResponse(), HttpWebResponse)
      Catch ex As WebException When ex.Response IsNot Nothing
        response = DirectCast(ex.Response, HttpWebResponse)
      Catch ex As WebException
        text = "<title>" & WebUtility.HtmlEncode(ex.Message) & "</title>"
      End Try
      If response IsNot Nothing Then
        Using response
          Dim location = response.Headers("Location")
          If CInt(response.StatusCode) \ 100 = 3 AndAlso Not String.IsNullOrEmpty(location) Then
            url = New Uri(url, location)
            postData = Nothing
            Continue Do
          End If
          Using reader As New IO.StreamReader(response.GetResponseStream())
            text = reader.ReadToEnd()
          End Using
        End Using
      End If
      address = url
      DocumentText = text
      doc.Cookies = cookies
      doc.Address = url
      ShowPage()
      RaiseEvent DocumentCompleted(Me, New WebBrowserDocumentCompletedEventArgs(url))
      Return
    Loop
  End Sub
End Class

Partial Friend Class HtmlDocument
  Friend Cookies As CookieContainer
  Friend Address As Uri

  ''' <summary>Cookies sent to this document's address, "name=value; name2=value2".</summary>
  Public ReadOnly Property Cookie As String
    Get
      Return If(Cookies Is Nothing, "", Cookies.GetCookieHeader(Address))
    End Get
  End Property
End Class
