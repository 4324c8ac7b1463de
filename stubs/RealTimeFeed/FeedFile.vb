' Stands in for the data of the hosts RealTimeToDB reads (RTD servers, DDE servers): a plain text file
' that a user edits. Its path is the appSettings key "FeedFile" of the host's configuration (relative
' to the program's folder). One line per value:
'     Service|Topic!Item=value      a DDE value, read by NDde.Client.DdeClient
'     Feed.Rtd|topic1!topic2=value  an RTD value for =RTD("Feed.Rtd",,"topic1","topic2"), read by FeedRtdServer
' Blank lines and lines starting with # are skipped; names compare case-insensitively.
Imports System.Configuration
Imports System.IO
Imports System.Threading

Namespace RealTimeFeed

    Public Class FeedChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Keys added, changed or removed.
        ''' </summary>
        Public ReadOnly Property Keys As ICollection(Of String)

        Public Sub New(ByVal keys As ICollection(Of String))
            Me.Keys = keys
        End Sub
    End Class

    ''' <summary>
    ''' The values of one feed file, read again when its text changes (polled every 250 ms).
    ''' </summary>
    Public Class FeedFile

        Private Shared Files As New Dictionary(Of String, FeedFile)
        Private ReadOnly Path As String
        Private Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private LastText As String
        Private PendingText As String
        Private PollTimer As Timer

        ''' <summary>
        ''' Raised on a timer thread after the file's values changed.
        ''' </summary>
        Public Event Changed As EventHandler(Of FeedChangedEventArgs)

        ''' <summary>
        ''' The feed named by the appSettings key FeedFile; one instance per file.
        ''' </summary>
        Public Shared Function Open() As FeedFile
            Dim name As String = ConfigurationManager.AppSettings("FeedFile")
            If String.IsNullOrEmpty(name) Then Throw New ConfigurationErrorsException("The appSettings key FeedFile names no feed file.")
            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
            SyncLock Files
                Dim feed As FeedFile = Nothing
                If Not Files.TryGetValue(fullPath, feed) Then
                    feed = New FeedFile(fullPath)
                    Files.Add(fullPath, feed)
                End If
                Return feed
            End SyncLock
        End Function

        Private Sub New(ByVal path As String)
            Me.Path = path
            LastText = ReadText()
            Values = Parse(LastText)
            PollTimer = New Timer(AddressOf Poll, Nothing, 250, 250)
        End Sub

        Public Function TryGetValue(ByVal key As String, ByRef value As String) As Boolean
            SyncLock Me
                Return Values.TryGetValue(key, value)
            End SyncLock
        End Function

        ''' <summary>
        ''' True when a key starts with prefix, e.g. "Service|Topic!".
        ''' </summary>
        Public Function HasPrefix(ByVal prefix As String) As Boolean
            SyncLock Me
                For Each key As String In Values.Keys
                    If key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End SyncLock
            Return False
        End Function

        Private Function ReadText() As String
            Try
                Using reader As New StreamReader(New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                    Return reader.ReadToEnd()
                End Using
            Catch ex As IOException
                Return String.Empty
            End Try
        End Function

        Private Shared Function Parse(ByVal text As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In text.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                line = line.Trim()
                Dim i As Integer = line.IndexOf("="c)
                If line.StartsWith("#", StringComparison.Ordinal) OrElse i <= 0 Then Continue For
                result(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
            Next
            Return result
        End Function

        ''' <summary>
        ''' A new text is taken when two polls in a row read it, so a file caught half-written is not used.
        ''' </summary>
        Private Sub Poll(ByVal state As Object)
            If Not Monitor.TryEnter(PollTimer) Then Exit Sub
            Try
                Dim text As String = ReadText()
                If text = LastText OrElse text <> PendingText Then
                    PendingText = text
                    Exit Sub
                End If
                LastText = text
                Dim newValues As Dictionary(Of String, String) = Parse(text)
                Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                SyncLock Me
                    For Each pair As KeyValuePair(Of String, String) In newValues
                        Dim value As String = Nothing
                        If Not Values.TryGetValue(pair.Key, value) OrElse value <> pair.Value Then keys.Add(pair.Key)
                    Next
                    For Each key As String In Values.Keys
                        If Not newValues.ContainsKey(key) Then keys.Add(key)
                    Next
                    Values = newValues
                End SyncLock
                If keys.Count > 0 Then RaiseEvent Changed(Me, New FeedChangedEventArgs(keys))
            Finally
                Monitor.Exit(PollTimer)
            End Try
        End Sub

    End Class

End Namespace
