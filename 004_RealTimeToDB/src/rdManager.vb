' Coordinates real-time data servers and database tables. On start it reads the connection strings
' and loads each database's table configurations. It then creates one rdTable per table and ProgID
' pair, and one IRDServer per ProgID that all matching tables share, and runs a repeating timer
' that asks every server to refresh. Servers report back through ServerWorkCompleted, which copies
' topic counts and times into the matching tables and tells them to save, or to terminate while
' stopping. Tables report through TableWorkCompleted, which removes terminated ones. The Tables,
' Servers and Databases collections and the IsStopping flag are shared state, and the Start, Pause
' and Stop button properties are recomputed from them and announced through PropertyChanged.
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO

''' <summary>
''' The class managing refresh of tables, databases and servers.
''' </summary>
''' <remarks></remarks>
Public Class rdManager
    Implements INotifyPropertyChanged
    Implements IDisposable

#Region "INotifyPropertyChanged"
    ''' <summary>
    ''' Raised with the names StartEnabled, PauseEnabled or StopEnabled whenever the state behind
    ''' the buttons may have changed.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        ' PropertyChangedEvent is the backing field that Visual Basic generates for the event, so
        ' no event args are created when nobody listens.
        If PropertyChangedEvent IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    ''' <summary>
    ''' Used as the timer's synchronizing object and to show a wait cursor during start.
    ''' </summary>
    Private ParentForm As Form
#End Region

#Region "Properties"
    ''' <summary>
    ''' Keyed by "server.database", or by the server alone when the connection string has no
    ''' database. LoadConnections rebuilds it on each Start.
    ''' </summary>
    Private Databases As New Dictionary(Of String, rdDatabase)
    ''' <summary>
    ''' A BindingList, so bound controls see each add and remove. A table leaves the list only when
    ''' it reports the Terminated state to TableWorkCompleted.
    ''' </summary>
    Private _Tables As New BindingList(Of rdTable)
    ''' <summary>
    ''' Keyed by ProgID, so every table with the same ProgID shares one server. Entries are removed
    ''' only by TerminateServer.
    ''' </summary>
    Private Servers As New Dictionary(Of String, IRDServer)
    ''' <summary>
    ''' True when Start comes from StartAll and False when it comes from StartAtStartup. Only in the
    ''' first case may Start ask the user to restart with admin privileges.
    ''' </summary>
    Private AdminRequestEnable As Boolean

    ''' <summary>
    ''' The list of tables
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Tables() As BindingList(Of rdTable)
        Get
            Return _Tables
        End Get
    End Property

    Private _IsStopping As Boolean

    ''' <summary>
    ''' True from StopAll until the last table has been removed. While it is set, completed server
    ''' work terminates tables instead of saving them, and every button property is False.
    ''' </summary>
    Private Property IsStopping As Boolean
        Get
            Return _IsStopping
        End Get
        Set(ByVal value As Boolean)
            ' Notifications are raised only on a real change, so repeated assignments of the same
            ' value are silent.
            If _IsStopping <> value Then
                _IsStopping = value
                NotifyPropertyChanged("StartEnabled")
                NotifyPropertyChanged("PauseEnabled")
                NotifyPropertyChanged("StopEnabled")
            End If
        End Set
    End Property

    Private _InstanceName As String

    ''' <summary>
    ''' The current instance name
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property InstanceName As String
        Get
            ' Resolution order is an explicit value, then the InstanceName app setting, then "x64"
            ' or "x86" by process bitness. Start assigns Nothing first, so each start rereads the
            ' setting.
            If String.IsNullOrEmpty(_InstanceName) Then
                _InstanceName = ConfigurationHelper.GetAppSettingsString("InstanceName", Nothing)
                If String.IsNullOrEmpty(_InstanceName) Then
                    _InstanceName = If(Environment.Is64BitProcess, "x64", "x86")
                End If
            End If
            Return _InstanceName
        End Get
        Set(ByVal value As String)
            _InstanceName = value
        End Set
    End Property

    ''' <summary>
    ''' Count of refresh cycles without data after which a non-DDE server is restarted in
    ''' ServerWorkCompleted. Start rereads it from the NoDataLimit setting.
    ''' </summary>
    Private NoDataLimit As Integer = 20

    Private Const DefaultRefreshTimerInterval As Integer = 2000
    ''' <summary>
    ''' Serves two roles: a one-shot 100 ms tick handled by RefreshTimer_StartElapsed, and then the
    ''' repeating refresh handled by RefreshTimer_Elapsed. The handlers are swapped so that only one
    ''' of them is attached at a time.
    ''' </summary>
    Private RefreshTimer As System.Timers.Timer
#End Region

#Region "Initialization"
    ''' <summary>
    ''' Creates the instance of rdManager
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal parent As Form)
        Me.ParentForm = parent

        RefreshTimer = New System.Timers.Timer
        RefreshTimer.Interval = ConfigurationHelper.GetAppSettingsInteger("RefreshTimerInterval", DefaultRefreshTimerInterval)
        ' With the form as SynchronizingObject, Elapsed handlers run on the form's thread, which
        ' is how RefreshTimer_StartElapsed can set the form cursor directly.
        RefreshTimer.SynchronizingObject = parent
        RefreshTimer.AutoReset = True
        ' The refresh handler is attached from construction. StartAtStartup and StartAll replace
        ' it with the start handler until the start tick has fired.
        AddHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed

        ' When a setting is missing, the default of -1 is passed to dbConnect unchanged.
        dbConnect.ConnectionTimeout = ConfigurationHelper.GetAppSettingsInteger("ConnectionTimeout", -1)
        dbConnect.CommandTimeout = ConfigurationHelper.GetAppSettingsInteger("CommandTimeout", -1)

        ' Loading the data processor here makes it available to every table before any Start,
        ' because rdTable.DataProcessor is shared by all tables.
        AttachDataProcessor()
    End Sub

    ''' <summary>
    ''' Leaves rdTable.DataProcessor set only when the DataProcessor setting names a file that
    ''' loads, exposes a matching type and whose AppStart succeeds. Every failure is logged and
    ''' leaves it Nothing.
    ''' </summary>
    Private Sub AttachDataProcessor()
        Dim dataProcessor As String = ConfigurationHelper.GetAppSettingsString("DataProcessor", "")
        If String.IsNullOrEmpty(dataProcessor) Then
            Return
        End If

        ' CodeBase is a file URI; LocalPath turns it into a plain path for the folder of the
        ' executing assembly.
        Dim codeBaseUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
        Dim rootPath As String = Path.GetDirectoryName(codeBaseUri.LocalPath)

        Dim filename As String
        ' The path is first tried as given, which resolves relative names against the current
        ' directory. Only if that fails is it tried beside the assembly, so "proc.dll" absent from
        ' the working folder is looked up next to the executable.
        If File.Exists(dataProcessor) Then
            filename = dataProcessor
        ElseIf File.Exists(Path.Combine(rootPath, dataProcessor)) Then
            filename = Path.Combine(rootPath, dataProcessor)
        Else
            AppMessage.Add(Me, "Data processor {0} does not exists", dataProcessor)
            Return
        End If

        Dim loadingMessage As String = Nothing
        rdTable.DataProcessor = LoadAssembly(Of GaltarioRTD.IRDDataProcessor)(filename, loadingMessage)
        If rdTable.DataProcessor Is Nothing Then
            ' Attaching data processor {0}: {1}
            AppMessage.Add(Me, "Attaching data processor {0}: {1}", dataProcessor, loadingMessage)
            Return
        End If

        Try
            ' An exception from AppStart detaches the processor again, so a half-started processor
            ' is never used by tables.
            rdTable.DataProcessor.AppStart()
        Catch ex As Exception
            rdTable.DataProcessor = Nothing
            ' Attaching data processor {0}: {1}
            AppMessage.Add(Me, "Attaching data processor {0}: {1}", dataProcessor, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an instance of the first exported type that implements an interface with T's full
    ''' name, or Nothing with message set. Activator.CreateInstance needs a public parameterless
    ''' constructor, and a missing one ends in the MissingMethodException branch.
    ''' </summary>
    Private Shared Function LoadAssembly(Of T)(filename As String, ByRef message As String) As T
        ' For a missing file the message stays unchanged; AttachDataProcessor has already checked
        ' that the file exists.
        If File.Exists(filename) = False Then
            Return Nothing
        End If

        Try
            Dim targetInterfaceName As String = GetType(T).FullName
            For Each exportedType As Type In System.Reflection.Assembly.LoadFrom(filename).GetExportedTypes()
                ' GetInterface matches by interface name, and the first match in GetExportedTypes
                ' order wins when several types qualify.
                If exportedType.GetInterface(targetInterfaceName) IsNot Nothing Then
                    Return CType(Activator.CreateInstance(exportedType), T)
                End If
            Next

            ' Reached when the assembly loads but no exported type matches, for example an
            ' assembly that exports only helper classes.
            message = String.Format(
                Globalization.CultureInfo.InvariantCulture, "The {0} interface is not implemented", targetInterfaceName)
            Return Nothing
        Catch ex As IO.FileNotFoundException
            message = ex.Message
        Catch ex As IO.FileLoadException
            message = ex.Message
        Catch ex As BadImageFormatException
            message = ex.Message
        Catch ex As Security.SecurityException
            message = ex.Message
        Catch ex As Reflection.TargetInvocationException
            message = ex.Message
        Catch ex As MissingMethodException
            message = ex.Message
        Catch ex As Exception
            ' Any other failure is reported the same way, so the caller only has to test for
            ' Nothing.
            message = ex.Message
        End Try

        Return Nothing
    End Function

#End Region

#Region "Start, Pause and Stop manager"
    ''' <summary>
    ''' Gets a value for the Start button
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property StartEnabled() As Boolean
        Get
            ' With no tables this is always True. After a pause the timer is stopped, so Start
            ' is enabled again to resume, but not while the tables are stopping.
            Return Not (Tables.Count <> 0 AndAlso RefreshTimer.Enabled) AndAlso Not IsStopping
        End Get
    End Property

    ''' <summary>
    ''' Gets a value for the Pause button
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property PauseEnabled() As Boolean
        Get
            ' Pause applies only while tables exist and the timer is running, and never during a
            ' stop.
            Return Tables.Count > 0 AndAlso RefreshTimer.Enabled AndAlso Not IsStopping
        End Get
    End Property

    ''' <summary>
    ''' Gets a value for the Stop button
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property StopEnabled() As Boolean
        Get
            ' Stop needs no running timer, so paused tables can still be stopped.
            Return Tables.Count > 0 AndAlso Not IsStopping
        End Get
    End Property

    ''' <summary>
    ''' Load databases and creates tables
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadConnections()
        ' Reads every connection string and keeps those that are non-empty, written in the
        ' application's own config file, unique by name and of a known server type. Each kept one
        ' gets its local database file ensured and an rdDatabase.
        Dim connects As ConnectionStringSettingsCollection = Nothing

        Try
            ' A config error returns before Databases.Clear, so the databases from any earlier
            ' start stay in place.
            connects = ConfigurationManager.ConnectionStrings
        Catch ex As ConfigurationErrorsException
            If ex.InnerException IsNot Nothing Then
                ' Loading connections: {0}
                AppMessage.Add(Me, "Loading connections: {0}", ex.Message & " " & ex.InnerException.Message)
            Else
                ' Loading connections: {0}
                AppMessage.Add(Me, "Loading connections: {0}", ex.Message)
            End If
            Return
        End Try

        Databases.Clear()

        For Each conn As ConnectionStringSettings In connects
            If String.IsNullOrEmpty(conn.ConnectionString) Then
                Continue For
            End If
            ' Entries inherited from machine.config, and not written in RealTimeToDB.exe.config, are skipped.
            If Not conn.ElementInformation.IsPresent Then
                Continue For
            End If

            Dim srv As String = DbNameHelper.GetServer(conn.ConnectionString)
            Dim dbname As String = DbNameHelper.GetDatabase(conn.ConnectionString)
            ' For example, server "srv1" with database "rtd" gives "srv1.rtd", and server "srv1"
            ' alone gives "srv1".
            Dim name As String = If(String.IsNullOrEmpty(dbname), srv, srv & "." & dbname)

            Dim database As rdDatabase = Nothing
            ' The first connection with a given name wins; later ones are only reported.
            If Databases.TryGetValue(name, database) Then
                ' Duplicated connection {0} skipped
                AppMessage.Add(Me, "Duplicated connection {0} skipped", name)
                Continue For
            End If

            Dim st As DbServerType = DbServerFinder.GetServerType(conn.ProviderName, conn.ConnectionString)
            If st = DbServerType.Unknown OrElse st = DbServerType.NotInitialized Then
                Continue For
            End If

            ' Runs before the rdDatabase is created, so a missing local database file is copied
            ' into place before anything connects to it.
            CreateLocalDB(conn.ProviderName, conn.ConnectionString, st)

            database = New rdDatabase(conn.ProviderName, conn.ConnectionString, st)
            Databases.Add(name, database)
            ' Connection {0} added
            AppMessage.Add(Me, "Connection {0} added", name)
        Next
    End Sub

    ''' <summary>
    ''' Copies the Resources\rtd.sdf template from the application folder to the file named as
    ''' server in the expanded connection string. This happens only for the SqlServerCE type, only
    ''' when the target is absent and only when its name ends in rtd.sdf. The copy never overwrites,
    ''' and path, IO and access errors are swallowed.
    ''' </summary>
    Friend Sub CreateLocalDB(providerName As String, connectionString As String, serverType As DbServerType)
        If serverType <> DbServerType.SqlServerCE Then
            Return
        End If
        If String.IsNullOrEmpty(connectionString) Then
            Return
        End If

        ' The server is read from the expanded connection string, so the existence check and the
        ' copy use the expanded path.
        Dim server As String = DbNameHelper.GetServer(dbConnect.ExpandConnectionString(connectionString))
        If String.IsNullOrEmpty(server) Then
            Return
        End If

        If File.Exists(server) = True Then
            Return
        End If

        ' The check ignores case, so "C:\Data\RTD.SDF" is created but "C:\Data\other.sdf" is not.
        If server.EndsWith("rtd.sdf", StringComparison.OrdinalIgnoreCase) = False Then
            Return
        End If

        Dim codeBaseUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
        Dim rootPath As String = Path.GetDirectoryName(codeBaseUri.LocalPath)
        If File.Exists(Path.Combine(rootPath, "Resources\rtd.sdf")) = False Then
            Return
        End If

        Try
            If Directory.Exists(Path.GetDirectoryName(server)) = False Then
                ' The target folder is created first, because File.Copy fails when the destination
                ' directory is missing.
                Directory.CreateDirectory(Path.GetDirectoryName(server))
            End If
            File.Copy(Path.Combine(rootPath, "Resources\rtd.sdf"), server, False)
        Catch ex As ArgumentException
        Catch ex As IO.IOException
        Catch ex As NotSupportedException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Start tables (if possible)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartAtStartup()
        ' Does nothing if tables already exist or a timer tick is pending. Otherwise it schedules
        ' Start 100 ms later with admin prompts disabled.
        If Tables.Count > 0 Then
            Return
        End If

        If RefreshTimer.Enabled Then
            Return
        End If

        ' Both handlers are removed before one is added, so repeated calls never attach the start
        ' handler twice. RemoveHandler on a handler that is not attached does nothing.
        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_StartElapsed
        AddHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_StartElapsed

        AdminRequestEnable = False

        ' One-shot mode makes the start tick fire once; RefreshTimer_StartElapsed restores
        ' AutoReset afterwards.
        RefreshTimer.AutoReset = False
        RefreshTimer.Interval = 100
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Start tables (if possible)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartAll()
        ' With tables present this resumes after a pause by restarting the timer. Otherwise it
        ' schedules the same 100 ms start as StartAtStartup but allows the admin prompt.
        If Tables.Count > 0 Then
            StartTimer()
            Return
        End If

        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_StartElapsed
        AddHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_StartElapsed

        AdminRequestEnable = True

        RefreshTimer.AutoReset = False
        RefreshTimer.Interval = 100
        RefreshTimer.Start()
    End Sub

    Private Sub RefreshTimer_StartElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Stopping clears Enabled, so StartTimer inside Start sees a stopped timer and starts it
        ' again.
        RefreshTimer.Stop()

        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_StartElapsed
        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
        ' Swaps back to the refresh handler before Start, so the next tick refreshes servers
        ' instead of starting again.
        AddHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed

        Me.ParentForm.Cursor = Cursors.WaitCursor
        Try
            ' AutoReset is restored before Start so that the timer started there repeats.
            RefreshTimer.AutoReset = True
            Start()
        Finally
            ' The Finally block restores the cursor even if Start throws.
            Me.ParentForm.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Builds databases, tables and servers from configuration, starts the servers, loads the
    ''' operational tables and starts the refresh timer. If tables already exist, it only resumes
    ''' the timer.
    ''' </summary>
    Private Sub Start()
        If Tables.Count > 0 Then
            StartTimer()
            Return
        End If

        ' Assigning Nothing makes the InstanceName getter resolve the value again from settings.
        InstanceName = Nothing

        ' Padding with spaces allows whole-word matches. TOS and VFX are always added, so the
        ' setting "ABC" becomes " VFX TOS ABC ".
        Dim runAsServers As String = " " & ConfigurationHelper.GetAppSettingsString("ServersAsAdmin", "TOS VFX").Trim & " "
        If runAsServers.IndexOf(" TOS ", StringComparison.OrdinalIgnoreCase) < 0 Then
            runAsServers = " TOS " & runAsServers.Trim & " "
        End If
        If runAsServers.IndexOf(" VFX ", StringComparison.OrdinalIgnoreCase) < 0 Then
            runAsServers = " VFX " & runAsServers.Trim & " "
        End If
        LoadConnections()

        ' NoDataLimit is reread on each start, so a changed setting takes effect without
        ' restarting the application.
        NoDataLimit = ConfigurationHelper.GetAppSettingsInteger("NoDataLimit", 20)

        ' tableConfigurations accumulates across all databases, while configurations is cleared
        ' and refilled by each database.Load call.
        Dim tableConfigurations As New Dictionary(Of String, rdTableConfiguration)(StringComparer.OrdinalIgnoreCase)
        Dim configurations As New Dictionary(Of String, List(Of rdColumn))(StringComparer.OrdinalIgnoreCase)

        Dim defaultConfiguration As New rdTableConfiguration()

        Dim isAdmin As Boolean = AdminHelper.IsRunAsAdmin()
        Dim serverIsAdmin As Boolean = True
        ' Once the user declines the prompt, no further prompts are shown during this Start.
        Dim rejectAdmin As Boolean = False

        For Each database As rdDatabase In Databases.Values
            configurations.Clear()

            ' Database {0} loading ...
            AppMessage.Add(database, "Database {0} loading ...", database.DatabaseName)
            ' A failed load logs the connection's last message when there is one, or a generic
            ' message, and the database is skipped.
            If database.Load(tableConfigurations, configurations) = False Then
                If String.IsNullOrEmpty(database.Connect.LastMessage) Then
                    ' Error of database {0} loading
                    AppMessage.Add(database, "Error of database {0} loading", database.DatabaseName)
                Else
                    AppMessage.Add(database, database.Connect.LastMessage)
                End If
                Continue For
            End If

            If configurations.Count = 0 Then
                ' Database {0} has no configuration
                AppMessage.Add(Me, "Database {0} has no configuration", database.DatabaseName)
                Continue For
            End If

            ' Database {0} loaded
            AppMessage.Add(database, "Database {0} loaded", database.DatabaseName)

            ' Holds "table.ProgID" keys for one database, so a table with many columns on the same
            ' ProgID produces a single AddTable call.
            Dim serverKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim tableConfiguration As rdTableConfiguration = Nothing
            For Each tableName As String In configurations.Keys
                If tableConfigurations.TryGetValue(tableName, tableConfiguration) = False Then
                    ' A table without its own configuration uses the shared default object, and
                    ' only its TableName is overwritten.
                    tableConfiguration = defaultConfiguration
                    tableConfiguration.TableName = tableName
                Else
                    If tableConfiguration.IsDisabled = True Then
                        ' Table {0} is disabled
                        AppMessage.Add(Me, "Table {0} is disabled", tableConfiguration.Table)
                        Continue For
                    End If
                    ' An empty table instance name matches every instance. For example, a table
                    ' set to "x64" is skipped in a 32-bit process that has no InstanceName
                    ' setting, because InstanceName resolves to "x86".
                    If String.IsNullOrEmpty(tableConfiguration.InstanceName) = False AndAlso
                        String.Equals(tableConfiguration.InstanceName, InstanceName,
                                      StringComparison.OrdinalIgnoreCase) = False Then
                        ' Table {0} is skipped by instance name {1}
                        AppMessage.Add(Me, "Table {0} is skipped by instance name {1}", tableConfiguration.Table,
                                       tableConfiguration.InstanceName)
                        Continue For
                    End If
                End If

                Dim columns As List(Of rdColumn) = configurations(tableName)
                For Each column As rdColumn In columns
                    ' Columns without a ProgID never create tables.
                    If column.ProgID Is Nothing Then
                        Continue For
                    End If
                    Dim key As String = tableName & "." & column.ProgID
                    If serverKeys.Contains(key) = True Then
                        Continue For
                    End If
                    serverKeys.Add(key)

                    ' For example, the ProgID "vfx" is found in " VFX TOS " because the search
                    ' ignores case and matches whole space-delimited words.
                    serverIsAdmin = runAsServers.IndexOf(" " & column.ProgID & " ", StringComparison.OrdinalIgnoreCase) >= 0
                    ' The prompt appears only for an admin-only server when the process is not
                    ' elevated, the user has not declined yet and the start came from StartAll.
                    If serverIsAdmin = True AndAlso isAdmin = False AndAlso rejectAdmin = False AndAlso AdminRequestEnable = True Then
                        If MsgBox(LocalizationManager.GetString("Server {0} requires admin privileges to get the data.\r\nWould you like to restart the app with the admin privileges?", column.ProgID), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            rejectAdmin = True
                            Continue For
                        End If
                        ' If the elevated restart is launched, this Start returns at once without
                        ' starting servers or timers. If it fails, execution falls through and the
                        ' table is skipped below.
                        If AdminHelper.RestartAsAdmin("/start") = True Then
                            Return
                        End If
                    End If
                    If serverIsAdmin = True AndAlso isAdmin = False Then
                        ' Table {0} is skipped as required Admin privileges for {1} server
                        AppMessage.Add(Me, "Table {0} is skipped as required Admin privileges for {1} server", tableConfiguration.Table, column.ProgID)
                        Continue For
                    End If

                    ' The full column list of the table goes to every table created for it,
                    ' whichever ProgID triggered the call.
                    AddTable(database, tableName, column.ProgID, column.IsDdeField, tableConfiguration, columns)
                Next
            Next
        Next

        ' Starts every server in Servers, including any created in this pass, and logs the integer
        ' status each returns.
        For Each server In Servers.Values
            Dim res As Integer = server.ServerStart()
            ' Server {0} start status: {1}
            AppMessage.Add(Me, "Server {0} start status: {1}", server.ProgID, res)
        Next

        Dim isStartTimer As Boolean = False
        ' Only operational tables load, and the refresh timer starts only if at least one did.
        For Each table In Tables
            If table.IsOperational = True Then
                table.LoadAsync()
                isStartTimer = True
            End If
        Next

        If isStartTimer = True Then
            ' Replaces the 100 ms start interval with the configured refresh interval.
            RefreshTimer.Interval = ConfigurationHelper.GetAppSettingsInteger("RefreshTimerInterval", DefaultRefreshTimerInterval)
            StartTimer()
        End If

        ' Raised unconditionally, because Tables may have grown even when the timer did not start.
        NotifyPropertyChanged("StartEnabled")
        NotifyPropertyChanged("PauseEnabled")
        NotifyPropertyChanged("StopEnabled")
    End Sub

    ''' <summary>
    ''' Add a new table into collection
    ''' </summary>
    ''' <param name="database"></param>
    ''' <param name="tableName"></param>
    ''' <param name="progID"></param>
    ''' <param name="configuration"></param>
    ''' <param name="columns"></param>
    ''' <remarks></remarks>
    Private Sub AddTable(ByVal database As rdDatabase, ByVal tableName As String, ByVal progID As String,
                         isDDE As Boolean, ByVal configuration As rdTableConfiguration, ByVal columns As List(Of rdColumn))

        ' A table counts as a duplicate when its name and ProgID match without regard to case and
        ' it belongs to the same rdDatabase instance.
        If TableIndexOf(database, tableName, progID) >= 0 Then
            Return
        End If

        Dim zoneInfo As TimeZoneInfo = Nothing
        ' An unparsable time zone rejects the table before any license or server checks.
        If TimeZoneHelper.ParseToTimeZoneInfo(configuration.TimeZone, zoneInfo) = False Then
            ' Table {0} has invalid time zone: {1}
            AppMessage.Add(Me, "Table {0} has invalid time zone: {1}", tableName, configuration.TimeZone)
            Return
        End If

        ' productType stays 0 when there is no code, the code fails verification or PCode throws.
        Dim productType As Integer = 0
        If String.IsNullOrEmpty(DbRegRegistry.ProductCode) = False Then
            Try
                Dim code As New PCode(DbRegRegistry.ProductCode)
                If code.VerifyCode() = True Then
                    productType = code.Product
                End If
            Catch ex As Exception
            End Try
        End If

        ' Adding an eighth or later table needs IsCodeOK. productType 121 then allows up to 10
        ' tables, 122 up to 15 and 124 any number. For example, with 122 and 12 tables, the inner
        ' test 12 >= 15 is False and the table passes.
        If Tables.Count >= 7 Then
            If DbRegRegistry.IsCodeOK() = False Then
                ' Table {0} is not licensed
                AppMessage.Add(Me, "Table {0} is not licensed", tableName)
                Return
            End If
            If productType <> 121 OrElse Tables.Count >= 10 Then
                If productType <> 122 OrElse Tables.Count >= 15 Then
                    If productType <> 124 Then
                        ' Table {0} is not licensed
                        AppMessage.Add(Me, "Table {0} is not licensed", tableName)
                        Return
                    End If
                End If
            End If
        End If

        ' Counts distinct connection strings over existing tables plus the new one. More than 2
        ' needs IsCodeOK, productType 122 allows up to 5 and 124 any number.
        Dim connections As New HashSet(Of String)
        For Each tb As rdTable In Tables
            connections.Add(tb.Database.Connect.ConnectionString)
        Next
        connections.Add(database.Connect.ConnectionString)
        If connections.Count > 2 Then
            If DbRegRegistry.IsCodeOK() = False Then
                ' Database table {0} is not licensed
                AppMessage.Add(Me, "Database table {0} is not licensed", tableName)
                Return
            End If
            If productType <> 122 OrElse connections.Count > 5 Then
                If productType <> 124 Then
                    ' Database table {0} is not licensed
                    AppMessage.Add(Me, "Database table {0} is not licensed", tableName)
                    Return
                End If
            End If
        End If

        Dim server As IRDServer = Nothing
        ' The first two distinct ProgIDs are always accepted. A third or later new server needs
        ' IsCodeOK and productType 122 or 124.
        If Servers.TryGetValue(progID, server) = False Then
            If Servers.Count >= 2 Then
                If DbRegRegistry.IsCodeOK() = False Then
                    ' Server {0} is not licensed
                    AppMessage.Add(Me, "Server {0} is not licensed", progID)
                    Return
                End If
                Select Case productType
                    Case 122
                    Case 124
                    Case Else
                        ' Server {0} is not licensed
                        AppMessage.Add(Me, "Server {0} is not licensed", progID)
                        Return
                End Select
            End If

            ' The server class is chosen by the column of the first table that needs the ProgID;
            ' later tables with that ProgID reuse this server whatever their own flag.
            If isDDE Then
                server = New ddeServer(progID, AddressOf Me.ServerWorkCompleted)
            Else
                server = New rdServer(progID, AddressOf Me.ServerWorkCompleted)
            End If
            Servers.Add(progID, server)
        End If

        ' rdTable.LicensedRowCount is shared by all tables. It is left unchanged when the code is
        ' not OK or productType has no branch here.
        If DbRegRegistry.IsCodeOK() = False Then
        ElseIf productType = 120 Then
            rdTable.LicensedRowCount = 50
        ElseIf productType = 121 Then
            rdTable.LicensedRowCount = 500
        ElseIf productType = 122 Then
            rdTable.LicensedRowCount = 1000
        ElseIf productType = 124 Then
            rdTable.LicensedRowCount = 1000000
        End If

        Dim newTable As rdTable = Nothing
        Dim table As rdTable = Nothing

        ' If setting TimeZone throws, the Finally block disposes the partly set up table. On
        ' success table is set to Nothing first, so nothing is disposed.
        Try
            table = New rdTable(database, tableName, columns, configuration.LoadCode,
                                configuration.IsHistory, server, AddressOf TableWorkCompleted)
            newTable = table
            newTable.TimeZone = zoneInfo
            table = Nothing
        Finally
            If table IsNot Nothing Then
                table.Dispose()
            End If
        End Try

        Tables.Add(newTable)
        ' Table {0} added
        AppMessage.Add(Me, "Table {0} added", newTable.Table)
    End Sub

    ''' <summary>
    ''' Linear scan returning the list index, or -1 when no table matches.
    ''' </summary>
    Private Function TableIndexOf(ByVal database As rdDatabase, ByVal tableName As String, ByVal progID As String) As Integer
        For i As Integer = 0 To Tables.Count - 1
            With Tables(i)
                If String.Equals(.TableName, tableName, StringComparison.OrdinalIgnoreCase) = True AndAlso
                    String.Equals(.ProgID, progID, StringComparison.OrdinalIgnoreCase) = True AndAlso
                    Object.ReferenceEquals(.Database, database) = True Then
                    Return i
                End If
            End With
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Pause everything
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PauseAll()
        ' Only the timer stops; servers and tables stay, and StartAll resumes them through
        ' StartTimer.
        StopTimer()
    End Sub

    ''' <summary>
    ''' Stop everything
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopAll()
        ' Stopping is asynchronous. Operational servers do a final refresh, and
        ' ServerWorkCompleted then terminates their tables and the server. Other servers are torn
        ' down here directly.
        IsStopping = True

        StopTimer()

        ' ToArray takes a snapshot because TerminateServer removes entries from Servers during the
        ' loop.
        For Each server As IRDServer In Servers.Values.ToArray
            If server.IsOperational = True Then
                ' True requests the same refresh as SaveAll, so the last data is saved before
                ' termination.
                server.RefreshAsync(True)
            Else
                For Each table In Tables
                    If table.ProgID = server.ProgID Then
                        table.TerminateAsync()
                    End If
                Next
                TerminateServer(server)
            End If

        Next

        ' With no tables nothing will ever report completion, so the flag is cleared here.
        ' Otherwise TableWorkCompleted clears it when the last table is removed.
        If Tables.Count = 0 Then
            IsStopping = False
        End If
    End Sub

    ''' <summary>
    ''' Reload everything
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReloadAll()
        ' Reloads every table, including ones that were not operational at start.
        For Each table In Tables
            table.LoadAsync()
        Next
    End Sub

    ''' <summary>
    ''' Refresh servers data
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveAll()
        ' Passes True where the timer passes False, so an explicit save uses the same request that
        ' StopAll uses.
        For Each server As IRDServer In Servers.Values
            server.RefreshAsync(True)
        Next
    End Sub

    ''' <summary>
    ''' After server work is completed, the server is terminated
    ''' </summary>
    ''' <param name="server"></param>
    ''' <remarks></remarks>
    Private Sub TerminateServer(ByVal server As IRDServer)
        ' A server that is still operational after ServerTerminate is reported as stopped. Either
        ' way it is removed from Servers.
        server.ServerTerminate()
        If server.IsOperational = True Then
            ' Server {0} stopped
            AppMessage.Add(Me, "Server {0} stopped", server.ProgID)
        End If

        Servers.Remove(server.ProgID)
    End Sub

    ''' <summary>
    ''' Restarts the server, logs the status and makes every table using its ProgID reconnect.
    ''' </summary>
    Private Sub RestartServer(server As IRDServer)
        Dim res As Integer = server.ServerRestart()
        ' Server {0} restart status: {1}
        AppMessage.Add(Me, "Server {0} restart status: {1}", server.ProgID, res)
        ' The status is also written to the trace when trace saving is enabled and SavingStopped
        ' is True.
        If rdTrace.TraceSaving.Enabled = True AndAlso rdTrace.SavingStopped = True Then
            ' Server {0} restart status: {1}
            rdTrace.WriteLine("Server {0} restart status: {1}", server.ProgID, res)
        End If

        For Each table In Tables
            If table.ProgID = server.ProgID Then
                table.ReconnectAsync()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Data refresh is completed
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Sub ServerWorkCompleted(ByVal result As Object)
        ' Callback handed to every server at creation. Each call updates matching tables and then
        ' either terminates the server during a stop or restarts it after too many empty cycles.
        Dim server As IRDServer = TryCast(result, IRDServer)
        If server Is Nothing Then
            rdTrace.WriteLine("rdManager.WorkCompleted Server is nothing")
            Return
        End If

        Dim isTraceSaving As Boolean = False
        If rdTrace.TraceSaving.Enabled = True AndAlso rdTrace.SavingStopped = True Then
            ' rdManager.WorkCompleted {0} started
            rdTrace.WriteLine("rdManager.WorkCompleted {0} started", IIf(server Is Nothing, "empty!", server.ProgID))
            isTraceSaving = True
        End If

        For Each table In Tables
            If table.ProgID = server.ProgID Then
                If String.IsNullOrEmpty(server.ErrorMessage) = False Then
                    ' A server error becomes the status of each matching table; below it is logged
                    ' once and cleared.
                    table.Status = server.ErrorMessage
                End If
                If isTraceSaving = True Then
                    ' Server {0} returns {1} topics
                    rdTrace.WriteLine("Server {0} returns {1} topics", server.ProgID, server.LastTopicCount)
                End If
                table.LastTopicCount = server.LastTopicCount
                table.LastNotifyTime = server.NotifyTime
                ' The start time moves forward only if topics arrived or the notify time is not
                ' earlier than the table's last start. For example, 0 topics with a notify time
                ' older than the table's start leave LastStartRefreshTime unchanged.
                If server.LastTopicCount > 0 OrElse server.NotifyTime >= table.LastStartRefreshTime Then
                    table.LastStartRefreshTime = server.StartRefreshTime
                End If
                ' During a stop, tables are terminated instead of saved, and their completions
                ' then remove them through TableWorkCompleted.
                If IsStopping = True Then
                    table.TerminateAsync()
                Else
                    table.SaveAsync()
                End If
            End If
        Next

        If String.IsNullOrEmpty(server.ErrorMessage) = False Then
            AppMessage.Add(Me, server.ErrorMessage)
            server.ErrorMessage = Nothing
        End If

        ' The server is removed right after its tables are told to terminate, so no timer tick
        ' reaches it again.
        If IsStopping = True Then
            TerminateServer(server)
            ' rdManager.WorkCompleted {0} terminated
            rdTrace.WriteLine("rdManager.WorkCompleted {0} terminated", IIf(server Is Nothing, "empty!", server.ProgID))
            Return
        End If

        ' DDE servers are never restarted here; others restart once their empty-cycle count
        ' exceeds NoDataLimit, for example a 21st empty cycle with the default 20.
        If server.IsDDE = False AndAlso server.NoDataCycleCount > NoDataLimit Then
            RestartServer(server)
        End If

        If isTraceSaving = True Then
            ' rdManager.WorkCompleted {0} finished
            rdTrace.WriteLine("rdManager.WorkCompleted {0} finished",
                          IIf(server Is Nothing, "empty!", server.ProgID))
        End If
    End Sub

    ''' <summary>
    ''' Data refresh is completed
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Sub TableWorkCompleted(ByVal result As Object)
        ' Callback handed to every table. Only the Terminated state has an effect here.
        Dim table = TryCast(result, rdTable)
        If table Is Nothing Then
            Return
        End If

        If table.State = TableState.Terminated Then
            ' Table {0} stopped
            AppMessage.Add(Me, "Table {0} stopped", table.Table)
            ' Removing the table from the BindingList updates bound controls and feeds the button
            ' properties.
            Tables.Remove(table)
            If Tables.Count = 0 Then
                IsStopping = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Notifies only on a real change. StopEnabled does not depend on the timer, so it is not
    ''' raised.
    ''' </summary>
    Private Sub StartTimer()
        If RefreshTimer.Enabled = False Then
            RefreshTimer.Start()
            NotifyPropertyChanged("StartEnabled")
            NotifyPropertyChanged("PauseEnabled")
        End If
    End Sub

    Private Sub StopTimer()
        If RefreshTimer.Enabled = True Then
            RefreshTimer.Stop()
            NotifyPropertyChanged("StartEnabled")
            NotifyPropertyChanged("PauseEnabled")
        End If
    End Sub

    ''' <summary>
    ''' Each tick asks every server for an asynchronous refresh with False, while saving and
    ''' stopping pass True. Results come back through ServerWorkCompleted.
    ''' </summary>
    Private Sub RefreshTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        For Each server As IRDServer In Servers.Values
            server.RefreshAsync(False)
        Next
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Order matters: the timer stops first so no tick runs during teardown, then the data
        ' processor's AppStop runs with errors ignored, then the tables and servers are disposed.
        If Not Me.disposedValue Then
            If disposing Then
                If RefreshTimer IsNot Nothing Then
                    If RefreshTimer.Enabled = True Then
                        RefreshTimer.Stop()
                    End If
                    RefreshTimer.Dispose()
                End If

                If rdTable.DataProcessor IsNot Nothing Then
                    Try
                        rdTable.DataProcessor.AppStop()
                    Catch ex As Exception
                    End Try
                End If

                For Each table As rdTable In Tables
                    If table IsNot Nothing Then
                        table.Dispose()
                    End If
                Next

                For Each server As IRDServer In Servers.Values.ToArray
                    If server IsNot Nothing Then
                        ' DirectCast assumes every server in the collection implements
                        ' IDisposable.
                        DirectCast(server, IDisposable).Dispose()
                    End If
                Next

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The finalizer is suppressed because cleanup has already run in Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
