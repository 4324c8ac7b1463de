Imports System.Text

''' <summary>
''' Keeps the sign-in data of ServiceUrlCache in a file: one line per service root,
''' "serviceUrl TAB TypeName{json}", UTF-8. Secrets are in the protected form of the data classes.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class WebAuthStorage

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes every stored service root with its data.
    ''' </summary>
    Friend Shared Sub SaveAuthData(ByVal fileName As String)
        Dim lines As New List(Of String)
        For Each serviceUrl In ServiceUrlCache.GetServiceUrls()
            Dim authData = ServiceUrlCache.GetServiceAuthData(serviceUrl)
            If Not String.IsNullOrEmpty(authData) Then lines.Add(serviceUrl & vbTab & authData)
        Next
        IO.File.WriteAllLines(fileName, lines, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Reads the file written by SaveAuthData; a missing file loads nothing.
    ''' </summary>
    Friend Shared Sub LoadAuthData(ByVal fileName As String)
        If Not IO.File.Exists(fileName) Then Exit Sub
        For Each line In IO.File.ReadAllLines(fileName, Encoding.UTF8)
            Dim i = line.IndexOf(vbTab)
            If i > 0 Then ServiceUrlCache.SetServiceAuthData(line.Substring(0, i), line.Substring(i + 1), True)
        Next
    End Sub

End Class
