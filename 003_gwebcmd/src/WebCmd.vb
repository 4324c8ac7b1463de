' Drives the command-line tool's three jobs: downloading web pages to text files, turning web or
' local text data into CSV, and cleaning saved HTML. Each public entry point takes either one URL
' or file pattern, or an "@" task file whose rows supply per-row values that the command-line
' arguments override. Web jobs load auth data first, make the requests through WebDataClient, show
' the connection dialog on any non-200 status and retry once, then save auth data. Progress goes
' to the console through Echo, and failures set Environment.ExitCode. The static Echo flags and
' the formatter's Append flag carry state from one row or file to the next.
Imports System.Text
Imports System.Windows.Forms

Friend NotInheritable Class WebCmd
    Private Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Runs only in DEBUG builds, and writes nothing when WebDataClient holds no debug text.
    ''' </summary>
    <System.Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintDebugTextToConsole(ByVal fileName As String, ByVal outputEncoding As Encoding)
        If String.IsNullOrEmpty(WebDataClient.DebugText) Then
            Return
        End If
        CommandLine.WriteAllText(fileName, WebDataClient.DebugText, outputEncoding)
    End Sub
    ''' <summary>
    ''' Resolved against the current directory, so the auth file follows the working directory
    ''' rather than the executable.
    ''' </summary>
    Private Shared Function GetAuthDataFileName() As String
        Return IO.Path.GetFullPath("UserAuthData.txt")
    End Function
    Private Shared Function GetUserOAuthProviderFileName() As String
        Return IO.Path.GetFullPath("UserOAuthProviders.txt")
    End Function
    ''' <summary>
    ''' The app-wide provider list sits next to the executable, found from the assembly's CodeBase
    ''' URI, while the user list is relative to the working directory.
    ''' </summary>
    Private Shared Function GetAppOAuthProviderFileName() As String
        Dim appExe As System.Uri = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        Dim appDirectory As String = IO.Path.GetDirectoryName(appExe.LocalPath)
        Return appDirectory + "\AppOAuthProviders.txt"
    End Function
    Private Shared Sub LoadAuthData()
        WebAuthClient.LoadOAuthProvidersFromJsonFile(GetAppOAuthProviderFileName()) ' should be before to load user OAuth providers
        WebAuthClient.LoadOAuthProvidersFromJsonFile(GetUserOAuthProviderFileName())
        WebAuthClient.LoadAuthDataFromFile(GetAuthDataFileName()) ' pass, datetime of token issued, etc
    End Sub
    ''' <summary>
    ''' Auth data is written on every save, but the user provider file is rewritten only when
    ''' providers changed; the app-wide provider file is never written here.
    ''' </summary>
    Private Shared Sub SaveAuthData()
        WebAuthClient.SaveAuthDataToFile(GetAuthDataFileName())

        If WebAuthClient.HasOAuthProviderChanges Then
            WebAuthClient.SaveOAuthProvidersToJsonFile(GetUserOAuthProviderFileName(), True)
        End If
    End Sub
    ''' <summary>
    ''' Falls back to the current culture when the appCulture setting is empty or names an unknown
    ''' culture.
    ''' </summary>
    Friend Shared Function GetAppCulture() As Globalization.CultureInfo
        Dim sAppCulture As String = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
        If (String.IsNullOrEmpty(sAppCulture)) Then Return Globalization.CultureInfo.CurrentCulture
        Dim locale As Globalization.CultureInfo
        Try
            locale = Globalization.CultureInfo.GetCultureInfo(sAppCulture)
        Catch ex As Globalization.CultureNotFoundException
            locale = Globalization.CultureInfo.CurrentCulture
        End Try
        Return locale
    End Function
    ''' <summary>
    ''' Help text and localized strings are loaded from the executable's directory before the dialog
    ''' opens. The Finally block disposes the form on every path, including the early Return.
    ''' </summary>
    Private Shared Function RunConnectionWizard(ByVal url As String) As DialogResult
        Dim wzAuth As FormConnect = Nothing
        Try
            wzAuth = New FormConnect
            wzAuth.ShowInTaskbar = True
            wzAuth.ConnectionData.Url = url

            Dim appExe As System.Uri = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            Dim appDirectory As String = IO.Path.GetDirectoryName(appExe.LocalPath)
            Dim locale As Globalization.CultureInfo = GetAppCulture()

            AppHelp.Load(appDirectory, "gwebcmd", locale)
            LocalizationManager.Path = appDirectory + "\Languages"
            LocalizationManager.Load("gwebcmd-", locale)
            Windows.Forms.Application.EnableVisualStyles()
            Return wzAuth.ShowDialog()
        Catch ex As Net.WebException
            MsgBox(ex.Message)
            Return DialogResult.Abort
        Finally
            If Not wzAuth Is Nothing Then wzAuth.Dispose()
        End Try
    End Function
    Public Shared Property EchoUrl As Boolean = False
    Public Shared Property EchoInputFileName As Boolean = False
    Public Shared Property EchoOutputFileName As Boolean = False
    ''' <summary>
    ''' Prints one console line of at most 79 characters, keeping the status whole and cutting the
    ''' name. A status of more than 75 characters keeps no part of the name.
    ''' </summary>
    Friend Shared Sub Echo(ByVal name As String, ByVal status As String)
        Dim add As String
        If status Is Nothing Then
            status = String.Empty
            add = String.Empty
        Else
            add = " - " + status
        End If
        ' Example: a 100-character name with status "ok" gives 105 > 79, so it keeps 79-2-4 = 73
        ' name characters, then "... ok", 79 in all. With a null status the name is cut to 75
        ' characters plus "... ".
        If ((name.Length + add.Length) > 79) Then
            add = name.Substring(0, Math.Max(0, 79 - status.Length - 4)) + "... " + status ' length(name part) + length(status) + 4 = 79
        Else
            add = name + add
        End If
        Console.WriteLine(add)
    End Sub
    ''' <summary>
    ''' Prints one line for each enabled echo flag whose value is present, so up to three lines per
    ''' call. The error object is printed only when none of them was.
    ''' </summary>
    Private Shared Sub Echo(ByVal url As String, ByVal inputFileName As String, ByVal outputFileName As String, ByVal errorObject As String, ByVal status As String)
        Dim printed As Boolean = False
        If EchoUrl AndAlso Not String.IsNullOrEmpty(url) Then
            printed = True
            Echo(url, status)
        End If
        If EchoInputFileName AndAlso Not String.IsNullOrEmpty(inputFileName) Then
            Dim name As String = IO.Path.GetFileName(inputFileName)
            printed = True
            Echo(name, status)
        End If
        If EchoOutputFileName AndAlso Not String.IsNullOrEmpty(outputFileName) Then
            Dim name As String = IO.Path.GetFileName(outputFileName)
            printed = True
            Echo(name, status)
        End If
        If Not printed AndAlso Not String.IsNullOrEmpty(errorObject) Then
            Try
                ' A colon or backslash after the first character marks a path, so only its file
                ' name is shown, e.g. "C:\data\a.txt" prints as "a.txt". GetFileName can throw on
                ' invalid path characters; the catch then leaves the text as it is.
                If (errorObject.IndexOfAny({":"c, "\"c}) > 0) Then
                    errorObject = IO.Path.GetFileName(errorObject)
                End If
            Catch ex As Exception
            End Try
            Echo(errorObject, status)
        End If
    End Sub
    ''' <summary>
    ''' The input is read before the Try, so a read failure is not caught here. The output file is
    ''' deleted first because AppendAllText would otherwise add to old content.
    ''' </summary>
    Friend Shared Sub CleanHtml(ByVal inputFileName As String, ByRef inputEncoding As Encoding, ByVal outputFileName As String, ByVal outputEncoding As Encoding)
        Dim html As String = CommandLine.ReadAllText(inputFileName, inputEncoding)
        Try
            html = HtmlCleaner.GetPageHtml(html)
            If IO.File.Exists(outputFileName) Then
                IO.File.Delete(outputFileName)
            End If
            CommandLine.AppendAllText(outputFileName, html, outputEncoding)
            Echo(Nothing, inputFileName, outputFileName, Nothing, Nothing)
        Catch ex As Exception
            Echo(Nothing, Nothing, Nothing, inputFileName, "exception")
            Console.WriteLine(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' A URL starting with "@" names a task file, read as UTF-8 (code page 65001), with one URL per
    ''' row. Without "@", the single URL is loaded directly.
    ''' </summary>
    Friend Shared Sub WebToText(ByVal url As String, ByVal postData As String, ByVal accept As String, ByVal userAgent As String, ByVal timeout As Integer, ByVal pages As Integer, ByVal noLogon As Boolean, ByVal reLogon As Boolean, ByVal delay As Integer, ByVal fileName As String, ByVal outputEncoding As Encoding)
        If String.IsNullOrEmpty(url) Then
            Return
        End If

        LoadAuthData()

        WebDataClient.AutoLogon = Not noLogon

        If Not url.StartsWith("@"c, StringComparison.Ordinal) Then
            LoadWebToText(url, postData, accept, userAgent, timeout, pages, noLogon, reLogon, delay, fileName, outputEncoding)
            SaveAuthData()
            Return
        End If

        Dim tf As New TaskFile(url.Substring(1), Encoding.GetEncoding(65001))

        Dim indexURL As Integer
        ' A task file without a URL column ends the run with exit code 3.
        If Not tf.Columns.TryGetValue("URL", indexURL) Then
            Console.WriteLine(My.Resources.TaskFileMustHaveURL, tf.FileName)
            Environment.ExitCode = 3
            Return
        End If

        ' TryGetValue leaves 0 when the column is missing, so the "> 0" test below treats a
        ' missing column and a column at index 0 alike.
        Dim indexFileName As Integer 'output file name
        tf.Columns.TryGetValue("filename", indexFileName)
        Dim cmdLineFileName As String = fileName
        For r As Integer = 0 To tf.RowCount - 1
            url = tf.StringValue(r, indexURL)
            ' A command-line file name wins for every row; otherwise each row's filename value
            ' replaces the previous one.
            If String.IsNullOrEmpty(cmdLineFileName) AndAlso indexFileName > 0 Then
                fileName = tf.StringValue(r, indexFileName)
            End If
            If Not LoadWebToText(url, postData, accept, userAgent, timeout, pages, noLogon, reLogon, delay, fileName, outputEncoding) Then
            End If
        Next
        ' Auth data is saved once after all rows, not after each request.
        SaveAuthData()
    End Sub
    ''' <summary>
    ''' Follows next-page links from url until the page limit is reached, no next URL is found, or a
    ''' URL repeats; usedUrls stops link cycles. Returns False on the first page that fails, which
    ''' leaves the remaining pages unloaded.
    ''' </summary>
    Private Shared Function LoadWebToText(ByVal url As String, ByVal postData As String, ByVal accept As String, ByVal userAgent As String, ByVal timeout As Integer, ByVal pages As Integer, ByVal noLogon As Boolean, ByVal reLogon As Boolean, ByVal delay As Integer, ByVal fileName As String, ByVal outputEncoding As Encoding) As Boolean
        Dim nextUrl As String = url
        Dim pageNumber As Integer = 0
        Dim usedUrls As New HashSet(Of String)

        Dim parserParameters As New Generic.Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Parsers get a MaxDate five years ahead unless the product branch below narrows it.
        parserParameters("MaxDate") = Now.AddYears(5)
        ' When the code check fails, any page count above 2 becomes 2. Product 156 keeps the
        ' requested count, 157 is capped at 5 for search URLs, any other product or a failure
        ' reading the code caps it at 2.
        If Not DbRegRegistry.IsCodeOK() Then
            ' do not spend too much time for unregistered version
            If pages > 2 Then
                pages = 2
            End If
        Else
            Try
                Dim pc As New PCode(DbRegRegistry.ProductCode)
                Select Case pc.Product
                    Case 156
                    Case 157
                        If (url.IndexOf("google.com/search?", StringComparison.OrdinalIgnoreCase) > 0) Then
                            If (pages > 5) Then
                                pages = 5
                            End If
                        End If
                        If pages > 1 Then
                            ' Example: on 17 March, AddMonths(4) gives 17 July and AddDays(1-17)
                            ' moves it to 1 July, keeping the time of day.
                            parserParameters("MaxDate") = Now.AddMonths(4).AddDays(1 - Now.Day) ' begin of the month
                        End If
                    Case Else
                        If pages > 2 Then pages = 2
                End Select
            Catch ex As Exception
                If pages > 2 Then pages = 2
            End Try
        End If

        Dim status As Integer
        Dim parser As IParser = Nothing
        Do While Not String.IsNullOrEmpty(nextUrl) AndAlso Not usedUrls.Contains(nextUrl)
            url = nextUrl
            usedUrls.Add(url)
            Dim body As String = Nothing
            Dim responseCharacterSet As String = Nothing
            ' reLogon is checked on every page and forces status 401, so the connection dialog is
            ' shown before each request rather than after a failed one.
            If reLogon Then
                status = 401
            Else
                status = WebDataClient.GetWebText(url, postData, accept, userAgent, timeout, body, responseCharacterSet)
            End If

            ' The dialog opens on any non-200 status, and the request is retried once only when
            ' the user confirms with OK.
            If status <> 200 Then
                If RunConnectionWizard(url) = DialogResult.OK Then
                    status = WebDataClient.GetWebText(url, postData, accept, userAgent, timeout, body, responseCharacterSet)
                End If
            End If

            ' The old output is removed before the status check, so a failed request leaves no
            ' stale file behind.
            If IO.File.Exists(fileName) Then
                IO.File.Delete(fileName)
            End If

            If status <> 200 Then
                ' The HTTP status itself becomes the process exit code.
                Environment.ExitCode = status

                Echo(url, Nothing, fileName, url, WebDataClient.GetWebErrorMessage(status))

                Return False
            Else
                pageNumber = pageNumber + 1
                ' The parser is chosen from the first page's body only when more than one page is
                ' wanted. Example with pages = 3: pages 1 and 2 look up a next URL, and on page 3
                ' (3 < 3 is false) nextUrl becomes Nothing, which ends the loop. With pages = 1
                ' the parser stays Nothing.
                If pageNumber = 1 AndAlso pages > 1 Then
                    parser = WebDataLoad.GetParser(body, parserParameters)
                    parser.GetNextUrl(body, nextUrl)
                Else
                    If pageNumber < pages Then
                        parser.GetNextUrl(body, nextUrl)
                    Else
                        nextUrl = Nothing
                    End If
                End If
                ' outputEncoding is a ByVal copy, so the encoding picked for the first page is
                ' kept for every later page. The order is: caller's encoding, then the response
                ' charset, then detection from the body.
                If outputEncoding Is Nothing AndAlso Not String.IsNullOrEmpty(responseCharacterSet) Then
                    outputEncoding = Encoding.GetEncoding(responseCharacterSet)
                End If
                If outputEncoding Is Nothing Then
                    If parser Is Nothing Then
                        outputEncoding = WebDataLoad.DetectTextEncoding(body)
                    Else
                        If (TypeOf parser Is ParserXml) Then
                            outputEncoding = WebDataLoad.DetectXmlEncoding(body)
                        ElseIf (TypeOf parser Is ParserHtml) Then
                            outputEncoding = WebDataLoad.DetectHtmlEncoding(body)
                        End If
                    End If
                End If
                ' Cleaning needs a parser even for single-page downloads, so one is created here
                ' without parameters. A cleaner error is printed and the uncleaned body is written
                ' instead.
                If WebDataLoad.CleanHtml Then
                    If parser Is Nothing Then parser = WebDataLoad.GetParser(body, Nothing)
                    If (TypeOf parser Is ParserHtml) Then
                        Try
                            body = HtmlCleaner.GetPageHtml(body)
                        Catch ex As Exception
                            Console.WriteLine(ex.Message)
                        End Try
                    End If
                End If
                Dim pageFileName As String
                ' Page files are numbered when another new page will follow or when this is page 2
                ' or later. A download that ends after page 1 writes fileName itself.
                If pages > 1 AndAlso Not String.IsNullOrEmpty(nextUrl) AndAlso Not usedUrls.Contains(nextUrl) Then
                    pageFileName = WebDataLoad.GetPageFileName(fileName, pageNumber)
                ElseIf pageNumber > 1 Then
                    pageFileName = WebDataLoad.GetPageFileName(fileName, pageNumber)
                Else
                    pageFileName = fileName
                End If
                CommandLine.WriteAllText(pageFileName, body, outputEncoding)
                ' The echo shows fileName, not the numbered page file actually written.
                Echo(url, Nothing, fileName, Nothing, "ok")
                If delay > 0 Then
                    ' Thread.Sleep takes milliseconds, so delay pauses that long after each saved
                    ' page.
                    Threading.Thread.Sleep(delay)
                End If
            End If
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Has the same task-file handling as WebToText, plus optional add, csvfilename, rootpath and
    ''' pages columns. Every value given on the command line is captured before the loop and
    ''' overrides the row values.
    ''' </summary>
    Friend Shared Sub WebToCSV(ByVal url As String, ByVal postData As String, ByVal accept As String, ByVal userAgent As String, ByVal timeout As Integer, ByVal pages As Integer, ByVal noLogon As Boolean, ByVal reLogon As Boolean, ByVal delay As Integer, ByVal downloadFileName As String, ByVal csvFileName As String, ByVal outputEncoding As Encoding, ByVal formatter As OutputCsvFormatter, ByVal parserParameters As IDictionary(Of String, Object))
        If String.IsNullOrEmpty(url) Then
            Return
        End If

        LoadAuthData()

        WebDataClient.AutoLogon = Not noLogon

        If Not url.StartsWith("@"c, StringComparison.Ordinal) Then
            ' GetOutputFileName combines the download name with the CSV name to give the CSV
            ' target for this URL.
            Dim singleOutputFileName As String = CommandLine.GetOutputFileName(downloadFileName, csvFileName)

            LoadWebToCSV(url, postData, accept, userAgent, timeout, pages, noLogon, reLogon, delay, downloadFileName, singleOutputFileName, outputEncoding, formatter, parserParameters)
            SaveAuthData()
            Return
        End If

        Dim tf As New TaskFile(url.Substring(1), Encoding.GetEncoding(65001))


        Dim indexURL As Integer
        If Not tf.Columns.TryGetValue("URL", indexURL) Then
            Console.WriteLine(My.Resources.TaskFileMustHaveURL, tf.FileName)
            Environment.ExitCode = 3
            Return
        End If
        Dim indexAdd As Integer '#add
        tf.Columns.TryGetValue("add", indexAdd)
        Dim indexFileName As Integer 'output file name
        Dim indexCsvFileName As Integer 'output csv file name
        tf.Columns.TryGetValue("filename", indexFileName)
        tf.Columns.TryGetValue("csvfilename", indexCsvFileName)
        Dim indexRootPath As Integer
        tf.Columns.TryGetValue("rootpath", indexRootPath)
        Dim indexPages As Integer
        tf.Columns.TryGetValue("pages", indexPages)
        ' A command-line formatter.Add value wins. Otherwise each row's add value is written into
        ' the shared formatter.
        Dim cmdLineAdd As String = If(formatter Is Nothing, Nothing, formatter.Add)
        Dim cmdLineFileName As String = downloadFileName
        Dim cmdLineCsvFileName As String = csvFileName
        Dim pages0 As Integer = pages
        Dim rootPath0 As String = Nothing
        Dim value As Object = Nothing
        ' A RootPath given by the caller wins. Otherwise each row's rootpath is written into
        ' parserParameters, which must then be non-null.
        If Not parserParameters Is Nothing AndAlso parserParameters.TryGetValue("RootPath", value) Then
            rootPath0 = value
        End If
        Dim outputFileName As String

        For r As Integer = 0 To tf.RowCount - 1
            url = tf(r, indexURL)
            If Not formatter Is Nothing AndAlso String.IsNullOrEmpty(cmdLineAdd) AndAlso indexAdd > 0 Then
                formatter.Add = tf.StringValue(r, indexAdd)
            End If
            If String.IsNullOrEmpty(cmdLineFileName) AndAlso indexFileName > 0 Then
                downloadFileName = tf.StringValue(r, indexFileName)
            End If
            If String.IsNullOrEmpty(cmdLineCsvFileName) AndAlso indexCsvFileName > 0 Then
                csvFileName = tf.StringValue(r, indexCsvFileName)
            End If
            If String.IsNullOrEmpty(rootPath0) AndAlso indexRootPath > 0 Then
                parserParameters("RootPath") = tf.StringValue(r, indexRootPath)
            End If
            ' Row page counts apply only when the command line gave 0 and the current count is not
            ' negative.
            If pages0 = 0 AndAlso (pages >= 0) AndAlso indexPages > 0 Then pages = tf.IntegerValue(r, indexPages)
            outputFileName = CommandLine.GetOutputFileName(downloadFileName, csvFileName)
            If LoadWebToCSV(url, postData, accept, userAgent, timeout, pages, noLogon, reLogon, delay, downloadFileName, outputFileName, outputEncoding, formatter, parserParameters) Then
                ' After the first successful row into a command-line CSV, Append is set so later
                ' rows add to that file instead of deleting it.
                If Not formatter Is Nothing AndAlso Not String.IsNullOrEmpty(cmdLineCsvFileName) Then
                    formatter.Append = True
                End If
            End If
        Next
        SaveAuthData()
    End Sub
    ''' <summary>
    ''' Fetches and parses the URL into the result table through GetWebData, then prints it with the
    ''' formatter. parserParameters and formatter must both be non-null, since both are used without
    ''' checks.
    ''' </summary>
    Private Shared Function LoadWebToCSV(ByVal url As String, ByVal postData As String, ByVal accept As String, ByVal userAgent As String, ByVal timeout As Integer, ByVal pages As Integer, ByVal noLogon As Boolean, ByVal reLogon As Boolean, ByVal delay As Integer, ByVal downloadFileName As String, ByVal csvFileName As String, ByVal outputEncoding As Encoding, ByVal formatter As OutputCsvFormatter, ByVal parserParameters As IDictionary(Of String, Object)) As Boolean
        Dim result(0, 0) As Object
        LoadAuthData()
        ' Page capping and MaxDate follow the same rules as in LoadWebToText.
        parserParameters("MaxDate") = Now.AddYears(5)
        If Not DbRegRegistry.IsCodeOK() Then
            If pages > 2 Then pages = 2
        Else
            Try
                Dim pc As New PCode(DbRegRegistry.ProductCode)
                Select Case pc.Product
                    Case 156
                    Case 157
                        If (url.IndexOf("google.com/search?", StringComparison.OrdinalIgnoreCase) > 0) Then
                            If (pages > 5) Then
                                pages = 5
                            End If
                        End If
                        If pages > 1 Then
                            parserParameters("MaxDate") = Now.AddMonths(4).AddDays(1 - Now.Day) ' begin of the month
                        End If
                    Case Else
                        If pages > 2 Then pages = 2
                End Select
            Catch ex As Exception
                If pages > 2 Then pages = 2
            End Try
        End If
        Dim status As Integer
        If reLogon Then
            status = 401
        Else
            status = WebDataClient.GetWebData(url, postData, accept, userAgent, timeout, pages, parserParameters, result, downloadFileName, outputEncoding)
        End If

        ' Any non-200 status opens the connection dialog, and the request is retried once after
        ' OK.
        If status <> 200 Then
            If RunConnectionWizard(url) = DialogResult.OK Then
                status = WebDataClient.GetWebData(url, postData, accept, userAgent, timeout, pages, parserParameters, result, downloadFileName, outputEncoding)
            End If
        End If

        If status <> 200 Then
            Environment.ExitCode = status

            ' An HTTP failure prints status and message directly, bypassing the Echo flags, and
            ' returns before any CSV file is touched.
            Console.WriteLine("{0} {1}", status, WebDataClient.GetWebErrorMessage(status))

            Return False
        End If


        ' An existing CSV is deleted unless the formatter is appending from an earlier row.
        If IO.File.Exists(csvFileName) AndAlso Not formatter.Append Then
            IO.File.Delete(csvFileName)
        End If
        ' PrintCSV returning False is reported as missing required columns. The delay is applied
        ' in both branches.
        If Not formatter.PrintCSV(result, downloadFileName, csvFileName, outputEncoding) Then
            Echo(url, downloadFileName, csvFileName, downloadFileName, "no required columns")
            If delay > 0 Then
                System.Threading.Thread.Sleep(delay)
            End If
            Return False
        Else
            ' Counts the second dimension of the result less one, so a GetLength(1) of 11 is
            ' reported as "10 rows".
            Echo(url, downloadFileName, csvFileName, Nothing, String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} rows", result.GetLength(1) - 1))
            If delay > 0 Then
                System.Threading.Thread.Sleep(delay)
            End If
            Return True
        End If
    End Function
    Friend Shared Sub TextToCSV(ByVal textFileName As String, ByVal inputEncoding As Encoding, ByVal csvFileName As String, ByVal outputEncoding As Encoding, ByVal formatter As OutputCsvFormatter, ByVal parserParameters As IDictionary(Of String, Object))
        If String.IsNullOrEmpty(textFileName) Then
            Return
        End If
        ' For a plain name, wildcards are allowed only in the file-name part. A missing directory
        ' raises ArgumentException, and matching files are listed before any of them is converted.
        If Not textFileName.StartsWith("@"c, StringComparison.Ordinal) Then
            ' the fileName can contain wildcards * ?
            Dim path As String = IO.Path.GetDirectoryName(textFileName)

            If String.IsNullOrEmpty(path) Then path = Environment.CurrentDirectory
            If Not IO.Directory.Exists(path) Then Throw New ArgumentException(String.Format(System.Globalization.CultureInfo.InvariantCulture, "Directory {0} not exists", path))
            Dim dir As New IO.DirectoryInfo(path)
            Dim files As New Generic.List(Of String)
            For Each fi As IO.FileInfo In dir.GetFiles(IO.Path.GetFileName(textFileName))
                files.Add(fi.FullName)
            Next

            For Each fileName As String In files
                Dim text As String = CommandLine.ReadAllText(fileName, inputEncoding)
                Dim outputFileName As String = CommandLine.GetOutputFileName(fileName, csvFileName)
                TextToCSV(text, fileName, outputFileName, outputEncoding, formatter, parserParameters)
                ' When every file maps to the same CSV name, Append is set after the first file so
                ' later files add to it. formatter must be non-null here.
                If String.Equals(csvFileName, outputFileName) Then formatter.Append = True
            Next
        Else
            ' A task file must have a FileName column, or the run ends with exit code 3. Rows
            ' naming files that do not exist are skipped without a message.
            Dim tf As New TaskFile(textFileName.Substring(1), Encoding.GetEncoding(65001))
            Dim indexFileName As Integer
            If Not tf.Columns.TryGetValue("FileName", indexFileName) Then
                Console.WriteLine(My.Resources.TaskFileMustHaveFileName, tf.FileName)
                Environment.ExitCode = 3
                Return
            End If
            Dim indexAdd As Integer '#add
            tf.Columns.TryGetValue("add", indexAdd)
            tf.Columns.TryGetValue("filename", indexFileName)
            Dim indexCsvFileName As Integer
            tf.Columns.TryGetValue("csvfilename", indexCsvFileName)
            Dim indexRootPath As Integer
            tf.Columns.TryGetValue("rootpath", indexRootPath)
            Dim cmdLineAdd As String = If(formatter Is Nothing, Nothing, formatter.Add)
            Dim cmdLineCsvFileName As String = csvFileName
            Dim rootPath0 As String = Nothing
            Dim value As Object = Nothing
            If Not parserParameters Is Nothing AndAlso parserParameters.TryGetValue("RootPath", value) Then
                rootPath0 = value
            End If
            Dim outputFileName As String
            For r As Integer = 0 To tf.RowCount - 1
                textFileName = tf.StringValue(r, indexFileName)
                If Not IO.File.Exists(textFileName) Then
                    Continue For
                End If
                If Not formatter Is Nothing AndAlso String.IsNullOrEmpty(cmdLineAdd) AndAlso indexAdd > 0 Then
                    formatter.Add = tf.StringValue(r, indexAdd)
                End If

                If String.IsNullOrEmpty(cmdLineCsvFileName) AndAlso indexCsvFileName > 0 Then
                    csvFileName = tf.StringValue(r, indexCsvFileName)
                End If
                If String.IsNullOrEmpty(rootPath0) AndAlso indexRootPath > 0 Then
                    parserParameters("RootPath") = tf.StringValue(r, indexRootPath)
                End If


                Dim text As String = CommandLine.ReadAllText(textFileName, inputEncoding)
                outputFileName = CommandLine.GetOutputFileName(textFileName, csvFileName)
                ' Append is set only after a successful conversion into a CSV name given on the
                ' command line.
                If TextToCSV(text, textFileName, outputFileName, outputEncoding, formatter, parserParameters) AndAlso Not formatter Is Nothing AndAlso Not String.IsNullOrEmpty(cmdLineCsvFileName) Then
                    formatter.Append = True
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Parses text into a table with GetTextData and writes it through the formatter. Returns True
    ''' only when rows were printed. result starts as a one-cell "No data" table before GetTextData
    ''' fills it.
    ''' </summary>
    Friend Shared Function TextToCSV(ByVal text As String, ByVal textFileName As String, ByVal outputFileName As String, ByVal outputEncoding As Encoding, ByVal formatter As OutputCsvFormatter, ByVal parserParameters As IDictionary(Of String, Object)) As Boolean
        Dim result(0, 0) As Object
        result(0, 0) = "No data"
        Dim status As Integer
        Try
            status = WebDataClient.GetTextData(text, parserParameters, result)
        Catch ex As Net.WebException
            Echo(Nothing, textFileName, outputFileName, textFileName, ex.Message)
            Return False
        End Try

        ' Deletion happens before the status check, so a failed parse also removes output left
        ' from an earlier run unless appending.
        If IO.File.Exists(outputFileName) AndAlso Not formatter.Append Then
            IO.File.Delete(outputFileName)
        End If

        If status <> 200 Then
            Environment.ExitCode = status
            Echo(Nothing, textFileName, outputFileName, textFileName, WebDataClient.GetWebErrorMessage(status))
            Return False
        End If
        ' Whether the source text carries a row-number column is decided again for each text,
        ' overwriting the formatter's earlier setting.
        formatter.HasRowNumber = ParserCsv.HasRowNum(text)
        If Not formatter.PrintCSV(result, textFileName, outputFileName, outputEncoding) Then
            Echo(Nothing, textFileName, outputFileName, textFileName, "no required columns")
            Return False
        Else
            Echo(Nothing, textFileName, outputFileName, Nothing, String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} rows", result.GetLength(1) - 1))
            Return True
        End If
    End Function
End Class
