''' <summary>
''' Collects debug messages in one shared StringBuilder that is created on first use and returned by
''' DebugText. The PrintText overloads append a line only when the DebugWebDataClient switch is
''' enabled, and its default value is "0". They and ResetDebugText carry Conditional("DEBUG"), so
''' calls to them are omitted wherever the caller is compiled without DEBUG, and DebugText then
''' returns an empty string. The format overload formats with the invariant culture.
''' </summary>
Friend NotInheritable Class WebDataDebug

    Friend Shared DebugWebDataClient As New BooleanSwitch("DebugWebDataClient", "Debug WebDataClient", "0")
    Private Shared _DebugStringBuilder As Text.StringBuilder

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property DebugStringBuilder() As Text.StringBuilder
        Get
            If _DebugStringBuilder Is Nothing Then
                _DebugStringBuilder = New Text.StringBuilder()
            End If
            Return _DebugStringBuilder
        End Get
    End Property

    <Conditional("DEBUG")>
    Friend Shared Sub ResetDebugText()
        If _DebugStringBuilder IsNot Nothing Then
            _DebugStringBuilder.Clear()
        End If
    End Sub

    Friend Shared ReadOnly Property DebugText() As String
        Get
            Return DebugStringBuilder.ToString()
        End Get
    End Property

    <Conditional("DEBUG")>
    Friend Shared Sub PrintText(text As String)
        If Not DebugWebDataClient.Enabled Then
            Return
        End If

        DebugStringBuilder.AppendLine(text)
    End Sub

    <Conditional("DEBUG")>
    Friend Shared Sub PrintText(format As String, ParamArray args() As Object)
        If Not DebugWebDataClient.Enabled Then
            Return
        End If

        DebugStringBuilder.AppendFormat(Globalization.CultureInfo.InvariantCulture, format, args)
        DebugStringBuilder.AppendLine()
    End Sub

End Class
