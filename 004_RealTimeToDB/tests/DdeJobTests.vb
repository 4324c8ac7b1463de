Imports System.IO
Imports RealTimeToDB

''' <summary>
''' DDE values into MariaDB: columns whose formula is =Service|Topic!Item, served by ddeServer through
''' the NDde stand-in, which reads "Service|Topic!Item=value" lines of the feed file. The database,
''' window and feed file are those of DatabaseJobTests.
''' </summary>
<Collection("MariaDB")>
Public Class DdeJobTests
    Implements IDisposable

    Private Const QuotesTable As String = "CREATE TABLE quotes (symbol varchar(20) PRIMARY KEY, last double NULL, bid double NULL)"
    Private ReadOnly Db As New DatabaseJobTests()
    Private Probe As DdeProbe

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

    <Fact>
    Public Sub DdeColumns_UpdateExistingKeysInsertNewOnes_AndAChangedValueReachesTheTable()
        ' The rows are those of LOAD_CODE: AAA is in the table (UPDATE), BBB is not (INSERT).
        DatabaseJobTests.Exec(QuotesTable,
                              "INSERT INTO quotes (symbol) VALUES ('AAA')",
                              "CREATE TABLE symbols (symbol varchar(20))", "INSERT INTO symbols VALUES ('AAA'), ('BBB')",
                              "INSERT INTO rtd_tables (TABLE_SCHEMA, TABLE_NAME, LOAD_CODE) VALUES ('rtdtest', 'quotes', 'SELECT symbol FROM rtdtest.symbols')")
        DatabaseJobTests.Fields("quotes", "symbol", Nothing, "last", "=Quotes|[symbol]!Last", "bid", "=Quotes|'[symbol]'!'Bid'")
        Feed("Quotes|AAA!Last=1", "Quotes|AAA!Bid=0.5", "Quotes|BBB!Last=2", "Quotes|BBB!Bid=1.5")
        Open()
        Db.Start("ButtonServiceStart", "quotes")

        Feed("Quotes|AAA!Last=1.25", "Quotes|AAA!Bid=0.5", "Quotes|BBB!Last=2.25", "Quotes|BBB!Bid=1.5")
        Assert.True(DatabaseJobTests.WaitUntil(Function() Quotes() = "AAA 1.25 0.5,BBB 2.25 1.5"), Quotes())

        Feed("Quotes|AAA!Last=1.25", "Quotes|AAA!Bid=0.75", "Quotes|BBB!Last=2.25", "Quotes|BBB!Bid=1.5")
        Assert.True(DatabaseJobTests.WaitUntil(Function() Quotes() = "AAA 1.25 0.75,BBB 2.25 1.5"), Quotes())
    End Sub

    <Fact>
    Public Sub MissingService_IsLoggedAndItsTableNotOperational_AsIsAServiceThatGoesAway()
        DatabaseJobTests.Exec(QuotesTable, "INSERT INTO quotes (symbol) VALUES ('AAA')",
                              "CREATE TABLE other LIKE quotes", "INSERT INTO other (symbol) VALUES ('AAA')")
        DatabaseJobTests.Fields("quotes", "symbol", Nothing, "last", "=Quotes|[symbol]!Last")
        DatabaseJobTests.Fields("other", "symbol", Nothing, "last", "=Nobody|[symbol]!Last")
        Feed("Quotes|AAA!Last=1")
        Open()
        Probe.TraceDde()
        Db.App.Click("ButtonServiceStart")

        Assert.True(DatabaseJobTests.WaitUntil(Function() Db.App.Log().Contains("Table rtdtest.quotes loaded") AndAlso Db.App.Log().Contains("Table rtdtest.other loaded")), Db.App.Log())
        Assert.Equal({"rtdtest.other False DDE server is not running", "rtdtest.quotes True OK"}, Probe.Tables())
        Assert.Contains("DDE ConnectData Connect Exception Nobody AAA 16394 The client failed to establish a conversation with Nobody|AAA.", Probe.TraceLog())

        Feed("Other|AAA!Last=1")
        Assert.True(DatabaseJobTests.WaitUntil(Function() Probe.Tables()(1) = "rtdtest.quotes False DDE server is not running"), String.Join(",", Probe.Tables()))
    End Sub

    <Fact>
    Public Sub TwsUserName_IsAppendedToServiceS()
        DatabaseJobTests.Exec(QuotesTable, "INSERT INTO quotes (symbol) VALUES ('AAA')")
        DatabaseJobTests.Fields("quotes", "symbol", Nothing, "last", "=S|[symbol]!Last")
        Feed("Sdemo1|AAA!Last=1", "S|AAA!Last=100")
        Open("TwsUserName=demo1")
        Db.Start("ButtonServiceStart", "quotes")

        Assert.Equal({"rtdtest.quotes 1 Sdemo1"}, Db.App.GridRows())
        Feed("Sdemo1|AAA!Last=2", "S|AAA!Last=200")
        Assert.True(DatabaseJobTests.WaitUntil(Function() Quotes() = "AAA 2"), Quotes())
    End Sub

    Private Sub Open(ByVal ParamArray settings() As String)
        Db.Open(settings)
        Probe = CType(Db.Domain.CreateInstanceAndUnwrap(GetType(DdeProbe).Assembly.FullName, GetType(DdeProbe).FullName), DdeProbe)
    End Sub

    Private Sub Feed(ByVal ParamArray lines() As String)
        File.WriteAllLines(Db.FeedPath, lines)
    End Sub

    ''' <summary>
    ''' "symbol last bid" (NULLs left out) of each row of quotes, comma separated.
    ''' </summary>
    Private Shared Function Quotes() As String
        Return String.Join(",", DatabaseJobTests.Rows("SELECT CONCAT_WS(' ', symbol, last, bid) FROM quotes ORDER BY symbol").Select(Function(v) CStr(v)))
    End Function
End Class

''' <summary>
''' Reaches the program's manager and trace inside the application domain that runs the window.
''' </summary>
Public Class DdeProbe
    Inherits MarshalByRefObject

    Private ReadOnly TraceText As New StringWriter()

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
        Dim form As Form = Application.OpenForms(0)
        Dim manager As rdManager = CType(GetType(FormRealTimeToDB).GetField("Manager", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), rdManager)
        Return CType(form.Invoke(New Func(Of String())(
            Function() manager.Tables.Select(Function(t) t.Table & " " & t.IsOperational & " " & t.Status).OrderBy(Function(s) s).ToArray())), String())
    End Function
End Class
