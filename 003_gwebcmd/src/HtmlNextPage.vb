''' <summary>
''' Finds the URL of the next page in an HTML page. Page text is written into a WebBrowser-hosted
''' HtmlDocument, or an Internet Explorer document object is read through late binding. Each anchor
''' that has both an href and visible text becomes a PageLink, and the list goes to ParseNextLink.
''' ParseNextLink prefers a link marked rel="next"; failing that, it looks for a gap in numbered
''' pager links. It rewrites the "about:/" prefix to the scheme, host and port of the page URL.
''' </summary>
Friend NotInheritable Class HtmlNextPage
  Private Sub New()

  End Sub

  ''' <summary>
  ''' Calls to this method are compiled away unless DEBUG is defined.
  ''' </summary>
  <Conditional("DEBUG")>
  Friend Shared Sub PrintNextLink(ByVal fileName As String, ByVal inputEncoding As Text.Encoding, ByVal url As String)
    Dim nextUrl As String = Nothing
    Console.WriteLine("{0} - {1}", IO.Path.GetFileName(fileName), nextUrl)
  End Sub

  <Conditional("DEBUG")>
  Friend Shared Sub GetNextLink(ByVal fileName As String, ByVal inputEncoding As Text.Encoding, ByVal url As String, ByRef nextUrl As String)
    ' A null encoding falls back to Text.Encoding.Default.
    Dim inputText As String = IO.File.ReadAllText(fileName, If(inputEncoding, Text.Encoding.Default))
    GetNextLink(inputText, url, nextUrl)
  End Sub

  Friend Shared Sub GetNextLink(ByVal text As String, ByVal url As String, ByRef nextUrl As String)
    Using browser As New WebBrowser
      browser.DocumentText = ""   'Must call from here; else control cannot be hosted if this method is called from Task.
      browser.ScriptErrorsSuppressed = True
      ' OpenNew(True) replaces the blank document, so the written text is parsed as HTML and its
      ' Links collection is populated.
      Dim doc As HtmlDocument = browser.Document.OpenNew(True)
      doc.Write(text)
      GetNextLink(doc, url, nextUrl)
    End Using
  End Sub

  Friend Shared Sub GetNextLink(ByVal doc As HtmlDocument, ByVal url As String, ByRef nextUrl As String)
    Dim links As New List(Of PageLink)

    For Each elem As HtmlElement In doc.Links
      ' VB Trim turns a missing (Nothing) attribute into an empty string, so the emptiness test
      ' below cannot hit a null.
      Dim href As String = Trim(elem.GetAttribute("href")).Trim
      Dim linkType As String = Trim(elem.GetAttribute("rel")).Trim
      Dim value As String = Trim(elem.InnerText).Trim
      ' Anchors without an href or without visible text are skipped; rel may be empty.
      If Not String.IsNullOrEmpty(href) AndAlso Not String.IsNullOrEmpty(value) Then
        links.Add(New PageLink With {.Href = href, .Rel = linkType, .Value = value})
      End If
    Next

    nextUrl = ParseNextLink(url, links)
  End Sub

  ''' <summary>Get next link in an Internet Explorer's web document.</summary>
  Friend Shared Sub GetIeNextLink(ByVal doc As Object, ByVal url As String, ByRef nextUrl As String)
    Dim links As New List(Of PageLink)

    ' Only href and text are read here, so links from this path can only match through the numeric
    ' fallback in ParseNextLink.
    For Each elem In doc.anchors
      Dim href As String = GetAttributeText(elem, "href")
      Dim value As String = Trim(elem.innerText)
      If Not String.IsNullOrEmpty(href) AndAlso Not String.IsNullOrEmpty(value) Then
        links.Add(New PageLink With {.Href = href, .Value = value})
      End If
    Next

    nextUrl = ParseNextLink(url, links)
  End Sub

#Disable Warning BC41107, BC41107
  ''' <summary>
  ''' Returns Nothing whenever the late-bound attribute value is not a String.
  ''' </summary>
  Private Shared Function GetAttributeText(ByVal element As Object, ByVal name As String) As String
    Dim value As Object = element.getAttribute(name)
    Console.WriteLine(value)
    If Not TypeOf value Is String Then
      Return Nothing
    End If
    Return CStr(value).Trim
  End Function
#Enable Warning BC41107, BC41107

  <DebuggerDisplay("{Href}={Value}")>
  Private Class PageLink
    Public Property Href As String
    Public Property Value As String
    Public Property Rel As String
  End Class

  Private Shared Function ParseNextLink(ByVal url As String, ByVal links As List(Of PageLink)) As String
    Dim urlRoot As String = "/"
    If Not String.IsNullOrEmpty(url) Then
      Try
        Dim uri As New Uri(url)
        ' Keeps the scheme, host and port plus a slash; path and query are cut. An unparsable url
        ' leaves "/".
        urlRoot = uri.GetLeftPart(UriPartial.Authority) & "/"
      Catch ex As Exception
      End Try
    End If

    ' The first link whose rel is "next", compared case-insensitively, wins outright.
    For Each pageLink In links
      If String.Equals(pageLink.Rel, "next", StringComparison.OrdinalIgnoreCase) Then
        Return Replace(pageLink.Href, "about:/", urlRoot)
      End If
    Next

    ' Candidates are links whose href has a query string and whose text is an integer. The first
    ' candidate is the default. A later candidate whose number does not follow the previous one is
    ' taken instead, because the skipped number is the current page. Example: links 1, 2, 4, 5
    ' give lastParsed 2 at link 4, 2 <> 3, so link 4 is returned. Links 2, 3, 4 have no gap, so
    ' link 2 stays.
    Dim nextLink As PageLink = Nothing
    Dim nextFound As Boolean = False
    Dim lastParsed As Integer = 1
    Dim nextNum As Integer = 1
    For Each pageLink In links
      Dim href = pageLink.Href
      Dim value = pageLink.Value
      If href.Contains("?") AndAlso Integer.TryParse(value, nextNum) Then
        If Not nextFound Then
          nextFound = True
          lastParsed = nextNum - 1
          nextLink = pageLink
        End If
        If lastParsed <> nextNum - 1 Then
          nextLink = pageLink
          Exit For
        End If
        lastParsed = nextNum
      End If
    Next
    ' No numeric candidate at all yields Nothing.
    If nextLink Is Nothing Then
      Return Nothing
    End If
    Return Replace(nextLink.Href, "about:/", urlRoot)
  End Function

End Class
