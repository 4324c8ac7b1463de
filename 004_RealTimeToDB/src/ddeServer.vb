' Keeps DDE links for one service name. ConnectData gives each cell a topic and an item, opens one
' DdeClient per topic, reads the item's current value and starts an advise loop. Each advise
' notification then updates every cell on that item and marks the server changed. RefreshAsync
' later passes the server to the parent callback, carrying the time of the first notification
' since the last refresh. Clients and Topics are added to and removed from under CriticalLock.
' DisconnectData and the Disconnected handler take links down in order: cell, then item, then
' topic, then client.
Imports System.Linq
Imports System.Threading
Imports System.ComponentModel
Imports NDde

<DebuggerDisplay("ProgID: {Service} IsOperational: {IsOperational} clients: {DdeClientCount}")>
Friend Partial Class ddeServer
    Implements IRDServer
    Implements IDisposable

    ''' <summary>
    ''' Lock object held while Clients, Topics and the cell lists are added to or removed from.
    ''' </summary>
    Private CriticalLock As New Object
    ''' <summary>
    ''' Called synchronously by RefreshAsync with this server as its argument.
    ''' </summary>
    Private ParentWorkCompleted As Action(Of Object)
    Private _Service As String
    Friend Property MaxUpdateRows As Integer = -1 Implements IRDServer.MaxUpdateRows
    Friend Property MinUpdateTime As Integer = -1
    Friend Property MaxUpdateTime As Integer = -1 Implements IRDServer.MaxUpdateTime
    ''' <summary>
    ''' Milliseconds passed to every Request, StartAdvise and StopAdvise call, so each try of a
    ''' retry loop waits at most this long.
    ''' </summary>
    Friend TimeOut As Integer = 1000 '1 second
    '"cells" by ProgID.Topic.Item
    Private Clients As New Dictionary(Of String, Client.DdeClient)(5)
    ''' <summary>
    ''' Maps topic to item to the cells bound to that item. The first cell in each list is the one
    ''' that raw DDE text is parsed into, and the other cells copy its value.
    ''' </summary>
    Private Topics As New Dictionary(Of String, Dictionary(Of String, List(Of IRDTopic)))(5)
    ''' <summary>
    ''' Cleared only by the Disconnected handler once no topics remain. After that, ConnectData and
    ''' RefreshAsync return at once.
    ''' </summary>
    Private _IsOperational As Boolean = True       'In some cases like Excel closed the entire server will be down
    Private _ErrorMessage As String
    ''' <summary>
    ''' DateTime.MinValue means no notification has arrived since the last refresh.
    ''' </summary>
    Private FirstNotifyTime As DateTime
    Friend Function DdeClientCount() As Integer
        Return Me.Clients.Count
    End Function
    Friend Function TopicCount() As Integer
        Return Me.Topics.Count
    End Function
    Friend Function ItemCount(ByVal topic As String) As Integer
        Dim items As Dictionary(Of String, List(Of IRDTopic)) = Nothing
        If Not Me.Topics.TryGetValue(topic, items) Then Return 0
        Return items.Count
    End Function
    Friend Function CellCount(ByVal topic As String, ByVal item As String) As Integer
        Dim items As Dictionary(Of String, List(Of IRDTopic)) = Nothing
        If Not Me.Topics.TryGetValue(topic, items) Then Return 0
        Dim cells As List(Of IRDTopic) = Nothing
        If Not items.TryGetValue(item, cells) Then Return 0
        Return cells.Count
    End Function
    ''' <summary>
    ''' Cleared by ServerStart.
    ''' </summary>
    Private BadTopics As New Dictionary(Of String, Integer)
    Friend ReadOnly Property IsOperational() As Boolean Implements IRDServer.IsOperational
        Get
            Return Me._IsOperational
        End Get
    End Property
    Public Property ErrorMessage() As String Implements IRDServer.ErrorMessage
        Get
            Return Me._ErrorMessage
        End Get
        Set(ByVal value As String)
            Me._ErrorMessage = value
        End Set
    End Property
    Public ReadOnly Property IsDDE() As Boolean Implements IRDServer.IsDDE
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ProgID() As String Implements IRDServer.ProgID
        Get
            Return Me._Service
        End Get
    End Property

    Public Sub New(ByVal service As String, ByVal workCompletedAction As Action(Of Object))
        Me._Service = service
        Me.ParentWorkCompleted = workCompletedAction
        Me.MaxUpdateRows = ConfigurationHelper.GetAppSettingsInteger(service & "MaxUpdateRows", -1)
        ' Settings are divided by 1000 with integer division, so a setting of 2500 becomes 2.
        Me.MinUpdateTime = ConfigurationHelper.GetAppSettingsInteger(service & "MinUpdateTime", -1) \ 1000
        Me.MaxUpdateTime = ConfigurationHelper.GetAppSettingsInteger(service & "MaxUpdateTime", -1) \ 1000
        ' If any of the three values ends up negative, all three are reset to -1. For example, a
        ' missing MaxUpdateRows setting turns off all three limits together.
        If (Me.MaxUpdateRows < 0) OrElse (Me.MinUpdateTime < 0) OrElse (Me.MaxUpdateTime < 0) Then
            Me.MaxUpdateRows = -1
            Me.MinUpdateTime = -1
            Me.MaxUpdateTime = -1
        End If
    End Sub
    Friend Function ServerRestart() As Integer Implements IRDServer.ServerRestart
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Clears BadTopics and always reports 1.
    ''' </summary>
    Public Function ServerStart() As Integer Implements IRDServer.ServerStart
        Me.BadTopics.Clear()
        Return (1)
    End Function

    Public Sub ServerTerminate() Implements IRDServer.ServerTerminate
        Dim client As Client.DdeClient
        Dim topic As String
        Dim dex As NDde.DdeException
        SyncLock Me.CriticalLock
            'Remove cells, items, topics and servers
            For Each topic In Me.Clients.Keys.ToArray
                client = Me.Clients.Item(topic)
                If Not client Is Nothing Then
                    ' Handlers are detached before disconnecting, so this client's Advise and
                    ' Disconnected events no longer reach this server during teardown.
                    RemoveHandler client.Advise, AddressOf Me.Advise
                    RemoveHandler client.Disconnected, AddressOf Me.Disconnected
                    Try
                        If client.IsConnected Then client.Disconnect()
                    Catch ex As NDde.DdeException
                        dex = ex
                    End Try
                    If Not client Is Nothing Then client.Dispose()
                End If
                Me.Clients.Remove(topic)
                Me.Topics.Remove(topic)
            Next
        End SyncLock
    End Sub

    Public Sub RefreshAsync(ByVal force As Boolean) Implements IRDServer.RefreshAsync
        If Not Me.IsOperational Then Exit Sub
        ' Skips the callback when nothing changed, unless the caller forces it or update limits
        ' are configured (MaxUpdateRows is not -1).
        If Not Me.HasChanges AndAlso Not force AndAlso Me.MaxUpdateRows = -1 Then
            Exit Sub
        End If
        Me.StartRefreshTime = DateTime.Now
        Me.HasChanges = False
        ' Moves the pending first-notification time into NotifyTime and resets it, so the next
        ' Advise starts a new window.
        If Me.FirstNotifyTime > DateTime.MinValue Then
            Me.NotifyTime = Me.FirstNotifyTime
            Me.FirstNotifyTime = DateTime.MinValue
        End If
        Me.ParentWorkCompleted(Me)
    End Sub

    Public Property HasChanges() As Boolean
    Public Property LastTopicCount() As Integer Implements IRDServer.LastTopicCount
    Friend Property NoDataCycleCount() As Integer Implements IRDServer.NoDataCycleCount

    Public Property NotifyTime() As DateTime Implements IRDServer.NotifyTime
    Public Property StartRefreshTime() As DateTime Implements IRDServer.StartRefreshTime

    Private Function ConnectItem(ByVal client As Client.DdeClient, ByVal cell As IRDTopic) As Boolean
        'Connect to an item.
        Dim maxTries As Integer = 5
        Dim tryNo As Integer
        For tryNo = 1 To maxTries
            Try
                ' Reads the item's current value synchronously. Embedded null characters are
                ' stripped before the cell sees the text.
                Dim result As String = client.Request(cell.Item, Me.TimeOut) 'If StringComp is slow, then Request is bombing out for IP21 clients causing DDE exceptions
                If Not String.IsNullOrEmpty(result) Then result = result.Replace(ControlChars.NullChar, String.Empty)
                cell.SetInitialDdeValue(result)
                Return (True)
            Catch ex As NDde.DdeException
                If rdTrace.TraceDDE.Enabled Then rdTrace.WriteLine("DDE ConnectData Request {4:X} Exception {0} {1} {2} {3}", cell.Topic, cell.Item, ex.Code, ex.Message, tryNo)
                ' Exceptions whose code is in this list are retried after a 50 ms pause, for up to
                ' 5 tries in all. Any other code jumps straight to the failure return. Running out
                ' of tries also falls through to on_error and returns False.
                Select Case ex.Code
                    Case &H4000, &H4001, &H4002, &H4005, &H400A, &H400B, &H400C, &H400D, &H4010
                    Case Else
                        GoTo on_error
                End Select
            End Try
            If tryNo < maxTries Then Thread.Sleep(50)
        Next tryNo

on_error:
        Return (False)
    End Function

    Private Function StartAdvise(ByVal client As Client.DdeClient, ByVal cell As IRDTopic) As Boolean
        Dim maxTries As Integer = 3
        Dim tryNo As Integer
        For tryNo = 1 To maxTries
            Try
                ' Starts a hot advise loop on the item so that later changes arrive through the
                ' Advise event. The 1 is the format argument passed to NDde.
                client.StartAdvise(cell.Item, 1, True, Me.TimeOut)
                Return (True)
            Catch ex As NDde.DdeException
                If rdTrace.TraceDDE.Enabled Then rdTrace.WriteLine("DDE ConnectData StartAdvise {4:X} Exception {0} {1} {2} {3}", cell.Topic, cell.Item, ex.Code, ex.Message, tryNo)
                ' Same retry rule as ConnectItem, but with at most 3 tries.
                Select Case ex.Code
                    Case &H4000, &H4001, &H4002, &H4005, &H400A, &H400B, &H400C, &H400D, &H4010
                    Case Else
                        GoTo on_error
                End Select
            End Try
            If tryNo < maxTries Then Thread.Sleep(50)
        Next tryNo

on_error:
        Return (False)
    End Function

    Private Function StopAdvise(ByVal client As Client.DdeClient, ByVal cell As IRDTopic) As Boolean
        Dim maxTries As Integer = 3
        Dim tryNo As Integer
        For tryNo = 1 To maxTries
            Try
                client.StopAdvise(cell.Item, Me.TimeOut)
                Return (True)
            Catch ex As NDde.DdeException
                If rdTrace.TraceDDE.Enabled Then rdTrace.WriteLine("DDE ConnectData StartAdvise {4:X} Exception {0} {1} {2} {3}", cell.Topic, cell.Item, ex.Code, ex.Message, tryNo)
                Select Case ex.Code
                    Case &H4000, &H4001, &H4002, &H4005, &H400A, &H400B, &H400C, &H400D, &H4010
                    Case Else
                        GoTo on_error
                End Select
            Catch invEx As InvalidOperationException
            End Try
            If tryNo < maxTries Then Thread.Sleep(50)
        Next tryNo

on_error:
        Return (False)
    End Function

    ''' <summary>
    ''' strings(0) is taken as the topic and strings(1) as the item. Both are written into the cell
    ''' before any lookup.
    ''' </summary>
    Friend Function ConnectData(ByVal cell As IRDTopic, ByRef strings As Object()) As Boolean Implements IRDServer.ConnectData
        If Not Me.IsOperational Then Return (False)
        Dim client As Client.DdeClient = Nothing
        SyncLock Me.CriticalLock
            cell.Topic = CStr(strings(0))
            cell.Item = CStr(strings(1))
            ' One DdeClient per topic. It is created on first use, and its events are wired only
            ' once, when it is stored.
            If Not Me.Clients.TryGetValue(cell.Topic, client) Then
                client = Me.CreateClient(cell.Topic)
                If client Is Nothing Then Return False
                Me.Clients.Item(cell.Topic) = client
                AddHandler client.Advise, AddressOf Me.Advise
                AddHandler client.Disconnected, AddressOf Me.Disconnected
            End If
            Dim items As Dictionary(Of String, List(Of IRDTopic)) = Nothing
            If Not Me.Topics.TryGetValue(cell.Topic, items) Then
                ' Item names inside a topic are matched case-insensitively. Topic keys in Topics
                ' and Clients use the default case-sensitive comparer.
                items = New Dictionary(Of String, List(Of IRDTopic))(StringComparer.OrdinalIgnoreCase)
                Me.Topics.Item(cell.Topic) = items
            End If
            Dim cells As List(Of IRDTopic) = Nothing
            ' Only the first cell for an item talks to the DDE server (a Request, then
            ' StartAdvise). Later cells just join the list.
            If Not items.TryGetValue(cell.Item, cells) Then
                If Not ConnectItem(client, cell) Then Return (False)
                cells = New List(Of IRDTopic)
                items.Item(cell.Item) = cells
                cells.Add(cell)
                ' A failed advise drops the list, so the next cell for the item tries again.
                If Not StartAdvise(client, cell) Then items.Remove(cell.Item) : Return (False)
                cell.Connected = True
                Return (True)
            End If
            cells.Add(cell)
            cell.Connected = True
            ' A joining cell takes the shared first cell's current value instead of issuing its
            ' own Request.
            cell.SetInitialValue(cells(0).Value)
            Return (True)
        End SyncLock
    End Function
    Public Sub DisconnectData(ByVal cell As IRDTopic) Implements IRDServer.DisconnectData
        Dim CellList As List(Of IRDTopic)
        Dim client As Client.DdeClient
        Dim items As Dictionary(Of String, List(Of IRDTopic))
        SyncLock Me.CriticalLock
            ' A null cell, or a cell never connected with a topic, is ignored.
            If (cell Is Nothing) OrElse (cell.Topic Is Nothing) Then Exit Sub
            cell.Connected = False
            items = Nothing
            If Not Me.Topics.TryGetValue(cell.Topic, items) Then Exit Sub
            CellList = Nothing
            If Not items.TryGetValue(cell.Item, CellList) Then Exit Sub
            CellList.Remove(cell)
            ' Other cells still use this item, so its advise loop stays running.
            If CellList.Count > 0 Then Exit Sub
            client = Nothing
            Me.Clients.TryGetValue(cell.Topic, client)
            'No more cells for this item
            If Not client Is Nothing Then
                ' The result of StopAdvise is ignored, and the item is removed either way.
                Me.StopAdvise(client, cell)
            End If
            Me.Topics.Item(cell.Topic).Remove(cell.Item)
            ' Once the topic has no items left, the topic entry and its client are dropped. The
            ' client is unhooked, disconnected and disposed the same way as in ServerTerminate.
            If Me.Topics.Item(cell.Topic).Count > 0 Then Exit Sub
            Me.Topics.Remove(cell.Topic)
            Me.Clients.Remove(cell.Topic)
            If Not client Is Nothing Then
                RemoveHandler client.Advise, AddressOf Me.Advise
                RemoveHandler client.Disconnected, AddressOf Me.Disconnected
                Try
                    If client.IsConnected Then client.Disconnect()
                Catch dex As NDde.DdeException
                End Try
                If Not client Is Nothing Then client.Dispose()
            End If
        End SyncLock
    End Sub
    Private Sub Advise(ByVal sender As Object, ByVal e As NDde.Client.DdeAdviseEventArgs)
        Dim client As Client.DdeClient = DirectCast(sender, NDde.Client.DdeClient)
        If rdTrace.TraceDDE.Enabled Then rdTrace.WriteLine("DDE Advise {0} {1} {2}", client.Topic, e.Item, e.Text)
        Dim items As Dictionary(Of String, List(Of IRDTopic)) = Nothing
        ' The client's topic and the notified item locate the cell list. Notifications for items
        ' already removed are ignored.
        If Not Me.Topics.TryGetValue(client.Topic, items) Then Exit Sub
        Dim cells As List(Of IRDTopic) = Nothing
        If Not items.TryGetValue(e.Item, cells) Then Exit Sub
        If cells.Count = 0 Then Exit Sub

        Dim value As String = e.Text
        If Not String.IsNullOrEmpty(value) Then value = value.Replace(ControlChars.NullChar, String.Empty)
        ' Only the first cell parses the raw text. Its resulting Value, converted to a string, is
        ' copied to the other cells.
        cells(0).SetDdeValue(value)
        value = CStr(cells(0).Value)
        For i As Integer = 1 To cells.Count - 1
            ' A failure on one cell is swallowed so the remaining cells still get the value.
            Try
                cells(i).Value = value
            Catch ex As Exception
            End Try
        Next i

        ' Flags work for the next RefreshAsync. FirstNotifyTime is set only by the first
        ' notification after a refresh.
        Me.HasChanges = True
        If Me.FirstNotifyTime = DateTime.MinValue Then
            Me.FirstNotifyTime = DateTime.Now
        End If
    End Sub
    Private Sub Disconnected(ByVal sender As Object, ByVal e As NDde.Client.DdeDisconnectedEventArgs)
        Dim client As Client.DdeClient = DirectCast(sender, NDde.Client.DdeClient)
        SyncLock Me.CriticalLock
            ' A dropped conversation removes its whole topic. The cells in it are left as they
            ' are.
            Me.Topics.Remove(client.Topic)
            Me.Clients.Remove(client.Topic)
            client.Dispose()
            ' When the last topic is gone, the server stops accepting new connections and
            ' refreshes.
            If Me.Topics.Count = 0 Then
                Me._IsOperational = False
            End If
        End SyncLock
        Me.HasChanges = True
    End Sub

    Private disposedValue As Boolean 'To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
