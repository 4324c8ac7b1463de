''' <summary>
''' DDE values into MariaDB: columns whose formula is =Service|Topic!Item, served by ddeServer through
''' the NDde stand-in, which reads "Service|Topic!Item=value" lines of the feed file.
''' </summary>
Public Class DdeJobTests
    Inherits TestProgram

    ''' <summary>
    ''' Shared CREATE statement: two nullable value columns, last and bid.
    ''' </summary>
    Private Const QuotesTable As String = "CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, bid double NULL)"

    <Fact>
    Public Sub DdeColumns_UpdateExistingKeysInsertNewOnes_AndAChangedValueReachesTheTable()
        ' The rows are those of LOAD_CODE: AAA is in the table (UPDATE), BBB is not (INSERT).
        Exec(QuotesTable,
             "INSERT INTO quotes (symbol) VALUES ('AAA')",
             "CREATE TABLE symbols (symbol varchar(20))", "INSERT INTO symbols VALUES ('AAA'), ('BBB')",
             "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, LOAD_CODE) VALUES ('rtdtest', 'quotes', 'SELECT symbol FROM rtdtest.symbols')")
        ' Both forms name service Quotes, the row's symbol as topic, and an item; the quotes
        ' around '[symbol]' and 'Bid' give the same topic and item as the bare form.
        Fields("quotes", "symbol", Nothing, "last", "=Quotes|[symbol]!Last", "bid", "=Quotes|'[symbol]'!'Bid'")
        ' Written before Open, so these values already exist when the conversations start.
        Feed("Quotes|AAA!Last=1", "Quotes|AAA!Bid=0.5", "Quotes|BBB!Last=2", "Quotes|BBB!Bid=1.5")
        Open()
        Start("ButtonServiceStart", "quotes")

        ' Both Last values change, and that change is what the first check waits for.
        Feed("Quotes|AAA!Last=1.25", "Quotes|AAA!Bid=0.5", "Quotes|BBB!Last=2.25", "Quotes|BBB!Bid=1.5")
        Assert.True(WaitUntil(Function() Quotes() = "AAA 1.25 0.5,BBB 2.25 1.5"), Quotes())

        ' Only AAA's Bid changes (0.5 to 0.75), which shows that a single changed item reaches its
        ' row.
        Feed("Quotes|AAA!Last=1.25", "Quotes|AAA!Bid=0.75", "Quotes|BBB!Last=2.25", "Quotes|BBB!Bid=1.5")
        Assert.True(WaitUntil(Function() Quotes() = "AAA 1.25 0.75,BBB 2.25 1.5"), Quotes())
    End Sub

    <Fact>
    Public Sub MissingService_IsLoggedAndItsTableNotOperational_AsIsAServiceThatGoesAway()
        Exec(QuotesTable, "INSERT INTO quotes (symbol) VALUES ('AAA')",
             "CREATE TABLE other LIKE quotes", "INSERT INTO other (symbol) VALUES ('AAA')")
        Fields("quotes", "symbol", Nothing, "last", "=Quotes|[symbol]!Last")
        ' Nobody has no lines in the feed, so no conversation with it can be started.
        Fields("other", "symbol", Nothing, "last", "=Nobody|[symbol]!Last")
        Feed("Quotes|AAA!Last=1")
        Open().TraceDde()
        App.Click("ButtonServiceStart")

        Assert.True(WaitUntil(Function() App.Log().Contains("Table rtdtest.quotes loaded") AndAlso App.Log().Contains("Table rtdtest.other loaded")), App.Log())
        ' The lines are sorted as text, so other comes first; it is not operational because of its
        ' missing service.
        Assert.Equal({"rtdtest.other False DDE server is not running", "rtdtest.quotes True OK"}, App.Tables())
        ' The connect failure is traced with its service, topic, error code and message.
        Assert.Contains("DDE ConnectData Connect Exception Nobody AAA 16394 The client failed to establish a conversation with Nobody|AAA.", App.TraceLog())

        ' The rewritten feed has no Quotes lines, so that service goes away and quotes stops as
        ' well.
        Feed("Other|AAA!Last=1")
        ' After sorting, index 1 is quotes.
        Assert.True(WaitUntil(Function() App.Tables()(1) = "rtdtest.quotes False DDE server is not running"), String.Join(",", App.Tables()))
    End Sub

    <Fact>
    Public Sub TwsUserName_IsAppendedToServiceS()
        Exec(QuotesTable, "INSERT INTO quotes (symbol) VALUES ('AAA')")
        Fields("quotes", "symbol", Nothing, "last", "=S|[symbol]!Last")
        ' Both S and Sdemo1 have values, so the saved value shows which service was read.
        Feed("Sdemo1|AAA!Last=1", "S|AAA!Last=100")
        ' TwsUserName demo1 is appended to service S, giving Sdemo1.
        Open("TwsUserName=demo1")
        Start("ButtonServiceStart", "quotes")

        Assert.Equal({"rtdtest.quotes 1 Sdemo1"}, App.GridRows())
        Feed("Sdemo1|AAA!Last=2", "S|AAA!Last=200")
        ' 2, not 200, proves the value came from Sdemo1.
        Assert.True(WaitUntil(Function() Quotes() = "AAA 2"), Quotes())
    End Sub

    ''' <summary>
    ''' "symbol last bid" (NULLs left out) of each row of quotes, comma separated.
    ''' </summary>
    Private Shared Function Quotes() As String
        ' CONCAT_WS skips NULL columns, so a row without a bid reads "AAA 2".
        Return String.Join(",", Rows("SELECT CONCAT_WS(' ', symbol, last, bid) FROM quotes ORDER BY symbol").Select(Function(v) CStr(v)))
    End Function
End Class
