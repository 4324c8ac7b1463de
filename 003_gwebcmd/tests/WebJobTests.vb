Imports System.Net
Imports System.Windows.Forms

''' <summary>
''' Issue 4: WebToText and WebToCSV against pages served from this test on 127.0.0.1, run as a
''' user runs gwebcmd.exe; the failed fetch runs WebCmd in this process to cancel its wizard.
''' </summary>
Public Class WebJobTests
    Implements IDisposable

    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly base As String
    Private ReadOnly pages As New Dictionary(Of String, String)
    ' Requests per path, the echo page answers with what it was sent.
    Private ReadOnly hits As New Concurrent.ConcurrentDictionary(Of String, Integer)

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        base = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        pages("page1.html") = "<html><body><table><tr><th>A</th><th>B</th><th>C</th></tr><tr><td>1</td><td>one</td><td>x</td></tr></table>" &
            "1 <a href=""BASE/page2.html?p=2"">2</a> <a href=""BASE/page3.html?p=3"">3</a></body></html>"
        pages("page2.html") = "<html><body><table><tr><th>A</th><th>B</th><th>C</th></tr><tr><td>2</td><td>two</td><td>y</td></tr></table>" &
            "<a href=""BASE/page1.html?p=1"">1</a> 2 <a href=""BASE/page3.html?p=3"">3</a></body></html>"
        pages("feed.xml") = "<feed xmlns=""http://www.w3.org/2005/Atom""><link rel=""next"" href=""BASE/feed2.xml""/><entry><id>1</id><title>a</title></entry><entry><id>2</id><title>b</title></entry></feed>"
        pages("feed2.xml") = "<feed xmlns=""http://www.w3.org/2005/Atom""><entry><id>3</id><title>c</title></entry></feed>"
        pages("links.json") = "{""links"":[{""rel"":""next"",""href"":""BASE/nolink.json""}],""items"":[{""id"":1}]}"
        pages("nolink.json") = "{""items"":[{""id"":2,""name"":""z""}]}"
        pages("odata.json") = "{""d"":{""results"":[{""id"":1,""name"":""x""},{""id"":2,""name"":""y""}],""__next"":""BASE/odata2.json""}}"
        pages("odata2.json") = "{""d"":{""results"":[{""id"":3,""name"":""z""}]}}"
        pages("data.csv") = "id;name" & vbLf & "1;x" & vbLf & "2;y" & vbLf
        pages("google.html") = "<html><body><div id=""ires""><ol><li class=""g""><h3><a href=""/url?q=http://example.org/a&amp;sa=U"">First &amp; best</a></h3>" &
            "<cite>example.org/a</cite><span class=""st"">About" & vbLf & " it</span></li><li class=""g obcontainer""><a href=""/x"">skip</a></li></ol></div>" &
            "<ol><li class=""ads-ad""><a id=""vs0p1"" href=""http://ads.example/"">Ad</a><cite>ads.example</cite><div class=""ads-creative"">Buy</div></li></ol></body></html>"
        listener.Prefixes.Add(base)
        listener.Start()
        listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(result As IAsyncResult)
        Dim c As HttpListenerContext
        Try
            c = listener.EndGetContext(result)
            listener.BeginGetContext(AddressOf Serve, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim name As String = c.Request.Url.AbsolutePath.TrimStart("/"c)
        hits.AddOrUpdate(name, 1, Function(k, n) n + 1)
        Dim body() As Byte
        If name = "echo" Then
            Dim sent As String = New StreamReader(c.Request.InputStream).ReadToEnd()
            c.Response.ContentType = "text/plain; charset=iso-8859-1"
            body = Encoding.GetEncoding(28591).GetBytes(String.Join("|", c.Request.HttpMethod, c.Request.ContentType, sent, c.Request.AcceptTypes?(0), c.Request.UserAgent, "Café"))
        ElseIf pages.ContainsKey(name) Then
            c.Response.ContentType = If(name.EndsWith(".html"), "text/html", "text/plain")
            body = Encoding.UTF8.GetBytes(pages(name).Replace("BASE/", base))
        Else
            c.Response.StatusCode = 404
            body = {}
        End If
        c.Response.OutputStream.Write(body, 0, body.Length)
        c.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

    Private Function Run(ByRef output As String, ParamArray args() As String) As Integer
        Return RunGwebcmd(folder, output, args)
    End Function

    Private Function Read(name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name))
    End Function

    <Fact>
    Public Sub WebToText_PostsWithOptionsAndSavesInResponseCharset()
        File.WriteAllText(Path.Combine(folder, "post.txt"), "a=1&b=x")
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "WebToText", base & "echo", "out.txt", "/PostData:post.txt", "/Accept:text/csv", "/UserAgent:A7", "/Timeout:5000", "/EchoUrl"))
        Assert.Equal(base & "echo - ok", output.Trim())
        ' Saved in the charset the server named (Latin-1: one byte for é).
        Dim bytes() As Byte = File.ReadAllBytes(Path.Combine(folder, "out.txt"))
        Assert.Equal("POST|application/x-www-form-urlencoded|a=1&b=x|text/csv|A7|Café", Encoding.GetEncoding(28591).GetString(bytes))
        ' Without a file the body goes to standard output.
        Assert.Equal(0, Run(output, "WebToText", base & "echo", "/PostData:q=2"))
        Assert.StartsWith("POST|application/x-www-form-urlencoded|q=2|application/atom+xml|", output)
    End Sub

    <Theory>
    <InlineData("page1.html", "p.html", "p-01.html|p-02.html", "<td>two</td>")>
    <InlineData("feed.xml", "p.xml", "p-01.xml|p-02.xml", "<title>c</title>")>
    <InlineData("links.json", "p.json", "p-01.json|p-02.json", """name"":""z""")>
    <InlineData("nolink.json", "p.json", "p-01.json", """name"":""z""")>
    Public Sub WebToText_PagesFollowNextLinks(start As String, name As String, files As String, lastText As String)
        Dim output As String = Nothing
        ' Unlicensed, /Pages:5 stays at 2.
        Assert.Equal(0, Run(output, "WebToText", base & start, name, "/Pages:5", "/CleanHtml", "/NoLogon"))
        Assert.Equal(files, String.Join("|", Directory.GetFiles(folder, "p*").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)))
        Assert.Contains(lastText, Read(files.Split("|"c).Last()))
        ' A page without a next link is fetched once.
        Assert.Equal(1, hits(start))
    End Sub

    <Fact>
    Public Sub WebToText_TaskFile()
        File.WriteAllText(Path.Combine(folder, "tasks.csv"), "URL;filename" & vbLf & base & "nolink.json;a.json" & vbLf & base & "feed2.xml;b.xml" & vbLf)
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "WebToText", "@tasks.csv", "/EchoOutputFileName"))
        Assert.Equal("a.json - ok" & vbLf & "b.xml - ok", output.Trim().Replace(vbCr, ""))
        Assert.Contains("<id>3</id>", Read("b.xml"))
        File.WriteAllText(Path.Combine(folder, "bad.csv"), "link;filename" & vbLf & base & "a;a.txt" & vbLf)
        Assert.Equal(3, Run(output, "WebToText", "@bad.csv"))
        Assert.Equal("The task file bad.csv must have a URL column.", output.Trim())
    End Sub

    <Theory>
    <InlineData("odata.json", """id"";""name""|1;""x""|2;""y""|3;""z""|")>
    <InlineData("feed.xml", """id"";""title""|1;""a""|2;""b""|3;""c""|")>
    <InlineData("page1.html", """A"";""B"";""C""|1;""one"";""x""|2;""two"";""y""|")>
    <InlineData("data.csv", """id"";""name""|1;""x""|2;""y""|")>
    Public Sub WebToCSV_AllPagesToOneCsv(start As String, expected As String)
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "WebToCSV", base & start, "raw.txt", "out.csv", "/Pages:2", "/EchoOutputFileName"))
        Assert.Equal(expected.Replace("|", vbCrLf), Read("out.csv"))
        Assert.Equal("out.csv - " & (expected.Split("|"c).Length - 2) & " rows", output.Trim())
        Assert.True(File.Exists(Path.Combine(folder, If(start = "data.csv", "raw.txt", "raw-02.txt"))))
    End Sub

    <Fact>
    Public Sub WebToCSV_TaskFileRowsAppendToCommandLineCsv()
        File.WriteAllText(Path.Combine(folder, "tasks.csv"), "URL;add;filename;csvfilename;rootpath;pages" & vbLf &
                          base & "odata.json;src=one;d1.json;c1.csv;;2" & vbLf & base & "data.csv;src=two;d2.csv;c2.csv;;1" & vbLf)
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "WebToCSV", "@tasks.csv", "all.csv", "/Pages:0"))
        Assert.Equal("""id"";""name"";""src""" & vbCrLf & "1;""x"";""one""" & vbCrLf & "2;""y"";""one""" & vbCrLf & "3;""z"";""one""" & vbCrLf &
                     "1;""x"";""two""" & vbCrLf & "2;""y"";""two""" & vbCrLf, Read("all.csv"))
        Assert.True(File.Exists(Path.Combine(folder, "d1-02.json")))
    End Sub

    <Fact>
    Public Sub WebToCSV_GoogleWebSearch()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "WebToCSV", base & "google.html", "g.csv", "/GoogleWebSearch"))
        Assert.Equal("""AdWordsPosition"";""Position"";""Title"";""Url"";""DisplayUrl"";""Description""" & vbCrLf &
                     ";1;""First & best"";""http://example.org/a"";""example.org/a"";""About it""" & vbCrLf &
                     """top"";1;""Ad"";""http://ads.example/"";""ads.example"";""Buy""" & vbCrLf, Read("g.csv"))
    End Sub

    ''' <summary>The wizard opened on a 404 is closed at once; the status becomes the exit code.</summary>
    <Fact>
    Public Sub WebToText_FailedFetchWizardCancelled()
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   ' The wizard of this thread only, cancelled as a user would.
                                   For Each f In Application.OpenForms.OfType(Of FormConnect)().Where(Function(w) Not w.InvokeRequired).ToList()
                                       f.CancelButton.PerformClick()
                                   Next
                               End Sub
        Dim console0 As TextWriter = Console.Out
        Dim output As New StringWriter()
        Dim cwd As String = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = folder
            Console.SetOut(output)
            timer.Start()
            WebCmd.WebToText(base & "missing.txt", Nothing, Nothing, Nothing, 0, 1, False, False, 0, Path.Combine(folder, "m.txt"), Nothing)
            Assert.Equal(404, Environment.ExitCode)
            Assert.Equal("missing.txt - NotFound", output.ToString().Trim())
            Assert.False(File.Exists(Path.Combine(folder, "m.txt")))
        Finally
            timer.Dispose()
            Console.SetOut(console0)
            Environment.CurrentDirectory = cwd
            Environment.ExitCode = 0
        End Try
    End Sub

End Class
