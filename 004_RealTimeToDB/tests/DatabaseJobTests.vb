Imports System.Threading

''' <summary>
''' The core job on MariaDB: each test builds its tables, runs the program's main window and drives it
''' through its menu and toolbar. Values come from the Feed.Rtd stand-in reading the feed file.
''' </summary>
Public Class DatabaseJobTests
    Inherits TestProgram

    ''' <summary>
    ''' quotes with the given symbols: last price from the feed, updated the row time.
    ''' </summary>
    Private Shared Sub QuotesTable(ByVal ParamArray symbols() As String)
        ' symbol is the primary key, so each symbol is one row; last and updated accept NULL, so
        ' rows added by AddSymbols stay NULL until the feed reaches them.
        Exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, updated datetime NULL)")
        AddSymbols("quotes", symbols)
        ' Pairs of column and formula: symbol has no formula, last reads the LAST field of the
        ' row's own symbol through [symbol], and updated takes the row time.
        Fields("quotes", "symbol", Nothing, "last", Last, "updated", "=DATETIME()")
    End Sub

    <Fact>
    Public Sub Start_FromToolbar_LoadsConfigurationFillsGridAndLogs()
        QuotesTable("AAA", "BBB")
        Open()

        ' Start waits for the "loaded" log line, so the feed written next is what gets saved.
        Start("ButtonServiceStart", "quotes")

        ' Each grid row reads "Table RowCount ProgID": two rows from AAA and BBB, both served by
        ' Feed.Rtd.
        Assert.Equal({"rtdtest.quotes 2 Feed.Rtd"}, App.GridRows())
        Dim log As String = App.Log()
        ' Each message only has to appear somewhere in the log; their order is not checked.
        For Each message As String In {"Connection 127.0.0.1.rtdtest added", "Database 127.0.0.1.rtdtest loaded",
                                       "Table rtdtest.quotes added", "Server Feed.Rtd start status: 1"}
            Assert.Contains(message, log)
        Next
    End Sub

    <Fact>
    Public Sub FeedValues_UpdateExistingKeysAndInsertMissingOnes()
        QuotesTable("AAA", "BBB")
        Open()
        ' The Operations menu item starts the job just as the toolbar button does.
        Start("MenuItemServiceStart", "quotes")
        Feed("AAA LAST=1.5", "BBB LAST=2.5")
        ' Values lists last in symbol order, so "1.5 2.5" is AAA then BBB; WaitUntil polls every
        ' 200 ms for up to 20 s.
        Assert.True(WaitUntil(Function() Values() = "1.5 2.5"), Values())

        ' A row deleted from the table meanwhile comes back by INSERT when its UPDATE finds nothing.
        Exec("DELETE FROM quotes WHERE symbol = 'BBB'")
        ' Feed rewrites the whole file, so only these two lines remain.
        Feed("AAA LAST=1.75", "BBB LAST=3")

        ' Values formats with the invariant culture, so BBB's 3 reads "3", not "3.0".
        Assert.True(WaitUntil(Function() Values() = "1.75 3"), Values())
    End Sub

    <Fact>
    Public Sub LoadCode_GivesTheRows()
        ' No symbols: quotes starts empty, and its rows come only from LOAD_CODE.
        QuotesTable()
        Exec("CREATE TABLE symbols (symbol varchar(20))", "INSERT INTO symbols VALUES ('AAA'), ('BBB')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, LOAD_CODE) VALUES ('rtdtest', 'quotes', 'SELECT symbol FROM rtdtest.symbols')")
        Open()
        Start("ButtonServiceStart", "quotes")
        ' quotes has no rows, yet the table loads two, both taken from the symbols query.
        Assert.Equal({"rtdtest.quotes 2 Feed.Rtd"}, App.GridRows())

        Feed("AAA LAST=1", "BBB LAST=2")

        ' Both values arrive even though neither key was in quotes before the feed.
        Assert.True(WaitUntil(Function() Values() = "1 2"), Values())
    End Sub

    <Fact>
    Public Sub HistoryTable_GetsARowPerChange()
        ' IS_HISTORY is 1, and id is filled by AUTO_INCREMENT, so each saved change is a new row.
        Exec("CREATE TABLE history (id int AUTO_INCREMENT PRIMARY KEY, symbol varchar(20) NOT NULL, last double NULL, updated datetime NULL)",
             "CREATE TABLE symbols (symbol varchar(20))", "INSERT INTO symbols VALUES ('AAA'), ('BBB')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, LOAD_CODE, IS_HISTORY) VALUES ('rtdtest', 'history', 'SELECT symbol FROM rtdtest.symbols', 1)")
        Fields("history", "id", Nothing, "symbol", Nothing, "last", Last, "updated", "=DATETIME()")
        Open()
        Start("ButtonServiceStart", "history")
        Feed("AAA LAST=1", "BBB LAST=2")
        Assert.True(WaitUntil(Function() History() = "AAA 1,BBB 2"), History())

        ' Only AAA changes (1 to 1.5); BBB stays at 2, so exactly one row is added: "AAA 1,BBB
        ' 2,AAA 1.5".
        Feed("AAA LAST=1.5", "BBB LAST=2")

        Assert.True(WaitUntil(Function() History() = "AAA 1,BBB 2,AAA 1.5"), History())
    End Sub

    <Fact>
    Public Sub InternalFormulas_AndColumnInTopics()
        ' rounded is datetime(6), which keeps microseconds, so the whole-second check below can
        ' see any fraction left over.
        Exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, local datetime NULL, utc datetime NULL, day date NULL, rounded datetime(6) NULL)",
             "INSERT INTO quotes (symbol) VALUES ('AAA'), ('BBB')")
        Fields("quotes", "symbol", Nothing, "last", Last, "local", "=NOW()", "utc", "=UTCNOW()", "day", "=DATE()", "rounded", "=DATETIME0()")
        Open()
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=10", "BBB LAST=20")

        Assert.True(WaitUntil(Function() Values() = "10 20"), Values())
        ' With several columns, Rows returns the single row's values in column order.
        Dim row() As Object = Rows("SELECT local, utc, day, rounded FROM quotes WHERE symbol = 'AAA'")
        Assert.InRange(CDate(row(0)), DateTime.Now.AddMinutes(-1), DateTime.Now)
        Assert.InRange(CDate(row(1)), DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow)
        Assert.Equal(DateTime.Today, CDate(row(2)))
        ' The row time rounded up to a whole second, to the microsecond.
        Assert.Equal(0L, CDate(row(3)).Ticks Mod TimeSpan.TicksPerSecond)
    End Sub

    <Fact>
    Public Sub TimeZone_GivesTheRowTimeInTheTableZone_InvalidZoneIsLoggedAndLeftOut()
        ' quotes gets the valid offset +09:00; other gets a zone id that cannot be parsed.
        Exec("CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, updated datetime NULL, utc datetime NULL)",
             "INSERT INTO quotes (symbol) VALUES ('AAA')", "CREATE TABLE other LIKE quotes", "INSERT INTO other (symbol) VALUES ('AAA')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, TIME_ZONE) VALUES ('rtdtest', 'quotes', '+09:00'), ('rtdtest', 'other', 'Mars/Olympus')")
        For Each table As String In {"quotes", "other"}
            Fields(table, "symbol", Nothing, "last", Last, "updated", "=DATETIME()", "utc", "=UTCNOW()")
        Next
        Open()
        ' Start waits only for quotes, because other is never added.
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=1")

        Assert.True(WaitUntil(Function() Values() = "1"), Values())
        Dim row() As Object = Rows("SELECT updated, utc FROM quotes")
        ' The +09:00 zone puts updated 540 minutes ahead of utc; the one-minute margin allows for
        ' the seconds between the two readings.
        Assert.InRange((CDate(row(0)) - CDate(row(1))).TotalMinutes, 9 * 60 - 1.0, 9 * 60 + 1.0)
        Assert.Contains("Table `rtdtest`.`other` has invalid time zone: Mars/Olympus", App.Log())
        ' Only quotes, with its one row, appears in the grid.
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
        ' Two seconds cover several refreshes at the 300 ms interval from WriteConfig, so a paused
        ' save would have shown up by now.
        Thread.Sleep(2000)
        Assert.Equal("1", Values())

        ' Save writes the pending value even while the job is paused.
        App.Click("ButtonDatabaseSave")
        Assert.True(WaitUntil(Function() Values() = "2"), Values())
    End Sub

    <Fact>
    Public Sub Reload_TakesNewRows_AndValuesStillSave()
        QuotesTable("AAA")
        Open()
        Start("ButtonServiceStart", "quotes")
        ' BBB is not a row yet, so its line is ignored and Values shows only AAA.
        Feed("AAA LAST=1", "BBB LAST=2")
        Assert.True(WaitUntil(Function() Values() = "1"), Values())

        Exec("INSERT INTO quotes (symbol) VALUES ('BBB')")
        App.Click("ButtonDatabaseReload")
        ' A second "loaded" line for quotes shows that the reload has finished before the next
        ' feed is written.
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
        ' Stop empties the grid; the log then names the stopped table.
        Assert.True(WaitUntil(Function() App.GridRows().Length = 0), App.Log())
        Assert.Contains("Table rtdtest.quotes stopped", App.Log())
        Feed("AAA LAST=2")
        Thread.Sleep(2000)

        Assert.Equal("1", Values())
    End Sub

    <Fact>
    Public Sub RowRotation_OneRowAtATime_KeepsReachingEveryRow()
        QuotesTable("AAA", "BBB")
        ' One row is subscribed at a time, so both values reaching the table means the rows keep
        ' rotating.
        Open("Feed.RtdMaxUpdateRows=1", "Feed.RtdMinUpdateTime=0", "Feed.RtdMaxUpdateTime=1000")
        Start("ButtonServiceStart", "quotes")
        Feed("AAA LAST=1", "BBB LAST=2")
        Assert.True(WaitUntil(Function() Values() = "1 2"), Values())

        Feed("AAA LAST=3", "BBB LAST=4")

        Assert.True(WaitUntil(Function() Values() = "3 4"), Values())
    End Sub

    <Fact>
    Public Sub Unlicensed_SevenTablesTwoServersTwentyRows()
        ' Tables are started in name order: t1 (25 rows), t2 on a second ProgID, t3 on a third one
        ' (refused), t4 to t8 (t4 to t7 make seven tables), t9 (refused).
        For i As Integer = 1 To 9
            Exec("CREATE TABLE t" & i & " (symbol varchar(20) PRIMARY KEY, last double NULL)", "INSERT INTO t" & i & " (symbol) VALUES ('AAA')")
            ' t2 uses the Second.Rtd server and t3 uses Third.Rtd; every other table uses
            ' Feed.Rtd.
            Fields("t" & i, "symbol", Nothing, "last", Last.Replace("Feed.Rtd", If(i = 2, "Second.Rtd", If(i = 3, "Third.Rtd", "Feed.Rtd"))))
        Next
        ' 24 more symbols give t1 25 rows, which the grid caps at 20.
        AddSymbols("t1", Enumerable.Range(1, 24).Select(Function(i) "S" & i).ToArray())
        Open()
        ' Start is not used here: several tables load, and the check waits for the whole grid.
        App.Click("ButtonServiceStart")

        ' t3 and t9 are missing; t1, t2 and t4 to t8 make the seven tables.
        Dim expected As String = "rtdtest.t1 20 Feed.Rtd,rtdtest.t2 0 Second.Rtd,rtdtest.t4 1 Feed.Rtd,rtdtest.t5 1 Feed.Rtd," &
            "rtdtest.t6 1 Feed.Rtd,rtdtest.t7 1 Feed.Rtd,rtdtest.t8 1 Feed.Rtd"
        Assert.True(WaitUntil(Function() String.Join(",", App.GridRows()) = expected), String.Join(",", App.GridRows()))
        Assert.Contains("Server Third.Rtd is not licensed", App.Log())
        Assert.Contains("Table `rtdtest`.`t9` is not licensed", App.Log())
    End Sub

    Private Shared Function History() As String
        ' Each history row becomes "symbol last", in id order, so the order of inserts is checked.
        Return String.Join(",", Rows("SELECT CONCAT(symbol, ' ', last) FROM history ORDER BY id").Select(Function(v) CStr(v)))
    End Function
End Class
