' Stand-in for System.Windows.Forms.WebBrowser, HtmlDocument, HtmlElement and HtmlElementCollection (no engine under Mono); parsing by HtmlAgilityPack.
Imports HtmlAgilityPack

''' <summary>
''' The browser control: holds a parsed document (this file), loads pages (WebBrowserNavigation.vb)
''' and shows them (WebBrowserPage.vb). Compiled into gwebcmd, so these types shadow the Windows
''' Forms ones for the code of this namespace. As a control, it needs a display under Mono.
''' </summary>
Partial Friend Class WebBrowser
  Inherits FlowLayoutPanel

  Private doc As HtmlDocument

  Public Property ScriptErrorsSuppressed As Boolean

  Public ReadOnly Property Document As HtmlDocument
    Get
      Return doc
    End Get
  End Property

  Public Property DocumentText As String
    Get
      Return doc.Text
    End Get
    Set(value As String)
      doc = New HtmlDocument
      doc.Write(value)
    End Set
  End Property
End Class

''' <summary>A document written as text; its own address is about:blank.</summary>
Partial Friend Class HtmlDocument
  Private ReadOnly doc As New HtmlAgilityPack.HtmlDocument
  Private ReadOnly writer As New Text.StringBuilder

  Friend ReadOnly Property Text As String
    Get
      Return writer.ToString
    End Get
  End Property

  Public Function OpenNew(replaceInHistory As Boolean) As HtmlDocument
    Return New HtmlDocument
  End Function

  Public Sub Write(text As String)
    writer.Append(text)
    doc.LoadHtml(writer.ToString)
  End Sub

  ''' <summary>The a and area elements that have an href.</summary>
  Public ReadOnly Property Links As HtmlElementCollection
    Get
      Return New HtmlElementCollection(doc.DocumentNode.Descendants.Where(
        Function(n) (n.Name = "a" OrElse n.Name = "area") AndAlso n.Attributes.Contains("href")))
    End Get
  End Property

  Public Function GetElementsByTagName(tagName As String) As HtmlElementCollection
    Return New HtmlElementCollection(doc.DocumentNode.Descendants(tagName.ToLowerInvariant))
  End Function
End Class

Partial Friend Class HtmlElement
  Private ReadOnly node As HtmlNode

  Friend Sub New(node As HtmlNode)
    Me.node = node
  End Sub

  ''' <summary>
  ''' As the browser does: "" for a missing attribute, "className" names the class attribute,
  ''' entities decoded, and a root-relative href comes back as "about:/...".
  ''' </summary>
  Public Function GetAttribute(attributeName As String) As String
    Dim name As String = If(String.Equals(attributeName, "className", StringComparison.OrdinalIgnoreCase), "class", attributeName)
    Dim value As String = HtmlEntity.DeEntitize(node.GetAttributeValue(name, ""))
    If String.Equals(name, "href", StringComparison.OrdinalIgnoreCase) AndAlso value.StartsWith("/") AndAlso Not value.StartsWith("//") Then
      value = "about:" & value
    End If
    Return value
  End Function

  Public ReadOnly Property InnerText As String
    Get
      Return HtmlEntity.DeEntitize(node.InnerText)
    End Get
  End Property

  Public ReadOnly Property Parent As HtmlElement
    Get
      Return If(node.ParentNode Is Nothing, Nothing, New HtmlElement(node.ParentNode))
    End Get
  End Property

  Public Function GetElementsByTagName(tagName As String) As HtmlElementCollection
    Return New HtmlElementCollection(node.Descendants(tagName.ToLowerInvariant))
  End Function
End Class

Partial Friend Class HtmlElementCollection
  Implements IEnumerable(Of HtmlElement)

  Private ReadOnly items As List(Of HtmlElement)

  Friend Sub New(nodes As IEnumerable(Of HtmlNode))
    items = nodes.Select(Function(n) New HtmlElement(n)).ToList
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return items.Count
    End Get
  End Property

  Default Public ReadOnly Property Item(index As Integer) As HtmlElement
    Get
      Return items(index)
    End Get
  End Property

  Public Function GetEnumerator() As IEnumerator(Of HtmlElement) Implements IEnumerable(Of HtmlElement).GetEnumerator
    Return items.GetEnumerator
  End Function

  Private Function GetEnumeratorUntyped() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function
End Class
