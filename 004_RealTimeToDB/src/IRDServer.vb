''' <summary>
''' A data server as rdManager and rdTable use it: an RTD server (rdServer) or a DDE service
''' (ddeServer), known by its ProgID.
''' </summary>
Friend Interface IRDServer
    ReadOnly Property ProgID As String
    ReadOnly Property IsDDE As Boolean
    ReadOnly Property IsOperational As Boolean
    Property ErrorMessage As String
    ReadOnly Property LastTopicCount As Integer
    ReadOnly Property NoDataCycleCount As Integer
    ''' <summary>
    ''' Rows subscribed at a time; -1 subscribes every row.
    ''' </summary>
    ReadOnly Property MaxUpdateRows As Integer
    ''' <summary>
    ''' Seconds a row stays subscribed before it is swapped for a queued one.
    ''' </summary>
    ReadOnly Property MaxUpdateTime As Integer
    ReadOnly Property NotifyTime As Date
    ReadOnly Property StartRefreshTime As Date
    Function ServerStart() As Integer
    Function ServerRestart() As Integer
    Sub ServerTerminate()
    ''' <summary>
    ''' Pulls the changed values; the server's work-completed action runs when done.
    ''' </summary>
    Sub RefreshAsync(ByVal force As Boolean)
    Function ConnectData(ByVal topic As IRDTopic, ByRef strings As Object()) As Boolean
    Sub DisconnectData(ByVal topic As IRDTopic)
    Sub Disconnect()
End Interface
