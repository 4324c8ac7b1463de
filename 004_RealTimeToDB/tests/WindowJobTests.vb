Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports MySqlConnector
Imports RealTimeToDB

''' <summary>
''' The main window's jobs and the data-processor plug-in jobs. Each test runs the window in an
''' application domain of its own with its own configuration file (the shipped RealTimeToDB.exe.config
''' with the test's appSettings), or the built RealTimeToDB.exe for the command line.
''' </summary>
Public Class WindowJobTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rtd-win-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Domains As New List(Of AppDomain)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Registry.CurrentUser.DeleteSubKeyTree("Software\RealTimeToDB\FormRealTimeToDB", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each domain As AppDomain In Domains
            AppDomain.Unload(domain)
        Next
        Registry.CurrentUser.DeleteSubKeyTree("Software\RealTimeToDB\FormRealTimeToDB", False)
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub Window_OpensWithTitleMenusAsTheManagerSaysAndTimedLog()
        Dim window As WindowRunner = Open("InstanceName=desk1", "DataProcessor=missing.dll")

        Assert.Equal("RealTimeToDB 2.0 - desk1", window.Prop("Text"))
        ' No tables: only Start; the Connection Manager (no gConnectionManager.exe) and the
        ' RealTimeToExcel menu (no realtimetoexcel.dll) are hidden.
        Assert.Equal("MenuItemServiceStart ButtonServiceStart", window.EnabledItems())
        Assert.Equal(New String() {"TableServices", "TextBoxLog"}, window.Visible("TableServices", "TextBoxLog", "MenuItemConnectionManager", "MenuItemRealTimeToExcel"))
        Assert.Matches("^\d\d:\d\d:\d\d Data processor missing\.dll does not exists\r?\n$", window.Log())
    End Sub

    <Fact>
    Public Sub FormState_SavedOnExitAndRestoredOnTheNextStart()
        Dim window As WindowRunner = Open()
        window.SetBounds(New Rectangle(120, 80, 640, 400))
        window.Click("MenuItemFileExit")
        Assert.True(window.Closed())

        Assert.Equal(New Rectangle(120, 80, 640, 400), Open().Prop("Bounds"))
    End Sub

    <Theory>
    <InlineData("/start", False)>
    <InlineData("", True)>
    <InlineData("", False)>
    Public Sub StartArgumentOrAutoStart_StartTheServices(ByVal argument As String, ByVal autoStart As Boolean)
        ' Starting the services connects to the configured database: here a listener that counts it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim config As String = WriteConfig("Server=127.0.0.1;Port=" & CType(listener.LocalEndpoint, IPEndPoint).Port & ";Database=rtd;User ID=rtd", "AutoStart=" & autoStart.ToString())
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RealTimeToDB.exe")})
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        IO.File.Copy(config, Path.Combine(Folder, "RealTimeToDB.exe.config"))

        Using program As Process = Process.Start(New ProcessStartInfo("mono", "RealTimeToDB.exe " & argument) With {.WorkingDirectory = Folder, .UseShellExecute = False})
            Dim connected As Task(Of TcpClient) = listener.AcceptTcpClientAsync()
            Dim expected As Boolean = argument.Length > 0 OrElse autoStart
            Dim started As Boolean = connected.Wait(If(expected, 30000, 8000))
            program.Kill()
            listener.Stop()
            Assert.Equal(expected, started)
        End Using
    End Sub

    <Fact>
    Public Sub MinimizeToTray_TrayIconWithExitAndShow()
        ' Minimising itself needs a window manager, which Xvfb has not.
        Dim window As WindowRunner = Open("MinimizeToTray=True")
        Assert.Equal("&Exit - &Show", window.TrayItems())

        window.ClickTray("&Show")
        Assert.True(window.Prop("ShowInTaskbar"))
        Assert.Equal(FormWindowState.Normal, window.Prop("WindowState"))

        window.ClickTray("&Exit")
        Assert.True(window.Closed())
    End Sub

    <Fact>
    Public Sub HelpMenu_AboutShowsTheVersion_AbsentProgramsAreIgnored()
        Dim window As WindowRunner = Open()
        ' RegisterProduct.exe, the help file's viewer and a browser are absent: nothing happens.
        For Each item As String In {"MenuItemHelpRegister", "MenuItemOnlineHelp", "MenuItemSupport", "MenuItemWebsite", "MenuItemHelpBuy", "MenuItemHelpCheckUpdates"}
            window.Click(item)
        Next

        Assert.StartsWith("RealTimeToDB 2.0", window.AboutText())
        Assert.False(window.Closed())
    End Sub

    <Theory>
    <InlineData("DataProcessorCS.dll", "DataProcessorCS.DataProcessor")>
    <InlineData("DataProcessorVB.dll", "DataProcessorVB.DataProcessor")>
    Public Sub DataProcessor_EitherPlugin_IsAttached(ByVal file As String, ByVal typeName As String)
        Dim window As WindowRunner = Open("DataProcessor=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file))

        Assert.Equal(typeName, window.DataProcessorType())
        Assert.Equal("", window.Log())
    End Sub

    <Fact>
    Public Sub DataProcessor_MissingFileOrNoInterface_IsLogged()
        Assert.Contains("Data processor nothere.dll does not exists", Open("DataProcessor=nothere.dll").Log())

        Dim window As WindowRunner = Open("DataProcessor=MySqlConnector.dll")
        Assert.Contains("Attaching data processor MySqlConnector.dll: The GaltarioRTD.IRDDataProcessor interface is not implemented", window.Log())
        Assert.Null(window.DataProcessorType())
    End Sub

    <Fact>
    Public Sub DataProcessor_ProcessRowIsCalledForTheSavedRows()
        Const connectionString As String = "Server=127.0.0.1;Database=rtdtest;User ID=rtdtest;Password=rtdtest"
        Using connection As New MySqlConnection(connectionString)
            connection.Open()
            Dim exec = Function(sql As String) New MySqlCommand(sql, connection).ExecuteScalar()
            For Each table As String In {"quotes", "rtd_fields", "rtd_tables"}
                exec("DROP TABLE IF EXISTS " & table)
            Next
            exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", "rtd-mysql.sql")))
            exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL); INSERT INTO quotes (symbol) VALUES ('AAA'), ('BBB');" &
                 "INSERT INTO rtd_fields (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES ('rtdtest', 'quotes', 'symbol', NULL), " &
                 "('rtdtest', 'quotes', 'last', '=RTD(""Feed.Rtd"",,""[symbol]"",""LAST"")')")
            Dim feed As String = Path.Combine(Folder, "feed.txt")
            File.WriteAllText(feed, "")
            Dim window As WindowRunner = OpenWith(connectionString, "FeedFile=" & feed, "RefreshTimerInterval=300",
                                                  "DataProcessor=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataProcessorCS.dll"))
            window.CountProcessRow()
            window.Click("ButtonServiceStart")
            Assert.True(WaitUntil(Function() window.Log().Contains("Table rtdtest.quotes loaded")), window.Log())
            Assert.Equal("rtdtest.quotes", window.GridText(0, "ColumnTable"))

            File.WriteAllLines(feed, {"Feed.Rtd|AAA!LAST=1.5", "Feed.Rtd|BBB!LAST=2.5"})

            Assert.True(WaitUntil(Function() CInt(exec("SELECT COUNT(*) FROM quotes WHERE last IS NOT NULL")) = 2), window.Log())
            Assert.Equal(2, window.ProcessRowCount())
        End Using
    End Sub

    Private Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If condition() Then Return True
            Thread.Sleep(200)
        Next
        Return False
    End Function

#Region "Helpers"
    ''' <summary>
    ''' The shipped configuration with appSettings "key=value".
    ''' </summary>
    Private Function WriteConfig(ByVal connectionString As String, ByVal ParamArray settings() As String) As String
        Dim config As XDocument = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RealTimeToDB.exe.config"))
        Dim appSettings As XElement = config.Root.Element("appSettings")
        appSettings.RemoveNodes()
        For Each setting As String In settings
            appSettings.Add(New XElement("add", New XAttribute("key", setting.Split("="c)(0)), New XAttribute("value", setting.Split("="c)(1))))
        Next
        If connectionString IsNot Nothing Then config.Root.Element("connectionStrings").Add(New XElement("add", New XAttribute("name", "rtd"),
            New XAttribute("providerName", "MySqlConnector"), New XAttribute("connectionString", connectionString)))
        Dim configPath As String = Path.Combine(Folder, "domain" & Domains.Count & ".config")
        config.Save(configPath)
        Return configPath
    End Function

    Private Function Open(ByVal ParamArray settings() As String) As WindowRunner
        Return OpenWith(Nothing, settings)
    End Function

    Private Function OpenWith(ByVal connectionString As String, ByVal ParamArray settings() As String) As WindowRunner
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = WriteConfig(connectionString, settings)}
        Dim domain As AppDomain = AppDomain.CreateDomain("RealTimeToDB" & Domains.Count, Nothing, setup)
        Domains.Add(domain)
        Dim window As WindowRunner = CType(domain.CreateInstanceAndUnwrap(GetType(WindowRunner).Assembly.FullName, GetType(WindowRunner).FullName), WindowRunner)
        window.Open()
        Return window
    End Function
#End Region
End Class

''' <summary>
''' Runs FormRealTimeToDB on a UI thread of its own application domain, as the program's Main does,
''' and reads or works it through that thread.
''' </summary>
Public Class WindowRunner
    Inherits MarshalByRefObject

    Private Form As FormRealTimeToDB
    Private UiThread As Thread

    Public Sub Open()
        Dim shown As New ManualResetEvent(False)
        UiThread = New Thread(Sub()
                                  Form = New FormRealTimeToDB()
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  Application.Run(Form)
                              End Sub)
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        If Not shown.WaitOne(30000) Then Throw New TimeoutException("The window was not shown.")
    End Sub

    Private Function Ui(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    ''' <summary>
    ''' A public property of the form, such as Text or Bounds.
    ''' </summary>
    Public Function Prop(ByVal name As String) As Object
        Return Ui(Function() CallByName(Form, name, CallType.Get))
    End Function

    Public Function Log() As String
        Return Ui(Function() Form.TextBoxLog.Text)
    End Function

    ''' <summary>
    ''' The text a cell of the tables grid shows.
    ''' </summary>
    Public Function GridText(ByVal row As Integer, ByVal column As String) As String
        Return Ui(Function() CStr(Form.TableServices.Rows(row).Cells(column).FormattedValue))
    End Function

    ''' <summary>
    ''' The names of the enabled Operations items and toolbar buttons.
    ''' </summary>
    Public Function EnabledItems() As String
        Return Ui(Function() String.Join(" ", Form.MenuItemServiceStart.Owner.Items.Cast(Of ToolStripItem)().Concat(Form.ToolStrip1.Items.Cast(Of ToolStripItem)()) _
            .Where(Function(i) i.Enabled AndAlso Not TypeOf i Is ToolStripSeparator).Select(Function(i) i.Name)))
    End Function

    ''' <summary>
    ''' Those of the named controls and items that are set visible.
    ''' </summary>
    Public Function Visible(ByVal ParamArray names() As String) As String()
        Return Ui(Function() names.Where(Function(n) If(TypeOf Item(n) Is Control, CType(Item(n), Control).Visible, CType(Item(n), ToolStripItem).Available)).ToArray())
    End Function

    ''' <summary>
    ''' The form's menu item or control of that name.
    ''' </summary>
    Private Function Item(ByVal name As String) As Object
        Return GetType(FormRealTimeToDB).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form)
    End Function

    Public Sub Click(ByVal name As String)
        Form.Invoke(New MethodInvoker(Sub() CType(Item(name), ToolStripItem).PerformClick()))
    End Sub

    Public Function Closed() As Boolean
        Return UiThread.Join(30000)
    End Function

    Public Sub SetBounds(ByVal bounds As Rectangle)
        Form.Invoke(New MethodInvoker(Sub() Form.Bounds = bounds))
    End Sub

    Private Function TrayMenu() As ContextMenuStrip
        Return CType(GetType(FormRealTimeToDB).GetField("TrayMenu", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form), ContextMenuStrip)
    End Function

    Public Function TrayItems() As String
        Return Ui(Function() String.Join(" ", TrayMenu().Items.Cast(Of ToolStripItem)().Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text))))
    End Function

    Public Sub ClickTray(ByVal text As String)
        Form.BeginInvoke(New MethodInvoker(Sub() TrayMenu().Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text).PerformClick()))
    End Sub

    ''' <summary>
    ''' Opens Help / About, reads the About box's text and closes it.
    ''' </summary>
    Public Function AboutText() As String
        Form.BeginInvoke(New MethodInvoker(Sub() Form.MenuItemHelpAbout.PerformClick()))
        Dim about As Form = Nothing
        For i As Integer = 1 To 100
            about = Ui(Function() Application.OpenForms.OfType(Of FormAbout)().FirstOrDefault())
            If about IsNot Nothing Then Exit For
            Thread.Sleep(100)
        Next
        Return Ui(Function()
                      Dim text As String = about.Controls("LabelInfo").Text
                      about.Close()
                      Return text
                  End Function)
    End Function

    ''' <summary>
    ''' Puts a counter of ProcessRow calls in front of the attached processor.
    ''' </summary>
    Public Sub CountProcessRow()
        rdTable.DataProcessor = New CountingProcessor With {.Inner = rdTable.DataProcessor}
    End Sub

    Public Function ProcessRowCount() As Integer
        Return CType(rdTable.DataProcessor, CountingProcessor).Count
    End Function

    Public Function DataProcessorType() As String
        Return If(rdTable.DataProcessor Is Nothing, Nothing, rdTable.DataProcessor.GetType().FullName)
    End Function
End Class

Friend Class CountingProcessor
    Implements GaltarioRTD.IRDDataProcessor

    Friend Inner As GaltarioRTD.IRDDataProcessor
    Friend Count As Integer

    Public Sub AppStart() Implements GaltarioRTD.IRDDataProcessor.AppStart
    End Sub

    Public Sub AppStop() Implements GaltarioRTD.IRDDataProcessor.AppStop
    End Sub

    Public Function ProcessRow(ByVal data As GaltarioRTD.IRDDataRow) As Boolean Implements GaltarioRTD.IRDDataProcessor.ProcessRow
        Threading.Interlocked.Increment(Count)
        Return Inner.ProcessRow(data)
    End Function
End Class
