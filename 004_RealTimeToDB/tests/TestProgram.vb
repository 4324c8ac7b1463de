Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports MySqlConnector
Imports RealTimeToDB

' The tests share the window's registry key, the MariaDB test database and the display: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: a folder with an empty feed file, the MariaDB test database (rtdtest,
''' user rtdtest, password rtdtest on 127.0.0.1) with only the tables of the shipped schema file, no
''' saved window state. Open runs the program's main window in an application domain of its own with
''' its own configuration file (the shipped RealTimeToDB.exe.config with the test's appSettings and
''' connection string). Values come from the Feed.Rtd and DDE stand-ins reading the feed file.
''' </summary>
Public MustInherit Class TestProgram
    Implements IDisposable

    Friend Const ConnectionString As String = "Server=127.0.0.1;Database=rtdtest;User ID=rtdtest;Password=rtdtest"
    Friend Const Last As String = "=RTD(""Feed.Rtd"",,""[symbol]"",""LAST"")"
    Private Const FormKey As String = "Software\RealTimeToDB\FormRealTimeToDB"

    Friend ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rtd-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly FeedPath As String = Path.Combine(Folder, "feed.txt")
    Private ReadOnly Domains As New List(Of AppDomain)
    Private ReadOnly Apps As New List(Of ProgramRunner)
    ''' <summary>
    ''' The window opened last.
    ''' </summary>
    Friend App As ProgramRunner

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(FeedPath, "")
        Registry.CurrentUser.DeleteSubKeyTree(FormKey, False)
        For Each table As Object In Rows("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE()")
            Exec("DROP TABLE `" & CStr(table) & "`")
        Next
        Exec(File.ReadAllText(Path.Combine(Bin, "Schema", "rtd-mysql.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Apps.ForEach(Sub(a) a.Close())
        Domains.ForEach(AddressOf AppDomain.Unload)
        Registry.CurrentUser.DeleteSubKeyTree(FormKey, False)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' The shipped configuration with the feed file, a 300 ms refresh and appSettings "key=value", and
    ''' the connection string.
    ''' </summary>
    Friend Function WriteConfig(ByVal connection As String, ByVal ParamArray settings() As String) As String
        Dim config As XDocument = XDocument.Load(Path.Combine(Bin, "RealTimeToDB.exe.config"))
        config.Root.Element("appSettings").ReplaceNodes({"FeedFile=" & FeedPath, "RefreshTimerInterval=300"}.Concat(settings).Select(
            Function(s) New XElement("add", New XAttribute("key", s.Split("="c)(0)), New XAttribute("value", s.Split("="c)(1)))))
        config.Root.Element("connectionStrings").Add(New XElement("add", New XAttribute("name", "rtd"),
            New XAttribute("providerName", "MySqlConnector"), New XAttribute("connectionString", connection)))
        Dim configPath As String = Path.Combine(Folder, "domain" & Domains.Count & ".config")
        config.Save(configPath)
        Return configPath
    End Function

    ''' <summary>
    ''' Starts the window on the test database with these appSettings.
    ''' </summary>
    Friend Function Open(ByVal ParamArray settings() As String) As ProgramRunner
        Dim setup As New AppDomainSetup With {.ApplicationBase = Bin, .ConfigurationFile = WriteConfig(ConnectionString, settings)}
        Domains.Add(AppDomain.CreateDomain("RealTimeToDB" & Domains.Count, Nothing, setup))
        App = CType(Domains.Last().CreateInstanceAndUnwrap(GetType(ProgramRunner).Assembly.FullName, GetType(ProgramRunner).FullName), ProgramRunner)
        App.Open()
        Apps.Add(App)
        Return App
    End Function

    ''' <summary>
    ''' Clicks a Start item and waits until the table is loaded. The feed is written after that:
    ''' an RTD server notifies changes, values present at subscription are saved with the next one.
    ''' </summary>
    Friend Sub Start(ByVal item As String, ByVal table As String)
        App.Click(item)
        Assert.True(WaitUntil(Function() App.Log().Contains("Table rtdtest." & table & " loaded")), App.Log())
    End Sub

    ''' <summary>
    ''' Lines of the feed file; "symbol field=value" stands for "Feed.Rtd|symbol!field=value".
    ''' </summary>
    Friend Sub Feed(ByVal ParamArray lines() As String)
        File.WriteAllLines(FeedPath, lines.Select(Function(line) If(line.Contains("|"), line, "Feed.Rtd|" & line.Replace(" "c, "!"c))))
    End Sub

    ''' <summary>
    ''' The last values of quotes by symbol, blank separated.
    ''' </summary>
    Friend Shared Function Values() As String
        Return String.Join(" ", Rows("SELECT last FROM quotes ORDER BY symbol").Select(Function(v) If(IsDBNull(v), "NULL", CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture))))
    End Function

    Friend Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim timeout As DateTime = DateTime.Now.AddSeconds(20)
        Do Until condition()
            If DateTime.Now > timeout Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Rows of rtd_fields for a table of rtdtest, from pairs of column name and formula.
    ''' </summary>
    Friend Shared Sub Fields(ByVal table As String, ByVal ParamArray columnFormulas() As String)
        Insert("INSERT INTO rtd_fields (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES ('rtdtest', @p0, @p1, @p2)",
               Enumerable.Range(0, columnFormulas.Length \ 2).Select(Function(i) New Object() {table, columnFormulas(2 * i), columnFormulas(2 * i + 1)}))
    End Sub

    ''' <summary>
    ''' Rows of a table of rtdtest with the given symbols.
    ''' </summary>
    Friend Shared Sub AddSymbols(ByVal table As String, ByVal ParamArray values() As String)
        Insert("INSERT INTO `" & table & "` (symbol) VALUES (@p0)", values.Select(Function(v) New Object() {v}))
    End Sub

    ''' <summary>
    ''' Runs sql once for each set of values, passed as @p0, @p1, ...
    ''' </summary>
    Private Shared Sub Insert(ByVal sql As String, ByVal valueSets As IEnumerable(Of Object()))
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            For Each values As Object() In valueSets
                Using command As New MySqlCommand(sql, connection)
                    For i As Integer = 0 To values.Length - 1
                        command.Parameters.AddWithValue("@p" & i, values(i))
                    Next
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Friend Shared Sub Exec(ByVal ParamArray statements() As String)
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            For Each sql As String In statements
                Using command As New MySqlCommand(sql, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The first column of every row, or the columns of a single row.
    ''' </summary>
    Friend Shared Function Rows(ByVal sql As String) As Object()
        Dim result As New List(Of Object)
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            Using command As New MySqlCommand(sql, connection), reader As MySqlDataReader = command.ExecuteReader()
                While reader.Read()
                    If reader.FieldCount = 1 Then
                        result.Add(reader.GetValue(0))
                    Else
                        For i As Integer = 0 To reader.FieldCount - 1
                            result.Add(reader.GetValue(i))
                        Next
                    End If
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function
End Class

''' <summary>
''' Runs FormRealTimeToDB on a UI thread of its own application domain, as the program's Main does,
''' and reads or works it, its manager and trace through that thread.
''' </summary>
Public Class ProgramRunner
    Inherits MarshalByRefObject

    Private Form As FormRealTimeToDB
    Private UiThread As Thread
    Private ReadOnly TraceText As New StringWriter()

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
    ''' "Table RowCount ProgID" of each grid row.
    ''' </summary>
    Public Function GridRows() As String()
        Return Ui(Function() Form.TableServices.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, rdTable)).Select(
            Function(t) t.Table & " " & t.RowCount & " " & t.ProgID).ToArray())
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
    ''' The form's menu item, control or other member of that name.
    ''' </summary>
    Private Function Item(ByVal name As String) As Object
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim [property] As Reflection.PropertyInfo = GetType(FormRealTimeToDB).GetProperty(name, flags)
        Return If([property] IsNot Nothing, [property].GetValue(Form), GetType(FormRealTimeToDB).GetField(name, flags).GetValue(Form))
    End Function

    ''' <summary>
    ''' Clicks the menu item or toolbar button of that name.
    ''' </summary>
    Public Sub Click(ByVal name As String)
        Form.Invoke(New MethodInvoker(Sub() CType(Item(name), ToolStripItem).PerformClick()))
    End Sub

    Public Function Closed() As Boolean
        Return UiThread.Join(30000)
    End Function

    Public Sub Close()
        If UiThread.IsAlive Then Form.Invoke(New MethodInvoker(Sub() Form.Close()))
        UiThread.Join(30000)
    End Sub

    Public Sub SetBounds(ByVal bounds As Rectangle)
        Form.Invoke(New MethodInvoker(Sub() Form.Bounds = bounds))
    End Sub

    Public Function TrayItems() As String
        Return Ui(Function() String.Join(" ", CType(Item("TrayMenu"), ContextMenuStrip).Items.Cast(Of ToolStripItem)().Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text))))
    End Function

    Public Sub ClickTray(ByVal text As String)
        Form.BeginInvoke(New MethodInvoker(Sub() CType(Item("TrayMenu"), ContextMenuStrip).Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text).PerformClick()))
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

    ''' <summary>
    ''' Turns on the TraceDDE switch and collects the trace.
    ''' </summary>
    Public Sub TraceDde()
        rdTrace.TraceDDE.Enabled = True
        Trace.Listeners.Add(New TextWriterTraceListener(TraceText))
    End Sub

    Public Function TraceLog() As String
        Return TraceText.ToString()
    End Function

    ''' <summary>
    ''' "Table IsOperational Status" of each table of the manager, in table name order.
    ''' </summary>
    Public Function Tables() As String()
        Return Ui(Function() CType(Item("Manager"), rdManager).Tables.Select(Function(t) t.Table & " " & t.IsOperational & " " & t.Status).OrderBy(Function(s) s).ToArray())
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
