' Stand-in for the page view of System.Windows.Forms.WebBrowser (no engine under Mono): shows a loaded page as its title and the fields of its first form, whose own submit buttons send it.
Imports System.Text

Partial Friend Class WebBrowser
  Private pageForm As HtmlElement

  Public Sub New()
    FlowDirection = FlowDirection.TopDown
    WrapContents = False
    AutoScroll = True
  End Sub

  ''' <summary>
  ''' Shows the title, then each named field of the first form as a label and a text box, and each
  ''' submit input as a button that sends the form.
  ''' </summary>
  Private Sub ShowPage()
    Controls.Clear()
    Controls.Add(New Label With {.AutoSize = True, .Text = DocumentTitle})
    Dim forms = doc.GetElementsByTagName("form")
    pageForm = If(forms.Count = 0, Nothing, forms(0))
    If pageForm Is Nothing Then Return
    For Each element In pageForm.GetElementsByTagName("input")
      Dim type = element.GetAttribute("type").ToLowerInvariant()
      Dim name = element.GetAttribute("name")
      If type = "submit" Then
        Dim value = element.GetAttribute("value")
        Dim button As New Button With {.AutoSize = True, .Text = If(value = "", "Submit", value)}
        AddHandler button.Click, Sub() Submit(name, value)
        Controls.Add(button)
      ElseIf type <> "hidden" AndAlso name <> "" Then
        Controls.Add(New Label With {.AutoSize = True, .Text = name})
        Controls.Add(New TextBox With {.Name = name, .Width = 300, .Text = element.GetAttribute("value"), .UseSystemPasswordChar = (type = "password")})
      End If
    Next
  End Sub

  ''' <summary>
  ''' Sends the form to its action: hidden values as given, the other fields as typed, and the name
  ''' and value of the submit input that was clicked.
  ''' </summary>
  Private Sub Submit(ByVal submitName As String, ByVal submitValue As String)
    Dim pairs As New List(Of String)
    For Each element In pageForm.GetElementsByTagName("input")
      Dim name = element.GetAttribute("name")
      If name = "" OrElse element.GetAttribute("type").ToLowerInvariant() = "submit" Then Continue For
      Dim fields = Controls.Find(name, False)
      pairs.Add(Uri.EscapeDataString(name) & "=" & Uri.EscapeDataString(If(fields.Length = 0, element.GetAttribute("value"), fields(0).Text)))
    Next
    If submitName <> "" Then pairs.Add(Uri.EscapeDataString(submitName) & "=" & Uri.EscapeDataString(submitValue))
    Dim query = String.Join("&", pairs)
    Dim action = New Uri(Url, pageForm.GetAttribute("action"))
    If String.Equals(pageForm.GetAttribute("method"), "post", StringComparison.OrdinalIgnoreCase) Then
      Navigate(action, Nothing, Encoding.UTF8.GetBytes(query), "Content-Type: application/x-www-form-urlencoded" & vbCrLf)
    Else
      Navigate(action.GetLeftPart(UriPartial.Path) & "?" & query)
    End If
  End Sub
End Class
