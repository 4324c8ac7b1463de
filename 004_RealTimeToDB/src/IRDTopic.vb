''' <summary>
''' One subscribed value (a cell): the topic strings it was connected with and its current value.
''' TopicID 0 means not connected to an RTD server.
''' </summary>
Friend Interface IRDTopic
    Property Topic As String
    Property Item As String
    Property TopicID As Integer
    Property Connected As Boolean
    Property Value As Object
    Sub SetDdeValue(ByVal value As String)
    Sub SetInitialDdeValue(ByVal value As String)
    Sub SetInitialValue(ByVal value As Object)
End Interface
