Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The main window's jobs and the data-processor plug-in jobs, in the window or the built
''' RealTimeToDB.exe for the command line.
''' </summary>
Public Class WindowJobTests
    Inherits TestProgram

    ''' <summary>
    ''' Opening with an instance name is expected to put " - desk1" after the product name and
    ''' version in the title.
    ''' </summary>
    <Fact>
    Public Sub Window_OpensWithTitleAndMenusAsTheManagerSays()
        Open("InstanceName=desk1")

        Assert.Equal("RealTimeToDB 2.0 - desk1", App.Prop("Text"))
        ' No tables: only Start; the Connection Manager (no gConnectionManager.exe) and the
        ' RealTimeToExcel menu (no realtimetoexcel.dll) are hidden.
        Assert.Equal("MenuItemServiceStart ButtonServiceStart", App.EnabledItems())
        ' Only the first two of the four controls asked about are expected back, which matches the
        ' hidden menus noted above.
        Assert.Equal(New String() {"TableServices", "TextBoxLog"}, App.Visible("TableServices", "TextBoxLog", "MenuItemConnectionManager", "MenuItemRealTimeToExcel"))
        ' With no tables and no plug-in configured, opening the window is expected to log nothing.
        Assert.Equal("", App.Log())
    End Sub

    <Fact>
    Public Sub FormState_SavedOnExitAndRestoredOnTheNextStart()
        ' FormState is checked across two separate openings of the window, so it must survive a
        ' full exit.
        Open()
        App.SetBounds(New Rectangle(120, 80, 640, 400))
        App.Click("MenuItemFileExit")
        Assert.True(App.Closed())

        ' The second Open starts a fresh window, and its Bounds must equal the rectangle set
        ' before exit.
        Assert.Equal(New Rectangle(120, 80, 640, 400), Open().Prop("Bounds"))
    End Sub

    ''' <summary>
    ''' There are three cases: the /start argument alone, AutoStart alone, and neither, which must
    ''' not connect.
    ''' </summary>
    <Theory>
    <InlineData("/start", False)>
    <InlineData("", True)>
    <InlineData("", False)>
    Public Sub StartArgumentOrAutoStart_StartTheServices(ByVal argument As String, ByVal autoStart As Boolean)
        ' Starting the services connects to the configured database: here a listener that counts it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port, which is read back through LocalEndpoint on the
        ' next line.
        listener.Start()
        ' The connection string points at the listener's port, so any attempt by the program to
        ' reach the database lands on this listener.
        Dim config As String = WriteConfig("Server=127.0.0.1;Port=" & CType(listener.LocalEndpoint, IPEndPoint).Port & ";Database=rtd;User ID=rtd", "AutoStart=" & autoStart.ToString())
        ' The executable and every DLL from Bin are copied to Folder, so the program runs there
        ' beside its own config file.
        For Each file As String In Directory.GetFiles(Bin, "*.dll").Concat({Path.Combine(Bin, "RealTimeToDB.exe")})
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        ' .NET reads the configuration file named after the executable plus ".config" from the
        ' program's folder.
        IO.File.Copy(config, Path.Combine(Folder, "RealTimeToDB.exe.config"))

        Using program As Process = Process.Start(New ProcessStartInfo("mono", "RealTimeToDB.exe " & argument) With {.WorkingDirectory = Folder, .UseShellExecute = False})
            ' The listener queues connections from the moment Start is called, so one made before
            ' this call is still accepted.
            Dim connected As Task(Of TcpClient) = listener.AcceptTcpClientAsync()
            ' For example, ("", True) expects a connection, and ("", False) expects none.
            Dim expected As Boolean = argument.Length > 0 OrElse autoStart
            ' Wait returns False on timeout. A connection that should come gets 30 s, while 8 s is
            ' enough to show that none comes.
            Dim started As Boolean = connected.Wait(If(expected, 30000, 8000))
            ' The process and listener are shut down before the assertion, so a failure does not
            ' leave them running.
            program.Kill()
            listener.Stop()
            Assert.Equal(expected, started)
        End Using
    End Sub

    <Fact>
    Public Sub MinimizeToTray_TrayIconWithExitAndShow()
        ' Minimising itself needs a window manager, which Xvfb has not.
        Open("MinimizeToTray=True")
        ' The tray menu must offer exactly these two items, in this order.
        Assert.Equal("&Exit - &Show", App.TrayItems())

        App.ClickTray("&Show")
        ' Show must put the window back in the taskbar and in the normal state.
        Assert.True(App.Prop("ShowInTaskbar"))
        Assert.Equal(FormWindowState.Normal, App.Prop("WindowState"))

        App.ClickTray("&Exit")
        ' Exit from the tray closes the whole program, like File > Exit.
        Assert.True(App.Closed())
    End Sub

    <Fact>
    Public Sub HelpMenu_AboutShowsTheVersion_AbsentProgramsAreIgnored()
        Open()
        ' RegisterProduct.exe, the help file's viewer and a browser are absent: nothing happens.
        For Each item As String In {"MenuItemHelpRegister", "MenuItemOnlineHelp", "MenuItemSupport", "MenuItemWebsite", "MenuItemHelpBuy", "MenuItemHelpCheckUpdates"}
            ' Each item's program is missing, and clicking it must neither throw nor close the
            ' window.
            App.Click(item)
        Next

        ' The About text must begin with the product name and version.
        Assert.StartsWith("RealTimeToDB 2.0", App.AboutText())
        Assert.False(App.Closed())
    End Sub

    <Theory>
    <InlineData("DataProcessorCS.dll", "DataProcessorCS.DataProcessor")>
    <InlineData("DataProcessorVB.dll", "DataProcessorVB.DataProcessor")>
    Public Sub DataProcessor_EitherPlugin_IsAttached(ByVal file As String, ByVal typeName As String)
        ' Each plug-in is loaded by its full path in Bin.
        Open("DataProcessor=" & Path.Combine(Bin, file))

        ' The reported type includes its namespace, so the two plug-ins can be told apart.
        Assert.Equal(typeName, App.DataProcessorType())
        Assert.Equal("", App.Log())
    End Sub

    <Fact>
    Public Sub DataProcessor_MissingFileOrNoInterface_IsLogged()
        ' The log line is an hh:mm:ss time stamp, then the message word for word, ending in one
        ' line break with an optional CR.
        Assert.Matches("^\d\d:\d\d:\d\d Data processor nothere\.dll does not exists\r?\n$", Open("DataProcessor=nothere.dll").Log())

        ' MySqlConnector.dll is a real assembly that lacks the plug-in interface, so it loads but
        ' cannot be attached.
        Open("DataProcessor=MySqlConnector.dll")
        Assert.Contains("Attaching data processor MySqlConnector.dll: The GaltarioRTD.IRDDataProcessor interface is not implemented", App.Log())
        ' When attaching fails, no data processor remains attached.
        Assert.Null(App.DataProcessorType())
    End Sub

    <Fact>
    Public Sub DataProcessor_ProcessRowIsCalledForTheSavedRows()
        ' Both rows start with a NULL last price, so the values that appear later can only come
        ' from the feed.
        Exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL)", "INSERT INTO quotes (symbol) VALUES ('AAA'), ('BBB')")
        Fields("quotes", "symbol", Nothing, "last", Last)
        ' The plug-in is attached when the window opens, before the services start.
        Open("DataProcessor=" & Path.Combine(Bin, "DataProcessorCS.dll")).CountProcessRow()
        Start("ButtonServiceStart", "quotes")
        ' The grid's first row shows the table qualified by the test database's name.
        Assert.Equal("rtdtest.quotes", App.GridText(0, "ColumnTable"))

        ' One update is fed for each row.
        Feed("AAA LAST=1.5", "BBB LAST=2.5")

        ' The wait holds until both rows are saved, in row order. If it times out, the log becomes
        ' the failure message.
        Assert.True(WaitUntil(Function() Values() = "1.5 2.5"), App.Log())
        ' ProcessRow must run exactly once for each saved row: two rows give two calls.
        Assert.Equal(2, App.ProcessRowCount())
    End Sub
End Class
