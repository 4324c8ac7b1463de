''' <summary>
''' Raises the shared AppMessageAdded event so subscribers receive status text, wrapped in
''' AppMessageEventArgs. Both Add overloads notify only when called on the thread stored in
''' MainThreadId. Calls from any other thread return silently, and the message is dropped.
''' </summary>
Public Class AppMessageEventArgs
    Inherits EventArgs
    Private _Message As String
    Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property
    Public Sub New(ByVal message As String)
        _Message = message
    End Sub
End Class

Public NotInheritable Class AppMessage
    Private Sub New()
    End Sub
    Public Shared Event AppMessageAdded As EventHandler(Of AppMessageEventArgs)
    ''' <summary>
    ''' Recorded once, on whichever thread initializes the class's shared fields.
    ''' </summary>
    Private Shared MainThreadId As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
    Friend Shared Sub Add(ByVal sender As Object, ByVal message As String)
        If System.Threading.Thread.CurrentThread.ManagedThreadId <> MainThreadId Then Return
        RaiseEvent AppMessageAdded(sender, New AppMessageEventArgs(message))
    End Sub

    Friend Shared Sub Add(ByVal sender As Object, ByVal messageFormat As String, ByVal ParamArray args() As Object)
        If System.Threading.Thread.CurrentThread.ManagedThreadId <> MainThreadId Then Return
        ' The invariant culture formats numbers and dates the same regardless of the user's
        ' locale.
        RaiseEvent AppMessageAdded(sender, New AppMessageEventArgs(String.Format(Globalization.CultureInfo.InvariantCulture, messageFormat, args)))
    End Sub
End Class
