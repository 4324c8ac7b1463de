' Turns arbitrary URLs into normalized service URLs ending in '/'. GetServiceUrl prefers an entry
' from the known-service list, which LoadServiceUrls reads once from ServiceUrls.txt next to the
' executing assembly. Otherwise it cuts the URL by pattern: at '.svc', at '/$metadata', before a
' query, before '~', or at the folder of an '.xml' file. Only URLs that start with http, contain
' '://' and parse as a Uri count as valid.
Imports System.IO
Imports System.Reflection

Friend NotInheritable Class UrlUtils
	Private Shared ServiceUrls As List(Of String)

	Private Sub New()
	End Sub

	Private Shared Sub LoadServiceUrls()
		If ServiceUrls IsNot Nothing Then
			Return
		End If

		' The list is assigned before reading, so a missing or unreadable file leaves it empty and
		' the read is never retried.
		ServiceUrls = New List(Of String)()
		Dim exeCodeBase As New Uri(Assembly.GetExecutingAssembly().CodeBase)
		Dim binDir As String = Path.GetDirectoryName(exeCodeBase.LocalPath)
		Dim filePath As String = binDir & "\ServiceUrls.txt"
		If File.Exists(filePath) Then
			Try
				ServiceUrls.AddRange(File.ReadAllLines(filePath))
			Catch ex As ArgumentException
			Catch ex As IOException
			Catch ex As UnauthorizedAccessException
			Catch ex As NotSupportedException
			Catch ex As System.Security.SecurityException
			End Try
		End If
	End Sub

	Friend Shared Function IsValidUrl(url As String) As Boolean
		' https URLs pass too, since only the 'http' prefix and '://' are checked before Uri
		' parsing.
		If String.IsNullOrEmpty(url) OrElse Not url.StartsWith("http", StringComparison.OrdinalIgnoreCase) OrElse Not url.Contains("://") Then
			Return False
		End If

		Try
			Dim uri As Uri = New Uri(url)

			Return (uri IsNot Nothing)

		Catch ex As ArgumentNullException
		Catch ex As UriFormatException
		End Try

		Return False
	End Function

	Friend Shared Function GetHost(url As String) As String
		Dim host As String = Nothing
		If IsValidUrl(url) Then
			host = GetHost(New Uri(url))
		End If
		Return host
	End Function

	Friend Shared Function GetHost(uri As Uri) As String
		Return uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
	End Function

	Friend Shared Function GetMetadataUrl(url As String) As String
		If String.IsNullOrEmpty(url) Then
			Return Nothing
		End If

		If url.EndsWith("$metadata", StringComparison.OrdinalIgnoreCase) Then
			Return url
		End If
		If url.EndsWith("/", StringComparison.Ordinal) Then
			Return url & "$metadata"
		Else
			Return url & "/$metadata"
		End If
	End Function

	''' <summary>
	''' The first list entry found anywhere in the URL, case-insensitively, wins. The entry itself
	''' is returned with a trailing slash added, not the matching part of the URL.
	''' </summary>
	Friend Shared Function GetKnownServiceUrl(url As String, ByRef serviceUrl As String) As Boolean
		If String.IsNullOrEmpty(url) Then
			Return False
		End If

		If ServiceUrls Is Nothing Then
			LoadServiceUrls()
		End If

		For Each serviceName As String In ServiceUrls
			If url.IndexOf(serviceName, StringComparison.OrdinalIgnoreCase) >= 0 Then
				serviceUrl = serviceName
				If Not serviceUrl.EndsWith("/", StringComparison.Ordinal) Then
					serviceUrl = serviceUrl & "/"
				End If

				Return True
			End If
		Next

		Return False
	End Function

	Friend Shared Function GetServiceUrl(url As String) As String
		Dim serviceUrl As String = Nothing
		If GetKnownServiceUrl(url, serviceUrl) Then
			Return serviceUrl
		End If

		Return GetFormalServiceUrlByName(url)
	End Function

	Friend Shared Function GetFormalServiceUrlByName(url As String) As String
		Dim formalServiceUrl = GetFormalServiceUrl(url)
		Dim indexService As Integer = url.IndexOf(".svc", StringComparison.OrdinalIgnoreCase)
		If indexService > 0 AndAlso formalServiceUrl IsNot Nothing Then
			formalServiceUrl = url.Substring(0, indexService + 4) & "/"
			Return formalServiceUrl
		End If
		Return formalServiceUrl
	End Function

	Friend Shared Function GetFormalServiceUrl(url As String) As String
		Dim host As String = GetHost(url)
		If String.IsNullOrEmpty(host) Then
			Return Nothing
		End If

		Dim serviceUrl = url
		Dim index As Integer

		index = serviceUrl.IndexOf("/$metadata", StringComparison.OrdinalIgnoreCase)
		If index > 0 Then
			Return serviceUrl.Substring(0, index + 1)
		End If
		index = url.IndexOf("?"c)
		If index > 0 Then
			serviceUrl = serviceUrl.Substring(0, index)
			index = serviceUrl.LastIndexOf("/"c)
			If index > host.Length Then
				serviceUrl = serviceUrl.Substring(0, index + 1)
				Return serviceUrl
			ElseIf Not serviceUrl.EndsWith("/", StringComparison.Ordinal) Then
				serviceUrl &= "/"
			End If
			Return serviceUrl
		End If
		index = url.IndexOf("~"c)
		If index > 0 Then
			' Unlike the other cuts, this one adds no trailing slash.
			serviceUrl = serviceUrl.Substring(0, index)
			Return serviceUrl
		End If
		index = url.IndexOf(".xml", StringComparison.OrdinalIgnoreCase)
		If index > 0 Then
			serviceUrl = serviceUrl.Substring(0, index)
			index = serviceUrl.LastIndexOf("/"c)
			If index > host.Length Then
				serviceUrl = serviceUrl.Substring(0, index + 1)
			Else
				serviceUrl = host & "/"
			End If
		ElseIf Not serviceUrl.EndsWith("/", StringComparison.Ordinal) Then
			serviceUrl &= "/"
		End If

		Return serviceUrl
	End Function

	Friend Shared Function CanHasNoCredentials(url As String, serviceUrl As String) As Boolean
		If Not String.Equals(url, serviceUrl, StringComparison.Ordinal) AndAlso Not String.Equals(url.Replace("$metadata", ""), serviceUrl, StringComparison.Ordinal) Then
			Return False
		End If

		Return True
	End Function
End Class
