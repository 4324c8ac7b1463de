''' <summary>
''' Keeps one auth-data record per service URL for the whole process, and converts records to and
''' from text through the serializer. Most members normalize their argument with
''' UrlUtils.GetServiceUrl before using it as a key. GetAuthData and SetAuthData use the key exactly
''' as given, so callers must pass an already normalized service URL there. AddServiceUrl creates
''' untested AuthDataNone placeholders, which SetServiceAuthData may later replace with real data.
''' Keys are compared case-sensitively.
''' </summary>
Friend NotInheritable Class ServiceUrlCache
	Private Shared ReadOnly ServiceUrlToAuthData As New Dictionary(Of String, IAuthData)()
	Private Shared ReadOnly Serializer As IWebAuthSerializer = New WebAuthSerializerJson()

	Private Sub New()
	End Sub

	Friend Shared Function GetServiceUrls() As String()
		Return ServiceUrlToAuthData.Keys.ToArray()
	End Function

	''' <summary>
	''' Tries an exact match on the normalized URL first, then the first stored key that is a
	''' case-insensitive prefix of it. On failure serviceUrl is set to Nothing.
	''' </summary>
	Friend Shared Function FindServiceUrl(url As String, ByRef serviceUrl As String) As Boolean
		url = UrlUtils.GetServiceUrl(url)
		If ServiceUrlToAuthData.ContainsKey(url) Then
			serviceUrl = url
			Return True
		End If

		For Each serviceName As String In ServiceUrlToAuthData.Keys
			serviceUrl = serviceName
			If url.StartsWith(serviceName, StringComparison.OrdinalIgnoreCase) Then
				Return True
			End If
		Next

		serviceUrl = Nothing
		Return False
	End Function

	''' <summary>
	''' Keeps an existing record only while it agrees with the requested provider and scope; OAuth1
	''' records compare the provider only. Any disagreement replaces the record with a fresh
	''' untested AuthDataNone, discarding stored credentials. A record of another type, or a stored
	''' Nothing, is replaced only when a provider name is given.
	''' </summary>
	Friend Shared Sub AddServiceUrl(serviceUrl As String, providerName As String, scope As String)
		If String.IsNullOrEmpty(serviceUrl) Then
			Return
		End If

		serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)
		Dim authData As IAuthData = Nothing
		If Not ServiceUrlToAuthData.TryGetValue(serviceUrl, authData) Then
			ServiceUrlToAuthData.Add(serviceUrl, New AuthDataNone() With {
			.ProviderName = providerName,
			.scope = scope,
			.Tested = False
		 })
			Return
		End If

		If TypeOf authData Is AuthDataNone Then
			Dim noneAuth As AuthDataNone = DirectCast(authData, AuthDataNone)
			If Not String.Equals(noneAuth.ProviderName, providerName) OrElse Not String.Equals(noneAuth.scope, scope) Then
				ServiceUrlToAuthData(serviceUrl) = New AuthDataNone() With {
				.ProviderName = providerName,
				.scope = scope,
				.Tested = False
			 }
			End If
			noneAuth = Nothing
		ElseIf TypeOf authData Is AuthDataOAuth1 Then
			Dim oauth1Auth As AuthDataOAuth1 = DirectCast(authData, AuthDataOAuth1)
			If Not String.Equals(oauth1Auth.ProviderName, providerName) Then
				ServiceUrlToAuthData(serviceUrl) = New AuthDataNone() With {
				.ProviderName = providerName,
				.scope = scope,
				.Tested = False
			 }
			End If
			oauth1Auth = Nothing
		ElseIf TypeOf authData Is AuthDataOAuth2 Then
			Dim oAuth As AuthDataOAuth2 = DirectCast(authData, AuthDataOAuth2)
			If Not String.Equals(oAuth.ProviderName, providerName) OrElse Not String.Equals(oAuth.scope, scope) Then
				ServiceUrlToAuthData(serviceUrl) = New AuthDataNone() With {
				.ProviderName = providerName,
				.scope = scope,
				.Tested = False
			 }
			End If
			oAuth = Nothing
		ElseIf Not String.IsNullOrEmpty(providerName) Then
			ServiceUrlToAuthData(serviceUrl) = New AuthDataNone() With {
			.ProviderName = providerName,
			.scope = scope,
			.Tested = False
		 }
		End If
	End Sub

	Friend Shared Function GetServiceAuthScope(serviceUrl As String) As String
		If String.IsNullOrEmpty(serviceUrl) Then
			Return Nothing
		End If

		serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)
		Dim authData As IAuthData = Nothing
		If ServiceUrlToAuthData.TryGetValue(serviceUrl, authData) AndAlso authData IsNot Nothing Then
			If TypeOf authData Is AuthDataOAuth2 Then
				Return DirectCast(authData, AuthDataOAuth2).scope
			ElseIf TypeOf authData Is AuthDataNone Then
				Return DirectCast(authData, AuthDataNone).scope
			End If
		End If

		Return Nothing
	End Function

	Friend Shared Function GetServiceAuthData(serviceUrl As String) As String
		If String.IsNullOrEmpty(serviceUrl) Then
			Return Nothing
		End If

		serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)
		Dim authData As IAuthData = Nothing
		If ServiceUrlToAuthData.TryGetValue(serviceUrl, authData) AndAlso authData IsNot Nothing Then
			Return Serializer.WriteObject(authData)
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Empty auth data clears the entry when overwrite is set and does nothing otherwise. Without
	''' overwrite, existing data is replaced only when it is an AuthDataNone placeholder not yet
	''' marked Tested. With overwrite, or when no entry exists, the deserialized record is stored.
	''' </summary>
	Friend Shared Sub SetServiceAuthData(serviceUrl As String, authData As String, overwrite As Boolean)
		If String.IsNullOrEmpty(serviceUrl) Then
			Return
		End If

		serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)

		If String.IsNullOrEmpty(authData) Then
			If overwrite Then
				ClearServiceAuthData(serviceUrl)
			End If
			Return
		End If

		Dim auth As IAuthData = Nothing
		If Not overwrite Then
			If ServiceUrlToAuthData.TryGetValue(serviceUrl, auth) AndAlso auth IsNot Nothing Then
				If Not TypeOf auth Is AuthDataNone OrElse (DirectCast(auth, AuthDataNone).Tested) Then
					Return
				End If
			End If
		End If

		auth = Serializer.ReadObject(authData)
		ServiceUrlToAuthData(serviceUrl) = auth
	End Sub

	Friend Shared Sub ClearServiceAuthData(serviceUrl As String)
		If String.IsNullOrEmpty(serviceUrl) Then
			Return
		End If

		serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)
		ServiceUrlToAuthData.Remove(serviceUrl)
	End Sub

	Friend Shared Function GetAuthData(serviceUrl As String, ByRef authData As IAuthData) As Boolean
		If String.IsNullOrEmpty(serviceUrl) Then
			Return False
		End If

		' A stored Nothing counts as absent.
		Return ServiceUrlToAuthData.TryGetValue(serviceUrl, authData) AndAlso authData IsNot Nothing
	End Function

	Friend Shared Sub SetAuthData(serviceUrl As String, auth As IAuthData)
		ServiceUrlToAuthData(serviceUrl) = auth
	End Sub
End Class
