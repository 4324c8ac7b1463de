Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports MySqlConnector
Imports RealTimeToDB

''' <summary>
''' The core job on MariaDB (database rtdtest, user rtdtest, password rtdtest on 127.0.0.1). Each test
''' builds its tables from the shipped schema file, runs the program's main window in an application
''' domain of its own with its own configuration file (the shipped RealTimeToDB.exe.config with the
''' test's connection string and feed file), and drives it through its menu and toolbar. Values come
''' from the Feed.Rtd stand-in reading the feed file.
''' </summary>
<Collection("MariaDB")>
Public Class DatabaseJobTests
    Implements IDisposable

    Private Const ConnectionString As String = "Server=127.0.0.1;Database=rtdtest;User ID=rtdtest;Password=rtdtest"
    Private Const Quotes As String = "CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, updated datetime NULL)"
    Private Const Last As String = "=RTD(""Feed.Rtd"",,""[symbol]"",""LAST"")"

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rtd-db-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly FeedPath As String = Path.Combine(Folder, "feed.txt")
    Friend Domain As AppDomain
    Friend App As ProgramRunner

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(FeedPath, "")
        For Each table As Object In Rows("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE()")
            Exec("DROP TABLE `" & CStr(table) & "`")
        Next
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", "rtd-mysql.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If App IsNot Nothing Then App.Close()
        If Domain IsNot Nothing Then AppDomain.Unload(Domain)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' quotes with the given symbols: last price from the feed, updated the row time.
    ''' </summary>
    Private Shared Sub QuotesTable(ByVal ParamArray symbols() As String)
        Exec(Quotes)
        For Each symbol As String In symbols
            Exec("INSERT INTO quotes (symbol) VALUES ('" & symbol & "')")
        Next
        Fields("quotes", "symbol", Nothing, "last", Last, "updated", "=DATETIME()")
    End Sub

    <Fact>
    Public Sub Start_FromToolbar_LoadsConfigurationFillsGridAndLogs()
        QuotesTable("AAA", "BBB")
        Open()

        Start("ButtonServiceStart", "quotes")

        Assert.Equal({"rtdtest.quotes 2 Feed.Rtd"}, App.GridRows())
        Dim log As String = App.Log()
        For Each message As String In {"Connection 127.0.0.1.rtdtest added", "Database 127.0.0.1.rtdtest loaded",
                                       "Table rtdtest.quotes added", "Server Feed.Rtd start status: 1"}
            Assert.Contains(message, log)
        Next
    End Sub

    <Fact>
    Public Sub FeedValues_UpdateExistingKeysAndInsertMissingOnes()
        QuotesTable("AAA", "BBB")
        Open()
        Start("MenuItemServiceStart", "quotes")
        Feed("AAA LAST=1.5", "BBB LAST=2.5")
        Assert.True(WaitUntil(Function() Values() = "1.5 2.5"), Values())

        ' A row deleted from the table meanwhile comes back by INSERT when its UPDATE finds nothing.
        Exec("DELETE FROM quotes WHERE symbol = 'BBB'")
        Feed("AAA LAST=1.75", "BBB LAST=3")

        Assert.True(WaitUntil(Function() Values() = "1.75 3"), Values())
    End Sub

    <Fact>
    Public Sub LoadCode_GivesTheRows()
        QuotesTable()
        Exec("CREATE TABLE symbols (symbol varchar(20))", "INSERT INTO symbols VALUES ('AAA'), ('BBB')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, LOAD_CODE) VALUES ('rtdtest', 'quotes', 'SELECT symbol FROM rtdtest.symbols')")
        Open()
        Start("ButtonServiceStart", "quotes")
        Assert.Equal({"rtdtest.quotes 2 Feed.Rtd"}, App.GridRows())

        Feed("AAA LAST=1", "BBB LAST=2")

        Assert.True(WaitUntil(Function() Values() = "1 2"), Values())
    End Sub

    <Fact>
    Public Sub HistoryTable_GetsARowPerChange()
        Exec("CREATE TABLE history (id int AUTO_INCREMENT PRIMARY KEY, symbol varchar(20) NOT NULL, last double NULL, updated datetime NULL)",
             "CREATE TABLE symbols (symbol varchar(20))", "INSERT INTO symbols VALUES ('AAA'), ('BBB')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, LOAD_CODE, IS_HISTORY) VALUES ('rtdtest', 'history', 'SELECT symbol FROM rtdtest.symbols', 1)")
        Fields("history", "id", Nothing, "symbol", Nothing, "last", Last, "updated", "=DATETIME()")
        Open()
        Start("ButtonServiceStart", "history")
        Feed("AAA LAST=1", "BBB LAST=2")
        Assert.True(WaitUntil(Function() History() = "AAA 1,BBB 2"), History())

        Feed("AAA LAST=1.5", "BBB LAST=2")

        Assert.True(WaitUntil(Function() History() = "AAA 1,BBB 2,AAA 1.5"), History())
    End Sub

    <Fact>
    Public Sub InternalFormulas_AndColumnInTopics()
        Exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, local datetime NULL, utc datetime NULL, day date NULL)",
             "INSERT INTO quotes (symbol) VALUES ('AAA'), ('BBB')")
        Fields("quotes", "symbol", Nothing, "last", Last, "local", "=NOW()", "utc", "=UTCNOW()", "day", "=DATE()")
        Open()
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=10", "BBB LAST=20")

        Assert.True(WaitUntil(Function() Values() = "10 20"), Values())
        Dim row() As Object = Rows("SELECT local, utc, day FROM quotes WHERE symbol = 'AAA'")
        Assert.InRange(CDate(row(0)), DateTime.Now.AddMinutes(-1), DateTime.Now)
        Assert.InRange(CDate(row(1)), DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow)
        Assert.Equal(DateTime.Today, CDate(row(2)))
    End Sub

    <Fact>
    Public Sub TimeZone_GivesTheRowTimeInTheTableZone_InvalidZoneIsLoggedAndLeftOut()
        Exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, updated datetime NULL, utc datetime NULL)",
             "INSERT INTO quotes (symbol) VALUES ('AAA')", "CREATE TABLE other LIKE quotes", "INSERT INTO other (symbol) VALUES ('AAA')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, TIME_ZONE) VALUES ('rtdtest', 'quotes', '+09:00'), ('rtdtest', 'other', 'Mars/Olympus')")
        For Each table As String In {"quotes", "other"}
            Fields(table, "symbol", Nothing, "last", Last, "updated", "=DATETIME()", "utc", "=UTCNOW()")
        Next
        Open()
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=1")

        Assert.True(WaitUntil(Function() Values() = "1"), Values())
        Dim row() As Object = Rows("SELECT updated, utc FROM quotes")
        Assert.InRange((CDate(row(0)) - CDate(row(1))).TotalMinutes, 9 * 60 - 1.0, 9 * 60 + 1.0)
        Assert.Contains("Table `rtdtest`.`other` has invalid time zone: Mars/Olympus", App.Log())
        Assert.Equal({"rtdtest.quotes 1 Feed.Rtd"}, App.GridRows())
    End Sub

    <Fact>
    Public Sub PauseStopsSaving_SaveWritesAnyway()
        QuotesTable("AAA")
        Open()
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=1")
        Assert.True(WaitUntil(Function() Values() = "1"), Values())

        App.Click("ButtonServicePause")
        Feed("AAA LAST=2")
        Thread.Sleep(2000)
        Assert.Equal("1", Values())

        App.Click("ButtonDatabaseSave")
        Assert.True(WaitUntil(Function() Values() = "2"), Values())
    End Sub

    <Fact>
    Public Sub Reload_TakesNewRows_AndValuesStillSave()
        QuotesTable("AAA")
        Open()
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=1", "BBB LAST=2")
        Assert.True(WaitUntil(Function() Values() = "1"), Values())

        Exec("INSERT INTO quotes (symbol) VALUES ('BBB')")
        App.Click("ButtonDatabaseReload")
        Assert.True(WaitUntil(Function() App.Log().Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.Contains("Table rtdtest.quotes loaded")) = 2), App.Log())
        Feed("AAA LAST=3", "BBB LAST=4")

        Assert.True(WaitUntil(Function() Values() = "3 4"), Values())
    End Sub

    <Fact>
    Public Sub Stop_RemovesTheTablesAndStopsSaving()
        QuotesTable("AAA")
        Open()
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=1")
        Assert.True(WaitUntil(Function() Values() = "1"), Values())

        App.Click("MenuItemServiceStop")
        Assert.True(WaitUntil(Function() App.GridRows().Length = 0), App.Log())
        Assert.Contains("Table rtdtest.quotes stopped", App.Log())
        Feed("AAA LAST=2")
        Thread.Sleep(2000)

        Assert.Equal("1", Values())
    End Sub

    <Fact>
    Public Sub Unlicensed_SevenTablesTwoServersTwentyRows()
        ' Tables are started in name order: t1 (25 rows), t2 on a second ProgID, t3 on a third one
        ' (refused), t4 to t8 (t4 to t7 make seven tables), t9 (refused).
        For i As Integer = 1 To 9
            Exec("CREATE TABLE t" & i & " (symbol varchar(20) PRIMARY KEY, last double NULL)", "INSERT INTO t" & i & " (symbol) VALUES ('AAA')")
            Fields("t" & i, "symbol", Nothing, "last", Last.Replace("Feed.Rtd", If(i = 2, "Second.Rtd", If(i = 3, "Third.Rtd", "Feed.Rtd"))))
        Next
        For i As Integer = 1 To 24
            Exec("INSERT INTO t1 (symbol) VALUES ('S" & i & "')")
        Next
        Open()
        App.Click("ButtonServiceStart")

        Dim expected As String = "rtdtest.t1 20 Feed.Rtd,rtdtest.t2 0 Second.Rtd,rtdtest.t4 1 Feed.Rtd,rtdtest.t5 1 Feed.Rtd," &
            "rtdtest.t6 1 Feed.Rtd,rtdtest.t7 1 Feed.Rtd,rtdtest.t8 1 Feed.Rtd"
        Assert.True(WaitUntil(Function() String.Join(",", App.GridRows()) = expected), String.Join(",", App.GridRows()))
        Assert.Contains("Server Third.Rtd is not licensed", App.Log())
        Assert.Contains("Table `rtdtest`.`t9` is not licensed", App.Log())
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Starts the program's window with the shipped configuration, its connection string and
    ''' appSettings replaced by the test's.
    ''' </summary>
    Friend Sub Open(ByVal ParamArray settings() As String)
        Dim config As XDocument = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RealTimeToDB.exe.config"))
        config.Root.Elements("connectionStrings").Remove()
        config.Root.Elements("appSettings").Remove()
        config.Root.AddFirst(
            New XElement("appSettings",
                New XElement("add", New XAttribute("key", "FeedFile"), New XAttribute("value", FeedPath)),
                New XElement("add", New XAttribute("key", "RefreshTimerInterval"), New XAttribute("value", "300")),
                settings.Select(Function(s) New XElement("add", New XAttribute("key", s.Split("="c)(0)), New XAttribute("value", s.Split("="c)(1))))),
            New XElement("connectionStrings",
                New XElement("add", New XAttribute("name", "rtd"), New XAttribute("connectionString", ConnectionString),
                             New XAttribute("providerName", "MySqlConnector"))))
        Dim configPath As String = Path.Combine(Folder, "RealTimeToDB.exe.config")
        config.Save(configPath)

        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = configPath}
        Domain = AppDomain.CreateDomain("RealTimeToDB", Nothing, setup)
        App = CType(Domain.CreateInstanceAndUnwrap(GetType(ProgramRunner).Assembly.FullName, GetType(ProgramRunner).FullName), ProgramRunner)
        App.Open()
    End Sub

    ''' <summary>
    ''' Clicks a Start item and waits until the table is loaded. The feed is written after that:
    ''' an RTD server notifies changes, values present at subscription are saved with the next one.
    ''' </summary>
    Friend Sub Start(ByVal item As String, ByVal table As String)
        App.Click(item)
        Assert.True(WaitUntil(Function() App.Log().Contains("Table rtdtest." & table & " loaded")), App.Log())
    End Sub

    ''' <summary>
    ''' Lines "Feed.Rtd|symbol!field=value", from "symbol field=value".
    ''' </summary>
    Private Sub Feed(ByVal ParamArray lines() As String)
        File.WriteAllLines(FeedPath, lines.Select(Function(line) "Feed.Rtd|" & line.Replace(" "c, "!"c)))
    End Sub

    ''' <summary>
    ''' The last values of quotes by symbol, blank separated.
    ''' </summary>
    Private Shared Function Values() As String
        Return String.Join(" ", Rows("SELECT last FROM quotes ORDER BY symbol").Select(Function(v) If(IsDBNull(v), "NULL", CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture))))
    End Function

    Private Shared Function History() As String
        Return String.Join(",", Rows("SELECT CONCAT(symbol, ' ', last) FROM history ORDER BY id").Select(Function(v) CStr(v)))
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
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            For i As Integer = 0 To columnFormulas.Length - 1 Step 2
                Using command As New MySqlCommand("INSERT INTO rtd_fields (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES ('rtdtest', @table, @column, @formula)", connection)
                    command.Parameters.AddWithValue("@table", table)
                    command.Parameters.AddWithValue("@column", columnFormulas(i))
                    command.Parameters.AddWithValue("@formula", columnFormulas(i + 1))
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
#End Region
End Class

''' <summary>
''' Runs FormRealTimeToDB on a UI thread of its own application domain, as the program's Main
''' does, and reaches its controls through that thread.
''' </summary>
Public Class ProgramRunner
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

    ''' <summary>
    ''' Clicks the menu item or toolbar button of that name.
    ''' </summary>
    Public Sub Click(ByVal name As String)
        Dim item As ToolStripItem = CType(GetType(FormRealTimeToDB).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form), ToolStripItem)
        Form.Invoke(New MethodInvoker(Sub() item.PerformClick()))
    End Sub

    Public Function Log() As String
        Return CStr(Form.Invoke(New Func(Of String)(Function() Form.TextBoxLog.Text)))
    End Function

    ''' <summary>
    ''' "Table RowCount ProgID" of each grid row.
    ''' </summary>
    Public Function GridRows() As String()
        Return CType(Form.Invoke(New Func(Of String())(
            Function() Form.TableServices.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, rdTable)).Select(
                Function(t) t.Table & " " & t.RowCount & " " & t.ProgID).ToArray())), String())
    End Function

    Public Sub Close()
        Form.Invoke(New MethodInvoker(Sub() Form.Close()))
        UiThread.Join(30000)
    End Sub
End Class
