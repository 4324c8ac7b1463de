Imports System.Globalization

''' <summary>
''' Detailed traces, written to the trace listeners of the configuration file. The switches
''' TraceSaving and TraceDDE (system.diagnostics/switches) turn on the saving and DDE traces.
''' </summary>
Friend NotInheritable Class rdTrace
    Private Sub New()
    End Sub

    Friend Shared ReadOnly TraceSaving As New BooleanSwitch("TraceSaving", "Traces loading and saving of tables")
    Friend Shared ReadOnly TraceDDE As New BooleanSwitch("TraceDDE", "Traces DDE requests and advises")

    ''' <summary>
    ''' Set while tables have nothing to save, so only the first idle cycle is traced in detail.
    ''' </summary>
    Friend Shared Property SavingStopped As Boolean

    Friend Shared Sub WriteLine(ByVal format As String, ByVal ParamArray args() As Object)
        Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture) & " " & String.Format(CultureInfo.InvariantCulture, format, args))
    End Sub
End Class
