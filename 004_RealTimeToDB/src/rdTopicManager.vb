''' <summary>
''' The topics of one RTD server by TopicID. Safe for the table workers and the server worker at once.
''' </summary>
Friend Class rdTopicManager
    Private ReadOnly Topics As New Dictionary(Of Integer, IRDTopic)
    Private LastTopicID As Integer

    ''' <summary>
    ''' Gives the topic a new TopicID (> 0) and keeps it under that id.
    ''' </summary>
    Friend Sub AddTopic(ByVal topic As IRDTopic)
        SyncLock Topics
            LastTopicID += 1
            topic.TopicID = LastTopicID
            Topics(LastTopicID) = topic
        End SyncLock
    End Sub

    Friend Sub RemoveTopic(ByVal topicID As Integer)
        SyncLock Topics
            Topics.Remove(topicID)
        End SyncLock
    End Sub

    Friend Sub ClearTopics()
        SyncLock Topics
            Topics.Clear()
        End SyncLock
    End Sub

    Friend Function TryGetTopic(ByVal topicID As Integer, ByRef topic As IRDTopic) As Boolean
        SyncLock Topics
            Return Topics.TryGetValue(topicID, topic)
        End SyncLock
    End Function

    Friend ReadOnly Property TopicCount As Integer
        Get
            SyncLock Topics
                Return Topics.Count
            End SyncLock
        End Get
    End Property
End Class
