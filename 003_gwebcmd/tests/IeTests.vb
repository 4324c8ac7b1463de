Imports System.Net
Imports System.Threading

''' <summary>
''' Internet Explorer jobs run as a user runs them: the built gwebcmd.exe against pages served on
''' 127.0.0.1, the browser being the stand-in of stubs/InternetExplorer.
''' </summary>
Public Class IeTests
    Implements IClassFixture(Of IeTests.PageServer), IDisposable

    ''' <summary>Serves /page1 (a field, a script, a table), /first (the same with a next link to /page2), /page2; else 404.</summary>
    Public Class PageServer
        Implements IDisposable

        Private ReadOnly listener As New HttpListener()
        Public ReadOnly Url As String

        Public Sub New()
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Url = String.Format("http://127.0.0.1:{0}/", CType(probe.LocalEndpoint, IPEndPoint).Port)
            probe.Stop()
            listener.Prefixes.Add(Url)
            listener.Start()
            Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub Serve()
            Do While listener.IsListening
                Dim c As HttpListenerContext
                Try
                    c = listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                Dim body As String = Nothing
                Select Case c.Request.Url.AbsolutePath
                    Case "/page1", "/first"
                        body = "<html><head><script>var n = 1;</script></head><body>" &
                            "<input id=""q"" name=""q"" value="""">" &
                            "<table><tr><th>Name</th><th>Qty</th><th>Price</th></tr><tr><td>apple</td><td>3</td><td>1.5</td></tr></table>" &
                            If(c.Request.Url.AbsolutePath = "/first", "<a href=""" & Url & "page2"" rel=""next"">Next</a>", "") & "</body></html>"
                    Case "/page2"
                        body = "<html><body><table><tr><th>Name</th><th>Qty</th><th>Price</th></tr><tr><td>pear</td><td>5</td><td>2</td></tr></table></body></html>"
                    Case Else
                        c.Response.StatusCode = 404
                End Select
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(If(body, "missing"))
                c.Response.ContentType = "text/html; charset=utf-8"
                c.Response.OutputStream.Write(bytes, 0, bytes.Length)
                c.Response.Close()
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Close()
        End Sub
    End Class

    Private ReadOnly server As PageServer
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "gwebcmd-ie-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As PageServer)
        Me.server = server
        Directory.CreateDirectory(work)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    ''' <summary>Runs gwebcmd.exe in the work folder; returns the exit code and stdout.</summary>
    Private Function Run(ByRef output As String, ParamArray args() As String) As Integer
        Dim psi As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gwebcmd.exe"),
                                        String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.WorkingDirectory = work
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Function ReadWork(name As String) As String
        Return File.ReadAllText(Path.Combine(work, name))
    End Function

    <Fact>
    Public Sub IeToText_SavesPageHtmlUncleaned_AndEchoesUrl()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "page1", "page.html", "/EchoUrl"))
        Assert.Contains(server.Url & "page1 - ok", output)
        Dim html As String = ReadWork("page.html")
        Assert.StartsWith("<html>", html)
        Assert.Contains("<td>apple</td>", html)
        Assert.Contains("<script>", html)
    End Sub

    <Fact>
    Public Sub IeToText_CleanHtml_CutsScript()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "page1", "page.html", "/CleanHtml"))
        Dim html As String = ReadWork("page.html")
        Assert.Contains("apple", html)
        Assert.DoesNotContain("<script", html)
    End Sub

    <Fact>
    Public Sub IeToText_PageNotLoaded_ExitCode3()
        Dim output As String = Nothing
        Assert.Equal(3, Run(output, "IeToText", server.Url & "missing", "page.html"))
        Assert.False(File.Exists(Path.Combine(work, "page.html")))
    End Sub

    <Fact>
    Public Sub IeToText_Actions_SetField()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "page1", "page.html", "/Actions:q=a=b"))
        Assert.Contains("value=""a=b""", ReadWork("page.html"))
    End Sub

    <Fact>
    Public Sub IeToCSV_WritesTableRows()
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToCSV", server.Url & "page1", "out.csv"))
        Dim lines() As String = File.ReadAllLines(Path.Combine(work, "out.csv"))
        Assert.Equal({"""Name"";""Qty"";""Price""", """apple"";3;1.5"}, lines)
    End Sub

    <Fact>
    Public Sub IeToText_TaskFile_RowColumns()
        File.WriteAllText(Path.Combine(work, "tasks.csv"),
                          "URL;filename;actions" & vbLf &
                          server.Url & "page1;one.html;q=first" & vbLf &
                          server.Url & "page2;two.html;" & vbLf)
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", "@tasks.csv"))
        Assert.Contains("value=""first""", ReadWork("one.html"))
        Assert.Contains("pear", ReadWork("two.html"))
    End Sub

    ''' <summary>Unlicensed, 30 s pass between the pages. The folder has a dot, the name none.</summary>
    <Fact>
    Public Sub IeToText_Pages_FollowsNextLink()
        Directory.CreateDirectory(Path.Combine(work, "dir", "p.d"))
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "IeToText", server.Url & "first", "dir\p.d\out", "/Pages:2"))
        Assert.Contains("apple", ReadWork(Path.Combine("dir", "p.d", "out-01")))
        Assert.Contains("pear", ReadWork(Path.Combine("dir", "p.d", "out-02")))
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
