' Wraps a COM real-time data server created from a ProgID and acts as its update-event callback,
' so the server can signal new data and disconnects. Construction creates the COM object, reads
' per-ProgID throttling settings and builds a background worker. ServerStart must return a
' positive status before ConnectData, DisconnectData or RefreshData talk to the server;
' ServerTerminate and Disconnect set the status back to 0. UpdateNotify only sets flags, and
' RefreshAsync starts the worker, which runs DoRefreshData to copy values into topics held by
' TopicManager. WorkCompleted then publishes NotifyTime and calls the parent callback.
' CriticalLock serializes connect, disconnect and terminate.
Imports Excel = Microsoft.Office.Interop.Excel

<DebuggerDisplay("ProgID: {ProgID} IsOperational: {IsOperational}")> _
Friend Class rdServer
    Implements Excel.IRTDUpdateEvent, IDisposable, IRDServer

    Public ReadOnly Property ProgID() As String Implements IRDServer.ProgID
    Private RTD As Excel.IRtdServer
    Public ReadOnly Property IsDDE As Boolean Implements IRDServer.IsDDE
        Get
            Return False
        End Get
    End Property
    Friend Property TopicManager As rdTopicManager
    Private Status As Integer
    Friend Property HasChanges As Boolean
    Private ParentWorkCompleted As Action(Of Object)
    Public Property ErrorMessage As String Implements IRDServer.ErrorMessage
    ''' <summary>
    ''' The value -1 means throttling is off; all three throttling values are set from app.config in
    ''' the constructor.
    ''' </summary>
    Friend Property MaxUpdateRows As Integer = -1 Implements IRDServer.MaxUpdateRows
    Friend Property MinUpdateTime As Integer = -1
    Friend Property MaxUpdateTime As Integer = -1 Implements IRDServer.MaxUpdateTime
    Private FirstNotifyTime As DateTime
    Friend Property NotifyTime As DateTime Implements IRDServer.NotifyTime
    Friend Property StartRefreshTime As DateTime Implements IRDServer.StartRefreshTime
    Private CriticalLock As New Object
    Public Property HeartbeatInterval As Integer = -1 Implements Excel.IRTDUpdateEvent.HeartbeatInterval

    Friend Sub New(ByVal progID As String, ByVal workCompletedAction As Action(Of Object))
        'object initializations
        Me.ProgID = progID
        RTD = TryCast(CreateObject(progID), Excel.IRtdServer)
        TopicManager = New rdTopicManager
        ParentWorkCompleted = workCompletedAction
        'get app.config values
        MaxUpdateRows = ConfigurationHelper.GetAppSettingsInteger(progID & "MaxUpdateRows", -1)
        ' Integer division turns milliseconds into whole seconds, so 2500 becomes 2; any value
        ' from -999 to 999, including the -1 default, becomes 0.
        MinUpdateTime = ConfigurationHelper.GetAppSettingsInteger(progID & "MinUpdateTime", -1) \ 1000
        MaxUpdateTime = ConfigurationHelper.GetAppSettingsInteger(progID & "MaxUpdateTime", -1) \ 1000
        ' All three values are reset together, so throttling is either fully configured or
        ' entirely off at -1.
        If MaxUpdateRows < 0 OrElse MinUpdateTime < 0 OrElse MaxUpdateTime < 0 Then
            MaxUpdateRows = -1
            MinUpdateTime = -1
            MaxUpdateTime = -1
        End If
        ' The worker runs DoWork in the background and then calls WorkCompleted with its result.
        Worker = New rdBackground(AddressOf DoWork, AddressOf WorkCompleted)
    End Sub

    ''' <summary>
    ''' Returns Nothing when creation throws, after logging it; callers TryCast the result, so an
    ''' object that is not an IRtdServer also leaves RTD as Nothing and IsOperational false.
    ''' </summary>
    Friend Shared Function CreateObject(progID As String) As Object
        Dim RTDObject As Object
        Try
            RTDObject = Interaction.CreateObject(progID)
            AppMessage.Add("CreateObject", "Object {0} has been created", progID)
        Catch ex As Exception
            AppMessage.Add("CreateObject", "CreateObject {0} Exception: {1}", progID, ex.Message)
            RTDObject = Nothing
        End Try
        Return RTDObject
    End Function

    Friend ReadOnly Property IsOperational() As Boolean Implements IRDServer.IsOperational

        Get
            Return RTD IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' ServerTerminate clears topics and drops RTD first; if recreating the object fails,
    ''' ServerStart returns -1.
    ''' </summary>
    Friend Function ServerRestart() As Integer Implements IRDServer.ServerRestart
        ServerTerminate()
        RTD = TryCast(CreateObject(ProgID), Excel.IRtdServer)
        Return ServerStart()
    End Function

    Public Function ServerStart() As Integer Implements IRDServer.ServerStart
        ' Resets the counters so a restarted server starts counting topics and empty cycles from
        ' zero.
        LastTopicCount = 0 : NoDataCycleCount = 0
        'EXCEL uses a separate thread to call ConnectData and ServerTerminate when the sheet gets activated and deactivated
        'Our background class's synch-context handles the cross-thread issue
        If RTD Is Nothing Then Return -1
        Try
            ' Passing Me registers this object as the callback for UpdateNotify and Disconnect. A
            ' positive status enables connects and refreshes, and an exception is recorded as -2.
            Status = RTD.ServerStart(Me)
        Catch ex As Exception
            AppMessage.Add("ServerStart", "ServerStart {0}: {1}", ProgID(), ex.Message)
            Status = -2
        End Try
        Return Status
    End Function

    'Terminates the server. Must be called when RTD disconnects rdServer
    Public Sub ServerTerminate() Implements IRDServer.ServerTerminate
        SyncLock CriticalLock
            ' Status is cleared first, so once the lock is released, ConnectData, DisconnectData
            ' and RefreshData reject calls.
            Status = 0
            Try
                If RTD IsNot Nothing Then RTD.ServerTerminate()
            Catch ex As Exception
                AppMessage.Add("ServerTerminate", "ServerTerminate {0}: {1}", ProgID(), ex.Message)
                rdTrace.WriteLine("ServerTerminate {0}: {1}", ProgID, ex.Message)
            End Try
            TopicManager.ClearTopics()
            RTD = Nothing
        End SyncLock
    End Sub

    Public Function ConnectData(topic As IRDTopic, ByRef strings() As Object) As Boolean Implements IRDServer.ConnectData

        'Name the new topic and pass it to the local RTD Server for a value. At the very least, the
        ' function will return a Null value for "initialization"
        SyncLock CriticalLock
            If Status <= 0 Then Return False
            ' The topic is registered before the server call and removed again below if the
            ' connect fails.
            TopicManager.AddTopic(topic)
            ' Passed ByRef to the server, which may change it; if it ends up False, or the call
            ' throws, the connect is rolled back.
            Dim newTopic As Boolean = True
            Dim results As Object = Nothing

            Try
                results = RTD.ConnectData(topic.TopicID, strings, newTopic)
                topic.Connected = True
                topic.SetInitialValue(results)
            Catch ex As Exception
                ErrorMessage = ex.Message
                newTopic = False
            End Try

            If Not newTopic Then
                TopicManager.RemoveTopic(topic.TopicID)
                ' A TopicID of 0 marks the topic as unconnected, so DisconnectData skips it later.
                topic.TopicID = 0
                topic.Connected = False
            End If

            Return newTopic
        End SyncLock
    End Function

    'Sends a disconnect notification for the specified TopicID to local the RTD server.
    Public Sub DisconnectData(topic As IRDTopic) Implements IRDServer.DisconnectData
        If topic Is Nothing Then Return
        SyncLock CriticalLock
            If Status <= 0 Then Exit Sub
            If topic.TopicID > 0 Then
                Try
                    RTD.DisconnectData(topic.TopicID)
                Catch ex As Exception
                    ErrorMessage = ex.Message
                End Try
                ' The topic is removed locally even when the server's DisconnectData threw.
                TopicManager.RemoveTopic(topic.TopicID)
                topic.TopicID = 0
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears HasChanges before asking the server, so an UpdateNotify arriving during the call sets
    ''' it again for the next cycle. The returned array has topic IDs in row 0 and values in row 1,
    ''' and TopicCount is returned ByRef and set to 0 on any failure.
    ''' </summary>
    Friend Function RefreshData(ByRef TopicCount As Integer) As Array
        HasChanges = False
        If Status <= 0 Then TopicCount = 0 : Return Nothing
        Try
            Return RTD.RefreshData(TopicCount)
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
        TopicCount = 0 : Return Nothing
    End Function

    'Returns the state of the server
    Public Function Heartbeat() As Integer
        ' Returns -1 when there is no server and -2 when the heartbeat call throws.
        If RTD Is Nothing Then Return -1
        Dim HB As Integer = -2
        Try
            HB = RTD.Heartbeat()
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
        Return HB
    End Function

    Public Sub UpdateNotify() Implements Excel.IRTDUpdateEvent.UpdateNotify
        HasChanges = True
        ' Comparing to Nothing tests for DateTime's default value, so only the first notification
        ' since the last completed refresh is timed.
        If FirstNotifyTime = Nothing Then FirstNotifyTime = DateTime.Now
    End Sub

    Public Sub Disconnect() Implements Excel.IRTDUpdateEvent.Disconnect, IRDServer.Disconnect
        SyncLock CriticalLock
            Try
                If RTD Is Nothing Then Exit Sub
                ' The server is terminated only if it was started.
                If Status > 0 Then RTD.ServerTerminate()
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
            ' As after ServerTerminate, connects and refreshes no longer call the terminated server.
            Status = 0
        End SyncLock
    End Sub

    'BACKGROUND WORKER
    Private Worker As rdBackground
    Private _LastTopicCount As Integer
    Friend Property LastTopicCount As Integer Implements IRDServer.LastTopicCount
        Get
            Return _LastTopicCount
        End Get
        Set(value As Integer)
            _LastTopicCount = value
        End Set
    End Property

    Friend ReadOnly Property IsBusy As Boolean
        Get
            Return Worker.IsBusy
        End Get
    End Property
    ''' <summary>
    ''' Without changes and without force, the refresh runs only when throttling is configured, that
    ''' is, when MaxUpdateRows is not -1. A call made while a refresh is still running is dropped,
    ''' not queued.
    ''' </summary>
    Friend Sub RefreshAsync(ByVal force As Boolean) Implements IRDServer.RefreshAsync
        If Not IsOperational Then Exit Sub
        'Exit if there are no topic changes
        If Not HasChanges AndAlso Not force AndAlso MaxUpdateRows = -1 Then Exit Sub
        'Skip it if the worker is busy 
        If Worker.IsBusy Then Exit Sub
        StartRefreshTime = Now
        'Start a job, then goto DoWork
        Worker.Start(Me)
    End Sub

    Private Function DoWork(ByVal value As Object) As Object
        DoRefreshData()
        Return value
    End Function

    Public Sub WorkCompleted(ByVal result As Object)
        ' A time later than the default means a notification arrived. It is published as
        ' NotifyTime and reset, so the next notification starts a new interval.
        If FirstNotifyTime > Nothing Then
            NotifyTime = FirstNotifyTime
            FirstNotifyTime = Nothing
        End If
        ' The result is the value given to Worker.Start, which is this instance passed back
        ' through DoWork.
        ParentWorkCompleted.Invoke(result)
    End Sub
    Friend Property NoDataCycleCount As Integer Implements IRDServer.NoDataCycleCount

    'This is the real work done here
    Private Sub DoRefreshData()
        If Not IsOperational Then Exit Sub
        Dim ResultArray As Array, TopicCount As Integer
        ResultArray = RefreshData(TopicCount)
        LastTopicCount = TopicCount

        'exit if there is no data
        If TopicCount = 0 Then NoDataCycleCount += 1 : Exit Sub
        NoDataCycleCount = 0

        'Loop through the resultArray and Update 
        Dim Topic As IRDTopic = Nothing
        For i = 0 To TopicCount - 1
            ' IDs no longer held by TopicManager are skipped, and the loop stops early once no
            ' topics remain at all.
            If TopicManager.TryGetTopic(ResultArray.GetValue(0, i), Topic) Then
                Topic.Value = ResultArray.GetValue(1, i)
            ElseIf TopicManager.TopicCount = 0 Then
                'No more topics left. Probably disconnect is being processed
                Exit For
            End If
        Next
    End Sub

    'Allow immediate cleanup
#Region "IDisposable Linkage"
    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Disposes only the background worker; the server is shut down through ServerTerminate
            ' or Disconnect.
            If disposing AndAlso Worker IsNot Nothing Then Worker.Dispose()
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
