' Stands in for NDde (the .NET wrapper of Win32 DDEML), with the members RealTimeToDB's ddeServer calls.
' DDE does not exist here: a client's services, topics and items are the lines of the feed file
' (see FeedFile.vb), "Service|Topic!Item=value".
Imports System.Threading

Namespace NDde

    ''' <summary>
    ''' A DDE failure with its DMLERR code.
    ''' </summary>
    Public Class DdeException
        Inherits Exception

        Public ReadOnly Property Code As Integer

        Public Sub New(ByVal message As String, ByVal code As Integer)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

End Namespace

Namespace NDde.Client

    Public Class DdeAdviseEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As String
        Public ReadOnly Property Text As String

        Public Sub New(ByVal item As String, ByVal text As String)
            Me.Item = item
            Me.Text = text
        End Sub
    End Class

    Public Class DdeDisconnectedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A conversation with one service and topic of the feed file.
    ''' </summary>
    Public Class DdeClient
        Implements IDisposable

        Private Const DMLERR_NOTPROCESSED As Integer = &H4009
        Private Const DMLERR_NO_CONV_ESTABLISHED As Integer = &H400A

        Public ReadOnly Property Service As String
        Public ReadOnly Property Topic As String
        Public ReadOnly Property IsConnected As Boolean

        Public Event Advise As EventHandler(Of DdeAdviseEventArgs)
        Public Event Disconnected As EventHandler(Of DdeDisconnectedEventArgs)

        Private Feed As RealTimeFeed.FeedFile
        Private Advised As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal service As String, ByVal topic As String)
            Me.Service = service
            Me.Topic = topic
        End Sub

        ''' <summary>
        ''' Connects when the feed file has a line for this service and topic, else DMLERR_NO_CONV_ESTABLISHED.
        ''' </summary>
        Public Sub Connect()
            If IsConnected Then Throw New InvalidOperationException("The client is already connected.")
            Dim feed As RealTimeFeed.FeedFile = RealTimeFeed.FeedFile.Open()
            If Not feed.HasPrefix(Prefix) Then
                Throw New DdeException(String.Format("The client failed to establish a conversation with {0}|{1}.", Service, Topic), DMLERR_NO_CONV_ESTABLISHED)
            End If
            Me.Feed = feed
            _IsConnected = True
            AddHandler feed.Changed, AddressOf FeedChanged
        End Sub

        Public Sub Disconnect()
            If Not IsConnected Then Throw New InvalidOperationException("The client is not connected.")
            RemoveHandler Feed.Changed, AddressOf FeedChanged
            _IsConnected = False
            SyncLock Advised
                Advised.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The item's current value, or DMLERR_NOTPROCESSED when the feed has no such item.
        ''' </summary>
        Public Function Request(ByVal item As String, ByVal timeout As Integer) As String
            Dim value As String = Nothing
            If Not CheckedFeed().TryGetValue(Prefix & item, value) Then
                Throw New DdeException(String.Format("{0}|{1}!{2} is not served.", Service, Topic, item), DMLERR_NOTPROCESSED)
            End If
            Return value
        End Function

        ''' <summary>
        ''' Raises Advise with the item's text each time its value changes; an item the feed does not
        ''' serve fails as in Request.
        ''' </summary>
        Public Sub StartAdvise(ByVal item As String, ByVal format As Integer, ByVal hot As Boolean, ByVal timeout As Integer)
            Request(item, timeout)
            SyncLock Advised
                Advised.Add(item)
            End SyncLock
        End Sub

        Public Sub StopAdvise(ByVal item As String, ByVal timeout As Integer)
            CheckedFeed()
            SyncLock Advised
                If Not Advised.Remove(item) Then Throw New InvalidOperationException("The client is not advising " & item & ".")
            End SyncLock
        End Sub

        Private ReadOnly Property Prefix As String
            Get
                Return Service & "|" & Topic & "!"
            End Get
        End Property

        Private Function CheckedFeed() As RealTimeFeed.FeedFile
            If Not IsConnected Then Throw New InvalidOperationException("The client is not connected.")
            Return Feed
        End Function

        ''' <summary>
        ''' Advises the changed items of this topic; the conversation ends when the feed has no line for it.
        ''' </summary>
        Private Sub FeedChanged(ByVal sender As Object, ByVal e As RealTimeFeed.FeedChangedEventArgs)
            If Not IsConnected Then Exit Sub
            If Not Feed.HasPrefix(Prefix) Then
                Disconnect()
                RaiseEvent Disconnected(Me, New DdeDisconnectedEventArgs())
                Exit Sub
            End If
            For Each key As String In e.Keys
                If Not key.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim item As String = key.Substring(Prefix.Length)
                Dim value As String = Nothing
                SyncLock Advised
                    If Not Advised.Contains(item) Then Continue For
                End SyncLock
                If Feed.TryGetValue(key, value) Then RaiseEvent Advise(Me, New DdeAdviseEventArgs(item, value))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If IsConnected Then Disconnect()
        End Sub
    End Class

End Namespace
