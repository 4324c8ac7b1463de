''' <summary>
''' Internet Explorer jobs run as a user runs them: the built gwebcmd.exe against pages served on
''' 127.0.0.1, the browser being the stand-in of stubs/InternetExplorer.
''' </summary>
Public Class IeTests
    Inherits WorkFolderTests

    Private Const Table As String = "<table><tr><th>Name</th><th>Qty</th><th>Price</th></tr><tr><td>apple</td><td>3</td><td>1.5</td></tr></table>"
    Private Const Page1 As String = "<html><head><script>var n = 1;</script></head><body><input id=""q"" name=""q"" value="""">" & Table

    ''' <summary>page1 has a field, a script and a table; first the same with a next link to page2.</summary>
    Public Sub New()
        server = New PageServer("page1", Page1 & "</body></html>",
                                "first", Page1 & "<a href=""BASE/page2"" rel=""next"">Next</a></body></html>",
                                "page2", "<html><body>" & Table.Replace("apple</td><td>3</td><td>1.5", "pear</td><td>5</td><td>2") & "</body></html>")
    End Sub

    <Fact>
    Public Sub IeToText_SavesPageHtmlUncleaned_AndEchoesUrl()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "page1", "page.html", "/EchoUrl"))
        Assert.Contains(server.Url & "page1 - ok", output)
        Dim html As String = Read("page.html")
        Assert.StartsWith("<html>", html)
        Assert.Contains("<td>apple</td>", html)
        Assert.Contains("<script>", html)
    End Sub

    <Fact>
    Public Sub IeToText_CleanHtml_CutsScript()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "page1", "page.html", "/CleanHtml"))
        Dim html As String = Read("page.html")
        Assert.Contains("apple", html)
        Assert.DoesNotContain("<script", html)
    End Sub

    <Fact>
    Public Sub IeToText_PageNotLoaded_ExitCode3()
        Dim output As String = Nothing
        Assert.Equal(3, Run(output, "IeToText", server.Url & "missing", "page.html"))
        Assert.False(File.Exists(Path.Combine(folder, "page.html")))
    End Sub

    <Fact>
    Public Sub IeToCSV_WritesTableRows()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToCSV", server.Url & "page1", "out.csv"))
        Dim lines() As String = File.ReadAllLines(Path.Combine(folder, "out.csv"))
        Assert.Equal({"""Name"";""Qty"";""Price""", """apple"";3;1.5"}, lines)
    End Sub

    ''' <summary>The actions set a field; a value may hold "=". /Pages:0 without a pages column loads one page a row.</summary>
    <Fact>
    Public Sub IeToText_TaskFile_RowColumns()
        Write("tasks.csv", "URL;filename;actions" & vbLf &
                           server.Url & "page1;one.html;q=a=b" & vbLf &
                           server.Url & "page2;two.html;" & vbLf)
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", "@tasks.csv", "/Pages:0"))
        Assert.Contains("value=""a=b""", Read("one.html"))
        Assert.Contains("pear", Read("two.html"))
    End Sub

    ''' <summary>Unlicensed, 30 s pass between the pages. The folder has a dot, the name none.</summary>
    <Fact>
    Public Sub IeToText_Pages_FollowsNextLink()
        Directory.CreateDirectory(Path.Combine(folder, "dir", "p.d"))
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "first", "dir\p.d\out", "/Pages:2"))
        Assert.Contains("apple", Read(Path.Combine("dir", "p.d", "out-01")))
        Assert.Contains("pear", Read(Path.Combine("dir", "p.d", "out-02")))
    End Sub

    <Fact>
    Public Sub PrintIeText_PrintsOpenTab()
        Dim ie As Object = CreateObject("InternetExplorer.Application")
        Try
            ie.Navigate2(server.Url & "page2")
            Dim output As String = Nothing
            Assert.Equal(0, Run(output, "PrintIeText", server.Url & "page2"))
            Assert.Contains("<td>pear</td>", output)
        Finally
            ie.Quit()
        End Try
    End Sub
End Class
