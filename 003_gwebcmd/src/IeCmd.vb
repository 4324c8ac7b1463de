' Drives Internet Explorer through COM automation to load web pages, optionally fill fields or
' send keystrokes, follow next-page links, and save each page's HTML to a file or hand it to a CSV
' formatter. IeToCSV is the entry point: a plain URL goes straight to LoadUrl, while a URL
' starting with "@" names a task file whose rows each supply a URL and optional per-row settings.
' LoadUrl loops over pages through OpenPage, which navigates a shared browser object and then has
' WaitPage find the tab showing the page by polling the shell's window list. Page HTML is not read
' in-process; GetIeText starts this same executable with the PrintIeText argument and captures its
' standard output. The ie and ieTab references travel ByRef down the whole chain, so one browser
' is reused across rows and pages and is quit once in IeToCSV's Finally block.
Imports System.IO
Imports System.Text

Friend NotInheritable Class IeCmd
    ''' <summary>
    ''' The private constructor keeps the class to shared members only.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Read by Echo; when set, the page URL is echoed through WebCmd.Echo after each saved file.
    ''' </summary>
    Public Shared Property EchoUrl As Boolean

    Public Shared Property EchoInputFileName As Boolean

    ''' <summary>
    ''' Read by Echo; when set, only the file part of each saved path is echoed, with its directory
    ''' stripped.
    ''' </summary>
    Public Shared Property EchoOutputFileName As Boolean

    ''' <summary>
    ''' When set, LoadUrl passes page text through HtmlCleaner.GetPageHtml before writing it; if
    ''' that throws, the message is printed and the uncleaned text is written.
    ''' </summary>
    Public Shared Property CleanHtml As Boolean

    ''' <summary>
    ''' Clears the set and refills it with every shell window's LocationURL, giving a snapshot that
    ''' GetNewIeTab later uses to tell new tabs from ones already open; windows whose property
    ''' access throws are skipped.
    ''' </summary>
    Friend Shared Sub GetOpenedUrls(urls As HashSet(Of String))
        urls.Clear()
        For Each ieTab As Object In CreateObject("Shell.Application").Windows
            Try
                urls.Add(ieTab.LocationURL)
            Catch ex As Exception
            End Try
        Next
    End Sub

    'Get an IETab for a URL
    Private Shared Function GetUrlIeTab(urls As HashSet(Of String), ByRef ie As Object, ByRef url As String) As Boolean
        ' An empty URL returns False without touching ie.
        If String.IsNullOrEmpty(url) Then
            Return False
        End If
        Dim ret As Boolean = False
        Dim surl As String = url & "/"
        For Each ieTab As Object In CreateObject("Shell.Application").Windows
            Try
                ' The loop does not exit on a match, so when several windows match, the last one
                ' enumerated becomes ie.
                If ieTab.LocationURL = url OrElse ieTab.LocationURL = surl Then
                    ret = True
                    ie = ieTab
                End If
            Catch ex As Exception
            End Try
        Next
    
        ' On no match the urls snapshot is left unchanged, so GetNewIeTab still sees the same
        ' baseline.
        If Not ret Then
            Return ret
        End If

        ' On a match every current window URL joins the set, so a later GetNewIeTab call will not
        ' mistake these tabs for new ones.
        For Each ieTab As Object In CreateObject("Shell.Application").Windows
            Try
                urls.Add(ieTab.LocationURL)
            Catch ex As Exception
            End Try
        Next
        Return ret
    End Function

    'Get a new ietab for a URL
    Private Shared Function GetNewIeTab(urls As HashSet(Of String), ByRef ie As Object, ByRef url As String) As Boolean
        ' Takes the first window whose URL is non-empty and absent from urls, but adds every such
        ' new URL to the set so repeated calls never return the same tab twice; url becomes the
        ' tab's actual address, which may differ from the one navigated to.
        Dim found As Boolean = False
        For Each ieTab As Object In CreateObject("Shell.Application").Windows
            Try
                Dim u As String = ieTab.LocationURL
                If Not String.IsNullOrEmpty(u) AndAlso Not urls.Contains(u) Then
                    urls.Add(u)
                    If Not found Then
                        found = True
                        ie = ieTab
                        url = u
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return found
    End Function

    'Create an IE instance
    Private Shared Function GetIE() As Object
        ' Tries a "new:" moniker with a class identifier first, swallowing its failure, then falls
        ' back to the InternetExplorer.Application ProgID; if both give Nothing, a resource
        ' message is thrown.
        Dim ie As Object = Nothing
        Try
            ie = GetObject("new:{D5E8041D-920F-45e9-B8FB-B1DEB82C6E5E}")
        Catch ex As Exception
        End Try
        If ie Is Nothing Then
            ie = CreateObject("InternetExplorer.Application")
        End If
        If ie Is Nothing Then
            Throw New Exception(My.Resources.IeIsNothing)
        End If
        Return ie
    End Function

    Friend Shared Sub IeToText(url As String,
                                fileName As String,
                                outputEncoding As Encoding,
                                ByVal actions As String,
                                pages As Integer, wait As Integer, delay As Integer)
        ' LoadUrl writes "MaxDate" into this dictionary, so an empty case-insensitive one is
        ' supplied; the CSV file name and formatter are Nothing, so pages are only saved to
        ' fileName.
        Dim parserParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        IeToCSV(url, fileName,
                Nothing, outputEncoding,
                actions, pages, wait, delay,
                Nothing, parserParameters)
    End Sub

    Friend Shared Sub IeToCSV(url As String,
                                downloadFileName As String,
                                csvFileName As String,
                                outputEncoding As Encoding,
                                ByVal actions As String,
                                pages As Integer, wait As Integer, delay As Integer,
                                ByVal formatter As OutputCsvFormatter,
                                parserParameters As IDictionary(Of String, Object))
        ' An empty URL returns without changing the exit code and without creating a browser.
        If String.IsNullOrEmpty(url) Then
            Return
        End If
        Dim ieTab As Object = Nothing
        Dim ie As Object = Nothing

        ' A wait of 0 means the 1000 ms default used by WaitPage.
        If wait = 0 Then
            wait = 1000
        End If

        Try
            ' A plain URL is loaded once; Return still runs the Finally block, so the browser is
            ' quit either way.
            If Not url.StartsWith("@", StringComparison.Ordinal) Then
                If Not LoadUrl(url, downloadFileName, csvFileName,
                               outputEncoding,
                               actions, pages, wait, delay,
                               formatter, parserParameters,
                               ie, ieTab) Then
                    Environment.ExitCode = 3
                End If
                Return
            End If
            ' The text after "@" is the task file name.
            Dim tf As New TaskFile(url.Substring(1), Encoding.GetEncoding(65001))
            Dim urlCol As Integer
            ' Without a URL column nothing can be loaded, so the file is rejected with exit code
            ' 3.
            If Not tf.Columns.TryGetValue("URL", urlCol) Then
                Console.WriteLine(My.Resources.TaskFileMustHaveURL, tf.FileName)
                Environment.ExitCode = 3
                Return
            End If

            Dim addCol, actionsCol, filenameCol, csvFilenameCol, rootPathCol, pagesCol As Integer

            ' TryGetValue leaves 0 for a missing column, and every check below treats index 0 as
            ' absent.
            tf.Columns.TryGetValue("add", addCol)
            tf.Columns.TryGetValue("actions", actionsCol)
            tf.Columns.TryGetValue("filename", filenameCol)
            tf.Columns.TryGetValue("csvFilename", csvFilenameCol)
            tf.Columns.TryGetValue("rootpath", rootPathCol)
            tf.Columns.TryGetValue("pages", pagesCol)

            ' The caller's values are kept apart so that, on every row, a value given by the
            ' caller wins and a column only fills a setting the caller left empty.
            Dim oAdd As String = If(formatter Is Nothing, Nothing, formatter.Add)
            Dim oAppend As Boolean = formatter Is Nothing OrElse formatter.Append
            Dim oActions As String = actions
            Dim oFilename As String = downloadFileName
            Dim oCsvFilename As String = csvFileName
            Dim oPages As Integer = pages
            Dim oRootpath As String = Nothing
            Dim value As Object = Nothing
            If Not parserParameters Is Nothing AndAlso parserParameters.TryGetValue("RootPath", value) Then
                oRootpath = CType(value, String)
            End If

            ' Rows run in order with one shared browser; a failing row sets exit code 3 but the
            ' remaining rows still run.
            For r As Integer = 0 To tf.RowCount - 1
                url = tf.StringValue(r, urlCol)
                If Not formatter Is Nothing AndAlso String.IsNullOrEmpty(oAdd) AndAlso addCol > 0 Then
                    formatter.Add = tf.StringValue(r, addCol)
                End If
                If String.IsNullOrEmpty(oActions) AndAlso actionsCol > 0 Then
                    actions = tf.StringValue(r, actionsCol)
                End If
                If String.IsNullOrEmpty(oFilename) AndAlso filenameCol > 0 Then
                    downloadFileName = tf.StringValue(r, filenameCol)
                End If
                If String.IsNullOrEmpty(oCsvFilename) AndAlso csvFilenameCol > 0 Then
                    csvFileName = tf.StringValue(r, csvFilenameCol)
                End If
                If String.IsNullOrEmpty(oRootpath) AndAlso rootPathCol > 0 Then
                    parserParameters("RootPath") = tf.StringValue(r, rootPathCol)
                End If
                ' With the caller's pages at 0, each row uses its pages column, or 1 if there is
                ' none; e.g. a column value of 3 gives three pages for that row.
                If oPages = 0 AndAlso pages >= 0 Then
                    pages = If(pagesCol > 0, tf.IntegerValue(r, pagesCol), 1)
                End If
                If Not LoadUrl(url, downloadFileName, csvFileName,
                                outputEncoding,
                                actions, pages, wait, delay,
                                formatter, parserParameters,
                                ie, ieTab) Then
                    Environment.ExitCode = 3
                End If
                ' LoadUrl turns Append on after each page; here it is reset, so with one
                ' caller-given CSV file every row appends to it, while per-row files fall back to
                ' the caller's original Append setting.
                If Not formatter Is Nothing Then
                    If Not String.IsNullOrEmpty(oCsvFilename) Then
                        formatter.Append = True
                    Else
                        formatter.Append = oAppend
                    End If
                End If
            Next
        Finally
            ' The found tab is quit in preference to the created instance; both references are
            ' cleared afterwards.
            If ieTab IsNot Nothing Then
                ieTab.Quit()
            ElseIf ie IsNot Nothing Then
                ie.Quit()
            End If
            ieTab = Nothing
            ie = Nothing
        End Try
    End Sub

    Private Shared Function LoadUrl(url As String, downloadFileName As String,
                                    csvFileName As String,
                                    outputEncoding As Encoding,
                                    actions As String,
                                    pages As Integer, wait As Integer, delay As Integer,
                                    formatter As OutputCsvFormatter,
                                    parserParameters As IDictionary(Of String, Object),
                                    ByRef ie As Object,
                                    ByRef ieTab As Object) As Boolean
        Dim urlList As New HashSet(Of String)()
        ' MaxDate defaults to five years ahead and reaches the parser through parserParameters.
        parserParameters("MaxDate") = DateAndTime.Now.AddYears(5)
        ' Without a valid code, on any failure reading it, or for a product other than the two
        ' listed, each URL is held to two pages with 30 s between them; product 156 keeps the
        ' caller's values.
        If DbRegRegistry.IsCodeOK Then
            Try
                Dim p As New PCode(DbRegRegistry.ProductCode)
                Select Case p.Product
                    Case 156
                    Case 157
                        Dim isGoogleWebSearch As Boolean = False
                        ' For product 157 a Google web search, flagged by parameter or detected in
                        ' the URL, is capped at five pages.
                        If Not parserParameters Is Nothing AndAlso
                            parserParameters.TryGetValue("GoogleWebSearch", isGoogleWebSearch) AndAlso
                            isGoogleWebSearch Then
                            If pages > 5 Then
                                pages = 5
                            End If
                        ElseIf url.IndexOf("google.com/search?", StringComparison.OrdinalIgnoreCase) > 0 AndAlso pages > 5 Then
                            pages = 5
                        End If
                        If pages > 1 Then
                            ' With several pages MaxDate becomes the first day of the month four
                            ' months ahead: on the 17th, AddMonths(4) then AddDays(1 - 17) moves
                            ' back 16 days to day 1.
                            parserParameters("MaxDate") =
                                DateAndTime.Now.AddMonths(4).AddDays(1 - DateAndTime.Now.Day)
                        End If
                    Case Else
                        If pages > 2 Then
                            pages = 2
                        End If
                        delay = 30000
                End Select
            Catch ex As Exception
                If pages > 2 Then
                    pages = 2
                End If
                delay = 30000
            End Try
        Else
            If pages > 2 Then
                pages = 2
            End If
            delay = 30000
        End If

        ' A pages value of 0 or less skips the loop, and the URL counts as loaded with nothing
        ' saved.
        For pageIndex As Integer = 1 To pages
            Dim text As String = Nothing
            ' OpenPage may replace url with the tab's actual address, which then feeds next-link
            ' detection and the echo.
            If Not OpenPage(ie, ieTab, url, text, wait) Then
                Console.WriteLine(My.Resources.NotFound,
                                  url.Substring(0, If(url.Length > 50, 50, url.Length)))
                ' The caller turns this False into exit code 3; only the first 50 characters of
                ' the URL are printed.
                Return False
            End If

            ' ExecuteActions may replace url and text with those of the page the actions lead to.
            If pageIndex = 1 Then
                'Execute the action only on the first page
                ExecuteActions(ieTab, url, text, wait, actions)
            End If

            Dim fileName As String
            If Not String.IsNullOrEmpty(downloadFileName) Then
                If pages > 1 Then
                    ' Each page gets its own file, e.g. "out.html" on page 2 becomes
                    ' "out-02.html".
                    fileName = GetPageFileName(downloadFileName, pageIndex)
                Else
                    fileName = downloadFileName
                End If
                ' An existing file is deleted before the page text is written to that path.
                If File.Exists(fileName) Then
                    File.Delete(fileName)
                End If
                Try
                    text = If(CleanHtml, HtmlCleaner.GetPageHtml(text), text)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
                CommandLine.WriteAllText(fileName, text, outputEncoding)
                Echo(url, fileName, "ok")
            End If

            If Not formatter Is Nothing Then
                WebCmd.TextToCSV(text, downloadFileName, csvFileName, outputEncoding, formatter, parserParameters)
                ' Later pages of the same URL append to the CSV the first page started.
                formatter.Append = True
            End If

            Dim nextUrl As String = Nothing
            ' The walk stops when no next link is found or when a link was already visited, which
            ' guards against pages linking in a cycle.
            HtmlNextPage.GetNextLink(text, url, nextUrl)
            If String.IsNullOrEmpty(nextUrl) Then
                Exit For
            End If

            If urlList.Contains(nextUrl) Then
                Exit For
            End If

            urlList.Add(nextUrl)
            url = nextUrl
            ' The delay falls between pages only, since the loop exits before sleeping when no
            ' next link exists.
            If delay > 0 Then
                Threading.Thread.Sleep(delay)
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' After an initial sleep of wait minus 100 ms, polls every 100 ms: polls 0 to 4 look for a tab
    ''' at the requested URL, polls 5 to 19 accept any new tab, and the 21st returns False; with
    ''' wait 1000 that is 900 ms plus at most 2.1 s.
    ''' </summary>
    Private Shared Function WaitPage(urls As HashSet(Of String), ByRef ieTab As Object, ByRef url As String, wait As Integer) As Boolean
        If wait > 100 Then
            Threading.Thread.Sleep(wait - 100)
        End If
        Dim n As Integer = 0
        Do
            Threading.Thread.Sleep(100)
            If n < 5 Then
                If GetUrlIeTab(urls, ieTab, url) Then
                    Exit Do
                End If
            ElseIf n < 20 Then
                If GetNewIeTab(urls, ieTab, url) Then
                    Exit Do
                End If
            Else
                Return False
            End If
            n += 1
        Loop While n <= 20
        Return True
    End Function

    ''' <summary>
    ''' Returns False when no tab can be found after navigating or when reading its text throws; ie,
    ''' ieTab and url are updated for the caller's next page.
    ''' </summary>
    Private Shared Function OpenPage(ByRef ie As Object, ByRef ieTab As Object, ByRef url As String, ByRef text As String, wait As Integer) As Boolean
        Dim urls As New HashSet(Of String)()

        ' The snapshot is taken before navigating so that WaitPage can recognise a tab opened by
        ' this navigation.
        GetOpenedUrls(urls)

        If ie Is Nothing OrElse ieTab Is Nothing Then
            ' An IE left from a page whose tab was not found is quit before a new one is made.
            If ie IsNot Nothing Then ie.Quit()
            ie = GetIE()
            ie.Navigate2(url)
            ie.Visible = True
        Else
            ' An existing tab is reused, with a flag value passed to Navigate2.
            ieTab.Navigate2(url, &H4000)
        End If

        If Not WaitPage(urls, ieTab, url, wait) Then
            Return False
        End If

        Try
            ' The HTML is read from the tab at the URL WaitPage settled on, through a separate
            ' process.
            GetIeText(url, text)
            Return True
        Catch ex As Exception
            Console.WriteLine("Open page:" & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Actions are separated by ";": an entry longer than 3 characters wrapped in braces is sent as
    ''' keystrokes to the foreground window, "id=value" sets the Value of the element with that id,
    ''' and anything else is ignored; e.g. "q=test;{Enter}" fills field q and presses Enter, then
    ''' the resulting page is awaited.
    ''' </summary>
    Friend Shared Function ExecuteActions(ByRef ieTab As Object, ByRef url As String, ByRef text As String, wait As Integer, ByVal actions As String) As Boolean
        If String.IsNullOrEmpty(actions) Then
            Return True
        End If
        Dim a() As String
        Dim i As Integer
        Try
            ' RemoveEmptyEntries makes stray separators such as ";;" harmless.
            a = actions.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim urls As New HashSet(Of String)()

            GetOpenedUrls(urls)

            i = 0

            For Each action As String In a
                i += 1
                If action.Length > 3 AndAlso action.StartsWith("{", StringComparison.Ordinal) AndAlso action.EndsWith("}", StringComparison.Ordinal) Then
                    My.Computer.Keyboard.SendKeys(action, True)
                    ' Enter before further actions pauses at least 1000 ms, or wait if longer, so
                    ' the next page can load first.
                    If String.Equals(action, "{Enter}", StringComparison.OrdinalIgnoreCase) AndAlso i < a.Length Then
                        Threading.Thread.Sleep(If(wait > 1000, wait, 1000))
                    End If
                ElseIf action.IndexOf("="c) > 0 Then
                    ' Splitting into at most two parts keeps any later "=" inside the value; an
                    ' entry starting with "=" fails the IndexOf > 0 test and is skipped.
                    Dim b() As String = action.Split(New Char() {"="c}, 2)
                    Dim o As Object = ieTab.document.getElementById(b(0))
                    ' Late-bound getElementById can yield DBNull rather than Nothing, so both are
                    ' checked before assigning.
                    If Not o Is Nothing AndAlso Not TypeOf (o) Is DBNull Then
                        o.Value = b(1)
                    End If
                End If
            Next
            ' After the actions, the page they produced is awaited and its text replaces the first
            ' page's text.
            If Not WaitPage(urls, ieTab, url, wait) Then
                Return False
            End If
            GetIeText(url, text)
            Return True
        Catch ex As Exception
            Console.WriteLine("Execute Actions:" & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Echoes a saved page as WebCmd does: the URL and the file name, each when its switch is on.
    ''' </summary>
    Private Shared Sub Echo(url As String, fileName As String, status As String)
        ' The status is passed through to WebCmd.Echo with both the URL and the file name.
        If EchoUrl Then WebCmd.Echo(url, status)
        If EchoOutputFileName Then WebCmd.Echo(Path.GetFileName(fileName), status)
    End Sub

    ''' <summary>
    ''' When the last dot comes after the last path separator the page number goes before the
    ''' extension, otherwise it is appended: "a.b\out" with page 3 becomes "a.b\out-03"; D2 pads to
    ''' two digits, so page 12 gives "-12".
    ''' </summary>
    Private Shared Function GetPageFileName(fileName As String, pageNumber As Integer) As String
        If String.IsNullOrEmpty(fileName) Then
            Return fileName
        End If
        Dim n As Integer = fileName.LastIndexOf("."c)
        If n < 0 OrElse n < fileName.LastIndexOfAny({"\"c, "/"c}) Then
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}-{1:D2}", fileName, pageNumber)
        Else
            Return fileName.Insert(n, String.Format(System.Globalization.CultureInfo.InvariantCulture, "-{0:D2}", pageNumber))
        End If
    End Function

    ''' <summary>
    ''' Runs in the child process started by GetIeText: finds the first window at the URL, waits up
    ''' to about 10 s (100 polls of 100 ms) while it is Busy, and prints its outerHTML to standard
    ''' output; with no matching window nothing is printed.
    ''' </summary>
    Friend Shared Sub PrintIeText(url As String)
        If String.IsNullOrEmpty(url) Then
            Return
        End If
        Dim surl As String = url & "/"
        For Each ieTab As Object In CreateObject("Shell.Application").Windows
            Try
                If ieTab.LocationURL = url OrElse ieTab.LocationURL = surl Then
                    Try
                        Dim n As Integer = 0
                        Do
                            n += 1
                            Threading.Thread.Sleep(100)
                            If n > 100 Then
                                Exit Do
                            End If
                        Loop While ieTab.Busy
                    Catch ex As Exception
                    End Try
                    Dim text As String = ieTab.Document.documentElement.outerHTML
                    Console.WriteLine(text)
                    Return
                End If
            Catch ex As Exception
                ' A window that throws prints its message and sets exit code 3, and the search
                ' continues with the next window.
                Console.WriteLine(ex.Message)
                Environment.ExitCode = 3
            End Try
        Next
    End Sub

    Friend Shared Sub GetIeText(url As String, ByRef text As String)
        Dim psi As New Diagnostics.ProcessStartInfo()
        psi.UseShellExecute = False
        psi.WorkingDirectory = Environment.CurrentDirectory
        ' Removing ".vshost" starts the real executable rather than the debugger's hosting
        ' process.
        psi.FileName = Environment.GetCommandLineArgs()(0).Replace(".vshost", "")

        ' The URL is wrapped in quotes so it arrives as one argument to PrintIeText.
        psi.Arguments = "PrintIeText """ & url & """"
        psi.RedirectStandardError = False
        psi.RedirectStandardOutput = True
        Try
            Dim proc As Diagnostics.Process = Diagnostics.Process.Start(psi)
            ' Standard output is read to the end before WaitForExit, so the child cannot block on
            ' a full output pipe.
            text = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit(10000)
            proc.Close()
        Catch ex2 As System.ComponentModel.Win32Exception

        Catch ex2 As ObjectDisposedException

        Catch ex As IO.FileNotFoundException

        End Try
    End Sub

    ''' <summary>
    ''' Calls to this and the following Test methods are only kept in builds where DEBUG is defined.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")>
    Friend Shared Sub TestOpenedUrls()
        ' For every open window prints the first 50 characters of its URL and the start of the
        ' text fetched from it.
        Dim urls As New HashSet(Of String)()
        GetOpenedUrls(urls)
        For Each url As String In urls
            Dim text As String = Nothing
            GetIeText(url, text)
            Console.WriteLine("{0}={1}",
                              url.Substring(0, If(url.Length > 50, 50, url.Length)),
                              If(String.IsNullOrEmpty(text), "Nothing", text.Substring(0, If(text.Length > 10, 10, text.Length - 1))))
        Next
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Friend Shared Sub TestTaskFile(fileName As String)
        ' Prints each column name with its index, then the URL of every row.
        Dim tf As New TaskFile(fileName, System.Text.Encoding.UTF8)
        For Each col As String In tf.Columns.Keys
            Console.WriteLine("{0}->{1}", col, tf.Columns(col))
        Next
        For r As Integer = 0 To tf.RowCount - 1
            Console.WriteLine(tf(r, "URL"))
        Next
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub TestMultipleTabs()
        Dim ie As Object = Nothing
        Dim ieTab As Object = Nothing

        ' All three pages share one ie and ieTab, so the second and third reuse the tab found for
        ' the first.
        For Each u As String In {"http://www.google.com", "http://www.bing.com", "http://www.yahoo.com"}
            Dim text As String = Nothing
            If OpenPage(ie, ieTab, u, text, 1000) Then
                Console.WriteLine("{0}={1}",
                                  u.Substring(0, If(u.Length > 50, 50, u.Length)),
                                  If(String.IsNullOrEmpty(text), "Nothing", text.Substring(0, If(text.Length > 10, 10, text.Length - 1))))
            Else
                Console.WriteLine("{0} not found",
                                  u.Substring(0, If(u.Length > 50, 50, u.Length)))
            End If
        Next

        If ieTab IsNot Nothing Then
            ieTab.Quit()
        ElseIf ie IsNot Nothing Then
            ie.Quit()
        End If
        ieTab = Nothing
        ie = Nothing

    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Friend Shared Sub Test(htmlFileName As String)
        ' Parses a saved HTML file with the Google search parser into "1.csv" using the system
        ' default encoding.
        HtmlGoogleSearchParser.ParseAndPrintPage(htmlFileName, System.Text.Encoding.Default, "1.csv", System.Text.Encoding.Default)
    End Sub

End Class
