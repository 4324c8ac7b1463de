''' <summary>
''' Holds a shared BooleanSwitch named DebugWebAuthClient, default value "1", which both PrintText
''' overloads check before doing anything. Calls to either overload are dropped from builds that
''' lack the DEBUG symbol.
''' </summary>
Friend NotInheritable Class WebAuthDebug

    Friend Shared DebugWebAuthClient As New BooleanSwitch("DebugWebAuthClient", "Debug WebAuthClient", "1")

    Private Sub New()
    End Sub

    <Diagnostics.Conditional("DEBUG")> _
    Friend Shared Sub PrintText(ByVal value As Object)
        If Not DebugWebAuthClient.Enabled Then Exit Sub
    End Sub

    <Diagnostics.Conditional("DEBUG")> _
    Friend Shared Sub PrintText(ByVal format As String, ByVal ParamArray args() As Object)
        If Not DebugWebAuthClient.Enabled Then Exit Sub
        If args IsNot Nothing AndAlso args.Length Then
        End If
    End Sub

End Class
