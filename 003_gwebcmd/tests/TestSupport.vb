Imports System.Net

''' <summary>
''' What the tests share: the built gwebcmd.exe run under mono (MONO_IOMAP=all) as a user runs it,
''' free ports, and WebToText run in this process while a timer answers its forms.
''' </summary>
Friend Module TestSupport

    ' The test folder; Assembly.Location may name a shadow copy.
    Friend ReadOnly ExeFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gwebcmd.exe")

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "gwebcmd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Runs exe in folder and returns the exit code, -1 when it has not ended within a minute (e.g.
    ''' a dialog); output gets stdout. A copy of gwebcmd.exe elsewhere finds its libraries by MONO_PATH.
    ''' </summary>
    Friend Function RunExe(exe As String, folder As String, ByRef output As String, ParamArray args() As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_PATH") = Path.GetDirectoryName(ExeFile)
        Using p As Process = Process.Start(psi)
            Dim text = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(60000) Then p.Kill() : Return -1
            output = text.Result
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' WebToText of url to out.txt in this process, in folder, while answer is offered each open
    ''' form every 200 ms until it returns True for it. Returns the exit code the job set; output
    ''' gets what it printed.
    ''' </summary>
    Friend Function RunWebToText(folder As String, url As String, ByRef output As String, answer As Func(Of Form, Boolean)) As Integer
        Dim handled As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Visible AndAlso Not handled.Contains(f) AndAlso answer(f) Then handled.Add(f)
                                   Next
                               End Sub
        Dim oldFolder = Environment.CurrentDirectory
        Dim console0 As TextWriter = Console.Out
        Dim printed As New StringWriter()
        Environment.ExitCode = 0
        Try
            Environment.CurrentDirectory = folder
            Console.SetOut(printed)
            timer.Start()
            WebCmd.WebToText(url, Nothing, Nothing, Nothing, 0, 1, False, False, 0, Path.Combine(folder, "out.txt"), Encoding.UTF8)
            Return Environment.ExitCode
        Finally
            timer.Dispose()
            Console.SetOut(console0)
            output = printed.ToString()
            Environment.CurrentDirectory = oldFolder
            Environment.ExitCode = 0
        End Try
    End Function

End Module

''' <summary>
''' A test class whose every test gets its own work folder, deleted after it, where Run starts
''' gwebcmd.exe; server, when a class sets it, is closed after each test.
''' </summary>
Public MustInherit Class WorkFolderTests
    Implements IDisposable

    Protected ReadOnly folder As String = NewFolder()
    Friend server As PageServer

    Protected Function Run(ByRef output As String, ParamArray args() As String) As Integer
        Return RunExe(ExeFile, folder, output, args)
    End Function

    Protected Function Read(name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name))
    End Function

    Protected Sub Write(name As String, text As String)
        File.WriteAllText(Path.Combine(folder, name), text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server?.Dispose()
        Directory.Delete(folder, True)
    End Sub

End Class

''' <summary>
''' Serves pages given as name, body, name, body, ... on 127.0.0.1 until disposed, "BASE/" in a
''' body standing for Url; "echo" answers in Latin-1 with what it was sent, other names get 404.
''' Hits counts the requests per name.
''' </summary>
Friend Class PageServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly pages As New Dictionary(Of String, String)
    Friend ReadOnly Url As String = "http://127.0.0.1:" & FreePort() & "/"
    Friend ReadOnly Hits As New Concurrent.ConcurrentDictionary(Of String, Integer)

    Friend Sub New(ParamArray namesAndBodies() As String)
        For i As Integer = 0 To namesAndBodies.Length - 2 Step 2
            pages(namesAndBodies(i)) = namesAndBodies(i + 1).Replace("BASE/", Url)
        Next
        listener.Prefixes.Add(Url)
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
        Hits.AddOrUpdate(name, 1, Function(k, n) n + 1)
        Dim body() As Byte
        If name = "echo" Then
            Dim sent As String = New StreamReader(c.Request.InputStream).ReadToEnd()
            c.Response.ContentType = "text/plain; charset=iso-8859-1"
            body = Encoding.GetEncoding(28591).GetBytes(String.Join("|", c.Request.HttpMethod, c.Request.ContentType, sent, c.Request.AcceptTypes?(0), c.Request.UserAgent, "Café"))
        ElseIf pages.ContainsKey(name) Then
            c.Response.ContentType = If(name.EndsWith(".html"), "text/html", "text/plain")
            body = Encoding.UTF8.GetBytes(pages(name))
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

End Class
