' Stand-in for Internet Explorer's shared list of open tabs: kept in a file, so every process sees the same tabs.

''' <summary>
''' One open tab: its window, address and page. The file holds a line per tab, in the order the
''' tabs were opened: window id, tab id, URL and the Base64 UTF-8 HTML, separated by tabs.
''' </summary>
Friend Class TabState
    Friend Property WindowId As String
    Friend Property TabId As String
    Friend Property Url As String
    Friend Property Html As String

    Private Shared ReadOnly StateFile As String = Path.Combine(Path.GetTempPath(), "InternetExplorer.tabs")

    Friend Shared Function Load() As List(Of TabState)
        Dim tabs As New List(Of TabState)
        If File.Exists(StateFile) Then
            For Each line As String In File.ReadAllLines(StateFile)
                Dim f() As String = line.Split(ControlChars.Tab)
                tabs.Add(New TabState With {.WindowId = f(0), .TabId = f(1), .Url = f(2),
                                            .Html = Text.Encoding.UTF8.GetString(Convert.FromBase64String(f(3)))})
            Next
        End If
        Return tabs
    End Function

    Friend Shared Sub Save(tabs As List(Of TabState))
        File.WriteAllLines(StateFile, tabs.Select(Function(t) String.Join(ControlChars.Tab, t.WindowId, t.TabId, t.Url,
                                                                          Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(t.Html)))))
    End Sub

    ''' <summary>The tab with this id, or Nothing once it is closed (or before it loaded a page).</summary>
    Friend Shared Function Find(tabs As List(Of TabState), tabId As String) As TabState
        Return tabs.Find(Function(t) t.TabId = tabId)
    End Function
End Class
