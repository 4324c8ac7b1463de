''' <summary>
''' WebToText and WebToCSV against pages served from this test on 127.0.0.1, run as a
''' user runs gwebcmd.exe.
''' </summary>
Public Class WebJobTests
    Inherits WorkFolderTests

    ''' <summary>
    ''' Root address of the page server, which every test prefixes to a page name.
    ''' WebToCSV_AllPagesToOneCsv turns it back into "BASE/" in the saved CSV, so the expected text
    ''' does not depend on the port.
    ''' </summary>
    Private ReadOnly base As String

    Public Sub New()
        ' Arguments alternate between page name and body. The pages form chains of next links in
        ' several forms: HTML anchors, an Atom rel="next" link, a JSON links array, OData d.__next
        ' and an __next inside an array element. odata3 leads to a page with no results, and
        ' data.csv and nolink.json have no next page. page1 and page2 each also link to page3,
        ' which is never served.
        server = New PageServer(
            "page1.html", "<html><body><table><tr><th>A</th><th>B</th><th>C</th></tr><tr><td>1</td><td>one</td><td>x</td></tr></table>" &
                "1 <a href=""BASE/page2.html?p=2"">2</a> <a href=""BASE/page3.html?p=3"">3</a></body></html>",
            "page2.html", "<html><body><table><tr><th>A</th><th>B</th><th>C</th></tr><tr><td>2</td><td>two</td><td>y</td></tr></table>" &
                "<a href=""BASE/page1.html?p=1"">1</a> 2 <a href=""BASE/page3.html?p=3"">3</a></body></html>",
            "feed.xml", "<feed xmlns=""http://www.w3.org/2005/Atom""><link rel=""next"" href=""BASE/feed2.xml""/><entry><id>1</id><title>a</title></entry><entry><id>2</id><title>b</title></entry></feed>",
            "feed2.xml", "<feed xmlns=""http://www.w3.org/2005/Atom""><entry><id>3</id><title>c</title></entry></feed>",
            "links.json", "{""links"":[{""rel"":""next"",""href"":""BASE/nolink.json""}],""items"":[{""id"":1}]}",
            "nolink.json", "{""items"":[{""id"":2,""name"":""z""}]}",
            "odata.json", "{""d"":{""results"":[{""id"":1,""name"":""x""},{""id"":2,""name"":""y""}],""__next"":""BASE/odata2.json""}}",
            "odata2.json", "{""d"":{""results"":[{""id"":3,""name"":""z""}]}}",
            "odata3.json", "{""d"":{""results"":[{""id"":1}],""__next"":""BASE/odata4.json""}}",
            "odata4.json", "{""d"":{""results"":[]}}",
            "arr.json", "[{""id"":1},{""id"":2,""__next"":""BASE/arr2.json""}]",
            "arr2.json", "[{""id"":3}]",
            "data.csv", "id;name" & vbLf & "1;x" & vbLf & "2;y" & vbLf,
            "google.html", "<html><body><div id=""ires""><ol><li class=""g""><h3><a href=""/url?q=http://example.org/a&amp;sa=U"">First &amp; best</a></h3>" &
                "<cite>example.org/a</cite><span class=""st"">About" & vbLf & " it</span></li><li class=""g obcontainer""><a href=""/x"">skip</a></li></ol></div>" &
                "<ol><li class=""ads-ad""><a id=""vs0p1"" href=""http://ads.example/"">Ad</a><cite>ads.example</cite><div class=""ads-creative"">Buy</div></li></ol></body></html>")
        ' Read after the server is built, so that every test uses the port the server actually
        ' got.
        base = server.Url
    End Sub

    <Fact>
    Public Sub WebToText_PostsWithOptionsAndSavesInResponseCharset()
        ' The form body that /PostData reads when its value names a file in the work folder.
        Write("post.txt", "a=1&b=x")
        Dim output As String = Nothing
        ' /EchoUrl makes the program print the fetched address followed by " - ok", which the next
        ' assertion checks.
        Assert.Equal(0, Run(output, "WebToText", base & "echo", "out.txt", "/PostData:post.txt", "/Accept:text/csv", "/UserAgent:A7", "/Timeout:5000", "/EchoUrl"))
        Assert.Equal(base & "echo - ok", output.Trim())
        ' Saved in the charset the server named (Latin-1: one byte for é).
        Dim bytes() As Byte = File.ReadAllBytes(Path.Combine(folder, "out.txt"))
        ' The echo page joins method, content type, posted body, Accept and User-Agent with "|",
        ' so this one string shows that each option reached the request. The form-urlencoded
        ' content type appears even though no option set it.
        Assert.Equal("POST|application/x-www-form-urlencoded|a=1&b=x|text/csv|A7|Café", Encoding.GetEncoding(28591).GetString(bytes))
        ' Without a file the body goes to standard output.
        Assert.Equal(0, Run(output, "WebToText", base & "echo", "/PostData:q=2"))
        ' Here /PostData gives the body inline instead of a file name. The Accept slot reads
        ' application/atom+xml because no /Accept was passed. Only the start is compared because
        ' the user agent is the default one.
        Assert.StartsWith("POST|application/x-www-form-urlencoded|q=2|application/atom+xml|", output)
    End Sub

    ''' <summary>
    ''' Three starts have a next link and nolink.json has none. With more than one page, the given
    ''' name gets -01, -02 suffixes, and a single page keeps it as given (p.json).
    ''' </summary>
    <Theory>
    <InlineData("page1.html", "p.html", "p-01.html|p-02.html", "<td>two</td>")>
    <InlineData("feed.xml", "p.xml", "p-01.xml|p-02.xml", "<title>c</title>")>
    <InlineData("links.json", "p.json", "p-01.json|p-02.json", """name"":""z""")>
    <InlineData("nolink.json", "p.json", "p.json", """name"":""z""")>
    Public Sub WebToText_PagesFollowNextLinks(start As String, name As String, files As String, lastText As String)
        Dim output As String = Nothing
        ' Unlicensed, /Pages:5 stays at 2.
        Assert.Equal(0, Run(output, "WebToText", base & start, name, "/Pages:5", "/CleanHtml", "/NoLogon"))
        ' Names are sorted so the comparison does not depend on the order in which the file system
        ' lists files.
        Assert.Equal(files, String.Join("|", Directory.GetFiles(folder, "p*").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)))
        ' The last file holds the second page. For page1.html that is page2, whose table has
        ' "two".
        Assert.Contains(lastText, Read(files.Split("|"c).Last()))
        ' A page without a next link is fetched once.
        Assert.Equal(1, server.Hits(start))
    End Sub

    <Fact>
    Public Sub WebToText_TaskFile()
        ' A semicolon-separated task file with a header row. Each row gives a URL and the file its
        ' page is saved to.
        Write("tasks.csv", "URL;filename" & vbLf & base & "nolink.json;a.json" & vbLf & base & "feed2.xml;b.xml" & vbLf)
        Dim output As String = Nothing
        ' The "@" prefix makes the argument a task file. /EchoOutputFileName prints one "name -
        ' ok" line for each saved file.
        Assert.Equal(0, Run(output, "WebToText", "@tasks.csv", "/EchoOutputFileName"))
        ' Carriage returns are removed so the check holds whichever line ending the console output
        ' uses.
        Assert.Equal("a.json - ok" & vbLf & "b.xml - ok", output.Trim().Replace(vbCr, ""))
        Assert.Contains("<id>3</id>", Read("b.xml"))
        ' The header names "link" instead of "URL", so no task can be read.
        Write("bad.csv", "link;filename" & vbLf & base & "a;a.txt" & vbLf)
        ' Exit code 3 together with the message is how a task file without a URL column is
        ' reported.
        Assert.Equal(3, Run(output, "WebToText", "@bad.csv"))
        Assert.Equal("The task file bad.csv must have a URL column.", output.Trim())
    End Sub

    ''' <summary>
    ''' In each expected CSV, "|" stands for CRLF and the trailing "|" is the final line break. Text
    ''' is quoted and numbers are not. For odata.json, the first page gives ids 1 and 2 and its
    ''' __next gives 3. odata3 stops at one row because its next page is empty. In arr.json, __next
    ''' becomes a column of its own row, yet its page is still followed.
    ''' </summary>
    <Theory>
    <InlineData("odata.json", """id"";""name""|1;""x""|2;""y""|3;""z""|")>
    <InlineData("odata3.json", """id""|1|")>
    <InlineData("arr.json", """id"";""__next""|1;|2;""BASE/arr2.json""|3;|")>
    <InlineData("feed.xml", """id"";""title""|1;""a""|2;""b""|3;""c""|")>
    <InlineData("page1.html", """A"";""B"";""C""|1;""one"";""x""|2;""two"";""y""|")>
    <InlineData("data.csv", """id"";""name""|1;""x""|2;""y""|")>
    Public Sub WebToCSV_AllPagesToOneCsv(start As String, expected As String)
        Dim output As String = Nothing
        ' raw.txt names the files for the raw pages, and out.csv receives the rows of every page.
        Assert.Equal(0, Run(output, "WebToCSV", base & start, "raw.txt", "out.csv", "/Pages:2", "/EchoOutputFileName"))
        Assert.Equal(expected.Replace("|", vbCrLf), Read("out.csv").Replace(base, "BASE/"))
        ' The row count is the number of parts minus the header and the empty part after the last
        ' "|". For odata.json that is 5 − 2 = 3 rows.
        Assert.Equal("out.csv - " & (expected.Split("|"c).Length - 2) & " rows", output.Trim())
        ' A second page is saved as raw-02.txt. data.csv has only one page, so its raw file keeps
        ' the plain name.
        Assert.True(File.Exists(Path.Combine(folder, If(start = "data.csv", "raw.txt", "raw-02.txt"))))
    End Sub

    <Fact>
    Public Sub WebToCSV_WithoutFileNames_WritesTheCsvToStdout()
        Dim output As String = Nothing
        ' With neither a raw file nor a CSV name, the CSV goes to standard output and no file is
        ' written.
        Assert.Equal(0, Run(output, "WebToCSV", base & "data.csv"))
        Assert.Equal("""id"";""name""" & vbCrLf & "1;""x""" & vbCrLf & "2;""y""" & vbCrLf, output)
        Assert.Empty(Directory.GetFiles(folder, "*csv"))
    End Sub

    <Fact>
    Public Sub WebToCSV_TaskFileRowsAppendToCommandLineCsv()
        ' For each row: add becomes an extra src column, filename and csvfilename name that row's
        ' own files, rootpath is empty, and pages sets that row's page count.
        Write("tasks.csv", "URL;add;filename;csvfilename;rootpath;pages" & vbLf &
                          base & "odata.json;src=one;d1.json;c1.csv;;2" & vbLf & base & "data.csv;src=two;d2.csv;c2.csv;;1" & vbLf)
        Dim output As String = Nothing
        ' all.csv on the command line collects the rows of both tasks in task-file order. With
        ' /Pages:0, each row's pages value applies: 2 for odata.json (ids 1–3) and 1 for data.csv.
        Assert.Equal(0, Run(output, "WebToCSV", "@tasks.csv", "all.csv", "/Pages:0"))
        ' The add value fills a src column appended after the data columns of each row.
        Assert.Equal("""id"";""name"";""src""" & vbCrLf & "1;""x"";""one""" & vbCrLf & "2;""y"";""one""" & vbCrLf & "3;""z"";""one""" & vbCrLf &
                     "1;""x"";""two""" & vbCrLf & "2;""y"";""two""" & vbCrLf, Read("all.csv"))
        ' The raw second page of the odata task shows that its pages value of 2 was followed.
        Assert.True(File.Exists(Path.Combine(folder, "d1-02.json")))
    End Sub

    ''' <summary>/Pages:0 without a pages column fetches one page a row.</summary>
    <Fact>
    Public Sub WebToCSV_TaskFileWithoutPagesColumn_OnePageARow()
        ' data.csv appears twice, and odata.json has "z" only on its second page.
        Write("tasks.csv", "URL" & vbLf & base & "data.csv" & vbLf & base & "data.csv" & vbLf & base & "odata.json" & vbLf)
        ' Passing Nothing discards the console output.
        Assert.Equal(0, Run(Nothing, "WebToCSV", "@tasks.csv", "all.csv", "/Pages:0"))
        ' The absence of "z" proves that odata.json's __next was not followed, so each row got
        ' exactly one page.
        Assert.DoesNotContain("""z""", Read("all.csv"))
    End Sub

    <Fact>
    Public Sub WebToCSV_GoogleWebSearch()
        Dim output As String = Nothing
        ' /GoogleWebSearch parses the result list instead of tables.
        Assert.Equal(0, Run(output, "WebToCSV", base & "google.html", "g.csv", "/GoogleWebSearch"))
        ' The organic result has an empty AdWordsPosition. Its /url?q= wrapper is reduced to the
        ' target, &amp; is decoded, and the line break in the description becomes one space. The
        ' obcontainer item gives no row. The ad comes last with position "top" and its creative
        ' text as description.
        Assert.Equal("""AdWordsPosition"";""Position"";""Title"";""Url"";""DisplayUrl"";""Description""" & vbCrLf &
                     ";1;""First & best"";""http://example.org/a"";""example.org/a"";""About it""" & vbCrLf &
                     """top"";1;""Ad"";""http://ads.example/"";""ads.example"";""Buy""" & vbCrLf, Read("g.csv"))
    End Sub

End Class
