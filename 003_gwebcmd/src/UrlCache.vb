''' <summary>
''' Memoizes, per raw URL, the service URL that ServiceUrlCache.FindServiceUrl matched; misses are
''' not cached and are searched again on each call.
''' </summary>
Friend NotInheritable Class UrlCache
	Private Shared ReadOnly urlToServiceUrlCache As New Dictionary(Of String, String)()

	Private Sub New()
	End Sub

	Friend Shared Function GetServiceUrl(url As String) As String
		If String.IsNullOrEmpty(url) Then
			Return Nothing
		End If

		' This value acts only as a gate: a URL without a normalized service URL returns Nothing.
		Dim serviceUrl As String = UrlUtils.GetServiceUrl(url)
		If String.IsNullOrEmpty(serviceUrl) Then
			Return Nothing
		End If

		If urlToServiceUrlCache.TryGetValue(url, serviceUrl) Then
			Return serviceUrl
		End If

		If ServiceUrlCache.FindServiceUrl(url, serviceUrl) Then
			urlToServiceUrlCache.Add(url, serviceUrl)
			Return serviceUrl
		End If

		Return Nothing
	End Function
End Class
