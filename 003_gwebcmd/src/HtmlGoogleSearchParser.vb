' Extracts search result entries from a saved results page and writes them as semicolon-separated
' rows or into a two-dimensional array. The HTML is loaded into a WinForms WebBrowser so the
' browser builds the DOM. Each ol element is then classified by its id or its parent's id and
' passed to ParseResultsOL or ParseAdsOL. Each qualifying li becomes a ResultItem, numbered from 1
' within its own list. ExtractURL unwraps redirect links and FormatDescription flattens line
' breaks.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Generic

Friend NotInheritable Class HtmlGoogleSearchParser

    Private Sub New()
    End Sub

    Friend Shared Sub ParseAndPrintPage(htmlFileName As String, inputEncoding As System.Text.Encoding, outputFileName As String, outputEncoding As System.Text.Encoding)
        ' A null encoding falls back to Encoding.Default.
        Dim text As String = IO.File.ReadAllText(htmlFileName, If(inputEncoding Is Nothing, System.Text.Encoding.Default, inputEncoding))
        Dim data As List(Of ResultItem) = New List(Of ResultItem)()
        ParsePage(text, data)

        PrintFile(outputFileName, outputEncoding, data)
    End Sub

    Friend Shared Sub PrintFile(outputFileName As String, outputEncoding As System.Text.Encoding, data As List(Of ResultItem))
        ' The file is overwritten, not appended to; the header's column order matches
        ' ResultItem.ToCsv.
        Dim sw As IO.StreamWriter = New IO.StreamWriter(outputFileName, False, outputEncoding)
        sw.WriteLine("AdWordsPosition;Position;Title;Url;DisplayUrl;Description")

        For Each ri In data
            sw.WriteLine(ri.ToCsv(";"c))
        Next

        sw.Close()
    End Sub

    ''' <summary>
    ''' Column 0 to 6 is the first dimension and rows are the second, with row 0 holding headers. A
    ''' null array, or one whose first dimension has length 1, is rebuilt with headers. Otherwise
    ''' rows are appended, growing only the last dimension as ReDim Preserve requires. Example: a
    ''' 7x4 array and 2 items give rows 4 and 5.
    ''' </summary>
    Friend Shared Sub ParsePage(text As String, ByRef data As Object(,))
        Dim dataList As List(Of ResultItem) = New List(Of ResultItem)()
        ParsePage(text, dataList)

        Dim j As Integer

        If data Is Nothing OrElse data.GetLength(0) = 1 Then
            ' Bounds are inclusive: 7 columns and one header row plus one row per item.
            ReDim data(6, dataList.Count)
            j = 0
            data(0, j) = "_RowNum"
            data(1, j) = "AdWordsPosition"
            data(2, j) = "Position"
            data(3, j) = "Title"
            data(4, j) = "Url"
            data(5, j) = "DisplayUrl"
            data(6, j) = "Description"
        Else
            j = data.GetLength(1) - 1
            ReDim Preserve data(data.GetLength(0) - 1, data.GetLength(1) - 1 + dataList.Count)
        End If

        For Each ri In dataList
            j += 1
            ' Column 0 carries a running row number that continues across appends.
            data(0, j) = j
            data(1, j) = ri.AdWordsPosition
            data(2, j) = ri.Position
            data(3, j) = ri.Title
            data(4, j) = ri.Url
            data(5, j) = ri.DisplayUrl
            data(6, j) = ri.Description
        Next
    End Sub

    Friend Shared Sub ParsePage(text As String, data As List(Of ResultItem))
        ' The WebBrowser control must be created on an STA thread.
        Using wb As New WebBrowser()
            ' Loading an empty page gives the control a Document to call OpenNew on.
            wb.DocumentText = ""

            wb.ScriptErrorsSuppressed = True

            ' OpenNew(True) replaces that document, and Write parses the page text into it.
            Dim doc As HtmlDocument = wb.Document.OpenNew(True)
            doc.Write(text)

            If Not ParsePage(doc, data) Then
                Return
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Returns False for a null document or list, or when no ol collection comes back. Otherwise it
    ''' returns True, even when nothing was added.
    ''' </summary>
    Friend Shared Function ParsePage(doc As HtmlDocument, data As List(Of ResultItem)) As Boolean
        If doc Is Nothing Then
            Return False
        End If

        If data Is Nothing Then
            Return False
        End If

        Dim id As String

        Dim ols As HtmlElementCollection = doc.GetElementsByTagName("ol")

        If ols Is Nothing Then
            Return False
        End If

        For Each ol As HtmlElement In ols
            id = ol.GetAttribute("id")
            ' "rso" lists are results and "ab-ctls" is skipped. Any other ol counts as results
            ' when its parent's id is "ires", and as ads otherwise.
            Select Case id
                Case "rso"
                    ParseResultsOL(ol, data)
                Case "ab-ctls"
                Case Else
                    Dim pid As String = ol.Parent.GetAttribute("id")

                    If pid = "ires" Then
                        ParseResultsOL(ol, data)
                    Else
                        ParseAdsOL(ol, data)
                    End If
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads the class attribute as "className", the name the MSHTML DOM exposes. The "g" check is
    ''' a substring test, so any class name containing that letter passes unless it contains
    ''' "obcontainer".
    ''' </summary>
    Private Shared Sub ParseResultsOL(ol As HtmlElement, data As List(Of ResultItem))
        Dim position As Integer = 0

        ' GetElementsByTagName searches all descendants, so li elements in nested lists are
        ' counted too.
        Dim lis As HtmlElementCollection = ol.GetElementsByTagName("li")
        Dim className As String

        For Each li As HtmlElement In lis
            className = li.GetAttribute("className")
            If className IsNot Nothing AndAlso className.Contains("g") AndAlso Not className.Contains("obcontainer") Then
                Dim item As ResultItem = New ResultItem()

                position += 1
                item.Position = position

                Dim aList As HtmlElementCollection = li.GetElementsByTagName("a")
                If aList IsNot Nothing AndAlso aList.Count > 0 Then
                    ' The first link supplies URL and title, and the first cite supplies the
                    ' display URL.
                    Dim a As HtmlElement = aList(0)

                    item.Url = ExtractURL(a.GetAttribute("href"))
                    item.Title = a.InnerText
                End If

                Dim citeList As HtmlElementCollection = li.GetElementsByTagName("cite")
                If citeList IsNot Nothing AndAlso citeList.Count > 0 Then
                    Dim cite As HtmlElement = citeList(0)
                    item.DisplayUrl = cite.InnerText
                End If

                Dim spans As HtmlElementCollection = li.GetElementsByTagName("span")
                For Each span As HtmlElement In spans
                    className = span.GetAttribute("className")
                    If className IsNot Nothing AndAlso className.Contains("st") Then
                        ' Later matching spans overwrite earlier ones, so the last span whose
                        ' class contains "st" gives the description.
                        item.Description = FormatDescription(span.InnerText)
                    End If
                Next

                data.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles ad lists: an li qualifies when its class contains "ads-ad". Every link whose id
    ''' contains "vs" sets Url and Title, so the last such link wins.
    ''' </summary>
    Private Shared Sub ParseAdsOL(ol As HtmlElement, data As List(Of ResultItem))
        Dim position As Integer = 0

        Dim lis As HtmlElementCollection = ol.GetElementsByTagName("li")
        Dim className As String

        For Each li As HtmlElement In lis
            className = li.GetAttribute("className")
            If className IsNot Nothing AndAlso className.Contains("ads-ad") Then
                Dim item As ResultItem = New ResultItem()

                position += 1
                item.Position = position

                Dim aList As HtmlElementCollection = li.GetElementsByTagName("a")
                If aList IsNot Nothing AndAlso aList.Count > 0 Then
                    For Each a As HtmlElement In aList
                        Dim id As String = a.GetAttribute("id")

                        If id.Contains("vs") Then
                            item.Url = ExtractURL(a.GetAttribute("href"))
                            item.Title = a.InnerText

                            ' The third character of the id selects the placement; any other value
                            ' leaves AdWordsPosition as Nothing.
                            Select Case id(2)
                                Case "0"
                                    item.AdWordsPosition = "top"
                                Case "1"
                                    item.AdWordsPosition = "right"
                                Case "3"
                                    item.AdWordsPosition = "bottom"
                                Case Else
                            End Select
                        End If
                    Next
                End If

                Dim citeList As HtmlElementCollection = li.GetElementsByTagName("cite")
                If citeList IsNot Nothing AndAlso citeList.Count > 0 Then
                    Dim cite As HtmlElement = citeList(0)
                    item.DisplayUrl = cite.InnerText
                End If

                Dim divs As HtmlElementCollection = li.GetElementsByTagName("div")
                For Each div As HtmlElement In divs
                    className = div.GetAttribute("className")
                    If className IsNot Nothing AndAlso className.Contains("ads-creative") Then
                        ' The last div whose class contains "ads-creative" gives the description.
                        item.Description = FormatDescription(div.InnerText)
                    End If
                Next

                data.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns CR and LF into spaces, then makes one pass over double spaces. "a\r\nb" becomes "a  b"
    ''' and then "a b", while four spaces in a row become two.
    ''' </summary>
    Private Shared Function FormatDescription(value As String) As String
        If value Is Nothing Then
            Return value
        End If

        Return value.Replace(ControlChars.Lf, " "c).Replace(ControlChars.Cr, " "c).Replace("  ", " ")
    End Function

    ''' <summary>
    ''' Cuts the link at "&amp;sa=". If "/url?q=http" is then present, everything through "/url?q="
    ''' is dropped, so "/url?q=" + target + "&amp;sa=" + rest yields target. Without "&amp;sa=", the
    ''' link is returned unchanged, and no percent-decoding is done.
    ''' </summary>
    Private Shared Function ExtractURL(url As String) As String
        If String.IsNullOrEmpty(url) Then
            Return url
        End If

        Dim index As Integer = url.IndexOf("&sa=", StringComparison.Ordinal)
        If index < 0 Then
            Return url
        End If

        url = url.Substring(0, index)

        index = url.IndexOf("/url?q=http", StringComparison.Ordinal)
        If index < 0 Then
            Return url
        End If

        url = url.Substring(index + "/url?q=".Length)
        Return url
    End Function
End Class
