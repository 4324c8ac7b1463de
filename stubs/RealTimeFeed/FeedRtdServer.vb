' Stands in for an RTD server (a host program implementing Excel's IRtdServer, created by its ProgID):
' ProgID "Feed.Rtd", whose topic values are the lines "Feed.Rtd|topic1!topic2=value" of the feed file
' (see FeedFile.vb).
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Namespace RealTimeFeed

    ''' <summary>
    ''' Serves =RTD("Feed.Rtd",,"topic1","topic2",...) from the feed file and calls UpdateNotify when a
    ''' subscribed value changes.
    ''' </summary>
    <ComVisible(True), ProgId("Feed.Rtd")>
    Public Class FeedRtdServer
        Implements IRtdServer

        Private Const Name As String = "Feed.Rtd"
        Private Callback As IRTDUpdateEvent
        Private Feed As FeedFile
        ''' <summary>
        ''' Feed key by topic id; Changed holds the ids RefreshData hands back next.
        ''' </summary>
        Private Topics As New Dictionary(Of Integer, String)
        Private Changed As New HashSet(Of Integer)

        Public Function ServerStart(ByVal CallbackObject As IRTDUpdateEvent) As Integer Implements IRtdServer.ServerStart
            Feed = FeedFile.Open()
            Callback = CallbackObject
            AddHandler Feed.Changed, AddressOf FeedChanged
            Return 1
        End Function

        ''' <summary>
        ''' Returns the topic's current value, Nothing while the feed has none.
        ''' </summary>
        Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As Array, ByRef GetNewValues As Boolean) As Object Implements IRtdServer.ConnectData
            Dim key As String = Name & "|" & String.Join("!", Strings.Cast(Of Object)())
            Dim value As String = Nothing
            SyncLock Topics
                Topics(TopicID) = key
            End SyncLock
            Feed.TryGetValue(key, value)
            Return value
        End Function

        ''' <summary>
        ''' A 2 x N array of the changed topics: (0, i) the topic id, (1, i) its value.
        ''' </summary>
        Public Function RefreshData(ByRef TopicCount As Integer) As Array Implements IRtdServer.RefreshData
            SyncLock Topics
                Dim result(1, Changed.Count - 1) As Object
                TopicCount = 0
                For Each id As Integer In Changed
                    Dim value As String = Nothing
                    Feed.TryGetValue(Topics(id), value)
                    result(0, TopicCount) = id
                    result(1, TopicCount) = value
                    TopicCount += 1
                Next
                Changed.Clear()
                Return result
            End SyncLock
        End Function

        Public Sub DisconnectData(ByVal TopicID As Integer) Implements IRtdServer.DisconnectData
            SyncLock Topics
                Topics.Remove(TopicID)
                Changed.Remove(TopicID)
            End SyncLock
        End Sub

        Public Function Heartbeat() As Integer Implements IRtdServer.Heartbeat
            Return 1
        End Function

        Public Sub ServerTerminate() Implements IRtdServer.ServerTerminate
            If Feed IsNot Nothing Then RemoveHandler Feed.Changed, AddressOf FeedChanged
            Callback = Nothing
            SyncLock Topics
                Topics.Clear()
                Changed.Clear()
            End SyncLock
        End Sub

        Private Sub FeedChanged(ByVal sender As Object, ByVal e As FeedChangedEventArgs)
            Dim callback As IRTDUpdateEvent = Me.Callback
            SyncLock Topics
                For Each pair As KeyValuePair(Of Integer, String) In Topics
                    If e.Keys.Contains(pair.Value) Then Changed.Add(pair.Key)
                Next
                If Changed.Count = 0 OrElse callback Is Nothing Then Exit Sub
            End SyncLock
            callback.UpdateNotify()
        End Sub

    End Class

End Namespace
