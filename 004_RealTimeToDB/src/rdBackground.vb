' Runs a supplied function on a BackgroundWorker and hands its outcome to a supplied action. Start
' passes an argument to the function on a pool thread. When the run ends, the action receives the
' exception, the start argument if the run was cancelled, or the function's result. A second Start
' while a run is active is ignored. Dispose releases the worker.
Imports System.ComponentModel
Class rdBackground
    Implements IDisposable

    Private DoWorkFunc As Func(Of Object, Object)
    Private CompletedAction As Action(Of Object)
    Private Worker As BackgroundWorker
    Private StartArgument As Object

    Sub New(ByVal doWorkFunc As Func(Of Object, Object), ByVal completedAction As Action(Of Object))
        Me.DoWorkFunc = doWorkFunc
        Me.CompletedAction = completedAction
        Me.Worker = New BackgroundWorker With {.WorkerSupportsCancellation = True}
        AddHandler Me.Worker.DoWork, AddressOf BackgroundWorker_DoWork
        AddHandler Me.Worker.RunWorkerCompleted, AddressOf BackgroundWorker_RunWorkerCompleted
    End Sub

    Friend ReadOnly Property IsBusy() As Boolean
        Get
            Return Me.Worker.IsBusy
        End Get
    End Property

    Friend Sub Start(ByVal argument As Object)
        ' Calls made while a run is active are dropped, not queued, and their argument is lost.
        If Me.Worker.IsBusy Then Exit Sub
        Me.StartArgument = argument
        Me.Worker.RunWorkerAsync(argument)
    End Sub
    Friend Sub Cancel()
        ' Only sets a request flag. It takes effect only if DoWork has not yet checked it, and it
        ' does not stop DoWorkFunc once that has started.
        Me.Worker.CancelAsync()
    End Sub

    Private Sub BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
        ' Cancellation is checked once, before the work function runs.
        If worker.CancellationPending Then
            e.Cancel = True
            e.Result = e.Argument
        Else
            e.Result = Me.DoWorkFunc(e.Argument)
        End If
    End Sub

    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' With no action set, outcomes are discarded, including errors.
        If Me.CompletedAction Is Nothing Then Exit Sub
        If e.Error IsNot Nothing Then
            ' An exception from DoWorkFunc reaches the action as the exception object itself, so
            ' the action must check the type of its argument.
            Me.CompletedAction(e.Error)
        ElseIf e.Cancelled Then
            ' A cancelled run has no readable Result, so the action gets the run's argument.
            Me.CompletedAction(Me.StartArgument)
        Else
            Me.CompletedAction(e.Result)
        End If
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Disposes the worker only when called through Dispose(), not from a finalizer.
                If Me.Worker IsNot Nothing Then Me.Worker.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
