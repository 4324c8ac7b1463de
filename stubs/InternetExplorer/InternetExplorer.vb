' Stand-in for Internet Explorer's COM object (ProgId InternetExplorer.Application), its tabs, document and elements; pages load over HTTP.

''' <summary>
''' A browser window, or one tab of it as listed by Shell.Application.Windows. Besides Visible,
''' everything lives in the shared tab file.
''' </summary>
<ProgId("InternetExplorer.Application")>
Public Class InternetExplorerApplication
    Private ReadOnly windowId As String
    Private tabId As String

    Public Sub New()
        Me.New(Guid.NewGuid().ToString("N"), Nothing)
    End Sub

    Friend Sub New(windowId As String, tabId As String)
        Me.windowId = windowId
        Me.tabId = tabId
    End Sub

    Public Property Visible As Boolean

    ''' <summary>The address the tab landed on; "" before a page has loaded.</summary>
    Public ReadOnly Property LocationURL As String
        Get
            Dim t As TabState = TabState.Find(TabState.Load(), tabId)
            Return If(t Is Nothing, "", t.Url)
        End Get
    End Property

    ''' <summary>Pages load within Navigate2, so a tab is never busy afterwards.</summary>
    Public ReadOnly Property Busy As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Document As HtmlDocumentStandIn
        Get
            Return New HtmlDocumentStandIn(tabId)
        End Get
    End Property

    ''' <summary>
    ''' Loads the page into this tab, or with flag &amp;H4000 into a new tab of the same window. A page
    ''' that cannot be loaded leaves the tabs as they were, as a cancelled navigation does.
    ''' </summary>
    Public Sub Navigate2(url As String, Optional flags As Integer = 0)
        Dim address As String = Nothing
        Dim html As String
        Try
            html = LoadPage(url, address)
        Catch ex As Exception
            Return
        End Try
        Dim tabs As List(Of TabState) = TabState.Load()
        Dim t As TabState = TabState.Find(tabs, tabId)
        If t Is Nothing OrElse (flags And &H4000) <> 0 Then
            t = New TabState With {.WindowId = windowId, .TabId = Guid.NewGuid().ToString("N")}
            tabs.Add(t)
        End If
        If (flags And &H4000) = 0 Then tabId = t.TabId
        t.Url = address
        t.Html = html
        TabState.Save(tabs)
    End Sub

    ''' <summary>Closes the window with all its tabs.</summary>
    Public Sub Quit()
        Dim tabs As List(Of TabState) = TabState.Load()
        tabs.RemoveAll(Function(t) t.WindowId = windowId)
        TabState.Save(tabs)
    End Sub

    ''' <summary>Fetches the page; the charset of the Content-Type decodes it, else UTF-8.</summary>
    Private Shared Function LoadPage(url As String, ByRef address As String) As String
        Using response As WebResponse = WebRequest.Create(url).GetResponse()
            address = response.ResponseUri.AbsoluteUri
            Dim charset As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(response.ContentType & "", "charset=""?([\w.:-]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Using reader As New StreamReader(response.GetResponseStream(), If(charset.Success, Text.Encoding.GetEncoding(charset.Groups(1).Value), Text.Encoding.UTF8))
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class

''' <summary>The document of a tab.</summary>
Public Class HtmlDocumentStandIn
    Private ReadOnly tabId As String

    Friend Sub New(tabId As String)
        Me.tabId = tabId
    End Sub

    Public ReadOnly Property documentElement As HtmlElementStandIn
        Get
            Return New HtmlElementStandIn(tabId, Nothing)
        End Get
    End Property

    ''' <summary>The element with this id, or Nothing.</summary>
    Public Function getElementById(id As String) As HtmlElementStandIn
        If HtmlElementStandIn.Parse(TabState.Find(TabState.Load(), tabId)).GetElementbyId(id) Is Nothing Then
            Return Nothing
        End If
        Return New HtmlElementStandIn(tabId, id)
    End Function
End Class

''' <summary>An element of a tab's page, found by its id; without an id the html element.</summary>
Public Class HtmlElementStandIn
    Private ReadOnly tabId As String
    Private ReadOnly id As String

    Friend Sub New(tabId As String, id As String)
        Me.tabId = tabId
        Me.id = id
    End Sub

    Friend Shared Function Parse(t As TabState) As HtmlDocument
        Dim doc As New HtmlDocument()
        doc.LoadHtml(t.Html)
        Return doc
    End Function

    ''' <summary>The element's markup; a page without an html element is given whole.</summary>
    Public ReadOnly Property outerHTML As String
        Get
            Dim doc As HtmlDocument = Parse(TabState.Find(TabState.Load(), tabId))
            Return If(If(id Is Nothing, doc.DocumentNode.SelectSingleNode("/html"), doc.GetElementbyId(id)), doc.DocumentNode).OuterHtml
        End Get
    End Property

    ''' <summary>Sets the field: its value attribute in the tab's page.</summary>
    Public WriteOnly Property Value As String
        Set(value As String)
            Dim tabs As List(Of TabState) = TabState.Load()
            Dim t As TabState = TabState.Find(tabs, tabId)
            Dim doc As HtmlDocument = Parse(t)
            doc.GetElementbyId(id).SetAttributeValue("value", value)
            t.Html = doc.DocumentNode.OuterHtml
            TabState.Save(tabs)
        End Set
    End Property
End Class
