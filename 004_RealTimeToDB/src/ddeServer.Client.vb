Imports NDde

Partial Class ddeServer

    ''' <summary>
    ''' A client in conversation with this service on the topic, or Nothing (with ErrorMessage set)
    ''' when the conversation cannot be established.
    ''' </summary>
    Private Function CreateClient(ByVal topic As String) As Client.DdeClient
        Dim client As New Client.DdeClient(Me._Service, topic)
        Try
            client.Connect()
            Return client
        Catch ex As DdeException
            Me.ErrorMessage = ex.Message
            If rdTrace.TraceDDE.Enabled Then rdTrace.WriteLine("DDE ConnectData Connect Exception {0} {1} {2} {3}", Me._Service, topic, ex.Code, ex.Message)
            ' No conversation with the service at all: it is not running, its tables stop as after Disconnected.
            If Me.Clients.Count = 0 Then Me._IsOperational = False
            client.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ends every conversation, as ServerTerminate does.
    ''' </summary>
    Private Sub Disconnect() Implements IRDServer.Disconnect
        Me.ServerTerminate()
    End Sub

End Class
