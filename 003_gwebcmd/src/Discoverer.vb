' Resolves an arbitrary URL to the root of an OData service, and works out which OAuth providers
' and scopes apply to it. DiscoverServiceUrl tries the URL cache first, then the known-service
' list. Failing those, it walks from the formal service URL up toward the host and asks each level
' for $metadata, then for a service document, through GetUrlResponseText. Two process-wide sets
' remember levels that answered without a match, so later walks skip them. Provider lookup reads
' ServiceUrlCache auth data first, then the domain table filled by AddOAuthProviderDomains, then
' OAuthProviderCache.
Imports System.Net
Imports System.IO
Imports System.Text

Friend NotInheritable Class Discoverer
	''' <summary>
	''' Provider domain to name mapping.
	''' </summary>
	Private Shared ReadOnly DomainToProviderName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Holds levels whose $metadata gave an HTTP answer without an EDMX document. The set is never
	''' emptied, so those levels stay skipped for the life of the process.
	''' </summary>
	Private Shared ReadOnly TestedServiceUrlsByMetadata As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
	Private Shared ReadOnly TestedServiceUrlsByServiceDocument As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

	Private Sub New()
	End Sub

	''' <summary>
	''' Returns Nothing only for an invalid URL or one without a formal service URL. Otherwise the
	''' formal service URL is the fallback when both probes fail. Nothing found here is written back
	''' to UrlCache.
	''' </summary>
	Friend Shared Function DiscoverServiceUrl(url As String) As String
		If Not UrlUtils.IsValidUrl(url) Then
			Return Nothing
		End If

		'from cache
		Dim serviceUrl As String = UrlCache.GetServiceUrl(url)
		If Not String.IsNullOrEmpty(serviceUrl) Then
			Return serviceUrl
		End If

		'known name
		If UrlUtils.GetKnownServiceUrl(url, serviceUrl) Then
			Return serviceUrl
		End If

		'format url
		serviceUrl = UrlUtils.GetFormalServiceUrl(url)
		If String.IsNullOrEmpty(serviceUrl) Then
			Return Nothing
		End If

		'by $metadata
		Dim tempServiceUrl As String = DiscoverServiceUrlByMetadata(serviceUrl)
		If Not String.IsNullOrEmpty(tempServiceUrl) Then
			Return tempServiceUrl
		End If

		'by service document
		tempServiceUrl = DiscoverServiceUrlByServiceDocument(serviceUrl)
		If Not String.IsNullOrEmpty(tempServiceUrl) Then
			Return tempServiceUrl
		End If

		Return serviceUrl
	End Function

	Private Shared Function DiscoverServiceUrlByMetadata(serviceUrl As String) As String
		Try
			Dim uri As New Uri(serviceUrl)
			Dim hostUrl As String = uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
			Dim responseText As String = Nothing
			Dim url As String = serviceUrl

			If Not url.EndsWith("/", StringComparison.Ordinal) Then
				url &= "/"
			End If
			Do While url.Length >= hostUrl.Length
				If Not TestedServiceUrlsByMetadata.Contains(url) Then
					Dim statusCode As Integer = GetUrlResponseText(url & "$metadata", "application/atom+xml,application/xml",
					  Nothing, 5000, responseText, False)
					' A status below 100 is a WebExceptionStatus number, meaning no HTTP answer
					' came back, so the remaining levels are skipped. Matching levels are never
					' added to the tested set.
					If statusCode = HttpStatusCode.OK AndAlso responseText.IndexOf("edmx:Edmx", StringComparison.OrdinalIgnoreCase) > 0 Then
						Return url
					ElseIf statusCode < 100 Then
						'Bad url, stop trying
						Exit Do
					Else
						TestedServiceUrlsByMetadata.Add(url)
					End If
				End If
				url = url.Substring(0, url.Substring(0, url.Length - 1).LastIndexOf("/"c) + 1)
			Loop
		Catch ex As ArgumentException
			'If weird things like invalid char, just ignore and return nothing
			Return Nothing
		Catch ex As UriFormatException
			'If weird things like invalid char, just ignore and return nothing
			Return Nothing
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Keeps walking after a match, so the result is the level closest to the host that answered
	''' 200 with a body starting with '&lt;?xml' or '{'. Either caught exception ends the walk and
	''' returns the level found before it, if any.
	''' </summary>
	Private Shared Function DiscoverServiceUrlByServiceDocument(serviceUrl As String) As String
		Dim result As String = Nothing

		Try
			Dim uri As New Uri(serviceUrl)
			Dim hostUrl As String = uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
			Dim responseText As String = Nothing
			Dim url As String = serviceUrl

			If Not url.EndsWith("/", StringComparison.Ordinal) Then
				url &= "/"
			End If
			Do While url.Length >= hostUrl.Length
				If Not TestedServiceUrlsByServiceDocument.Contains(url) Then
					Dim statusCode As Integer = GetUrlResponseText(url, "application/atom+xml,application/json;odata=verbose,application/xml",
					  Nothing, 5000, responseText, False)
					If statusCode = HttpStatusCode.OK AndAlso responseText IsNot Nothing AndAlso
					  (responseText.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) OrElse responseText.StartsWith("{", StringComparison.OrdinalIgnoreCase)) Then
						'keep it, continue try navigate
						result = url
					ElseIf statusCode < 100 Then
						'Bad url, return a good as possible
						Exit Do
					Else
						' Only levels that answered without a match are remembered, so a later call
						' probes a matching level again and can return it.
						TestedServiceUrlsByServiceDocument.Add(url)
					End If
				End If
				url = url.Substring(0, url.Substring(0, url.Length - 1).LastIndexOf("/"c) + 1)
			Loop
		Catch ex As ArgumentException
			'If weird things like invalid char, just ignore and return nothing
		Catch ex As UriFormatException
			'If weird things like invalid char, just ignore and return nothing
		End Try

		Return result
	End Function

	''' <summary>
	''' Probes a single $metadata URL with a 10-second timeout, optionally with stored credentials.
	''' There is no walk and no tested-set caching.
	''' </summary>
	Friend Shared Function DiscoverHasMetadata(serviceUrl As String, useAuthData As Boolean) As Boolean
		If Not UrlUtils.IsValidUrl(serviceUrl) Then
			Return False
		End If

		Dim metadataUrl As String = UrlUtils.GetMetadataUrl(serviceUrl)
		Dim responseText As String = Nothing
		Dim statusCode As Integer = GetUrlResponseText(metadataUrl, "application/atom+xml,application/xml",
		  Nothing, 10000, responseText, useAuthData)
		If statusCode = HttpStatusCode.OK AndAlso responseText.IndexOf("edmx:Edmx", StringComparison.OrdinalIgnoreCase) > 0 Then
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' The result mixes two code spaces: an HTTP status when the server answered, error statuses
	''' included, otherwise a WebExceptionStatus number below 100. An empty URL returns BadRequest
	''' and failed credential setup returns Unauthorized, both without a request and with
	''' responseText unchanged.
	''' </summary>
	Friend Shared Function GetUrlResponseText(url As String, accept As String, userAgent As String, timeout As Integer, ByRef responseText As String, useAuthData As Boolean) As Integer
		If String.IsNullOrEmpty(url) Then
			Return HttpStatusCode.BadRequest
		End If

		' Credentials are applied in two steps: to the URL here, and to the finished request
		' further down.
		If useAuthData AndAlso Not WebAuthClient.SetUrlAuth(url) Then
			Return HttpStatusCode.Unauthorized
		End If

		Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
		request.Method = "GET"
		request.AllowAutoRedirect = False

		If String.IsNullOrEmpty(accept) Then
			accept = "application/atom+xml,application/json;odata=verbose,application/xml,text/html,text/plain"
		End If
		If accept IsNot Nothing Then
			request.Accept = accept
		End If
		request.AllowAutoRedirect = True

		If Not String.IsNullOrEmpty(userAgent) Then
			request.UserAgent = userAgent
		End If

		If timeout > 0 Then
			request.Timeout = timeout
		End If

		request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

		If useAuthData AndAlso Not WebAuthClient.SetRequestAuth(request) Then
			Return HttpStatusCode.Unauthorized
		End If

		Dim response As HttpWebResponse = Nothing
		Try
			response = DirectCast(request.GetResponse(), HttpWebResponse)

			' An unknown charset name makes Encoding.GetEncoding throw ArgumentException, which is
			' not caught here; the two probing walks catch it.
			Dim charSet As String = response.CharacterSet
			If String.IsNullOrEmpty(charSet) Then
				Using sre As New StreamReader(response.GetResponseStream())
					responseText = sre.ReadToEnd()
				End Using
			Else
				Dim coding As Encoding = Encoding.GetEncoding(charSet)
				Using sre As New StreamReader(response.GetResponseStream(), coding)
					responseText = sre.ReadToEnd()
				End Using
			End If
			Return CInt(response.StatusCode)
		Catch ex As WebException
			responseText = Nothing
			' ProtocolError carries the server's error response, whose body is read the same way
			' as a success body.
			If ex.Status = WebExceptionStatus.ProtocolError Then
				response = DirectCast(ex.Response, HttpWebResponse)

				Dim charSet As String = response.CharacterSet
				If String.IsNullOrEmpty(charSet) Then
					Using sre As New StreamReader(response.GetResponseStream())
						responseText = sre.ReadToEnd()
					End Using
				Else
					Dim coding As Encoding = Encoding.GetEncoding(charSet)
					Using sre As New StreamReader(response.GetResponseStream(), coding)
						responseText = sre.ReadToEnd()
					End Using
				End If
				Return CInt(response.StatusCode)
			End If

			Return CInt(ex.Status)
		Finally
			If response IsNot Nothing Then
				response.Close()
				response = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' A later registration of the same domain, compared case-insensitively, replaces the earlier
	''' provider name.
	''' </summary>
	Friend Shared Sub AddOAuthProviderDomains(providerName As String, domains As String())
		For Each domain As String In domains
			DomainToProviderName(domain) = providerName
		Next
	End Sub

	Friend Shared Function DiscoverOAuthProviders(url As String) As String()
		If String.IsNullOrEmpty(url) Then
			Return OAuthProviderCache.GetOAuthProviderNames()
		End If

		Dim serviceUrl As String = UrlCache.GetServiceUrl(url)
		If Not String.IsNullOrEmpty(serviceUrl) Then
			Dim authData As IAuthData = Nothing
			' An AuthDataNone with a provider name decides nothing and falls through to the domain
			' lookups. One without a provider name means no provider, so Nothing is returned.
			If ServiceUrlCache.GetAuthData(serviceUrl, authData) Then
				If authData Is Nothing Then
				ElseIf TypeOf authData Is AuthDataNone Then
					If String.IsNullOrEmpty(DirectCast(authData, AuthDataNone).ProviderName) Then
						Return Nothing
					End If
				ElseIf TypeOf authData Is AuthDataOAuth1 Then
					Return New String() {DirectCast(authData, AuthDataOAuth1).ProviderName}
				ElseIf TypeOf authData Is AuthDataOAuth2 Then
					Return New String() {DirectCast(authData, AuthDataOAuth2).ProviderName}
				Else
					Return Nothing
				End If
			End If
		End If

		' An exact domain match comes first, then the first key contained anywhere in the URL, in
		' dictionary enumeration order.
		If DomainToProviderName.ContainsKey(url) Then
			Return New String() {DomainToProviderName(url)}
		End If

		For Each kvp As KeyValuePair(Of String, String) In DomainToProviderName
			If url.IndexOf(kvp.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then
				Return New String() {kvp.Value}
			End If
		Next

		Return OAuthProviderCache.GetOAuthProviderNames()
	End Function

	''' <summary>
	''' scopeRequired becomes True only for a known provider that is not V1 and not of Unknown type.
	''' The earlier exits return at most the cached scope.
	''' </summary>
	Friend Shared Function DiscoverScopes(serviceUrl As String, providerName As String, ByRef scopeRequired As Boolean) As String()
		scopeRequired = False

		If String.IsNullOrEmpty(serviceUrl) OrElse String.IsNullOrEmpty(providerName) Then
			Return Nothing
		End If

		Dim authData As IAuthData = Nothing
		Dim scope As String = Nothing
		' The cached scope counts only when the cached OAuth2 data is for the same provider name,
		' compared case-sensitively.
		If ServiceUrlCache.GetAuthData(serviceUrl, authData) AndAlso TypeOf authData Is AuthDataOAuth2 Then
			Dim authData2 As AuthDataOAuth2 = DirectCast(authData, AuthDataOAuth2)
			If String.Equals(authData2.ProviderName, providerName) Then
				scope = authData2.scope
			End If
		End If

		Dim authProvider = OAuthProviderCache.GetAuthProvider(providerName)
		If authProvider Is Nothing Then
			If scope IsNot Nothing Then
				Return New String() {scope}
			Else
				Return Nothing
			End If
		End If

		If authProvider.Version = OAuthVersion.V1 Then
			If scope IsNot Nothing Then
				Return New String() {scope}
			Else
				Return Nothing
			End If
		End If

		If authProvider.ProviderType = OAuthProviderType.Unknown Then
			'As UnknownProvider, still assume that we may need to specify the scope.
			If scope IsNot Nothing Then
				Return New String() {scope}
			Else
				Return Nothing
			End If
		End If

		scopeRequired = True
		Dim scopes As String() = Nothing

		Select Case authProvider.ProviderType
			Case OAuthProviderType.Google
				Dim tempScope As String = serviceUrl
				If scope IsNot Nothing AndAlso scope <> tempScope Then
					scopes = New String() {scope, tempScope}
				Else
					scopes = New String() {tempScope}
				End If
			Case OAuthProviderType.WindowsAzureMarketplace
				Dim uri As New Uri(serviceUrl)
				Dim tempScope As String = uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
				If scope IsNot Nothing AndAlso scope <> tempScope Then
					scopes = New String() {scope, tempScope}
				Else
					scopes = New String() {tempScope}
				End If
			Case OAuthProviderType.WindowsLive
				Dim tempScope As String = Nothing
				If serviceUrl.IndexOf("apis.live.net/v5.0/me", StringComparison.OrdinalIgnoreCase) > 0 Then
					tempScope = "wl.basic"
				End If
				If scope IsNot Nothing AndAlso scope <> tempScope Then
					scopes = New String() {scope, tempScope}
				Else
					scopes = New String() {tempScope}
				End If
			' Other types return only the cached scope, or Nothing, while scopeRequired stays
			' True.
			Case Else
				If scope IsNot Nothing Then
					scopes = New String() {scope}
				End If
		End Select

		Return scopes
	End Function
End Class
